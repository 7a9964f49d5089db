' A modal message dialog. The constructor puts the caption in the window title and the text in the
' bindable Message property, and the window is its own DataContext so its XAML can bind to
' Message. The button closes the dialog with a True result.
Imports System.Windows

Namespace Views

Public Class CustomMessageBox

    Public Shared ReadOnly CaptionProperty As DependencyProperty =
            DependencyProperty.Register("Caption",
            GetType(String), GetType(CustomMessageBox))


    Public Property Caption As String
        Get
            Return GetValue(CaptionProperty)
        End Get
        Set(ByVal value As String)
            SetValue(CaptionProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MessageProperty As DependencyProperty =
            DependencyProperty.Register("Message",
            GetType(String), GetType(CustomMessageBox))


    Public Property Message As String
        Get
            Return GetValue(MessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(MessageProperty, value)
        End Set
    End Property

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' Makes ShowDialog return True. This requires the window to have been shown with
        ' ShowDialog.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public Sub New(captionDialog As String, msg As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.Title = captionDialog
        Me.Message = msg
        Me.DataContext = Me

    End Sub

End Class
End Namespace
