' Edit, find-and-replace and delete helpers for XML configuration files that hold option groups,
' selections, sets and package groups. Each method checks the expected root section with
' ValRootElem, loads the whole file into an XDocument, finds elements by their Name or Code
' attribute through LINQ over fixed element paths, and changes them in memory. SaveXdoc writes the
' document back only after every change has succeeded, so a failure partway leaves the file as it
' was. Errors are caught rather than rethrown: most methods return False or an empty list, and
' some show the message in a box. Each find-and-replace method swaps one selection code for
' another within a single file layout.
Imports System.IO
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports GarbeRen.Common.Models

Partial Public Module GarbeRenXml
#Region "Edit"
    ''' <summary>
    ''' Finds every package across all groups whose Name matches op.Name, ignoring case. If top
    ''' belongs to a different group, the package is moved there. Its name and color are then
    ''' overwritten and its selection list is rebuilt from top.
    ''' </summary>
    Function EditOptPackage(path As String, op As OptPackage, top As OptPackage) As Boolean
        Try
            'Validate config file
            If Not ValRootElem(path, "OptPackageGroups", False) Then Return False

            'Edit item
            Dim xdoc As XDocument = XDocument.Load(path)
            ' ToList takes a fixed copy of the matches before the loop, so removing or moving an
            ' element inside the loop does not disturb the enumeration.
            Dim query As List(Of XElement) = (From xpath In xdoc.Root.Element("OptPackageGroups").Elements("OptPackageGroup").
                                               Elements("OptPackages").Elements("OptPackage")
                                               Where xpath.Attribute("Name").Value.ToLower = op.Name.ToLower).ToList
            For Each xpath As XElement In query
                ' Group names are compared ignoring case, so "Wheels" and "wheels" count as the
                ' same group and the package is not moved.
                If op.OptPackageGroup.Name.ToLower <> top.OptPackageGroup.Name.ToLower Then
                    'Move item
                    xpath.Remove()
                    ' Searches every child of OptPackageGroups by Name, whatever its element name.
                    ' A child without a Name attribute throws here, and the edit returns False.
                    Dim query2 As IEnumerable(Of XElement) =
                        (From xelem In xdoc.Root.Element("OptPackageGroups").Elements
                         Where xelem.Attribute("Name").Value.ToLower = top.OptPackageGroup.Name.ToLower)
                    ' Returning here skips SaveXdoc, so the removal done just above never reaches
                    ' the file.
                    If query2.Count < 1 Then Return False
                    Dim xelem2 As XElement = query2(0)
                    ' The removed element is added back at the end of the target group's
                    ' OptPackages. xpath still refers to that same element, so the edits below
                    ' apply to it in its new place.
                    xelem2.Element("OptPackages").Add(xpath)
                End If
                ' If the Name or Color attribute is missing, Attribute returns Nothing and .Value
                ' throws, so the whole edit returns False.
                xpath.Attribute("Name").Value = top.Name
                If top.Color IsNot Nothing Then
                    ' The color is stored as the brush's ToString text, and as an empty string
                    ' when no color is set.
                    xpath.Attribute("Color").Value = top.Color.SolidColorBrush.ToString
                Else
                    xpath.Attribute("Color").Value = ""
                End If
                ' Every existing OptSels child is removed and a new one is built from top.OptSels
                ' in order, so the list is replaced, not merged.
                Try
                    xpath.Elements("OptSels").Remove()
                Catch ex As Exception
                End Try
                Dim xselelem As XElement = New XElement("OptSels")
                For Each seloptsel In top.OptSels
                    xselelem.Add(New XElement("OptSel", seloptsel.Code))
                Next
                xpath.Add(xselelem)
            Next
            SaveXdoc(xdoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Matches groups by opg.Name ignoring case, copies sort, name, selection flags and color from
    ''' topg, then recomputes IsDefault on each package in those groups.
    ''' </summary>
    Function EditOptPackageGroup(path As String, opg As OptPackageGroup, topg As OptPackageGroup) As Boolean
        Try
            'Validate config file
            If Not ValRootElem(path, "OptPackageGroups", False) Then Return False

            'Edit group
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim query As List(Of XElement) = (From xpath In xdoc.Root.Element("OptPackageGroups").Elements("OptPackageGroup")
                                               Where xpath.Attribute("Name").Value.ToLower = opg.Name.ToLower).ToList
            For Each xpath As XElement In query
                ' Sort and the Boolean flags are stored by implicit conversion to strings, so the
                ' Booleans become "True" or "False".
                xpath.Attribute("Sort").Value = topg.Sort
                xpath.Attribute("Name").Value = topg.Name
                xpath.Attribute("MultiSel").Value = topg.MultiSel
                xpath.Attribute("RequireSel").Value = topg.RequireSel
                If topg.Color Is Nothing Then
                    xpath.Attribute("Color").Value = ""
                Else
                    xpath.Attribute("Color").Value = topg.Color.SolidColorBrush.ToString
                End If
                ' When RequireSel is False every package is cleared. Otherwise only packages named
                ' exactly like topg.DefaultPackage are flagged; for packages A, B and C with
                ' default B, only B becomes True. If DefaultPackage is Nothing, the exception is
                ' shown and nothing is saved.
                For Each xelem As XElement In xpath.Element("OptPackages").Elements
                    If topg.RequireSel = False Then
                        xelem.Attribute("IsDefault").Value = False
                    Else
                        ' This comparison is case-sensitive, unlike the group lookup above.
                        If xelem.Attribute("Name").Value = topg.DefaultPackage.Name Then
                            xelem.Attribute("IsDefault").Value = True
                        Else
                            xelem.Attribute("IsDefault").Value = False
                        End If
                    End If
                Next
            Next
            SaveXdoc(xdoc, path, True)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Matches sets by exact Code. It then rewrites code, name, description and ForMaterials and
    ''' rebuilds the selection list from tost.
    ''' </summary>
    Function EditOptSet(path As String, ost As OptSet, tost As OptSet) As Boolean
        Try
            'Validate config file
            If Not ValRootElem(path, "OptSets", False) Then Return False

            'Edit set
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim query As List(Of XElement) = (From xpath In xdoc.Root.Element("OptSets").Elements("OptSet")
                                               Where xpath.Attribute("Code").Value = ost.Code).ToList
            For Each xpath As XElement In query
                xpath.Attribute("Code").Value = tost.Code
                xpath.Attribute("Name").Value = tost.Name
                ' A missing Description attribute is added instead of assigned.
                Dim xdesc As XAttribute = xpath.Attribute("Description")
                If xdesc IsNot Nothing Then
                    xpath.Attribute("Description").Value = tost.Description
                Else
                    xpath.Add(New XAttribute("Description", tost.Description))
                End If
                ' A missing ForMaterials attribute makes .Value throw a NullReferenceException;
                ' the catch then adds the attribute with the new value.
                Try
                    xpath.Attribute("ForMaterials").Value = tost.ForMaterials
                Catch ex As Exception
                    xpath.Add(New XAttribute("ForMaterials", tost.ForMaterials))
                End Try
                Try
                    xpath.Elements("OptSels").Remove()
                Catch ex As Exception
                End Try
                Dim xselelem As XElement = New XElement("OptSels")
                For Each optsel In tost.OptSels
                    xselelem.Add(New XElement("OptSel", optsel.Code))
                Next
                xpath.Add(xselelem)
            Next
            SaveXdoc(xdoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Find and Replace"
    ''' <summary>
    ''' Rewrites the Rule attribute of each OptGroup and each of its OptSels, replacing one
    ''' selection code with another. Codes are matched as whole tokens separated by spaces.
    ''' </summary>
    Sub FindReplaceOptSelRules(path As String, findOS As OptSel, replaceOS As OptSel)
        Try
            'Validate config file
            If Not ValRootElem(path, "OptGroups", False) Then Return

            'Find and replace
            Dim findCode As String = " " & findOS.Code & " "
            ' Both codes and each rule are padded with spaces, so "a1" matches in "a1 or b2" but
            ' not inside "a12". A code written directly against another character, such as a
            ' parenthesis, is not matched.
            Dim replaceCode As String = " " & replaceOS.Code & " "
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim query As List(Of XElement) = (From xoptgroup In xdoc.Root.Element("OptGroups").Elements
                                               Select xoptgroup).ToList
            For Each xoptgroup As XElement In query 'A
                'OptGroup: Rule
                Dim xoptgroupRule As XAttribute = xoptgroup.Attribute("Rule")
                If xoptgroupRule IsNot Nothing AndAlso Not String.IsNullOrEmpty(xoptgroupRule.Value) Then
                    Dim rule As String = xoptgroupRule.Value.ToLower
                    Dim rule2 As String = " " & rule & " "
                    ' Example: rule "A1 OR B2", find A1, replace C3. The rule becomes " a1 or b2
                    ' ", then " c3 or b2 ", and after trimming "c3 or b2". That differs from the
                    ' original, so it is rebuilt through OptRule.
                    rule2 = rule2.Replace(findCode.ToLower, replaceCode.ToLower)
                    rule2 = rule2.Trim
                    ' A rule with no match is left untouched, original casing included.
                    If rule.ToLower <> rule2.ToLower Then
                        xoptgroupRule.Value = New OptRule(xdoc, rule2).GetRuleString
                    End If
                End If
                ' Every group must have an OptSels element; otherwise the exception is shown and
                ' nothing is saved.
                Dim query_optsel As List(Of XElement) = (From xoptsel In xoptgroup.Element("OptSels").Elements
                                               Select xoptsel).ToList
                For Each xoptsel As XElement In query_optsel 'A
                    'OptSel: Rule
                    Dim xoptselRule As XAttribute = xoptsel.Attribute("Rule")
                    If xoptselRule IsNot Nothing AndAlso Not String.IsNullOrEmpty(xoptselRule.Value) Then
                        Dim rule As String = xoptselRule.Value.ToLower
                        Dim rule2 As String = " " & rule & " "
                        rule2 = rule2.Replace(findCode.ToLower, replaceCode.ToLower)
                        rule2 = rule2.Trim
                        If rule.ToLower <> rule2.ToLower Then
                            xoptselRule.Value = New OptRule(xdoc, rule2).GetRuleString
                        End If
                    End If
                Next
            Next
            SaveXdoc(xdoc, path, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' For each set that lists findOS.Code, replaces that selection. The set's dot-separated Code
    ''' segment equal to findOS.Abbr and its comma-separated Name part equal to findOS.Name are
    ''' swapped as well. Returns old/new code pairs for sets whose Code changed.
    ''' </summary>
    Function FindReplaceOptSet(path As String, findOS As OptSel, replaceOS As OptSel) As List(Of FindReplace)
        Dim findcodes As New List(Of FindReplace)

        Try
            'Validate config file
            If Not ValRootElem(path, "OptSets", False) Then Return findcodes

            'Find and replace
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim query As List(Of XElement) = (From xoptset In xdoc.Root.Element("OptSets").Elements
                                              Select xoptset).ToList
            For Each xoptset As XElement In query 'A
                Dim query_optsel As List(Of XElement) =
                    (From xoptsel In xoptset.Element("OptSels").Elements
                     Where xoptsel.Value = findOS.Code).ToList
                ' This pre-check only skips sets that do not contain the code; the loop below
                ' repeats the search in order to edit.
                If query_optsel.Count < 1 Then Continue For
                ' The code is captured before it is rewritten so it can be compared afterwards.
                Dim ocode As String = xoptset.Attribute("Code").Value
                For Each xoptsel As XElement In xoptset.Element("OptSels").Elements
                    If xoptsel.Value = findOS.Code Then
                        'Sel Code
                        xoptsel.Value = replaceOS.Code
                        'OS Code
                        Dim ncode As String = ""
                        ' Example: Code "X.A.Y" with Abbr A replaced by B gives "X.B.Y". Segments
                        ' are compared exactly.
                        For Each s As String In xoptset.Attribute("Code").Value.Split(".")
                            If (ncode.Length > 0) Then ncode = (ncode & ".")
                            If s = findOS.Abbr Then
                                ncode = (ncode & replaceOS.Abbr)
                            Else
                                ncode = (ncode & s)
                            End If
                        Next
                        xoptset.Attribute("Code").Value = ncode
                        'OS Name
                        Dim nname As String = ""
                        ' Name parts are trimmed and joined with ", ", so "Red,Large" with Red
                        ' replaced by Blue becomes "Blue, Large".
                        For Each s As String In xoptset.Attribute("Name").Value.Split(",")
                            If (nname.Length > 0) Then nname = (nname & ", ")
                            If s.Trim = findOS.Name.Trim Then
                                nname = (nname & replaceOS.Name)
                            Else
                                nname = (nname & s.Trim)
                            End If
                        Next
                        xoptset.Attribute("Name").Value = nname
                        If ocode <> ncode Then
                            findcodes.Add(New FindReplace(ocode, ncode))
                        End If
                        ' Only the first matching selection in each set is replaced.
                        Exit For
                    End If
                Next
            Next
            ' If anything throws before this point, nothing is saved, and an empty list is
            ' returned.
            SaveXdoc(xdoc, path, True)
        Catch ex As Exception
            ' Clearing the list makes any failure look the same as a file with no matches.
            findcodes.Clear()
        End Try

        Return findcodes
    End Function
    ''' <summary>
    ''' Replaces the selection code in each package's OptSels. Only the first match per package is
    ''' changed, and names and rules are left alone.
    ''' </summary>
    Sub FindReplaceOptPackage(path As String, findOS As OptSel, replaceOS As OptSel)
        Try
            'Validate config file
            If Not ValRootElem(path, "OptPackageGroups", False) Then Return

            'Find and replace
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim query As List(Of XElement) = (From xoptpackagegroup In xdoc.Root.Element("OptPackageGroups").Elements
                                              Select xoptpackagegroup).ToList
            For Each xoptpackagegroup As XElement In query 'A
                Dim query2 As List(Of XElement) =
                    (From xoptpackage In xoptpackagegroup.Element("OptPackages").Elements
                     Select xoptpackage).ToList
                For Each xoptpackage As XElement In query2 'B
                    For Each xoptsel In xoptpackage.Element("OptSels").Elements
                        If xoptsel.Value = findOS.Code Then
                            xoptsel.Value = replaceOS.Code
                            Exit For
                        End If
                    Next
                Next
            Next
            SaveXdoc(xdoc, path, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region

#Region "Del"
    ''' <summary>
    ''' Removes every OptGroup whose Code equals og.Code; groups without a Code attribute are
    ''' skipped. Returns True even when nothing matched.
    ''' </summary>
    Function DelOptGroup(path As String, og As OptGroup) As Boolean
        Try
            'Validate root element
            If Not ValRootElem(path, "OptGroups", False) Then Return False

            'Del
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim query As List(Of XElement) =
                    (From xgroup In xdoc.Root.Element("OptGroups").Elements("OptGroup")
                     Where xgroup.Attribute("Code") IsNot Nothing AndAlso xgroup.Attribute("Code").Value = og.Code).ToList
            For Each xgroup As XElement In query
                xgroup.Remove()
            Next
            SaveXdoc(xdoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes every group whose Name matches exactly, including case. Returns True even when
    ''' nothing matched.
    ''' </summary>
    Function DelOptPackageGroup(path As String, opg As OptPackageGroup) As Boolean
        Try
            'Validate root element
            If Not ValRootElem(path, "OptPackageGroups", False) Then Return False

            'Del
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim query As List(Of XElement) =
                    (From xpackagegroup In xdoc.Root.Element("OptPackageGroups").Elements("OptPackageGroup")
                     Where xpackagegroup.Attribute("Name").Value = opg.Name).ToList
            For Each xpackagegroup As XElement In query
                xpackagegroup.Remove()
            Next
            SaveXdoc(xdoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes only the first package whose Name matches exactly, case-sensitively, unlike
    ''' EditOptPackage. When none match, query(0) throws, so the method returns False and the file
    ''' is not saved.
    ''' </summary>
    Function DelOptPackage(path As String, op As OptPackage) As Boolean
        Try
            'Validate root element
            If Not ValRootElem(path, "OptPackageGroups", False) Then Return False

            'Del
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim query As List(Of XElement) =
                    (From xpackage In xdoc.Root.Element("OptPackageGroups").Elements("OptPackageGroup").
                       Elements("OptPackages").Elements("OptPackage")
                     Where xpackage.Attribute("Name").Value = op.Name).ToList
            query(0).Remove()
            SaveXdoc(xdoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Function DelOptSel(path As String, os As OptSel) As Boolean
        Try
            'Validate root element
            If Not ValRootElem(path, "OptGroups", False) Then Return False

            'Del
            Dim xdoc As XDocument = XDocument.Load(path)
            ' Selections are matched by their Code attribute across all option groups.
            Dim query As List(Of XElement) =
                    (From xopt In xdoc.Root.Element("OptGroups").Elements("OptGroup").
                       Elements("OptSels").Elements("OptSel")
                     Where xopt.Attribute("Code").Value = os.Code).ToList
            ' Only the first match is removed. When no selection has this code, the method returns
            ' False without saving.
            query(0).Remove()
            SaveXdoc(xdoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Function DelOptSet(path As String, ost As OptSet) As Boolean
        Try
            'Validate root element
            If Not ValRootElem(path, "OptSets", False) Then Return False

            'Del
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim query As List(Of XElement) =
                    (From xos In xdoc.Root.Element("OptSets").Elements("OptSet")
                     Where xos.Attribute("Code").Value = ost.Code).ToList
            ' Only the first set with this code is removed. When none match, the method returns
            ' False and the file is unchanged.
            query(0).Remove()
            SaveXdoc(xdoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

End Module
