Imports System.Windows

Namespace Views
    Partial Public Class SelectSheets
        Inherits Window
    End Class
End Namespace
