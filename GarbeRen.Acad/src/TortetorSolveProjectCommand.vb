' Runs the Solve Project steps against an AutoCAD Architecture project: it gathers the project's
' construct, element and view drawings, saves open project drawings, closes solve outputs that are
' already open, and solves each selected drawing with the user's chosen options.
' SolveProjectWorkflow drives the sequence: it saves selections and CSV reports, runs pre-solve
' routines, solves every selected file into a SolveLog, runs post-solve routines, writes the solve
' history and shows the result window. OriginalDoc and OriginalDocClosed carry across calls, so
' the starting drawing is reactivated only while it is still open.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.HandleException
Imports GarbeRen.Acad.Common
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Logging
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class TortetorSolveProjectCommand
    ''' <summary>
    ''' Supplies the prompt, saving, system-variable and persistence helpers used throughout the
    ''' workflow.
    ''' </summary>
    Private ReadOnly _common As SolveCommonService

    Sub New(common As SolveCommonService)
        _common = common
    End Sub

    Function GetXrefFiles(prj As Project) As List(Of FileModel)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(GetXrefFiles)}")
        Dim XrefFiles As New List(Of FileModel)
        Dim FileCat As Autodesk.Aec.Project.FileCategory
        ' Three passes, one per category, in the order Construct, Element, View; the returned list
        ' keeps that order.
        For i As Integer = 0 To 2
            Select Case i
                Case 0
                    FileCat = Autodesk.Aec.Project.FileCategory.Construct
                Case 1
                    FileCat = Autodesk.Aec.Project.FileCategory.Element
                Case Else
                    FileCat = Autodesk.Aec.Project.FileCategory.View
            End Select
            Dim files() As ProjectFile = prj.GetFiles(FileCat)
            For Each ProjFile As ProjectFile In files
                ' Entries that are category folders rather than drawings are skipped.
                If Not ProjFile.IsCategory Then
                    Dim FileMod As New FileModel(ProjFile.FileName, ProjFile.Category, ProjFile.DrawingFullPath, ProjFile.FileCategory, True)
                    XrefFiles.Add(FileMod)
                End If
            Next
        Next
        Return XrefFiles
    End Function

    Sub LoadUserSelections(lspecfileUser As String, v As SolveDrawing)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(LoadUserSelections)}")
        EvalSelections.LoadUserOptSels(lspecfileUser, v.SelOptsControl.OptGroups)
        v.Mirror = GarbeRenXml.GetUserMirrorSel(lspecfileUser)
        v.ShowProgression = GarbeRenXml.GetUserShowProgressionSel(lspecfileUser)
    End Sub

    Sub SaveOpenDrawings(prj As Project, db As Database, ByRef OriginalDoc As Document, ByRef OriginalDocClosed As Boolean)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(SaveOpenDrawings)}")

        For Each docTmp As Document In Application.DocumentManager
            If ShouldProcessDocument(prj, docTmp) Then
                ' SaveIfModified reads DBMOD and locks and names the active document, so each
                ' candidate must become active before it is checked.
                Application.DocumentManager.MdiActiveDocument = docTmp
                _common.SaveIfModified(docTmp, db)
            End If
        Next
    End Sub

    Private Function ShouldProcessDocument(prj As Project, docTmp As Document) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(ShouldProcessDocument)}")
        ' Excluded in order: drawings outside the project, sheets and files with no category, and
        ' anything under the solved or option-set top-level folders.
        If Not prj.FileBelongToProject(docTmp.Database) Then
            Return False
        End If
        Dim fileTmp = prj.GetFile(docTmp.Database)
        If fileTmp.FileCategory = FileCategory.Sheet OrElse fileTmp.FileCategory = FileCategory.None Then
            Return False
        End If
        ' Only the first segment of the relative category matters, e.g. 'A\B\C' gives 'A'. An
        ' empty category still yields one empty segment, so split(0) exists.
        Dim split As String() = fileTmp.RelativeCategory.Split("\"c)
        Dim TopCat As String = split(0)
        If TopCat = GarbeRen.Common.GarbeRenDefaults.SolvedCategory OrElse TopCat = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory Then
            Return False
        End If
        Return True
    End Function

    Function HandleOpenSolveFiles(prj As Project, XrefFiles As List(Of FileModel), ByRef OriginalDoc As Document, ByRef OriginalDocClosed As Boolean) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(HandleOpenSolveFiles)}")

        'using lockdocument inside of the prompt, hangs CloseAndSave
        Dim result As MessageBoxResult = MessageBoxResult.None
        result = _common.PromptCloseOpenSolveFiles(prj, XrefFiles)
        ' None means no solve file was open, so nothing is closed and True is returned; only an
        ' explicit No returns False.
        If result = MessageBoxResult.Yes Then
            CloseOpenSolveFiles(prj, XrefFiles, OriginalDoc, OriginalDocClosed)
        ElseIf result = MessageBoxResult.No Then
            Return False
        End If
        'This is required in case the user left a solve file maximized
        If Not OriginalDocClosed Then
            Application.DocumentManager.MdiActiveDocument = OriginalDoc
        End If
        Return True
    End Function

    Private Sub CloseOpenSolveFiles(prj As Project, XrefFiles As List(Of FileModel), ByRef OriginalDoc As Document, ByRef OriginalDocClosed As Boolean)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(CloseOpenSolveFiles)}")
        Dim SolveFile As String
        For Each Xref In XrefFiles
            SolveFile = prj.GetFullPath(Xref.Category) & "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\" & Xref.Name & GarbeRen.Common.GarbeRenDefaults.SolvedExtension & ".dwg"
            Try
                ' The documents are copied into a list first because closing a document changes
                ' the collection being enumerated.
                For Each doc As Document In Application.DocumentManager.Cast(Of Document)().ToList()
                    'ToLower() is required, as it failed to close because of different case.
                    If doc.Name.ToLower = SolveFile.ToLower Then
                        doc.CloseAndSave(doc.Name)
                        ' Recorded so that callers do not reactivate a document that is no longer
                        ' open.
                        If doc = OriginalDoc Then
                            OriginalDocClosed = True
                        End If
                    End If
                Next
            Catch ex As System.Exception
                Throw New CloseDrawingException("The current drawing is busy and cannot be closed.")
            End Try
        Next
    End Sub

    Sub SolveProjectWorkflow(apjFile As FileInfo, lspecfile As String, lspecfileUser As String,
                         v As SolveDrawing, prj As Project, OriginalDoc As Document,
                         OriginalDocClosed As Boolean)

        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(SolveProjectWorkflow)}")

        Dim solve_sw As Stopwatch = Stopwatch.StartNew

        ' The selected options are written as CSV before any system variable is changed, so a
        ' failure here needs no restore.
        Tools.SaveSelectedOptionsCSV(apjFile.Directory, v.SelOptsControl.OptGroups.ToList)

        Dim ClipPromptLines_bk As Int32
        Dim statusBarAutoWrap_bk As Int32
        Dim spp As New SolveProjectProgress
        ' Fills both backups and may show spp. This runs before the Try, so the Finally restore
        ' only applies once the backups are set.
        _common.HandleProgression(v, ClipPromptLines_bk, statusBarAutoWrap_bk, spp)
        Try

        'Retrieve Currently Selected Options Packs
        Dim OptPacks As List(Of OptPackage) = GetSelectedOptPackages(v)
        'Retrieve Currently Selected Options
        Dim OptSels As List(Of OptSel) = GetSelectedOptSels(v)
        _common.SaveUserSelections(lspecfileUser, OptPacks, OptSels, v)

        'Write Schedule for xrefs
        Tools.SaveSheetScheduleCSV(lspecfile, OptSels, apjFile.Directory)

        'Retrieve Currently Selected XREFs
        Dim SelFiles As List(Of FileModel) = v.Xrefs.GetSelectedFiles()
        SaveUserSelectedFiles(lspecfileUser, SelFiles)

        'Check for Solve Routines
        Dim SolveRoutines As List(Of AcadSolveRoutine) = GarbeRenXml.GetSolveRoutines(lspecfile)
        ' Pre-solve commands run once, before any drawing is solved, against the same option list,
        ' which includes MIRROR and ALWAYS.
        ExecuteSolveRoutines(SolveRoutines, OptSels, AcadSolveRoutine.SolveRoutineTrigger.PreSolve)

        ' SolveSelectedFiles takes sl ByRef and replaces it with its own SolveLog, so afterwards
        ' sl refers to the log that holds the per-file entries written to the history.
        Dim sl As New SolveLog(OptSels, v.Mirror)

        SolveSelectedFiles(lspecfile, OptSels, SelFiles, prj, v, sl)

        'Check for Solve Routines
        ExecuteSolveRoutines(SolveRoutines, OptSels, AcadSolveRoutine.SolveRoutineTrigger.PostSolve)

        'Change back to previous active document
        If Not OriginalDocClosed Then
            Application.DocumentManager.MdiActiveDocument = OriginalDoc
        End If

        sl.UpdateSolveHistory(apjFile.DirectoryName & "\SolveHistory.xml", False)

        ' A fresh window with IsSolving off replaces the progress window as the finished view. The
        ' stopwatch stops before it opens, so the logged time excludes the user reading it.
        spp.Close()
        spp = New SolveProjectProgress
        spp.IsSolving = False

        solve_sw.Stop()
        LogService._logger.LogInformation($"Solve Project - Time: {solve_sw.Elapsed.TotalSeconds} s")


        Application.ShowModalWindow(spp)

        Catch
            spp.Close()
            Throw
        Finally
            _common.RestoreSystemVariables(ClipPromptLines_bk, statusBarAutoWrap_bk)
        End Try
    End Sub
    Private Function GetSelectedOptPackages(v As SolveDrawing) As List(Of OptPackage)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(GetSelectedOptPackages)}")

        Dim OptPacks As New List(Of OptPackage)
        For Each og In v.SelOptsControl.OptPackageGroups
            For Each op In og.GetSelPacks()
                OptPacks.Add(op)
            Next
        Next
        Return OptPacks
    End Function

    Private Function GetSelectedOptSels(v As SolveDrawing) As List(Of OptSel)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(GetSelectedOptSels)}")

        Dim OptSels As New List(Of OptSel)
        For Each og In v.SelOptsControl.OptGroups
            For Each os In og.GetSelOpts(False)
                OptSels.Add(os)
            Next
        Next

        ' Pseudo-options are appended after the real selections so that rules can test them, e.g.
        ' two chosen options with mirroring give [opt1, opt2, MIRROR, ALWAYS]. ALWAYS is present
        ' in every solve.
        If v.Mirror Then
            OptSels.Add(New OptSel("MIRROR", "", False))
        End If

        OptSels.Add(New OptSel("ALWAYS", "", False))

        Return OptSels
    End Function

    Private Sub SaveUserSelectedFiles(lspecfileUser As String, SelFiles As List(Of FileModel))
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(SaveUserSelectedFiles)}")

        Dim selfs As New List(Of String)
        For Each sf As FileModel In SelFiles
            ' Stored as 'Category\Name', e.g. category Elements and name Wall give
            ' 'Elements\Wall'.
            selfs.Add(sf.Category & "\" & sf.Name)
        Next
        GarbeRenXml.SaveUserFileSels(lspecfileUser, selfs)
    End Sub

    Private Sub SolveSelectedFiles(lspecfile As String, OptSels As List(Of OptSel), SelFiles As List(Of FileModel), prj As Project, v As SolveDrawing, ByRef sl As SolveLog)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(SolveSelectedFiles)}")

        sl = New SolveLog(OptSels, v.Mirror)
        For Each fm As FileModel In SelFiles
            Dim sf As New SolveLogFile
            ' The log entry is added before the drawing is solved and passed in so SolveDrawing
            ' can record into it; SetFinishAndSolveTime then stamps its completion.
            sl.SolveLogFiles.Add(sf)
            Dim pf As ProjectFile = prj.GetFile(fm.FilePath)
            SolveTools.SolveDrawing(lspecfile, OptSels, pf, prj, v.Mirror, sf, True, v.ShowProgression, "Solve Project")
            sf.SetFinishAndSolveTime()
        Next
    End Sub
    Private Sub ExecuteSolveRoutines(SolveRoutines As List(Of AcadSolveRoutine), OptSels As List(Of OptSel), trigger As AcadSolveRoutine.SolveRoutineTrigger)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(ExecuteSolveRoutines)}")


        ' A null or empty routine list does nothing.
        If Not SolveRoutines Is Nothing AndAlso SolveRoutines.Count > 0 Then
            ' action
            Dim sol_routines As List(Of AcadSolveRoutine) = SolveRoutines.Where(Function(sr) sr.Trigger = trigger AndAlso sr.IsEnabled).ToList
            For Each sr As AcadSolveRoutine In sol_routines
                ' An empty rule means the routine always runs; otherwise its rule is evaluated
                ' against the selected options.
                If String.IsNullOrEmpty(sr.Rule) OrElse OptionRule.SolveRule(OptSels, sr.Rule) Then
                    ' rule assures the process will be executed for every selected option
                    ' to support legacy implicitly rule that can be attached to any option, we will consider also non if there is no option
                    If sr.Action = AcadSolveRoutine.SolveRoutineAction.RunCmd Then
                        Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand(sr.ActionString)
                    End If
                End If

            Next
        End If
    End Sub
End Class
