' Validates and applies find-and-replace edits that copy option sets to new codes, names and
' descriptions. The shared functions each answer a single question, such as a message, a flag, or
' a nullable flag where Nothing means "not checked". The Views.CopyOptSet dialog supplies the
' inputs, and results are checked against the option sets read from the spec file through
' GarbeRenXml.GetOptSets. New codes are built by swapping one dot-separated segment and fall back
' to rebuilding from each OptSel's Abbr. Names work the same way on comma-separated parts and
' OptSel names. Rule checks edit OptSels in place, and HandleResultMessages either reports the
' failures or closes the dialog.
Imports GarbeRen.Common.Models
Imports System.Text
Imports System.Windows

Public Class CopyOptSetDialogViewModel
    ''' <summary>
    ''' Returns a message naming whichever combo selection is missing, or Nothing when both are
    ''' selected.
    ''' </summary>
    Public Shared Function ValidateFindReplaceSelection(findSelectedItem As Object, replaceSelectedItem As Object) As String
        If findSelectedItem Is Nothing AndAlso replaceSelectedItem Is Nothing Then
            Return "Find And New Options must be selected"

        ElseIf findSelectedItem Is Nothing AndAlso replaceSelectedItem IsNot Nothing Then
            Return "Find Option must be selected"

        ElseIf replaceSelectedItem Is Nothing AndAlso findSelectedItem IsNot Nothing Then
            Return "New Option must be selected"

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Checks run in a fixed order and only the first failure's message is returned. Code rules
    ''' come first, then names, then descriptions, and the identical-code check comes last. The Find
    ''' name and description may only be empty if the matching New value is empty too.
    ''' </summary>
    Public Shared Function ValidateFindReplaceTextboxes(findName As String, replaceName As String,
                                                findDescription As String, replaceDescription As String,
                                                findCode As String, replaceCode As String) As String
        If String.IsNullOrEmpty(findCode) Then
            Return "Find Code can not be empty"
        End If
        ' An empty New Code skips the space check, but it still goes through IsValidName and the
        ' equality check below.
        If Not String.IsNullOrEmpty(replaceCode) AndAlso replaceCode.Contains(" ") Then
            Return "New Code can not contain spaces"
        End If
        If Not Tools.IsValidName(findCode, True) OrElse Not Tools.IsValidName(replaceCode, True) Then
            Return "Code contains invalid character(s)."
        End If
        If String.IsNullOrEmpty(findName) AndAlso Not String.IsNullOrEmpty(replaceName) Then
            Return "Find Name can not be empty"
        End If
        If Not Tools.IsValidName(findName, False) OrElse Not Tools.IsValidName(replaceName, False) Then
            Return "Name contains invalid character(s)."
        End If
        If String.IsNullOrEmpty(findDescription) AndAlso Not String.IsNullOrEmpty(replaceDescription) Then
            Return "Find Description can not be empty"
        End If
        If Not Tools.IsValidName(findDescription, False) OrElse Not Tools.IsValidName(replaceDescription, False) Then
            Return "Description contains invalid character(s)."
        End If
        ' Equal codes would copy every set onto its own code, so this is rejected even when every
        ' other field passes.
        If findCode = replaceCode Then
            Return "Find Code and New Code will result in duplicate Option Set Codes"
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns False as soon as a selected item's Name differs from its textbox. A combo with no
    ''' selection is not checked. String.Equals compares ordinally and treats two Nothing values as
    ''' equal.
    ''' </summary>
    Public Shared Function ValidateNameTextboxesAgainstCombo(
            findNameText As String, replaceNameText As String,
            findSelectedItem As OptSel, replaceSelectedItem As OptSel) As Boolean
        If findSelectedItem IsNot Nothing AndAlso Not String.Equals(findNameText, findSelectedItem.Name) Then
            Return False
        End If
        If replaceSelectedItem IsNot Nothing AndAlso Not String.Equals(replaceNameText, replaceSelectedItem.Name) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same comparison as ValidateNameTextboxesAgainstCombo, made against Abbr instead of Name.
    ''' </summary>
    Public Shared Function ValidateAbbrTextboxesAgainstCombo(
            findAbbrText As String, replaceAbbrText As String,
            findSelectedItem As OptSel, replaceSelectedItem As OptSel) As Boolean
        If findSelectedItem IsNot Nothing AndAlso Not String.Equals(findAbbrText, findSelectedItem.Abbr) Then
            Return False
        End If
        If replaceSelectedItem IsNot Nothing AndAlso Not String.Equals(replaceAbbrText, replaceSelectedItem.Abbr) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns Nothing when there is no list or fragment, so callers can tell "not checked" apart
    ''' from False. Matching is by substring, so fragment "B" matches code "A.B1".
    ''' </summary>
    Public Shared Function AnyOptSetContainsCode(optSets As List(Of OptSet), codeFragment As String) As Boolean?
        If optSets Is Nothing OrElse String.IsNullOrEmpty(codeFragment) Then
            Return Nothing
        End If
        For Each os As OptSet In optSets
            If os IsNot Nothing AndAlso Not String.IsNullOrEmpty(os.Code) AndAlso
                    os.Code.Contains(codeFragment) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Nothing means not checked. That happens with no list or Find name, and also whenever the New
    ''' name is non-empty, because replacing parts of a non-empty name with non-empty text cannot
    ''' leave it empty.
    ''' </summary>
    Public Shared Function AnyOptSetNameBecomesEmpty(optSets As List(Of OptSet),
            findName As String, replaceName As String) As Boolean?
        If String.IsNullOrEmpty(findName) OrElse optSets Is Nothing Then
            Return Nothing
        End If
        If Not String.IsNullOrEmpty(replaceName) Then
            Return Nothing
        End If
        For Each os As OptSet In optSets
            If os IsNot Nothing AndAlso Not String.IsNullOrEmpty(os.Name) Then
                ' Example: name "Red", find "Red", replace "" gives "", so True is returned.
                Dim newName As String = os.Name.Replace(findName, replaceName)
                If String.IsNullOrEmpty(newName) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns two flags: some new code would be empty, and some new code already exists in the
    ''' spec file. Both stay Nothing only when there is no list or Find code. Otherwise a flag turns
    ''' True at its first hit, and anything still unset ends as False.
    ''' </summary>
    Public Shared Function CheckOptSetCodeReplaceNullable(copyOptSets As List(Of OptSet),
            findCode As String, replaceCode As String, lspecFile As String) As (Boolean?, Boolean?)
        Dim optSetCodeIsEmpty As Boolean? = Nothing
        Dim duplicateCodeAlreadyExistsInLspecFile As Boolean? = Nothing
        If copyOptSets Is Nothing OrElse String.IsNullOrEmpty(findCode) Then
            Return (optSetCodeIsEmpty, duplicateCodeAlreadyExistsInLspecFile)
        End If

        For Each optionSet As OptSet In copyOptSets
            ' Plain substring replacement. Code "AB", find "AB", replace "" gives "", which sets
            ' the empty flag.
            Dim replacedCode As String = optionSet.Code.Replace(findCode, replaceCode)
            If String.IsNullOrEmpty(replacedCode) AndAlso Not optSetCodeIsEmpty.HasValue Then
                optSetCodeIsEmpty = True
            End If
            ' If the replaced code is the same as the original optionSet.Code,
            ' There is no need to check for a duplicate name in the file.
            If replacedCode = optionSet.Code Then
                Continue For
            End If
            ' The spec file is read again inside IsReplacedCodeExistsInFile for each set whose
            ' code actually changes.
            If IsReplacedCodeExistsInFile(optionSet.Code, replacedCode, replaceCode, lspecFile) AndAlso
                    Not duplicateCodeAlreadyExistsInLspecFile.HasValue Then
                duplicateCodeAlreadyExistsInLspecFile = True
            End If
        Next
        If Not optSetCodeIsEmpty.HasValue Then
            optSetCodeIsEmpty = False
        End If

        If Not duplicateCodeAlreadyExistsInLspecFile.HasValue Then
            duplicateCodeAlreadyExistsInLspecFile = False
        End If

        Return (optSetCodeIsEmpty, duplicateCodeAlreadyExistsInLspecFile)
    End Function
    ''' <summary>
    ''' True only when the code actually changes and some option set read from the spec file has
    ''' exactly the new code and also contains replaceCode.
    ''' </summary>
    Public Shared Function IsReplacedCodeExistsInFile(originalCode As String,
            replacedCode As String, replaceCode As String, lspecFile As String) As Boolean
        ' If the replaced code is the same as the original optionSet.Code,
        ' There is no need to check for a duplicate name in the file.
        If replacedCode = originalCode Then
            Return False
        End If
        For Each os As OptSet In GarbeRenXml.GetOptSets(lspecFile)
            If os.Code.Contains(replaceCode) AndAlso os.Code = replacedCode Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Nothing when there is no list or abbreviation. Returns True at the first set that already
    ''' has the abbreviation or whose generated code is empty or already in the spec file.
    ''' </summary>
    Public Shared Function AnyDuplicateOptSelAbbrOrInvalidCode(optSets As List(Of OptSet),
            replaceAbbr As String, findCode As String, replaceCode As String, lspecFile As String) As Boolean?
        If optSets Is Nothing OrElse String.IsNullOrEmpty(replaceAbbr) Then
            Return Nothing
        End If

        For Each os As OptSet In optSets
            Dim hasDuplicate As Boolean = HasDuplicateOptSelAbbr(os, replaceAbbr)
            If hasDuplicate Then
                Return True
            End If
            Dim newOptSetCode As String = GenerateNewOptSetCode(os, findCode, replaceCode)

            If String.IsNullOrEmpty(newOptSetCode) Then
                Return True
            End If
            ' replaceAbbr is passed as the replaceCode argument, so the spec-file match must
            ' contain the abbreviation.
            If IsReplacedCodeExistsInFile(os.Code, newOptSetCode, replaceAbbr, lspecFile) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Replaces the first dot segment equal to findCode. Example: "A.B.C", find "B", replace "X"
    ''' gives "A.X.C". A single-segment code becomes replaceCode only when it equals its first
    ''' OptSel's Abbr. If the result is exactly replaceCode, the code is rebuilt from every OptSel's
    ''' Abbr so the other segments are kept.
    ''' </summary>
    Public Shared Function GenerateNewOptSetCode(optSet As OptSet, findCode As String, replaceCode As String) As String
        Dim newOptSetCode As String = ""
        If optSet Is Nothing Then
            Return String.Empty
        End If
        ' Splitting on "." gives one element when the code has no dot, which sends it to
        ' HandleSingleSegmentCode.
        Dim newCodeSegments As String() = optSet.Code.Split("."c)

        ReplaceFirstMatch(newCodeSegments, findCode, replaceCode)

        If newCodeSegments.Length = 1 Then
            newOptSetCode = HandleSingleSegmentCode(optSet, replaceCode)
        Else
            newOptSetCode = JoinSegments(newCodeSegments)
        End If

        ' Fallback to building new option set code from OptSels if necessary
        If newOptSetCode = replaceCode Then
            newOptSetCode = BuildCodeFromOptSels(optSet, findCode, replaceCode)
        End If
        Return newOptSetCode
    End Function
    ''' <summary>
    ''' Replaces at most one element. Later segments equal to findCode are left as they are.
    ''' </summary>
    Private Shared Sub ReplaceFirstMatch(ByRef segments As String(), findCode As String, replaceCode As String)
        For i As Integer = 0 To segments.Length - 1
            If segments(i) = findCode Then
                segments(i) = replaceCode
                Exit For
            End If
        Next
    End Sub

    Private Shared Function HandleSingleSegmentCode(optSet As OptSet, replaceCode As String) As String
        ' Reads the first OptSel, so the set must contain at least one.
        If optSet.OptSels(0).Abbr = optSet.Code Then
            Return replaceCode
        End If
        Return optSet.Code
    End Function

    Private Shared Function JoinSegments(segments As String()) As String
        Return String.Join(".", segments)
    End Function

    ''' <summary>
    ''' Joins each OptSel's Abbr with ".", swapping any Abbr equal to findCode for replaceCode.
    ''' Unlike ReplaceFirstMatch, every match is swapped.
    ''' </summary>
    Private Shared Function BuildCodeFromOptSels(optSet As OptSet, findCode As String, replaceCode As String) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To optSet.OptSels.Count - 1
            Dim segmentAbbr As String = If(optSet.OptSels(i).Abbr = findCode, replaceCode, optSet.OptSels(i).Abbr)
            sb.Append(segmentAbbr)

            If i < optSet.OptSels.Count - 1 Then
                sb.Append(".")
            End If
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' True when any OptSel in the set already uses the abbreviation, since adding it again would
    ''' duplicate it.
    ''' </summary>
    Private Shared Function HasDuplicateOptSelAbbr(optSet As OptSet, abbr As String) As Boolean
        If optSet Is Nothing OrElse String.IsNullOrEmpty(abbr) Then
            Return False
        End If
        For Each optSel As OptSel In optSet.OptSels
            If optSel.Abbr = abbr Then
                Return True
            End If
        Next
        Return False

    End Function
    ''' <summary>
    ''' Returns three flags: duplicate abbreviation, empty code, and code already in the file. In
    ''' Abbr mode the combined check can't tell which problem occurred, so all three are set
    ''' together. In code mode only the last two can be set, and a Nothing result counts as False.
    ''' </summary>
    Public Shared Function ValidateAbbrOrCodeReplacement(copyOptSets As List(Of OptSet),
            useAbbr As Boolean, findCode As String, replaceCode As String, lspecFile As String
        ) As (Boolean, Boolean, Boolean)

        Dim optSetAbbrIsDuplicate As Boolean = False
        Dim optSetCodeIsEmpty As Boolean = False
        Dim duplicateCodeIsAlreadyInFile As Boolean = False

        If useAbbr Then
            Dim duplicateOrInvalid As Boolean? = AnyDuplicateOptSelAbbrOrInvalidCode(
                    copyOptSets, replaceCode, findCode, replaceCode, lspecFile)
            If duplicateOrInvalid.HasValue AndAlso duplicateOrInvalid.Value Then
                optSetAbbrIsDuplicate = True
                optSetCodeIsEmpty = True
                duplicateCodeIsAlreadyInFile = True
            End If
        Else
            Dim codeResult As (Boolean?, Boolean?) = CheckOptSetCodeReplaceNullable(copyOptSets, findCode,
                    replaceCode, lspecFile)
            If codeResult.Item1.HasValue AndAlso codeResult.Item1.Value Then
                optSetCodeIsEmpty = True
            End If
            If codeResult.Item2.HasValue AndAlso codeResult.Item2.Value Then
                duplicateCodeIsAlreadyInFile = True
            End If
        End If

        Return (optSetAbbrIsDuplicate, optSetCodeIsEmpty, duplicateCodeIsAlreadyInFile)
    End Function
    Public Shared Function GetNewOptionSetCode(view As Views.CopyOptSet, optSet As OptSet) As String
        ' Abbr mode defers to the view. Otherwise every occurrence of the Find text is replaced,
        ' not just whole segments.
        If view.UseAbbr Then
            Return view.GetOptSetCode(optSet)
        Else
            Return optSet.Code.Replace(view.tbFind3.Text, view.tbReplace3.Text)
        End If
    End Function
    ''' <summary>
    ''' In name mode, the name is split on ",", the first part equal to the Find name (with or
    ''' without one leading space) is swapped, and the parts are rejoined. Example: "Red, Large",
    ''' find "Large", replace "Small" gives "Red, Small". Otherwise this is a plain substring
    ''' replacement, skipped when the Find text is empty.
    ''' </summary>
    Public Shared Function GetNewOptionSetName(view As Views.CopyOptSet, optSet As OptSet) As String
        If view.UseName Then
            Dim listOfOptName As String() = optSet.Name.Split(","c)
            listOfOptName = ReplaceFirstMatchingName(listOfOptName, view.SelCopyOptSetFindName, view.SelCopyOptSetReplaceName)
            Dim newOptSetName As String = BuildOptSetNameFromList(listOfOptName, view.SelCopyOptSetReplaceName)

            ' A one-part name always comes back as the replacement. In that case, and whenever the
            ' joined result equals it, the name is rebuilt from the OptSel names.
            If newOptSetName = view.SelCopyOptSetReplaceName Then
                newOptSetName = BuildOptSetNameFromOptSels(optSet, view.SelCopyOptSetFindName, view.SelCopyOptSetReplaceName)
            End If
            Return newOptSetName
        Else
            Return If(String.IsNullOrEmpty(view.tbFind1.Text), optSet.Name, optSet.Name.Replace(view.tbFind1.Text, view.tbReplace1.Text))
        End If
    End Function

    ''' <summary>
    ''' Edits the passed array in place and returns it. The counter keeps the index in step with the
    ''' For Each loop.
    ''' </summary>
    Private Shared Function ReplaceFirstMatchingName(listOfOptName As String(), findName As String, replaceName As String) As String()
        Dim counter As Integer = 0
        For Each name As String In listOfOptName
            If name = findName Then
                listOfOptName(counter) = replaceName
                Exit For
            End If
            If name = " " & findName Then
                listOfOptName(counter) = " " & replaceName
                Exit For
            End If
            counter += 1
        Next
        Return listOfOptName
    End Function

    ''' <summary>
    ''' With a single part the replacement name is returned as is, which triggers the OptSel
    ''' fallback in GetNewOptionSetName. Otherwise the parts are rejoined with ",", and each part
    ''' keeps its own leading space.
    ''' </summary>
    Private Shared Function BuildOptSetNameFromList(listOfOptName As String(), replaceName As String) As String
        Dim newOptSetName As String = ""
        If listOfOptName.Count = 1 Then
            newOptSetName = replaceName
        Else
            For i As Integer = 0 To listOfOptName.Count - 1
                Dim name As String = listOfOptName(i)
                If i = listOfOptName.Count - 1 Then
                    newOptSetName &= name
                Else
                    newOptSetName &= name & ","
                End If
            Next
        End If
        Return newOptSetName
    End Function

    ''' <summary>
    ''' Joins the OptSel names with ", " in list order and swaps every name equal to findName.
    ''' </summary>
    Private Shared Function BuildOptSetNameFromOptSels(optSet As OptSet, findName As String, replaceName As String) As String
        Dim newOptSetName As String = ""
        For i As Integer = 0 To optSet.OptSels.Count - 1
            Dim os As OptSel = optSet.OptSels(i)
            If i = optSet.OptSels.Count - 1 Then
                If os.Name = findName Then
                    newOptSetName &= replaceName
                Else
                    newOptSetName &= os.Name
                End If
            Else
                If os.Name = findName Then
                    newOptSetName &= replaceName & ", "
                Else
                    newOptSetName &= os.Name & ", "
                End If
            End If
        Next
        Return newOptSetName
    End Function
    Public Shared Function GetNewOptionSetDescription(view As Views.CopyOptSet, optSet As OptSet) As String
        ' An empty New description leaves the description unchanged, even when Find text is
        ' present.
        If view.tbReplace2.Text.Length > 0 Then
            Return optSet.Description.Replace(view.tbFind2.Text, view.tbReplace2.Text)
        Else
            Return optSet.Description
        End If
    End Function
    ''' <summary>
    ''' Visits the OptSels in OptGroup.Sort order. For each one whose Code matches the Find combo,
    ''' it tries the swap. The result is that of the last matching OptSel, and True means a rule
    ''' failed.
    ''' </summary>
    Public Shared Function UpdateOptSelsAndCheckRules(view As Views.CopyOptSet, optSet As OptSet) As Boolean
        Dim failedOptionRule As Boolean = False
        Dim sortedOptSels As IOrderedEnumerable(Of OptSel) = optSet.OptSels.OrderBy(Function(optsel) optsel.OptGroup.Sort)
        For Each sel As OptSel In sortedOptSels
            If sel.Code = view.cbFind.Text Then
                ' The sorted list passed here is what the rules are evaluated against.
                failedOptionRule = HandleOptSelReplaceAndRuleCheck(view, optSet, sortedOptSels.ToList(), sel)
            End If
        Next
        Return failedOptionRule
    End Function
    ''' <summary>
    ''' Uses the first OptSel in view.OptSelCodes whose Code matches the New combo. Its properties
    ''' are copied into the target only if both the single-select group check and its Rule pass. On
    ''' failure the target is left untouched.
    ''' </summary>
    Private Shared Function HandleOptSelReplaceAndRuleCheck(view As Views.CopyOptSet, optSet As OptSet, optSelsList As List(Of OptSel), targetOptSel As OptSel) As Boolean
        Dim failedOptionRule As Boolean = False
        For Each tos As OptSel In view.OptSelCodes
            If tos.Code = view.cbReplace.Text Then
                failedOptionRule = CheckMultiSelRule(view, optSet, optSelsList, tos, view.cbFind.Text)
                If Not failedOptionRule Then
                    failedOptionRule = Not CheckSolveRule(optSelsList, tos.Rule)
                End If
                If failedOptionRule Then
                    Exit For
                End If
                UpdateOptSelProperties(targetOptSel, tos)
                Exit For
            End If
        Next
        Return failedOptionRule
    End Function
    ''' <summary>
    ''' True (failure) when another OptSel in the set belongs to the replacement's group and that
    ''' group is not multi-select. The group is looked up from the spec file for each candidate. The
    ''' exception is when the first such OptSel is the one being replaced, since the swap frees that
    ''' slot. Sets with one OptSel are never checked.
    ''' </summary>
    Private Shared Function CheckMultiSelRule(view As Views.CopyOptSet, optSet As OptSet, optSelsList As List(Of OptSel), tos As OptSel, findCode As String) As Boolean
        If optSelsList.Count > 1 Then
            Dim sameOptGroups As IEnumerable(Of OptSel) = optSet.OptSels.Where(Function(optsel) GarbeRenXml.GetOptGroup(view.lspecFile, optsel.OptGroup, True).Name = tos.OptGroup.Name AndAlso Not GarbeRenXml.GetOptGroup(view.lspecFile, optsel.OptGroup, True).MultiSel AndAlso optsel.Code <> tos.Code)
            If sameOptGroups.ToList.Count > 0 Then
                If sameOptGroups(0).Code = findCode Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' OptionRule.SolveRule returns True when the rule holds, so the caller negates it to get a
    ''' failure flag.
    ''' </summary>
    Private Shared Function CheckSolveRule(optSelsList As List(Of OptSel), rule As String) As Boolean
        Return OptionRule.SolveRule(optSelsList, rule)
    End Function
    ''' <summary>
    ''' Copies values field by field, so the target OptSel instance stays in the set and only its
    ''' data changes.
    ''' </summary>
    Private Shared Sub UpdateOptSelProperties(target As OptSel, source As OptSel)
        target.Code = source.Code
        target.Name = source.Name
        target.Rule = source.Rule
        target.Abbr = source.Abbr
        target.IncludeAllOptSets = source.IncludeAllOptSets
        target.IsDefault = source.IsDefault
    End Sub
    ''' <summary>
    ''' Compares the exact code against every option set in the spec file, reading the file on each
    ''' call.
    ''' </summary>
    Public Shared Function CheckIfOptSetExists(view As Views.CopyOptSet, newOptionSetCode As String) As Boolean
        For Each os As OptSet In GarbeRenXml.GetOptSets(view.lspecFile)
            If os.Code = newOptionSetCode Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Appends only while counter is zero. The set whose code matches the last copied set closes
    ''' the quoted list that HandleResultMessages opens. Every other set adds ", " and a line break.
    ''' </summary>
    Public Shared Function UpdateOptionSetsString(view As Views.CopyOptSet, currentString As String, optSet As OptSet, newOptionSetCode As String, counter As Integer) As String
        If counter = 0 Then
            If optSet.Code = view.CopyOptSets(view.CopyOptSets.Count - 1).Code Then
                currentString &= newOptionSetCode & """" & vbCrLf
            Else
                currentString &= newOptionSetCode & ", " & vbCrLf
            End If
        End If
        Return currentString
    End Function

    Public Shared Sub HandleResultMessages(view As Views.CopyOptSet, existCounter As Integer, failedRuleCounter As Integer, listOfOptionSetsString As String, listOfOptionSetsString2 As String)
        ' A zero counter is treated as having entries to report. Each message is followed by
        ' restoring CopyOptSets from CopyOfCopyOptSets so the user can edit and retry. Only when
        ' both counters are non-zero does the dialog close with DialogResult True.
        If existCounter = 0 OrElse failedRuleCounter = 0 Then

            If existCounter = 0 AndAlso failedRuleCounter = 0 Then
                MessageBox.Show("The following option set(s) already exist." & vbCrLf & """" & listOfOptionSetsString & vbCrLf & vbCrLf & "The following option set(s) have option rule errors." & vbCrLf & """" & listOfOptionSetsString2, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                view.CopyOptSets = view.CopyOfCopyOptSets

            ElseIf existCounter = 0 Then
                MessageBox.Show("The following option set(s) already exist." & vbCrLf & """" & listOfOptionSetsString, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                view.CopyOptSets = view.CopyOfCopyOptSets

            ElseIf failedRuleCounter = 0 Then
                MessageBox.Show("The following option set(s) have option rule errors." & vbCrLf & """" & listOfOptionSetsString2, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                view.CopyOptSets = view.CopyOfCopyOptSets
            End If
        Else
            view.DialogResult = True
            view.Close()
        End If
    End Sub
End Class
