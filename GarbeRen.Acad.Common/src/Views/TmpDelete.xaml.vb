' A window that only loads its XAML layout and adds no behavior.
Option Explicit On
Option Infer On

Imports System.Windows

Namespace Views

Public Class TmpDelete
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub

End Class

End Namespace
