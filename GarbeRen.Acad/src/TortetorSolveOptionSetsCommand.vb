Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.HandleException
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Logging
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Drives the option-set solve. It fills the dialog from garberen.xml, saves and closes the open
''' project drawings, and then solves each chosen option set of each chosen drawing into its
''' option-set folder, or queues one master-set job per option set for the server.
''' </summary>
Public Class TortetorSolveOptionSetsCommand
    Private ReadOnly _common As SolveCommonService

    Sub New(common As SolveCommonService)
        _common = common
    End Sub

    ''' <summary>
    ''' Option groups and sets come from garberen.xml, the drawings from the current project, and
    ''' the mirror choice from the user's own file.
    ''' </summary>
    Sub InitializeOptionSets(v As SolveOptionSets, lspecfileUser As String)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveOptionSetsCommand)}.{NameOf(InitializeOptionSets)}")

        GarbeRenXml.CreateNewFileIfDontExist(v.lspecFile)
        v.OptGroups = GarbeRenXml.GetOptGroups(v.lspecFile)
        v.OptSets = GarbeRenXml.GetOptSets(v.lspecFile)
        v.ProjectFiles = ProjectTools.GetProjectFiles(v.lspecFile, ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path, True, True)
        v.Mirror = GarbeRenXml.GetUserMirrorSel(lspecfileUser)
    End Sub

    ''' <summary>
    ''' Saves every open drawing of the project and closes it, so no source drawing or option-set
    ''' copy is open while the sets are solved. The closed documents are listed in closedDocs.
    ''' </summary>
    Sub SaveAndCloseDrawings(prj As Project, db As Database, ByRef OriginalDoc As Document, ByRef OriginalDocClosed As Boolean, closedDocs As List(Of Document))
        LogService._logger.LogDebug($"{NameOf(TortetorSolveOptionSetsCommand)}.{NameOf(SaveAndCloseDrawings)}")

        For Each docTmp As Document In Application.DocumentManager
            If prj.FileBelongToProject(docTmp.Database) Then
                ' SaveIfModified reads DBMOD and the name of the active document.
                Application.DocumentManager.MdiActiveDocument = docTmp
                _common.SaveIfModified(docTmp, db)
                closedDocs.Add(docTmp)
            End If
        Next

        For Each docTmp As Document In closedDocs
            Try
                docTmp.CloseAndDiscard()
            Catch ex As System.Exception
                Throw New CloseDrawingException("The current drawing is busy and cannot be closed.")
            End Try
            If docTmp = OriginalDoc Then OriginalDocClosed = True
        Next
    End Sub

    Sub HandleSolveOptionSetsWorkflow(v As SolveOptionSets, prj As Project, apjFile As FileInfo, lspecfileUser As String, OriginalDoc As Document, OriginalDocClosed As Boolean)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveOptionSetsCommand)}.{NameOf(HandleSolveOptionSetsWorkflow)}")

        GarbeRenXml.SaveUserMirrorSel(lspecfileUser, v.Mirror)

        Dim solveItems As List(Of SolveItem) = GetSelectedSolveItems(v)
        If solveItems.Count < 1 Then Exit Sub

        If v.SolveOnServer Then
            For Each setItems In solveItems.GroupBy(Function(si) si.OptSet.Code)
                DispatchTools.CreateMasterSetDispatchNote(v.lspecFile, v.DispatchQueue, setItems.First().OptSet, setItems.Select(Function(si) si.SourceFile).ToList(), v.Mirror, v.JobPriority)
            Next
            Exit Sub
        End If

        ' Solving writes to the active document's command line, so one must be open.
        DwgTools.EnsureActiveDocument()
        Dim spp As New SolveProjectProgress
        Application.ShowModelessWindow(spp)
        Try

        SolveOptionSetItems(v.lspecFile, v.Mirror, prj, apjFile, solveItems)

        If Not OriginalDocClosed Then
            Application.DocumentManager.MdiActiveDocument = OriginalDoc
        End If

        spp.Close()
        spp = New SolveProjectProgress
        spp.IsSolving = False
        Application.ShowModalWindow(spp)
        Catch
            spp.Close()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Solves the items and logs one run per option set, with that set's name and options.
    ''' </summary>
    Sub SolveOptionSetItems(lspecFile As String, mirror As Boolean, prj As Project, apjFile As FileInfo, solveItems As List(Of SolveItem))
        For Each setItems In solveItems.GroupBy(Function(si) si.OptSet.Code)
            Dim sl As New SolveLog(lspecFile, setItems.First().OptSet, mirror)
            For Each si As SolveItem In setItems
                Dim slf As New SolveLogFile
                sl.SolveLogFiles.Add(slf)
                SolveTools.SolveOptionSet(lspecFile, si, prj, slf, mirror)
                slf.SetFinishAndSolveTime()
                GarbeRenSQL.AddSolveLogItem(apjFile.DirectoryName & "\garberen.s3db", si)
            Next
            sl.UpdateSolveHistory(apjFile.DirectoryName & "\SolveHistory.xml", True)
        Next
    End Sub

    ''' <summary>
    ''' The OK under the project status list solves the items checked there. The other OK solves
    ''' every checked option set for every checked drawing.
    ''' </summary>
    Function GetSelectedSolveItems(v As SolveOptionSets) As List(Of SolveItem)
        If v.SolveUsed Then Return v.UsedProjectFiles.GetSelectedSolveItems()

        Dim solveItems As New List(Of SolveItem)
        For Each ost As OptSet In v.OptSetsGrouped.GetSelectedOptSets()
            For Each fm As FileModel In v.ProjectFiles.GetSelectedFiles()
                solveItems.Add(New SolveItem(ost, fm))
            Next
        Next
        Return solveItems
    End Function
End Class
