' Builds an option-set copy of one project drawing and hands it to the general Solve routine.
' SolveOptionSet gathers the option selections, checks the file option rule and works out the
' copy's category and name. It either refreshes an existing copy or copies the source and reads
' the source drawing into a side database. There it detaches option-set xrefs, saves layer data
' and repoints xrefs and Excel data links to their option-set copies. The results and every
' refusal are reported through the SolveLogFile passed by reference, which also goes on to Solve.
Imports Autodesk.AutoCAD.EditorInput
Imports GarbeRen.Common
Imports System.Xml.Serialization
Imports System.IO
Imports System.Reflection
Imports System.ComponentModel
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.HandleException

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Aec.Project

Imports GarbeRen.Logging

Partial Public Module SolveTools

#Region "Solving"

    ''' <summary>
    ''' Each early exit writes the same text to the editor and to slf.ErrorMessages. Solve is
    ''' reached only on the copy branch, so the END log entry is written only there.
    ''' </summary>
    Public Sub SolveOptionSet(
    lspecfile As String,
    si As GarbeRen.Common.Models.SolveItem,
    prj As Project,
    ByRef slf As GarbeRen.Acad.Common.Models.SolveLogFile,
    Optional mirror As Boolean = False)

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveOptionSet)} START")

        ' The list is built in a fixed order: spec defaults, then the item's own selections, then
        ' one entry per option group, then the ALWAYS and optional MIRROR flags. The rules
        ' evaluated below test against this combined list.
        Dim opts As List(Of GarbeRen.Common.Models.OptSel) = GarbeRenXml.GetDefaultOptSetOptSels(lspecfile, True)

        For Each osel In si.OptSet.OptSels.ToList
            opts.Add(osel)
        Next

        ' Collects each distinct non-empty option group code once. For example, two selections
        ' that both belong to group "G1" add a single OptSel "G1", so rules can test a group by
        ' its code.
        Dim ogset As New List(Of GarbeRen.Common.Models.OptSel)
        For Each osel In opts
            If Not (String.IsNullOrEmpty(osel.OptGroup.Code)) Then
                Dim sel = ogset.Where(Function(o) o.Code = osel.OptGroup.Code)
                If sel.Count < 1 Then
                    ogset.Add(New OptSel(osel.OptGroup.Code, "", False))
                End If
            End If
        Next

        For Each gs In ogset
            opts.Add(gs)
        Next

        opts.Add(New OptSel("ALWAYS", "", False))
        If mirror = True Then
            opts.Add(New OptSel("MIRROR", "", False))
        End If

        Dim projset = GarbeRenXml.GetProjectSettings(lspecfile)

        Dim ldt = GetEmptyLayerDataTable()

        ' The source file's logical path is recorded in the log before any check, so refusals
        ' still show which drawing was refused.
        Dim pf As ProjectFile = prj.GetFile(si.SourceFile.FilePath)

        slf.SourceFilePath = pf.DrawingLogicalPath

        Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

        Dim flmod As New FileModel(pf.FileName, pf.Category, pf.DrawingFullPath, pf.FileCategory, False)
        Dim fon As String = pf.FileName
        ' The file option read from the spec gives a gating rule, an ordered list of naming
        ' conditions and the refresh-override flag used further down.
        Dim fileoptcond = GarbeRenXml.GetFileOpt(lspecfile, fi.FullName, flmod)

        If GarbeRen.Common.OptionRule.SolveRule(opts, fileoptcond.Rule) = False Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "File Option prevented '" & pf.FileName & "' from Solving (Rule = " & fileoptcond.Rule & ")." & vbCrLf)
            Dim m As New ErrorMessageModel("File Option prevented '" & pf.FileName & "' from Solving (Rule = " & fileoptcond.Rule & ").", "", "")
            slf.ErrorMessages.Add(m)
            Exit Sub
        End If

        ' The first condition whose rule holds replaces the output base name. Later matches are
        ' ignored, and if none match the source file name stays.
        For Each foc As GarbeRen.Common.Models.FileOptCond In fileoptcond.Conditions
            If GarbeRen.Common.OptionRule.SolveRule(opts, foc.Rule) = True Then
                fon = foc.Name
                Exit For
            End If
        Next

        ' The copy goes into an option-set folder named after the set code, under the source's
        ' category. For source "Plan1" and set code "A1", the file name is "Plan1-A1".
        Dim bldcat As String = prj.GetCategoryString(pf.FileCategory) + "\" + GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory + "\" + si.OptSet.Code

        Dim bldfn As String = fon & "-" + si.OptSet.Code

        Dim bldfp As String = bldcat & "\" & bldfn

        ' The solved path is recorded before the length check, so a refused name still appears in
        ' the log.
        slf.SolvedFilePath = bldfp & ".dwg"

        ' The limit is checked on the category path plus name, without ".dwg" and before the
        ' source's relative subfolder is added below.
        If bldfp.Length > 259 Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "File name '" & bldfp & "' is to long, must be less than 260 charecters." & vbCrLf)
            Dim m As New ErrorMessageModel("File name '" & bldfp & "' is to long, must be less than 260 charecters.", "", "")
            slf.ErrorMessages.Add(m)
            Exit Sub
        End If

        ' Keeping the source's subfolder mirrors the source layout inside the option-set folder.
        If Not (String.IsNullOrEmpty(pf.RelativeCategory)) Then
            bldcat &= "\" + pf.RelativeCategory
        End If

        If prj.CategoryExists(bldcat) = False Then
            prj.AddCategory(bldcat)
        End If

        Dim bldfpd As String = prj.GetFullPath(bldcat) & "\" & bldfn & ".dwg"

        ' Document names are compared case-insensitively because Windows paths are
        ' case-insensitive. Overwriting an open drawing is refused.
        For Each doc As Document In Application.DocumentManager()
            If doc.Name.ToLower = bldfpd.ToLower Then
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & bldfpd & " already open." & vbCrLf)
                Dim m As New ErrorMessageModel(bldfpd & " already open.", "", "")
                slf.ErrorMessages.Add(m)
                Exit Sub
            End If
        Next

        ' With the override flag set and a copy already on disk, only RefreshOverrideSetting runs.
        ' No recopy, xref repointing or Solve follows.
        If fileoptcond.RefreshOverrideSetting AndAlso File.Exists(bldfpd) Then
            RefreshOverrideSetting(prj, bldcat, bldfn, True)
        Else
            ' The final True argument is passed through to CopyFile. pfb is the new copy; its
            ' paths are the targets for the save and for relative links below.
            prj.CopyFile(pf.Category & "\" & pf.FileName, bldcat & "\" & bldfn, bldfn, True)
            Dim pfb As ProjectFile = prj.GetFile(bldcat & "\" & bldfn)

            ' For building and option files, Region elements directly under the root of the copy's
            ' XML are removed and the file is saved again. AutoCAD, XML and IO exceptions are
            ' logged and the copy continues.
            If pfb.FileCategory = FileCategory.Building OrElse pfb.FileCategory = FileCategory.XOption Then
                Try
                    Dim xDoc As XDocument = XDocument.Load(pfb.FileFullPath)

                    Dim tags = (From xElem In xDoc.Root.Elements() Where xElem.Name = "Region").ToList
                    For Each tag In tags
                        tag.Remove()
                    Next

                    If (IsFileLocked(pfb.FileFullPath)) Then
                        Dim msg As String = $"The file {pfb.FileFullPath} is currently locked by another process."
                        Throw New SaveDrawingXMLException(msg)
                    End If
                    xDoc.Save(pfb.FileFullPath)


                Catch ex As System.Exception When TypeOf ex Is Autodesk.AutoCAD.Runtime.Exception OrElse TypeOf ex Is System.Xml.XmlException OrElse TypeOf ex Is IOException
                    ' Ignore errors loading or saving the copied XML as XDocument
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            End If

            ' The side database reads the source drawing, not the copy. Its changes are written
            ' over the copy by SaveAs further down, and k records whether anything changed.
            Using wdb As New Database(False, True)
                Dim k As Boolean = False

                wdb.ReadDwgFile(pf.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)

                Using trans As Transaction = wdb.TransactionManager.StartTransaction

                    'remove option folder from links.
                    Dim xrg As XrefGraph = wdb.GetHostDwgXrefGraph(True)
                    Dim bt As BlockTable = DirectCast(trans.GetObject(wdb.BlockTableId, OpenMode.ForWrite), BlockTable)

                    Dim xbids As New List(Of ObjectId)

                    ' Node 0 of an xref graph is the host drawing itself, so the loop starts at 1.
                    ' Only top-level xrefs are handled.
                    For ndi As Integer = 1 To xrg.NumNodes - 1
                        Dim xref As XrefGraphNode = xrg.GetXrefNode(ndi)

                        If xref.IsNested = False Then
                            Dim xrn As XrefGraphNode = xrg.GetXrefNode(ndi)

                            Dim xbr As BlockTableRecord = DirectCast(trans.GetObject(xrn.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)

                            ' An attached xref whose path already lies inside an option-set folder
                            ' is detached, so a solved copy never carries links into other option
                            ' sets.
                            If xbr.PathName.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory + "\") >= 0 Then
                                xbids.Add(xbr.ObjectId)
                            End If

                        End If

                    Next

                    If xbids.Count > 0 Then
                        k = True
                        For Each clobjid As ObjectId In xbids
                            wdb.DetachXref(clobjid)
                        Next
                    End If

                    'END remove option folder from links.
                    trans.Commit()
                End Using

                ' A new transaction and a fresh xref graph are used, so xrefs detached above no
                ' longer appear.
                Using trans As Transaction = wdb.TransactionManager.StartTransaction()

                    ' Layer data from the source drawing is stored in ldt before any change and is
                    ' later handed to Solve.
                    SaveLayerData(trans, wdb, ldt)

                    'examine the xref graph.

                    Dim xrg As XrefGraph = wdb.GetHostDwgXrefGraph(True)
                    Dim bt As BlockTable = DirectCast(trans.GetObject(wdb.BlockTableId, OpenMode.ForWrite), BlockTable)

                    ' Each top-level xref that points into a project category is repointed to that
                    ' file's copy in the same option set. Other relative paths are adjusted for
                    ' the deeper folder.
                    For ndi As Integer = 1 To xrg.NumNodes - 1
                        Dim xref As XrefGraphNode = xrg.GetXrefNode(ndi)

                        If xref.IsNested = False Then
                            Dim xrn As XrefGraphNode = xrg.GetXrefNode(ndi)

                            Dim xbr As BlockTableRecord = DirectCast(trans.GetObject(xrn.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)

                            ' The xref path is resolved against the source's category folder and
                            ' lower-cased. The Replace calls below are case-sensitive, so the
                            ' constants are lower-cased too.
                            Dim xrfp As String = Path.GetFullPath(Path.Combine(pf.CategoryFullPath, xbr.PathName)).ToLower

                            ' A link to a solved output is traced back to its unsolved source. The
                            ' solved folder segment is dropped and the solved suffix before ".dwg"
                            ' is removed.
                            If xrfp.IndexOf(GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower & "\") >= 0 Then
                                xrfp = Replace(xrfp, GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower & "\", "")
                                xrfp = Replace(xrfp, GarbeRen.Common.GarbeRenDefaults.SolvedExtension.ToLower & ".dwg", ".dwg")
                            End If

                            ' Only category values 1, 2 and 3 are treated as project files that
                            ' have option-set copies.
                            Dim cat As Integer = prj.GetCategory(xrfp)
                            If cat = 1 OrElse cat = 2 OrElse cat = 3 Then
                                'convert to project and just change path.
                                Dim pcatp As String = prj.GetCategoryRelativePath(xrfp)
                                ' Dropping the file name leaves the subfolder within the category.
                                ' For example, "Sub\Wall.dwg" becomes "Sub\" and then "Sub"; a
                                ' file at the category root gives an empty string.
                                pcatp = pcatp.Replace(System.IO.Path.GetFileName(xrfp), "")
                                pcatp = pcatp.TrimEnd("\")

                                Dim ncp As String = prj.GetCategoryString(cat)

                                ncp = ncp + "\" + GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory + "\" + si.OptSet.Code

                                If Not (String.IsNullOrEmpty(pcatp)) Then
                                    ncp &= "\" + pcatp
                                End If

                                ' The target name follows the same "-code" pattern as the main
                                ' copy, so "Wall" in set "A1" becomes "Wall-A1".
                                Dim nfn As String = System.IO.Path.GetFileNameWithoutExtension(xrfp)
                                nfn = nfn + "-" + si.OptSet.Code

                                Dim npf As New ProjectFile(prj)
                                npf.Category = ncp
                                npf.FileName = nfn

                                trans.GetObject(xbr.ObjectId, OpenMode.ForWrite)

                                Try
                                    ' Renaming fails when the block name is already taken. The
                                    ' retry adds " (2)", " (3)" and so on until a name is
                                    ' accepted or the failure is not a name clash.
                                    xbr.Name = nfn
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                    Dim icnt As Integer = 2
                                    Do
                                        Try
                                            LogService._logger.LogDebug($"{NameOf(SolveOptionSet)}", New Dictionary(Of String, String) From {{"xBuildFileName", nfn + " (" & icnt & ")"}})
                                            xbr.Name = nfn + " (" & icnt & ")"
                                            Exit Do
                                        Catch ex1 As Autodesk.AutoCAD.Runtime.Exception
                                            icnt += 1
                                            LogService._logger.LogError($"Error in {NameOf(SolveOptionSet)}", ex1)
                                            If ex1.ErrorStatus <> Autodesk.AutoCAD.Runtime.ErrorStatus.DuplicateRecordName Then Exit Do
                                        End Try
                                    Loop
                                End Try

                                ' npf is never saved. It only supplies a path relative to the
                                ' copy's folder, because that is where the saved drawing will
                                ' live.
                                xbr.PathName = npf.GetRelativePath(pfb.CategoryFullPath, False)
                                k = True
                            Else
                                ' The copy sits two folders deeper than the source, the option-set
                                ' folder plus the code folder. So "..\Shared\X.dwg" becomes
                                ' "..\..\..\Shared\X.dwg".
                                If xbr.PathName.StartsWith("..\") Then
                                    trans.GetObject(xbr.ObjectId, OpenMode.ForWrite)
                                    xbr.PathName = "..\..\" & xbr.PathName
                                    k = True
                                End If
                            End If
                        End If
                    Next

                    ' Excel data links are repointed with the same category rules as xrefs. The
                    ' connection string is read as "path!table", split at the first "!".
                    For Each doid As Autodesk.AutoCAD.DatabaseServices.ObjectId In wdb.DataLinkManager.GetDataLink
                        Dim dbo As DBObject = trans.GetObject(doid, OpenMode.ForRead)
                        Dim dl = DirectCast(dbo, Autodesk.AutoCAD.DatabaseServices.DataLink)
                        If dl.DataAdapterId = "AcExcel" Then
                            Dim cnstr = dl.ConnectionString
                            Try
                                Dim xlsp = cnstr.Substring(0, cnstr.IndexOf("!"))
                                Dim xle As String = IO.Path.GetExtension(xlsp)

                                Dim tbl = cnstr.Substring(cnstr.IndexOf("!") + 1)

                                ' The spreadsheet path is resolved and traced back from a solved
                                ' output like an xref path. The original extension is used in
                                ' place of ".dwg".
                                Dim xfp As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(pf.CategoryFullPath, xlsp)).ToLower

                                If xfp.IndexOf(GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower & "\") >= 0 Then
                                    xfp = Replace(xfp, GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower & "\", "")
                                    xfp = Replace(xfp, GarbeRen.Common.GarbeRenDefaults.SolvedExtension.ToLower & xle, xle)
                                End If

                                Dim cat As Integer = prj.GetCategory(xfp)
                                If cat = 1 OrElse cat = 2 OrElse cat = 3 Then
                                    'convert to project and just change path.
                                    Dim pcatp As String = prj.GetCategoryRelativePath(xfp)
                                    pcatp = pcatp.Replace(System.IO.Path.GetFileName(xfp), "")
                                    pcatp = pcatp.TrimEnd("\")

                                    Dim ncp As String = prj.GetCategoryString(cat)
                                    ncp = ncp + "\" + GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory + "\" + si.OptSet.Code

                                    If Not (String.IsNullOrEmpty(pcatp)) Then
                                        ncp &= "\" + pcatp
                                    End If

                                    Dim nfn As String = System.IO.Path.GetFileNameWithoutExtension(xfp)
                                    nfn = nfn & "-" & si.OptSet.Code

                                    Dim npf As New ProjectFile(prj)

                                    npf.Category = ncp
                                    npf.FileName = nfn

                                    trans.GetObject(dbo.ObjectId, OpenMode.ForWrite)

                                    Dim nxls = npf.GetRelativePath(pfb.CategoryFullPath, False)
                                    ' The relative path is given the original spreadsheet
                                    ' extension. The table part after "!" is kept as it was.
                                    nxls = nxls.Replace(System.IO.Path.GetExtension(nxls), xle)
                                    dl.ConnectionString = nxls & "!" & tbl
                                    k = True
                                End If

                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                            End Try
                        End If
                    Next

                    trans.Commit()
                End Using

                ' If nothing changed, the copy stays exactly as CopyFile wrote it.
                If k Then
                    Try
                        ' Saving writes the source-based database over the copy in the AC1027
                        ' drawing format. A failed save is only logged, and Solve still runs on
                        ' whatever file is at that path.
                        wdb.SaveAs(pfb.DrawingFullPath, True, DwgVersion.AC1027, wdb.SecurityParameters)
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    End Try
                End If

            End Using

            ' Solve receives the combined option list, the copy's path and the layer data gathered
            ' from the source drawing.
            Solve(opts, pfb.DrawingFullPath, mirror, slf, True, ldt, si.OptSet, False, "")

            LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveOptionSet)} END")

        End If

    End Sub

#End Region

End Module
