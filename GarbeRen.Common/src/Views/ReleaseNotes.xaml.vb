Imports System.Windows
Namespace Views
Public Class ReleaseNotes
  Public Shared ReadOnly ProductTitleProperty As DependencyProperty = DependencyProperty.Register("ProductTitle", GetType(String), GetType(ReleaseNotes))
  Public Property ProductTitle As String
    Get
      Return GetValue(ProductTitleProperty)
    End Get
    Set(value As String)
      SetValue(ProductTitleProperty, value)
    End Set
  End Property
  ''' <summary>
  ''' Displays the passed html text in a window
  ''' </summary>
  ''' <param name="_title">window title</param>
  ''' <param name="_notes">html text</param>
  Sub New(_title As String, _notes As String)
    ' This call is required by the designer.
    InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
    ProductTitle = _title
    ' With null or empty notes nothing is loaded and the browser stays blank.
    If Not String.IsNullOrEmpty(_notes) Then
      wb.NavigateToString(_notes)
    End If
    ' The window title binds to ProductTitle through this DataContext.
    Me.DataContext = Me
  End Sub
End Class
End Namespace
