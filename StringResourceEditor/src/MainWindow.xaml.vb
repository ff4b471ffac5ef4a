''' <summary>
''' Enables adding keys only when the application permits it, then appends the accepted NewKey
''' dialog's UserComment to KeyListBox.
''' </summary>
Class MainWindow

    Public Sub New()
        InitializeComponent()
        NewKeyButton.IsEnabled = Application.CanWeAddOrRemoveAKey
    End Sub

    Private Sub NewKeyButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New NewKey(Me, "New key", "Name of the new key:", True, True)
        ' ShowDialog returns a nullable result, so a closed or cancelled dialog adds nothing.
        If dialog.ShowDialog() = True AndAlso dialog.IsValidKeyName Then
            KeyListBox.Items.Add(dialog.UserComment)
        End If
    End Sub
End Class
