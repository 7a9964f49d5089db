' Modal yes/no prompt. The constructor sets the title and the message, which is bound through
' DataContext. Loading plays the system exclamation sound. Yes and No set DialogResult to True or
' False before closing, so a ShowDialog caller receives that result.
Imports System.Windows

Namespace Views

Public Class MessageWindow

    Public Shared ReadOnly MessageProperty As DependencyProperty = DependencyProperty.Register("Message", GetType(String), GetType(MessageWindow))
    Public Property Message As String
        Get
            Return GetValue(MessageProperty)
        End Get
        Set(value As String)
            SetValue(MessageProperty, value)
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        System.Media.SystemSounds.Exclamation.Play()
    End Sub

    Private Sub Yes_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Private Sub No_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Public Sub New(_title As String, _msg As String)
        InitializeComponent()
        Title = _title
        Message = _msg
        DataContext = Me
    End Sub

End Class
End Namespace
