' Runs the interactive solve for the active project drawing. It refuses drawings in the solved or
' option-set categories, saves pending edits and offers to close open solved copies, then shows
' the SolveDrawing dialog preloaded with the drawing's xrefs and per-user settings. On
' confirmation, the chosen options are saved, the selected xref files are solved first and the
' current drawing last, and each result is logged and appended to the project's solve history.
' Layer on/off state is captured before solving and restored afterwards unless the current drawing
' is a sheet base. System variables changed for progression are restored even when solving throws.
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports System.IO
Imports System.Windows
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Holds a shared SolveCommonService that this command relies on for prompts, progression handling,
''' saved user selections and restoring system variables.
''' </summary>
Public Class TortetorSolveDrawingCommand

    Private ReadOnly _common As SolveCommonService

    Public Sub New(common As SolveCommonService)
        _common = common
    End Sub


    Public Sub SolveDrawingMain(ByVal prj As Project, ByVal pf As ProjectFile, ByVal db As Database)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(SolveDrawingMain)}", Nothing)

        Dim apjFile As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        ' The project-wide spec file always sits in the same folder as the open project file; it
        ' is created below if missing.
        Dim lspecfile As String = apjFile.DirectoryName & "\garberen.xml"
        ' The per-user file sits beside the project file, with the user name inserted, as in
        ' "garberen-<user>.xml".
        Dim lspecfileUser As String = lspecfile.Replace("garberen.xml", "garberen-" & Environment.UserName & ".xml")
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lspecfile)

        Dim v As SolveDrawing
        ' Only the first folder of the relative category is compared, so 'X\sub' counts as X. Each
        ' 'a = b = False' reads as a <> b, so solving goes ahead only outside both the solved and
        ' option-set categories.
        If pf.RelativeCategory.Split("\")(0) = GarbeRen.Common.GarbeRenDefaults.SolvedCategory = False AndAlso pf.RelativeCategory.Split("\")(0) = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory = False Then
            'save file first if needed
            SaveDrawingIfNeeded(db)

            v = New SolveDrawing
            v.lspecFile = lspecfile
            If File.Exists(v.lspecFile) Then
                'do nothing
            Else
                GarbeRenXml.CreateNewFileIfDontExist(v.lspecFile)
            End If

            ' This local list is used only for the close-open-files check, with the current
            ' drawing appended below; the dialog gets its own list built from a second GetXrefs
            ' call.
            Dim Xrefs As List(Of FileModel) = ProjectTools.GetXrefs(v.lspecFile, HostApplicationServices.WorkingDatabase, prj).ToList
            v.Xrefs = ProjectTools.GetProjectFiles(v.lspecFile, apjFile.FullName, True, True, ProjectTools.GetXrefs(v.lspecFile, HostApplicationServices.WorkingDatabase, prj).ToList)
            ' Every file starts selected, and the user can narrow the set in the dialog before
            ' SolveXrefFiles reads GetSelectedFiles.
            v.Xrefs.SelAllFiles(True)
            v.Mirror = GarbeRenXml.GetUserMirrorSel(lspecfileUser)
            v.ShowProgression = GarbeRenXml.GetUserShowProgressionSel(lspecfileUser)

            Dim fm As New GarbeRen.Common.Models.FileModel(pf.FileName, pf.Category, pf.DrawingFullPath, pf.FileCategory, True)
            Xrefs.Add(fm)

            ' The command is cancelled only when the user answers No; see
            ' CheckAndCloseOpenSolveFiles for the other answers.
            Dim cancel As Boolean = Not CheckAndCloseOpenSolveFiles(prj, Xrefs)
            If cancel Then
                Exit Sub
            End If

            ' Nothing is solved unless the dialog returns True.
            If Application.ShowModalWindow(v) Then
                HandleSolveDrawingModalResult(v, apjFile, lspecfile, lspecfileUser, pf, prj, db)
            End If
        Else
            MessageBox.Show("Current drawing is a 'Solve' file.", "Already solved.", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub

    Private Sub SaveDrawingIfNeeded(ByVal db As Database)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(SaveDrawingIfNeeded)}", Nothing)

        Dim oDwgmod As Object = Application.GetSystemVariable("DBMOD")
        Dim dwgmod As Int16 = Convert.ToInt16(oDwgmod)
        ' DBMOD is nonzero whenever the database has unsaved changes, so an unchanged drawing is
        ' never rewritten.
        If dwgmod <> 0 Then 'not saved
            Using dl As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument
                ' Saves over the active document's own file name in AC1027 format while holding a
                ' document lock.
                db.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, DwgVersion.AC1027, db.SecurityParameters)
            End Using
        End If
    End Sub

    Private Function CheckAndCloseOpenSolveFiles(ByVal prj As Project, xrefFiles As List(Of FileModel)) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(CheckAndCloseOpenSolveFiles)}", Nothing)

        'check for open solve dwg files
        Dim DiaResults As MessageBoxResult = MessageBoxResult.None
        DiaResults = _common.PromptCloseOpenSolveFiles(prj, xrefFiles)
        ' Yes closes the solved copies and continues, and No cancels. Any other result, such as
        ' None or Cancel, falls through to True and continues without closing anything.
        If DiaResults = MessageBoxResult.Yes Then
            CloseOpenSolveFiles(prj, xrefFiles)
            Return True
        ElseIf DiaResults = MessageBoxResult.No Then
            Return False
        End If

        Return True
    End Function

    Private Sub CloseOpenSolveFiles(ByVal prj As Project, xrefFiles As List(Of FileModel))
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(CloseOpenSolveFiles)}", Nothing)

        'close open solve dwg files
        For Each x As FileModel In xrefFiles
            ' Expected location of a file's solved copy, built as <category folder>\<solved
            ' folder>\<name><solved extension>.dwg and compared case-insensitively with each open
            ' document's name.
            Dim solvedfilepath As String = prj.GetFullPath(x.Category) & "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\" & x.Name & GarbeRen.Common.GarbeRenDefaults.SolvedExtension & ".dwg"
            ' ToList snapshots the open documents, so closing one does not change the collection
            ' being enumerated.
            For Each doc As Document In Application.DocumentManager.Cast(Of Document)().ToList()
                If doc.Name.ToLower = solvedfilepath.ToLower Then
                    doc.CloseAndSave(doc.Name)
                End If
            Next
        Next
    End Sub

    Private Sub HandleSolveDrawingModalResult(ByVal v As SolveDrawing, apjFile As FileInfo, lspecfile As String, lspecfileUser As String, pf As ProjectFile, prj As Project, db As Database)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(HandleSolveDrawingModalResult)}", Nothing)

        ' Selected options are written to CSV first, so they are kept even if the later solve
        ' fails.
        Tools.SaveSelectedOptionsCSV(apjFile.Directory, v.SelOptsControl.OptGroups.ToList)
        'handle progression stuff first
        Dim HasSched As Integer
        Dim HasWalls As Integer
        Dim sp As New SolveProjectProgress
        ' Fills HasSched and HasWalls and sets up the progress window sp; the Finally block passes
        ' both values back to RestoreSystemVariables.
        _common.HandleProgression(v, HasSched, HasWalls, sp)
        Try
        'save selections
        Dim OptionPackages As List(Of OptPackage) = GetSelectedOptPackages(v)
        Dim OptSels As List(Of OptSel) = GetSelectedOptSels(v)
        ' User selections are saved before the MIRROR and ALWAYS entries are added, so those two
        ' pseudo-options never reach the user file but do reach the sheet schedule and every
        ' solve.
        _common.SaveUserSelections(lspecfileUser, OptionPackages, OptSels, v)
        If v.Mirror = True Then
            OptSels.Add(New OptSel("MIRROR", "", False))
        End If
        OptSels.Add(New OptSel("ALWAYS", "", False))
        Tools.SaveSheetScheduleCSV(lspecfile, OptSels, apjFile.Directory)
        'get laydatabl with columns
        'save laydatabl
        Dim LayerDataTable As DataTable = SolveTools.GetEmptyLayerDataTable()
        ' Sheet bases skip this layer snapshot and the matching restore below.
        If pf.FileCategory <> FileCategory.SheetBase Then
            SaveLayerDataTable(db, LayerDataTable)
        End If

        'create solve log
        Dim sl As New SolveLog(OptSels, v.Mirror)

        ' Xrefs are solved before the current drawing, so the current drawing's log entry is added
        ' last; the Last call below relies on that order.
        SolveXrefFiles(v, prj, lspecfile, OptSels, sl)
        SolveCurrentFile(lspecfile, OptSels, pf, prj, v, sl)

        'restore layer data table (set On/Off attrib for all layers)
        If pf.FileCategory <> FileCategory.SheetBase Then
            RestoreLayerDataTable(lspecfile, LayerDataTable)
        End If

        'update solve log with total time and save
        sl.SolveLogFiles.Last.SetFinishAndSolveTime()
        ' The history file lives in the project folder, next to the spec file.
        sl.UpdateSolveHistory(apjFile.DirectoryName & "\SolveHistory.xml", False)

        ' The working progress window is closed and replaced by a fresh one with IsSolving False,
        ' shown modally until the user closes it.
        sp.Close()

        'show modal, waiting for user to refresh and close
        sp = New SolveProjectProgress
        sp.IsSolving = False
        Application.ShowModalWindow(sp)
        Catch
            ' Any failure closes whichever progress window sp currently holds and rethrows the
            ' original exception.
            sp.Close()
            Throw
        Finally
            'restore
            _common.RestoreSystemVariables(HasSched, HasWalls)
        End Try
    End Sub

    Private Function GetSelectedOptPackages(ByVal v As SolveDrawing) As List(Of OptPackage)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(GetSelectedOptPackages)}", Nothing)

        Dim x As New List(Of OptPackage)
        For Each p As OptPackageGroup In v.SelOptsControl.OptPackageGroups
            ' Flattens the selected packages of every group in group order; groups with no
            ' selection add nothing.
            For Each o As OptPackage In p.GetSelPacks
                x.Add(o)
            Next
        Next

        Return x
    End Function

    Private Function GetSelectedOptSels(ByVal v As SolveDrawing) As List(Of OptSel)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(GetSelectedOptSels)}", Nothing)

        Dim x As New List(Of OptSel)
        For Each g As OptGroup In v.SelOptsControl.OptGroups
            ' Collects each group's selected options in group order, in the same way as the
            ' packages above.
            For Each o As OptSel In g.GetSelOpts(False)
                x.Add(o)
            Next
        Next

        Return x
    End Function

    Private Sub SaveLayerDataTable(db As Database, LayerDataTable As DataTable)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(SaveLayerDataTable)}", Nothing)

        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' Fills LayerDataTable from db's layers inside a transaction that is disposed when the
            ' Using block ends.
            SolveTools.SaveLayerData(tr, db, LayerDataTable)
        End Using
    End Sub

    Private Sub SolveXrefFiles(v As SolveDrawing, prj As Project, lspecfile As String, OptSels As List(Of OptSel), sl As SolveLog)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(SolveXrefFiles)}", Nothing)

        For Each f As FileModel In v.Xrefs.GetSelectedFiles
            Dim sf As New SolveLogFile
            ' Each selected xref gets its own log entry, timed as soon as its solve returns.
            sl.SolveLogFiles.Add(sf)
            Dim pf = prj.GetFile(f.FilePath)

            SolveTools.SolveDrawing(lspecfile, OptSels, pf, prj, v.Mirror, sf, True, v.ShowProgression, "Solve Drawing")
            sf.SetFinishAndSolveTime()
        Next
    End Sub

    Private Sub SolveCurrentFile(lspecfile As String, OptSels As List(Of OptSel), pf As ProjectFile, prj As Project, v As SolveDrawing, sl As SolveLog)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(SolveCurrentFile)}", Nothing)

        Dim sf As New SolveLogFile
        sl.SolveLogFiles.Add(sf)
        ' The current drawing's entry gets no finish time here; the caller sets it through
        ' SolveLogFiles.Last after the layer restore.
        SolveTools.SolveDrawing(lspecfile, OptSels, pf, prj, v.Mirror, sf, False, v.ShowProgression, "Solve Drawing")
    End Sub

    Private Sub RestoreLayerDataTable(lspecfile As String, LayerDataTable As DataTable)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveDrawingCommand)}.{NameOf(RestoreLayerDataTable)}", Nothing)

        ' Restoring layer on/off state edits the active document, so it is locked for the
        ' duration.
        Using dl As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument
            SolveTools.RestoreAllLayerData(lspecfile, LayerDataTable, Nothing)
        End Using
    End Sub

End Class
