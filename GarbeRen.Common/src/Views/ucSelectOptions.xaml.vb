' A WPF user control that lets the user pick options (OptSel items inside OptGroup groups) and
' option packages (OptPackage items inside OptPackageGroup groups), where checking a package
' selects each enabled option whose code the package lists. On its first load it reads the groups,
' packages and saved sets from the file in lspecFile, then either restores the current user's
' saved selections or applies defaults. Package and option clicks keep each option's
' CheckedFromPackages list in step with the checked packages, pass rule evaluation to
' EvalSelections.EvalOptions, and mark packages whose options are only partly selected as
' indeterminate. Codes and names are compared case-insensitively, except when restoring saved
' options and matching the default set, which compare codes exactly. Bulk commands check, uncheck,
' expand or collapse whichever group collection is passed as the command parameter.
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Helpers
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports QlmLicenseLib

Namespace Views
  Partial Public Class ucSelectOptions
    Inherits UserControl

    ''' <summary>
    ''' Spec file path, which must be set before the control first loads. All loading in
    ''' UserControl_Loaded is skipped when it is empty or Nothing.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Passed to every EvalOptions call. Mirror_Click updates it from a checkbox.
    ''' </summary>
    Public Mirror As Boolean
    ''' <summary>
    ''' Decides in UserControl_Loaded whether the per-user selections path is derived from
    ''' lspecFile.
    ''' </summary>
    Public Platform As GarbeRenPlatform

    ''' <summary>
    ''' Raised at the end of every tvOptions_Clicked call, including the sender-less calls made
    ''' after loading, resetting to defaults or loading a set, so listeners see each re-evaluation.
    ''' </summary>
    Public Event OptionSelectionsChanged As EventHandler

    ''' <summary>
    ''' These are dependency properties so the XAML can bind to them. The constructor sets
    ''' DataContext to the control itself, so the bindings resolve here.
    ''' </summary>
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(ucSelectOptions))
    Public Property OptGroups As ObservableCollection(Of OptGroup)
      Get
        Return Me.GetValue(OptGroupsProperty)
      End Get
      Set(ByVal Value As ObservableCollection(Of OptGroup))
        Me.SetValue(OptGroupsProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' When False, UserControl_Loaded skips restoring packages and tvOptions_Clicked skips the
    ''' partial-package pass. Its click handler resets the package state whenever it is toggled.
    ''' </summary>
    Public Shared ReadOnly EnableOptPackagesProperty As DependencyProperty = DependencyProperty.Register("EnableOptPackages", GetType(Boolean), GetType(ucSelectOptions))
    Public Property EnableOptPackages As Boolean
      Get
        Return Me.GetValue(EnableOptPackagesProperty)
      End Get
      Set(ByVal Value As Boolean)
        Me.SetValue(EnableOptPackagesProperty, Value)
      End Set
    End Property

    Public Shared ReadOnly OptPackageGroupsProperty As DependencyProperty = DependencyProperty.Register("OptPackageGroups", GetType(ObservableCollection(Of OptPackageGroup)), GetType(ucSelectOptions))
    Public Property OptPackageGroups As ObservableCollection(Of OptPackageGroup)
      Get
        Return Me.GetValue(OptPackageGroupsProperty)
      End Get
      Set(ByVal Value As ObservableCollection(Of OptPackageGroup))
        Me.SetValue(OptPackageGroupsProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Cleared to Nothing when defaults are loaded or packages are switched on.
    ''' LoadOptSet_SelectionChanged acts only while it holds a set.
    ''' </summary>
    Public Shared ReadOnly LoadOptSetProperty As DependencyProperty = DependencyProperty.Register("LoadOptSet", GetType(OptSet), GetType(ucSelectOptions))
    Public Property LoadOptSet As OptSet
      Get
        Return Me.GetValue(LoadOptSetProperty)
      End Get
      Set(ByVal Value As OptSet)
        Me.SetValue(LoadOptSetProperty, Value)
      End Set
    End Property
    Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(ucSelectOptions))
    Public Property OptSets As ObservableCollection(Of OptSet)
      Get
        Return Me.GetValue(OptSetsProperty)
      End Get
      Set(ByVal Value As ObservableCollection(Of OptSet))
        Me.SetValue(OptSetsProperty, Value)
      End Set
    End Property
    Public Shared ReadOnly ShowOptSetsProperty As DependencyProperty = DependencyProperty.Register("ShowOptSets", GetType(Boolean), GetType(ucSelectOptions))
    Public Property ShowOptSets As Boolean
      Get
        Return Me.GetValue(ShowOptSetsProperty)
      End Get
      Set(ByVal Value As Boolean)
        Me.SetValue(ShowOptSetsProperty, Value)
      End Set
    End Property

    Public Shared ReadOnly LoadFromSolveMultifamilyProperty As DependencyProperty = DependencyProperty.Register("LoadFromSolveMultifamily", GetType(Boolean), GetType(ucSelectOptions))
    Public Property LoadFromSolveMultifamily As Boolean
      Get
        Return Me.GetValue(LoadFromSolveMultifamilyProperty)
      End Get
      Set(ByVal Value As Boolean)
        Me.SetValue(LoadFromSolveMultifamilyProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Chooses between restoring the user's saved selections and applying defaults in
    ''' UserControl_Loaded.
    ''' </summary>
    Public Shared ReadOnly LoadUserSelectionsProperty As DependencyProperty = DependencyProperty.Register("LoadUserSelections", GetType(Boolean), GetType(ucSelectOptions))
    Public Property LoadUserSelections As Boolean
      Get
        Return Me.GetValue(LoadUserSelectionsProperty)
      End Get
      Set(ByVal Value As Boolean)
        Me.SetValue(LoadUserSelectionsProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Loaded can fire again each time the control is re-attached to a visual tree. This flag makes
    ''' loading run once, so later Loaded events do not reload and overwrite the user's current
    ''' selections.
    ''' </summary>
    Public InitialLoadComplete As Boolean
    Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)

      If Me.InitialLoadComplete Then
        Exit Sub
      Else
        Me.InitialLoadComplete = True
      End If

      If Not String.IsNullOrEmpty(Me.lspecFile) Then

        ' Assigning new collections through the dependency properties lets bound views pick up the
        ' fresh instances.
        Me.OptGroups = GarbeRenXml.GetOptGroups(Me.lspecFile, Nothing, Nothing, True)
        Me.OptPackageGroups = GarbeRenXml.GetOptPackageGroups(Me.lspecFile, True)
        Me.OptSets = GarbeRenXml.GetOptSets(Me.lspecFile)
        If Me.LoadUserSelections Then
          Dim fpth As String = Me.lspecFile
          If Me.Platform = GarbeRenPlatform.Revit Then
            ' The per-user file sits beside the shared one: "...\garberen.xml" becomes
            ' "...\garberen-<user>.xml". If the path lacks "garberen.xml" or the platform matches
            ' neither branch, fpth stays the shared file.
            fpth = fpth.Replace("garberen.xml", "garberen-" & Environment.UserName & ".xml")
          ElseIf Me.Platform = GarbeRenPlatform.AutoCAD Then
            fpth = fpth.Replace("garberen.xml", "garberen-" & Environment.UserName & ".xml")
          End If

          ' The saved package switch is read only when the file defines packages. Otherwise
          ' EnableOptPackages keeps its current value, which is False unless already set.
          If Me.OptPackageGroups.Count > 0 Then
            Me.EnableOptPackages = GarbeRenXml.GetUserSolveSetting(fpth, "EnableOptPackages")
          End If

          If Me.EnableOptPackages Then
            ' Restores checked packages by case-insensitive name match; for example, a saved
            ' "Deck" checks a package named "deck".
            Dim opChecked As List(Of OptPackage) = GarbeRenXml.GetUserOptPacks(fpth)
            If opChecked.Count > 0 Then
              For Each gTmp As OptPackageGroup In Me.OptPackageGroups
                For Each opTmp As OptPackage In gTmp.OptPackages
                  If opChecked.Where(Function(tmpOP) tmpOP.Name.ToLower = opTmp.Name.ToLower).ToList.Count > 0 Then
                    opTmp.IsChecked = True
                  End If
                Next
              Next
            End If
            ' A group that requires a selection and has a default gets that default checked if
            ' nothing was restored for it.
            For Each gTmp As OptPackageGroup In Me.OptPackageGroups
              If gTmp.RequireSel = True AndAlso Not gTmp.DefaultPackage Is Nothing Then
                If gTmp.GetSelPacks.Count < 1 Then
                  gTmp.DefaultPackage.IsChecked = True
                End If
              End If
            Next
            ' Single-selection groups keep only the first checked package in group order; for
            ' example, if A and C were both saved, C is unchecked.
            For Each gTmp As OptPackageGroup In Me.OptPackageGroups
              If gTmp.MultiSel = False Then
                Dim tmpOPList As List(Of OptPackage) = gTmp.GetSelPacks
                If tmpOPList.Count > 1 Then
                  For Each opTmp In tmpOPList
                    If Not opTmp Is tmpOPList(0) Then
                      opTmp.IsChecked = False
                    End If
                  Next
                End If
              End If
            Next
            ' Back-links are rebuilt from scratch. Each checked package is added to every option
            ' whose code it lists, and the option is selected only if enabled, so disabled options
            ' record the package but stay unselected.
            For Each gTmp As OptGroup In Me.OptGroups
              For Each osTmp In gTmp.OptSels
                osTmp.CheckedFromPackages = New ObservableCollection(Of OptPackage)
              Next
            Next
            For Each gTmp As OptPackageGroup In Me.OptPackageGroups
              For Each opTmp As OptPackage In gTmp.OptPackages
                If opTmp.IsChecked = True Then
                  For Each gTmp2 As OptGroup In Me.OptGroups
                    For Each osTmp As OptSel In gTmp2.OptSels
                      If opTmp.OptSels.Where(Function(tmpOS) tmpOS.Code.ToLower = osTmp.Code.ToLower).Count > 0 Then
                        osTmp.CheckedFromPackages.Add(opTmp)
                        If osTmp.IsEnabled = True Then
                          osTmp.IsSelected = True
                        End If
                      End If
                    Next
                  Next
                End If
              Next
            Next
          End If

          ' If any options were saved, each option's IsSelected becomes whether its code is in the
          ' saved list (exact case), replacing the package-driven selections above. An empty saved
          ' list leaves those selections standing.
          Dim opSelsChecked As List(Of OptSel) = GarbeRenXml.GetUserOptSels(fpth)
          If opSelsChecked.Count > 0 Then
            For Each gTmp As OptGroup In Me.OptGroups
              For Each osTmp In gTmp.OptSels
                Dim tmpOS As OptSel = osTmp
                If opSelsChecked.Where(Function(tmpOS2) tmpOS2.Code = tmpOS.Code).Count > 0 Then
                  osTmp.IsSelected = True
                Else
                  osTmp.IsSelected = False
                End If
              Next
            Next
          End If

          ' A sender of Nothing skips the per-option group logic and the partial-package pass
          ' inside tvOptions_Clicked, so the partial pass is run explicitly here.
          tvOptions_Clicked(Nothing, Nothing)
          If Me.EnableOptPackages Then
            EvalPartialPackages()
          End If
        Else
          ' Without saved selections, packages are switched on whenever any exist, and then
          ' defaults are applied.
          If Me.OptPackageGroups.Count > 0 Then
            EnableOptPackages = True
          End If
          LoadDefaults_Click(Nothing, Nothing)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Sender is either a CheckBox whose DataContext is the package or, when called from code, the
    ''' package itself; anything else is ignored. Work runs in four passes, then required-group
    ''' defaults are applied and package states re-derived.
    ''' </summary>
    Public Sub tvOptionPackages_Clicked(sender As Object, e As RoutedEventArgs)
      Dim chkPack As OptPackage = Nothing
      If TypeOf sender Is CheckBox Then
        Dim chk As CheckBox = sender
        chkPack = chk.DataContext
      ElseIf TypeOf sender Is OptPackage Then
        chkPack = sender
      Else
        Exit Sub
      End If

      ' First pass: for each option listed by this package, add or remove the package's back-link
      ' and select or deselect the option to match.
      For Each gTmp As OptGroup In Me.OptGroups
        For Each osTmp As OptSel In gTmp.OptSels
          If chkPack.OptSels.Where(Function(tmpOS) tmpOS.Code.ToLower = osTmp.Code.ToLower).Count > 0 Then
            Dim oldList As List(Of OptPackage) = osTmp.CheckedFromPackages.Where(Function(opTmp) opTmp.Name.ToLower = chkPack.Name.ToLower).ToList
            If chkPack.IsChecked = True Then

              If oldList.Count < 1 Then
                osTmp.CheckedFromPackages.Add(chkPack)
              End If
              If osTmp.IsEnabled Then
                If osTmp.IsSelected = False Then
                  osTmp.IsSelected = True
                  ' Passing the OptSel rather than a CheckBox keeps tvOptions_Clicked from running
                  ' the partial-package pass for every option; that pass runs once at the end of
                  ' this method.
                  tvOptions_Clicked(osTmp, Nothing)
                End If
              End If
            Else
              For Each opOld In oldList
                osTmp.CheckedFromPackages.Remove(opOld)
              Next
              ' An option is deselected only when no other checked package still claims it. For
              ' example, if P1 and P2 both list code X, unchecking P1 leaves P2 in X's list, so X
              ' stays selected.
              If osTmp.IsSelected = True AndAlso osTmp.CheckedFromPackages.Count < 1 Then
                osTmp.IsSelected = False
                tvOptions_Clicked(osTmp, Nothing)
              End If
            End If
          End If
        Next
      Next

      ' Second pass: gather every package that GetSelPacks reports across all groups.
      Dim opChecked As New List(Of OptPackage)
      For Each gTmp As OptPackageGroup In Me.OptPackageGroups
        For Each opTmp As OptPackage In gTmp.GetSelPacks
          opChecked.Add(opTmp)
        Next
      Next

      ' Third pass: each selected option gets a back-link to every gathered package that lists its
      ' code, skipping names already linked.
      For Each gTmp As OptGroup In Me.OptGroups
        For Each osTmp As OptSel In gTmp.OptSels
          If osTmp.IsSelected = True Then
            For Each opTmp As OptPackage In opChecked
              For Each osTmp2 As OptSel In opTmp.OptSels
                If osTmp2.Code.ToLower = osTmp.Code.ToLower Then

                  Dim oldList As List(Of OptPackage) = osTmp.CheckedFromPackages.Where(Function(opTmp2) opTmp2.Name.ToLower = opTmp.Name.ToLower).ToList
                  If oldList.Count < 1 Then
                    osTmp.CheckedFromPackages.Add(opTmp)
                  End If
                End If
              Next
            Next
          End If
        Next
      Next

      ' Fourth pass: links to packages no longer gathered are dropped. ToList takes a snapshot,
      ' because removing from an ObservableCollection while enumerating it throws.
      For Each gTmp As OptGroup In Me.OptGroups
        For Each osTmp As OptSel In gTmp.OptSels
          For Each opTmp In osTmp.CheckedFromPackages.ToList
            If opChecked.Where(Function(opTmp2) opTmp2.Name.ToLower = opTmp.Name.ToLower).ToList.Count < 1 Then
              osTmp.CheckedFromPackages.Remove(opTmp)
            End If
          Next
        Next
      Next

      ' In a single-selection group, a checked or indeterminate (Nothing) package forces the
      ' others off, and each is run through this handler so its options lose their links. The
      ' recursive calls pass unchecked packages, so they never re-enter this branch.
      If chkPack.OptPackageGroup.MultiSel = False AndAlso (chkPack.IsChecked = True OrElse chkPack.IsChecked Is Nothing) Then
        'uncheck other packages if not multisel
        For Each opTmp As OptPackage In chkPack.OptPackageGroup.OptPackages
          If Not opTmp Is chkPack Then
            opTmp.IsChecked = False
            tvOptionPackages_Clicked(opTmp, Nothing)
          End If
        Next
      End If

      ' Required groups left with nothing checked get their default, and then checked or
      ' indeterminate states are recomputed.
      LoadDefaultOptPackages()

      EvalPartialPackages()
    End Sub
    ''' <summary>
    ''' Sender is a CheckBox bound to an OptSel, the OptSel itself, or Nothing for a full
    ''' re-evaluation without group handling.
    ''' </summary>
    Public Sub tvOptions_Clicked(sender As Object, e As RoutedEventArgs)
      If Not sender Is Nothing Then
        Dim chkOS As OptSel = Nothing
        If TypeOf sender Is CheckBox Then
          Dim chkTmp As CheckBox = sender
          chkOS = chkTmp.DataContext
        ElseIf TypeOf sender Is OptSel Then
          chkOS = sender
        End If

        ' In a group that requires a selection, the first other option that is enabled and claimed
        ' by a package is selected, and the loop stops there.
        If chkOS.OptGroup.RequireSel = True Then
          For Each osTmp As OptSel In chkOS.OptGroup.OptSels
            If Not osTmp Is chkOS Then
              If osTmp.IsEnabled AndAlso osTmp.CheckedFromPackages.Count > 0 Then
                osTmp.IsSelected = True
                Exit For
              End If
            End If
          Next
        End If
      End If

      ' The sender is passed through unchanged, including Nothing, together with all groups and
      ' the mirror flag.
      EvalSelections.EvalOptions(sender, Me.OptGroups, Me.Mirror)

      ' The partial-package pass runs only for real checkbox clicks with packages enabled. Code
      ' paths that pass an OptSel or Nothing run it themselves when needed.
      If Not sender Is Nothing Then
        If TypeOf sender Is CheckBox Then
          If Me.EnableOptPackages Then
            EvalPartialPackages()
          End If
        End If
      End If

      ' e is Nothing when the call comes from code.
      RaiseEvent OptionSelectionsChanged(Me, e)
    End Sub
    ''' <summary>
    ''' Reads EnableOptPackages after the binding has toggled it. Switching off unchecks every
    ''' package and clears all back-links, leaving option selections as they were. Switching on
    ''' unchecks every package, reapplies required-group defaults (which selects their options) and
    ''' clears LoadOptSet.
    ''' </summary>
    Public Sub EnableOptPackages_Click(sender As Object, e As RoutedEventArgs)
      If Me.EnableOptPackages = False Then
        For Each gTmp As OptPackageGroup In Me.OptPackageGroups
          For Each opTmp As OptPackage In gTmp.OptPackages
            opTmp.IsChecked = False
          Next
        Next

        For Each gTmp As OptGroup In Me.OptGroups
          For Each osTmp As OptSel In gTmp.OptSels
            osTmp.CheckedFromPackages = New ObservableCollection(Of OptPackage)
          Next
        Next


      ElseIf Me.EnableOptPackages = True Then
        For Each gTmp As OptPackageGroup In Me.OptPackageGroups
          For Each opTmp As OptPackage In gTmp.OptPackages
            opTmp.IsChecked = False
          Next
        Next

        LoadDefaultOptPackages()

        Me.LoadOptSet = Nothing
      End If
    End Sub
    ''' <summary>
    ''' Each package from GetSelPacks becomes True if every code it lists matches an option returned
    ''' by GetSelOpts(False) in some group; otherwise it becomes Nothing (indeterminate). For
    ''' example, a package listing A and B with only A selected becomes Nothing. A package listing
    ''' no options stays True, and packages not returned by GetSelPacks are left untouched.
    ''' </summary>
    Sub EvalPartialPackages()
      For Each gTmp As OptPackageGroup In Me.OptPackageGroups
        For Each opTmp As OptPackage In gTmp.GetSelPacks
          Dim setAll As Boolean = True
          For Each opsTmp As OptSel In opTmp.OptSels
            Dim optfound As Boolean = False
            For Each gTmp2 As OptGroup In Me.OptGroups
              ' Exit For leaves only this inner loop; the optfound check below then leaves the
              ' group loop.
              For Each oTmp2 As OptSel In gTmp2.GetSelOpts(False)
                If oTmp2.Code.ToLower = opsTmp.Code.ToLower Then
                  optfound = True
                  Exit For
                End If
              Next
              If optfound = True Then
                Exit For
              End If
            Next
            If optfound = False Then
              setAll = False
              Exit For
            End If
          Next
          If setAll = True Then
            opTmp.IsChecked = True
          Else
            opTmp.IsChecked = Nothing
          End If
        Next
      Next
    End Sub
    ''' <summary>
    ''' For each required group that has a default, if no package is checked or indeterminate, the
    ''' default is checked and run through the package click handler. That handler calls back here,
    ''' but by then the default is checked, so the group does not trigger again. Required groups
    ''' without a default are left empty.
    ''' </summary>
    Sub LoadDefaultOptPackages()
      For Each gTmp As OptPackageGroup In Me.OptPackageGroups
        If gTmp.RequireSel = True Then
          If gTmp.DefaultPackage Is Nothing Then
            Continue For
          End If
          Dim opChecked As List(Of OptPackage) = gTmp.OptPackages.Where(Function(opTmp) If(opTmp.IsChecked = True OrElse opTmp.IsChecked Is Nothing, True, False)).ToList
          If opChecked.Count < 1 Then
            gTmp.DefaultPackage.IsChecked = True
            tvOptionPackages_Clicked(gTmp.DefaultPackage, Nothing)
          End If
        End If
      Next
    End Sub
    ''' <summary>
    ''' Re-evaluates all options with no sender and recomputes package states, whether or not
    ''' packages are enabled. It does not raise OptionSelectionsChanged.
    ''' </summary>
    Sub Mirror_Click(sender As Object, e As RoutedEventArgs)
      If TypeOf sender Is CheckBox Then
        Dim chkTmp As CheckBox = sender

        Me.Mirror = chkTmp.IsChecked
        EvalSelections.EvalOptions(Nothing, Me.OptGroups, Me.Mirror)
        EvalPartialPackages()

      End If
    End Sub
    ''' <summary>
    ''' Resets everything: every option is deselected and unlinked; if packages are enabled, every
    ''' package is unchecked and required-group defaults are reapplied; then options are
    ''' re-evaluated.
    ''' </summary>
    Private Sub LoadDefaults_Click(sender As Object, e As RoutedEventArgs)
      Me.LoadOptSet = Nothing

      For Each gTmp As OptGroup In Me.OptGroups
        For Each osTmp As OptSel In gTmp.OptSels
          osTmp.IsSelected = False
          osTmp.CheckedFromPackages = New ObservableCollection(Of OptPackage)
        Next
      Next
      If Me.EnableOptPackages Then
        For Each gTmp As OptPackageGroup In Me.OptPackageGroups
          For Each opTmp As OptPackage In gTmp.OptPackages
            opTmp.IsChecked = False
          Next
        Next
        LoadDefaultOptPackages()
      End If

      tvOptions_Clicked(Nothing, Nothing)
      If Me.EnableOptPackages Then
        EvalPartialPackages()
      End If
    End Sub
    ''' <summary>
    ''' The chosen set first applies its own selections to the groups. Then options whose codes
    ''' appear in the spec file's default set are selected on top; none are deselected here. Finally
    ''' everything is re-evaluated.
    ''' </summary>
    Private Sub LoadOptSet_SelectionChanged(sender As Object, e As EventArgs)
      If Not Me.OptGroups Is Nothing AndAlso Not Me.LoadOptSet Is Nothing Then
        Me.LoadOptSet.SelOptsFromGroups(Me.OptGroups)
        Dim defOSSels As List(Of OptSel) = GarbeRenXml.GetDefaultOptSetOptSels(Me.lspecFile, True)
        For Each gTmp As OptGroup In Me.OptGroups
          For Each osTmp As OptSel In gTmp.OptSels
            Dim tmpOS As OptSel = osTmp
            Dim defos As List(Of OptSel) = defOSSels.Where(Function(tmpOS2) tmpOS2.Code = tmpOS.Code).ToList
            If defos.Count > 0 Then
              osTmp.IsSelected = True
            End If
          Next
        Next
        tvOptions_Clicked(Nothing, Nothing)
      End If
    End Sub

    ''' <summary>
    ''' Each read builds a new RelayCommand. The command parameter decides whether option groups or
    ''' package groups are acted on, and other types do nothing.
    ''' </summary>
    Public ReadOnly Property CheckAllCommand() As ICommand
      Get
        Return New RelayCommand(New Action(Of Object)(AddressOf CheckAllCommand_Execute), New Predicate(Of Object)(AddressOf CheckAllCommand_CanExecute))
      End Get
    End Property
    Private Function CheckAllCommand_CanExecute(obj As Object) As Boolean
      Return True
    End Function
    ''' <summary>
    ''' In groups that require a selection, only enabled default options are selected; in other
    ''' groups every enabled option is. A throwaway CheckBox carrying the option as DataContext
    ''' makes tvOptions_Clicked treat the call as a user click, including the partial-package pass
    ''' when packages are enabled.
    ''' </summary>
    Private Sub CheckAllCommand_Execute(obj As Object)
      If TypeOf obj Is ObservableCollection(Of OptGroup) Then
        For Each gTmp As OptGroup In obj
          If gTmp.RequireSel Then
            For Each osTmp As OptSel In gTmp.OptSels
              If osTmp.IsEnabled = False Then
                'ignore
              ElseIf osTmp.IsDefault Then
                osTmp.IsSelected = True
                Dim chk As New CheckBox
                chk.DataContext = osTmp
                tvOptions_Clicked(chk, Nothing)
              End If
            Next
          Else
            For Each osTmp As OptSel In gTmp.OptSels
              If osTmp.IsEnabled = False Then
                'ignore
              Else
                osTmp.IsSelected = True
                Dim chk As New CheckBox
                chk.DataContext = osTmp
                tvOptions_Clicked(chk, Nothing)
              End If
            Next
          End If
        Next
      ElseIf TypeOf obj Is ObservableCollection(Of OptPackageGroup) Then
        ' Same split for packages. Each one is routed through the package click handler so that
        ' its options follow.
        For Each gTmp As OptPackageGroup In obj
          If gTmp.RequireSel Then
            For Each opTmp As OptPackage In gTmp.OptPackages
              If opTmp.IsEnabled = False Then
                'ignore
              ElseIf opTmp.IsDefault Then
                opTmp.IsChecked = True
                tvOptionPackages_Clicked(opTmp, Nothing)
              End If
            Next
          Else
            For Each opTmp As OptPackage In gTmp.OptPackages
              If opTmp.IsEnabled = False Then
                'ignore
              Else
                opTmp.IsChecked = True
                tvOptionPackages_Clicked(opTmp, Nothing)
              End If
            Next
          End If
        Next
      End If
    End Sub

    Public ReadOnly Property UncheckAllCommand() As ICommand
      Get
        Return New RelayCommand(New Action(Of Object)(AddressOf UncheckAllCommand_Execute), New Predicate(Of Object)(AddressOf UncheckAllCommand_CanExecute))
      End Get
    End Property
    Private Function UncheckAllCommand_CanExecute(obj As Object) As Boolean
      Return True
    End Function
    ''' <summary>
    ''' Enabled options return to their default state: defaults are selected, and the rest are
    ''' deselected with their package links cleared. Each option is then routed through
    ''' tvOptions_Clicked as a checkbox click.
    ''' </summary>
    Private Sub UncheckAllCommand_Execute(obj As Object)
      If TypeOf obj Is ObservableCollection(Of OptGroup) Then
        For Each gTmp As OptGroup In obj
          For Each osTmp As OptSel In gTmp.OptSels
            If osTmp.IsEnabled = False Then
              'ignore
            Else
              If osTmp.IsDefault Then
                osTmp.IsSelected = True
              Else
                osTmp.IsSelected = False
                osTmp.CheckedFromPackages = New ObservableCollection(Of OptPackage)
              End If
              Dim chk As New CheckBox
              chk.DataContext = osTmp
              tvOptions_Clicked(chk, Nothing)
            End If
          Next
        Next
      ElseIf TypeOf obj Is ObservableCollection(Of OptPackageGroup) Then
        ' Each enabled package ends up checked only if it is a default, and then the click handler
        ' propagates the change to its options.
        For Each gTmp As OptPackageGroup In obj
          For Each opTmp As OptPackage In gTmp.OptPackages
            If opTmp.IsEnabled = False Then
              'ignore
            Else
              opTmp.IsChecked = False
              If opTmp.IsDefault Then
                opTmp.IsChecked = True
              End If
              tvOptionPackages_Clicked(opTmp, Nothing)
            End If
          Next
        Next
      End If
    End Sub

    Public ReadOnly Property ExpandAllCommand() As ICommand
      Get
        Return New RelayCommand(New Action(Of Object)(AddressOf ExpandAllCommand_Execute), New Predicate(Of Object)(AddressOf ExpandAllCommand_CanExecute))
      End Get
    End Property
    Private Function ExpandAllCommand_CanExecute(obj As Object) As Boolean
      Return True
    End Function
    ''' <summary>
    ''' Only toggles the IsExpanded flags on the groups; selections are not touched.
    ''' </summary>
    Private Sub ExpandAllCommand_Execute(obj As Object)
      If TypeOf obj Is ObservableCollection(Of OptGroup) Then
        For Each gTmp As OptGroup In obj
          gTmp.IsExpanded = True
        Next
      ElseIf TypeOf obj Is ObservableCollection(Of OptPackageGroup) Then
        For Each gTmp As OptPackageGroup In obj
          gTmp.IsExpanded = True
        Next
      End If
    End Sub

    Public ReadOnly Property CollapseAllCommand() As ICommand
      Get
        Return New RelayCommand(New Action(Of Object)(AddressOf CollapseAllCommand_Execute), New Predicate(Of Object)(AddressOf CollapseAllCommand_CanExecute))
      End Get
    End Property
    Private Function CollapseAllCommand_CanExecute(obj As Object) As Boolean
      Return True
    End Function
    Private Sub CollapseAllCommand_Execute(obj As Object)
      If TypeOf obj Is ObservableCollection(Of OptGroup) Then
        For Each gTmp As OptGroup In obj
          gTmp.IsExpanded = False
        Next
      ElseIf TypeOf obj Is ObservableCollection(Of OptPackageGroup) Then
        For Each gTmp As OptPackageGroup In obj
          gTmp.IsExpanded = False
        Next
      End If
    End Sub

    ''' <summary>
    ''' Empty collections keep handlers and bindings from meeting Nothing before UserControl_Loaded
    ''' replaces them. ShowOptSets starts True, and DataContext points at the control so its own
    ''' properties drive the bindings.
    ''' </summary>
    Public Sub New()
      InitializeComponent()
      Me.OptGroups = New ObservableCollection(Of OptGroup)
      Me.OptPackageGroups = New ObservableCollection(Of OptPackageGroup)
      Me.OptSets = New ObservableCollection(Of OptSet)
      Me.ShowOptSets = True
      Me.LoadFromSolveMultifamily = False
      Me.DataContext = Me
    End Sub
  End Class
End Namespace
