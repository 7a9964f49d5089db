Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Namespace Views
    Partial Public Class GeneralTabContent
        Inherits UserControl

        ''' <summary>
        ''' InitializeComponent loads the tab's XAML layout; named elements exist only after it
        ''' runs.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
