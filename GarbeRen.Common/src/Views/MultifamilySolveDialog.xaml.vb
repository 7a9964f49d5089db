Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Namespace Views
    ''' <summary>
    ''' The multifamily solve window: tab headers in TabHeaderPanel, the selected tab's content
    ''' below. The view model closes it through the close action the caller builds.
    ''' </summary>
    Partial Public Class MultifamilySolveDialog
        Inherits Window

        ''' <summary>
        ''' True until the caller closes the window on purpose through its close action.
        ''' </summary>
        Public Property CloseWindowByXButton As Boolean = True

        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
