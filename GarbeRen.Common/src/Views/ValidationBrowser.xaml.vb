' Runs validation checks over option sets read from an XML spec file and shows the sets that fail
' one check at a time in a window. The constructor loads ValOptSets and runs all six checks once,
' so each Val collection is filled. After that, each handler first moves that check's stored
' collection into NewOptSets for display, then rebuilds the stored collection for the next call.
' SetSettings marks the active check through the Check flags and sets the visibility and colour of
' the columns. The OptSet objects are shared by all result lists, and every check that writes
' TempString clears it first, so a set's TempString holds the text from the last such check run on
' it.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Models

Namespace Views
Public Class ValidationBrowser
    Inherits Window
    ''' <summary>
    ''' Path of the XML spec file that every check reads or derives a folder path from; it is set
    ''' once in the constructor.
    ''' </summary>
    Public lspecFile As String
    Private IsUserCheck As Boolean = True
    ''' <summary>
    ''' Brushes are held as Object and passed to SetSettings, where assigning them to a Foreground
    ''' converts them back to Brush at run time.
    ''' </summary>
    Public red As Object = CType(New BrushConverter().ConvertFromString("#FF0000"), Brush)
    Public black As Object = CType(New BrushConverter().ConvertFromString("#000000"), Brush)
    ''' <summary>
    ''' Each Val property holds the result of one check, and NewOptSets is the list the window
    ''' shows. Reference-type defaults are Nothing, so every Val collection stays Nothing until its
    ''' check first runs.
    ''' </summary>
    Public Shared ReadOnly ValOptSetsProperty As DependencyProperty = _
                           DependencyProperty.Register("ValOptSets", GetType(ObservableCollection(Of OptSet)), GetType(ValidationBrowser))
    Public Shared ReadOnly NewOptSetsProperty As DependencyProperty = _
                           DependencyProperty.Register("NewOptSets", GetType(ObservableCollection(Of OptSet)), GetType(ValidationBrowser))
    Public Shared ReadOnly ValNoCorrespondingFoldersProperty As DependencyProperty = _
                           DependencyProperty.Register("ValNoCorrespondingFolders", GetType(ObservableCollection(Of OptSet)), GetType(ValidationBrowser))
    Public Shared ReadOnly ValOptionlessOptionSetsProperty As DependencyProperty = _
                           DependencyProperty.Register("ValOptionlessOptionSets", GetType(ObservableCollection(Of OptSet)), GetType(ValidationBrowser))
    Public Shared ReadOnly ValIllegalCharactersProperty As DependencyProperty = _
                           DependencyProperty.Register("ValIllegalCharacters", GetType(ObservableCollection(Of OptSet)), GetType(ValidationBrowser))
    Public Shared ReadOnly ValOptionSetsContainingFaultyOptionsProperty As DependencyProperty = _
                           DependencyProperty.Register("ValOptionSetsContainingFaultyOptions", GetType(ObservableCollection(Of OptSet)), GetType(ValidationBrowser))
    Public Shared ReadOnly ValDuplicateOptionCodesProperty As DependencyProperty = _
                           DependencyProperty.Register("ValDuplicateOptionCodes", GetType(ObservableCollection(Of OptSet)), GetType(ValidationBrowser))
    Public Shared ReadOnly ValOptionSetsContainingRuleErrorsProperty As DependencyProperty = _
                           DependencyProperty.Register("ValOptionSetsContainingRuleErrors", GetType(ObservableCollection(Of OptSet)), GetType(ValidationBrowser))
    ''' <summary>
    ''' Six Boolean flags mark which check is active; each Show handler passes exactly one of them
    ''' as True to SetSettings.
    ''' </summary>
    Public Shared ReadOnly CheckNoCorrespondingFoldersProperty As DependencyProperty = _
                           DependencyProperty.Register("CheckNoCorrespondingFolders", GetType(Boolean), GetType(ValidationBrowser))
    Public Shared ReadOnly CheckDuplicateOptionCodesProperty As DependencyProperty = _
                           DependencyProperty.Register("CheckDuplicateOptionCodes", GetType(Boolean), GetType(ValidationBrowser))
    Public Shared ReadOnly CheckIllegalCharactersProperty As DependencyProperty = _
                           DependencyProperty.Register("CheckIllegalCharacters", GetType(Boolean), GetType(ValidationBrowser))
    Public Shared ReadOnly CheckOptionlessOptionSetsProperty As DependencyProperty = _
                           DependencyProperty.Register("CheckOptionlessOptionSets", GetType(Boolean), GetType(ValidationBrowser))
    Public Shared ReadOnly CheckOptionSetsContainingFaultyOptionsProperty As DependencyProperty = _
                           DependencyProperty.Register("CheckOptionSetsContainingFaultyOptions", GetType(Boolean), GetType(ValidationBrowser))
    Public Shared ReadOnly CheckOptionSetsContainingRuleErrorsProperty As DependencyProperty = _
                           DependencyProperty.Register("CheckOptionSetsContainingRuleErrors", GetType(Boolean), GetType(ValidationBrowser))
    Public Property ValOptSets() As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(ValOptSetsProperty), ObservableCollection(Of OptSet))
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(ValOptSetsProperty, value)
        End Set
    End Property
    Public Property NewOptSets() As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(NewOptSetsProperty), ObservableCollection(Of OptSet))
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(NewOptSetsProperty, value)
        End Set
    End Property
    Public Property ValNoCorrespondingFolders() As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(ValNoCorrespondingFoldersProperty), ObservableCollection(Of OptSet))
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(ValNoCorrespondingFoldersProperty, value)
        End Set
    End Property
    Public Property ValOptionlessOptionSets() As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(ValOptionlessOptionSetsProperty), ObservableCollection(Of OptSet))
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(ValOptionlessOptionSetsProperty, value)
        End Set
    End Property
    Public Property ValIllegalCharacters() As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(ValIllegalCharactersProperty), ObservableCollection(Of OptSet))
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(ValIllegalCharactersProperty, value)
        End Set
    End Property
    Public Property ValOptionSetsContainingFaultyOptions() As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(ValOptionSetsContainingFaultyOptionsProperty), ObservableCollection(Of OptSet))
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(ValOptionSetsContainingFaultyOptionsProperty, value)
        End Set
    End Property
    Public Property ValDuplicateOptionCodes() As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(ValDuplicateOptionCodesProperty), ObservableCollection(Of OptSet))
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(ValDuplicateOptionCodesProperty, value)
        End Set
    End Property
    Public Property ValOptionSetsContainingRuleErrors() As ObservableCollection(Of OptSet)
        Get
            Return CType(GetValue(ValOptionSetsContainingRuleErrorsProperty), ObservableCollection(Of OptSet))
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(ValOptionSetsContainingRuleErrorsProperty, value)
        End Set
    End Property
    Public Property CheckNoCorrespondingFolders() As Boolean
        Get
            Return CType(GetValue(CheckNoCorrespondingFoldersProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckNoCorrespondingFoldersProperty, value)
        End Set
    End Property
    Public Property CheckDuplicateOptionCodes() As Boolean
        Get
            Return CType(GetValue(CheckDuplicateOptionCodesProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckDuplicateOptionCodesProperty, value)
        End Set
    End Property
    Public Property CheckIllegalCharacters() As Boolean
        Get
            Return CType(GetValue(CheckIllegalCharactersProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckIllegalCharactersProperty, value)
        End Set
    End Property
    Public Property CheckOptionlessOptionSets() As Boolean
        Get
            Return CType(GetValue(CheckOptionlessOptionSetsProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckOptionlessOptionSetsProperty, value)
        End Set
    End Property
    Public Property CheckOptionSetsContainingFaultyOptions() As Boolean
        Get
            Return CType(GetValue(CheckOptionSetsContainingFaultyOptionsProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckOptionSetsContainingFaultyOptionsProperty, value)
        End Set
    End Property
    Public Property CheckOptionSetsContainingRuleErrors() As Boolean
        Get
            Return CType(GetValue(CheckOptionSetsContainingRuleErrorsProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckOptionSetsContainingRuleErrorsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Lists option sets whose Code has no matching subfolder under "SOLVED SETS", a folder next to
    ''' the spec file.
    ''' </summary>
    Private Sub ShowNoCorrespondingFolders(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SetSettings(False, False, False, False, True, _
                    False, Visibility.Collapsed, Visibility.Collapsed, red, red, red, black, black)
        NewOptSets = ValNoCorrespondingFolders
        ' Drops the last 12 characters of the spec path and appends "\SOLVED SETS". For example, a
        ' 30-character path keeps its first 18 characters. A path shorter than 12 characters makes
        ' Substring throw.
        Dim resPath As String = New FileInfo(lspecFile).ToString().Substring(0, (lspecFile.Length - 12)) & "\SOLVED SETS"
        Dim di As DirectoryInfo = New DirectoryInfo(resPath)
        Dim clist As List(Of String) = New List(Of String)()
        ' A missing SOLVED SETS folder is treated as one with no subfolders.
        Dim DirList As DirectoryInfo() = If(di.Exists, di.GetDirectories(), New DirectoryInfo() {})
        For Each d As DirectoryInfo In DirList
            clist.Add(d.Name)
        Next
        ValNoCorrespondingFolders = New ObservableCollection(Of OptSet)()
        ' List.Contains compares strings exactly, so a folder whose name differs from a Code only
        ' in letter case does not count as a match.
        Dim query = From item In ValOptSets Where Not clist.Contains(item.Code)
        For Each item In query
            ValNoCorrespondingFolders.Add(item)
        Next
    End Sub
    ''' <summary>
    ''' Lists option sets that have no options in memory and whose OptSet element in the file also
    ''' has an empty OptSels element.
    ''' </summary>
    Private Sub ShowOptionlessOptionSets(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SetSettings(False, True, False, False, False, _
                    False, Visibility.Collapsed, Visibility.Collapsed, red, red, black, black, black)
        NewOptSets = ValOptionlessOptionSets
        ValOptionlessOptionSets = New ObservableCollection(Of OptSet)()
        For Each s As OptSet In ValOptSets
            ' Only sets with an empty in-memory OptSels are looked up in the file. Sets that
            ' already have options can never be reported by this check.
            If s.OptSels.Count < 1 Then
                If s.TempString.Length > 0 Then
                    s.TempString = ""
                End If
                ' If the root element check fails, the method leaves at once. Sets not yet visited
                ' are not checked, and the list holds only what was added before that point.
                If Not GarbeRenXml.ValRootElem(lspecFile, "OptSets", False) Then
                    Exit Sub
                End If
                ' The file is reloaded for every candidate set. The element is found by Code with
                ' both sides lower-cased, so letter case does not matter here.
                Dim xdoc As XDocument = XDocument.Load(lspecFile)
                Dim xelem = From xElementItem In xdoc.Root.Element("OptSets").Elements("OptSet") _
                            Where (xElementItem.Attribute("Code").Value.ToLower = s.Code.ToLower)
                If xelem.Count > 0 Then
                    Dim os As OptSet = New OptSet(xelem(0).Attribute("Code"), xelem(0).Attribute("Name"))
                    Dim desc = xelem(0).Attribute("Description")
                    If desc IsNot Nothing Then
                        os.Description = desc.Value
                    End If
                    Try
                        os.ForMaterials = xelem(0).Attribute("ForMaterials").Value
                    Catch
                        os.ForMaterials = True
                    End Try
                    os.OptSels = New ObservableCollection(Of OptSel)()
                    Dim totalNullCount As Boolean = False
                    Dim OptSelsNull As Integer = 0
                    ' The set is reported only when the file's OptSels element has no child
                    ' elements at all.
                    If xelem(0).Element("OptSels").Elements.Count = 0 Then
                        ValOptionlessOptionSets.Add(s)
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Lists option sets whose file entry names option codes that GetOptSel cannot resolve and that
    ''' are not among the set's extra options. The unresolved codes are collected in TempString.
    ''' </summary>
    Private Sub ShowOptionSetsContainingFaultyOptions(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SetSettings(True, False, False, False, False, _
                           False, Visibility.Collapsed, Visibility.Visible, black, black, black, red, black)
        NewOptSets = ValOptionSetsContainingFaultyOptions
        ValOptionSetsContainingFaultyOptions = New ObservableCollection(Of OptSet)()


        For Each s As OptSet In ValOptSets
            ' TempString is cleared for every set, so results left by earlier checks on the same
            ' OptSet object are lost even if this set has no faulty codes.
            If s.TempString.Length > 0 Then
                s.TempString = ""
            End If
            If Not GarbeRenXml.ValRootElem(lspecFile, "OptSets", False) Then
                Exit Sub
            End If
            Dim xdoc As XDocument = XDocument.Load(lspecFile)
            Dim xelem = From xElementItem In xdoc.Root.Element("OptSets").Elements("OptSet") _
                        Where (xElementItem.Attribute("Code").Value.ToLower = s.Code.ToLower)
            If xelem.Count > 0 Then
                Dim os As OptSet = New OptSet(xelem(0).Attribute("Code"), xelem(0).Attribute("Name"))
                Dim desc = xelem(0).Attribute("Description")
                If desc IsNot Nothing Then
                    os.Description = desc.Value
                End If
                Try
                    os.ForMaterials = xelem(0).Attribute("ForMaterials").Value
                Catch
                    os.ForMaterials = True
                End Try
                os.OptSels = New ObservableCollection(Of OptSel)()
                Dim totalNullCount As Boolean = False
                Dim OptSelsNull As Integer = 0
                For Each x1 As XElement In xelem(0).Element("OptSels").Elements
                    ' GetOptSel returns Nothing for a code it cannot resolve. Only then are the
                    ' extra options fetched, and a code found there by exact match is skipped
                    ' instead of being reported.
                    Dim data As OptSel = GarbeRenXml.GetOptSel(xdoc, New OptSel(x1.Value, "", False), True)
                    If data Is Nothing Then
                        Dim totalExtraOFromDb = GarbeRenXml.GetExtraOptSels(lspecFile, s)
                        If (totalExtraOFromDb.Any(Function(x2) (x2.Code = x1.Value))) Then
                            Continue For
                        End If
                    End If
                    If data IsNot Nothing Then
                        os.OptSels.Add(data)
                    Else
                        ' A separator is added before every faulty code except the first.
                        ' Example: with A, B and C all faulty, the result is "A, B, C".
                        If s.TempString.Length > 0 Then
                            s.TempString &= ", "
                        End If
                        s.TempString &= x1.Value
                        ' The set is added once per faulty code, so it can appear several times
                        ' here. The GroupBy below keeps one entry per Code.
                        ValOptionSetsContainingFaultyOptions.Add(s)
                        OptSelsNull += 1
                    End If
                Next
            End If
        Next
        ' Keeps the first set for each Code. A set with three faulty codes, added three times,
        ' ends up listed once. Separate sets that share a Code are also reduced to one.
        Dim x5 = From y In ValOptionSetsContainingFaultyOptions.GroupBy(Function(x4) x4.Code) Select y.First()
        ValOptionSetsContainingFaultyOptions = New ObservableCollection(Of OptSet)()
        For Each x3 As OptSet In x5
            ValOptionSetsContainingFaultyOptions.Add(x3)
        Next
    End Sub
    ''' <summary>
    ''' Lists option sets in which an option rule, or an option group rule, evaluates to False. The
    ''' reported text holds the set's option rules and the failing group rule.
    ''' </summary>
    Private Sub ShowOptionSetsContainingRuleErrors(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SetSettings(False, False, False, False, False, _
                    True, Visibility.Visible, Visibility.Collapsed, black, black, black, black, red)
        NewOptSets = ValOptionSetsContainingRuleErrors
        ValOptionSetsContainingRuleErrors = New ObservableCollection(Of OptSet)()
        Dim existingOpts As ObservableCollection(Of OptSel) = GarbeRenXml.GetOptSels(lspecFile, True)
        Dim TempValOptionSetsContainingRuleErrors = New ObservableCollection(Of OptSet)()
        For Each x As OptSet In ValOptSets
            ' Candidates are the sets where at least one option has a non-empty Rule or a
            ' non-empty OptGroup.Rule. Sets with no options never qualify.
            Dim x2 As Collections.Generic.IEnumerable(Of OptSel) = From rules In x.OptSels Where rules.Rule.Length > 0 OrElse Not String.IsNullOrEmpty(rules.OptGroup.Rule) Select rules
            If x2.Count > 0 Then
                TempValOptionSetsContainingRuleErrors.Add(x)
            End If
        Next
        Dim s1 = From y In TempValOptionSetsContainingRuleErrors.GroupBy(Function(x4) x4.Code) Select y.First()
        ValOptionSetsContainingRuleErrors = New ObservableCollection(Of OptSet)()
        For Each o As OptSet In s1
            Dim res As Boolean = False
            Dim errOsel As String = ""
            ' Each option's own rule is solved against the set's options only. The group rule is
            ' solved against those options plus the extra options. The loop stops at the first
            ' False, so res ends as True only when every rule passed.
            For Each osel As OptSel In o.OptSels
                res = OptionRule.SolveRule(o.OptSels.ToList(), osel.Rule)
                If res = False Then
                    Exit For
                Else
                    If Not String.IsNullOrEmpty(osel.OptGroup.Rule) Then
                        Dim extraOsels As Collections.Generic.List(Of OptSel) = GarbeRenXml.GetExtraOptSels(lspecFile, o)
                        Dim totalListOptSels As Collections.Generic.List(Of OptSel) = New Collections.Generic.List(Of OptSel)(o.OptSels.ToList())
                        totalListOptSels.AddRange(extraOsels)
                        res = OptionRule.SolveRule(totalListOptSels, osel.OptGroup.Rule)
                        If res = False Then
                            ' errOsel is set only when a group rule fails. When an option's own
                            ' rule fails, errOsel stays empty.
                            errOsel = osel.OptGroup.Rule
                            Exit For
                        End If
                    End If
                End If
            Next
            If res = False Then
                If o.TempString.Length > 0 Then
                    o.TempString = ""
                End If
                Dim count = 0
                ' Joins every non-empty option Rule, not only the failing one. For rules "A", ""
                ' and "B" the result is "A, B". If the last rule is empty, "A, " is left, and the
                ' trim below removes the trailing separator.
                For Each osel As OptSel In o.OptSels
                    If osel.Rule.Length > 0 Then
                        If o.OptSels.Count - 1 = count Then
                            o.TempString &= osel.Rule
                        ElseIf o.OptSels.Count > 1 Then
                            o.TempString &= osel.Rule & ", "
                        Else
                            o.TempString = osel.Rule
                        End If
                    End If
                    count += 1
                Next
                ' The failing group rule is appended after the option rules. A separator is added
                ' only if the text does not already end with one.
                If Not String.IsNullOrEmpty(errOsel) Then
                    If o.TempString.Length > 0 AndAlso Not o.TempString.EndsWith(", ") Then
                        o.TempString &= ", "
                    End If
                    o.TempString &= errOsel
                End If
                ' Reading the last character needs TempString to be non-empty at this point. A
                ' trailing ", " is removed by deleting the last occurrence of ", ", so "A, B, "
                ' becomes "A, B".
                Dim lastChar As Char = o.TempString(o.TempString.Length - 1)
                If lastChar = " " Then
                    Dim lastindex = o.TempString.LastIndexOf(", ")
                    If lastindex >= 0 Then
                        o.TempString = o.TempString.Remove(lastindex, 2)
                    End If
                End If
                ValOptionSetsContainingRuleErrors.Add(o)
            End If
        Next
        Dim s2 = From y In ValOptionSetsContainingRuleErrors.GroupBy(Function(x4) x4.Code) Select y.First()
    End Sub
    ''' <summary>
    ''' Lists every option set whose Code is shared with at least one other set. Each set's option
    ''' codes are put in TempString so the duplicates can be compared.
    ''' </summary>
    Private Sub ShowDuplicateOptionCodes(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SetSettings(False, False, True, False, False, _
                            False, Visibility.Collapsed, Visibility.Visible, red, black, black, black, black)
        NewOptSets = ValDuplicateOptionCodes
        ValDuplicateOptionCodes = New ObservableCollection(Of OptSet)()
        ' Grouping uses exact string equality, so codes that differ only in letter case are not
        ' duplicates. With two sets coded "K1", both are listed.
        Dim optCodes = (From x In ValOptSets.GroupBy(Function(item) item.Code) Where x.Count() > 1 Select x.Key)
        Dim x6 = From item In ValOptSets Where optCodes.Contains(item.Code)
        Dim x7 = From y In x6.GroupBy(Function(x4) x4.Code) Select y.First()

        For Each s In x6
            If s.TempString.Length > 0 Then
                s.TempString = ""
            End If
            For Each x2 In s.OptSels
                ' IndexOf finds the option's position, and the last one gets no separator. Options
                ' A and B give "A, B".
                If s.OptSels.IndexOf(x2) = s.OptSels.Count - 1 Then
                    s.TempString &= x2.Code
                ElseIf s.OptSels.Count > 1 Then
                    s.TempString &= x2.Code & ", "
                Else
                    s.TempString = x2.Code
                End If
            Next
            ValDuplicateOptionCodes.Add(s)
        Next
    End Sub

    ''' <summary>
    ''' Empties only the displayed list. The stored Val collections stay as they are for the next
    ''' display.
    ''' </summary>
    Private Sub ClearList(ByVal sender As Object, ByVal e As RoutedEventArgs)
        NewOptSets = New ObservableCollection(Of OptSet)()
    End Sub

    ''' <summary>
    ''' Lists sets in which Code, Name or Description fails Tools.IsValidName. Code is checked with
    ''' True and the other two with False. AndAlso stops at the first failure, so later fields are
    ''' not tested.
    ''' </summary>
    Private Sub ShowIllegalCharacters(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SetSettings(False, False, False, True, False, _
                    False, Visibility.Collapsed, Visibility.Collapsed, red, red, red, black, black)
        NewOptSets = ValIllegalCharacters
        ValIllegalCharacters = New ObservableCollection(Of OptSet)()
        For Each x As OptSet In ValOptSets
            If Not (Tools.IsValidName(x.Code, True) AndAlso Tools.IsValidName(x.Name, False) AndAlso Tools.IsValidName(x.Description, False)) Then
                ValIllegalCharacters.Add(x)
            Else
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies one check's display state. The six flags go to the Check properties, the rule and
    ''' option-code columns are shown or collapsed, and five brushes colour the code, name,
    ''' description, option-code and rule columns in that order. It uses named elements from the
    ''' XAML, so it can run only after InitializeComponent. The ByRef arguments are never assigned
    ''' inside, so callers' values are not changed.
    ''' </summary>
    Public Sub SetSettings(ByRef FaultyOptions As Boolean, ByRef OptionLessOptions As Boolean, _
                           ByRef DupOptionCodes As Boolean, ByRef IllegalCharacters As Boolean, ByRef NoCorrespondingFolder As Boolean, _
                           ByRef RuleErrors As Boolean, ByRef RuleVisibility As Visibility, ByRef CodeVisibility As Visibility, _
                           ByRef CodeColor As Object, ByRef NameColor As Object, ByRef DescriptionColor As Object, ByRef SelCodeColor As Object, ByRef SelCodeRule As Object)
        CheckOptionSetsContainingFaultyOptions = FaultyOptions
        CheckOptionlessOptionSets = OptionLessOptions
        CheckDuplicateOptionCodes = DupOptionCodes
        CheckIllegalCharacters = IllegalCharacters
        CheckNoCorrespondingFolders = NoCorrespondingFolder
        CheckOptionSetsContainingRuleErrors = RuleErrors
        ' The rule column is visible only for the rule-error check. The option-code column is
        ' visible only for the faulty-option and duplicate-code checks.
        OSelRule.Visibility = RuleVisibility
        OSelCode.Visibility = CodeVisibility
        OSelRule.Foreground = SelCodeRule
        OSCode.Foreground = CodeColor
        OSName.Foreground = NameColor
        OSelCode.Foreground = SelCodeColor
        OSDesc.Foreground = DescriptionColor

    End Sub
    ''' <summary>
    ''' A new RelayCommand is built each time the property is read. It can always execute, and
    ''' executing it closes the window.
    ''' </summary>
    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    Private Sub CancelCommand_Execute(ByVal sel As OptSel)
        Close()
    End Sub
    ''' <summary>
    ''' Named elements must exist before the checks run, because each check calls SetSettings. That
    ''' is why InitializeComponent comes first.
    ''' </summary>
    Public Sub New(ByVal path As String)
        InitializeComponent()
        lspecFile = path
        ValOptSets = GarbeRenXml.GetOptSets(lspecFile)
        ' Each check below first copies its Val collection into NewOptSets. Those are still
        ' Nothing at this point, so the window opens with NewOptSets set to Nothing and with the
        ' rule-error check's flags and colours.
        NewOptSets = New ObservableCollection(Of OptSet)()
        ShowNoCorrespondingFolders(False, Nothing)
        ShowOptionlessOptionSets(False, Nothing)
        ShowIllegalCharacters(False, Nothing)
        ' The order sets which TempString text a shared OptSet keeps. Duplicate-code and
        ' rule-error results are written last, so they win over faulty-option text for any set
        ' they touch.
        ShowOptionSetsContainingFaultyOptions(False, Nothing)
        ShowDuplicateOptionCodes(False, Nothing)
        ShowOptionSetsContainingRuleErrors(False, Nothing)
        ' DataContext is assigned only after all checks have filled their collections, so bindings
        ' first resolve against the finished state.
        DataContext = Me
    End Sub
End Class
End Namespace
