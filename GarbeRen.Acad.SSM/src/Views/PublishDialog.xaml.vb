Imports System.Windows

Namespace Views
    Partial Public Class PublishDialog
        Inherits Window

    End Class
End Namespace
