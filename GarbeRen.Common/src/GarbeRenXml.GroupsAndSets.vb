' Reads option groups, option package groups and option sets from GarbeRen XML files and builds
' the model objects the rest of the program uses. Each lookup checks the expected root section
' with ValRootElem, walks the matching XElement children and copies their attributes into new
' OptGroup, OptPackageGroup or OptSet instances. Apart from GetExtraOptSels, every lookup returns
' Nothing when nothing matches or any step throws. Packages and sets store their selections only
' as codes, which GetOptSel resolves. Group lookups can fall back to the files listed by
' GetOptionLinks.
Imports System.Collections.ObjectModel
Imports System.Xml.Linq
Imports GarbeRen.Common.Models
Imports System.IO

Partial Public Module GarbeRenXml

#Region "OptGroups"

    ''' <summary>
    ''' Returns the first group under OptGroups whose Code matches, with all its selections built.
    ''' If none matches, it searches the linked files.
    ''' </summary>
    Public Function GetOptGroupByCode(path As String, _code As String, Optional IncludeLinks As Boolean = True) As OptGroup

        Try
            If Not GarbeRenXml.ValRootElem(path, "OptGroups", False) Then Return Nothing

            Dim xdoc As XDocument = XDocument.Load(path)
            For Each xelem In xdoc.Root.Element("OptGroups").Elements
                ' Elements without a Code attribute are skipped. Both sides are lowercased, so a
                ' requested "abc" matches Code="ABC".
                If xelem.Attribute("Code") Is Nothing OrElse xelem.Attribute("Code").Value.ToLower <> _code.ToLower Then
                    Continue For
                End If

                ' Rule, MultiSel and RequireSel must be present, or .Value throws. The catch then
                ' returns Nothing for the whole call, and the linked files are never searched.
                Dim OptGroup As New OptGroup(xelem.Attribute("Sort"), xelem.Attribute("Name"), xelem.Attribute("Rule").Value, xelem.Attribute("MultiSel").Value, xelem.Attribute("RequireSel").Value, Nothing, False, "", False, False)
                OptGroup.Code = xelem.Attribute("Code").Value
                OptGroup.OptSels = New ObservableCollection(Of OptSel)
                For Each xOptSel In xelem.Element("OptSels").Elements
                    ' Each selection needs Code, Name, Rule, Abbr and IsDefault attributes, and it
                    ' is given the group being built as its parent.
                    Dim OptSel As New OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value, xOptSel.Attribute("Abbr").Value, xOptSel.Attribute("IsDefault").Value, OptGroup, False, "")
                    ' Number is optional and is left at the constructor's value when the attribute
                    ' is absent.
                    If xOptSel.Attribute("Number") IsNot Nothing Then OptSel.Number = xOptSel.Attribute("Number")
                    OptGroup.OptSels.Add(OptSel)
                    ' DefaultSel is set only for groups that require a selection. When several
                    ' selections are marked default, the last one read wins.
                    If OptGroup.RequireSel AndAlso OptSel.IsDefault Then OptGroup.DefaultSel = OptSel
                Next

                ' Only the first matching element is used, so later groups with the same code in
                ' this file are never seen.
                Return OptGroup
            Next

            If IncludeLinks Then
                For Each opl In GetOptionLinks(path)
                    ' The recursive call passes IncludeLinks = False, so only this file's own
                    ' links are searched. Links inside linked files are not followed, which also
                    ' keeps circular links from recursing.
                    Dim optgrp = GetOptGroupByCode(opl.FilePath, _code, False)
                    If optgrp IsNot Nothing Then Return optgrp
                Next
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same search as the path overload, but on a document already loaded. The linked files are
    ''' still loaded from disk through the path overload.
    ''' </summary>
    Public Function GetOptGroupByCode(xdoc As XDocument, _code As String, Optional IncludeLinks As Boolean = True) As OptGroup
        Try
            If Not GarbeRenXml.ValRootElem(xdoc, "OptGroups") Then Return Nothing

            For Each xelem In xdoc.Root.Element("OptGroups").Elements
                If xelem.Attribute("Code") Is Nothing OrElse xelem.Attribute("Code").Value.ToLower <> _code.ToLower Then
                    Continue For
                End If

                Dim OptGroup As New OptGroup(xelem.Attribute("Sort"), xelem.Attribute("Name"), xelem.Attribute("Rule").Value, xelem.Attribute("MultiSel").Value, xelem.Attribute("RequireSel").Value, Nothing, False, "", False, False)
                OptGroup.Code = xelem.Attribute("Code").Value
                OptGroup.OptSels = New ObservableCollection(Of OptSel)
                For Each xOptSel In xelem.Element("OptSels").Elements
                    Dim OptSel As New OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value, xOptSel.Attribute("Abbr").Value, xOptSel.Attribute("IsDefault").Value, OptGroup, False, "")
                    If xOptSel.Attribute("Number") IsNot Nothing Then OptSel.Number = xOptSel.Attribute("Number")
                    OptGroup.OptSels.Add(OptSel)
                    If OptGroup.RequireSel AndAlso OptSel.IsDefault Then OptGroup.DefaultSel = OptSel
                Next

                Return OptGroup

            Next

            If IncludeLinks Then
                For Each opl In GetOptionLinks(xdoc)
                    Dim optgrp = GetOptGroupByCode(opl.FilePath, _code, False)
                    If optgrp IsNot Nothing Then Return optgrp
                Next
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds a group by its Prefix attribute instead of its Code, using the same case-insensitive
    ''' match and one-level link fallback.
    ''' </summary>
    Public Function GetOptGroupByPrefix(path As String, _prefix As String, Optional IncludeLinks As Boolean = True) As OptGroup

        Try
            If Not GarbeRenXml.ValRootElem(path, "OptGroups", False) Then Return Nothing

            Dim xdoc As XDocument = XDocument.Load(path)
            For Each xelem In xdoc.Root.Element("OptGroups").Elements
                If xelem.Attribute("Prefix") Is Nothing OrElse xelem.Attribute("Prefix").Value.ToLower <> _prefix.ToLower Then
                    Continue For
                End If

                ' Unlike the Code lookups, this passes True and the prefix to the constructor and
                ' never reads the Code attribute.
                Dim OptGroup As New OptGroup(xelem.Attribute("Sort"), xelem.Attribute("Name"), xelem.Attribute("Rule").Value, xelem.Attribute("MultiSel").Value, xelem.Attribute("RequireSel").Value, Nothing, True, xelem.Attribute("Prefix").Value, False, False)
                OptGroup.Prefix = xelem.Attribute("Prefix").Value
                OptGroup.OptSels = New ObservableCollection(Of OptSel)
                For Each xOptSel In xelem.Element("OptSels").Elements
                    Dim OptSel As New OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value, xOptSel.Attribute("Abbr").Value, xOptSel.Attribute("IsDefault").Value, OptGroup, False, "")
                    If xOptSel.Attribute("Number") IsNot Nothing Then OptSel.Number = xOptSel.Attribute("Number")
                    OptGroup.OptSels.Add(OptSel)
                    If OptGroup.RequireSel AndAlso OptSel.IsDefault Then OptGroup.DefaultSel = OptSel
                Next

                Return OptGroup
            Next

            If IncludeLinks Then
                For Each opl In GetOptionLinks(path)
                    ' Linked files are searched by prefix as well, again without following their
                    ' own links.
                    Dim optgrp = GetOptGroupByPrefix(opl.FilePath, _prefix, False)
                    If optgrp IsNot Nothing Then Return optgrp
                Next
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#End Region

#Region "OptPackageGroups"

    ''' <summary>
    ''' Only opg.Name is read from the argument; the result is a new object built from the file.
    ''' </summary>
    Public Function GetOptPackageGroup(path As String, opg As OptPackageGroup) As OptPackageGroup
        Try
            If Not GarbeRenXml.ValRootElem(path, "OptPackageGroups", False) Then Return Nothing

            Dim xdoc As XDocument = XDocument.Load(path)
            ' Name matching is exact and case-sensitive. An OptPackageGroup element without a Name
            ' attribute makes the query throw, which ends in the message box below.
            Dim xelems = From xelem In xdoc.Root.Element("OptPackageGroups").Elements("OptPackageGroup") Where xelem.Attribute("Name").Value = opg.Name
            If xelems.Count > 0 Then
                Dim optPackageGroup As New OptPackageGroup(xelems(0).Attribute("Sort").Value, xelems(0).Attribute("Name").Value, xelems(0).Attribute("MultiSel").Value, xelems(0).Attribute("RequireSel").Value, xelems(0).Attribute("Color").Value, Nothing)
                Dim optPackages As New ObservableCollection(Of OptPackage)
                ' Packages are built in order of their Name attribute, not in document order.
                For Each xOptPack In xelems(0).Element("OptPackages").Elements.OrderBy(Function(xOp) xOp.Attribute("Name").Value)
                    Dim optPackage As New OptPackage(xOptPack.Attribute("Name").Value, xOptPack.Attribute("Color").Value, xOptPack.Attribute("IsDefault").Value, optPackageGroup)
                    ' As with option groups, the last default package wins, and only when
                    ' RequireSel is set.
                    If optPackageGroup.RequireSel AndAlso optPackage.IsDefault Then optPackageGroup.DefaultPackage = optPackage

                    Dim optSels As New ObservableCollection(Of OptSel)
                    ' Each child's text is a selection code. Codes are sorted by that text and
                    ' resolved against the same document, and codes GetOptSel cannot resolve are
                    ' dropped from the package.
                    For Each xOptSel In xOptPack.Element("OptSels").Elements.OrderBy(Function(xOs) xOs.Value)
                        Dim optSel = GetOptSel(xdoc, New OptSel(xOptSel.Value, "", False), True)
                        If optSel IsNot Nothing Then optSels.Add(optSel)
                    Next
                    optPackage.OptSels = optSels

                    optPackages.Add(optPackage)
                Next
                optPackageGroup.OptPackages = optPackages

                Return optPackageGroup
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' This is the one lookup here that reports its failure to the user before returning
            ' Nothing.
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

#End Region

#Region "OptSets"

    ''' <summary>
    ''' Collects, as stub OptSels holding only a code, the codes of the groups that own the set's
    ''' selections. Example: a set holding A1, A2 and B1, where group A owns A1 and A2 and group B
    ''' owns B1, yields stubs with codes A and B, in that order.
    ''' </summary>
    Public Function GetExtraOptSels(path As String, ost As OptSet) As List(Of OptSel)
        Dim optlist As New List(Of OptSel)

        Try
            Dim groups = GetOptGroups(path, Nothing, Nothing, True)
            For Each ostsel In ost.OptSels
                ' Despite its name, this flag becomes True once a group has been recorded for the
                ' current selection, so the remaining groups are skipped for it.
                Dim parent_not_found = False
                For Each optg In groups
                    If parent_not_found Then Continue For
                    ' Groups without a code cannot be recorded, because their code is what goes
                    ' into the result.
                    If String.IsNullOrEmpty(optg.Code) Then Continue For
                    ' IF you are already on the list than skip
                    If optlist.Any(Function(x) x.Code = optg.Code) Then Continue For
                    ' Selection codes are compared case-sensitively here, unlike the group code
                    ' lookups above.
                    If optg.OptSels.Any(Function(c) c.Code = ostsel.Code) Then
                        optlist.Add(New OptSel(optg.Code, "", False))
                        parent_not_found = True
                    End If
                Next
            Next

        Catch ex As Exception
            ' On failure the user sees a message box, and whatever was collected before the
            ' exception is still returned.
            System.Windows.MessageBox.Show("Failed to get data")
        End Try

        Return optlist
    End Function

    ''' <summary>
    ''' Looks up a set by exact, case-sensitive Code. When IncludeOptSels is False, OptSels is left
    ''' as the constructor sets it.
    ''' </summary>
    Public Function GetOptSet(path As String, ost As OptSet, Optional IncludeOptSels As Boolean = True) As OptSet

        Try
            If Not GarbeRenXml.ValRootElem(path, "OptSets", False) Then Return Nothing

            Dim xdoc As XDocument = XDocument.Load(path)
            ' Every OptSet element needs a Code attribute; one without it makes the query throw,
            ' and the call returns Nothing.
            Dim xelems = From xelem In xdoc.Root.Element("OptSets").Elements("OptSet") Where xelem.Attribute("Code").Value = ost.Code
            If xelems.Count > 0 Then
                Dim optSet As New OptSet(xelems(0).Attribute("Code"), xelems(0).Attribute("Name"))
                Dim descAttrib As XAttribute = xelems(0).Attribute("Description")
                If descAttrib IsNot Nothing Then optSet.Description = descAttrib.Value
                Try
                    ' A missing ForMaterials attribute or a value that does not convert to Boolean
                    ' both fall back to True.
                    optSet.ForMaterials = xelems(0).Attribute("ForMaterials").Value
                Catch ex As Exception
                    optSet.ForMaterials = True
                End Try
                ' OptSel List
                If IncludeOptSels Then
                    optSet.OptSels = New ObservableCollection(Of OptSel)
                    For Each xOptSel In xelems(0).Element("OptSels").Elements
                        ' Each child's text is a selection code resolved in the same document.
                        ' Unresolved codes are dropped, so the result can hold fewer selections
                        ' than the file lists.
                        Dim optsel = GetOptSel(xdoc, New OptSel(xOptSel.Value, "", False), True)
                        If optsel IsNot Nothing Then optSet.OptSels.Add(optsel)
                    Next
                End If

                Return optSet
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same as the path overload, but works on a document that is already loaded.
    ''' </summary>
    Public Function GetOptSet(xdoc As XDocument, ost As OptSet, Optional IncludeOptSels As Boolean = True) As OptSet

        Try
            If Not GarbeRenXml.ValRootElem(xdoc, "OptSets") Then Return Nothing

            Dim xelems = From xelem In xdoc.Root.Element("OptSets").Elements("OptSet") Where xelem.Attribute("Code").Value = ost.Code
            If xelems.Count > 0 Then
                Dim optSet As New OptSet(xelems(0).Attribute("Code"), xelems(0).Attribute("Name"))
                Dim descAttrib As XAttribute = xelems(0).Attribute("Description")
                If descAttrib IsNot Nothing Then optSet.Description = descAttrib.Value
                Try
                    optSet.ForMaterials = xelems(0).Attribute("ForMaterials").Value
                Catch ex As Exception
                    optSet.ForMaterials = True
                End Try
                If IncludeOptSels Then
                    optSet.OptSels = New ObservableCollection(Of OptSel)
                    For Each xOptSel In xelems(0).Element("OptSels").Elements
                        Dim optsel = GetOptSel(xdoc, New OptSel(xOptSel.Value, "", False), True)
                        If optsel IsNot Nothing Then optSet.OptSels.Add(optsel)
                    Next
                End If

                Return optSet
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the first set whose stored selection codes match the given list, ignoring order, and
    ''' returns it with each selection fully resolved.
    ''' </summary>
    Public Function GetOptSetBySels(path As String, OptSels As List(Of OptSel)) As OptSet
        Try
            If Not GarbeRenXml.ValRootElem(path, "OptSets", False) Then Return Nothing

            Dim xdoc As XDocument = XDocument.Load(path)
            Dim xElemSets = From xelem In xdoc.Root.Element("OptSets").Elements("OptSet") Select xelem
            For Each xElemSet In xElemSets
                ' A set qualifies only if it has exactly as many selection children as the list
                ' has entries and every given code appears among them. Repeated codes in the list
                ' each count toward that total.
                Dim optsel_not_found = False
                ' Sets should have equal number of Optsels as provided
                If xElemSet.Element("OptSels").Elements.Count <> OptSels.Count Then Continue For
                ' Sets should contain each OptSel provided
                For Each optsel_c In OptSels
                    ' Codes are compared exactly and case-sensitively against each child's text. A
                    ' set without an OptSels element throws, and the whole call returns Nothing.
                    Dim xelems = From xelem In xElemSet.Element("OptSels").Elements Where xelem.Value = optsel_c.Code
                    If xelems.Count < 1 Then
                        optsel_not_found = True
                        Exit For
                    End If
                Next
                If optsel_not_found Then Continue For
                ' IF you are here than Set is found

                Dim optSet As New OptSet(xElemSet.Attribute("Code"), xElemSet.Attribute("Name"))
                Dim descAttrib As XAttribute = xElemSet.Attribute("Description")
                If descAttrib IsNot Nothing Then optSet.Description = descAttrib.Value
                Try
                    optSet.ForMaterials = xElemSet.Attribute("ForMaterials").Value
                Catch ex As Exception
                    optSet.ForMaterials = True
                End Try
                optSet.OptSels = New ObservableCollection(Of OptSel)
                For Each optsel In OptSels
                    ' Selections are resolved from the caller's list, in the caller's order, using
                    ' the path overload of GetOptSel, which takes the file path again for every
                    ' selection.
                    optsel = GetOptSel(path, New OptSel(optsel.Code, "", False), True)
                    If optsel IsNot Nothing Then optSet.OptSels.Add(optsel)
                Next

                Return optSet
            Next
        Catch ex As Exception
            Return Nothing
        End Try

        ' Reached when no set in the file matches the given selections.
        Return Nothing
    End Function

#End Region

End Module
