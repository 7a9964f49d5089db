' Describes one drawing layer for WPF display and selection. It holds the AutoCAD LayerTableRecord
' it came from, its name, linetype and color name as text, a Brush for showing the color, a
' description string, a FileModel and a handle string. Each value is a dependency property with a
' plain CLR wrapper, so bound views follow changes. The parameterless constructor builds a blank
' layer with empty strings, and the other constructor takes the record, name, linetype, color name
' and brush from the caller.
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Windows.Media
Imports GarbeRen.Common.Models

Namespace Models
    Public Class LayerModel
        Inherits DependencyObject

#Region "Dependency Properites"
        ''' <summary>
        ''' Only holds a reference to the record object passed in; nothing here opens, reads or
        ''' disposes it, so whoever supplies it decides how long it stays usable.
        ''' </summary>
        Public Shared LayerTableRecordProperty As DependencyProperty = DependencyProperty.Register("LayerTableRecord", GetType(LayerTableRecord), GetType(LayerModel))
        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(LayerModel))
        Public Shared LinetypeProperty As DependencyProperty = DependencyProperty.Register("Linetype", GetType(String), GetType(LayerModel))
        Public Shared ColorNameProperty As DependencyProperty = DependencyProperty.Register("ColorName", GetType(String), GetType(LayerModel))
        ''' <summary>
        ''' Brush is the WPF brush type from System.Windows.Media, so it can be bound directly to a
        ''' fill or background.
        ''' </summary>
        Public Shared BrushProperty As DependencyProperty = DependencyProperty.Register("Brush", GetType(Brush), GetType(LayerModel))
        Public Shared LayerOptDescriptionProperty As DependencyProperty = DependencyProperty.Register("LayerOptDescription", GetType(String), GetType(LayerModel))
        Public Shared FileModelProperty As DependencyProperty = DependencyProperty.Register("FileModel", GetType(FileModel), GetType(LayerModel))
        ''' <summary>
        ''' Handle is kept as text rather than as an AutoCAD Handle value, and no code here checks
        ''' its format.
        ''' </summary>
        Public Shared HandleProperty As DependencyProperty = DependencyProperty.Register("Handle", GetType(String), GetType(LayerModel))
#End Region

#Region "Public Properties"
        Public Property LayerTableRecord As LayerTableRecord
            Get
                Return GetValue(LayerTableRecordProperty)
            End Get
            Set(ByVal value As LayerTableRecord)
                SetValue(LayerTableRecordProperty, value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get

            Set(ByVal value As String)
                SetValue(NameProperty, value)
            End Set
        End Property
        Public Property Linetype As String
            Get
                Return GetValue(LinetypeProperty)
            End Get

            Set(ByVal value As String)
                SetValue(LinetypeProperty, value)
            End Set
        End Property
        Public Property ColorName As String
            Get
                Return GetValue(ColorNameProperty)
            End Get

            Set(ByVal value As String)
                SetValue(ColorNameProperty, value)
            End Set
        End Property
        Public Property Brush As Brush
            Get
                Return GetValue(BrushProperty)
            End Get

            Set(ByVal value As Brush)
                SetValue(BrushProperty, value)
            End Set
        End Property
        Public Property LayerOptDescription As String
            Get
                Return GetValue(LayerOptDescriptionProperty)
            End Get

            Set(ByVal value As String)
                SetValue(LayerOptDescriptionProperty, value)
            End Set
        End Property
        Public Property FileModel As FileModel
            Get
                Return GetValue(FileModelProperty)
            End Get
            Set(value As FileModel)
                SetValue(FileModelProperty, value)
            End Set
        End Property
        Public Property Handle As String
            Get
                Return GetValue(HandleProperty)
            End Get

            Set(ByVal value As String)
                SetValue(HandleProperty, value)
            End Set
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Sets the four text properties to empty strings so bindings show blanks rather than
        ''' Nothing; LayerTableRecord, Brush, FileModel and Handle stay Nothing.
        ''' </summary>
        Public Sub New()
            Name = ""
            Linetype = ""
            ColorName = ""
            LayerOptDescription = ""
        End Sub

        ''' <summary>
        ''' Stores the arguments as given, even Nothing; LayerOptDescription starts empty, and
        ''' FileModel and Handle, which this constructor does not take, start as Nothing.
        ''' </summary>
        Public Sub New(ByVal ltr As LayerTableRecord, ByVal nm As String, ByVal lt As String, ByVal cn As String, ByVal br As Brush)
            Me.LayerTableRecord = ltr
            Name = nm
            Linetype = lt
            ColorName = cn
            Brush = br
            LayerOptDescription = ""
        End Sub


#End Region

    End Class
End Namespace
