' Carries the settings for automatic dimensioning of a group in a form WPF can bind to. It holds
' offsets and spacings for the front, back, left and right sides, the available levels, layers and
' dimension styles, and the chosen group name, level, layer and style. Every value is a dependency
' property whose CLR wrapper just calls GetValue and SetValue, so bound views see each change.
' Both constructors fill Levels from DwgTools.GetLevels and then call InitializeUnit, which gives
' each of the eight offset and spacing properties its own UnitViewModel built with Unit.NoUnit.
' Only the second constructor takes the layer and style lists, and only the first sets SelLevel.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Acad.Common.ViewModels
Imports Autodesk.Aec.Project
Imports Autodesk.Aec.Project.UI
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
    Public Class GroupAutoDimension
        Inherits DependencyObject

        ''' <summary>
        ''' There is one offset per side; InitializeUnit replaces these and the four spacings below
        ''' as a set, assigning a fresh instance to each.
        ''' </summary>
        Public Shared FrontOffsetProperty As DependencyProperty = DependencyProperty.Register(NameOf(FrontOffset), GetType(UnitViewModel), GetType(GroupAutoDimension))
        Public Shared BackOffsetProperty As DependencyProperty = DependencyProperty.Register(NameOf(BackOffset), GetType(UnitViewModel), GetType(GroupAutoDimension))
        Public Shared LeftOffsetProperty As DependencyProperty = DependencyProperty.Register(NameOf(LeftOffset), GetType(UnitViewModel), GetType(GroupAutoDimension))
        Public Shared RightOffsetProperty As DependencyProperty = DependencyProperty.Register(NameOf(RightOffset), GetType(UnitViewModel), GetType(GroupAutoDimension))

        ''' <summary>
        ''' These are the spacing counterparts of the four offsets; with no metadata they read
        ''' Nothing until InitializeUnit runs from a constructor.
        ''' </summary>
        Public Shared FrontSpacingProperty As DependencyProperty = DependencyProperty.Register(NameOf(FrontSpacing), GetType(UnitViewModel), GetType(GroupAutoDimension))
        Public Shared BackSpacingProperty As DependencyProperty = DependencyProperty.Register(NameOf(BackSpacing), GetType(UnitViewModel), GetType(GroupAutoDimension))
        Public Shared LeftSpacingProperty As DependencyProperty = DependencyProperty.Register(NameOf(LeftSpacing), GetType(UnitViewModel), GetType(GroupAutoDimension))
        Public Shared RightSpacingProperty As DependencyProperty = DependencyProperty.Register(NameOf(RightSpacing), GetType(UnitViewModel), GetType(GroupAutoDimension))


        ''' <summary>
        ''' Only the second constructor assigns Layers and Styles, and it stores the caller's
        ''' collections themselves, so items added or removed elsewhere show up here, and changes
        ''' made here show up there.
        ''' </summary>
        Public Shared ReadOnly LayersProperty As DependencyProperty = DependencyProperty.Register(NameOf(Layers), GetType(ObservableCollection(Of LayerModel)), GetType(GroupAutoDimension))
        Public Shared ReadOnly StylesProperty As DependencyProperty = DependencyProperty.Register(NameOf(Styles), GetType(ObservableCollection(Of DimStyleModel)), GetType(GroupAutoDimension))


        ''' <summary>
        ''' Levels holds a copy of what DwgTools.GetLevels returns, made through the
        ''' ObservableCollection constructor that takes a sequence, so editing this collection
        ''' leaves that source unchanged.
        ''' </summary>
        Public Shared LevelsProperty As DependencyProperty = DependencyProperty.Register(NameOf(Levels), GetType(ObservableCollection(Of ProjectLevel)), GetType(GroupAutoDimension))
        ''' <summary>
        ''' The parameterless constructor sets SelLevel to a new empty ProjectLevel rather than to
        ''' one of the items in Levels.
        ''' </summary>
        Public Shared SelLevelProperty As DependencyProperty = DependencyProperty.Register(NameOf(SelLevel), GetType(ProjectLevel), GetType(GroupAutoDimension))

        ''' <summary>
        ''' The chosen group is held by name as a plain string, and both constructors start it as an
        ''' empty string rather than Nothing.
        ''' </summary>
        Public Shared SelGroupProperty As DependencyProperty = DependencyProperty.Register(NameOf(SelGroup), GetType(String), GetType(GroupAutoDimension))
        Public Shared SelLayerProperty As DependencyProperty = DependencyProperty.Register(NameOf(SelLayer), GetType(LayerModel), GetType(GroupAutoDimension))
        Public Shared SelStyleProperty As DependencyProperty = DependencyProperty.Register(NameOf(SelStyle), GetType(DimStyleModel), GetType(GroupAutoDimension))


        ''' <summary>
        ''' GetValue returns Object, which is converted implicitly to UnitViewModel; every wrapper
        ''' in this class follows the same pattern.
        ''' </summary>
        Public Property FrontOffset As UnitViewModel
            Get
                Return GetValue(FrontOffsetProperty)
            End Get
            Set(value As UnitViewModel)
                SetValue(FrontOffsetProperty, value)
            End Set
        End Property
        Public Property BackOffset As UnitViewModel
            Get
                Return GetValue(BackOffsetProperty)
            End Get
            Set(value As UnitViewModel)
                SetValue(BackOffsetProperty, value)
            End Set
        End Property
        Public Property LeftOffset As UnitViewModel
            Get
                Return GetValue(LeftOffsetProperty)
            End Get
            Set(value As UnitViewModel)
                SetValue(LeftOffsetProperty, value)
            End Set
        End Property
        Public Property RightOffset As UnitViewModel
            Get
                Return GetValue(RightOffsetProperty)
            End Get
            Set(value As UnitViewModel)
                SetValue(RightOffsetProperty, value)
            End Set
        End Property


        Public Property FrontSpacing As UnitViewModel
            Get
                Return GetValue(FrontSpacingProperty)
            End Get
            Set(value As UnitViewModel)
                SetValue(FrontSpacingProperty, value)
            End Set
        End Property
        Public Property BackSpacing As UnitViewModel
            Get
                Return GetValue(BackSpacingProperty)
            End Get
            Set(value As UnitViewModel)
                SetValue(BackSpacingProperty, value)
            End Set
        End Property
        Public Property LeftSpacing As UnitViewModel
            Get
                Return GetValue(LeftSpacingProperty)
            End Get
            Set(value As UnitViewModel)
                SetValue(LeftSpacingProperty, value)
            End Set
        End Property
        Public Property RightSpacing As UnitViewModel
            Get
                Return GetValue(RightSpacingProperty)
            End Get
            Set(value As UnitViewModel)
                SetValue(RightSpacingProperty, value)
            End Set
        End Property

        Public Property Levels As ObservableCollection(Of ProjectLevel)
            Get
                Return GetValue(LevelsProperty)
            End Get
            Set(value As ObservableCollection(Of ProjectLevel))
                SetValue(LevelsProperty, value)
            End Set
        End Property
        Public Property Layers As ObservableCollection(Of LayerModel)
            Get
                Return GetValue(LayersProperty)
            End Get
            Set(value As ObservableCollection(Of LayerModel))
                SetValue(LayersProperty, value)
            End Set
        End Property
        Public Property Styles As ObservableCollection(Of DimStyleModel)
            Get
                Return GetValue(StylesProperty)
            End Get
            Set(value As ObservableCollection(Of DimStyleModel))
                SetValue(StylesProperty, value)
            End Set
        End Property

        Public Property SelLevel As ProjectLevel
            Get
                Return GetValue(SelLevelProperty)
            End Get
            Set(value As ProjectLevel)
                SetValue(SelLevelProperty, value)
            End Set
        End Property
        Public Property SelGroup As String
            Get
                Return GetValue(SelGroupProperty)
            End Get
            Set(value As String)
                SetValue(SelGroupProperty, value)
            End Set
        End Property
        Public Property SelLayer As LayerModel
            Get
                Return GetValue(SelLayerProperty)
            End Get
            Set(value As LayerModel)
                SetValue(SelLayerProperty, value)
            End Set
        End Property
        Public Property SelStyle As DimStyleModel
            Get
                Return GetValue(SelStyleProperty)
            End Get
            Set(value As DimStyleModel)
                SetValue(SelStyleProperty, value)
            End Set
        End Property

        Sub New()
            ' Copies the levels into a new collection first; this constructor does not set Layers
            ' or Styles, so both stay Nothing until assigned.
            Levels = New ObservableCollection(Of ProjectLevel)(DwgTools.GetLevels())
            SelGroup = ""
            ' After this constructor SelLevel is never Nothing, though the new ProjectLevel is not
            ' one of the entries in Levels.
            SelLevel = New ProjectLevel
            InitializeUnit()
        End Sub

        ''' <summary>
        ''' Stores both collections by reference and leaves SelLevel unset, so it reads Nothing
        ''' until a caller or a binding assigns it.
        ''' </summary>
        Sub New(ByVal layers As ObservableCollection(Of LayerModel), ByVal dimStyles As ObservableCollection(Of DimStyleModel))
            Me.Layers = layers
            Me.Styles = dimStyles
            SelGroup = ""
            ' Levels is filled after Layers, Styles and SelGroup here, unlike in the first
            ' constructor; no property in this class has a change callback, so the order has no
            ' side effects.
            Levels = New ObservableCollection(Of ProjectLevel)(DwgTools.GetLevels())
            InitializeUnit()
        End Sub

        ''' <summary>
        ''' Because this is public, a caller can reset all eight values at any time. Each call
        ''' discards the previous instances: bindings on these properties pick up the new ones,
        ''' while code still holding an old instance keeps the old value.
        ''' </summary>
        Public Sub InitializeUnit()
            Me.FrontOffset = New UnitViewModel(Unit.NoUnit)
            Me.BackOffset = New UnitViewModel(Unit.NoUnit)
            Me.LeftOffset = New UnitViewModel(Unit.NoUnit)
            Me.RightOffset = New UnitViewModel(Unit.NoUnit)

            Me.FrontSpacing = New UnitViewModel(Unit.NoUnit)
            Me.BackSpacing = New UnitViewModel(Unit.NoUnit)
            Me.LeftSpacing = New UnitViewModel(Unit.NoUnit)
            Me.RightSpacing = New UnitViewModel(Unit.NoUnit)

        End Sub

    End Class
End Namespace
