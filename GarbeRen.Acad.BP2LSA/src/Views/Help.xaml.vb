' Opens the help XPS file read-only in a viewer and closes the package when the window unloads.
Imports System.Windows
Imports System.Windows.Xps.Packaging
Imports System.IO

Namespace Views
Partial Public Class Help

    Public Sub New()
        InitializeComponent()

        ' Load the XPS document parts
        Dim doc As New XpsDocument(MyPlugin.thisApp.Bp2LsaHelpPath, FileAccess.Read)
        viewer.Document = doc.GetFixedDocumentSequence()
        AddHandler Unloaded, Sub(s, e) doc.Close()

    End Sub

End Class
End Namespace
