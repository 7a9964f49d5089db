' Shows the failures from copying a source folder into a job folder and lets the user choose
' whether to retry. The constructor stores the two folders and the failure list in dependency
' properties and sets the window as its own DataContext for the XAML bindings. The caller reads
' the ShowDialog result to decide whether to repeat the copy.
Imports System.IO
Imports System.Windows
Imports GarbeRen.Common.Models

Namespace Views
    Public Class CopyJobFolderErrors

        Inherits Window

        ' Replace view data backing properties with Dependency Properties -------------------
        Public Shared ReadOnly SourceFolderProperty As DependencyProperty = DependencyProperty.Register("SourceFolder", GetType(DirectoryInfo), GetType(CopyJobFolderErrors))

        Public Shared ReadOnly JobFolderProperty As DependencyProperty = DependencyProperty.Register("JobFolder", GetType(DirectoryInfo), GetType(CopyJobFolderErrors))

        Public Shared ReadOnly ErrorListProperty As DependencyProperty = DependencyProperty.Register("ErrorList", GetType(List(Of FailureMessage)), GetType(CopyJobFolderErrors))

        Public Property SourceFolder As DirectoryInfo
            Get
                Return GetValue(SourceFolderProperty)
            End Get

            Set(value As DirectoryInfo)
                SetValue(SourceFolderProperty, value)
            End Set
        End Property

        Public Property JobFolder As DirectoryInfo
            Get
                Return GetValue(JobFolderProperty)
            End Get

            Set(value As DirectoryInfo)
                SetValue(JobFolderProperty, value)
            End Set
        End Property

        Public Property ErrorList As List(Of FailureMessage)
            Get
                Return GetValue(ErrorListProperty)
            End Get

            Set(value As List(Of FailureMessage))
                SetValue(ErrorListProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A True result tells the caller to repeat the copy.
        ''' </summary>
        Private Sub Retry_Click(sender As Object, e As RoutedEventArgs)
            Me.DialogResult = True
            Me.Close()
        End Sub

        ''' <summary>
        ''' Closes without a result, so ShowDialog returns False and the caller does not retry.
        ''' </summary>
        Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub

        Public Sub New(_SourceFolder As DirectoryInfo, _JobFolder As DirectoryInfo, _ErrorList As List(Of FailureMessage))

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            SourceFolder = _SourceFolder
            JobFolder = _JobFolder
            ErrorList = _ErrorList

            ' Binding to itself exposes the folders and failure list to the XAML.
            Me.DataContext = Me
        End Sub
    End Class
End Namespace
