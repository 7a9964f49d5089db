' Holds the per-drawing settings for automatic dimensioning, as WPF dependency properties that a
' view can bind to. The settings cover the target document, on/off flags, the layer and
' dimension-style lists with the current choice from each, and four offsets and four spacings for
' front, back, left and right. The constructor fills in every property except the two group lists
' and the two flags. The add and remove commands maintain ListGroupAutoDimension: rows are added
' from the current Layers and DimStyles, and removed according to the
' SelectedItemGroupAutoDimension collection.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.ViewModels
Imports GarbeRen.Logging

Namespace Models
    Public Class AutoDimSettings
        Inherits DependencyObject

        ''' <summary>
        ''' Every property here is registered without metadata, so its default is Nothing for object
        ''' types and False for the two Booleans. Each registered name matches its wrapper property
        ''' name, so rename both together.
        ''' </summary>
        Public Shared DocumentProperty As DependencyProperty = DependencyProperty.Register("Document", GetType(Document), GetType(AutoDimSettings))

        ''' <summary>
        ''' Stays False after construction, because the constructor never sets it; the same holds
        ''' for UseGroupAutoDim.
        ''' </summary>
        Public Shared UseAutoDimsProperty As DependencyProperty = DependencyProperty.Register("UseAutoDims", GetType(Boolean), GetType(AutoDimSettings))

        Public Shared UseGroupAutoDimProperty As DependencyProperty = DependencyProperty.Register("UseGroupAutoDim", GetType(Boolean), GetType(AutoDimSettings))

        ''' <summary>
        ''' Holds the layer choices. Each new GroupAutoDimension row is built from the collection
        ''' held here when the add command runs.
        ''' </summary>
        Public Shared ReadOnly LayersProperty As DependencyProperty = DependencyProperty.Register("Layers", GetType(ObservableCollection(Of LayerModel)), GetType(AutoDimSettings))

        Public Shared ReadOnly DimStylesProperty As DependencyProperty = DependencyProperty.Register("DimStyles", GetType(ObservableCollection(Of DimStyleModel)), GetType(AutoDimSettings))

        Public Shared AutoDimLayerProperty As DependencyProperty = DependencyProperty.Register("AutoDimLayer", GetType(LayerModel), GetType(AutoDimSettings))

        Public Shared DimStyleProperty As DependencyProperty = DependencyProperty.Register("DimStyle", GetType(DimStyleModel), GetType(AutoDimSettings))

        Public Shared FrontOffsetProperty As DependencyProperty = DependencyProperty.Register("FrontOffset", GetType(UnitViewModel), GetType(AutoDimSettings))

        Public Shared BackOffsetProperty As DependencyProperty = DependencyProperty.Register("BackOffset", GetType(UnitViewModel), GetType(AutoDimSettings))

        Public Shared LeftOffsetProperty As DependencyProperty = DependencyProperty.Register("LeftOffset", GetType(UnitViewModel), GetType(AutoDimSettings))

        Public Shared RightOffsetProperty As DependencyProperty = DependencyProperty.Register("RightOffset", GetType(UnitViewModel), GetType(AutoDimSettings))

        Public Shared FrontSpacingProperty As DependencyProperty = DependencyProperty.Register("FrontSpacing", GetType(UnitViewModel), GetType(AutoDimSettings))

        Public Shared BackSpacingProperty As DependencyProperty = DependencyProperty.Register("BackSpacing", GetType(UnitViewModel), GetType(AutoDimSettings))

        Public Shared LeftSpacingProperty As DependencyProperty = DependencyProperty.Register("LeftSpacing", GetType(UnitViewModel), GetType(AutoDimSettings))

        Public Shared RightSpacingProperty As DependencyProperty = DependencyProperty.Register("RightSpacing", GetType(UnitViewModel), GetType(AutoDimSettings))

        ''' <summary>
        ''' The constructor does not create this collection. It stays Nothing until the add command
        ''' first runs or a caller assigns it.
        ''' </summary>
        Public Shared ReadOnly ListGroupAutoDimensionProperty As DependencyProperty = DependencyProperty.Register("ListGroupAutoDimension", GetType(ObservableCollection(Of GroupAutoDimension)), GetType(AutoDimSettings))

        ''' <summary>
        ''' Registered as a collection rather than a single item, so several rows can be selected at
        ''' once. The remove command reads its contents.
        ''' </summary>
        Public Shared ReadOnly SelectedItemGroupAutoDimensionProperty As DependencyProperty = DependencyProperty.Register("SelectedItemGroupAutoDimension", GetType(ObservableCollection(Of GroupAutoDimension)), GetType(AutoDimSettings))

        ''' <summary>
        ''' Each getter returns the Object from GetValue and relies on implicit conversion to the
        ''' declared type. Storing a value of another type through SetValue makes the getter fail at
        ''' that conversion.
        ''' </summary>
        Public Property Document As Document
            Get
                Return GetValue(DocumentProperty)
            End Get
            Set(ByVal value As Document)
                SetValue(DocumentProperty, value)
            End Set
        End Property

        Public Property UseAutoDims As Boolean
            Get
                Return GetValue(UseAutoDimsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(UseAutoDimsProperty, value)
            End Set
        End Property

        Public Property UseGroupAutoDim As Boolean
            Get
                Return GetValue(UseGroupAutoDimProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(UseGroupAutoDimProperty, value)
            End Set
        End Property

        Public Property Layers As ObservableCollection(Of LayerModel)
            Get
                Return GetValue(LayersProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of LayerModel))
                SetValue(LayersProperty, value)
            End Set
        End Property

        Public Property DimStyles As ObservableCollection(Of DimStyleModel)
            Get
                Return GetValue(DimStylesProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of DimStyleModel))
                SetValue(DimStylesProperty, value)
            End Set
        End Property

        Public Property AutoDimLayer As LayerModel
            Get
                Return GetValue(AutoDimLayerProperty)
            End Get
            Set(ByVal value As LayerModel)
                SetValue(AutoDimLayerProperty, value)
            End Set
        End Property

        Public Property DimStyle As DimStyleModel
            Get
                Return GetValue(DimStyleProperty)
            End Get
            Set(ByVal value As DimStyleModel)
                SetValue(DimStyleProperty, value)
            End Set
        End Property

        Public Property FrontOffset As UnitViewModel
            Get
                Return GetValue(FrontOffsetProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(FrontOffsetProperty, value)
            End Set
        End Property

        Public Property BackOffset As UnitViewModel
            Get
                Return GetValue(BackOffsetProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(BackOffsetProperty, value)
            End Set
        End Property

        Public Property LeftOffset As UnitViewModel
            Get
                Return GetValue(LeftOffsetProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(LeftOffsetProperty, value)
            End Set
        End Property

        Public Property RightOffset As UnitViewModel
            Get
                Return GetValue(RightOffsetProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(RightOffsetProperty, value)
            End Set
        End Property

        Public Property FrontSpacing As UnitViewModel
            Get
                Return GetValue(FrontSpacingProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(FrontSpacingProperty, value)
            End Set
        End Property

        Public Property BackSpacing As UnitViewModel
            Get
                Return GetValue(BackSpacingProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(BackSpacingProperty, value)
            End Set
        End Property

        Public Property LeftSpacing As UnitViewModel
            Get
                Return GetValue(LeftSpacingProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(LeftSpacingProperty, value)
            End Set
        End Property

        Public Property RightSpacing As UnitViewModel
            Get
                Return GetValue(RightSpacingProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(RightSpacingProperty, value)
            End Set
        End Property

        Public Property ListGroupAutoDimension As ObservableCollection(Of GroupAutoDimension)
            Get
                Return GetValue(ListGroupAutoDimensionProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of GroupAutoDimension))
                SetValue(ListGroupAutoDimensionProperty, value)
            End Set
        End Property

        Public Property SelectedItemGroupAutoDimension As ObservableCollection(Of GroupAutoDimension)
            Get
                Return GetValue(SelectedItemGroupAutoDimensionProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of GroupAutoDimension))
                SetValue(SelectedItemGroupAutoDimensionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Every read builds a new RelayCommand, so the command object holds no state of its own.
        ''' Availability depends only on the current property values.
        ''' </summary>
        Public ReadOnly Property AddGroupAutoDimensionCommand As Input.ICommand
            Get
                Return New RelayCommand(AddressOf AddGroupAutoDimensionCommand_Execute,
                AddressOf AddGroupAutoDimensionCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Ignores its argument and always returns True, so adding is allowed even while Layers or
        ''' DimStyles are still empty.
        ''' </summary>
        Private Function AddGroupAutoDimensionCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function

        Private Sub AddGroupAutoDimensionCommand_Execute()
            LogService._logger.LogInformation($"{NameOf(AutoDimSettings)}.{NameOf(AddGroupAutoDimensionCommand_Execute)} START")
            ' Creates the list lazily, because the constructor leaves it as Nothing.
            If ListGroupAutoDimension Is Nothing Then ListGroupAutoDimension = New ObservableCollection(Of GroupAutoDimension)
            ' The new row is built from whatever Layers and DimStyles hold at this moment.
            ListGroupAutoDimension.Add(New GroupAutoDimension(Layers, DimStyles))
            LogService._logger.LogInformation($"{NameOf(AutoDimSettings)}.{NameOf(AddGroupAutoDimensionCommand_Execute)} END")
        End Sub

        Public ReadOnly Property RemoveGroupAutoDimensionCommand As Input.ICommand
            Get
                Return New RelayCommand(AddressOf RemoveGroupAutoDimensionCommand_Execute,
                AddressOf RemoveGroupAutoDimensionCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Enabled only when the selection exists and holds at least one row. A Nothing selection
        ''' counts the same as an empty one.
        ''' </summary>
        Private Function RemoveGroupAutoDimensionCommand_CanExecute(ByVal obj As Object) As Boolean
            If SelectedItemGroupAutoDimension IsNot Nothing AndAlso SelectedItemGroupAutoDimension.Count > 0 Then Return True Else Return False
        End Function

        Private Sub RemoveGroupAutoDimensionCommand_Execute(ByVal obj As Object)
            LogService._logger.LogInformation($"{NameOf(AutoDimSettings)}.{NameOf(RemoveGroupAutoDimensionCommand_Execute)} START")
            ' The selected rows are copied first, so the removal loop below never enumerates
            ' SelectedItemGroupAutoDimension itself. If that collection were
            ' ListGroupAutoDimension, or changed as rows left the list, enumerating it while
            ' removing would throw.
            Dim lstAutoDim As New List(Of GroupAutoDimension)

            For Each item As GroupAutoDimension In SelectedItemGroupAutoDimension
                lstAutoDim.Add(item)
            Next
            ' Each Remove takes out the first matching row. A selected row that is not in the list
            ' is skipped, since ObservableCollection.Remove just returns False.
            For Each item As GroupAutoDimension In lstAutoDim
                ListGroupAutoDimension.Remove(item)
            Next
            LogService._logger.LogInformation($"{NameOf(AutoDimSettings)}.{NameOf(RemoveGroupAutoDimensionCommand_Execute)} END")
        End Sub

        ''' <summary>
        ''' Only Document comes from the caller; the lists and the chosen layer and style start as
        ''' new, empty objects. A LayerModel or DimStyleModel built this way has no name set.
        ''' </summary>
        Public Sub New(ByVal doc As Document)
            Document = doc
            Layers = New ObservableCollection(Of LayerModel)
            DimStyles = New ObservableCollection(Of DimStyleModel)
            AutoDimLayer = New LayerModel
            DimStyle = New DimStyleModel
            ' Each of the eight offsets and spacings gets its own UnitViewModel with
            ' Unit.FullFeet, so editing one value does not change another.
            FrontOffset = New UnitViewModel(Unit.FullFeet)
            BackOffset = New UnitViewModel(Unit.FullFeet)
            LeftOffset = New UnitViewModel(Unit.FullFeet)
            RightOffset = New UnitViewModel(Unit.FullFeet)
            FrontSpacing = New UnitViewModel(Unit.FullFeet)
            BackSpacing = New UnitViewModel(Unit.FullFeet)
            LeftSpacing = New UnitViewModel(Unit.FullFeet)
            RightSpacing = New UnitViewModel(Unit.FullFeet)
        End Sub
    End Class
End Namespace
