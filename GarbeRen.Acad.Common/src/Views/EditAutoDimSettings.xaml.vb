' WPF dialog for editing an AutoDimSettings object alongside lists of layers and dimension styles.
' All of these are dependency properties bound through the window itself as DataContext. The
' constructor sets none of them, so AutoDimSets, Layers and DimStyles stay Nothing until they are
' assigned after construction. OK closes with DialogResult True and Cancel closes without it;
' neither command validates or copies the settings.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GarbeRen.Acad.Common.Models
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Common
Imports GarbeRen.Logging


Namespace Views
    Public Class EditAutoDimSettings
        Inherits System.Windows.Window

        ''' <summary>
        ''' A new RelayCommand is built on each read. CanExecute returns True unconditionally, so OK
        ''' is always enabled.
        ''' </summary>
        Public ReadOnly Property OkCommand As ICommand
            Get
                Return New GarbeRen.Acad.Common.Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property

        Private Function OkCommand_CanExecute(obj As Object) As Boolean

            Return True
        End Function

        Private Sub OkCommand_Execute(obj As Object)
            'Sets the DialogResult to true
            Me.DialogResult = True
            Me.Close()
        End Sub

        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New GarbeRen.Acad.Common.Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property

        Private Function CancelCommand_CanExecute(obj As Object) As Boolean

            Return True
        End Function

        Private Sub CancelCommand_Execute(obj As Object)
            ' Leaves DialogResult unset, so ShowDialog returns False.
            Me.Close()
        End Sub

#Region "DEPENDENCY PROPERTIES"

        ''' <summary>
        ''' Dependency properties raise change notifications, so setting ErrorMessage or replacing a
        ''' collection after the window is shown updates bound controls.
        ''' </summary>
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
              DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditAutoDimSettings))
        Public Property ErrorMessage() As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(ByVal Value As String)
                SetValue(ErrorMessageProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Registered without metadata, so the default value is Nothing until something assigns it.
        ''' </summary>
        Public Shared ReadOnly AutoDimSetsProperty As DependencyProperty =
            DependencyProperty.Register("AutoDimSets", GetType(AutoDimSettings), GetType(EditAutoDimSettings))
        Public Property AutoDimSets() As AutoDimSettings
            Get
                Return GetValue(AutoDimSetsProperty)
            End Get
            Set(ByVal Value As AutoDimSettings)
                SetValue(AutoDimSetsProperty, Value)
            End Set
        End Property

        Public Shared ReadOnly LayersProperty As DependencyProperty =
            DependencyProperty.Register("Layers", GetType(ObservableCollection(Of LayerModel)), GetType(EditAutoDimSettings))
        Public Property Layers() As ObservableCollection(Of LayerModel)
            Get
                Return GetValue(LayersProperty)
            End Get
            Set(ByVal Value As ObservableCollection(Of LayerModel))
                SetValue(LayersProperty, Value)
            End Set
        End Property
        Public Shared ReadOnly DimStylesProperty As DependencyProperty =
            DependencyProperty.Register("DimStyles", GetType(ObservableCollection(Of DimStyleModel)), GetType(EditAutoDimSettings))
        Public Property DimStyles() As ObservableCollection(Of DimStyleModel)
            Get
                Return GetValue(DimStylesProperty)
            End Get
            Set(ByVal Value As ObservableCollection(Of DimStyleModel))
                SetValue(DimStylesProperty, Value)
            End Set
        End Property
#End Region
        Public lspecFile As String
        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.DataContext = Me

        End Sub

        ''' <summary>
        ''' Selecting all text on focus lets the user overwrite a value by typing instead of editing
        ''' around it. The sender must be a TextBox, or the implicit cast throws.
        ''' </summary>
        Private Sub TextBox_GotKeyboardFocus(sender As Object, e As Input.KeyboardFocusChangedEventArgs)
            Dim tb As TextBox = sender
            tb.SelectAll()

        End Sub

    End Class

End Namespace
