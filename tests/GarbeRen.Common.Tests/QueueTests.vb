Imports System.IO
Imports System.Xml.Linq
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

''' <summary>
''' The dispatch queue: master set notes written by CreateMasterSetDispatchNote and moved between
''' the queue folders by DispatchTools, as the dispatch program and the servers do.
''' </summary>
Public Class QueueTests

    Private ReadOnly queue As DirectoryInfo
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder, spec and
    ''' queue.
    ''' </summary>
    Private ReadOnly spec As String

    Public Sub New()
        Dim dir = TestFiles.NewDir()
        spec = TestFiles.NewSpec(dir)
        ' The Queue folder is only named here. Tests that write into it directly create it first.
        queue = New DirectoryInfo(Path.Combine(dir, "Queue"))
    End Sub

    Private Sub AddNote(code As String, priority As JobPriority)
        ' The first set is read fresh on each call. Giving it a new code and adding it stores
        ' another set, so each note can name a different job.
        Dim ost = GarbeRenXml.GetOptSets(spec).First()
        If ost.Code <> code Then
            ost.Code = code
            GarbeRenXml.AddOptSet(spec, ost)
        End If
        Dim files = New List(Of FileModel) From {New FileModel With {.FilePath = Path.Combine(Path.GetDirectoryName(spec), "Plans", "plan.dwg")}}
        DispatchTools.CreateMasterSetDispatchNote(spec, queue.FullName, ost, files, False, priority)
    End Sub

    ''' <summary>
    ''' Takes the next AutoCAD note and dispatches it into a server session folder, failing the test
    ''' if either step fails.
    ''' </summary>
    Private Function Claim() As DispatchNote
        Dim dn = DispatchTools.GetNextDispatchNote(ServerType.AutoCAD, queue)
        Assert.NotNull(dn)
        Assert.True(DispatchTools.DispatchJob(dn, DispatchTools.GetServerSessionDispatchDir(queue, True)))
        Return dn
    End Function

    <Fact>
    Public Sub Note_GoesFromPendingThroughInProcessToComplete()
        AddNote("A.G2", JobPriority.Normal)
        ' The new note is the only pending job, recorded as a master-set job named after its set's
        ' code.
        Dim pending = Assert.Single(DispatchTools.GetPendingJobs(queue))
        Assert.Equal(JobType.MasterSet, pending.JobType)
        Assert.Equal("A.G2", pending.JobName)

        ' A Revit server does not take an AutoCAD note.
        Assert.Null(DispatchTools.GetNextDispatchNote(ServerType.Revit, queue))
        Dim dn = Claim()
        Dim item = Assert.Single(dn.SolveItems)
        ' The note carries the option set itself, name included.
        Assert.Equal("Brick, Two car", item.OptSet.Name)
        Assert.Empty(DispatchTools.GetPendingJobs(queue))
        ' Dispatching moves the note from pending to in process.
        Assert.Single(DispatchTools.GetInProcessJobs(queue))

        DispatchTools.CompleteJob(dn, queue)
        Assert.Empty(DispatchTools.GetInProcessJobs(queue))
        ' Completing keeps the same job id and moves the note out of in process.
        Assert.Equal(dn.JobId, Assert.Single(DispatchTools.GetCompleteJobs(queue)).JobId)
    End Sub

    <Fact>
    Public Sub FailedNote_CountsFailuresAndKeepsTheirMessages()
        AddNote("A.G2", JobPriority.Normal)
        Dim dn = Claim()
        DispatchTools.FailJob(dn, queue, "solve failed")

        Dim failed = Assert.Single(DispatchTools.GetFailedJobs(queue))
        ' The note records one failure along with its message.
        Assert.Equal(1, failed.NumFailed)
        Assert.Equal("solve failed", Assert.Single(failed.FailureMessages).Message)
        Assert.Empty(DispatchTools.GetInProcessJobs(queue))

        ' Retried and failed again: two failures, two messages.
        failed.DispatchNoteFile.MoveTo(Path.Combine(queue.FullName, failed.DispatchNoteFile.Name))
        DispatchTools.FailJob(Claim(), queue, "again")
        failed = Assert.Single(DispatchTools.GetFailedJobs(queue))
        Assert.Equal(2, failed.NumFailed)
        ' Failures accumulate on the note, messages in the order they happened.
        Assert.Equal({"solve failed", "again"}, failed.FailureMessages.Select(Function(m) m.Message))
    End Sub

    <Fact>
    Public Sub NoteOnHold_IsNotHandedOutUntilResumed()
        AddNote("A.G2", JobPriority.Normal)
        ' A held note is no longer pending and is not handed to a server.
        DispatchTools.OnHoldJob(Assert.Single(DispatchTools.GetPendingJobs(queue)), queue)
        Assert.Empty(DispatchTools.GetPendingJobs(queue))
        Assert.Null(DispatchTools.GetNextDispatchNote(ServerType.AutoCAD, queue))

        ' Resume moves the note back to the queue folder, as the remote monitor does.
        Dim held = Assert.Single(DispatchTools.GetOnHoldJobs(queue))
        held.DispatchNoteFile.MoveTo(Path.Combine(queue.FullName, held.DispatchNoteFile.Name))
        Assert.Empty(DispatchTools.GetOnHoldJobs(queue))
        ' After resuming, the same job is handed out again.
        Assert.Equal(held.JobId, Claim().JobId)
    End Sub

    <Fact>
    Public Sub NextNote_IsHighThenNormalThenLow()
        ' The notes are added from lowest to highest priority, so the claim order below comes from
        ' priority and not from when they were added.
        AddNote("LOW", JobPriority.Low)
        AddNote("NORMAL", JobPriority.Normal)
        AddNote("HIGH", JobPriority.High)

        ' The three claims run left to right and take High, then Normal, then Low.
        Assert.Equal({"HIGH", "NORMAL", "LOW"}, {Claim().JobName, Claim().JobName, Claim().JobName})
        ' Once all three are claimed, the queue gives no further note.
        Assert.Null(DispatchTools.GetNextDispatchNote(ServerType.AutoCAD, queue))
    End Sub

    <Fact>
    Public Sub PipelineNote_KeepsItsCloudModelFlagInTheJobFile()
        Dim options = Path.Combine(Path.GetDirectoryName(spec), "options.txt")
        File.WriteAllText(options, "A")
        queue.Create()
        ' The note is written by hand, as a pipeline source would write it: job 42, a lot job with
        ' CloudModel set, whose options file holds "A".
        Dim note As New XDocument(New XDeclaration("1.0", Nothing, Nothing), New XElement(DispatchTools.DispatchNoteRootElemName,
            New XAttribute("Source", "Pipeline"), New XAttribute("JobId", "42"), New XAttribute("JobType", "Lot"), New XAttribute("CloudModel", True),
            New XElement("FileLocations", New XElement("JobOptions", options))))
        ' The file name is the note prefix plus the job id, which is the form the queue picks up.
        note.Save(Path.Combine(queue.FullName, DispatchTools.DispatchNotePrefix & "42.xml"))

        ' The claimed note's job file must carry the CloudModel flag through to the lot job.
        Assert.True(SolveLotFactory.Create(Claim().JobFile.FullName).GetJob(False).CloudModel)
    End Sub

    <Fact>
    Public Sub Server_RegisteredWithCreateIsFoundByItsId()
        queue.Create()
        Server.Create(queue)
        ' Create writes exactly one server file, named with the prefix followed by the server's
        ' id.
        Dim name = Path.GetFileNameWithoutExtension(Assert.Single(queue.GetFiles(Server.SERVER_FILE_PREFIX & "*.xml")).Name)

        ' The id is the file name after the prefix, and it finds the registered server.
        Assert.NotNull(Server.GetServer(queue, name.Substring(Server.SERVER_FILE_PREFIX.Length)))
    End Sub

End Class
