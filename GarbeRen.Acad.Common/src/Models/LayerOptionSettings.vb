Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.AutoCAD.ApplicationServices

Namespace Models
    ''' <summary>
    ''' A layer list and a selection, tied to one AutoCAD Document.
    ''' </summary>
    Public Class LayerOptionSettings
        Inherits DependencyObject

#Region "Dependency Properites"
        ''' <summary>
        ''' The registration gives no default metadata, so Document reads Nothing until set. XAML
        ''' and bindings write through this registered name and bypass the CLR setter below, so
        ''' logic added to a setter would not run for them.
        ''' </summary>
        Public Shared DocumentProperty As DependencyProperty = DependencyProperty.Register("Document", GetType(Document), GetType(LayerOptionSettings))
        Public Shared LayersProperty As DependencyProperty = DependencyProperty.Register("Layers", GetType(ObservableCollection(Of LayerModel)), GetType(LayerOptionSettings))
        Public Shared SelLayerProperty As DependencyProperty = DependencyProperty.Register("SelLayer", GetType(LayerModel), GetType(LayerOptionSettings))
#End Region

#Region "Public Properties"
        Public Property Document As Document
            Get
                ' GetValue returns Object and the conversion back is implicit; SetValue's type
                ' check against the registration keeps the stored value a Document or Nothing.
                Return GetValue(DocumentProperty)
            End Get
            Set(ByVal value As Document)
                SetValue(DocumentProperty, value)
            End Set
        End Property

        Public Property Layers As ObservableCollection(Of LayerModel)
            Get
                ' This returns the stored collection itself, so callers adding or removing items
                ' raise CollectionChanged for bound views without any property change.
                Return GetValue(LayersProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of LayerModel))
                SetValue(LayersProperty, value)
            End Set
        End Property
        Public Property SelLayer As LayerModel
            Get
                Return GetValue(SelLayerProperty)
            End Get
            Set(value As LayerModel)
                ' The value is not checked against Layers, so SelLayer may hold a model absent
                ' from the list.
                SetValue(SelLayerProperty, value)
            End Set
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Document is stored as passed, Nothing included. Layers starts empty and is not filled
        ''' here. SelLayer stays Nothing until something is selected.
        ''' </summary>
        Sub New(ByVal doc As Document)
            Document = doc
            Layers = New ObservableCollection(Of LayerModel)()
        End Sub

#End Region

    End Class
End Namespace
