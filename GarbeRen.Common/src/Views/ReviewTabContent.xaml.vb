Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Namespace Views
    Partial Public Class ReviewTabContent
        Inherits UserControl

        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
