' Solves every drawing of a dispatch note against the current project and publishes the job's
' sheets to DWF, DWFx or PDF. SolveMasterJob makes the .apj next to the GarbeRen file current,
' then solves each .dwg item under a progress meter and message filter. Each item is recorded in a
' SolveLog and the garberen.s3db database, and the run ends by writing SolveHistory.xml.
' PlotAndPublishOutputFiles reads output settings from the job XML, builds DSD entries from lot
' sheets that pass the option rules, and calls Publish once per enabled format. When a start time
' is given, Publish routes its DSD file reads and writes through RetryWithDelay, and the
' RetryFailedException raised after the last attempt is rethrown by every caller here.
Imports System.IO
Imports System.Management
Imports System.Threading
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.PlottingServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports GarbeRen.Acad.Common.HandleException

Partial Public Module SolveTools

#Region "PublishOutputFiles"

    ''' <summary>
    ''' Publishes the job's sheets and records the outcome in SolveHistory.xml beside the .apj. A
    ''' RetryFailedException is added to the solve log as an error and the history is written before
    ''' the exception is rethrown, so the final history write below is skipped. Any other exception
    ''' is logged and echoed on the active document's command line, and the method then returns
    ''' normally.
    ''' </summary>
    Private Sub PlotAndPublishOutputFiles(dn As DispatchNote, xdocJob As XDocument, JobName As String, fiApj As FileInfo, lspecfile As String, sl As SolveLog, ByRef EmailAttachments As List(Of String), OptSels As List(Of OptSel))
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(PlotAndPublishOutputFiles)}")

        ' Only logs how many AutoCAD sessions are running and their versions; it changes no state.
        GetACAInformation()

        LogService._logger.LogDebug("Start Plotting")

        ' Without an Output element in the job XML, only a PDF is published, named after the job
        ' and placed in the job directory.
        Dim PublishDWF As Boolean = False
        Dim PublishDWFx As Boolean = False
        Dim PublishPDF As Boolean = True
        Dim OutputName As String = JobName
        Dim OutputLocation As String = dn.JobDirectory.FullName
        ' The defaults are passed twice, once as fallbacks and once as ByRef targets, so any
        ' setting the XML leaves out keeps its default.
        GetPublishSettings(xdocJob, JobName, dn.JobDirectory.FullName, PublishDWF, PublishDWFx, PublishPDF, OutputName, OutputLocation)

        ' A directory that cannot be created is only logged, so a later write to it fails inside
        ' the Try below and ends in the general catch.
        EnsureOutputDirectory(OutputLocation)

        LogService._logger.LogDebug("Start publishing files")
        Try
            Dim collection = BuildDsdEntryCollection(lspecfile, fiApj, OptSels)
            ' Nothing means the GarbeRen file lists no sheets. An empty collection means every
            ' sheet was filtered out; neither case publishes.
            If collection IsNot Nothing AndAlso collection.Count > 0 Then
                PublishOutputFiles(dn, fiApj, OutputName, OutputLocation, PublishDWF, PublishDWFx, PublishPDF, collection, sl, EmailAttachments)
            End If
        Catch ex As RetryFailedException
            sl.ErrorMessages.Add(New ErrorMessageModel("GarbeRen Publish File Failed", ex.Message, ex.StackTrace))
            sl.UpdateSolveHistory(fiApj.DirectoryName & "\SolveHistory.xml", True)

            Throw
        Catch ex As System.Exception
            LogService._logger.LogError($"Error in {NameOf(SolveLotJob)}", ex)

            GetACAInformation()
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Plot Failed: " & ex.Message & vbCrLf)
        End Try

        sl.UpdateSolveHistory(fiApj.DirectoryName & "\SolveHistory.xml", True)
    End Sub

    ''' <summary>
    ''' Overrides the ByRef settings from child elements of the root's Output element. A Name or
    ''' Location element whose text is empty leaves the incoming value unchanged.
    ''' </summary>
    Private Sub GetPublishSettings(xdocJob As XDocument, defaultName As String, defaultLocation As String, ByRef PublishDWF As Boolean, ByRef PublishDWFx As Boolean, ByRef PublishPDF As Boolean, ByRef OutputName As String, ByRef OutputLocation As String)
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(GetPublishSettings)}")

        Try
            Dim output As XElement = xdocJob.Root.Element("Output")
            If output IsNot Nothing Then
                If output.Element("Name") IsNot Nothing AndAlso String.IsNullOrEmpty(output.Element("Name").Value) = False Then OutputName = output.Element("Name").Value
                If output.Element("Location") IsNot Nothing AndAlso String.IsNullOrEmpty(output.Element("Location").Value) = False Then OutputLocation = output.Element("Location").Value

                ' The element text is converted to Boolean by Visual Basic's implicit conversion,
                ' so "True"/"False" in any case and numeric text ("0" is False, any other number
                ' True) are accepted.
                If output.Element("DWF") IsNot Nothing Then PublishDWF = output.Element("DWF").Value
                If output.Element("DWFx") IsNot Nothing Then PublishDWFx = output.Element("DWFx").Value
                If output.Element("PDF") IsNot Nothing Then PublishPDF = output.Element("PDF").Value
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            PublishDWF = False
            PublishDWFx = False
            PublishPDF = True

            OutputName = defaultName
            OutputLocation = defaultLocation
        End Try

    End Sub

    ''' <summary>
    ''' Failure to create the directory is logged as a warning and not rethrown.
    ''' </summary>
    Private Sub EnsureOutputDirectory(OutputLocation As String)
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(EnsureOutputDirectory)}")

        If Not Directory.Exists(OutputLocation) Then
            Try
                Directory.CreateDirectory(OutputLocation)
            Catch ex As System.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the GarbeRen file lists no lot sheets. Otherwise it returns an entry
    ''' for each sheet whose rule holds for the selected options and whose drawing exists, which may
    ''' leave the collection empty.
    ''' </summary>
    Private Function BuildDsdEntryCollection(lspecfile As String, fiApj As FileInfo, OptSels As List(Of OptSel)) As DsdEntryCollection
        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(BuildDsdEntryCollection)}")

        Dim lotsheets As List(Of LotSheet) = GarbeRen.Common.GarbeRenXml.GetLotSheets(lspecfile)
        If lotsheets.Count = 0 Then
            Return Nothing
        End If

        Dim collection As New DsdEntryCollection

        For Each lotsheet As LotSheet In lotsheets
            LogService._logger.LogDebug("Lotsheet filepath: " & lotsheet.FileModel.FilePath)

            ' Sheets whose rule fails for the chosen option selections are skipped before any file
            ' check.
            If Not GarbeRen.Common.OptionRule.SolveRule(OptSels, lotsheet.Rule) Then
                Continue For
            End If

            LogService._logger.LogDebug("Lotsheet rule: " & lotsheet.Rule)

            ' Sheet paths are resolved against the .apj's folder. For example, "Sheets\S1.dwg"
            ' with the project in C:\Jobs\A gives C:\Jobs\A\Sheets\S1.dwg. A rooted sheet path
            ' replaces the folder entirely.
            Dim dwgFileInfo As New FileInfo(Path.Combine(fiApj.DirectoryName, lotsheet.FileModel.FilePath))
            ' A sheet whose drawing is missing is dropped silently; only the earlier debug line
            ' shows that it was considered.
            If dwgFileInfo.Exists Then
                ' The layout name doubles as the sheet title in the published set.
                Dim entry As New DsdEntry With {
                    .DwgName = dwgFileInfo.FullName,
                    .Layout = lotsheet.Layout,
                    .Title = lotsheet.Layout,
                    .Nps = "",
                    .NpsSourceDwg = ""
                }
                collection.Add(entry)

                LogService._logger.LogDebug("DsdEntry", New Dictionary(Of String, String) From {
                    {"Name", entry.DwgName},
                    {"Layout", entry.Layout},
                    {"Title", entry.Title}
                })
            End If
        Next

        Return collection
    End Function

    ''' <summary>
    ''' Each enabled format gets its own DSD file in the job directory and its own output file in
    ''' OutputLocation. Formats run in the order DWF, DWFx, PDF. For example, OutputName "Lot12"
    ''' with OutputLocation D:\Out gives D:\Out\Lot12.pdf, built from JobDir\Lot12-PDF.dsd.
    ''' </summary>
    Private Sub PublishOutputFiles(dn As DispatchNote, fiApj As FileInfo, OutputName As String, OutputLocation As String, PublishDWF As Boolean, PublishDWFx As Boolean, PublishPDF As Boolean, collection As DsdEntryCollection, sl As SolveLog, ByRef EmailAttachments As List(Of String))
        ' Cache constant values
        Const dsdSuffix = "-DWF.dsd"
        ' Distinct DSD suffixes keep the per-format sheet sets from overwriting one another in the
        ' shared job directory.
        Const dwfxDsdSuffix = "-DWFx.dsd"
        Const pdfDsdSuffix = "-PDF.dsd"
        Const dwfExt = ".dwf"
        Const dwfxExt = ".dwfx"
        Const pdfExt = ".pdf"

        LogService._logger.LogDebug($"{NameOf(SolveTools)}.{NameOf(PublishOutputFiles)}", New Dictionary(Of String, String) From {
            {"DSD Entry Count", collection.Count.ToString()},
            {"Output Location", OutputLocation},
            {"Output Name", OutputName},
            {"Publish DWF", PublishDWF.ToString()},
            {"Publish DWFx", PublishDWFx.ToString()},
            {"Publish PDF", PublishPDF.ToString()}
        })

        If PublishDWF Then
            Dim dsdDWFFile As String = dn.JobDirectory.FullName & "\" & OutputName & dsdSuffix
            Dim plotDWFFile As String = OutputLocation & "\" & OutputName & dwfExt

            LogService._logger.LogDebug("dsdFile: " & dsdDWFFile)
            LogService._logger.LogDebug("plotFile: " & plotDWFFile)

            ' Passing the solve start time makes Publish retry its DSD file operations through
            ' RetryWithDelay.
            Publish(dsdDWFFile, collection, plotDWFFile, SheetType.MultiDwf, sl.StartTime)
            ' The attachment is added only after Publish returns. A RetryFailedException therefore
            ' leaves this format out of the attachments and skips every later format.
            EmailAttachments.Add(plotDWFFile)
        End If

        If PublishDWFx Then
            Dim dsdDWFxFile As String = dn.JobDirectory.FullName & "\" & OutputName & dwfxDsdSuffix
            Dim plotDWFxFile As String = OutputLocation & "\" & OutputName & dwfxExt

            LogService._logger.LogDebug("dsdFile: " & dsdDWFxFile)
            LogService._logger.LogDebug("plotFile: " & plotDWFxFile)

            Publish(dsdDWFxFile, collection, plotDWFxFile, SheetType.MultiDwfx, sl.StartTime)
            EmailAttachments.Add(plotDWFxFile)
        End If

        LogService._logger.LogDebug("Start publishing PDF")
        If PublishPDF Then
            Dim dsdPDFFile As String = dn.JobDirectory.FullName & "\" & OutputName & pdfDsdSuffix
            Dim plotPDFFile As String = OutputLocation & "\" & OutputName & pdfExt

            LogService._logger.LogDebug("dsdFile: " & dsdPDFFile)
            LogService._logger.LogDebug("plotFile: " & plotPDFFile)

            Publish(dsdPDFFile, collection, plotPDFFile, SheetType.MultiPdf, sl.StartTime)
            EmailAttachments.Add(plotPDFFile)
        End If
    End Sub

#End Region

#Region "GetACAInformation"
    ''' <summary>
    ''' Diagnostic logging only; both queries swallow their own errors and fall back to an empty
    ''' list or zero.
    ''' </summary>
    Private Sub GetACAInformation()
        LogService._logger.LogDebug("Number of sessions of ACA: " & NumberOfSessionsACA())

        Dim runningVersions As List(Of String) = GetRunningAutoCADVersions()
        If runningVersions.Count > 0 Then
            For Each version As String In runningVersions
                LogService._logger.LogDebug("Version of ACA:" & version)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Reads the file version of each running acad process's main executable. Any exception, such
    ''' as being denied access to another process's module, ends the loop, and the versions gathered
    ''' up to that point are returned.
    ''' </summary>
    Public Function GetRunningAutoCADVersions() As List(Of String)
        Dim runningVersions As New List(Of String)()

        Try
            ' Find processes by name (assuming AutoCAD executable name is "acad.exe")
            Dim acadProcesses As Process() = Process.GetProcessesByName("acad")

            For Each acadProcess As Process In acadProcesses
                ' Access additional information about the process
                Dim mainModule As ProcessModule = acadProcess.MainModule
                Dim fileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(mainModule.FileName)
                Dim version As String = fileVersionInfo.FileVersion

                runningVersions.Add(version)
            Next
        Catch ex As System.Exception
        End Try

        Return runningVersions
    End Function

    ''' <summary>
    ''' Counts acad.exe processes through a WMI query on Win32_Process.
    ''' </summary>
    Public Function NumberOfSessionsACA() As Integer
        Dim numberOfInstances As Integer = 0

        Try
            Using searcher As New ManagementObjectSearcher("SELECT * FROM Win32_Process WHERE Name = 'acad.exe'")
                Dim Processes As ManagementObjectCollection = searcher.Get()

                numberOfInstances = Processes.Count
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        End Try

        Return numberOfInstances
    End Function

#End Region

#Region "Solve GarbeRen Job"
    ''' <summary>
    ''' Runs the solve for every item in the dispatch note. Missing GarbeRen or .apj files, or a
    ''' project that fails to become current, end the job with a command-line message instead of an
    ''' exception.
    ''' </summary>
    Public Sub SolveMasterJob(dn As DispatchNote)
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveMasterJob)} START")

        ' Adds new documents until the document manager holds more than one open document.
        Do Until Application.DocumentManager.Count > 1
            Application.DocumentManager.Add("")
        Loop

        If Not dn.GarbeRenFile.Exists Then
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Failed: File not found " & dn.GarbeRenFile.FullName & vbCrLf)
            Return
        End If

        Try
            LogService._logger.LogDebug($"{NameOf(SolveMasterJob)}",
                                        New Dictionary(Of String, String) From {
                                            {"Dispatch Note", dn.JobName},
                                            {"GarbeRen File", dn.GarbeRenFile.FullName}
                                        })

            Dim fiApj As FileInfo = Nothing
            Try
                ' Takes the first .apj returned from the GarbeRen file's folder. With several
                ' projects there, the pick follows GetFiles order.
                fiApj = dn.GarbeRenFile.Directory.GetFiles("*.apj")(0)
            Catch ex As System.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try

            ' fiApj stays Nothing when the folder has no .apj, because indexing the empty array
            ' throws inside the Try above.
            If fiApj Is Nothing Then
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Failed: APJ file not found." & vbCrLf)
                Return
            End If

            ' Open GarbeRen Project
            Application.AcadApplication.ActiveDocument.SendCommand($"_AECSETCURRENTPROJECT ""{fiApj.FullName}""" & vbCr)

            Dim ProjectMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
            Dim wdb As Database = HostApplicationServices.WorkingDatabase

            ' The project manager must report the .apj just sent as current; the paths are
            ' compared case-insensitively, and on a mismatch the job stops.
            If ProjectMgr.HasCurrentProject Then
                If Not ProjectMgr.CurrentProjectFileName.Path.ToLower() = fiApj.FullName.ToLower Then
                    Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen Job Failed: Could not open " & fiApj.FullName & vbCrLf)
                    Return
                End If

                ' The project is opened read-only once and shared by every SolveOptionSet call in
                ' the loop.
                Dim currentProject As Project = ProjectMgr.OpenProject(OpenMode.ForRead, ProjectMgr.CurrentProjectFileName.Path)
                Dim fiProject As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

                DwgTools.EnsureActiveDocument()

                ' The meter limit counts every item, including non-.dwg items skipped below, so
                ' the meter can stop short of its limit.
                Dim numObjsForOperation As Integer = dn.SolveItems.Count
                Dim myFilter As New MyMessageFilter()

                ' The filter stays registered for the whole loop and is removed in the Finally
                ' block, even when an exception escapes.
                System.Windows.Forms.Application.AddMessageFilter(myFilter)

                Dim pm As New ProgressMeter()
                pm.Start("Solving " & numObjsForOperation.ToString() & " Drawings")
                pm.SetLimit(numObjsForOperation)

                Try
                    Dim sl As SolveLog = Nothing
                    ' The whole log uses the first item's option set, so SolveItems must hold at
                    ' least one item.
                    sl = New SolveLog(dn.GarbeRenFile.FullName, dn.SolveItems(0).OptSet, dn.MirrorPlan)
                    For Each item As SolveItem In dn.SolveItems
                        ' The extension comparison is case-sensitive, so a ".DWG" file is skipped.
                        If Path.GetExtension(item.SourceFile.FilePath) <> ".dwg" Then Continue For

                        ' Pumps pending window messages between drawings, and these pass through
                        ' the registered filter.
                        System.Windows.Forms.Application.DoEvents()
                        pm.MeterProgress()

                        Dim slf As New SolveLogFile
                        ' The file entry joins the log before solving, so it stays in the log even
                        ' when the solve throws.
                        sl.SolveLogFiles.Add(slf)

                        SolveTools.SolveOptionSet(dn.GarbeRenFile.FullName, item, currentProject, slf, dn.MirrorPlan)

                        slf.SetFinishAndSolveTime()

                        ' One row per solved item is added to garberen.s3db in the GarbeRen file's
                        ' folder.
                        GarbeRenSQL.AddSolveLogItem(dn.GarbeRenFile.Directory.FullName & "\garberen.s3db", item)
                    Next

                    ' History is written only when every item finishes; an AutoCAD runtime error
                    ' in the loop skips this write.
                    sl.UpdateSolveHistory(fiProject.DirectoryName & "\SolveHistory.xml", True)
                Catch ex As RetryFailedException
                    ' A rethrown RetryFailedException still reaches pm.Stop and
                    ' RemoveMessageFilter in the Finally block.
                    Throw
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                Finally
                    pm.Stop()
                    System.Windows.Forms.Application.RemoveMessageFilter(myFilter)
                End Try
            Else
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "GarbeRen job Failed: No active project." & vbCrLf)
            End If
        Catch ex As SaveDrawingXMLException
            Throw
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
            LogService._logger.LogError($"Error in {NameOf(SolveMasterJob)}", ex)
        End Try

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveMasterJob)} END")
    End Sub

    ''' <summary>
    ''' Writes the sheet set to a DSD file, points each OriginalSheetPath at its sheet's drawing,
    ''' and hands the DSD to AutoCAD's publisher. A startTime left at its default DateTime value
    ''' disables all retries.
    ''' </summary>
    Public Sub Publish(dsdFile As String, dsdColl As DsdEntryCollection, plotFile As String, shType As SheetType, Optional startTime As DateTime = Nothing)
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(Publish)} START")

        Dim data As New DsdData
        data.SetDsdEntryCollection(dsdColl)
        data.SheetType = shType
        data.NoOfCopies = 1
        data.DestinationName = plotFile

        ' The gap between this moment and startTime sets the length of RetryWithDelay's retry
        ' window.
        Dim markedDateTime As DateTime = DateTime.Now

        Try
            LogService._logger.LogDebug("Start create dsd")
            If startTime <> Nothing Then
                RetryWithDelay(Sub() data.WriteDsd(dsdFile), markedDateTime, startTime)
            Else
                data.WriteDsd(dsdFile)
            End If
            LogService._logger.LogDebug("End create dsd")

            Dim tmpFile As String = ""
            Dim dsdFileLines As String() = Nothing

            LogService._logger.LogDebug("Start read dsd")
            ' The retry wrapper is used only when the DSD file exists; otherwise the file is read
            ' directly.
            If startTime <> Nothing AndAlso File.Exists(dsdFile) Then
                RetryWithDelay(Sub() dsdFileLines = File.ReadAllLines(dsdFile), markedDateTime, startTime)
            Else
                dsdFileLines = File.ReadAllLines(dsdFile)
            End If

            ' Each OriginalSheetPath line takes the most recent preceding DWG= value. For example,
            ' "DWG=C:\a\S1.dwg" followed by an OriginalSheetPath line turns that line into
            ' "OriginalSheetPath=C:\a\S1.dwg".
            For iCount As Integer = 0 To dsdFileLines.Length - 1
                If dsdFileLines(iCount).StartsWith("DWG=") Then
                    tmpFile = dsdFileLines(iCount).Substring(4)
                ElseIf dsdFileLines(iCount).StartsWith("OriginalSheetPath=") Then
                    dsdFileLines(iCount) = "OriginalSheetPath=" & tmpFile
                End If
            Next

            If startTime <> Nothing AndAlso File.Exists(dsdFile) Then
                RetryWithDelay(Sub() File.WriteAllLines(dsdFile, dsdFileLines), markedDateTime, startTime)
            Else
                File.WriteAllLines(dsdFile, dsdFileLines)
            End If
            LogService._logger.LogDebug("End read dsd")
        Catch ex As RetryFailedException
            Throw
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try

        ' Publishing still runs after an AutoCAD runtime error in the DSD steps above, using
        ' whatever DSD file is on disk. The dialog is sized by the sheet count.
        Using pdlg As New PlotProgressDialog(False, dsdColl.Count, False)
            LogService._logger.LogDebug("Start  Application.Publisher.PublishDsd")
            Application.Publisher.PublishDsd(dsdFile, pdlg)
            LogService._logger.LogDebug("End  Application.Publisher.PublishDsd")
        End Using

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(Publish)} END")
    End Sub

    ''' <summary>
    ''' Prompts until Enter or Space (status None) sets showProgression to True, or Escape (status
    ''' Cancel) sets it to False. An entered keyword (status OK) and any other status prompt again.
    ''' Nothing happens when showProgression is already False.
    ''' </summary>
    Public Sub GetKeywordFromUser(ByRef showProgression As Boolean, optionTypeSolve As String)
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(GetKeywordFromUser)} START")

        If showProgression Then
            Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
            Dim keyOpts As PromptKeywordOptions = New PromptKeywordOptions("")
            Dim Message As String = vbCrLf & optionTypeSolve & vbCrLf & "Use ""Space"" or ""Enter"" key to progress or use ""Escape"" key to exit the command."
            keyOpts.Message = Message
            keyOpts.AllowNone = True

            Dim promptResult As PromptResult
            Do
                promptResult = doc.Editor.GetKeywords(keyOpts)

                If promptResult.Status = PromptStatus.OK Then
                    Continue Do
                ElseIf promptResult.Status = PromptStatus.Cancel Then
                    showProgression = False
                    Exit Do
                ElseIf promptResult.Status = PromptStatus.None Then
                    showProgression = True
                    Exit Do
                End If
            Loop
        End If

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(GetKeywordFromUser)} END")
    End Sub

    ''' <summary>
    ''' Runs the action up to LoopTimes times and sleeps between failed attempts. The wait is the
    ''' time elapsed since startTime, raised to at least MinTime seconds, split over the attempts.
    ''' Success returns at once; after the last failure, RetryFailedException carries the attempt
    ''' count and the final error message.
    ''' </summary>
    Public Sub RetryWithDelay(action As Action, markedTime As DateTime, startTime As DateTime)
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(RetryWithDelay)} START")

        Dim span As TimeSpan = markedTime.Subtract(startTime)

        Dim minTime As Integer = ConfigurationService.GetConfigValue("RetryWithDelay:MinTime", 60)
        Dim loopTimes As Integer = ConfigurationService.GetConfigValue("RetryWithDelay:LoopTimes", 4)

        ' Only the minutes and seconds components of the span are used, so whole hours are
        ' dropped; 1 h 5 min counts as 300 s. Example: 3 min 20 s gives 200 s, which is above the
        ' 60 s default, so with 4 attempts the wait is 50 s.
        Dim duration As Integer = Math.Max(span.Minutes * 60 + span.Seconds, minTime)
        ' LoopTimes must be at least 1 for this division.
        Dim waitTimeInSeconds As Integer = duration \ loopTimes

        Dim errorMessage As String = String.Empty
        LogService._logger.LogDebug($"Configuration Loaded: minTime={minTime}, loopTimes={loopTimes}")

        ' With the default of 4 attempts there are at most 3 sleeps, because the final failure
        ' does not wait.
        For i As Integer = 1 To loopTimes
            Try
                LogService._logger.LogDebug($"{NameOf(RetryWithDelay)}", New Dictionary(Of String, String) From {
                                            {"index", i.ToString()},
                                            {"loopTimes", loopTimes.ToString()},
                                            {"duration", duration.ToString()},
                                            {"waitTimeInSeconds", waitTimeInSeconds.ToString()},
                                            {"span", span.ToString()}
                              })

                action.Invoke()

                ' Operation successful, exit the loop
                LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(RetryWithDelay)} END")
                Return
            Catch ex As System.Exception
                ' Capture the message of the latest exception
                errorMessage = ex.Message

                LogService._logger.LogError($"Error in {NameOf(RetryWithDelay)} at attempt {i}", ex)

                ' Calculate the wait time for the next iteration
                If i < loopTimes Then
                    ' The wait is recomputed with rounding to nearest, ties to even, so a 62 s
                    ' duration over 4 attempts waits 16 s here while the integer division above
                    ' gave 15 s.
                    waitTimeInSeconds = CInt(duration / loopTimes)
                    Thread.Sleep(waitTimeInSeconds * 1000) ' Wait before retry
                End If
            End Try
        Next

        ' If we reach this point, all attempts failed
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(RetryWithDelay)} END with failure")
        ' Callers in this module rethrow this exception, so it surfaces to whoever started the
        ' publish or solve.
        Throw New RetryFailedException(loopTimes, errorMessage)
    End Sub

    ''' <summary>
    ''' Calls Reset on every metric held in ExecutionMetrics.
    ''' </summary>
    Public Sub ResetTotalExecutionTime()
        For Each metric As Helpers.ExecutionMetrics In ExecutionMetrics.Values
            metric.Reset()
        Next
    End Sub

#End Region

End Module
