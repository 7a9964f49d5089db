' Shows a preview drawing view model as its DataContext and switches to a dark background on
' AutoCAD 23.1 and later.
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GarbeRen.Acad.Common.ViewModel

Namespace Views
Public Class UcPreviewDrawing
    Inherits UserControl

    Public Sub New(vm As PreviewDrawingViewModel)
        InitializeComponent()
        Dim theVersion As Version = Autodesk.AutoCAD.ApplicationServices.Core.Application.Version

        ' AndAlso binds before OrElse, so 23.1 and 24.0 qualify while 23.0 does not.
        If theVersion.Major >= 24 OrElse (theVersion.Major >= 23) AndAlso theVersion.Minor >= 1 Then
            Dim bc As New BrushConverter
            Me.Background = bc.ConvertFrom("#3B4453") ' #2C313C better
        End If
        DataContext = vm
    End Sub
End Class
End Namespace
