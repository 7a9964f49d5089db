' WPF window that builds option sets from columns of selected options and saves the chosen sets to
' the file named by lspecFile. Window_Loaded creates one fixed column for each required group in
' tmpOptGroups, and AddTreeCommand appends more columns. GenerateOptSets uses GetNextLevelOpts to
' form every combination of one selected option per column, then gives each combination a code and
' a name. It keeps only the sets that validate and are not already in the file. OptSets is the
' list the view shows, DefaultList holds the unfiltered result that search and reset start from,
' and OkCommand writes the checked sets and then removes them from both lists.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Helpers

Namespace Views
Public Class AddOptSetWizard
    ''' <summary>
    ''' Collections are dependency properties because several methods replace a whole collection
    ''' rather than editing it, and the bindings must follow the new instance; the window is its own
    ''' DataContext.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register(
      "ErrorMessage", GetType(String), GetType(AddOptSetWizard))
    Public Shared ReadOnly OptSelTreesProperty As DependencyProperty = DependencyProperty.Register(
      "OptSelTrees", GetType(ObservableCollection(Of OptSelTreeCtrl)), GetType(AddOptSetWizard))
    Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register(
      "OptSets", GetType(ObservableCollection(Of OptSet)), GetType(AddOptSetWizard))
    Public Shared ReadOnly OptSetsGroupedProperty As DependencyProperty = DependencyProperty.Register(
      "OptSetsGrouped", GetType(OptSetGroup), GetType(AddOptSetWizard))
    Public Shared ReadOnly SelOptSetsProperty As DependencyProperty = DependencyProperty.Register(
      "SelOptSets", GetType(ObservableCollection(Of OptSet)), GetType(AddOptSetWizard))
    Public Shared ReadOnly OptSetGroupsProperty As DependencyProperty = DependencyProperty.Register(
      "OptSetGroups", GetType(ObservableCollection(Of OptGroup)), GetType(AddOptSetWizard))
    ''' <summary>
    ''' Supplied by the caller before the window loads. Its RequireSel groups seed the fixed
    ''' columns, its count limits how many columns and set groups can be added, and it is passed to
    ''' the OptSet helpers that build codes and names.
    ''' </summary>
    Public Shared ReadOnly tmpOptGroupsProperty As DependencyProperty = DependencyProperty.Register(
      "tmpOptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(AddOptSetWizard))
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Property OptSelTrees() As ObservableCollection(Of OptSelTreeCtrl)
        Get
            Return GetValue(OptSelTreesProperty)
        End Get
        Set(value As ObservableCollection(Of OptSelTreeCtrl))
            SetValue(OptSelTreesProperty, value)
        End Set
    End Property
    Public Property OptSets() As ObservableCollection(Of OptSet)
        Get
            Return GetValue(OptSetsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSet))
            SetValue(OptSetsProperty, value)
        End Set
    End Property
    Public Property OptSetsGrouped() As OptSetGroup
        Get
            Return GetValue(OptSetsGroupedProperty)
        End Get
        Set(value As OptSetGroup)
            SetValue(OptSetsGroupedProperty, value)
        End Set
    End Property
    Public Property SelOptSets() As ObservableCollection(Of OptSet)
        Get
            Return GetValue(SelOptSetsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSet))
            SetValue(SelOptSetsProperty, value)
        End Set
    End Property
    Public Property OptSetGroups() As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptSetGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptSetGroupsProperty, value)
        End Set
    End Property
    Public Property tmpOptGroups() As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(tmpOptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(tmpOptGroupsProperty, value)
        End Set
    End Property
    Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
    End Sub
    ''' <summary>
    ''' Rebuilds OptSets from the current columns, then reports the selections or groups that lack a
    ''' number, prefix or abbreviation. Example: two options selected in column 0 and three in
    ''' column 1 give six candidate sets.
    ''' </summary>
    Private Sub GenerateOptSets()
        Dim optSet As OptSet
        ' A new collection, so earlier results and their check marks are discarded on every run,
        ' including the rerun from RemoveOptSetGroupCommand.
        OptSets = New ObservableCollection(Of OptSet)
        ' Needs at least one column; both callers check for this before calling.
        Dim optSelTree As OptSelTreeCtrl = OptSelTrees(0)
        Dim MissingSelNumbers As New List(Of OptSel)
        Dim MissingAbbrs As New List(Of OptSel)
        Dim MissingPrefixes As New List(Of OptGroup)
        Dim strOut As String = ""
        Dim reqOptsNotSel As Boolean = False

        'check the first item recursively for housing (build sets based on the hosuing selected)
        For Each optGroup As OptGroup In optSelTree.OptGroups
            ' Each option selected in a first-column group starts one or more combinations.
            For Each houseOsel In optGroup.GetSelOpts(True)
                'create a new optionSel
                Dim optSel As New ObservableCollection(Of OptSel)
                ' The starting option is copied with this window's IsRevit flag rather than shared
                ' with the tree control.
                optSel.Add(New OptSel(houseOsel.Code, houseOsel.Name, houseOsel.rule, houseOsel.Abbr, houseOsel.IsDefault, houseOsel.OptGroup, Me.IsRevit, houseOsel.Number))
                AddOptSelsExceptExtraOptSelsInto(optGroup, optSel)
                'iterate the other selected optGroups
                If OptSelTrees.Count > 1 Then
                    ' The combination is finished by the remaining columns; the flag is passed
                    ' through and returned so that failures deeper down still reach the message
                    ' below.
                    reqOptsNotSel = GetNextLevelOpts(optSel, 1, MissingSelNumbers, MissingPrefixes, reqOptsNotSel, MissingAbbrs)
                Else
                    optSet = New OptSet
                    optSet.IsSelected = True
                    optSet.OptSels = optSel
                    optSet.SelOptsFromGroups(tmpOptGroups)
                    If rbtnAbbr.IsChecked Then
                        optSet.Code = optSet.GetAutoCode(tmpOptGroups.ToList, MissingAbbrs)
                        ' In the single-column abbreviation case, a set whose auto code comes back
                        ' empty is dropped without setting the failure flag.
                        If String.IsNullOrEmpty(optSet.Code) Then
                            Continue For
                        End If
                    Else
                        GetOptionSetCode(optSet, MissingSelNumbers, MissingPrefixes)
                    End If
                    optSet.Name = optSet.GetWizardAutoName(tmpOptGroups.ToList)
                    If cbMaterial.IsChecked Then
                        optSet.ForMaterials = True
                    Else
                        optSet.ForMaterials = False
                    End If
                    ' A set is kept only if it validates and GetOptSet finds no matching set in
                    ' the file; otherwise it is counted as a failure for the warning.
                    If optSet.ValidateOptSet Then
                        If GarbeRenXml.GetOptSet(lspecFile, optSet, True) Is Nothing Then
                            OptSets.Add(optSet)
                        Else
                            reqOptsNotSel = True
                        End If
                    Else
                        reqOptsNotSel = True
                    End If
                End If
            Next
        Next

        ' One generic warning covers both duplicates already in the file and sets that failed
        ' validation.
        If reqOptsNotSel Then
            MessageBox.Show("Unable to generate new option sets because they already exist or did not follow option rules.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If

        If rbtnPrefixNum.IsChecked Then 'Generate Number for Option
            Dim SelOptsTemp As List(Of OptSel) = MissingSelNumbers
            Dim SelGroupsTemp As List(Of OptGroup) = MissingPrefixes

            ' The lists can hold repeats because every combination reports its own gaps; grouping
            ' by Code or Name and taking the first entry lists each selection or group once.
            Dim MissingSelNumbersList As List(Of OptSel) = (From x In SelOptsTemp Group By x.Code Into i = Group Select i.First).ToList
            Dim MissingPrefixesList As List(Of OptGroup) = (From x In SelGroupsTemp Group By x.Name Into i = Group Select i.First).ToList
            If MissingSelNumbersList.Count > 0 AndAlso MissingPrefixesList.Count > 0 Then
                'There are more than one missing numbers and prefixes
                strOut = "The following option selections do not have a number identified:" & vbCrLf & vbCrLf
                For Each o In MissingSelNumbersList
                    strOut += o.Name & vbCrLf
                Next
                strOut += vbCrLf & "The following option groups do not have a prefix identified:" & vbCrLf & vbCrLf
                For Each og In MissingPrefixesList
                    strOut += og.Name & vbCrLf
                Next
                MessageBox.Show(strOut, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ElseIf MissingSelNumbersList.Count > 0 Then
                'there is just an option without a number or just prefixes as they are separate records
                strOut = "The following option selections do not have a number identified:" & vbCrLf & vbCrLf
                For Each o In MissingSelNumbersList
                    strOut += o.Name & vbCrLf
                Next
                MessageBox.Show(strOut, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ElseIf MissingPrefixesList.Count > 0 Then
                strOut += "The following option groups do not have a prefix identified:" & vbCrLf & vbCrLf
                For Each og In MissingPrefixesList
                    strOut += og.Name & vbCrLf
                Next
                MessageBox.Show(strOut, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Else 'Only Abbreviations
            Dim SelOptsTemp As List(Of OptSel) = MissingAbbrs
            ' In abbreviation mode only missing abbreviations are reported, distinct by Name.
            Dim MissingAbbrsList As List(Of OptSel) = (From x In SelOptsTemp Group By x.Name Into i = Group Select i.First).ToList

            If MissingAbbrsList.Count > 0 Then
                strOut = "The following option selections do not have a abbreviation identified:" & vbCrLf & vbCrLf
                For Each o In MissingAbbrsList
                    strOut += o.Name & vbCrLf
                Next
                MessageBox.Show(strOut, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        End If
        ' DefaultList and SelOptSets share the OptSets instance, so search and reset start from
        ' this full result.
        DefaultList = OptSets

        SelOptSets = OptSets
    End Sub
    ''' <summary>
    ''' Appends every option that GetSelOpts(False) returns and GetSelOpts(True) does not, comparing
    ''' with OptSel's own equality. The list may end up unchanged.
    ''' </summary>
    Private Sub AddOptSelsExceptExtraOptSelsInto(optGroup As OptGroup, optSels As ObservableCollection(Of OptSel))
        'add all other options, except there extra options
        Dim missingOptSels = optGroup.GetSelOpts(False).Except(optGroup.GetSelOpts(True)).ToList
        For Each missingOptSel In missingOptSels
            optSels.Add(missingOptSel)
        Next
    End Sub
    ''' <summary>
    ''' Builds the code as prefix &amp; elevNum &amp; fsNum &amp; elevSelNum, starting from "",
    ''' "10", "0" and "000". Missing numbers become "ND" and the option or group is added to the
    ''' caller's lists. Example: other-group number 12, floor number 3 and elevation number 2,
    ''' without the material flag, give "OPT-1232".
    ''' </summary>
    Public Sub GetOptionSetCode(ost As OptSet, listOfMissingNumbers As List(Of OptSel), listOfMissingPrefixes As List(Of OptGroup))
        Dim fsNum As String = "0" 'non mislabeled floors
        Dim elevNum As String = "10" 'elevations
        Dim prefix As String = ""
        Dim elevSelNum As String = "000"
        Dim elevGrpPrefix As String = ""

        Dim hasElevation As Integer = 0
        Dim optGrpCount As Integer = 0

        For Each selOpt As OptSel In ost.OptSels
            If selOpt.OptGroup Is Nothing Then Continue For
            ' The elevation branch also covers the first group returned by GetOptGroups, matched
            ' by name, even if its Elevations flag is off.
            If selOpt.OptGroup.Elevations OrElse selOpt.OptGroup.Name = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True).FirstOrDefault.Name Then
                hasElevation += 1
                If String.IsNullOrEmpty(selOpt.Number) Then
                    elevSelNum = "ND"
                    listOfMissingNumbers.Add(selOpt)
                Else
                    ' From the second elevation option on, the number is masked: "12" becomes
                    ' "XX".
                    If hasElevation > 1 Then
                        elevSelNum = selOpt.Number.Length
                        Dim elevTempCnt As Integer = 0
                        elevSelNum = ""
                        While elevTempCnt < selOpt.Number.Length
                            elevTempCnt += 1
                            elevSelNum += "X"
                        End While
                    Else
                        elevSelNum = selOpt.Number
                    End If
                End If
                If String.IsNullOrEmpty(selOpt.OptGroup.Prefix) Then
                    prefix = "ND" & "-"
                    listOfMissingPrefixes.Add(selOpt.OptGroup)
                Else
                    ' Only the first elevation prefix found is kept; a group with a missing prefix
                    ' still overwrites it with "ND-".
                    If prefix = "" Then
                        prefix = selOpt.OptGroup.Prefix & "-"
                    End If
                End If
            ElseIf selOpt.OptGroup.FloorsFoundations Then
                If String.IsNullOrEmpty(selOpt.Number) Then
                    fsNum = "ND"
                    listOfMissingNumbers.Add(selOpt)
                Else
                    ' A number of "base", in any case, leaves fsNum at its default "0".
                    If Not selOpt.Number.ToLower = "base" Then
                        fsNum = selOpt.Number
                    End If
                End If

                If prefix = "" Then
                    ' Because of how the ORs combine, this test is true whenever the first group's
                    ' Prefix is empty. That group then is reported as missing a prefix; otherwise
                    ' its prefix is used.
                    If Not (GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True).FirstOrDefault.Elevations OrElse Not String.IsNullOrEmpty(GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True).FirstOrDefault.Prefix)) OrElse String.IsNullOrEmpty(GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True).FirstOrDefault.Prefix) Then
                        prefix = "ND" & "-"
                        listOfMissingPrefixes.Add(GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True).FirstOrDefault)
                    Else
                        If prefix = "" Then
                            prefix = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True).FirstOrDefault.Prefix & "-"
                        End If
                    End If
                End If
            Else
                If String.IsNullOrEmpty(selOpt.Number) Then
                    elevNum = "ND"
                    listOfMissingNumbers.Add(selOpt)
                Else
                    ' A later option replaces elevNum only when its group Sort is not lower than
                    ' the Sort of the option just before it. Example: previous Sort 5 and current
                    ' Sort 3 keep the earlier number.
                    If optGrpCount > 0 Then
                        If Not (Convert.ToInt32(elevGrpPrefix) > Convert.ToInt32(selOpt.OptGroup.Sort)) Then
                            elevNum = selOpt.Number
                        End If
                    Else
                        elevNum = selOpt.Number
                    End If
                End If
                If String.IsNullOrEmpty(selOpt.OptGroup.Prefix) Then
                    prefix = "ND" & "-"
                    listOfMissingPrefixes.Add(selOpt.OptGroup)
                Else
                    If optGrpCount > 0 Then
                        If Not (Convert.ToInt32(elevGrpPrefix) > Convert.ToInt32(selOpt.OptGroup.Sort)) Then
                            prefix = selOpt.OptGroup.Prefix & "-"
                        End If
                    Else
                        prefix = selOpt.OptGroup.Prefix & "-"
                    End If
                End If
            End If
            'Check if its for material (Material is different then prefix which can be assigned to a later option
            If Not (cbMaterial.IsChecked) Then
                ' Without the material flag, every code starts with "OPT-";
                ' CheckForMaterialsCommand can later replace it with a group prefix.
                prefix = "OPT" & "-"
            End If
            ' The code is rebuilt from scratch on each pass, so the value left on ost comes from
            ' the last option processed.
            ost.Code = prefix & elevNum & fsNum & elevSelNum
            ' Any listed set whose code contains this code adds a suffix. Example: if one set
            ' already contains "OPT-1232", the new code becomes "OPT-1232-1".
            Dim ostCount = (From optSet In OptSets Where optSet.Code.Contains(ost.Code) Select optSet).Count
            If ostCount > 0 Then
                ost.Code += "-" & ostCount
            End If
            ' Holds the Sort of the option just handled; the comparisons above read it on the next
            ' pass.
            elevGrpPrefix = selOpt.OptGroup.Sort
            optGrpCount += 1
        Next
    End Sub
    ''' <summary>
    ''' Handles column c for one partial combination. Each selected option there extends a fresh
    ''' copy of the combination; it recurses until the last column, then builds, codes and checks
    ''' the set as GenerateOptSets does. Returns cannotCreate, set to True once any set is rejected.
    ''' </summary>
    Private Function GetNextLevelOpts(tmpOptSels As ObservableCollection(Of OptSel), c As Integer, listOfMissingNumbers As List(Of OptSel), listOfMissingPrefixes As List(Of OptGroup), cannotCreate As Boolean, listOfMissingAbbrs As List(Of OptSel))
        Dim optSelTree As OptSelTreeCtrl = OptSelTrees(c)
        Dim optSet As OptSet
        Dim optSelsCopy As ObservableCollection(Of OptSel)
        For Each optGroup As OptGroup In optSelTree.OptGroups
            For Each optSel In optGroup.GetSelOpts(True)  'Add all options in that group to create a new optSel
                optSelsCopy = New ObservableCollection(Of OptSel)
                For Each tmpOptSel In tmpOptSels    'insert all of the previous options into this list
                    ' Earlier options are recreated for every branch, so sibling combinations
                    ' never share list instances.
                    optSelsCopy.Add(New OptSel(tmpOptSel.Code, tmpOptSel.Name, tmpOptSel.rule, tmpOptSel.Abbr, tmpOptSel.IsDefault, tmpOptSel.OptGroup, Me.IsRevit, tmpOptSel.Number))
                Next
                optSelsCopy.Add(optSel)
                AddOptSelsExceptExtraOptSelsInto(optGroup, optSelsCopy) 'add all other options, except for extra options
                ' The recursion depth equals the number of columns.
                If c + 1 < OptSelTrees.Count Then   'check if there are other rows with selected options
                    cannotCreate = GetNextLevelOpts(optSelsCopy, c + 1, listOfMissingNumbers, listOfMissingPrefixes, cannotCreate, listOfMissingAbbrs)    'if there is another control then call this method recursively
                Else
                    optSet = New OptSet
                    optSet.IsSelected = True
                    optSet.OptSels = optSelsCopy
                    optSet.SelOptsFromGroups(tmpOptGroups)
                    If rbtnAbbr.IsChecked Then
                        optSet.Code = optSet.GetAutoCode(tmpOptGroups.ToList, listOfMissingAbbrs)
                    Else
                        GetOptionSetCode(optSet, listOfMissingNumbers, listOfMissingPrefixes)
                    End If
                    optSet.Name = optSet.GetWizardAutoName(tmpOptGroups.ToList)

                    If cbMaterial.IsChecked Then
                        optSet.ForMaterials = True
                    Else
                        optSet.ForMaterials = False
                    End If
                    If optSet.ValidateOptSet Then
                        If GarbeRenXml.GetOptSet(lspecFile, optSet, True) Is Nothing Then
                            OptSets.Add(optSet) 'add option set to collection
                        Else
                            cannotCreate = True
                        End If
                    Else
                        cannotCreate = True
                    End If
                End If
            Next
        Next
        Return cannotCreate
    End Function
    ''' <summary>
    ''' Rebuilds SelOptSets from the checked sets in OptSets.
    ''' </summary>
    Private Sub CheckSelectedItems()
        'go through the selected checkboxes and add them here
        SelOptSets = New ObservableCollection(Of OptSet)
        For Each optSet In OptSets
            If optSet.IsSelected Then
                SelOptSets.Add(optSet)
            End If
        Next
    End Sub
    ''' <summary>
    ''' With one selection per required group, the first selection's group prefix is returned.
    ''' Otherwise it returns the prefix of the highest-Sort group that has a prefix, and a
    ''' floors/foundations group is replaced by the first Elevations group's prefix. The result
    ''' carries no "-".
    ''' </summary>
    Public Shared Function GetPrefix(optSels As ObservableCollection(Of OptSel), lspecFile As String)
        Dim Selectedsort = 0
        Dim prefix = ""

        Dim tempGroup = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)    'Checking for a NOT required prefix
        If (From x In tempGroup Where x.RequireSel).Count = optSels.Count Then
            prefix = optSels(0).OptGroup.Prefix
        Else
            For Each optSel As OptSel In optSels
                If Not String.IsNullOrEmpty(optSel.OptGroup.Prefix) Then
                    ' Selectedsort starts at 0, so groups with a Sort of 0 or less are never
                    ' chosen.
                    If Selectedsort < optSel.OptGroup.Sort Then
                        Selectedsort = optSel.OptGroup.Sort
                        If Not optSel.OptGroup.FloorsFoundations Then
                            prefix = optSel.OptGroup.Prefix
                        Else
                            For Each g In tempGroup
                                If g.Elevations Then
                                    prefix = g.Prefix
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If

            Next
        End If

        Return prefix
    End Function
    ''' <summary>
    ''' Counts the checked entries in the collection passed in.
    ''' </summary>
    Private Function GetSelectionCount(OptSets)
        Dim count As Integer = 0
        For Each ost In OptSets
            If ost.IsSelected Then
                count += 1
            End If
        Next
        Return count
    End Function
#Region " Command OK "
    Public ReadOnly Property OkCommand() As ICommand
        Get
            ' Each read creates a new RelayCommand around the same pair of methods.
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' OK is enabled only while at least one shown set is checked.
    ''' </summary>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        Dim checkedItems As List(Of OptSet) = (From ost In OptSets Where ost.IsSelected = True).ToList
        If checkedItems.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Writes the checked sets to the file, rebuilds the grouped tree, then leaves only the
    ''' unchecked sets in the view and removes the saved ones from DefaultList.
    ''' </summary>
    Private Sub OkCommand_Execute(ByVal obj As Object)

        Dim checkedOsts As List(Of OptSet) = (From ost In OptSets Where ost.IsSelected = True).ToList
        If checkedOsts.Count > 0 Then
            GarbeRenXml.AddOptSets(lspecFile, checkedOsts)
        End If
        ' The tree is built from the full list before the checked sets are filtered out.
        OptSetsGrouped.BuildOptSetTree(OptSets.ToList(), OptSetGroups.ToList(), True)

        Dim tmpOptSets = New ObservableCollection(Of OptSet)
        Dim tmpList = (From ost In OptSets Where ost.IsSelected = False)
        tmpOptSets = New ObservableCollection(Of OptSet)(tmpList)
        OptSets = tmpOptSets
        ' DefaultList is typed Object, so it is cast to the collection before the saved sets are
        ' removed.
        DefaultList = New ObservableCollection(Of OptSet)(CType(DefaultList, ObservableCollection(Of OptSet)).Except(checkedOsts))
        SelOptSets = OptSets
    End Sub
#End Region
#Region " Command Cancel "
    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    Private Sub CancelCommand_Execute(ByVal obj As Object)
        Me.Close()
    End Sub
#End Region
#Region " Serachbox: Search Command and Reset Command "
    Public ReadOnly Property SearchCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf SearchCommand_Execute, AddressOf SearchCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Search needs a non-empty generated list.
    ''' </summary>
    Private Function SearchCommand_CanExecute(ByVal obj As Object) As Boolean
        If DefaultList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub SearchCommand_Execute(ByVal obj As Object)
        Dim tmpOptSets = New ObservableCollection(Of OptSet)
        ' Each search filters from DefaultList, so filters never stack on one another.
        OptSets = DefaultList
        ' The match is against Code using the default String comparison, so case matters; a filter
        ' index outside 0 to 3 leaves the view empty.
        Select Case (cbFilter.SelectedIndex)
            Case 0 'contains
                Dim tmpList = From x In OptSets Where x.Code.Contains(tbSearch.Text)
                tmpOptSets = New ObservableCollection(Of OptSet)(tmpList)
            Case 1 'Does not contain
                Dim tmpList = From x In OptSets Where Not x.Code.Contains(tbSearch.Text)
                tmpOptSets = New ObservableCollection(Of OptSet)(tmpList)
            Case 2 'equals
                Dim tmpList = From x In OptSets Where x.Code.Equals(tbSearch.Text)
                tmpOptSets = New ObservableCollection(Of OptSet)(tmpList)
            Case 3 'Not equal to
                Dim tmpList = From x In OptSets Where Not x.Code.Equals(tbSearch.Text)
                tmpOptSets = New ObservableCollection(Of OptSet)(tmpList)
        End Select
        OptSets = tmpOptSets
        SelOptSets = tmpOptSets
    End Sub
    Public ReadOnly Property ResetCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ResetCommand_Execute, AddressOf ResetCommand_CanExecute)
        End Get
    End Property
    Private Function ResetCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Clears the search text and shows the full generated list again.
    ''' </summary>
    Private Sub ResetCommand_Execute(ByVal obj As Object)
        tbSearch.Text = ""
        OptSets = DefaultList
        SelOptSets = DefaultList
    End Sub
#End Region
#Region " OptionSel "
    Public ReadOnly Property AddTreeCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf AddTreeCommand_Execute, AddressOf AddTreeCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' With no columns, enabled if any groups exist. With fewer columns than groups, enabled only
    ''' if every column has at least one option selected. With as many columns as groups, disabled.
    ''' </summary>
    Private Function AddTreeCommand_CanExecute(ByVal obj As Object) As Boolean
        If OptSelTrees.Count < 1 Then   'if no selections exist enable the add button based on required reqopts
            If tmpOptGroups.Count > 0 Then
                Return True
            End If
        ElseIf OptSelTrees.Count < tmpOptGroups.Count Then  'Check that there is at least one and litter than total number of gropus
            'check all of the option groups are selected before enabling the add button
            For Each treectrl In OptSelTrees
                ' Stays True only for a column with no selected option, and such a column disables
                ' the command.
                Dim isValidTree As Boolean = True
                For Each g In treectrl.OptGroups
                    For Each osel In g.OptSels
                        If osel.IsSelected = True Then
                            isValidTree = False
                            Exit For
                        End If
                    Next
                    If isValidTree = False Then
                        Exit For
                    End If
                Next
                If isValidTree = True Then
                    Return False
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The new column offers the groups from the file minus the required ones and minus any group
    ''' already selected in an earlier column. Earlier columns are narrowed to their selected groups
    ''' at the same time.
    ''' </summary>
    Private Sub AddTreeCommand_Execute(ByVal obj As Object)
        'basic operations for adding a tree to the tool
        Dim newTree As New OptSelTreeCtrl
        newTree.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        For Each rspGrp In (From og In newTree.OptGroups Where og.RequireSel = True Select og).ToList
            newTree.OptGroups.Remove(rspGrp)
        Next
        For Each ostCtrl In OptSelTrees
            For Each osg In ostCtrl.OptGroups.ToList
                If osg.IsSelected = True Then

                    For Each og In newTree.OptGroups.ToList
                        If og.Name = osg.Name Then
                            newTree.OptGroups.Remove(og)
                        End If

                    Next
                Else
                    ' Unselected groups are removed from earlier columns so each one keeps only
                    ' its chosen groups.
                    ostCtrl.OptGroups.Remove(osg)   'This filters the list for the last box as each additional box is added
                End If
            Next
        Next
        OptSelTrees.Add(newTree)
    End Sub
#End Region
#Region " OptSet "
    Public ReadOnly Property RemoveTreeCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveTreeCommand_Execute, AddressOf RemoveTreeCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' The first ReqCount columns hold the required groups and cannot be removed.
    ''' </summary>
    Private Function RemoveTreeCommand_CanExecute(ByVal obj As Object) As Boolean
        If OptSelTrees.Count > ReqCount Then
            Return True
        Else
            Return False
        End If

    End Function
    Private Sub RemoveTreeCommand_Execute(ByVal obj As Object)
        OptSelTrees.RemoveAt(OptSelTrees.Count - 1)
        ' The new last column is re-enabled only if it is not a required column.
        If OptSelTrees.Count > ReqCount Then
            OptSelTrees(OptSelTrees.Count - 1).IsEnabled = True
        End If


    End Sub
    Public ReadOnly Property AddOptSetGroupCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf AddOptSetGroupCommand_Execute, AddressOf AddOptSetGroupCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Enabled while sets exist and there are fewer set groups than groups in tmpOptGroups.
    ''' </summary>
    Private Function AddOptSetGroupCommand_CanExecute(ByVal obj As Object) As Boolean
        If tmpOptGroups.Count < 1 OrElse OptSets.Count < 1 Then
            Return False
        ElseIf OptSetGroups.Count >= tmpOptGroups.Count Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Sub AddOptSetGroupCommand_Execute(ByVal obj As Object)
        Dim tmpOptSetGroup As New OptGroup(False)
        Try
            ' Takes the name of the next group in order: with two set groups already present, the
            ' third group's name is used. On an exception the group is added with no name.
            tmpOptSetGroup.Name = tmpOptGroups.Item(OptSetGroups.Count).Name
        Catch ex As Exception
            'to avoid any error on assigning this part
        End Try
        OptSetGroups.Add(tmpOptSetGroup)

    End Sub
    Public ReadOnly Property RemoveOptSetGroupCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveOptSetGroupCommand_Execute, AddressOf RemoveOptSetGroupCommand_CanExecute)
        End Get
    End Property
    Private Function RemoveOptSetGroupCommand_CanExecute(ByVal obj As Object) As Boolean
        If tmpOptGroups.Count < 1 OrElse OptSets.Count < 1 Then
            Return False
        ElseIf OptSetGroups.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub RemoveOptSetGroupCommand_Execute(ByVal obj As Object)
        If OptSetGroups.Count > 0 Then
            OptSetGroups.RemoveAt(OptSetGroups.Count - 1)
        End If
        If OptSelTrees.Count > 0 Then
            ' Removing a set group regenerates OptSets, which drops check marks and any active
            ' search filter.
            GenerateOptSets()
        End If

    End Sub
    Public ReadOnly Property OptSetGroupClickCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf OptSetGroupClickCommand_Execute, AddressOf OptSetGroupClickCommand_CanExecute)
        End Get
    End Property
    Private Function OptSetGroupClickCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Checks or unchecks every set in the clicked group to match the group's own IsSelected state.
    ''' </summary>
    Private Sub OptSetGroupClickCommand_Execute(osg As OptSetGroup)
        If osg.IsSelected = True Then
            osg.SelAllSets(True)
        Else
            osg.SelAllSets(False)
        End If

    End Sub
    Public ReadOnly Property GenerateOptSetsCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf GenerateOptSetsCommand_Execute, AddressOf GenerateOptSetsCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Generate needs at least one column, and every column must have at least one option selected.
    ''' </summary>
    Private Function GenerateOptSetsCommand_CanExecute(ByVal obj As Object) As Boolean
        If OptSelTrees.Any = False Then    'if no selections then disable the generate button
            Return False
        Else
            For Each treectrl In OptSelTrees
                Dim isValidTree As Boolean = True
                For Each g In treectrl.OptGroups
                    For Each osel In g.OptSels
                        If osel.IsSelected = True Then
                            isValidTree = False
                            Exit For
                        End If
                    Next
                    If isValidTree = False Then
                        Exit For
                    End If
                Next
                If isValidTree = True Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function
    Private Sub GenerateOptSetsCommand_Execute(ByVal obj As Object)
        GenerateOptSets()

    End Sub
    Public ReadOnly Property CheckAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
        End Get
    End Property
    Private Function CheckAllCommand_CanExecute() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Acts only on the sets currently shown, so an active search limits what is checked.
    ''' </summary>
    Private Sub CheckAllCommand_Execute()
        For Each optSet In OptSets
            optSet.IsSelected = True
        Next
    End Sub
    Public ReadOnly Property UncheckAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
        End Get
    End Property
    Private Function UncheckAllCommand_CanExecute() As Boolean
        Return True
    End Function
    Private Sub UncheckAllCommand_Execute()
        For Each optSet In OptSets
            optSet.IsSelected = False
        Next
    End Sub
    Public ReadOnly Property CheckForMaterialsCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CheckForMaterialsCommand_Execute, AddressOf CheckForMaterialsCommand_CanExecute)
        End Get
    End Property
    Private Function CheckForMaterialsCommand_CanExecute() As Boolean
        If lbOptSets.SelectedItems.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Flags each highlighted set for materials. In prefix/number mode, "OPT" in the code is
    ''' replaced by GetPrefix: "OPT-1232" with prefix "EL" becomes "EL-1232".
    ''' </summary>
    Private Sub CheckForMaterialsCommand_Execute()
        Dim i As Integer = 0
        While i <= lbOptSets.SelectedItems.Count() - 1
            lbOptSets.SelectedItems(i).ForMaterials = True
            If rbtnPrefixNum.IsChecked Then
                Dim strPrefix As String = lbOptSets.SelectedItems(i).Code
                Dim tmpPrefix As String = strPrefix.Substring(strPrefix.IndexOf("-"c) + 1)
                lbOptSets.SelectedItems(i).Code = lbOptSets.SelectedItems(i).Code.Replace("OPT", GetPrefix(lbOptSets.SelectedItems(i).OptSels, lspecFile))
            End If
            ' Removing the item from the selection shifts the rest down, so i stays 0 and the loop
            ' ends when the selection is empty.
            lbOptSets.SelectedItems.Remove(lbOptSets.SelectedItems(i))
        End While
    End Sub
    Public ReadOnly Property UnCheckForMaterialsCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf UnCheckForMaterialsCommand_Execute, AddressOf UnCheckForMaterialsCommand_CanExecute)
        End Get
    End Property
    Private Function UnCheckForMaterialsCommand_CanExecute() As Boolean
        If lbOptSets.SelectedItems.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Clears the material flag. In prefix/number mode, the code is rebuilt as "OPT-" plus
    ''' everything after the first "-": "EL-1232-1" becomes "OPT-1232-1".
    ''' </summary>
    Private Sub UnCheckForMaterialsCommand_Execute()
        Dim i As Integer = 0
        While i <= lbOptSets.SelectedItems.Count() - 1
            lbOptSets.SelectedItems(i).ForMaterials = False
            If rbtnPrefixNum.IsChecked Then
                Dim strPrefix As String = lbOptSets.SelectedItems(i).Code
                Dim tmpPrefix As String = strPrefix.Substring(strPrefix.IndexOf("-"c) + 1)
                ' A code with no "-" gives IndexOf -1 and Substring(0), which is the whole string,
                ' so it stays unchanged.
                If tmpPrefix <> strPrefix Then
                    lbOptSets.SelectedItems(i).Code = "OPT" & "-" & tmpPrefix
                End If
            End If
            lbOptSets.SelectedItems.Remove(lbOptSets.SelectedItems(i))
        End While
    End Sub
#End Region

    ''' <summary>
    ''' Path passed to every GarbeRenXml call; it must be set before the window loads, because
    ''' Window_Loaded reads from it.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Number of fixed required columns, set in Window_Loaded and used to protect them from
    ''' removal.
    ''' </summary>
    Public ReqCount As Integer
    Public IsRevit As Boolean
    Public SelCount As Integer
    ''' <summary>
    ''' The unfiltered generated list, shared with OptSets after generation; search, reset and OK
    ''' read or trim it.
    ''' </summary>
    Public DefaultList As Object = New ObservableCollection(Of OptSet)

    ''' <summary>
    ''' Starts with empty collections and abbreviation coding selected. In Revit mode the material
    ''' box starts checked and the name group is shown; otherwise it starts unchecked and the name
    ''' group is hidden.
    ''' </summary>
    Public Sub New(Optional IsRevit As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.IsRevit = IsRevit
        Me.OptSets = New ObservableCollection(Of OptSet)
        Me.OptSetGroups = New ObservableCollection(Of OptGroup)
        Me.OptSetsGrouped = New OptSetGroup
        Me.SelOptSets = New ObservableCollection(Of OptSet)
        Me.SelOptSets = New ObservableCollection(Of OptSet)

        Me.OptSelTrees = New ObservableCollection(Of OptSelTreeCtrl)
        rbtnAbbr.IsChecked = True
        rbtnPrefixNum.IsChecked = False
        If IsRevit = False Then
            cbMaterial.IsChecked = False
            gbName.Visibility = Visibility.Collapsed
        Else
            cbMaterial.IsChecked = True
            gbName.Visibility = Visibility.Visible
        End If
        ' Bindings in the XAML resolve against this window's properties and commands.
        Me.DataContext = Me


    End Sub
    ''' <summary>
    ''' Builds one column per required group in tmpOptGroups. Each column gets its own GetOptGroups
    ''' result, is narrowed to the group with the matching name, and has all of that group's options
    ''' selected.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Me.OptSetsGrouped.lspecFile = Me.lspecFile
        Dim firstOptSelTree As OptSelTreeCtrl
        'add the first column to the tool
        'get top level option group
        Dim reqOptTemp As New ObservableCollection(Of OptSelTreeCtrl)
        Dim rspGrpList = (From og In Me.tmpOptGroups Where og.RequireSel = True Select og).ToList
        For Each rspGrp In rspGrpList
            firstOptSelTree = New OptSelTreeCtrl
            firstOptSelTree.IsEnabled = True

            firstOptSelTree.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)

            reqOptTemp.Add(firstOptSelTree)

            For Each osg In firstOptSelTree.OptGroups.ToList
                If osg.Name = rspGrp.Name Then
                    osg.SelAllOpts(True)
                Else
                    firstOptSelTree.OptGroups.Remove(osg)   'This filters the list for the last box as each additional box is added
                End If
            Next

        Next
        ' ReqCount is fixed here, after the required columns are built and before they replace
        ' OptSelTrees.
        reqCount = rspGrpList.Count
        Me.OptSelTrees = reqOptTemp
    End Sub
End Class
End Namespace
