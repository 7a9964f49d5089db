' Runs a file-based job queue in which each job is an XML dispatch note placed in a dispatch
' folder. The folder's subfolders In-Process (one per server session), On Hold, Complete, Failed
' and Archived hold the notes at later stages. Creator methods write notes into the queue.
' GetNextDispatchNote picks the oldest suitable note for a server, and DispatchJob moves that note
' into the server's session folder. CompleteJob, FailJob or OnHoldJob later move the note on.
' Every reader parses notes through GetDispatchNote, so a note that method rejects is invisible to
' dispatching and to every listing.
Imports System.IO
Imports System.Collections.ObjectModel
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views

Public Module DispatchTools

    ''' <summary>
    ''' GetDispatchNote skips any file whose name lacks this text, so CreateMasterSetDispatchNote
    ''' and CreateLotDispatchNote, which spell it out literally, must keep the same spelling.
    ''' </summary>
    Public DispatchNotePrefix As String = "garberen.dispatch.note."
    Public DispatchNoteRootElemName As String = "GarbeRenDispatchNote"
    ''' <summary>
    ''' Used only to derive the job file name for Pipeline notes, both when reading a note and,
    ''' through JobFile, when CreateJobFile writes that file.
    ''' </summary>
    Public JobPrefix As String = "garberen.job."
    Public JobRootElemName As String = "GarbeRenJob"
    ''' <summary>
    ''' Maps each of the five GlobalPriority values to a readable label. Nothing in this module
    ''' reads it.
    ''' </summary>
    Public DictGlobalPriority = New Dictionary(Of GarbeRen.Common.GlobalPriority, String) From {
        {GlobalPriority.Only_process_Option_Sets, "Process Option Sets Only"},
        {GlobalPriority.Only_process_Lot_Jobs, "Process Lot Jobs Only"},
        {GlobalPriority.Run_option_sets_first_And_then_lot_jobs, "Process Option Sets First"},
        {GlobalPriority.Run_lot_jobs_first_And_then_option_sets, "Process Lot Jobs First"},
        {GlobalPriority.No_priority, "No Priority (First Come, First Serve)"}
    }

    ''' <summary>
    ''' Builds the path In-Process\MACHINE(processname-pid) under the dispatch folder. For example,
    ''' machine PC01 running process Srv with id 4120 gets In-Process\PC01(Srv-4120). Because the
    ''' process id is part of the name, each running server instance gets its own folder.
    ''' </summary>
    Public Function GetServerSessionDispatchDir(diDispatch As DirectoryInfo, Optional create As Boolean = False) As DirectoryInfo
        'get session dispatch folder
        'one In Process folder per server instance
        Dim processNameString As String = $"{Environment.MachineName}({Process.GetCurrentProcess().ProcessName}-{Process.GetCurrentProcess().Id})"
        Dim diSession As DirectoryInfo = New DirectoryInfo($"{diDispatch.FullName}\In-Process\{processNameString}")
        'check/create dispatch folder
        If diSession.Exists = False Then
            ' With create False, a folder that does not exist is still returned, so callers that
            ' only need the path do not cause it to be created.
            If create = True Then
                diSession.Create()
            End If
        End If

        Return diSession
    End Function

    ''' <summary>
    ''' Picks one note for the given server from the top level of the dispatch folder, oldest
    ''' creation time first. The steps run in a fixed order: high priority first, then
    ''' normal-priority notes chosen by the global priority rule, then PublishAcad notes, then low
    ''' priority. Each step re-reads every file through GetDispatchNote with details. Any exception
    ''' is swallowed and gives Nothing, which callers cannot tell apart from an empty queue.
    ''' </summary>
    Public Function GetNextDispatchNote(_ServerType As ServerType, diDispatch As DirectoryInfo, Optional globalPriority As GlobalPriority = GlobalPriority.No_priority) As GarbeRen.Common.Models.DispatchNote
        Try

            'get all files in the queue folder
            Dim qFiles = diDispatch.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList()
            ' GetFiles lists only files directly in the queue folder, so notes already moved into
            ' In-Process, On Hold, Complete and the other subfolders are never offered again.
            Dim dn As GarbeRen.Common.Models.DispatchNote

            'high priority jobs first
            dn = GetDispatchNoteHighPriority(_ServerType, qFiles)
            If dn IsNot Nothing Then
                Return dn
            End If

            'jobs by global priority
            dn = GetDispatchNoteGlobalPriority(_ServerType, qFiles, globalPriority)
            If dn IsNot Nothing Then
                Return dn
            End If

            ' This step ignores priority, so a low-priority PublishAcad note is taken before any
            ' other low-priority note. A normal-priority PublishAcad note is reached here only
            ' when the global priority rule did not already take it; the No_priority rule takes
            ' normal notes of any type.
            dn = GetDispatchNotePublishAca(_ServerType, qFiles)
            If dn IsNot Nothing Then
                Return dn
            End If

            'get low priority jobs
            dn = GetDispatchNoteLowPriority(_ServerType, qFiles)
            If dn IsNot Nothing Then
                Return dn
            End If

        Catch ex As Exception
            'errors
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the oldest PublishAcad note that matches the server. An AutoCAD server takes notes
    ''' whose IsRevitJob is False, and a Revit server takes notes whose IsRevitJob is True. Any
    ''' other server type matches nothing.
    ''' </summary>
    Public Function GetDispatchNotePublishAca(_ServerType As ServerType, qFiles As List(Of FileInfo)) As GarbeRen.Common.Models.DispatchNote

        For Each fi As FileInfo In qFiles
            Dim dn = GetDispatchNote(fi, True)
            If dn Is Nothing Then
                Continue For
            End If

            'is not publish acad job
            If dn.JobType <> JobType.PublishAcad Then
                Continue For
            End If

            'return publish acad job if server is acad
            If _ServerType = ServerType.AutoCAD AndAlso dn.IsRevitJob = False Then
                Return dn
            End If

            'return publish acad job if server is revit
            If _ServerType = ServerType.Revit AndAlso dn.IsRevitJob Then
                Return dn
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Same AutoCAD and Revit matching as the PublishAcad scan, filtered on JobPriority High
    ''' instead of job type, so a high-priority note of any job type is returned.
    ''' </summary>
    Public Function GetDispatchNoteHighPriority(serverType As ServerType, qFiles As List(Of FileInfo)) As GarbeRen.Common.Models.DispatchNote

        For Each fi As FileInfo In qFiles
            Dim dn = GetDispatchNote(fi, True)
            If dn Is Nothing Then
                Continue For
            End If

            'is not high priority
            If dn.JobPriority <> JobPriority.High Then
                Continue For
            End If

            'return high priority job if server is acad
            If serverType = ServerType.AutoCAD AndAlso dn.IsRevitJob = False Then
                Return dn
            End If

            'return high priority job if server is revit
            If serverType = ServerType.Revit AndAlso dn.IsRevitJob Then
                Return dn
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Mirrors GetDispatchNoteHighPriority for JobPriority Low. It runs last in
    ''' GetNextDispatchNote, so a low-priority note waits until no other step finds anything.
    ''' </summary>
    Public Function GetDispatchNoteLowPriority(serverType As ServerType, qFiles As List(Of FileInfo)) As GarbeRen.Common.Models.DispatchNote

        For Each fi As FileInfo In qFiles
            Dim dn = GetDispatchNote(fi, True)
            If dn Is Nothing Then
                Continue For
            End If

            'is not low priority
            If dn.JobPriority <> JobPriority.Low Then
                Continue For
            End If

            'return low priority job if server is acad
            If serverType = ServerType.AutoCAD AndAlso dn.IsRevitJob = False Then
                Return dn
            End If

            'return low priority job if server is revit
            If serverType = ServerType.Revit AndAlso dn.IsRevitJob Then
                Return dn
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Applies the queue-wide rule to normal-priority notes only. Under the two "Only" rules,
    ''' normal-priority notes of the other kind are never returned by this step. With
    ''' Only_process_Lot_Jobs, for example, a normal MasterSet note stays queued, while high and low
    ''' ones still go through the other steps.
    ''' </summary>
    Public Function GetDispatchNoteGlobalPriority(serverType As ServerType, qFiles As List(Of FileInfo), globalPriority As GlobalPriority) As GarbeRen.Common.Models.DispatchNote

        Select Case globalPriority

            ' Only the lot scan runs; finding nothing falls out of the Select and returns Nothing.
            Case GlobalPriority.Only_process_Lot_Jobs

                'return the first lot job
                Dim dnLot = GetDispatchNoteLotJobNormalPriority(serverType, qFiles)
                If dnLot IsNot Nothing Then
                    Return dnLot
                End If

            Case GlobalPriority.Only_process_Option_Sets

                'return the first acad job
                Dim dn = GetDispatchNoteMasterSetNormalPriority(serverType, qFiles)
                If dn IsNot Nothing Then
                    Return dn
                End If

            Case GlobalPriority.Run_lot_jobs_first_And_then_option_sets

                'return the first lot job
                Dim dnLot = GetDispatchNoteLotJobNormalPriority(serverType, qFiles)
                If dnLot IsNot Nothing Then
                    Return dnLot
                End If

                'return the first acad job
                Dim dn = GetDispatchNoteMasterSetNormalPriority(serverType, qFiles)
                If dn IsNot Nothing Then
                    Return dn
                End If

            Case GlobalPriority.Run_option_sets_first_And_then_lot_jobs

                'return the first acad job
                Dim dn = GetDispatchNoteMasterSetNormalPriority(serverType, qFiles)
                If dn IsNot Nothing Then
                    Return dn
                End If

                'return the first lot job
                Dim dnLot = GetDispatchNoteLotJobNormalPriority(serverType, qFiles)
                If dnLot IsNot Nothing Then
                    Return dnLot
                End If

            ' Takes the oldest normal-priority note of any job type for this server, not just lot
            ' or master set notes.
            Case GlobalPriority.No_priority

                For Each fi As FileInfo In qFiles
                    Dim dn = GetDispatchNote(fi, True)
                    If dn Is Nothing Then
                        Continue For
                    End If

                    'is not normal priority
                    If dn.JobPriority <> JobPriority.Normal Then
                        Continue For
                    End If

                    'return normal priority job if server is acad
                    If serverType = ServerType.AutoCAD AndAlso dn.IsRevitJob = False Then
                        Return dn
                    End If

                    'return normal priority job if server is revit
                    If serverType = ServerType.Revit AndAlso dn.IsRevitJob Then
                        Return dn
                    End If

                Next

        End Select

        ' Also reached for a GlobalPriority value that none of the Case branches lists.
        Return Nothing

    End Function

    ''' <summary>
    ''' A note must be of type Lot, have Normal priority and match the server's AutoCAD or Revit
    ''' side. Files stay in creation-time order, so the first match is the oldest one.
    ''' </summary>
    Public Function GetDispatchNoteLotJobNormalPriority(serverType As ServerType, qFiles As List(Of FileInfo)) As GarbeRen.Common.Models.DispatchNote

        For Each fi As FileInfo In qFiles
            Dim dn = GetDispatchNote(fi, True)
            If dn Is Nothing Then
                Continue For
            End If

            'is not a Lot Job
            If dn.JobType <> JobType.Lot Then
                Continue For
            End If

            'is not normal priority
            If dn.JobPriority <> JobPriority.Normal Then
                Continue For
            End If

            'return lot job if server is acad
            If serverType = ServerType.AutoCAD AndAlso dn.IsRevitJob = False Then
                Return dn
            End If

            'return lot job if server is revit
            If serverType = ServerType.Revit AndAlso dn.IsRevitJob Then
                Return dn
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Matches only JobType.MasterSet. QcMasterSet notes are parsed by GetDispatchNote but never
    ''' chosen here, so normal-priority ones are reached only under No_priority.
    ''' </summary>
    Public Function GetDispatchNoteMasterSetNormalPriority(serverType As ServerType, qFiles As List(Of FileInfo)) As GarbeRen.Common.Models.DispatchNote

        For Each fi As FileInfo In qFiles
            Dim dn = GetDispatchNote(fi, True)
            If dn Is Nothing Then
                Continue For
            End If

            'is not a master set job
            If dn.JobType <> JobType.MasterSet Then
                Continue For
            End If

            'is not normal priority
            If dn.JobPriority <> JobPriority.Normal Then
                Continue For
            End If

            'return master set job if server is acad
            If serverType = ServerType.AutoCAD AndAlso dn.IsRevitJob = False Then
                Return dn
            End If

            'return master set job if server is revit
            If serverType = ServerType.Revit AndAlso dn.IsRevitJob Then
                Return dn
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Lists the notes waiting at the top of the dispatch folder, read without details so master
    ''' set files are not opened. If GetFiles throws, for example because the folder is missing, the
    ''' result is an empty list.
    ''' </summary>
    Public Function GetPendingJobs(diDispatch As DirectoryInfo) As List(Of GarbeRen.Common.Models.DispatchNote)

        Dim qJobs As New List(Of GarbeRen.Common.Models.DispatchNote)

        'get pending jobs
        Try
            Dim qFiles = diDispatch.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList()

            'get dispatch notes
            For Each fiDN In qFiles

                Dim dn = GetDispatchNote(fiDN, False)
                If dn Is Nothing Then
                    Continue For
                End If

                'add the dn to the list
                qJobs.Add(dn)

            Next

        Catch ex As Exception
        End Try

        ' OrderBy is stable, so notes are grouped by the numeric order of JobType and keep their
        ' creation-time order within each group.
        Return qJobs.OrderBy(Function(dn) dn.JobType).ToList

    End Function

    Public Function GetOnHoldJobs(diDispatch As DirectoryInfo) As List(Of GarbeRen.Common.Models.DispatchNote)

        ' If On Hold does not exist yet, GetFiles throws, the Catch swallows it and an empty list
        ' is returned.
        Dim diOnHold As New DirectoryInfo($"{diDispatch.FullName}\On Hold")

        Dim qJobs As New List(Of GarbeRen.Common.Models.DispatchNote)

        'get on hold jobs
        Try
            Dim qFiles = diOnHold.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList()

            'get dispatch notes
            For Each fiDN In qFiles
                Dim dn = GetDispatchNote(fiDN, False)
                If dn Is Nothing Then
                    Continue For
                End If

                'add the dn to the list
                qJobs.Add(dn)

            Next

        Catch ex As Exception

        End Try

        Return qJobs.OrderBy(Function(dn) dn.JobType).ToList

    End Function

    ''' <summary>
    ''' Gathers notes from every session folder under In-Process, one folder per server instance.
    ''' The result is ordered by folder, then by creation time within each folder, and is not sorted
    ''' by job type.
    ''' </summary>
    Public Function GetInProcessJobs(diDispatch As DirectoryInfo) As List(Of GarbeRen.Common.Models.DispatchNote)

        Dim diInProcess As New DirectoryInfo($"{diDispatch.FullName}\In-Process")

        Dim qDispatchNotes As New List(Of GarbeRen.Common.Models.DispatchNote)

        'get in process jobs
        Try

            Dim diSessions = diInProcess.GetDirectories

            For Each di In diSessions

                Dim qFiles = di.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList()

                'get dispatch notes
                For Each fiDN In qFiles

                    ' Session folders may hold other files, so names are filtered here before
                    ' parsing. GetDispatchNote repeats the check using DispatchNotePrefix.
                    If fiDN.Name.Contains("garberen.dispatch.note") = False Then
                        Continue For
                    End If

                    Dim dn = GetDispatchNote(fiDN, False)
                    If dn Is Nothing Then
                        Continue For
                    End If

                    'add the dn to the list
                    qDispatchNotes.Add(dn)

                Next

            Next

        Catch ex As Exception

        End Try

        Return qDispatchNotes

    End Function

    ''' <summary>
    ''' Newest first by LastWriteTime. CompleteJob rewrites each note after moving it, so this time
    ''' reflects when the job finished.
    ''' </summary>
    Public Function GetCompleteJobs(diDispatch As DirectoryInfo) As List(Of GarbeRen.Common.Models.DispatchNote)

        Dim diInProcess As New DirectoryInfo($"{diDispatch.FullName}\Complete")

        Dim qJobs As New List(Of GarbeRen.Common.Models.DispatchNote)

        'get complete jobs
        Try
            Dim qFiles = diInProcess.GetFiles.OrderByDescending(Function(fi) fi.LastWriteTime).ToList()

            'get dispatch notes
            For Each fiDN In qFiles
                Dim dn = GetDispatchNote(fiDN, False)
                If dn Is Nothing Then
                    Continue For
                End If

                'add the dn to the list
                qJobs.Add(dn)

            Next

        Catch ex As Exception

        End Try

        Return qJobs

    End Function

    ''' <summary>
    ''' Same pattern as the pending list over the Failed folder. It is oldest first and not grouped
    ''' by job type.
    ''' </summary>
    Public Function GetFailedJobs(diDispatch As DirectoryInfo) As List(Of GarbeRen.Common.Models.DispatchNote)

        Dim diInProcess As New DirectoryInfo($"{diDispatch.FullName}\Failed")

        Dim qJobs As New List(Of GarbeRen.Common.Models.DispatchNote)

        'get failed jobs
        Try
            Dim qFiles = diInProcess.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList()

            'get dispatch notes
            For Each fiDN In qFiles
                Dim dn = GetDispatchNote(fiDN, False)
                If dn Is Nothing Then
                    Continue For
                End If

                'add the dn to the list
                qJobs.Add(dn)

            Next

        Catch ex As Exception

        End Try

        Return qJobs

    End Function

    ''' <summary>
    ''' Notes in Archived are only read here; nothing in this module moves notes into that folder.
    ''' </summary>
    Public Function GetArchivedJobs(diDispatch As DirectoryInfo) As List(Of GarbeRen.Common.Models.DispatchNote)

        Dim diInProcess As New DirectoryInfo($"{diDispatch.FullName}\Archived")

        Dim qJobs As New List(Of GarbeRen.Common.Models.DispatchNote)

        'get archived jobs
        Try
            Dim qFiles = diInProcess.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList()

            'get dispatch notes
            For Each fiDN In qFiles
                Dim dn = GetDispatchNote(fiDN, False)
                If dn Is Nothing Then
                    Continue For
                End If

                'add the dn to the list
                qJobs.Add(dn)

            Next

        Catch ex As Exception

        End Try

        Return qJobs

    End Function

    ''' <summary>
    ''' Parses one note into a DispatchNote or returns Nothing, and never throws because every error
    ''' is caught. The checks, in order, are: file not locked, name contains the prefix, first line
    ''' starts with "&lt;?xml", root name matches, and the JobId, JobType and Source attributes are
    ''' present. After that, the fields filled depend on the job type. A Boolean or Failed attribute
    ''' that CBool or CInt cannot convert raises an exception, which also yields Nothing, so one bad
    ''' value hides the whole note.
    ''' </summary>
    Public Function GetDispatchNote(fiDispatchNote As FileInfo, Optional GetDetails As Boolean = True) As DispatchNote

        Try

            'check if file is locked
            If Tools.IsFileLocked(fiDispatchNote.FullName) Then Return Nothing

            If fiDispatchNote.Name.Contains(DispatchNotePrefix) = False Then
                Return Nothing
            End If

            'check that the file is xml
            Using reader As StreamReader = New StreamReader(fiDispatchNote.FullName)
                Dim line = reader.ReadLine
                ' An empty file or a first line shorter than five characters is rejected. Notes
                ' written without an XML declaration therefore never load, even if the XML is
                ' valid.
                If line IsNot Nothing AndAlso line.Length >= 5 Then
                    If line.Substring(0, 5) <> "<?xml" Then
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            End Using

            'open dispatch note xml file
            Dim xdJob = XDocument.Load(fiDispatchNote.FullName)

            'get root element of doc
            Dim xeRoot = xdJob.Root
            ' The root name is compared with DispatchNoteRootElemName, which both creator methods
            ' write as a literal.
            If xeRoot Is Nothing OrElse xeRoot.Name <> DispatchNoteRootElemName Then
                'not a valid xml file
                Return Nothing
            End If

            'jobid
            Dim JobId As String = ""
            ' An empty JobId is rejected as well as a missing one, because the id names the job
            ' and, for Pipeline notes, the derived job file.
            Dim xaJobId = xeRoot.Attribute("JobId")
            If xaJobId Is Nothing Then
                'not a valid garberen file
                Return Nothing
            End If
            JobId = xaJobId.Value
            If String.IsNullOrEmpty(JobId) Then
                'not a valid garberen file
                Return Nothing
            End If

            'jobname
            Dim JobName As String = ""
            Dim xaJobName = xeRoot.Attribute("JobName")
            If xaJobName IsNot Nothing Then
                JobName = xaJobName.Value
            End If

            'jobnumber
            Dim JobNumber As String = ""
            Dim xaJobNumber = xeRoot.Attribute("JobNumber")
            If xaJobNumber IsNot Nothing Then
                JobNumber = xaJobNumber.Value
            End If

            'jobtype
            Dim JobTypeK As JobType
            Dim xajobtype = xeRoot.Attribute("JobType")
            If xajobtype Is Nothing Then
                'not a valid garberen file
                Return Nothing
            End If
            ' TryParse's result is ignored. Unknown text leaves the JobType default value, which
            ' then usually matches none of the branches below, and the note is dropped.
            [Enum].TryParse(Of JobType)(xajobtype.Value, JobTypeK)

            'jobpriority
            Dim JobPriorityK As JobPriority
            Dim xapriority = xeRoot.Attribute("JobPriority")
            If xapriority Is Nothing Then
                ' Only a missing attribute defaults to Normal. Text that TryParse cannot parse
                ' leaves the enum's default value instead.
                JobPriorityK = JobPriority.Normal
            Else
                [Enum].TryParse(Of JobPriority)(xapriority.Value, JobPriorityK)
            End If

            'jobsource
            Dim JobSourceK As JobSource
            Dim xasource = xeRoot.Attribute("Source")
            If xasource Is Nothing Then
                'not a valid garberen file
                Return Nothing
            End If
            ' The parsed value is stored in the note, but the Lot branch below compares the raw
            ' attribute text to decide how to find the job file.
            [Enum].TryParse(Of JobSource)(xasource.Value, JobSourceK)

            'export options
            Dim ExportFBX As Boolean = False
            Dim ExportIFC As Boolean = False
            Dim ExportXray As Boolean = False
            Dim CloudModel As Boolean = False
            Dim MirrorPlan As Boolean = False
            Dim ExecuteRoutines As Boolean = False
            Dim CollectDetails As Boolean = False
            Dim xafbx = xeRoot.Attribute("ExportFBX")
            If xafbx IsNot Nothing Then
                ExportFBX = CBool(xafbx.Value)
            End If
            Dim xaifc = xeRoot.Attribute("ExportIFC")
            If xaifc IsNot Nothing Then
                ExportIFC = CBool(xaifc.Value)
            End If
            Dim xaxray = xeRoot.Attribute("ExportXray")
            If xaxray IsNot Nothing Then
                ExportXray = CBool(xaxray.Value)
            End If
            Dim xacloudmodel = xeRoot.Attribute("CloudModel")
            If xacloudmodel IsNot Nothing Then
                CloudModel = CBool(xacloudmodel.Value)
            End If
            Dim xamirror = xeRoot.Attribute("MirrorPlan")
            If xamirror IsNot Nothing Then
                MirrorPlan = CBool(xamirror.Value)
            End If
            Dim xaroutines = xeRoot.Attribute("ExecuteRoutines")
            If xaroutines IsNot Nothing Then
                ExecuteRoutines = CBool(xaroutines.Value)
            End If
            Dim xadetails = xeRoot.Attribute("CollectDetails")
            If xadetails IsNot Nothing Then
                CollectDetails = CBool(xadetails.Value)
            End If

            'email address
            Dim NotifyEmailAddress As String = ""
            Dim xaemailaddress = xeRoot.Attribute("NotifyEmailAddress")
            If xaemailaddress IsNot Nothing Then
                NotifyEmailAddress = xaemailaddress.Value
            End If

            'created by
            Dim CreatedBy As String = ""
            Dim xacreatedby = xeRoot.Attribute("CreatedBy")
            If xacreatedby IsNot Nothing Then
                CreatedBy = xacreatedby.Value
            End If

            ' Failed holds the count that FailJob increments each time the job fails.
            Dim NumFailed As Integer = 0
            Dim xanumfailed = xeRoot.Attribute("Failed")
            If xanumfailed IsNot Nothing Then
                NumFailed = CInt(xanumfailed.Value)
            End If

            'get failure messages
            Dim FailMsgs As New List(Of FailureMessage)
            ' Each child element's text becomes one message with an empty first argument. FailJob
            ' writes these as FailedMessage elements, but here the element name is not checked.
            Dim xeMsgs As XElement = xeRoot.Element("FailedMessages")
            If xeMsgs IsNot Nothing Then
                For Each xeMsgIter As XElement In xeMsgs.Elements
                    FailMsgs.Add(New FailureMessage("", xeMsgIter.Value))
                Next
            End If

            'check if dn is for a revit job
            Dim IsRevitJob As Boolean = False
            ' A missing IsRevit attribute means an AutoCAD job. CreateMasterSetDispatchNote never
            ' writes this attribute, so its notes are matched only by AutoCAD servers.
            Dim xaisrevit = xeRoot.Attribute("IsRevit")
            If xaisrevit IsNot Nothing Then
                IsRevitJob = CBool(xaisrevit.Value)
            End If

            If JobTypeK = GarbeRen.Common.JobType.Lot Then

                'get file locations
                Dim xeLocations As XElement = xeRoot.Element("FileLocations")
                ' Lot notes must list their files; without FileLocations the note is dropped.
                If xeLocations Is Nothing Then
                    Return Nothing
                End If
                Dim diJob As DirectoryInfo = Nothing
                Dim fiJobxml As FileInfo = Nothing
                Dim fiJobInfo As FileInfo = Nothing
                Dim fiJobOptions As FileInfo = Nothing
                Dim xeJob = xeLocations.Element("Job")
                If xeJob Is Nothing Then
                    ' Compares the raw attribute text, so "garberen" in lower case matches
                    ' neither Source branch.
                    If xasource.Value = GarbeRen.Common.JobSource.GarbeRen.ToString Then
                        Return Nothing

                    ElseIf xasource.Value = GarbeRen.Common.JobSource.Pipeline.ToString Then

                        'pl does not make job file - so make it = garberen file
                        Dim xejoboptions = xeLocations.Element("JobOptions")
                        If xejoboptions Is Nothing Then
                            Return Nothing
                        End If
                        ' The options file must exist. The details file named by JobInfo is
                        ' optional and may not exist; CreateJobFile checks that before reading it.
                        fiJobOptions = New FileInfo(xejoboptions.Value)
                        If fiJobOptions.Exists = False Then
                            Return Nothing
                        End If

                        Dim xeJobInfo = xeLocations.Element("JobInfo")
                        If xeJobInfo IsNot Nothing Then
                            fiJobInfo = New FileInfo(xeJobInfo.Value)
                        End If

                        ' Pipeline notes name no job file, so its path comes from the options
                        ' folder. For example, D:\Jobs\A1\opts.txt with JobId 42 gives
                        ' D:\Jobs\A1\garberen.job.42.xml. That file need not exist yet, because
                        ' CreateJobFile builds it.
                        fiJobxml = New FileInfo($"{fiJobOptions.Directory.FullName}\{JobPrefix}{JobId}.xml")
                    End If
                Else
                    ' A GarbeRen-source note needs its job file to exist on disk, or the note
                    ' is skipped.
                    fiJobxml = New FileInfo(xeJob.Value)
                    If fiJobxml.Exists = False Then
                        Return Nothing
                    End If
                End If
                ' JobDirectory is always the folder of the job file, which for Pipeline notes is
                ' the folder of the options file.
                diJob = fiJobxml.Directory


                'dump the data
                Dim dn As New DispatchNote
                dn.JobId = JobId
                dn.JobName = JobName
                dn.JobNumber = JobNumber
                dn.JobType = JobTypeK
                dn.JobPriority = JobPriorityK
                dn.Source = JobSourceK
                dn.IsRevitJob = IsRevitJob
                dn.DispatchNoteFile = fiDispatchNote
                dn.JobDirectory = diJob
                dn.JobFile = fiJobxml
                dn.JobOptionsFile = fiJobOptions
                dn.JobDetailsFile = fiJobInfo
                dn.ExportFBX = ExportFBX
                dn.ExportIFC = ExportIFC
                dn.ExportXray = ExportXray
                dn.CloudModel = CloudModel
                dn.MirrorPlan = MirrorPlan
                dn.CollectDetails = CollectDetails
                dn.NotifyEmailAddress = NotifyEmailAddress
                dn.NumFailed = NumFailed
                dn.FailureMessages = New ObservableCollection(Of FailureMessage)(FailMsgs)

                Dim GarbeRenFile As String = $"{diJob.FullName}\garberen.xml"

                dn.CreatedBy = CreatedBy
                dn.DateCreated = fiDispatchNote.CreationTime.ToString("G")

                Return dn


            ElseIf JobTypeK = GarbeRen.Common.JobType.MasterSet OrElse JobTypeK = GarbeRen.Common.JobType.QcMasterSet Then

                ' Master set notes do not set JobNumber, JobDirectory or CollectDetails, but they
                ' do carry ExecuteRoutines, which lot notes do not.
                Dim dn As New DispatchNote
                dn.JobId = JobId
                dn.JobName = JobName
                dn.JobType = JobTypeK
                dn.JobPriority = JobPriorityK
                dn.Source = JobSourceK
                dn.IsRevitJob = IsRevitJob
                dn.DispatchNoteFile = fiDispatchNote
                dn.ExportFBX = ExportFBX
                dn.ExportIFC = ExportIFC
                dn.ExportXray = ExportXray
                dn.CloudModel = CloudModel
                dn.MirrorPlan = MirrorPlan
                dn.ExecuteRoutines = ExecuteRoutines
                dn.NotifyEmailAddress = NotifyEmailAddress
                dn.NumFailed = NumFailed
                dn.FailureMessages = New ObservableCollection(Of FailureMessage)(FailMsgs)

                ' The check comes after the note object is filled, so a note without this
                ' attribute is still discarded, whatever has been set on it.
                Dim xaGarbeRenFile = xeRoot.Attribute("GarbeRenFile")
                If xaGarbeRenFile Is Nothing Then
                    Return Nothing
                End If
                ' A master set note without GarbeRenFile is rejected.
                dn.GarbeRenFile = New FileInfo(xaGarbeRenFile.Value)

                ' Solve items are built only for AutoCAD master sets; a Revit master set is
                ' returned with only the attributes above.
                If IsRevitJob = False Then

                    'get solve items
                    dn.SolveItems = New ObservableCollection(Of SolveItem)

                    Dim fiProjFile As FileInfo = Nothing
                    ' With GetDetails False, SolveItems stays empty and the garberen file is
                    ' not read for each item. The list views pass False.
                    If GetDetails = True Then

                        Dim xSolveItems As XElement = xeRoot.Element("SolveItems")
                        If xSolveItems Is Nothing Then
                            Return Nothing
                        End If
                        For Each xSolveItem As XElement In xSolveItems.Elements
                            'get opt code
                            Dim xaOptCode = xSolveItem.Attribute("OptionSet")
                            If xaOptCode Is Nothing Then
                                Continue For
                            End If
                            Dim ostCode As String = xaOptCode.Value
                            ' With MirrorPlan on, a leading "M-" is stripped for the lookup only.
                            ' For example, "M-A12" is looked up as "A12", and the next statements
                            ' put "M-A12" back on the returned option set.
                            If (MirrorPlan = True) Then
                                If Left(ostCode, 2) = "M-" Then
                                    ostCode = Replace(ostCode, "M-", "", 1, 1)
                                End If
                            End If

                            'get OptSet class
                            Dim ostName As String = ""
                            ' Each solve item re-reads the master set file named by GarbeRenFile,
                            ' which is why list views skip this work by passing GetDetails False.
                            Dim ost = GarbeRenXml.GetOptSet(dn.GarbeRenFile.FullName, New OptSet(ostCode, ostName), True)
                            ost.Code = xaOptCode.Value

                            'get projfile class
                            Dim pf As New FileModel
                            ' The option set is looked up before this check, so an item without
                            ' ProjectFile is dropped after that lookup has already run.
                            Dim xaProjFile = xSolveItem.Attribute("ProjectFile")
                            If xaProjFile Is Nothing Then
                                Continue For
                            End If
                            pf.FilePath = xaProjFile.Value
                            dn.SolveItems.Add(New SolveItem(ost, pf, Nothing, Nothing))

                        Next

                    End If


                    dn.CreatedBy = CreatedBy
                    dn.DateCreated = fiDispatchNote.CreationTime.ToString("G")

                    Return dn

                Else

                    dn.CreatedBy = CreatedBy
                    dn.DateCreated = fiDispatchNote.CreationTime.ToString("G")

                    Return dn

                End If


            ElseIf JobTypeK = GarbeRen.Common.JobType.PublishAcad OrElse JobTypeK = GarbeRen.Common.JobType.Multifamily Then

                ' PublishAcad and multifamily notes carry no file locations or export options here.
                Dim dn As New DispatchNote
                dn.JobId = JobId
                dn.JobName = JobName
                dn.JobType = JobTypeK
                dn.JobPriority = JobPriorityK
                dn.Source = JobSourceK
                dn.DispatchNoteFile = fiDispatchNote
                dn.NotifyEmailAddress = NotifyEmailAddress
                dn.NumFailed = NumFailed
                dn.FailureMessages = New ObservableCollection(Of FailureMessage)(FailMsgs)
                ' A multifamily note is a Revit job; the add-in reads its units from the file itself.
                If JobTypeK = GarbeRen.Common.JobType.Multifamily Then dn.IsRevitJob = IsRevitJob

                dn.CreatedBy = CreatedBy
                dn.DateCreated = fiDispatchNote.CreationTime.ToString("G")

                Return dn

            End If

            ' Job types other than Lot, MasterSet, QcMasterSet, Multifamily and PublishAcad are not returned.
            Return Nothing

        Catch ex As Exception
            'file error
        End Try

        ' Reached only when an exception was caught above.
        Return Nothing

    End Function

    ''' <summary>
    ''' Only Pipeline notes are handled. The method turns the plain-text options file into the XML
    ''' job file at the path GetDispatchNote derived. It then records that path in the note's
    ''' FileLocations/Job element. After that, re-reading the note takes the branch that requires
    ''' the job file to exist, and the file now does.
    ''' </summary>
    Public Sub CreateJobFile(dn As GarbeRen.Common.Models.DispatchNote)

        If dn.Source <> JobSource.Pipeline Then
            'job file is already been created and dispatch note file is uptodate
            Exit Sub
        End If

        'pipeline jobs use the joboption file for options
        'job file must be created from options (converted to xml)
        'pipeline projects do not have solveitems
        'they solve all related option sets

        If dn.JobOptionsFile Is Nothing OrElse dn.JobOptionsFile.Exists = False Then
            'job options file is missing, return
            Exit Sub
        End If

        ' The job file is always rebuilt, so edits to the options file since the last dispatch
        ' take effect.
        If dn.JobFile.Exists = True Then
            'job file already exists, delete it and create a new one with current options
            dn.JobFile.Delete()
        End If


        'create job file for pipelines
        'add options
        Dim xd As New XDocument
        xd = New XDocument(New XDeclaration("1.0", Nothing, Nothing))
        Dim xeRoot As New XElement(JobRootElemName)
        xeRoot.Add(New XAttribute("JobId", dn.JobId))
        xeRoot.Add(New XAttribute("JobName", dn.JobName))
        xeRoot.Add(New XAttribute("JobNumber", dn.JobNumber))
        xeRoot.Add(New XAttribute("JobType", dn.JobType.ToString))
        xeRoot.Add(New XAttribute("ExportFBX", dn.ExportFBX))
        xeRoot.Add(New XAttribute("ExportIFC", dn.ExportIFC))
        xeRoot.Add(New XAttribute("ExportXray", dn.ExportXray))
        xeRoot.Add(New XAttribute("CloudModel", dn.CloudModel))
        ' Starts as False and is switched on by the options loop below, so the mirror setting
        ' comes only from the options file, never from the note.
        xeRoot.Add(New XAttribute("MirrorPlan", False))
        'read file into collection of strings
        Dim xeOptions As New XElement("Options")
        For Each line In IO.File.ReadAllLines(dn.JobOptionsFile.FullName)
            xeOptions.Add(New XElement("Option", line))
            ' Trimming and lower-casing the line makes " Mirror " count as well. The line is still
            ' stored as an Option element.
            If line.ToLower.Trim = "mirror" Then
                xeRoot.Attribute("MirrorPlan").SetValue(True)
            End If
        Next
        xeRoot.Add(xeOptions)

        Dim xeProjectDetails As New XElement("ProjectDetails")
        If dn.JobDetailsFile IsNot Nothing AndAlso dn.JobDetailsFile.Exists = True Then
            For Each line In IO.File.ReadAllLines(dn.JobDetailsFile.FullName)
                Dim xeDetail As New XElement("Detail")
                xeDetail.Add(New XAttribute("Category", "Job Details"))
                ' Splits on every "=", so "Area=12=3" gives Name "Area" and Value "12", and the
                ' text after the second "=" is lost.
                xeDetail.Add(New XAttribute("Name", line.Split("="c)(0)))
                Try
                    ' A line without "=" has no second part. The index error is caught, and the
                    ' detail keeps only its Name.
                    xeDetail.Add(New XAttribute("Value", line.Split("="c)(1)))
                Catch ex As Exception
                    'if parsing detail line fails - add as it is...
                End Try
                xeProjectDetails.Add(xeDetail)
            Next
        End If
        xeRoot.Add(xeProjectDetails)
        xd.Add(xeRoot)

        xd.Save(dn.JobFile.FullName)

        'update dispatchnote
        Dim attempt As Integer = 0
        ' Waits, counting attempts, until the dispatch note is no longer locked, because the note
        ' is loaded and saved again just below.
        While Tools.IsFileLocked(dn.DispatchNoteFile.FullName)
            attempt = attempt + 1
        End While

        'write here after attempts
        Dim fiDN As XDocument = XDocument.Load(dn.DispatchNoteFile.FullName)
        Dim xeRNew = fiDN.Root
        If xeRNew IsNot Nothing Then
            Dim xeFileLocations As XElement = xeRNew.Element("FileLocations")
            If xeFileLocations Is Nothing Then
                xeFileLocations = New XElement("FileLocations")
                xeRNew.Add(xeFileLocations)
            End If
            ' Creates FileLocations and Job when they are missing and overwrites Job when present,
            ' so repeated dispatches keep a single Job entry.
            Dim xeFileLocationJob As XElement = xeFileLocations.Element("Job")
            If xeFileLocationJob Is Nothing Then
                xeFileLocations.Add(New XElement("Job", dn.JobFile.FullName))
            Else
                xeFileLocationJob.Value = dn.JobFile.FullName
            End If

            fiDN.Save(dn.DispatchNoteFile.FullName)
        End If

    End Sub

    ''' <summary>
    ''' Claims a note for one server by moving it from the queue into the session folder. If another
    ''' server has already moved the note, File.Move throws, and the result is False. So only one
    ''' server's move can succeed for each note.
    ''' </summary>
    Public Function DispatchJob(dn As GarbeRen.Common.Models.DispatchNote, diSession As DirectoryInfo) As Boolean

        Try

            'move file to this computer
            Dim finp As New FileInfo($"{diSession.FullName}\{dn.DispatchNoteFile.Name}")
            System.IO.File.Move(dn.DispatchNoteFile.FullName, finp.FullName)

            If finp.Exists Then

                ' Later calls such as CreateJobFile, CompleteJob and FailJob use DispatchNoteFile,
                ' so it must point at the moved copy.
                dn.DispatchNoteFile = finp
                If dn.Source = JobSource.Pipeline Then
                    CreateJobFile(dn)
                End If

                ' True means the note is in the session folder. For Pipeline notes, the job file
                ' has also been written.
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the note into On Hold, creating the folder if needed and replacing any same-named file
    ''' there. Errors from the move reach the caller.
    ''' </summary>
    Public Sub OnHoldJob(dn As GarbeRen.Common.Models.DispatchNote, diDispatch As DirectoryInfo)

        'check for on hold job storage; create
        Dim diComplete As New DirectoryInfo($"{diDispatch.FullName}\On Hold")
        If diComplete.Exists = False Then
            diComplete.Create()
        End If

        'move the dispatchnote to on hold
        Dim t = ""
        t = $"{diComplete.FullName}\{dn.DispatchNoteFile.Name}"
        If System.IO.File.Exists(t) Then
            System.IO.File.Delete(t)
        End If
        System.IO.File.Move(dn.DispatchNoteFile.FullName, t)

        'open file in on hold folder
        Try
            ' Loading and saving the moved note rewrites it and updates its LastWriteTime. A file
            ' that does not parse is left as it is.
            Dim fiCompleted As XDocument = XDocument.Load(t)
            fiCompleted.Save(t)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' A note file that is already missing is ignored. Otherwise the note replaces any same-named
    ''' file in Complete.
    ''' </summary>
    Public Sub CompleteJob(dn As GarbeRen.Common.Models.DispatchNote, diDispatch As DirectoryInfo)

        If dn.DispatchNoteFile.Exists = False Then
            Exit Sub
        End If

        'check for completed job storage; create
        Dim diComplete As New DirectoryInfo($"{diDispatch.FullName}\Complete")
        If diComplete.Exists = False Then
            diComplete.Create()
        End If

        'move the dispatchnote to completed
        Dim t = ""
        t = $"{diComplete.FullName}\{dn.DispatchNoteFile.Name}"
        If System.IO.File.Exists(t) Then
            System.IO.File.Delete(t)
        End If
        System.IO.File.Move(dn.DispatchNoteFile.FullName, t)

        'open file in completed folder
        Try
            ' The rewrite updates LastWriteTime, which GetCompleteJobs uses to list the newest
            ' completions first.
            Dim fiCompleted As XDocument = XDocument.Load(t)
            fiCompleted.Save(t)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Records the failure in the note itself before moving it to Failed. The Failed count and the
    ''' FailedMessages list are what GetDispatchNote reads back as NumFailed and FailureMessages.
    ''' </summary>
    Public Sub FailJob(dn As GarbeRen.Common.Models.DispatchNote, diDispatch As DirectoryInfo, Optional msg As String = "")

        'check for failed job storage; create
        Dim diComplete As New DirectoryInfo($"{diDispatch.FullName}\Failed")
        If diComplete.Exists = False Then
            diComplete.Create()
        End If

        'add fail and record message
        Dim xd = XDocument.Load(dn.DispatchNoteFile.FullName)
        Dim xRoot = xd.Root
        If xRoot IsNot Nothing Then
            Dim xFailedTimes = xRoot.Attribute("Failed")
            If xFailedTimes Is Nothing Then
                xFailedTimes = New XAttribute("Failed", 1)
                xRoot.Add(xFailedTimes)
            Else
                If String.IsNullOrEmpty(xFailedTimes.Value) Then
                    xFailedTimes.Value = "1"
                Else
                    ' Counts up, for example from "2" to "3". A missing or empty attribute becomes
                    ' 1. Text that Integer.Parse rejects throws out of this method before the
                    ' move.
                    xFailedTimes.Value = (Integer.Parse(xFailedTimes.Value) + 1).ToString
                End If
            End If

            Dim xElemFailMsgs = xRoot.Element("FailedMessages")
            If xElemFailMsgs Is Nothing Then
                xElemFailMsgs = New XElement("FailedMessages")
                xRoot.Add(xElemFailMsgs)
            End If
            xElemFailMsgs.Add(New XElement("FailedMessage", msg))

            ' Saving happens before the move, so the moved file carries the new count and message.
            xd.Save(dn.DispatchNoteFile.FullName)

        End If

        'move file to fail directory
        Try
            ' Errors from the move are swallowed, so on failure the note can remain in the session
            ' folder with its failure already recorded.
            Dim t = $"{diComplete.FullName}\{dn.DispatchNoteFile.Name}"
            If System.IO.File.Exists(t) Then
                System.IO.File.Delete(t)
            End If
            System.IO.File.Move(dn.DispatchNoteFile.FullName, t)
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Writes one MasterSet note into the queue folder, creating the folder first if needed. Each
    ''' file in the list gives one SolveItem, and every item names the same option set code. The
    ''' code also serves as JobName.
    ''' </summary>
    Public Sub CreateMasterSetDispatchNote(GarbeRenFile As String, DispatchQueue As String, ost As OptSet, files As List(Of FileModel), MirrorPlan As Boolean, Optional jobPriority As JobPriority = JobPriority.Normal)
        'ADMIN: HAS A MASTER SET AND A LIST OF PROJ FILES
        'CREATES A XML FILE WITH MASTER SET AND PROJ FILES
        'SAVES XML FILE FOR SERVER ASSIGNMENT AND PROCESSING

        'does dispatcher dir exist
        Dim diDispatch As New DirectoryInfo(DispatchQueue)
        If diDispatch.Exists = False Then
            diDispatch.Create()
        End If

        'create xml file in dispatcher
        'create xdoc folder and set root
        Dim JobId As String = Guid.NewGuid.ToString
        ' A new Guid per call gives each note a unique JobId and file name, so two calls for the
        ' same option set never overwrite each other.
        Dim xd As New XDocument
        xd = New XDocument(New XDeclaration("1.0", Nothing, Nothing))

        Dim xe As New XElement("GarbeRenDispatchNote")
        xe.Add(New XAttribute("Source", "GarbeRen"))
        xe.Add(New XAttribute("JobId", JobId))
        xe.Add(New XAttribute("JobName", ost.Code))
        xe.Add(New XAttribute("JobType", GarbeRen.Common.JobType.MasterSet.ToString))
        xe.Add(New XAttribute("JobPriority", jobPriority.ToString))
        ' GetDispatchNote uses this flag to strip a leading "M-" from each option set code when it
        ' looks the set up.
        xe.Add(New XAttribute("MirrorPlan", MirrorPlan))
        xe.Add(New XAttribute("GarbeRenFile", GarbeRenFile))

        Dim xeSolveItems As New XElement("SolveItems")
        For Each pf In files
            'create solve item xml
            Dim solveItem As New XElement("SolveItem")
            solveItem.Add(New XAttribute("OptionSet", ost.Code))
            solveItem.Add(New XAttribute("ProjectFile", pf.FilePath))
            xeSolveItems.Add(solveItem)

        Next

        xe.Add(xeSolveItems)

        xd.Add(xe)

        ' The name must contain DispatchNotePrefix, or GetDispatchNote ignores the file.
        Dim fullpathname As String = DispatchQueue & "\" & "garberen.dispatch.note." & JobId & ".xml"
        xd.Save(fullpathname)

    End Sub

    ''' <summary>
    ''' Writes a Lot note named after the job's JobId into the view's DispatchQueue folder. Unlike
    ''' CreateMasterSetDispatchNote, it does not create that folder, so saving fails if the folder
    ''' is missing. A note written again for the same JobId replaces the earlier one.
    ''' </summary>
    Public Sub CreateLotDispatchNote(v As GarbeRen.Common.Views.SolveLot, Optional jobPriority As JobPriority = JobPriority.Normal)

        Dim xd As New XDocument
        xd = New XDocument(New XDeclaration("1.0", Nothing, Nothing))


        Dim xeRoot As New XElement("GarbeRenDispatchNote")
        ' Decides which servers can take the job: Revit servers when True, AutoCAD servers when
        ' False.
        xeRoot.Add(New XAttribute("IsRevit", v.IsRevitProject))
        xeRoot.Add(New XAttribute("Source", "GarbeRen"))
        xeRoot.Add(New XAttribute("JobId", v.JobId))
        xeRoot.Add(New XAttribute("JobName", v.JobName))
        xeRoot.Add(New XAttribute("JobNumber", v.JobNumber))
        xeRoot.Add(New XAttribute("JobType", JobType.Lot.ToString))
        xeRoot.Add(New XAttribute("JobPriority", jobPriority.ToString))

        xeRoot.Add(New XAttribute("ExportFBX", v.ExportFBX))
        xeRoot.Add(New XAttribute("ExportIFC", v.ExportIFC))
        xeRoot.Add(New XAttribute("ExportXray", v.ExportXray))
        xeRoot.Add(New XAttribute("CloudModel", v.CloudModel))
        xeRoot.Add(New XAttribute("MirrorPlan", v.Mirror))
        xeRoot.Add(New XAttribute("CollectDetails", v.CollectDetails))

        xeRoot.Add(New XAttribute("NotifyEmailAddress", v.NotifyEmailAddress))
        ' Records the signed-in user of the process that writes the note. GetDispatchNote returns
        ' it as CreatedBy.
        xeRoot.Add(New XAttribute("CreatedBy", Environment.UserName))


        'add file locations
        Dim xeFileLocations = New XElement("FileLocations")
        ' Because Source is "GarbeRen", this Job path must exist when the note is read, or the
        ' note is skipped.
        Dim xeJobCurrent = New XElement("Job", v.fiJob.FullName)
        xeFileLocations.Add(xeJobCurrent)
        xeRoot.Add(xeFileLocations)

        xd.Add(xeRoot)

        'save dispatch note in queue
        Dim FileName As String = v.DispatchQueue & "\" & "garberen.dispatch.note." & v.JobId & ".xml"
        xd.Save(FileName)

    End Sub

End Module
