Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports GarbeRen.Acad.SSM.Models

Namespace Views
    Partial Public Class EditSheet
        Inherits Window

    End Class
End Namespace
