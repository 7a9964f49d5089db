Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Xml
Imports Autodesk
Imports Autodesk.Aec.ApplicationServices
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common.HandleException
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.GarbeRenXml
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Tools
Imports GarbeRen.Logging
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Exception = Autodesk.AutoCAD.Runtime.Exception

Partial Public Module SolveTools

    ''' <summary>
    ''' Solve Lot Design Automation job dispatch note
    ''' </summary>
    ''' <param name="dn"></param>
    Public Function SolveLotJob(dn As DispatchNote) As List(Of String)
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveLotJob)} START")
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(SolveLotJob)}")

        GetACAInformation()

        Dim EmailAttachments As New List(Of String)

        'Prevent exception about no documents open
        While Application.DocumentManager.Count <= 1
            ' Blank documents are added until at least two are open, so MdiActiveDocument and the
            ' SendCommand calls below always have a document to act on.
            Application.DocumentManager.Add("")
        End While

        'Make sure there is a job file
        If Not File.Exists(dn.JobFile.FullName) Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(
                vbCrLf & "GarbeRen Job Failed: File not found " & dn.JobFile.FullName & vbCrLf)
            Return EmailAttachments
        End If

        Try
            'Prepare job and project files
            Dim xdocJob As XDocument
            Dim JobName As String
            Dim JobNumber As String
            Dim fiApj As FileInfo
            Dim lspecfile As String
            ' Failure is signalled by an all-Nothing tuple; only xdocJob is checked by the caller.
            Dim PrepareResult = PrepareJobAndProjectFiles(dn, EmailAttachments)

            xdocJob = PrepareResult.Item1
            JobName = PrepareResult.Item2
            JobNumber = PrepareResult.Item3
            fiApj = PrepareResult.Item4
            lspecfile = PrepareResult.Item5

            If xdocJob Is Nothing Then Return EmailAttachments

            'Open project and solve files
            Dim sl As SolveLog
            Dim prj As Project
            Dim optSels As List(Of OptSel)
            Dim ProcessResult = ProcessProjectAndSolveFiles(dn, xdocJob, JobName, JobNumber, fiApj, lspecfile, EmailAttachments)

            sl = ProcessResult.Item1
            prj = ProcessResult.Item2
            optSels = ProcessResult.Item3

            ' A Nothing result becomes a default tuple, so a Nothing sl means the project could
            ' not be opened and nothing was solved.
            If sl Is Nothing Then Return EmailAttachments

            'Clean up source drawings
            CleanupSourceDrawings(prj)

            'Plot and publish output files
            PlotAndPublishOutputFiles(dn, xdocJob, JobName, fiApj, lspecfile, sl, EmailAttachments, optSels)

        Catch ex As HandleException.RetryFailedException
            ' RetryFailedException is rethrown so the caller can retry the whole job instead of
            ' receiving a partial attachment list.
            Throw

        Catch ex As Exception
            ' Exception here is the Autodesk.AutoCAD.Runtime alias, so only AutoCAD runtime errors
            ' are logged and swallowed; any other exception type leaves this function uncaught.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveLotJob)} END")
        Return EmailAttachments
    End Function

    ''' <summary>
    ''' Prepare job and project files
    ''' </summary>
    Private Function PrepareJobAndProjectFiles(dn As DispatchNote, ByRef EmailAttachments As List(Of String)) As (xdocJob As XDocument, JobName As String, JobNumber As String, fiApj As FileInfo, lspecfile As String)
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(PrepareJobAndProjectFiles)}")

        'Get job information
        Dim xdocJob = XDocument.Load(dn.JobFile.FullName)
        ' JobName is required and is used as a file name for the renamed APJ and DST.
        Dim JobName = xdocJob.Root.Attribute("JobName").Value
        Dim JobNumber = ""

        Try
            Dim attrJobNumber As XAttribute = xdocJob.Root.Attribute("JobNumber")
            If attrJobNumber IsNot Nothing Then JobNumber = attrJobNumber.Value
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try

        'Get the project apj file name
        Dim fiApj As FileInfo = Nothing
        Try
            ' With no APJ, indexing (0) throws and fiApj stays Nothing; with several, the first
            ' one GetFiles returns is used.
            fiApj = dn.JobDirectory.GetFiles("*.apj")(0)
        Catch ex As System.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try

        If fiApj Is Nothing Then
            LogService._logger.LogDebug($"GarbeRen Job Failed: APJ file not found.")
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(
                vbCrLf & "GarbeRen Job Failed: APJ file not found." & vbCrLf)
            Return (Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        'Make sure the renamed project files stay in the job directory
        If Not IsInDirectory(dn.JobDirectory, dn.JobDirectory.FullName & "\" & JobName & ".apj") OrElse
           Not IsInDirectory(dn.JobDirectory, dn.JobDirectory.FullName & "\" & JobName & ".dst") Then
            LogService._logger.LogDebug($"GarbeRen Job Failed: Invalid job name.")
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(
                vbCrLf & "GarbeRen Job Failed: Invalid job name." & vbCrLf)
            Return (Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        'Get the garberen.xml file path
        Dim lspecfile As String = dn.JobDirectory.FullName & "\garberen.xml"

        'Set name and number to project file
        Dim xdoc_apj = XDocument.Load(fiApj.FullName)
        ' ProjectLocation is written with a trailing backslash.
        xdoc_apj.Root.Attribute("ProjectLocation").SetValue(dn.JobDirectory.FullName & "\")
        xdoc_apj.Root.Attribute("Number").SetValue(JobNumber)
        xdoc_apj.Root.Attribute("Name").SetValue(JobName)

        'Set custom properties to the project file
        For Each job_custprop In xdocJob.Root.Element("ProjectDetails").Elements
            ' Entries are matched by Name; only the first match is updated, and job properties
            ' with no matching entry are ignored.
            Dim xcol = xdoc_apj.Element("Project").Elements("Details").Elements("Entry").Where(Function(x) x.Attribute("Name").Value = job_custprop.Attribute("Name").Value)
            If xcol.Count > 0 Then
                xcol(0).Attribute("Value").SetValue(job_custprop.Attribute("Value").Value)
            End If
        Next
        xdoc_apj.Save(fiApj.FullName)

        'Rename project DST(sheet set) file
        LogService._logger.LogDebug($"Rename project DST(sheet set) file")
        ' The DST name is taken from the APJ's current base name, so this must run before
        ' fiApj.MoveTo, which changes fiApj.FullName.
        Dim fiDST As New FileInfo(dn.JobDirectory.FullName & "\" & Path.GetFileNameWithoutExtension(fiApj.FullName) & ".dst")
        If fiDST.Exists Then
            fiDST.MoveTo(dn.JobDirectory.FullName & "\" & JobName & ".dst")
        End If

        'Rename project APJ file
        LogService._logger.LogDebug($"Rename project APJ file")
        ' After MoveTo, fiApj points to the renamed file, so the SendCommand and the returned
        ' fiApj use the new JobName path.
        fiApj.MoveTo(dn.JobDirectory.FullName & "\" & JobName & ".apj")

        'Delete old RPQ(relative project path) file because job might repathed to a different folder.
        LogService._logger.LogDebug($"Delete repath RPQ file")
        For Each fi As FileInfo In dn.JobDirectory.GetFiles()
            ' The extension comparison is case-sensitive, so only a lowercase ".rpq" matches.
            If Path.GetExtension(fi.FullName) = ".rpq" Then
                fi.Delete()
            End If
        Next

        'Delete dollar sign files, such as ap$ and ds$
        LogService._logger.LogDebug($"Delete dollar sign files, such as ap$ and ds$")
        ' The pattern "*$" matches any name ending in $, such as the ap$ and ds$ extensions.
        For Each fi As FileInfo In dn.JobDirectory.GetFiles($"*$")
            fi.Delete()
        Next

        'Switch Current Project to the Job APJ file. Make sure the job is expanding in the Project Browser
        LogService._logger.LogDebug($"SendCommand(""_AECSETCURRENTPROJECT "" + fiApj.FullName & Chr(13)")
        ' vbCr ends the command as Enter would.
        Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("_AECSETCURRENTPROJECT """ & fiApj.FullName & """" & vbCr)

        Return (xdocJob, JobName, JobNumber, fiApj, lspecfile)
    End Function

    ''' <summary>
    ''' Check that a file path lies directly in the given directory
    ''' </summary>
    Private Function IsInDirectory(dir As DirectoryInfo, filePath As String) As Boolean
        ' Example: for C:\Jobs\J1 and JobName "..\x", the path resolves to C:\Jobs\x.apj, whose
        ' parent C:\Jobs differs, so it returns False; "sub\x" fails the same way.
        Dim baseDir As String = Path.GetFullPath(dir.FullName).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim fullPath As String = Path.GetFullPath(filePath)
        Dim parentDir As String = Path.GetDirectoryName(fullPath)
        If parentDir Is Nothing Then Return False
        ' The parent must equal the directory itself, ignoring case and trailing separators, and
        ' the path must name a file rather than end in a separator.
        Return String.Equals(parentDir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), baseDir, StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.IsNullOrEmpty(Path.GetFileName(fullPath))
    End Function

    ''' <summary>
    ''' Process project and solve files
    ''' </summary>
    Private Function ProcessProjectAndSolveFiles(dn As DispatchNote, xdocJob As XDocument, JobName As String, JobNumber As String, fiApj As FileInfo, lspecfile As String, ByRef EmailAttachments As List(Of String)) As (sl As SolveLog, prj As Project, optSels As List(Of OptSel))
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(ProcessProjectAndSolveFiles)}")

        Dim CivilApp As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim db As Database = HostApplicationServices.WorkingDatabase
        GetACAInformation()

        'Make sure the job apj is open OR switch to this project now.
        If Not ProjectTools.IsProjectOpen(CivilApp, fiApj) Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(
            vbCrLf & "GarbeRen Job Failed: Could not open " & fiApj.FullName & vbCrLf)
            LogService._logger.LogDebug("GarbeRen Job Failed: Could not open " & fiApj.FullName)
            Return Nothing
        End If

        'Open project
        Dim prj As Project = CivilApp.OpenProject(OpenMode.ForRead, CivilApp.CurrentProjectFileName.Path)

        'Get the selected project files
        Dim SelFiles As List(Of FileModel) = ProjectTools.GetSelectedProjectFiles(lspecfile, fiApj, prj)

        'Get option selections from job xml file
        Dim SelOptSels As List(Of OptSel) = BuildOptionSelections(xdocJob, lspecfile)
        ' MirrorPlan is required on the job root; CBool accepts strings such as "True" or "False".
        Dim MirrorPlan As Boolean = CBool(xdocJob.Root.Attribute("MirrorPlan").Value)

        If MirrorPlan Then
            ' MIRROR is added as a pseudo option after the others, so the CSV files and solve
            ' rules can test it.
            SelOptSels.Add(New OptSel("MIRROR", "", False))
        End If

        'Save selected options to the CSV file
        SaveSelectedOptionsCSV(fiApj.Directory, GetOptGroups(lspecfile, SelOptSels, Nothing, True).ToList)

        'Save Sheet Schedule to the CSV file
        SaveSheetScheduleCSV(lspecfile, SelOptSels, fiApj.Directory)

        'Get solve routines from garberen.xml file
        Dim SolveRoutines As List(Of AcadSolveRoutine) = GetSolveRoutines(lspecfile)

        'Execute pre-project solve routines
        ExecutePreProjectRoutines(SolveRoutines, SelOptSels)

        'Start a new solve log
        Dim sl = New SolveLog(SelOptSels, MirrorPlan)

        'Start solve project files
        LogService._logger.LogDebug($"Start solve selected files")
        SolveSelectedFiles(SelFiles, prj, lspecfile, SelOptSels, MirrorPlan, sl)
        LogService._logger.LogDebug($"End solve selected files")

        'Execute post-project solve routines
        ExecutePostProjectRoutines(SolveRoutines, SelOptSels)

        Return (sl, prj, SelOptSels)
    End Function

    ''' <summary>
    ''' Build option selections from XML job file
    ''' </summary>
    Private Function BuildOptionSelections(xdocJob As XDocument, lspecfile As String) As List(Of OptSel)
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(BuildOptionSelections)}")

        Dim SelOptSels As New List(Of OptSel)

        'Option selections
        For Each job_opt As XElement In xdocJob.Root.Element("Options").Elements()
            ' GetOptSel returns Nothing for codes it cannot resolve, and those options are
            ' dropped.
            Dim optsel = GetOptSel(lspecfile, New OptSel(job_opt.Value, "", False), True)
            If optsel IsNot Nothing Then
                SelOptSels.Add(optsel)
            End If
        Next

        'Add optiongroup code of selected options
        Dim AddSels As New List(Of OptSel)
        For Each os In SelOptSels
            If Not String.IsNullOrEmpty(os.OptGroup.Code) Then
                Dim xcol = AddSels.Where(Function(x) x.Code = os.OptGroup.Code)
                ' Each group code is added once; options A1 and A2 in group A add a single "A".
                If xcol.Count < 1 Then AddSels.Add(New OptSel(os.OptGroup.Code, "", False))
            End If
        Next
        For Each newos In AddSels
            SelOptSels.Add(newos)
        Next

        ' ALWAYS is added to every job, so rules can reference it and it always holds.
        SelOptSels.Add(New OptSel("ALWAYS", "", False))

        Return SelOptSels
    End Function

    ''' <summary>
    ''' Execute pre-project solve routines
    ''' </summary>
    Private Sub ExecutePreProjectRoutines(SolveRoutines As List(Of AcadSolveRoutine), OptSels As List(Of OptSel))
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(ExecutePreProjectRoutines)}")

        If SolveRoutines IsNot Nothing AndAlso SolveRoutines.Count > 0 Then
            Dim prejobs As List(Of AcadSolveRoutine) = SolveRoutines.Where(Function(sr As AcadSolveRoutine) sr.Trigger = AcadSolveRoutine.SolveRoutineTrigger.PreProject AndAlso sr.IsEnabled).ToList
            For Each predr As AcadSolveRoutine In prejobs
                ' An empty rule always runs; only AutoCAD actions are sent, and other actions are
                ' skipped.
                If String.IsNullOrEmpty(predr.Rule) OrElse OptionRule.SolveRule(OptSels, predr.Rule) Then
                    If predr.Action = AcadSolveRoutine.SolveRoutineAction.AutoCAD Then
                        Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand(predr.ActionString)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Solve selected files
    ''' </summary>
    Private Sub SolveSelectedFiles(SelFiles As List(Of FileModel), prj As Project, lspecfile As String, OptSels As List(Of OptSel), MirrorPlan As Boolean, sl As SolveLog)
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(SolveSelectedFiles)}")

        For Each fm As FileModel In SelFiles
            ' The log entry is added before solving, so every selected file gets an entry in list
            ' order.
            Dim solveFile As New SolveLogFile
            sl.SolveLogFiles.Add(solveFile)

            Dim prjFile As ProjectFile = prj.GetFile(fm.FilePath)

            LogService._logger.LogDebug($"pfX.DrawingFullPath: " & prjFile.DrawingFullPath)

            'Solve drawing
            SolveDrawing(lspecfile, OptSels, prjFile, prj, MirrorPlan, solveFile, True, False, "")

            ' Finish time is set only after SolveDrawing returns.
            solveFile.SetFinishAndSolveTime()
        Next
    End Sub

    ''' <summary>
    ''' Execute post-project solve routines
    ''' </summary>
    Private Sub ExecutePostProjectRoutines(SolveRoutines As List(Of AcadSolveRoutine), OptSels As List(Of OptSel))
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(ExecutePostProjectRoutines)}")

        If SolveRoutines IsNot Nothing AndAlso SolveRoutines.Count > 0 Then
            Dim prejobs As List(Of AcadSolveRoutine) = SolveRoutines.Where(Function(sr As AcadSolveRoutine) sr.Trigger = AcadSolveRoutine.SolveRoutineTrigger.PostProject AndAlso sr.IsEnabled).ToList
            For Each predr As AcadSolveRoutine In prejobs
                ' Same filtering as the pre-project routines, but with the PostProject trigger.
                If String.IsNullOrEmpty(predr.Rule) OrElse OptionRule.SolveRule(OptSels, predr.Rule) Then
                    If predr.Action = AcadSolveRoutine.SolveRoutineAction.AutoCAD Then
                        Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand(predr.ActionString)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Cleanup source drawings
    ''' </summary>
    Private Sub CleanupSourceDrawings(prj As Project)
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(CleanupSourceDrawings)}")

        'Get the global setting of how to handle source drawing: Ignore/Delete/Zip
        Dim scr As Enums.SourceDrawingCleanup
        Dim scrs As String = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.SourceDrawingCleanupSettingName)
        ' A missing or empty setting means source drawings are left in place.
        If String.IsNullOrEmpty(scrs) Then
            scr = Enums.SourceDrawingCleanup.Ignore
        Else
            Try
                scr = CType(CInt(scrs), Enums.SourceDrawingCleanup)
            Catch ex As System.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
        End If

        If scr = Enums.SourceDrawingCleanup.Delete OrElse
           scr = Enums.SourceDrawingCleanup.Zip Then

            ' Zipping must happen before the delete, since the archives are built from the folders
            ' that are then emptied.
            If scr = Enums.SourceDrawingCleanup.Zip Then
                'Zip the drawing directories
                ZipSourceDrawingDirectories(prj)
            End If

            'Delete files and directories under the system and view category folders
            DeleteSourceDrawingFilesAndDirectories(prj)
        End If
    End Sub

    ''' <summary>
    ''' Zip the drawing directories
    ''' </summary>
    Private Sub ZipSourceDrawingDirectories(prj As Project)
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(ZipSourceDrawingDirectories)}")
        ' Each archive is written beside its category folder rather than inside it, so the delete
        ' step below keeps it; the Solved subfolder is included in the archive.
        ZipFile.CreateFromDirectory(prj.GetFullPath(prj.SystemCategory), prj.GetFullPath(prj.SystemCategory) & ".zip")
        ZipFile.CreateFromDirectory(prj.GetFullPath(prj.ViewCategory), prj.GetFullPath(prj.ViewCategory) & ".zip")
    End Sub

    ''' <summary>
    ''' Delete files and directories under the system and view category folders, except the solved folder
    ''' </summary>
    Private Sub DeleteSourceDrawingFilesAndDirectories(prj As Project)
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(DeleteSourceDrawingFilesAndDirectories)}")

        'Delete the directory under Drawings folder
        Dim dirSysCat As New DirectoryInfo(prj.GetFullPath(prj.SystemCategory))
        For Each d As DirectoryInfo In dirSysCat.GetDirectories()
            ' Only a direct child named SolvedCategory, compared ignoring case, is kept; every
            ' other subfolder is deleted with its contents.
            If d.FullName.ToLower = (dirSysCat.FullName.ToLower & "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower) Then
                'This is the solved folder; continue; skip the delete.
            Else
                d.Delete(True)
            End If
        Next
        ' All loose files directly in the category folder are deleted, including any in the kept
        ' folder's parent.
        For Each f As FileInfo In dirSysCat.GetFiles()
            f.Delete()
        Next

        'Delete the directory under Working folder
        Dim dirView As New DirectoryInfo(prj.GetFullPath(prj.ViewCategory))
        For Each d As DirectoryInfo In dirView.GetDirectories()
            ' The Working (view) category follows the same rule: keep the Solved child, delete
            ' everything else.
            If (d.FullName.ToLower = (dirView.FullName.ToLower & "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower)) Then
                'This is the solved folder; continue; skip the delete.
            Else
                d.Delete(True)
            End If
        Next
        For Each f As FileInfo In dirView.GetFiles()
            f.Delete()
        Next
    End Sub
End Module
