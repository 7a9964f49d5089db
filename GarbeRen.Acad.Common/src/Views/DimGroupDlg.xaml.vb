' WPF dialog that shows the GroupLevelDim list from DwgTools.GetListGroupLevelDim as bindable
' check-box items. The constructor fills CheckBoxItems and makes the window its own DataContext,
' so the XAML binds straight to CheckBoxItems, OkCommand and CancelCommand. OK closes with
' DialogResult True; Cancel closes without setting it.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Common
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging

Namespace Views
    Public Class DimGroupDlg
        Inherits System.Windows.Window

        ''' <summary>
        ''' As a dependency property, replacing the collection notifies any bound controls.
        ''' </summary>
        Public Shared ReadOnly CheckBoxItemsProperty As DependencyProperty =
            DependencyProperty.Register("CheckBoxItems", GetType(ObservableCollection(Of GroupLevelDim)), GetType(DimGroupDlg))
        Public Property CheckBoxItems() As ObservableCollection(Of GroupLevelDim)
            Get
                Return GetValue(CheckBoxItemsProperty)
            End Get
            Set(ByVal Value As ObservableCollection(Of GroupLevelDim))
                SetValue(CheckBoxItemsProperty, Value)
            End Set
        End Property


        Public ReadOnly Property OkCommand As ICommand
            Get
                ' Each read builds a new RelayCommand. Its CanExecute always returns True, so OK
                ' is never disabled.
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
            ' DialogResult stays unset, so ShowDialog returns False, the same as closing the
            ' window by its frame.
            Me.Close()
        End Sub

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.CheckBoxItems = DwgTools.GetListGroupLevelDim
            ' Binding paths in the XAML resolve against this window's own properties.
            Me.DataContext = Me
        End Sub

    End Class
End Namespace
