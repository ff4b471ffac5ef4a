''' <summary>
''' Runs at startup and sets the shared flag CanWeAddOrRemoveAKey to True if any command-line
''' argument contains "admin" in any letter case, so "/Administrator" also matches; otherwise it
''' stays False. Info builds a new AssemblyInfo for the executing assembly on each access.
''' </summary>
Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.
    Public Shared CanWeAddOrRemoveAKey As Boolean = False

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs)
        For Each arg As String In e.Args
            If arg.ToLower.Contains("admin") Then
                CanWeAddOrRemoveAKey = True
            End If
        Next
    End Sub

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
