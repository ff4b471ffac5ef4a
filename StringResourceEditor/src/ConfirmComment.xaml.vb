' A confirmation dialog whose constructor sets the title, the question, whether a comment box
' shows and whether Cancel shows. It then binds the window to itself. Each change to UserComment
' recomputes IsValidKeyName and raises change notifications for both.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls

Public Class NewKey
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _UserComment As String
    Public Property UserComment() As String
        Get
            Return _UserComment
        End Get
        Set(value As String)
            _UserComment = value
            ' The pattern is not anchored, so any word character followed by "Str" anywhere
            ' passes: "nameStr" and "aStrX" match, but "Str" alone does not. Regex.IsMatch throws
            ' on a null value.
            Me.IsValidKeyName = Regex.IsMatch(value, "[\w]+Str")
            NotifyPropertyChanged("UserComment")
        End Set
    End Property

    Private _IsValidKeyName As Boolean
    Public Property IsValidKeyName() As Boolean
        Get
            Return _IsValidKeyName
        End Get
        Set(value As Boolean)
            _IsValidKeyName = value
            NotifyPropertyChanged("IsValidKeyName")
        End Set
    End Property

    Public Sub New(ByVal MyOwner As Window, ByVal Title As String, ByVal ConfirmQuestion As String, ByVal UseComment As Boolean, ByVal ShowCancel As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Owner = MyOwner
        Me.Title = Title
        ConfirmQuestionTextBlock.Text = ConfirmQuestion
        If UseComment = False Then
            EnterACommentTextBlock.Visibility = Windows.Visibility.Collapsed
            CommentTextBox.Visibility = Windows.Visibility.Collapsed
        Else
            CommentTextBox.Focus()
        End If
        If ShowCancel = False Then
            ' With Cancel hidden, OK becomes the cancel button, so pressing Escape activates it.
            OkButton.IsCancel = True
            CancelButton.Visibility = Windows.Visibility.Collapsed
        End If
        DataContext = Me
    End Sub

    Private Sub OkButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' In a window shown with ShowDialog, setting DialogResult closes it and returns True to
        ' the caller.
        DialogResult = True
    End Sub

    Public Sub NotifyPropertyChanged(PropName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropName))
    End Sub
End Class
