' Runs a multi-step dialog that first asks for a number of units and then shows a strip of tabs: a
' General tab, one tab per unit and a final Review + Submit tab. A valid positive count enables
' Submit, which builds every tab, and the navigation, scroll and selection state lives in
' dependency properties that the view binds to. Each tab's content control carries its own view
' model. The Review + Submit tab keeps one inner tab per unit that matches the outer unit tabs by
' position, so adding, removing, copying or clearing a unit must update both lists. Final submit
' fills obj and Units and then calls the close callback with True, and the remote-solve flags are
' recomputed whenever edit mode, dispatch or the queue path changes.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Interfaces
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views

Namespace ViewModels
    ''' <summary>
    ''' Derives from DependencyObject so that all bindable state can be held as dependency
    ''' properties, which ties each instance to the thread that created it.
    ''' </summary>
    Public Class MultifamilySolveViewModel
        Inherits DependencyObject

        ''' <summary>
        ''' Called with False on cancel and with True after final submit; the parameterless
        ''' constructor leaves it Nothing, which is why every call uses ?.Invoke.
        ''' </summary>
        Private ReadOnly closeAction As Action(Of Boolean)
        ''' <summary>
        ''' Receives the window size limits once the tab view appears; with the parameterless
        ''' constructor it is Nothing and no resize happens.
        ''' </summary>
        Private ReadOnly resizeAction As Action(Of WindowSize)
        ''' <summary>
        ''' Both constructors fall back to a new MessageBoxService, so this is set after
        ''' construction and confirmation prompts can be swapped out by passing another
        ''' implementation.
        ''' </summary>
        Private ReadOnly messageBoxService As IMessageBoxService
        ''' <summary>
        ''' Handed unchanged to every GeneralTabViewModel this class creates; with the parameterless
        ''' constructor it stays Nothing.
        ''' </summary>
        Private ReadOnly _checkIsMetric As Func(Of String, Boolean)

        ''' <summary>
        ''' Pixels moved per click of the scroll arrows; ScrollLeftCommand_Execute clamps at zero.
        ''' </summary>
        Private Const ScrollStep As Double = 50.0

        ''' <summary>
        ''' The tab kind is found by comparing header strings with these constants or with the "Unit
        ''' " and "Review" prefixes, so renaming a header changes which navigation, removal and
        ''' validation rules apply to that tab.
        ''' </summary>
        Public Const textHeaderGeneralTab As String = "General"
        Public Const textReviewAndSubmitTab As String = "Review + Submit"

        ' Dependency Properties 
        Public Shared ReadOnly CanScrollLeftProperty As DependencyProperty =
            DependencyProperty.Register("CanScrollLeft", GetType(Boolean), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(True))

        ''' <summary>
        ''' Set back to True on every selection change and then cleared when the General tab is
        ''' selected, so the view can disable the left arrow on the first tab.
        ''' </summary>
        Public Property CanScrollLeft As Boolean
            Get
                Return GetValue(CanScrollLeftProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(CanScrollLeftProperty, value)
            End Set
        End Property

        Public Shared ReadOnly CanScrollRightProperty As DependencyProperty =
            DependencyProperty.Register("CanScrollRight", GetType(Boolean), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(True))

        ''' <summary>
        ''' Cleared only when the Review + Submit tab becomes selected, which is always the last
        ''' tab.
        ''' </summary>
        Public Property CanScrollRight As Boolean
            Get
                Return GetValue(CanScrollRightProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(CanScrollRightProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The change callback revalidates on every edit; the callback does not run for the default
        ''' empty value, so before any typing IsSubmitEnabled keeps its own default of False.
        ''' </summary>
        Public Shared ReadOnly NumberOfUnitsProperty As DependencyProperty =
            DependencyProperty.Register("NumberOfUnits", GetType(String), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(String.Empty, AddressOf OnNumberOfUnitsChanged))

        ''' <summary>
        ''' Held as text so the box can show invalid input; SubmitCommand_Execute and
        ''' CreateReviewSubmitTabContent parse it with Integer.Parse and rely on ValidateInput
        ''' having accepted it first.
        ''' </summary>
        Public Property NumberOfUnits As String
            Get
                Return GetValue(NumberOfUnitsProperty)
            End Get
            Set(ByVal value As String)
                SetValue(NumberOfUnitsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
            DependencyProperty.Register("ErrorMessage", GetType(String), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(String.Empty))

        ''' <summary>
        ''' Written only by ValidateInput; empty means the current unit count was accepted.
        ''' </summary>
        Public Property ErrorMessage As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IsSubmitEnabledProperty As DependencyProperty =
            DependencyProperty.Register("IsSubmitEnabled", GetType(Boolean), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(False))

        ''' <summary>
        ''' SubmitCommand_CanExecute returns this value directly, so the prompt's Submit button
        ''' follows ValidateInput.
        ''' </summary>
        Public Property IsSubmitEnabled As Boolean
            Get
                Return GetValue(IsSubmitEnabledProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsSubmitEnabledProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowPromptProperty As DependencyProperty =
            DependencyProperty.Register("ShowPrompt", GetType(Boolean), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(True))

        ''' <summary>
        ''' True while the unit-count prompt is shown; SubmitCommand_Execute sets it to False at the
        ''' same time as it shows the tabs.
        ''' </summary>
        Public Property ShowPrompt As Boolean
            Get
                Return GetValue(ShowPromptProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowPromptProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowTabsProperty As DependencyProperty =
            DependencyProperty.Register("ShowTabs", GetType(Boolean), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(False, AddressOf OnShowTabsChanged))

        ''' <summary>
        ''' The callback only runs when the value actually changes, so the window is resized once,
        ''' when the view switches from prompt to tabs.
        ''' </summary>
        Private Shared Sub OnShowTabsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim vm = TryCast(d, MultifamilySolveViewModel)
            vm?.UpdateWindowSize()
        End Sub

        ''' <summary>
        ''' Set to True by SubmitCommand_Execute; IsInputErrors skips all checks while this is
        ''' False.
        ''' </summary>
        Public Property ShowTabs As Boolean
            Get
                Return GetValue(ShowTabsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowTabsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly TabsProperty As DependencyProperty =
            DependencyProperty.Register("Tabs", GetType(ObservableCollection(Of TabViewModel)), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(New ObservableCollection(Of TabViewModel)()))

        ''' <summary>
        ''' The view model keeps this order: index 0 is General, indexes 1 to N are Unit 1 to Unit
        ''' N, and the last entry is Review + Submit. Several methods index by position and depend
        ''' on it.
        ''' </summary>
        Public Property Tabs As ObservableCollection(Of TabViewModel)
            Get
                Return GetValue(TabsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of TabViewModel))
                SetValue(TabsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly SelectedTabProperty As DependencyProperty =
            DependencyProperty.Register("SelectedTab", GetType(TabViewModel), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(Nothing, AddressOf OnSelectedTabChanged))

        ''' <summary>
        ''' Changing this runs OnSelectedTabChanged, which syncs each tab's IsSelected flag, the
        ''' scroll arrows and the scroll offset.
        ''' </summary>
        Public Property SelectedTab As TabViewModel
            Get
                Return DirectCast(GetValue(SelectedTabProperty), TabViewModel)
            End Get
            Set(ByVal value As TabViewModel)
                SetValue(SelectedTabProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ScrollOffsetProperty As DependencyProperty =
            DependencyProperty.Register("ScrollOffset", GetType(Double), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(0.0))

        ''' <summary>
        ''' Horizontal offset of the tab header strip; the arrow commands and UpdateScrollPosition
        ''' move it, and ScrollLeftCommand_Execute keeps it at zero or above.
        ''' </summary>
        Public Property ScrollOffset As Double
            Get
                Return GetValue(ScrollOffsetProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(ScrollOffsetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Filled only by SaveUnitTabCollection during final submit, so callers should read it
        ''' after the close callback reports True.
        ''' </summary>
        Public Property Units As ObservableCollection(Of UnitTabViewModel)
            Get
                Return GetValue(UnitsProperty)
            End Get
            Set(value As ObservableCollection(Of UnitTabViewModel))
                SetValue(UnitsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly UnitsProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Units), GetType(ObservableCollection(Of UnitTabViewModel)), GetType(MultifamilySolveViewModel),
                                    New PropertyMetadata(New ObservableCollection(Of UnitTabViewModel)))

        ''' <summary>
        ''' Assigned the General tab's view model by SaveTemplateFile during final submit; until
        ''' then it holds Nothing.
        ''' </summary>
        Public Property obj As Object
            Get
                Return GetValue(objProperty)
            End Get
            Set(value As Object)
                SetValue(objProperty, value)
            End Set
        End Property

        Public Shared ReadOnly objProperty As DependencyProperty = DependencyProperty.Register("obj", GetType(Object), GetType(MultifamilySolveViewModel), New PropertyMetadata(Nothing))

        Public Shared ReadOnly IsInputErrorProperty As DependencyProperty =
            DependencyProperty.Register("IsInputError", GetType(Boolean), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(False))

        ''' <summary>
        ''' Cached result of the last IsInputErrors call; NextCommand_CanExecute reads this cached
        ''' value instead of checking every tab again.
        ''' </summary>
        Public Property IsInputError As Boolean
            Get
                Return GetValue(IsInputErrorProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsInputErrorProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' IsDispatch, IsEditMode and DispatchQueue share one recalculation, so changing any one of
        ''' them refreshes both remote-solve flags.
        ''' </summary>
        Public Shared ReadOnly IsDispatchProperty As DependencyProperty =
       DependencyProperty.Register("IsDispatch", GetType(Boolean), GetType(MultifamilySolveViewModel),
       New PropertyMetadata(False, AddressOf OnRemoteSolveInputChanged))
        Public Shared ReadOnly IsEditModeProperty As DependencyProperty =
            DependencyProperty.Register("IsEditMode", GetType(Boolean), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(False, AddressOf OnRemoteSolveInputChanged))
        Public Shared ReadOnly DispatchQueueProperty As DependencyProperty =
            DependencyProperty.Register("DispatchQueue", GetType(String), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(String.Empty, AddressOf OnDispatchQueueChanged))

        ''' <summary>
        ''' Written only by RecalculateRemoteSolveState: True when not in edit mode and the queue
        ''' folder exists.
        ''' </summary>
        Public Shared ReadOnly IsRemoteSolveAvailableProperty As DependencyProperty =
            DependencyProperty.Register("IsRemoteSolveAvailable", GetType(Boolean), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(False))

        ''' <summary>
        ''' Defaults to True and is also copied into the Review + Submit view model, both when that
        ''' tab is created and on each recalculation.
        ''' </summary>
        Public Shared ReadOnly ShowRemoteSolveOptionsProperty As DependencyProperty =
            DependencyProperty.Register("ShowRemoteSolveOptions", GetType(Boolean), GetType(MultifamilySolveViewModel),
            New PropertyMetadata(True))

        Public Property IsDispatch As Boolean
            Get
                Return GetValue(IsDispatchProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsDispatchProperty, value)
            End Set
        End Property

        Public Property IsEditMode As Boolean
            Get
                Return GetValue(IsEditModeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsEditModeProperty, value)
            End Set
        End Property

        Public Property DispatchQueue As String
            Get
                Return GetValue(DispatchQueueProperty)
            End Get
            Set(ByVal value As String)
                SetValue(DispatchQueueProperty, value)
            End Set
        End Property

        Public Property IsRemoteSolveAvailable As Boolean
            Get
                Return GetValue(IsRemoteSolveAvailableProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsRemoteSolveAvailableProperty, value)
            End Set
        End Property

        Public Property ShowRemoteSolveOptions As Boolean
            Get
                Return GetValue(ShowRemoteSolveOptionsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowRemoteSolveOptionsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A Nothing new value becomes a Nothing string, which ValidateInput handles the same as
        ''' empty text.
        ''' </summary>
        Private Shared Sub OnNumberOfUnitsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim vm = TryCast(d, MultifamilySolveViewModel)
            vm?.ValidateInput(e.NewValue?.ToString())
        End Sub

        Private Shared Sub OnDispatchQueueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            RecalculateRemoteSolveState(TryCast(d, MultifamilySolveViewModel))
        End Sub

        Private Shared Sub OnRemoteSolveInputChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            RecalculateRemoteSolveState(TryCast(d, MultifamilySolveViewModel))
        End Sub

        ''' <summary>
        ''' Example: IsEditMode False, IsDispatch True and DispatchQueue naming an existing folder
        ''' give IsRemoteSolveAvailable True and ShowRemoteSolveOptions False; turning on edit mode
        ''' makes both False.
        ''' </summary>
        Private Shared Sub RecalculateRemoteSolveState(vm As MultifamilySolveViewModel)
            If vm Is Nothing Then
                Return
            End If

            vm.IsRemoteSolveAvailable = Not vm.IsEditMode AndAlso QueueFolderExists(vm.DispatchQueue)
            vm.ShowRemoteSolveOptions = Not vm.IsEditMode AndAlso Not vm.IsDispatch

            ' The Review + Submit tab is expected to be last. Before the tabs are built the
            ' collection is empty, the chain yields Nothing, and the review view model is simply
            ' not updated.
            Dim reviewTab = TryCast(TryCast(vm.Tabs?.LastOrDefault()?.Content, ReviewSubmitTabContent)?.DataContext, ReviewSubmitTabViewModel)
            If reviewTab IsNot Nothing Then
                reviewTab.ShowRemoteSolveOptions = vm.ShowRemoteSolveOptions
            End If
        End Sub

        ''' <summary>
        ''' Any exception from the path check counts as a missing folder, so a bad path disables
        ''' remote solve instead of throwing out of a property callback.
        ''' </summary>
        Private Shared Function QueueFolderExists(queuePath As String) As Boolean
            If String.IsNullOrWhiteSpace(queuePath) Then
                Return False
            End If

            Try
                Return Directory.Exists(queuePath)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Examples: "" or "  " asks for a number; "0", "-3", "2.5", "abc" or a value too large for
        ''' Integer gives the positive-integer message; "12" clears the message and enables Submit.
        ''' Surrounding spaces such as " 5 " still parse.
        ''' </summary>
        Private Sub ValidateInput(input As String)
            If String.IsNullOrWhiteSpace(input) Then
                ErrorMessage = "Please enter a number."
                IsSubmitEnabled = False
            Else
                Dim number As Integer
                If Integer.TryParse(input, number) AndAlso number > 0 Then
                    ErrorMessage = String.Empty
                    IsSubmitEnabled = True
                Else
                    ErrorMessage = "Please enter a valid positive integer."
                    IsSubmitEnabled = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only the switch to the tab view resizes; setting ShowTabs back to False leaves the
        ''' window as it is.
        ''' </summary>
        Private Sub UpdateWindowSize()
            If ShowTabs Then
                ' Width, MinWidth, MaxWidth
                resizeAction?.Invoke(New WindowSize(750, 1200, 800))
            End If
        End Sub

        ''' <summary>
        ''' Each change first sets both scroll flags to True and then clears one of them for the
        ''' first or last tab, so a middle tab always gets both arrows.
        ''' </summary>
        Private Shared Sub OnSelectedTabChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim vm = TryCast(d, MultifamilySolveViewModel)
            vm.CanScrollLeft = True
            vm.CanScrollRight = True

            If vm IsNot Nothing Then
                ' The tabs are compared by reference, so exactly the selected instance gets
                ' IsSelected True even if two tabs share a header.
                For Each tab As TabViewModel In vm.Tabs
                    tab.IsSelected = (tab Is vm.SelectedTab)
                Next

                ' Entering the review tab refreshes its view model so it shows edits made on the
                ' unit tabs since it was last viewed.
                If vm.SelectedTab.Header = textReviewAndSubmitTab Then
                    vm.CanScrollRight = False

                    ' Get the ReviewSubmitTabContent's DataContext, which is the ReviewSubmitTabViewModel
                    Dim reviewSubmitVM = DirectCast(DirectCast(vm.SelectedTab.Content, ReviewSubmitTabContent).DataContext, ReviewSubmitTabViewModel)
                    reviewSubmitVM.UpdatePropertyChanged()
                End If

                If vm.SelectedTab.Header = textHeaderGeneralTab Then
                    vm.CanScrollLeft = False
                End If
                ' Runs after the flags are set so the header strip scrolls the newly selected tab
                ' into view.
                vm.UpdateScrollPosition()
            End If

        End Sub

        ''' <summary>
        ''' Uses a fixed tab width of 100 and a viewport of 400 instead of measuring the controls.
        ''' Example: index 5 gives position 500; with offset 0, 600 is past 400, so the offset
        ''' becomes 200. Index 1 with offset 200 gives position 100, which is below 200, so the
        ''' offset becomes 100.
        ''' </summary>
        Private Sub UpdateScrollPosition()
            If SelectedTab Is Nothing Then
                Return
            End If

            Dim selectedIndex As Integer = Tabs.IndexOf(SelectedTab)
            Dim tabWidth As Double = 100.0
            Dim selectedTabPosition As Double = selectedIndex * tabWidth
            Dim viewportWidth As Double = 400.0

            If selectedTabPosition < ScrollOffset Then
                ScrollOffset = selectedTabPosition
            ElseIf selectedTabPosition + tabWidth > ScrollOffset + viewportWidth Then
                ScrollOffset = selectedTabPosition + tabWidth - viewportWidth
            End If
        End Sub

        ''' <summary>
        ''' Every command getter builds a new RelayCommand on each read, so callers should not
        ''' compare command instances or keep state in them.
        ''' </summary>
        Public ReadOnly Property SubmitCommand As ICommand
            Get
                Return New RelayCommand(AddressOf SubmitCommand_Execute, AddressOf SubmitCommand_CanExecute)
            End Get
        End Property

        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property

        Public ReadOnly Property SubmitFinalCommand As ICommand
            Get
                Return New RelayCommand(AddressOf SubmitFinalCommand_Execute, AddressOf SubmitFinalCommand_CanExecute)
            End Get
        End Property

        Public ReadOnly Property ScrollLeftCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ScrollLeftCommand_Execute)
            End Get
        End Property

        Public ReadOnly Property ScrollRightCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ScrollRightCommand_Execute)
            End Get
        End Property

        Public ReadOnly Property AddTabCommand As ICommand
            Get
                Return New RelayCommand(AddressOf AddTabCommand_Execute, AddressOf AddTabCommand_CanExecute)
            End Get
        End Property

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

        Public ReadOnly Property RemoveTabCommand As ICommand
            Get
                Return New RelayCommand(AddressOf RemoveTabCommand_Execute, AddressOf RemoveTabCommand_CanExecute)
            End Get
        End Property

        Public ReadOnly Property CopyTabCommand As ICommand
            Get
                Return New RelayCommand(AddressOf CopyTabCommand_Execute, AddressOf CopyTabCommand_CanExecute)
            End Get
        End Property

        Public ReadOnly Property ClearTabCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ClearTabCommand_Execute, AddressOf ClearTabCommand_CanExecute)
            End Get
        End Property

        Public ReadOnly Property PreviousCommand As ICommand
            Get
                Return New RelayCommand(AddressOf PreviousCommand_Execute, AddressOf PreviousCommand_CanExecute)
            End Get
        End Property

        Public ReadOnly Property NextCommand As ICommand
            Get
                Return New RelayCommand(AddressOf NextCommand_Execute, AddressOf NextCommand_CanExecute)
            End Get
        End Property

        Public ReadOnly Property ReviewSubmitCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ReviewSubmitCommand_Execute, AddressOf ReviewSubmitCommand_CanExecute)
            End Get
        End Property

        Private Function SubmitCommand_CanExecute(obj As Object) As Boolean
            Return IsSubmitEnabled
        End Function

        ''' <summary>
        ''' Order matters: the General and unit tabs must be in Tabs before
        ''' CreateReviewSubmitTabContent runs, because it reads Tabs(0) and Tabs(i) by position. For
        ''' 3 units the result is General, Unit 1, Unit 2, Unit 3, Review + Submit.
        ''' </summary>
        Private Sub SubmitCommand_Execute()

            ShowPrompt = False
            ' Switching ShowTabs to True fires OnShowTabsChanged, which applies the tab-view
            ' window size.
            ShowTabs = True

            ' Integer.Parse is reached only after SubmitCommand_CanExecute, through ValidateInput,
            ' has required a positive integer.
            Dim unitTotal As Integer = Integer.Parse(NumberOfUnits)
            ' Clearing first means a second submit rebuilds the tabs instead of appending to them.
            Tabs.Clear()

            Dim generalTab As New TabViewModel() With {
                .Header = textHeaderGeneralTab,
                .Content = CreateGeneralTabContent()
            }
            Tabs.Add(generalTab)

            For i As Integer = 1 To unitTotal
                Dim unitTab As New TabViewModel() With {
                    .Header = $"Unit {i}",
                    .Content = CreateUnitTabContent(i)
                }
                Tabs.Add(unitTab)
            Next

            Dim reviewSubmitTab As New TabViewModel() With {
                .Header = textReviewAndSubmitTab,
                .Content = CreateReviewSubmitTabContent()
            }
            Tabs.Add(reviewSubmitTab)

            ' Selecting General runs OnSelectedTabChanged, which turns off the left arrow and
            ' resets the scroll offset.
            SelectedTab = generalTab

        End Sub

        Private Function CancelCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        Private Sub CancelCommand_Execute()
            closeAction?.Invoke(False)
        End Sub

        ''' <summary>
        ''' Runs a full validation on each query, which also refreshes IsInputError for the Next
        ''' button.
        ''' </summary>
        Private Function SubmitFinalCommand_CanExecute(obj As Object) As Boolean
            If SelectedTab Is Nothing Then
                Return False
            End If

            Return Not IsInputErrors() AndAlso SelectedTab.Header.StartsWith("Review")
        End Function

        ''' <summary>
        ''' Checks the General tab and every tab whose header starts with "Unit ", without stopping
        ''' at the first error, and stores the result in IsInputError. While the prompt is still
        ''' shown it reports no errors.
        ''' </summary>
        Private Function IsInputErrors() As Boolean

            Dim hasErrors As Boolean = False

            If ShowTabs Then

                Dim generalTab = Tabs.FirstOrDefault(Function(t) t.Header = textHeaderGeneralTab)
                If generalTab IsNot Nothing Then
                    Dim generalTabViewModel = DirectCast(TryCast(generalTab.Content, GeneralTabContent)?.DataContext, GeneralTabViewModel)
                    If generalTabViewModel IsNot Nothing AndAlso generalTabViewModel.HasErrors Then
                        hasErrors = True
                    End If
                End If

                ' Unit tabs are found by header prefix, so a tab renamed away from "Unit n" would
                ' no longer be checked.
                For Each unitTab In Tabs.Where(Function(t) t.Header.StartsWith("Unit "))
                    Dim unitTabViewModel = DirectCast(TryCast(unitTab.Content, UnitTabContent)?.DataContext, UnitTabViewModel)
                    If unitTabViewModel IsNot Nothing AndAlso unitTabViewModel.HasErrors Then
                        hasErrors = True
                    End If
                Next
            End If
            IsInputError = hasErrors
            Return hasErrors
        End Function

        ''' <summary>
        ''' obj and Units are filled before the close callback runs, so a caller that reacts to True
        ''' can read both.
        ''' </summary>
        Private Sub SubmitFinalCommand_Execute()
            ' only exists on the Review Tab
            SaveTemplateFile()
            SaveUnitTabCollection()
            closeAction?.Invoke(True)
        End Sub

        ''' <summary>
        ''' Units cannot be added in edit mode.
        ''' </summary>
        Private Function AddTabCommand_CanExecute(obj As Object) As Boolean
            If IsEditMode Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Example: General, Unit 1, Unit 2, Review + Submit gives unitCount 2, so a new "Unit 3"
        ''' goes in at index 3, just before the review tab. This needs Review + Submit to be last
        ''' and unit headers to be numbered without gaps, which RemoveTabCommand_Execute keeps by
        ''' renumbering.
        ''' </summary>
        Private Sub AddTabCommand_Execute()
            Dim unitCount = Tabs.Where(Function(t) t.Header.StartsWith("Unit ")).Count()

            Dim newTab = New TabViewModel() With {
                .Header = $"Unit {unitCount + 1}",
                .Content = CreateUnitTabContent(unitCount + 1)
            }

            Tabs.Insert(Tabs.Count - 1, newTab)

            ' The new tab is selected before its inner review tab exists; nothing in the selection
            ' path reads the inner tabs.
            SelectedTab = newTab

            ' Appends the matching inner review tab so the inner list keeps the same order as the
            ' outer unit tabs.
            AddUnitTabWithinReviewSubmitTab(newTab)
        End Sub


        ''' <summary>
        ''' Builds a new menu on every call with one checkable item per tab; each click closure
        ''' keeps its own loop tab, so a click selects that tab.
        ''' </summary>
        Private Sub ShowHamburgerMenuCommand_Execute()
            Dim contextMenu As New ContextMenu()

            For Each tab As TabViewModel In Tabs
                Dim menuItem As New MenuItem() With {
                    .Header = tab.Header,
                    .IsCheckable = True,
                    .IsChecked = (tab Is SelectedTab)
                }
                AddHandler menuItem.Click, Sub(s, ev)
                                               SelectedTab = tab
                                           End Sub
                contextMenu.Items.Add(menuItem)
            Next

            ' The menu is anchored to the HamburgerMenu element of the first open
            ' MultifamilySolveDialog; if no such window is open, the menu is built but never
            ' shown.
            Dim openForm = Application.Current.Windows.OfType(Of MultifamilySolveDialog)().FirstOrDefault()
            If openForm IsNot Nothing Then
                contextMenu.PlacementTarget = openForm.FindName("HamburgerMenu")
                contextMenu.Placement = PlacementMode.Bottom
                contextMenu.IsOpen = True
            End If
        End Sub

        Private Sub ScrollRightCommand_Execute()
            ScrollOffset += ScrollStep
        End Sub

        Private Sub ScrollLeftCommand_Execute()
            ' Example: offset 30 minus a step of 50 is clamped to 0, not -20.
            ScrollOffset = Math.Max(0, ScrollOffset - ScrollStep)
        End Sub


        ''' <summary>
        ''' The parameter is the tab bound to the clicked header; anything that is not a
        ''' TabViewModel becomes Nothing.
        ''' </summary>
        Private Sub SelectTabCommand_Execute(para As Object)
            SelectedTab = TryCast(para, TabViewModel)
        End Sub

        ''' <summary>
        ''' Blocked in edit mode, and allowed only for unit tabs while more than three tabs exist.
        ''' With General, Unit 1, Unit 2 and Review + Submit (four tabs) a unit can be removed; with
        ''' a single unit (three tabs) it cannot.
        ''' </summary>
        Private Function RemoveTabCommand_CanExecute(obj As Object) As Boolean
            If IsEditMode Then
                Return False
            End If

            Dim tabToRemove = TryCast(obj, TabViewModel)
            If tabToRemove Is Nothing Then
                Return False
            End If
            ' User needs to keep at least two Unit Tabs and cannot remove other tabs
            Return Tabs.Count > 3 AndAlso tabToRemove.Header.StartsWith("Unit ")
        End Function

        ''' <summary>
        ''' Asks first and then repeats the CanExecute checks. Example: removing Unit 2 of three at
        ''' index 2 renames old Unit 3 to Unit 2, selects the tab now at index 2 and removes inner
        ''' review tab 1.
        ''' </summary>
        Private Sub RemoveTabCommand_Execute(obj As Object)
            Dim tab = TryCast(obj, TabViewModel)
            Dim confirmation As MessageBoxResult =
                messageBoxService.Show($"Are you sure you want to delete '{tab.Header}'?", "Confirm Deletion", MessageBoxButton.YesNo, MessageBoxImage.Warning)
            ' Only an explicit No cancels; any other result goes on to the removal.
            If confirmation = MessageBoxResult.No Then
                Return
            End If

            If Tabs.Count > 3 AndAlso (tab?.Header.StartsWith("Unit ")) Then

                ' Taken before removal because the same index drives both the new selection and
                ' the inner review tab to remove.
                Dim index = Tabs.IndexOf(tab)
                Tabs.Remove(tab)

                ' Renumbering keeps headers gap-free, which AddTabCommand_Execute,
                ' ClearTabCommand_Execute and the inner review list all rely on.
                Dim unitCounter As Integer = 1
                For Each unitTab In Tabs.Where(Function(t) t.Header.StartsWith("Unit ")).ToList()
                    unitTab.Header = $"Unit {unitCounter}"
                    unitCounter += 1
                Next

                If Tabs.Count > 0 Then
                    ' If the removed tab was the last one before Review, falling back to the final
                    ' index would select Review; with a unit removed, index is always below Count.
                    If index >= Tabs.Count Then
                        SelectedTab = Tabs(Tabs.Count - 1)
                    Else
                        SelectedTab = Tabs(index)
                    End If
                End If

                ' Passes the outer index; since General sits at 0, that index equals the removed
                ' unit's number and the callee subtracts one for the inner list.
                RemoveUnitTabWithinReviewSubmitTab(index)

            End If
        End Sub

        ''' <summary>
        ''' More than three tabs means at least two unit tabs, so the copy menu always has a target.
        ''' </summary>
        Private Function CopyTabCommand_CanExecute(obj As Object) As Boolean
            Dim tab = TryCast(obj, TabViewModel)
            If tab Is Nothing Then
                Return False
            End If
            ' Only allow copy on Unit tabs and need at least two Unit tabs to copy from one to the other
            Return Tabs.Count > 3 AndAlso tab.Header.StartsWith("Unit ")
        End Function

        ''' <summary>
        ''' More than two tabs means at least one unit tab exists besides General and Review +
        ''' Submit.
        ''' </summary>
        Private Function ClearTabCommand_CanExecute(obj As Object) As Boolean
            Dim tab = TryCast(obj, TabViewModel)
            If tab Is Nothing Then
                Return False
            End If
            ' Only allow clear on Unit tabs
            Return Tabs.Count > 2 AndAlso tab.Header.StartsWith("Unit ")
        End Function


        ''' <summary>
        ''' The General tab is first, so going back from it is disabled.
        ''' </summary>
        Private Function PreviousCommand_CanExecute(obj As Object) As Boolean
            If SelectedTab Is Nothing Then
                Return False
            End If

            ' Can not go backwards from the General Tab
            Return Not SelectedTab.Header.StartsWith(textHeaderGeneralTab)
        End Function

        Private Sub PreviousCommand_Execute()
            Dim index = Tabs.IndexOf(SelectedTab)
            If index > 0 Then
                SelectedTab = Tabs(index - 1)
            End If
        End Sub

        ''' <summary>
        ''' Copying is done in two steps: this builds and opens a menu anchored to the source tab's
        ''' copy button, and the copy itself only happens when a destination item is clicked. If the
        ''' dialog, the header panel, the item container or the button cannot be found, it returns
        ''' without showing anything.
        ''' </summary>
        Private Sub CopyTabCommand_Execute(obj As Object)
            Dim sourceTab = TryCast(obj, TabViewModel)

            If sourceTab Is Nothing OrElse Not sourceTab.Header.StartsWith("Unit ") Then
                Return
            End If

            ' Create the Copy to units context menu
            Dim subMenu As New ContextMenu()

            ' Add menu header
            Dim headerItem As New MenuItem() With {
                .Header = "Select Unit to Copy To",
                .IsEnabled = False,
                .FontWeight = FontWeights.Bold
            }
            subMenu.Items.Add(headerItem)
            subMenu.Items.Add(New Separator())

            ' Get all other Unit tabs
            Dim otherUnitTabs = Tabs.Where(Function(t) t.Header.StartsWith("Unit ") AndAlso t IsNot sourceTab).ToList()

            ' Create a menu item for each destination unit tab
            For Each targetTab In otherUnitTabs
                Dim menuItem As New MenuItem() With {
                    .Header = $"Copy to {targetTab.Header}",
                    .Tag = targetTab
                }

                ' Use a closure for the source and target tabs
                AddHandler menuItem.Click, Sub(s, ev)
                                               ' Copies the settings, points the target's inner
                                               ' review tab at its view model again, and then
                                               ' reports success.
                                               CopyUnitData(sourceTab, targetTab)
                                               UpdateReviewTabForUnit(targetTab)

                                               messageBoxService.Show($"Successfully copied settings from {sourceTab.Header} to {targetTab.Header}.", "Copy Complete", MessageBoxButton.OK, MessageBoxImage.Information)

                                           End Sub

                subMenu.Items.Add(menuItem)
            Next

            ' Use the Window as an anchor point to find the tab header panel
            Dim openForm = Application.Current.Windows.OfType(Of MultifamilySolveDialog)().FirstOrDefault()
            If openForm Is Nothing Then
                Return
            End If

            ' Use a more reliable approach to find the tab control
            Dim tabItemsControl = TryCast(openForm.FindName("TabHeaderPanel"), ItemsControl)
            If tabItemsControl Is Nothing Then
                Return
            End If

            ' Find the copy button but do it after the template is fully applied
            Dim sourceTabIndex = Tabs.IndexOf(sourceTab)

            ' Get the container and find the copy button more reliably
            Dim tabContainer = TryCast(tabItemsControl.ItemContainerGenerator.ContainerFromIndex(sourceTabIndex), FrameworkElement)
            ' ContainerFromIndex gives Nothing when the container has not been generated yet, in
            ' which case the menu is not shown.
            If tabContainer Is Nothing Then
                Return
            End If

            ' Try to find the copy button
            Dim copyButton = FindVisualChild(Of Button)(tabContainer, "CopyIconButton")

            ' Without the named button inside the container template the menu is not shown.
            If copyButton IsNot Nothing Then
                ' Show the menu anchored to the button
                subMenu.PlacementTarget = copyButton
                subMenu.Placement = PlacementMode.Bottom
                subMenu.IsOpen = True
            End If

        End Sub

        ''' <summary>
        ''' Resets a unit by swapping in a fresh UnitTabViewModel with the same number, re-wiring
        ''' error tracking and the options control as CreateUnitTabContent does, and then pointing
        ''' the inner review tab at the new model. The confirmation comes after the reset, so there
        ''' is no chance to cancel.
        ''' </summary>
        Private Sub ClearTabCommand_Execute(obj As Object)
            Dim tab = TryCast(obj, TabViewModel)
            If tab Is Nothing OrElse Not tab.Header.StartsWith("Unit ") Then
                Return
            End If

            ' Clear all options and settings for this unit
            Dim unitTab = TryCast(tab.Content, UnitTabContent)
            ' "Unit 3" gives 3; this matches the unit's position because headers are renumbered on
            ' removal.
            Dim unitNumber = CInt(tab.Header.Replace("Unit ", ""))

            ' Reset the UnitTabViewModel
            Dim newViewModel As New UnitTabViewModel(unitNumber)
            unitTab.DataContext = newViewModel
            ' Without this handler, edits on the fresh model would not refresh IsInputError and
            ' the Next button would use stale results.
            AddHandler newViewModel.ErrorsChanged, Sub()
                                                       ' Update the button state when tab entry changes 
                                                       IsInputErrors()
                                                   End Sub

            ' Reinitialize the control
            TryCast(tab.Content, UnitTabContent).ucSelOpts.lspecFile = String.Empty
            ' Clearing the groups keeps the previous unit's option choices out of the reset tab.
            TryCast(tab.Content, UnitTabContent).ucSelOpts.OptGroups.Clear()

            ' DataContext is typed as Object, so these members are reached through late binding on
            ' the new view model.
            TryCast(tab.Content, UnitTabContent).DataContext.SelOptsControl = TryCast(tab.Content, UnitTabContent).ucSelOpts
            TryCast(tab.Content, UnitTabContent).DataContext.SelOptsControl.Platform = GarbeRenPlatform.Revit

            ' Update the review tab for this unit
            UpdateReviewTabForUnit(tab)

            ' Show confirmation message
            messageBoxService.Show($"Settings for {tab.Header} have been reset to defaults.", "Clear Complete", MessageBoxButton.OK, MessageBoxImage.Information)
        End Sub


        ''' <summary>
        ''' Example with General, Units 1 to 3 and Review + Submit: on Unit 3 (index 3 = Count - 2)
        ''' Next leads to Review and is blocked while IsInputError is True; on Review + Submit it is
        ''' disabled; on other tabs it is always enabled.
        ''' </summary>
        Private Function NextCommand_CanExecute(obj As Object) As Boolean
            If SelectedTab Is Nothing Then
                Return False
            End If

            Dim currentIndex As Integer = Tabs.IndexOf(SelectedTab)

            Dim reviewTab = False
            ' If we are at the second to last tab then the next tab takes us to the final ReviewSubmitTab 
            ' Make sure user can only proceed to that final tab if there are no input errors on the 
            ' General and Unit Tabs (UnitTabsTabs) 
            If currentIndex = Tabs.Count - 2 Then
                Dim nextTab As TabViewModel = Tabs(currentIndex + 1)
                If nextTab.Header.StartsWith("Review") Then reviewTab = True
            End If

            ' Reads the cached IsInputError, which ErrorsChanged handlers and other CanExecute
            ' queries keep up to date.
            Return Not SelectedTab.Header.StartsWith("Review") AndAlso Not (reviewTab AndAlso IsInputError)

        End Function

        Private Sub NextCommand_Execute()
            Dim index = Tabs.IndexOf(SelectedTab)
            ' Guards against moving past the last tab if Execute is called without CanExecute.
            If index < Tabs.Count - 1 Then
                SelectedTab = Tabs(index + 1)
            End If
        End Sub

        ''' <summary>
        ''' Unlike Next, this recomputes errors, because it can jump to Review from any tab.
        ''' </summary>
        Private Function ReviewSubmitCommand_CanExecute(obj As Object) As Boolean
            If SelectedTab Is Nothing Then
                Return False
            End If

            ' Can look at the Review Tab so long as there are no input errors on the 
            ' General and Unit Tabs (UnitTabsTabs)

            Return Not SelectedTab.Header.StartsWith("Review") AndAlso Not IsInputErrors()

        End Function

        Private Sub ReviewSubmitCommand_Execute()
            Dim reviewSubmitTab = Tabs.FirstOrDefault(Function(t) t.Header.StartsWith("Review"))
            If reviewSubmitTab IsNot Nothing Then
                SelectedTab = reviewSubmitTab
            End If
        End Sub


        ''' <summary>
        ''' Unit tabs are picked by content type, not header, in Tabs order, so Units(0) is Unit 1's
        ''' view model. Assigning a new collection makes the property change visible to bindings.
        ''' </summary>
        Private Sub SaveUnitTabCollection()

            Dim unitCollection As New ObservableCollection(Of UnitTabViewModel)

            For Each tab As TabViewModel In Tabs

                If TypeOf tab.Content Is UnitTabContent Then
                    Dim unitTab = DirectCast(tab.Content, UnitTabContent)
                    Dim vm = DirectCast(unitTab.DataContext, UnitTabViewModel)
                    unitCollection.Add(vm)
                End If
            Next

            Units = unitCollection

        End Sub

        ''' <summary>
        ''' Takes the first General content found; if there is none, obj becomes Nothing.
        ''' </summary>
        Private Sub SaveTemplateFile()
            Dim generalVM As GeneralTabViewModel = Nothing
            For Each tab As TabViewModel In Tabs
                If TypeOf tab.Content Is GeneralTabContent Then
                    Dim generalTab = DirectCast(tab.Content, GeneralTabContent)
                    Dim vm = DirectCast(generalTab.DataContext, GeneralTabViewModel)
                    generalVM = vm
                    Exit For
                End If
            Next

            obj = generalVM

        End Sub


#Region "Tab Content Creation"


        ''' <summary>
        ''' IsDispatch is read only when the tab is created, so later dispatch changes do not update
        ''' IsAutoAssemble on an existing General tab.
        ''' </summary>
        Protected Function CreateGeneralTabContent() As UIElement
            Dim generalTab As New GeneralTabContent()
            Dim viewModel As New GeneralTabViewModel(_checkIsMetric)

            If IsDispatch Then
                viewModel.IsAutoAssemble = True
            End If
            generalTab.DataContext = viewModel

            ' Keeps IsInputError current as the General fields change, which the Next button
            ' depends on.
            AddHandler viewModel.ErrorsChanged, Sub()
                                                    ' Update the button state when tab entry changes 
                                                    IsInputErrors()
                                                End Sub
            AddHandler viewModel.PropertyChanged, Sub(sender, e)
                                                      ' Unit tooltips depend on the selected assembly
                                                      ' template, so a template change refreshes every
                                                      ' unit tab.
                                                      If e.PropertyName = "AssemblyTemplate" Then
                                                          ' The selected assembly template changed, refresh all unit tooltips
                                                          RefreshAllUnitTooltips()
                                                      End If
                                                  End Sub

            Return generalTab
        End Function

        ''' <summary>
        ''' Each unit view model gets the tab's options control and an empty spec file, so no
        ''' options load until a source file is chosen. The ErrorsChanged hook keeps IsInputError
        ''' current.
        ''' </summary>
        Protected Function CreateUnitTabContent(unitNumber As Integer) As UIElement
            Dim unitTab As New UnitTabContent()
            Dim viewModel As New UnitTabViewModel(unitNumber)
            unitTab.DataContext = viewModel
            unitTab.ucSelOpts.lspecFile = String.Empty
            unitTab.DataContext.SelOptsControl = unitTab.ucSelOpts
            unitTab.DataContext.SelOptsControl.Platform = GarbeRenPlatform.Revit

            AddHandler viewModel.ErrorsChanged, Sub()
                                                    ' Update the button state when tab entry changes 
                                                    IsInputErrors()
                                                End Sub

            Return unitTab
        End Function

        ''' <summary>
        ''' Must run after General and all unit tabs are in Tabs, because it reads them by position.
        ''' It builds one inner tab per unit, selects the first one, and copies the remote-solve
        ''' visibility.
        ''' </summary>
        Protected Function CreateReviewSubmitTabContent() As UIElement
            Dim reviewSubmitTab As New ReviewSubmitTabContent()
            Dim viewModel As New ReviewSubmitTabViewModel()

            ' Create inner tabs for each unit
            viewModel.Tabs = New ObservableCollection(Of TabViewModel)
            ' Uses the count from the prompt, which equals the number of unit tabs just built by
            ' SubmitCommand_Execute.
            Dim unitTotal As Integer = Integer.Parse(NumberOfUnits)
            For i As Integer = 1 To unitTotal
                Dim reviewTab = New TabViewModel() With {
                    .Header = $"Unit {i}",
                    .Content = CreateReviewTabContent(i)
                }
                viewModel.Tabs.Add(reviewTab)
            Next

            ' There is at least one inner tab, since ValidateInput only accepts counts above zero.
            viewModel.SelectedTab = viewModel.Tabs(0)
            ' Tabs(0) must hold the General tab, which SubmitCommand_Execute adds first.
            viewModel.GeneralTabViewModelData = DirectCast(DirectCast(Tabs(0).Content, GeneralTabContent).DataContext, GeneralTabViewModel)

            ' Initialize remote solve options visibility
            viewModel.ShowRemoteSolveOptions = Me.ShowRemoteSolveOptions

            reviewSubmitTab.DataContext = viewModel

            Return reviewSubmitTab
        End Function

        ''' <summary>
        ''' Tabs(unitNumber) works because General fills index 0, so Unit n sits at index n.
        ''' </summary>
        Private Function CreateReviewTabContent(unitNumber As Integer) As UIElement
            Dim reviewTab As New ReviewTabContent()
            Dim viewModel As New ReviewTabViewModel()
            viewModel.UnitTabViewModelData = DirectCast(DirectCast(Tabs(unitNumber).Content, UnitTabContent).DataContext, UnitTabViewModel)

            reviewTab.DataContext = viewModel

            Return reviewTab

        End Function

        ''' <summary>
        ''' The argument is the outer index of the removed unit, which equals its unit number;
        ''' subtracting one gives the inner index. Example: removing Unit 2 (outer index 2) removes
        ''' inner index 1, and then the inner headers are renumbered.
        ''' </summary>
        Public Sub RemoveUnitTabWithinReviewSubmitTab(unitNumber As Integer)

            ' Needs Review + Submit to be the last outer tab; otherwise nothing changes.
            Dim reviewSubmitTabContent = TryCast(Tabs.Last().Content, ReviewSubmitTabContent)
            Dim reviewSubmitVM As ReviewSubmitTabViewModel = Nothing

            If reviewSubmitTabContent IsNot Nothing Then

                reviewSubmitVM = TryCast(reviewSubmitTabContent.DataContext, ReviewSubmitTabViewModel)

                Dim tabToRemove = reviewSubmitVM.Tabs(unitNumber - 1)
                reviewSubmitVM.Tabs.Remove(tabToRemove)

                Dim unitCounter As Integer = 1
                For Each unitTab In reviewSubmitVM.Tabs.Where(Function(t) t.Header.StartsWith("Unit ")).ToList()
                    unitTab.Header = $"Unit {unitCounter}"
                    unitCounter += 1
                Next

                ' Resets the inner selection to the first unit so it never points at the removed
                ' tab.
                reviewSubmitVM.SelectedTab = reviewSubmitVM.Tabs(0)

            End If

        End Sub

        ''' <summary>
        ''' The new inner tab takes the outer header and goes at the end, matching
        ''' AddTabCommand_Execute, which places the new unit last among the units.
        ''' </summary>
        Public Sub AddUnitTabWithinReviewSubmitTab(newTabVM As TabViewModel)

            Dim reviewTab As New ReviewTabContent()
            Dim viewModel As New ReviewTabViewModel()
            viewModel.UnitTabViewModelData = DirectCast(DirectCast(newTabVM.Content, UnitTabContent).DataContext, UnitTabViewModel)
            reviewTab.DataContext = viewModel

            ' Add a new inner tab when a unit tab is added to the general tab 
            Dim newReviewTab = New TabViewModel() With {
                    .Header = newTabVM.Header,
                    .Content = reviewTab
                }

            Dim reviewSubmitViewModel As ReviewSubmitTabViewModel = DirectCast(DirectCast(Tabs.Last().Content, ReviewSubmitTabContent).DataContext, ReviewSubmitTabViewModel)
            ' Inserting at Count appends to the list.
            reviewSubmitViewModel.Tabs.Insert(reviewSubmitViewModel.Tabs.Count, newReviewTab)
            reviewSubmitViewModel.SelectedTab = reviewSubmitViewModel.Tabs(0)

        End Sub

        ''' <summary>
        ''' Copies plain settings first, then, if the target has an options control and a source
        ''' file, reloads the options from the source file's folder and copies the selections, and
        ''' finally copies the remaining output flags. It returns without changes if either tab is
        ''' not a unit tab.
        ''' </summary>
        Public Sub CopyUnitData(sourceTab As TabViewModel, targetTab As TabViewModel)

            Dim sourceVM = DirectCast(TryCast(sourceTab.Content, UnitTabContent)?.DataContext, UnitTabViewModel)
            Dim targetVM = DirectCast(TryCast(targetTab.Content, UnitTabContent)?.DataContext, UnitTabViewModel)

            If sourceVM Is Nothing OrElse targetVM Is Nothing Then
                Return
            End If

            ' SourceFile is copied first so the options-reload guard below checks the copied
            ' value.
            targetVM.SourceFile = sourceVM.SourceFile
            targetVM.ProjectFile = sourceVM.ProjectFile
            targetVM.IsUsePreviouslySolvedProject = sourceVM.IsUsePreviouslySolvedProject
            targetVM.VerticalUnitOffset = sourceVM.VerticalUnitOffset
            targetVM.FrontBackUnitOffset = sourceVM.FrontBackUnitOffset
            targetVM.IsUseGeneralSettingsForPublishSection = sourceVM.IsUseGeneralSettingsForPublishSection
            targetVM.JobLocation = sourceVM.JobLocation
            targetVM.OutputName = sourceVM.OutputName
            targetVM.IsOutPutNameCustom = sourceVM.IsOutPutNameCustom

            targetVM.EmailRecipient = sourceVM.EmailRecipient
            targetVM.JobName = sourceVM.JobName
            targetVM.OutputLocation = sourceVM.OutputLocation
            targetVM.IsOutPutLocationCustom = sourceVM.IsOutPutLocationCustom
            targetVM.IsDWF = sourceVM.IsDWF
            targetVM.IsDWFx = sourceVM.IsDWFx
            targetVM.IsPDF = sourceVM.IsPDF
            targetVM.IsSolveOnLspRemote = sourceVM.IsSolveOnLspRemote
            targetVM.IsJobPriorityHigh = sourceVM.IsJobPriorityHigh
            targetVM.IsUseGeneralSettingsForJobSection = sourceVM.IsUseGeneralSettingsForJobSection
            targetVM.ClientName = sourceVM.ClientName
            targetVM.ProjectAddress = sourceVM.ProjectAddress
            targetVM.Subdivision = sourceVM.Subdivision
            targetVM.LotNumber = sourceVM.LotNumber

            ' Copy the lspec file and user selections

            ' this will trigger the property changed event in the SelOptControl which
            ' enables the binding required to save the lspecFile user selections
            If targetVM.SelOptsControl IsNot Nothing AndAlso Not String.IsNullOrEmpty(targetVM.SourceFile) Then

                ' These flags are set before UserControl_Loaded is called directly, so the loader
                ' runs in the multifamily mode without user selections or option sets.
                targetVM.SelOptsControl.InitialLoadComplete = False
                ' targetVM.SourceFile was just copied from the source, so the guard above and this
                ' path refer to the same file. A source file in folder X gives X\garberen.xml.
                targetVM.SelOptsControl.lspecFile = Path.Combine(New FileInfo(sourceVM.SourceFile).Directory.FullName, "garberen.xml")

                targetVM.SelOptsControl.LoadUserSelections = False
                targetVM.SelOptsControl.ShowOptSets = False
                targetVM.SelOptsControl.LoadFromSolveMultifamily = True

                ' Load the lspecFile
                targetVM.SelOptsControl.UserControl_Loaded(Nothing, Nothing)

                ' Copy options from source to target
                CopyOptionsFromSourceToTarget(sourceVM, targetVM)

            End If

            ' These are copied whether or not the options were reloaded above.
            targetVM.IsFBX = sourceVM.IsFBX
            targetVM.IsIFC = sourceVM.IsIFC
            targetVM.IsConnect = sourceVM.IsConnect

            targetVM.IsMirrorProject = sourceVM.IsMirrorProject
            targetVM.IsSolveRoutines = sourceVM.IsSolveRoutines
            targetVM.IsUploadToCloud = sourceVM.IsUploadToCloud
            targetVM.IsExpandedPublishSettings = sourceVM.IsExpandedPublishSettings
            targetVM.IsExpandedJobDetails = sourceVM.IsExpandedJobDetails

        End Sub

        ''' <summary>
        ''' Groups and options are matched by Name, and only IsSelected and IsEnabled are copied.
        ''' Example: source group A with option x selected marks x in target group A; a group or
        ''' option missing in the target is skipped, and target-only options stay as they are.
        ''' </summary>
        Private Sub CopyOptionsFromSourceToTarget(sourceVM As UnitTabViewModel, targetVM As UnitTabViewModel)
            ' First, set LoadOptSet to null to prevent auto-selection
            targetVM.SelOptsControl.LoadOptSet = Nothing

            ' Copy option selections from source to target
            For Each sourceGroup In sourceVM.SelOptsControl.OptGroups
                ' Find matching group in target
                Dim targetGroup = targetVM.SelOptsControl.OptGroups.FirstOrDefault(Function(g) g.Name = sourceGroup.Name)
                If targetGroup IsNot Nothing Then

                    ' Copy selected options
                    For Each sourceOption In sourceGroup.OptSels
                        Dim targetOption = targetGroup.OptSels.FirstOrDefault(Function(o) o.Name = sourceOption.Name)
                        If targetOption IsNot Nothing Then
                            targetOption.IsSelected = sourceOption.IsSelected
                            targetOption.IsEnabled = sourceOption.IsEnabled
                        End If
                    Next

                End If
            Next

        End Sub

        ''' <summary>
        ''' The outer index minus one gives the inner index: Unit 1 at outer index 1 maps to inner
        ''' tab 0. Indexes out of range are ignored. It points the inner review tab at the unit's
        ''' current view model, which matters after ClearTabCommand_Execute replaces it.
        ''' </summary>
        Private Sub UpdateReviewTabForUnit(unitTab As TabViewModel)
            ' Find the review tab
            Dim reviewTabContent = TryCast(Tabs.Last().Content, ReviewSubmitTabContent)
            If reviewTabContent Is Nothing Then
                Return
            End If

            ' Get the viewmodel
            Dim reviewVM = TryCast(reviewTabContent.DataContext, ReviewSubmitTabViewModel)
            If reviewVM Is Nothing Then
                Return
            End If

            ' Find the tab index for this unit
            Dim unitIndex = Tabs.IndexOf(unitTab) - 1 ' Subtract 1 because the first tab is the general tab

            ' Find the corresponding review tab
            If unitIndex >= 0 AndAlso unitIndex < reviewVM.Tabs.Count Then
                Dim reviewUnitTab = reviewVM.Tabs(unitIndex)

                ' Update the review tab's unit data
                Dim reviewUnitTabVM = DirectCast(TryCast(reviewUnitTab.Content, ReviewTabContent)?.DataContext, ReviewTabViewModel)
                If reviewUnitTabVM IsNot Nothing Then
                    reviewUnitTabVM.UnitTabViewModelData = DirectCast(TryCast(unitTab.Content, UnitTabContent)?.DataContext, UnitTabViewModel)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Depth-first, parent before children, in child order. The first element whose Name
        ''' matches decides the result; if it is not of type T, the result is Nothing.
        ''' </summary>
        Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T
            If parent Is Nothing Then Return Nothing

            ' Search the children recursively
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child = VisualTreeHelper.GetChild(parent, i)

                ' Check if the child is what we're looking for
                Dim fe = TryCast(child, FrameworkElement)
                If fe IsNot Nothing AndAlso fe.Name = childName Then
                    Return TryCast(child, T)
                End If

                ' If not, search recursively
                Dim result As T = FindVisualChild(Of T)(child, childName)
                If result IsNot Nothing Then Return result
            Next

            ' If nothing is found
            Return Nothing
        End Function


        ''' <summary>
        ''' Called from the General view model's PropertyChanged handler when AssemblyTemplate
        ''' changes; unit tabs are found by header prefix.
        ''' </summary>
        Private Sub RefreshAllUnitTooltips()
            ' Refresh tooltips for all units when the assembly template changes
            Try
                For Each tab As TabViewModel In Tabs
                    If tab.Header.StartsWith("Unit ") Then
                        Dim unitVM = DirectCast(TryCast(tab.Content, UnitTabContent)?.DataContext, UnitTabViewModel)
                        unitVM?.RefreshTooltips()
                    End If
                Next
            Catch ex As Exception
                ' Handle exceptions silently to prevent cascading errors
            End Try
        End Sub


#End Region


        ''' <summary>
        ''' Used by the dialog; this constructor sets the close and resize callbacks and the metric
        ''' check.
        ''' </summary>
        Public Sub New(checkIsMetric As Func(Of String, Boolean), closeAction As Action(Of Boolean), resizeAction As Action(Of WindowSize), Optional msgBoxService As IMessageBoxService = Nothing)
            ShowPrompt = True
            Me.closeAction = closeAction
            Me.resizeAction = resizeAction
            Me.messageBoxService = If(msgBoxService, New MessageBoxService())
            Me._checkIsMetric = checkIsMetric

            ' Gives each instance its own collection; the metadata default is a single object
            ' shared by every instance of the type.
            Me.Tabs = New ObservableCollection(Of TabViewModel)
        End Sub


        ''' <summary>
        ''' Leaves the callbacks and metric check unset, so cancel, final submit and resize do
        ''' nothing except on this view model's own state.
        ''' </summary>
        Public Sub New(Optional msgBoxService As IMessageBoxService = Nothing)
            Me.messageBoxService = If(msgBoxService, New MessageBoxService())
            Me.Tabs = New ObservableCollection(Of TabViewModel)
        End Sub


    End Class

End Namespace
