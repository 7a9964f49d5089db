' Describes one entry in a list of option tools. It holds the entry's kind, a display label for
' that kind, a condition string, a checked flag, an error flag, a list of elements and one payload
' that depends on the kind: a layer, solve routine, lot sheet or file option. Each typed
' constructor maps the kind to its label through the same chain of comparisons against the
' constants here, stores the payload it was given and fills Elems. The parameterless constructor
' leaves Type at its default and TypeDisplay empty, giving a placeholder entry.
Imports System.Collections.ObjectModel
Imports System.Windows

Imports GarbeRen.Common.Models

Namespace Models
Public Class OptionTool
    Inherits DependencyObject

    ''' <summary>
    ''' These are the label texts the constructors assign to TypeDisplay, one for each kind they
    ''' recognise; any other kind is shown as "Unknown".
    ''' </summary>
    Public Const TypeDisplayObjectOption As String = "Object Option"
    Public Const TypeDisplayPropertyOption As String = "Property Option"
    Public Const TypeDisplayTextOption As String = "Text Option"
    Public Const TypeDisplayLocationOption As String = "Location Option"
    Public Const TypeDisplayPolyOption As String = "Poly Option"
    Public Const TypeDisplayLayerOption As String = "Layer Option"
    Public Const TypeDisplayFileOption As String = "File Option"
    Public Const TypeDisplaySolveRoutinesOption As String = "Solve Routines"
    Public Const TypeDisplayLotJobOption As String = "Lot Job"

    ''' <summary>
    ''' Every constructor sets this to True, so new entries start checked.
    ''' </summary>
    Public Property IsChecked As Boolean
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsCheckedProperty, Value)
        End Set
    End Property

    Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(OptionTool))

    ''' <summary>
    ''' Registered without metadata, so an entry made by the parameterless constructor holds the
    ''' enum's default value here.
    ''' </summary>
    Public Property Type As Enums.OptionToolType
        Get
            Return GetValue(TypeProperty)
        End Get
        Set(value As Enums.OptionToolType)
            SetValue(TypeProperty, value)
        End Set
    End Property
    Public Shared TypeProperty As DependencyProperty = DependencyProperty.Register("Type", GetType(Enums.OptionToolType), GetType(OptionTool))
    ''' <summary>
    ''' Only the constructors set this, from Type; assigning Type later does not update it.
    ''' </summary>
    Public Property TypeDisplay As String
        Get
            Return GetValue(TypeDisplayProperty)
        End Get
        Set(value As String)
            SetValue(TypeDisplayProperty, value)
        End Set
    End Property
    Public Shared TypeDisplayProperty As DependencyProperty = DependencyProperty.Register("TypeDisplay", GetType(String), GetType(OptionTool))
    ''' <summary>
    ''' Stored exactly as the constructor receives it; nothing in this class parses or checks it.
    ''' </summary>
    Public Property Condition As String
        Get
            Return GetValue(ConditionProperty)
        End Get
        Set(value As String)
            SetValue(ConditionProperty, value)
        End Set
    End Property
    Public Shared ConditionProperty As DependencyProperty = DependencyProperty.Register("Condition", GetType(String), GetType(OptionTool))
    ''' <summary>
    ''' The list constructor copies the given list into this collection, every other typed
    ''' constructor puts a single new ElementModel in it, and the parameterless constructor leaves
    ''' it empty.
    ''' </summary>
    Public Property Elems As ObservableCollection(Of ElementModel)
        Get
            Return GetValue(ElemsProperty)
        End Get
        Set(value As ObservableCollection(Of ElementModel))
            SetValue(ElemsProperty, value)
        End Set
    End Property
    Public Shared ElemsProperty As DependencyProperty = DependencyProperty.Register("Elems", GetType(ObservableCollection(Of ElementModel)), GetType(OptionTool))

    ''' <summary>
    ''' Payload for the constructor that takes a LayerModel; the other constructors leave it
    ''' Nothing.
    ''' </summary>
    Public Property Layer As LayerModel
        Get
            Return GetValue(LayerProperty)
        End Get
        Set(value As LayerModel)
            SetValue(LayerProperty, value)
        End Set
    End Property
    Public Shared LayerProperty As DependencyProperty = DependencyProperty.Register("Layer", GetType(LayerModel), GetType(OptionTool))

    ''' <summary>
    ''' Payload for the constructor that takes an AcadSolveRoutine; the other constructors leave it
    ''' Nothing.
    ''' </summary>
    Public Property AcadSolveRoutine As AcadSolveRoutine
        Get
            Return GetValue(AcadSolveRoutineProperty)
        End Get
        Set(value As AcadSolveRoutine)
            SetValue(AcadSolveRoutineProperty, value)
        End Set
    End Property
    Public Shared AcadSolveRoutineProperty As DependencyProperty = DependencyProperty.Register("AcadSolveRoutine", GetType(AcadSolveRoutine), GetType(OptionTool))

    ''' <summary>
    ''' Payload for the constructor that takes a LotSheet; the other constructors leave it Nothing.
    ''' </summary>
    Public Property LotSheet As LotSheet
        Get
            Return GetValue(LotSheetProperty)
        End Get
        Set(value As LotSheet)
            SetValue(LotSheetProperty, value)
        End Set
    End Property
    Public Shared LotSheetProperty As DependencyProperty = DependencyProperty.Register("LotSheet", GetType(LotSheet), GetType(OptionTool))

    ''' <summary>
    ''' Payload for the constructor that takes a FileOpt; the other constructors leave it Nothing.
    ''' </summary>
    Public Property FileOption As FileOpt
        Get
            Return GetValue(FileOptionProperty)
        End Get
        Set(value As FileOpt)
            SetValue(FileOptionProperty, value)
        End Set
    End Property
    Public Shared FileOptionProperty As DependencyProperty = DependencyProperty.Register("FileOption", GetType(FileOpt), GetType(OptionTool))

    ''' <summary>
    ''' Copied from the hasError argument of a typed constructor; the parameterless constructor
    ''' leaves it at False.
    ''' </summary>
    Public Property HasErrors As Boolean
        Get
            Return GetValue(HasErrorsProperty)
        End Get
        Set(value As Boolean)
            SetValue(HasErrorsProperty, value)
        End Set
    End Property
    Public Shared HasErrorsProperty As DependencyProperty = DependencyProperty.Register("HasErrors", GetType(Boolean), GetType(OptionTool))

    ''' <summary>
    ''' No constructor sets this, so it stays Nothing until a caller assigns it.
    ''' </summary>
    Public Property FileModel As FileModel
        Get
            Return GetValue(FileModelProperty)
        End Get
        Set(value As FileModel)
            SetValue(FileModelProperty, value)
        End Set
    End Property
    Public Shared FileModelProperty As DependencyProperty = DependencyProperty.Register("FileModel", GetType(FileModel), GetType(OptionTool))

    ''' <summary>
    ''' Placeholder entry: checked, with an empty label and condition and no elements, so reads of
    ''' Elems, TypeDisplay and Condition get values rather than Nothing.
    ''' </summary>
    Public Sub New()
        Me.IsChecked = True
        Me.TypeDisplay = ""
        Me.Condition = ""
        Me.Elems = New ObservableCollection(Of ElementModel)
    End Sub

    ''' <summary>
    ''' Builds an entry whose elements come from listElement. typeOption only chooses the label and
    ''' is not checked against the kind of argument, so any kind can be paired with an element list,
    ''' and every payload property stays Nothing.
    ''' </summary>
    Public Sub New(typeOption As Enums.OptionToolType, cond As String, listElement As List(Of ElementModel), hasError As Boolean)
        Me.IsChecked = True
        Me.Type = typeOption

        ' For example, Type = FileOption fails the earlier tests and sets "File Option", while a
        ' value that matches none of the nine tests gets "Unknown". The same chain is repeated in
        ' each of the five typed constructors, so a new kind has to be added to all of them to get
        ' its own label.
        If Me.Type = Enums.OptionToolType.ObjectOption Then
            Me.TypeDisplay = TypeDisplayObjectOption
        ElseIf Me.Type = Enums.OptionToolType.PropertyOption Then
            Me.TypeDisplay = TypeDisplayPropertyOption
        ElseIf Me.Type = Enums.OptionToolType.TextOption Then
            Me.TypeDisplay = TypeDisplayTextOption
        ElseIf Me.Type = Enums.OptionToolType.LocationOption Then
            Me.TypeDisplay = TypeDisplayLocationOption
        ElseIf Me.Type = Enums.OptionToolType.PolyOption Then
            Me.TypeDisplay = TypeDisplayPolyOption
        ElseIf Me.Type = Enums.OptionToolType.LayerOption Then
            Me.TypeDisplay = TypeDisplayLayerOption
        ElseIf Me.Type = Enums.OptionToolType.FileOption Then
            Me.TypeDisplay = TypeDisplayFileOption
        ElseIf Me.Type = Enums.OptionToolType.SolveRoutinesOption Then
            Me.TypeDisplay = TypeDisplaySolveRoutinesOption
        ElseIf Me.Type = Enums.OptionToolType.LotJobOption Then
            Me.TypeDisplay = TypeDisplayLotJobOption
        Else
            Me.TypeDisplay = "Unknown"
        End If

        Me.Condition = cond
        ' The ObservableCollection constructor copies the items, so later changes to listElement
        ' do not reach Elems. A Nothing list makes it throw ArgumentNullException.
        Me.Elems = New ObservableCollection(Of ElementModel)(listElement)
        Me.HasErrors = hasError
    End Sub
    ''' <summary>
    ''' Builds an entry that carries a layer; as in the other typed constructors, typeOption is not
    ''' checked against the payload.
    ''' </summary>
    Public Sub New(typeOption As Enums.OptionToolType, cond As String, layerModel As LayerModel, hasError As Boolean)
        Me.IsChecked = True
        Me.Type = typeOption

        If Me.Type = Enums.OptionToolType.ObjectOption Then
            Me.TypeDisplay = TypeDisplayObjectOption
        ElseIf Me.Type = Enums.OptionToolType.PropertyOption Then
            Me.TypeDisplay = TypeDisplayPropertyOption
        ElseIf Me.Type = Enums.OptionToolType.TextOption Then
            Me.TypeDisplay = TypeDisplayTextOption
        ElseIf Me.Type = Enums.OptionToolType.LocationOption Then
            Me.TypeDisplay = TypeDisplayLocationOption
        ElseIf Me.Type = Enums.OptionToolType.PolyOption Then
            Me.TypeDisplay = TypeDisplayPolyOption
        ElseIf Me.Type = Enums.OptionToolType.LayerOption Then
            Me.TypeDisplay = TypeDisplayLayerOption
        ElseIf Me.Type = Enums.OptionToolType.FileOption Then
            Me.TypeDisplay = TypeDisplayFileOption
        ElseIf Me.Type = Enums.OptionToolType.SolveRoutinesOption Then
            Me.TypeDisplay = TypeDisplaySolveRoutinesOption
        ElseIf Me.Type = Enums.OptionToolType.LotJobOption Then
            Me.TypeDisplay = TypeDisplayLotJobOption
        Else
            Me.TypeDisplay = "Unknown"
        End If

        Me.Condition = cond
        Me.Layer = layerModel
        Me.Elems = New ObservableCollection(Of ElementModel)
        ' A single blank ElementModel is added, so layer, solve-routine, lot-sheet and file
        ' entries start with exactly one item in Elems.
        Me.Elems.Add(New ElementModel)
        Me.HasErrors = hasError
    End Sub
    ''' <summary>
    ''' Builds an entry that carries a solve routine and leaves Layer, LotSheet and FileOption
    ''' Nothing.
    ''' </summary>
    Public Sub New(typeOption As Enums.OptionToolType, cond As String, asr As AcadSolveRoutine, hasError As Boolean)
        Me.IsChecked = True
        Me.Type = typeOption

        If Me.Type = Enums.OptionToolType.ObjectOption Then
            Me.TypeDisplay = TypeDisplayObjectOption
        ElseIf Me.Type = Enums.OptionToolType.PropertyOption Then
            Me.TypeDisplay = TypeDisplayPropertyOption
        ElseIf Me.Type = Enums.OptionToolType.TextOption Then
            Me.TypeDisplay = TypeDisplayTextOption
        ElseIf Me.Type = Enums.OptionToolType.LocationOption Then
            Me.TypeDisplay = TypeDisplayLocationOption
        ElseIf Me.Type = Enums.OptionToolType.PolyOption Then
            Me.TypeDisplay = TypeDisplayPolyOption
        ElseIf Me.Type = Enums.OptionToolType.LayerOption Then
            Me.TypeDisplay = TypeDisplayLayerOption
        ElseIf Me.Type = Enums.OptionToolType.FileOption Then
            Me.TypeDisplay = TypeDisplayFileOption
        ElseIf Me.Type = Enums.OptionToolType.SolveRoutinesOption Then
            Me.TypeDisplay = TypeDisplaySolveRoutinesOption
        ElseIf Me.Type = Enums.OptionToolType.LotJobOption Then
            Me.TypeDisplay = TypeDisplayLotJobOption
        Else
            Me.TypeDisplay = "Unknown"
        End If

        Me.Condition = cond
        Me.AcadSolveRoutine = asr
        Me.Elems = New ObservableCollection(Of ElementModel)
        Me.Elems.Add(New ElementModel)
        Me.HasErrors = hasError
    End Sub
    ''' <summary>
    ''' Builds an entry that carries a lot sheet and leaves the other payloads Nothing.
    ''' </summary>
    Public Sub New(typeOption As Enums.OptionToolType, cond As String, ls As LotSheet, hasError As Boolean)
        Me.IsChecked = True
        Me.Type = typeOption

        If Me.Type = Enums.OptionToolType.ObjectOption Then
            Me.TypeDisplay = TypeDisplayObjectOption
        ElseIf Me.Type = Enums.OptionToolType.PropertyOption Then
            Me.TypeDisplay = TypeDisplayPropertyOption
        ElseIf Me.Type = Enums.OptionToolType.TextOption Then
            Me.TypeDisplay = TypeDisplayTextOption
        ElseIf Me.Type = Enums.OptionToolType.LocationOption Then
            Me.TypeDisplay = TypeDisplayLocationOption
        ElseIf Me.Type = Enums.OptionToolType.PolyOption Then
            Me.TypeDisplay = TypeDisplayPolyOption
        ElseIf Me.Type = Enums.OptionToolType.LayerOption Then
            Me.TypeDisplay = TypeDisplayLayerOption
        ElseIf Me.Type = Enums.OptionToolType.FileOption Then
            Me.TypeDisplay = TypeDisplayFileOption
        ElseIf Me.Type = Enums.OptionToolType.SolveRoutinesOption Then
            Me.TypeDisplay = TypeDisplaySolveRoutinesOption
        ElseIf Me.Type = Enums.OptionToolType.LotJobOption Then
            Me.TypeDisplay = TypeDisplayLotJobOption
        Else
            Me.TypeDisplay = "Unknown"
        End If

        Me.Condition = cond
        Me.LotSheet = ls
        Me.Elems = New ObservableCollection(Of ElementModel)
        Me.Elems.Add(New ElementModel)
        Me.HasErrors = hasError
    End Sub
    ''' <summary>
    ''' Builds an entry that carries a file option and leaves the other payloads Nothing.
    ''' </summary>
    Public Sub New(typeOption As Enums.OptionToolType, cond As String, fOpt As FileOpt, hasError As Boolean)
        Me.IsChecked = True
        Me.Type = typeOption

        If Me.Type = Enums.OptionToolType.ObjectOption Then
            Me.TypeDisplay = TypeDisplayObjectOption
        ElseIf Me.Type = Enums.OptionToolType.PropertyOption Then
            Me.TypeDisplay = TypeDisplayPropertyOption
        ElseIf Me.Type = Enums.OptionToolType.TextOption Then
            Me.TypeDisplay = TypeDisplayTextOption
        ElseIf Me.Type = Enums.OptionToolType.LocationOption Then
            Me.TypeDisplay = TypeDisplayLocationOption
        ElseIf Me.Type = Enums.OptionToolType.PolyOption Then
            Me.TypeDisplay = TypeDisplayPolyOption
        ElseIf Me.Type = Enums.OptionToolType.LayerOption Then
            Me.TypeDisplay = TypeDisplayLayerOption
        ElseIf Me.Type = Enums.OptionToolType.FileOption Then
            Me.TypeDisplay = TypeDisplayFileOption
        ElseIf Me.Type = Enums.OptionToolType.SolveRoutinesOption Then
            Me.TypeDisplay = TypeDisplaySolveRoutinesOption
        ElseIf Me.Type = Enums.OptionToolType.LotJobOption Then
            Me.TypeDisplay = TypeDisplayLotJobOption
        Else
            Me.TypeDisplay = "Unknown"
        End If

        Me.Condition = cond
        Me.FileOption = fOpt
        Me.Elems = New ObservableCollection(Of ElementModel)
        Me.Elems.Add(New ElementModel)
        Me.HasErrors = hasError
    End Sub
End Class
End Namespace
