Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Autodesk.AutoCAD.PlottingServices
Imports Xunit
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' The job server's Idle loop, as it runs once tortetorStartServer has passed the server licence
''' check (which stays refused here): the tests start behind it, at the Idle handler.
''' </summary>
Public Class ServerTests

    ''' <summary>
    ''' Points the server's dispatch queue setting at a Queue folder inside the project folder and
    ''' returns that path, so each test writes notes where OnIdle reads them.
    ''' </summary>
    Private Shared Function UseQueue(spec As String) As String
        Dim queue = Path.Combine(Path.GetDirectoryName(spec), "Queue")
        GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName, queue)
        Return queue
    End Function

    <Fact>
    Public Sub AnIdleServerSolvesAQueuedOptionSetJobAndLogsItInTheHistoryAndTheSolveIndex()
        Dim spec = NewProject()
        Dim src = Path.Combine(Path.GetDirectoryName(spec), "Elements", "Floor.dwg")
        ' Floor holds rule A, rule B and one empty rule.
        NewDrawing("A", "B", "").SaveAs(src, DwgVersion.Current)
        Dim queue = UseQueue(spec)
        ' This is the project's first option set; the solved path below shows it is named A.G2.
        Dim ost = GarbeRenXml.GetOptSets(spec)(0)
        Dim fm As New FileModel("Floor", "Elements", src, FileCategory.Elements)
        ' The note Solve Option Sets queues for the server.
        DispatchTools.CreateMasterSetDispatchNote(spec, queue, ost, New List(Of FileModel) From {fm}, False)

        ' One pass of the Idle handler, with no sender or event data, takes up the queued note.
        ServerTools.OnIdle(Nothing, EventArgs.Empty)

        Using solved As New Database(False, True)
            solved.ReadDwgFile(Path.Combine(Path.GetDirectoryName(src), GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, "A.G2", "Floor-A.G2.dwg"), FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            ' The solved copy keeps A and the empty rule and drops B.
            Assert.Equal({"A", ""}, RulesIn(solved))
        End Using
        ' The processed note moves to Complete, which leaves no note in the queue folder itself.
        Assert.Single(Directory.GetFiles(Path.Combine(queue, "Complete"), "garberen.dispatch.note.*.xml"))
        Assert.Empty(Directory.GetFiles(queue, "*.xml"))
        ' The solve index (SQLite, beside garberen.xml) dates the drawing's solve for the set.
        Dim solvedOn = GarbeRenSQL.GetSolveLogDate(Path.Combine(Path.GetDirectoryName(spec), "garberen.s3db"), New SolveItem(ost, fm))
        ' Only the date part is compared, because the logged value also carries the time of the
        ' run.
        Assert.Equal(Date.Today, solvedOn.Date)
        ' The Solve History window lists the run.
        Dim history As New Views.SolveHistory()
        history.RefreshAll()
        Dim run = Assert.Single(history.SolveLogs)
        Assert.Equal("A.G2", run.OptionSet)
        Assert.Empty(run.ErrorMessages)
    End Sub
    <Fact>
    Public Sub AnIdleServerPublishesAQueuedSheetListWithTheProjectDetailsOfTheNote()
        Dim spec = NewProject()
        Dim dir = Path.GetDirectoryName(spec)
        Dim apj = Path.Combine(dir, "Plan.apj")
        ' This is a minimal project file with one detail entry, Client.
        File.WriteAllText(apj, "<Project><Details Name=""General""><Entry Name=""Client"" Value=""Smith""/></Details></Project>")
        Dim sheet = Path.Combine(dir, "Elements", "A1.dwg")
        Using db As New Database(True, True)
            Dim prev = HostApplicationServices.WorkingDatabase
            ' LayoutManager.Current works on the working database, so db is made working while the
            ' Front layout is created, and the previous database is restored before saving.
            HostApplicationServices.WorkingDatabase = db
            LayoutManager.Current.CreateLayout("Front")
            HostApplicationServices.WorkingDatabase = prev
            db.SaveAs(sheet, DwgVersion.Current)
        End Using
        Dim queue = UseQueue(spec)
        ' The folder is created here because the note is written straight into the queue.
        Directory.CreateDirectory(queue)
        ' A publish note as Publish Selected Sheets queues it, with the project's details.
        Dim note As New XElement("GarbeRenDispatchNote", New XAttribute("Source", "GarbeRen"), New XAttribute("JobId", "7"),
            New XAttribute("JobName", "Plan"), New XAttribute("JobType", JobType.PublishAcad.ToString()), New XAttribute("NotifyEmailAddress", ""),
            New XElement("Output", New XElement("Name", "Plan"), New XElement("Location", dir), New XElement("DWF", False), New XElement("DWFx", False), New XElement("PDF", True),
                New XElement("Sheets", New XElement("Sheet", New XAttribute("Title", "A1 Front"), New XAttribute("Layout", "Front"), New XAttribute("DwgName", sheet)))))
        ' This copies the .apj's detail entries into the note as Detail elements.
        PublishTools.AddProjectDetailsToDispatchNote(apj, note)
        Call New XDocument(New XDeclaration("1.0", Nothing, Nothing), note).Save(Path.Combine(queue, "garberen.dispatch.note.7.xml"))
        ' The project's details change before the server takes the job.
        File.WriteAllText(apj, File.ReadAllText(apj).Replace("Smith", "Jones"))
        Dim clientWhilePublishing As String = Nothing
        ' This handler captures the Client value in the .apj at the moment publishing begins.
        Dim seeDetails As EventHandler = Sub(s, e) clientWhilePublishing = XDocument.Load(apj).Descendants("Entry").Single().Attribute("Value").Value
        AddHandler CoreApp.Publisher.AboutToBeginPublishing, seeDetails
        Try
            ServerTools.OnIdle(Nothing, EventArgs.Empty)
        Finally
            ' Removing the handler in Finally means a failed pass leaves no handler on the shared
            ' publisher.
            RemoveHandler CoreApp.Publisher.AboutToBeginPublishing, seeDetails
        End Try

        Dim published = CoreApp.Publisher.Published.Last()
        ' Replacing backslashes lets GetFileName split the name from either separator; the name is
        ' the note's Output Name plus .pdf, since only PDF is set.
        Assert.Equal("Plan.pdf", Path.GetFileName(published.DestinationName.Replace("\", "/")))
        Assert.Equal(SheetType.MultiPdf, published.SheetType)
        Dim entry = Assert.Single(published.GetDsdEntryCollection())
        ' The single DSD entry carries the note's sheet drawing, layout and title.
        Assert.Equal({sheet, "Front", "A1 Front"}, {entry.DwgName, entry.Layout, entry.Title})
        Assert.Equal("Smith", clientWhilePublishing)
        ' After publishing, the .apj holds the changed value again, so the server restores the
        ' details it overwrote.
        Assert.Equal("Jones", XDocument.Load(apj).Descendants("Entry").Single().Attribute("Value").Value)
        ' The finished note is kept under Complete with its original name.
        Assert.True(File.Exists(Path.Combine(queue, "Complete", "garberen.dispatch.note.7.xml")))

        ' A sheet whose drawing is gone fails the next job, which keeps the reason.
        File.Delete(sheet)
        ' The same note is reused with a new job id, and it now names a drawing that no longer
        ' exists.
        note.Attribute("JobId").Value = "8"
        Call New XDocument(New XDeclaration("1.0", Nothing, Nothing), note).Save(Path.Combine(queue, "garberen.dispatch.note.8.xml"))
        ServerTools.OnIdle(Nothing, EventArgs.Empty)
        Dim failed = XDocument.Load(Path.Combine(queue, "Failed", "garberen.dispatch.note.8.xml")).Root
        ' The failed note moves to Failed and carries the reason in FailedMessages.
        Assert.Equal("File not found: " & sheet, failed.Element("FailedMessages").Value)
    End Sub
    <Fact>
    Public Sub ProjectDetailsWithoutAValueTravelThroughThePublishNoteAsEmptyValues()
        Dim spec = NewProject()
        Dim apj = Path.Combine(Path.GetDirectoryName(spec), "Plan.apj")
        ' The Phone entry has no Value attribute at all.
        File.WriteAllText(apj, "<Project><Details Name=""General""><Entry Name=""Client"" Value=""Smith""/><Entry Name=""Phone""/></Details></Project>")
        Dim note As New XElement("GarbeRenDispatchNote")
        PublishTools.AddProjectDetailsToDispatchNote(apj, note)
        ' A missing value becomes an empty Value in the note rather than a missing attribute.
        Assert.Equal({"Client=Smith", "Phone="}, note.Descendants("Detail").Select(Function(d) d.Attribute("Name").Value & "=" & d.Attribute("Value").Value))

        ' The server writes the note's details into the project for the publish, then restores them.
        note.Descendants("Detail").Last().Attribute("Value").Remove()
        ' PrepareProjectDetails writes the note's details into the .apj and returns what it
        ' replaced as a pair, which RestoreProjectDetails takes back.
        Dim backup = PublishTools.PrepareProjectDetails(apj, New XDocument(note))
        ' The note's Phone detail has lost its Value, yet the project still gets an empty Value
        ' written.
        Assert.Equal({"Smith", ""}, XDocument.Load(apj).Descendants("Entry").Select(Function(e) e.Attribute("Value").Value))
        PublishTools.RestoreProjectDetails(apj, backup.Item1, backup.Item2)
        ' Restoring returns Phone to having no Value attribute, not an empty one.
        Assert.Null(XDocument.Load(apj).Descendants("Entry").Last().Attribute("Value"))
    End Sub
End Class
