' Groups the SolveBlock entries gathered for one AutoCAD document as WPF dependency properties.
' The constructor stores the document and starts with an empty observable collection, so bound
' views see entries as they are added.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
    Public Class SolveBlockSettings
        Inherits DependencyObject

        Public Shared DocumentProperty As DependencyProperty = DependencyProperty.Register("Document", GetType(Autodesk.AutoCAD.ApplicationServices.Document), GetType(SolveBlockSettings))

        Public Property Document() As Autodesk.AutoCAD.ApplicationServices.Document
            Get
                Return GetValue(DocumentProperty)
            End Get
            Set(value As Autodesk.AutoCAD.ApplicationServices.Document)
                SetValue(DocumentProperty, value)
            End Set
        End Property

        Public Shared SolveBlocksProperty As DependencyProperty = DependencyProperty.Register("SolveBlocks", GetType(ObservableCollection(Of SolveBlock)), GetType(SolveBlockSettings))

        Public Property SolveBlocks() As ObservableCollection(Of SolveBlock)
            Get
                Return GetValue(SolveBlocksProperty)
            End Get
            Set(value As ObservableCollection(Of SolveBlock))
                SetValue(SolveBlocksProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' SolveBlocks is created here, so callers can add entries straight away without assigning
        ''' a collection first.
        ''' </summary>
        Public Sub New(doc As Autodesk.AutoCAD.ApplicationServices.Document)
            Document = doc
            SolveBlocks = New ObservableCollection(Of SolveBlock)
        End Sub
    End Class
End Namespace
