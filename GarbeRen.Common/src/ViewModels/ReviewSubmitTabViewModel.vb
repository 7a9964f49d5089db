' Backs the review-and-submit step. It turns the settings held in GeneralTabViewModelData into
' display strings, using "None" or "Yes"/"No" in place of empty or false values. It also manages a
' list of tabs with one selected. Changing SelectedTab, whether through SelectTabCommand or the
' hamburger context menu, runs OnSelectedTabChanged, which syncs each tab's IsSelected flag,
' rebuilds the selected options of review tabs and adjusts ScrollOffset. The summary properties do
' not track their source, so UpdatePropertyChanged must be called after the general settings
' change, to make bindings re-read them and to rebuild the first tab's option list.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views

Namespace ViewModels
    Public Class ReviewSubmitTabViewModel
        Inherits DependencyObject
        Implements INotifyPropertyChanged

        Private Const ScrollStep As Double = 50

#Region "Dependency Properties"

        Public Shared ReadOnly TabsProperty As DependencyProperty =
            DependencyProperty.Register("Tabs", GetType(ObservableCollection(Of TabViewModel)),
                                        GetType(ReviewSubmitTabViewModel), New PropertyMetadata(New ObservableCollection(Of TabViewModel)()))

        Public Shared ReadOnly SelectedTabProperty As DependencyProperty =
            DependencyProperty.Register("SelectedTab", GetType(TabViewModel),
                                        GetType(ReviewSubmitTabViewModel), New PropertyMetadata(Nothing, AddressOf OnSelectedTabChanged))

        Public Shared ReadOnly ScrollOffsetProperty As DependencyProperty =
            DependencyProperty.Register("ScrollOffset", GetType(Double),
                                        GetType(ReviewSubmitTabViewModel), New PropertyMetadata(0.0))

        ''' <summary>
        ''' Has no default, so it is Nothing until assigned; every summary getter below reads it and
        ''' needs it set before bindings evaluate them.
        ''' </summary>
        Public Shared ReadOnly GeneralTabViewModelDataProperty As DependencyProperty =
            DependencyProperty.Register("GeneralTabViewModelData", GetType(GeneralTabViewModel), GetType(ReviewSubmitTabViewModel))

        Public Sub New()

        End Sub

        Public Property Tabs As ObservableCollection(Of TabViewModel)
            Get
                Return GetValue(TabsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of TabViewModel))
                SetValue(TabsProperty, value)
            End Set
        End Property

        Public Property SelectedTab As TabViewModel
            Get
                Return GetValue(SelectedTabProperty)
            End Get
            Set(ByVal value As TabViewModel)
                SetValue(SelectedTabProperty, value)
            End Set
        End Property

        Public Property ScrollOffset As Double
            Get
                Return GetValue(ScrollOffsetProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(ScrollOffsetProperty, value)
            End Set
        End Property

        Public Property GeneralTabViewModelData As GeneralTabViewModel
            Get
                Return GetValue(GeneralTabViewModelDataProperty)
            End Get
            Set(ByVal value As GeneralTabViewModel)
                SetValue(GeneralTabViewModelDataProperty, value)
            End Set
        End Property

#End Region

#Region "Properties"

        ''' <summary>
        ''' Each summary string falls back to "None" when the source value is null or empty, so the
        ''' review shows a placeholder instead of a blank.
        ''' </summary>
        Public ReadOnly Property SourceFolder As String
            Get
                Return IIf(String.IsNullOrEmpty(GeneralTabViewModelData.AssemblyTemplate), "None", GeneralTabViewModelData.AssemblyTemplate)
            End Get
        End Property

        Public ReadOnly Property JobName As String
            Get
                Return IIf(String.IsNullOrEmpty(GeneralTabViewModelData.JobName), "None", GeneralTabViewModelData.JobName)
            End Get
        End Property

        Public ReadOnly Property JobFolder As String
            Get
                Return IIf(String.IsNullOrEmpty(GeneralTabViewModelData.JobLocation), "None", GeneralTabViewModelData.JobLocation)
            End Get
        End Property

        Public ReadOnly Property OutputFolder As String
            Get
                Return IIf(String.IsNullOrEmpty(GeneralTabViewModelData.OutputLocation), "None", GeneralTabViewModelData.OutputLocation)
            End Get
        End Property

        Public ReadOnly Property EmailRecipient As String
            Get
                Return IIf(String.IsNullOrEmpty(GeneralTabViewModelData.EmailRecipient), "None", GeneralTabViewModelData.EmailRecipient)
            End Get
        End Property

        Private _showRemoteSolveOptions As Boolean = True
        ''' <summary>
        ''' Plain CLR property with its own backing field; notification is raised only when the
        ''' value actually changes, so assigning the same value again stays silent.
        ''' </summary>
        Public Property ShowRemoteSolveOptions As Boolean
            Get
                Return _showRemoteSolveOptions
            End Get
            Set(ByVal value As Boolean)
                If _showRemoteSolveOptions <> value Then
                    _showRemoteSolveOptions = value
                    RaisePropertyChanged("ShowRemoteSolveOptions")
                End If
            End Set
        End Property

        Public ReadOnly Property IsSolveOnGarberenRemote As String
            Get
                If GeneralTabViewModelData.IsSolveOnLspRemote Then
                    Return "Yes"
                Else
                    Return "No"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Joins the enabled export kinds in fixed order, adding ", " only once something precedes
        ''' it; for example, IFC and Connect enabled with FBX off gives "IFC, Connect", and nothing
        ''' enabled gives "None".
        ''' </summary>
        Public ReadOnly Property ExportFiles As String
            Get
                Dim returnValue As String = String.Empty
                If GeneralTabViewModelData.IsFBX Then
                    returnValue = returnValue & "FBX"
                End If
                If GeneralTabViewModelData.IsIFC Then
                    returnValue = returnValue & IIf(String.IsNullOrEmpty(returnValue), "", ", ") & "IFC"
                End If
                If GeneralTabViewModelData.IsConnect Then
                    returnValue = returnValue & IIf(String.IsNullOrEmpty(returnValue), "", ", ") & "Connect"
                End If
                If GeneralTabViewModelData.IsUploadToCloud Then
                    returnValue = returnValue & IIf(String.IsNullOrEmpty(returnValue), "", ", ") & "Cloud Model"
                End If
                Return IIf(String.IsNullOrEmpty(returnValue), "None", returnValue)
            End Get
        End Property

        Public ReadOnly Property IsMirrorProject As String
            Get
                If GeneralTabViewModelData.IsMirrorProject = True Then
                    Return "Yes"
                Else
                    Return "No"
                End If
            End Get
        End Property

        Public ReadOnly Property IsCollectDetails As String
            Get
                Return "No"
            End Get
        End Property

        Public ReadOnly Property OutputName As String
            Get
                Return IIf(String.IsNullOrEmpty(GeneralTabViewModelData.OutputName), "None", GeneralTabViewModelData.OutputName)
            End Get
        End Property

        ''' <summary>
        ''' Built the same way as ExportFiles: DWF and PDF on with DWFx off gives "DWF, PDF".
        ''' </summary>
        Public ReadOnly Property Format As String
            Get
                Dim returnValue As String = String.Empty
                If GeneralTabViewModelData.IsDWF = True Then
                    returnValue = returnValue & "DWF"
                End If
                If GeneralTabViewModelData.IsDWFx = True Then
                    returnValue = returnValue & IIf(String.IsNullOrEmpty(returnValue), "", ", ") & "DWFx"
                End If
                If GeneralTabViewModelData.IsPDF = True Then
                    returnValue = returnValue & IIf(String.IsNullOrEmpty(returnValue), "", ", ") & "PDF"
                End If
                Return IIf(String.IsNullOrEmpty(returnValue), "None", returnValue)
            End Get
        End Property

        Public ReadOnly Property IsJobPriorityHigh As String
            Get
                If GeneralTabViewModelData.IsJobPriorityHigh Then
                    Return "Yes"
                Else
                    Return "No"
                End If
            End Get
        End Property

#End Region

#Region "Event Handlers"

        ''' <summary>
        ''' Runs as the SelectedTab property-changed callback, so it fires on each SetValue that
        ''' changes the value, whichever path set it. Every tab's IsSelected is recomputed by
        ''' reference comparison, so only the selected tab ends up marked. Each tab whose Content is
        ''' a ReviewTabContent with a ReviewTabViewModel DataContext gets its option list rebuilt.
        ''' </summary>
        Private Shared Sub OnSelectedTabChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim vm = TryCast(d, ReviewSubmitTabViewModel)
            If vm Is Nothing Then Return

            ' Update IsSelected property for each tab
            For Each tab As TabViewModel In vm.Tabs
                tab.IsSelected = (tab Is vm.SelectedTab)
                Dim reviewTabVM = TryCast(TryCast(tab.Content, ReviewTabContent)?.DataContext, ReviewTabViewModel)
                RefreshSelectedOptions(reviewTabVM)
            Next
            vm.UpdateScrollPosition()
        End Sub

        ''' <summary>
        ''' Replaces SelectedOptions with a fresh collection before filling it, so the dependency
        ''' property change notifies bindings. If the unit tab or its options control is missing,
        ''' the review tab is left with an empty list. Selected options are added in group order,
        ''' then in option order within each group.
        ''' </summary>
        Private Shared Sub RefreshSelectedOptions(ByVal reviewTabVM As ReviewTabViewModel)
            If reviewTabVM Is Nothing Then Exit Sub

            reviewTabVM.SelectedOptions = New ObservableCollection(Of OptSel)
            Dim selOptsControl As ucSelectOptions = reviewTabVM.UnitTabViewModelData?.SelOptsControl
            If selOptsControl Is Nothing Then Exit Sub

            For Each group In selOptsControl.OptGroups
                For Each opt In group.OptSels
                    If opt.IsSelected Then
                        reviewTabVM.SelectedOptions.Add(opt)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Treats tabs as a vertical stack of 100-unit rows in a 400-unit viewport and moves
        ''' ScrollOffset only as far as needed to bring the selected row fully into view. For
        ''' example, index 5 gives itemTop 500; with ScrollOffset 0 the row's bottom, 600, exceeds
        ''' 400, so the offset becomes 200. Index 1 with offset 200 gives itemTop 100, above the
        ''' viewport, so the offset becomes 100.
        ''' </summary>
        Public Sub UpdateScrollPosition()
            ' Ensure the selected tab is visible in the ScrollViewer
            If SelectedTab Is Nothing Then Return

            Dim itemIndex As Integer = Tabs.IndexOf(SelectedTab)
            Dim itemHeight As Double = 100
            Dim itemTop As Double = itemIndex * itemHeight
            Dim viewportHeight As Double = 400


            If itemTop < ScrollOffset Then
                ScrollOffset = itemTop
            ElseIf itemTop + itemHeight > ScrollOffset + viewportHeight Then
                ScrollOffset = itemTop + itemHeight - viewportHeight
            End If
        End Sub

        ''' <summary>
        ''' A parameter that is not a TabViewModel sets SelectedTab to Nothing, which clears every
        ''' tab's IsSelected.
        ''' </summary>
        Private Sub SelectTabCommand_Execute(ByVal para As Object)
            SelectedTab = TryCast(para, TabViewModel)
        End Sub

        ''' <summary>
        ''' Builds a fresh context menu listing every tab, with the current one checked; clicking an
        ''' item assigns SelectedTab, which goes through OnSelectedTabChanged. Each lambda captures
        ''' its own iteration's tab, since a VB For Each variable is scoped per iteration.
        ''' </summary>
        Private Sub ShowHamburgerMenuCommand_Execute()
            Dim contextMenu As New ContextMenu()

            For Each tab As TabViewModel In Tabs
                Dim menuItem As New MenuItem With {.Header = tab.Header, .IsCheckable = True, .IsChecked = (tab Is SelectedTab)}
                AddHandler menuItem.Click, Sub(s, ev) Me.SelectedTab = tab
                contextMenu.Items.Add(menuItem)
            Next

            ' The menu is anchored to the element named ReviewHamburgerMenu inside the content of
            ' the last item in the open MultifamilySolveDialog's TabHeaderPanel. That item must be
            ' a TabViewModel, and when its content is Nothing the menu is built but never opened.
            Dim multifamilySolveDialog = Application.Current.Windows.OfType(Of MultifamilySolveDialog)().FirstOrDefault()
            Dim tabHeaderPanel = multifamilySolveDialog.TabHeaderPanel
            Dim menuTabContent As UserControl = CType(tabHeaderPanel.Items(tabHeaderPanel.Items.Count - 1), TabViewModel).Content
            If menuTabContent IsNot Nothing Then
                contextMenu.PlacementTarget = menuTabContent.FindName("ReviewHamburgerMenu")
                contextMenu.Placement = PlacementMode.Bottom
                contextMenu.IsOpen = True
            End If

        End Sub

#End Region

#Region "Commands"

        ''' <summary>
        ''' Each read creates a new RelayCommand, so bindings receive a new instance per evaluation.
        ''' </summary>
        Public ReadOnly Property ShowHamburgerMenuCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ShowHamburgerMenuCommand_Execute)
            End Get
        End Property

        Public ReadOnly Property SelectTabCommand As ICommand
            Get
                Return New RelayCommand(AddressOf SelectTabCommand_Execute)
            End Get
        End Property

#End Region

#Region "INotifyPropertyChanged"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Names are passed as literal strings and must match the property names exactly for
        ''' bindings to refresh.
        ''' </summary>
        Public Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Forces bindings to re-read every derived summary property, since they compute from
        ''' GeneralTabViewModelData without notifying on their own. Only the first tab is then
        ''' refreshed, so Tabs must hold at least one item. Unlike RefreshSelectedOptions, this
        ''' keeps the existing option list when the unit tab or its options control is missing.
        ''' </summary>
        Friend Sub UpdatePropertyChanged()
            RaisePropertyChanged("SourceFolder")
            RaisePropertyChanged("JobName")
            RaisePropertyChanged("JobFolder")
            RaisePropertyChanged("OutputFolder")
            RaisePropertyChanged("OutputName")
            RaisePropertyChanged("EmailRecipient")
            RaisePropertyChanged("IsSolveOnGarberenRemote")
            RaisePropertyChanged("ExportFiles")
            RaisePropertyChanged("IsMirrorProject")
            RaisePropertyChanged("IsCollectDetails")
            RaisePropertyChanged("Format")
            RaisePropertyChanged("IsJobPriorityHigh")

            Dim reviewTabVM = TryCast(TryCast(Tabs(0).Content, ReviewTabContent)?.DataContext, ReviewTabViewModel)
            If reviewTabVM Is Nothing Then Exit Sub
            Dim selOptsControl As ucSelectOptions = reviewTabVM.UnitTabViewModelData?.SelOptsControl
            If selOptsControl Is Nothing Then Exit Sub

            reviewTabVM.SelectedOptions = New ObservableCollection(Of OptSel)
            For Each group In selOptsControl.OptGroups
                For Each opt In group.OptSels
                    If opt.IsSelected Then
                        reviewTabVM.SelectedOptions.Add(opt)
                    End If
                Next
            Next
        End Sub

#End Region

    End Class

End Namespace
