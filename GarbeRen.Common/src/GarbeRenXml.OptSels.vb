' Reads and edits option data kept in XML files whose root holds OptSets and OptGroups sections.
' Each lookup loads the file and scans every OptGroup's OptSels children in document order. It
' builds an OptSel, or a whole OptGroup, from the first element whose chosen key matches. If
' nothing matched and links are allowed, the same search runs once in each file that
' GetOptionLinks returns for the source. Linked files are searched with links turned off, so only
' one level of linking is followed. Every method catches all exceptions and reports failure as
' False or Nothing, so one malformed element ends the whole search, links included.
Imports System.IO
Imports System.Xml.Serialization
Imports GarbeRen.Common.Models
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Xml.Linq
Imports System.Xml.XPath

Partial Public Module GarbeRenXml

    ''' <summary>
    ''' Removes every OptSet whose Name and Code both match an entry in ostList, ignoring case, and
    ''' saves once at the end. Returns False on any exception, in which case nothing is written.
    ''' </summary>
    Public Function DelOptSets(path As String, ostList As List(Of OptSet)) As Boolean

        Try

            ' When ValRootElem reports false for the OptSets section, the method returns False
            ' before the file is loaded.
            If Not ValRootElem(path, "OptSets", False) Then Return False

            Dim xdoc = XDocument.Load(path)

            ' Each entry in ostList runs its own query, so duplicate entries do no harm: a later
            ' pass finds nothing left to remove. An empty ostList still reaches the save.
            For Each sk In ostList

                ' ToList takes a snapshot of the matches before any removal, because removing
                ' elements while the lazy Elements sequence is still being walked would disturb
                ' the enumeration. Example: an entry with Name "Base" and Code "B1" removes an
                ' element with Name="BASE" and Code="b1". An OptSet lacking Name or Code makes
                ' .Value throw.
                Dim osList = (From xelem In xdoc.Root.Element("OptSets").Elements("OptSet") Where xelem.Attribute("Name").Value.ToLower = sk.Name.ToLower AndAlso xelem.Attribute("Code").Value.ToLower = sk.Code.ToLower).ToList

                For Each xe In osList
                    xe.Remove()
                Next

            Next

            ' Runs only after every entry in ostList has been processed, so the file is written
            ' once per call.
            SaveXdoc(xdoc, path, True)

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function



    ''' <summary>
    ''' Finds the first OptSel whose Code matches osTmp.Code, ignoring case, searching this file
    ''' first and then its linked files. Only osTmp.Code is read. The returned OptSel's group is a
    ''' fresh OptGroup whose OptSels collection stays empty, so callers that need the sibling
    ''' selections must use GetOptGroup.
    ''' </summary>
    Public Function GetOptSel(path As String, osTmp As OptSel, Optional IncludeLinks As Boolean = True) As OptSel

        Try

            If Not ValRootElem(path, "OptGroups", False) Then Return Nothing

            Dim xdoc = XDocument.Load(path)

            Dim xelems = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup")

            ' When the section has no OptGroup children, the scan is skipped and the search falls
            ' through to the linked files.
            If xelems.Count > 0 Then

                For Each osg In xelems

                    ' A group without an OptSels child makes Element return Nothing and .Elements
                    ' throw, which aborts the whole lookup, links included, and returns Nothing.
                    Dim osls = osg.Element("OptSels").Elements
                    For Each osl In osls

                        ' Both sides are lowered, so "AB1" in the file matches a request for
                        ' "ab1". The first match in document order wins, even if later groups
                        ' repeat the code.
                        If osl.Attribute("Code").Value.ToLower = osTmp.Code.ToLower Then

                            ' Rule, MultiSel and RequireSel are required on the group. A group
                            ' lacking any of them throws, and the lookup returns Nothing.
                            Dim og As OptGroup = New OptGroup(osg.Element("Sort"), osg.Attribute("Name"), osg.Attribute("Rule").Value, osg.Attribute("MultiSel").Value, osg.Attribute("RequireSel").Value)

                            Dim uAtt = osg.Attribute("Code")
                            If uAtt IsNot Nothing Then og.Code = uAtt.Value

                            og.OptSels = New ObservableCollection(Of OptSel)

                            ' Code, Name, Rule, Abbr and IsDefault must all be present on the
                            ' matching element. IncludeAllOptSets and Number are optional and are
                            ' copied only when present.
                            Dim os As OptSel = New OptSel(osl.Attribute("Code").Value, osl.Attribute("Name").Value, osl.Attribute("Rule").Value, osl.Attribute("Abbr").Value, osl.Attribute("IsDefault").Value, og)

                            If osl.Attribute("IncludeAllOptSets") IsNot Nothing Then os.IncludeAllOptSets = CType(osl.Attribute("IncludeAllOptSets"), Boolean)

                            If osl.Attribute("Number") IsNot Nothing Then os.Number = CType(osl.Attribute("Number"), String)

                            Return os

                        End If

                    Next

                Next

            End If

            If IncludeLinks Then

                ' Linked files are searched in the order GetOptionLinks returns them, and the
                ' first non-Nothing result wins.
                For Each fi In GetOptionLinks(path)

                    ' Passing False stops recursion after one level, so links inside linked files
                    ' are never followed and two files that link to each other cannot loop.
                    Dim os = GetOptSel(fi.FilePath, osTmp, False)
                    If os IsNot Nothing Then Return os

                Next

            End If

            Return Nothing

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Same search as the path overload, but on a document already in memory, so the local part
    ''' reads nothing from disk.
    ''' </summary>
    Public Function GetOptSel(xdoc As XDocument, osTmp As OptSel, Optional IncludeLinks As Boolean = True) As OptSel

        Try

            ' Checks for the OptGroups section directly instead of calling ValRootElem, since
            ' there is no path to hand it.
            Dim elems = From xElem In xdoc.Root.Elements Where xElem.Name = "OptGroups"
            If elems.Count < 1 Then Return Nothing

            Dim xelems = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup")

            If xelems.Count > 0 Then

                For Each osg In xelems

                    Dim osls = osg.Element("OptSels").Elements
                    For Each osl In osls

                        If osl.Attribute("Code").Value.ToLower = osTmp.Code.ToLower Then

                            Dim og As OptGroup = New OptGroup(osg.Element("Sort"), osg.Attribute("Name"), osg.Attribute("Rule").Value, osg.Attribute("MultiSel").Value, osg.Attribute("RequireSel").Value)

                            Dim uAtt = osg.Attribute("Code")
                            If uAtt IsNot Nothing Then og.Code = uAtt.Value

                            og.OptSels = New ObservableCollection(Of OptSel)

                            Dim os As OptSel = New OptSel(osl.Attribute("Code").Value, osl.Attribute("Name").Value, osl.Attribute("Rule").Value, osl.Attribute("Abbr").Value, osl.Attribute("IsDefault").Value, og)

                            If osl.Attribute("IncludeAllOptSets") IsNot Nothing Then os.IncludeAllOptSets = CType(osl.Attribute("IncludeAllOptSets"), Boolean)

                            If osl.Attribute("Number") IsNot Nothing Then os.Number = CType(osl.Attribute("Number"), String)

                            Return os

                        End If

                    Next

                Next

            End If

            If IncludeLinks Then

                ' Links come from the in-memory document, but each linked file is loaded from its
                ' FilePath through the path overload.
                For Each fi In GetOptionLinks(xdoc)

                    Dim os = GetOptSel(fi.FilePath, osTmp, False)
                    If os IsNot Nothing Then Return os

                Next

            End If

            Return Nothing

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Same lookup as GetOptSel but keyed on osTmp.Name, ignoring case. Links are searched with
    ''' GetOptSelByName, so the key stays the name there too.
    ''' </summary>
    Public Function GetOptSelByName(path As String, osTmp As OptSel, Optional IncludeLinks As Boolean = True) As OptSel

        Try

            If Not ValRootElem(path, "OptGroups", False) Then Return Nothing

            Dim xdoc = XDocument.Load(path)

            Dim xelems = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup")

            If xelems.Count > 0 Then

                For Each osg In xelems

                    Dim osls = osg.Element("OptSels").Elements
                    For Each osl In osls

                        ' A null osTmp.Name throws on ToLower, and the method returns Nothing.
                        If osl.Attribute("Name").Value.ToLower = osTmp.Name.ToLower Then

                            Dim og As OptGroup = New OptGroup(osg.Element("Sort"), osg.Attribute("Name"), osg.Attribute("Rule").Value, osg.Attribute("MultiSel").Value, osg.Attribute("RequireSel").Value)

                            Dim uAtt = osg.Attribute("Code")
                            If uAtt IsNot Nothing Then og.Code = uAtt.Value

                            og.OptSels = New ObservableCollection(Of OptSel)

                            Dim os As OptSel = New OptSel(osl.Attribute("Code").Value, osl.Attribute("Name").Value, osl.Attribute("Rule").Value, osl.Attribute("Abbr").Value, osl.Attribute("IsDefault").Value, og)

                            If osl.Attribute("IncludeAllOptSets") IsNot Nothing Then os.IncludeAllOptSets = CType(osl.Attribute("IncludeAllOptSets"), Boolean)

                            If osl.Attribute("Number") IsNot Nothing Then os.Number = CType(osl.Attribute("Number"), String)

                            Return os

                        End If

                    Next

                Next

            End If

            If IncludeLinks Then

                For Each fi In GetOptionLinks(path)

                    Dim os = GetOptSelByName(fi.FilePath, osTmp, False)
                    If os IsNot Nothing Then Return os

                Next

            End If

            Return Nothing

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Keyed on osTmp.Abbr, ignoring case. Abbr is read with .Value, so a selection without an Abbr
    ''' attribute ends the scan with Nothing when it is reached before a match.
    ''' </summary>
    Public Function GetOptSelByAbbr(path As String, osTmp As OptSel, Optional IncludeLinks As Boolean = True) As OptSel

        Try

            If Not ValRootElem(path, "OptGroups", False) Then Return Nothing

            Dim xdoc = XDocument.Load(path)

            Dim xelems = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup")

            If xelems.Count > 0 Then

                For Each osg In xelems

                    Dim osls = osg.Element("OptSels").Elements
                    For Each osl In osls

                        If osl.Attribute("Abbr").Value.ToLower = osTmp.Abbr.ToLower Then

                            Dim og As OptGroup = New OptGroup(osg.Element("Sort"), osg.Attribute("Name"), osg.Attribute("Rule").Value, osg.Attribute("MultiSel").Value, osg.Attribute("RequireSel").Value)

                            Dim uAtt = osg.Attribute("Code")
                            If uAtt IsNot Nothing Then og.Code = uAtt.Value

                            og.OptSels = New ObservableCollection(Of OptSel)

                            Dim os As OptSel = New OptSel(osl.Attribute("Code").Value, osl.Attribute("Name").Value, osl.Attribute("Rule").Value, osl.Attribute("Abbr").Value, osl.Attribute("IsDefault").Value, og)

                            If osl.Attribute("IncludeAllOptSets") IsNot Nothing Then os.IncludeAllOptSets = CType(osl.Attribute("IncludeAllOptSets"), Boolean)

                            If osl.Attribute("Number") IsNot Nothing Then os.Number = CType(osl.Attribute("Number"), String)

                            Return os

                        End If

                    Next

                Next

            End If

            If IncludeLinks Then

                For Each fi In GetOptionLinks(path)

                    Dim os = GetOptSelByAbbr(fi.FilePath, osTmp, False)
                    If os IsNot Nothing Then Return os

                Next

            End If

            Return Nothing

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Keyed on osTmp.Number, which, unlike the other keys, is optional on selections in the file.
    ''' </summary>
    Public Function GetOptSelByNumber(path As String, osTmp As OptSel, Optional IncludeLinks As Boolean = True) As OptSel

        Try

            If Not ValRootElem(path, "OptGroups", False) Then Return Nothing

            Dim xdoc = XDocument.Load(path)

            ' The prefilter keeps only groups whose serialized XML contains the exact text
            ' Number="value" in double quotes. This test is case-sensitive, so when searching for
            ' "A1", a group holding Number="a1" is dropped here even though the later comparison
            ' ignores case.
            Dim xelems = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup") Where xelem.ToString.Contains("Number=" & Chr(34) & osTmp.Number & Chr(34))

            If xelems.Count > 0 Then

                For Each osg In xelems

                    Dim osls = osg.Element("OptSels").Elements
                    For Each osl In osls

                        ' Guards the attribute read: selections without a Number attribute are
                        ' skipped instead of throwing on a null Attribute.
                        If osl.ToString.Contains("Number=") Then
                            ' Example: an osTmp.Number of "12" passes the prefilter for a group
                            ' containing Number="12", then matches the selection whose Number
                            ' attribute is "12".
                            If osl.Attribute("Number").Value.ToLower = osTmp.Number.ToLower Then

                                Dim og As OptGroup = New OptGroup(osg.Element("Sort"), osg.Attribute("Name"), osg.Attribute("Rule").Value, osg.Attribute("MultiSel").Value, osg.Attribute("RequireSel").Value)

                                Dim uAtt = osg.Attribute("Code")
                                If uAtt IsNot Nothing Then og.Code = uAtt.Value

                                og.OptSels = New ObservableCollection(Of OptSel)

                                Dim os As OptSel = New OptSel(osl.Attribute("Code").Value, osl.Attribute("Name").Value, osl.Attribute("Rule").Value, osl.Attribute("Abbr").Value, osl.Attribute("IsDefault").Value, og)

                                If osl.Attribute("IncludeAllOptSets") IsNot Nothing Then os.IncludeAllOptSets = CType(osl.Attribute("IncludeAllOptSets"), Boolean)

                                If osl.Attribute("Number") IsNot Nothing Then os.Number = CType(osl.Attribute("Number"), String)

                                Return os

                            End If
                        End If

                    Next

                Next

            End If

            If IncludeLinks Then

                For Each fi In GetOptionLinks(path)

                    Dim os = GetOptSelByNumber(fi.FilePath, osTmp, False)
                    If os IsNot Nothing Then Return os

                Next

            End If

            Return Nothing

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns a complete OptGroup, with every selection under it, for the first group whose Code
    ''' equals og.Code exactly, case included. Groups without a Code attribute are skipped, and only
    ''' og.Code is read.
    ''' </summary>
    Public Function GetOptGroup(path As String, og As OptGroup, Optional IncludeLinks As Boolean = True) As OptGroup

        Try

            If Not ValRootElem(path, "OptGroups", False) Then Return Nothing

            Dim xdoc = XDocument.Load(path)

            Dim xelems = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup") Where xelem.Attribute("Code") IsNot Nothing AndAlso xelem.Attribute("Code").Value = og.Code

            If xelems.Count > 0 Then

                ' Only the first matching group is used; later groups with the same Code are
                ' ignored.
                Dim og2 As OptGroup = New OptGroup(xelems(0).Attribute("Sort"), xelems(0).Attribute("Name"), xelems(0).Attribute("Rule").Value, xelems(0).Attribute("MultiSel").Value, xelems(0).Attribute("RequireSel").Value)

                Dim uAtt = xelems(0).Attribute("Code")
                If uAtt IsNot Nothing Then og2.Code = uAtt.Value

                og2.OptSels = New ObservableCollection(Of OptSel)

                For Each osl In xelems(0).Element("OptSels").Elements

                    ' Unlike the single-selection lookups, IncludeAllOptSets is not read here;
                    ' Number is the only value copied beyond the constructor arguments.
                    Dim os As OptSel = New OptSel(osl.Attribute("Code").Value, osl.Attribute("Name").Value, osl.Attribute("Rule").Value, osl.Attribute("Abbr").Value, osl.Attribute("IsDefault").Value, og2)

                    If osl.Attribute("Number") IsNot Nothing Then os.Number = CType(osl.Attribute("Number"), String)

                    og2.OptSels.Add(os)
                    ' DefaultSel is set only when the group requires a selection. If several
                    ' selections are marked default, the last one in document order is kept.
                    If og2.RequireSel AndAlso os.IsDefault Then og2.DefaultSel = os

                Next

                Return og2

            End If

            If IncludeLinks Then

                For Each fi In GetOptionLinks(path)

                    Dim obj = GetOptGroup(fi.FilePath, og, False)
                    If obj IsNot Nothing Then Return obj

                Next

            End If

            Return Nothing

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

End Module
