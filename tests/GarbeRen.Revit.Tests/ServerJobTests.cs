/*
 * Drives the remote solve path through a temporary dispatch queue folder. Each test first writes
 * dispatch notes or claimed session files into the queue. It then runs the server-side code:
 * DispatchTools, the job strategy, IdleSolveHandler or the server panel. Finally it checks what
 * was read, moved or kept. The fixture registers its ExtApp as the static instance, so the Server
 * and ServerPanel assigned here are the ones the handler sees, and they must be set before Execute
 * runs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit;
using Xunit;

/// <summary>
/// The remote solve server: a note that the option-set solve writes to the dispatch
/// queue, taken as IdleSolveHandler takes it and read back by the job's strategy.
/// </summary>
public class ServerJobTests
{
    [Fact]
    public void AnOptionSetNoteFromTheQueueGivesTheSolveItsSetFilesAndSelections()
    {
        var f = new SolveFixture();
        // The first option group of the fixture's spec is EXT, so the set's selection carries that
        // group and it shows up in the flattened selections below.
        var ext = GarbeRenXml.GetOptGroups(f.Spec)[0];
        var ost = new OptSet("A1", "Brick");
        ost.OptSels.Add(new OptSel("A", "Brick", "", "A", false, ext));
        // The set is written into garberen.xml before the note is read, so reading the note back
        // can resolve a set with code A1.
        GarbeRenXml.AddOptSet(f.Spec, ost);
        var queue = Directory.CreateDirectory(Path.Combine(f.Dir, "Queue"));
        // The note is saved directly in the queue folder, the same folder GetNextDispatchNote is
        // later asked to search.
        var note = DispatchNoteDaoFactory.Create(Path.Combine(queue.FullName, "garberen.dispatch.note.1.xml"), null);
        note.SaveDispatchNote(note.CreateDispatchNote(new DispatchNoteDto
        {
            IsRevitJob = true, Source = Enums.JobSource.GarbeRen, JobId = "1", JobName = "A1",
            JobType = Enums.JobType.MasterSet, JobPriority = Enums.JobPriority.Normal, MirrorPlan = true,
            GarbeRenFile = new FileInfo(f.Spec), CreatedBy = "u",
            ProjectFiles = new List<RevitProjectFileDto> { new RevitProjectFileDto { FileName = "House", SolvedFileName = "", Rule = "", SolveOrder = "1", ProjectId = "", FolderId = "", RevitProjectGuid = "", RevitModelGuid = "" } },
            ExportViews = new List<ExportViewDto> { new ExportViewDto { SourceViewName = "Level 1" } }
        }));

        // The next note is picked with no global priority, and the session folder is looked up the
        // same way StopServer's test does.
        var dn = DispatchTools.GetNextDispatchNote(ServerType.Revit, queue, GlobalPriority.No_priority);
        var session = DispatchTools.GetServerSessionDispatchDir(queue, true);
        // A freshly queued note has no failure record in the session folder, so the job goes on to
        // build its context.
        Assert.False(IdleSolveGuard.IsDispatchJobFailed(dn, session));
        // InitializeSolveContext turns the note into the solve context: the option set, the
        // project files, the export views and the flattened option selections.
        var ctx = new IdlingMasterSetSolveJobStrategy(f.UiApp, f.Doc).InitializeSolveContext(dn);

        Assert.Equal("A1", ctx.Ost.Code);
        // Without a solved name the project file is solved under its own name.
        Assert.Equal("House", Assert.Single(ctx.SelProjectFiles).SolvedFileName);
        Assert.Equal("Level 1", Assert.Single(ctx.ExportViews).SourceViewName);
        // The set's options with their group, then ALWAYS, and MIRROR for a mirrored job.
        Assert.Equal(new[] { "A", "EXT", "ALWAYS", "MIRROR" }, ctx.OptSels.Select(o => o.Code));
    }

    [Fact]
    public void OnAFreshInstallTheServerTakesAnOptionSetNoteAndSolvesIt()
    {
        var f = new SolveFixture();
        // Activating the document gives the handler an active project on this idle pass.
        f.UiApp.Activate(f.Doc);
        var ost = new OptSet("A1", "Brick");
        ost.OptSels.Add(new OptSel("A", "Brick", "", "A", false, GarbeRenXml.GetOptGroups(f.Spec)[0]));
        GarbeRenXml.AddOptSet(f.Spec, ost);
        var queue = Directory.CreateDirectory(Path.Combine(f.Dir, "Queue"));
        var note = DispatchNoteDaoFactory.Create(Path.Combine(queue.FullName, "garberen.dispatch.note.1.xml"), null);
        note.SaveDispatchNote(note.CreateDispatchNote(new DispatchNoteDto
        {
            IsRevitJob = true, Source = Enums.JobSource.GarbeRen, JobId = "1", JobName = "A1", JobType = Enums.JobType.MasterSet,
            JobPriority = Enums.JobPriority.Normal, GarbeRenFile = new FileInfo(f.Spec), CreatedBy = "u",
            ProjectFiles = new List<RevitProjectFileDto>(), ExportViews = new List<ExportViewDto>()
        }));
        // The user sets only the queue folder and starts the server.
        SettingTools.SaveAppSetting("DispatchQueueFolder", queue.FullName);
        // Server and panel are assigned on the registered ExtApp, which is what IdleSolveHandler
        // reads when it runs.
        f.App.Server = Server.Create(queue, ServerType.Revit);
        f.App.ServerPanel = new GarbeRen.Revit.Views.ServerPanel();

        // A single Execute is enough for the note to reach the Complete folder, so claiming,
        // solving and filing happen in one pass.
        new IdleSolveHandler().Execute(f.UiApp);

        Assert.True(File.Exists(Path.Combine(queue.FullName, "Complete", "garberen.dispatch.note.1.xml")));
    }

    [Fact]
    public void AServerStartedByHandStopsWhenTheLastProjectCloses()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);
        // AutoStartRemote set to False marks the server as one started by hand.
        SettingTools.SaveAppSetting("AutoStartRemote", "False");
        f.App.Server = Server.Create(Directory.CreateDirectory(Path.Combine(f.Dir, "Queue")), ServerType.Revit);
        f.App.ServerPanel = new GarbeRen.Revit.Views.ServerPanel { IsOn = true };
        // Closing without saving leaves no open project for the next idle pass.
        f.Doc.Close(false);

        new IdleSolveHandler().Execute(f.UiApp);

        // The handler clears the server and switches the panel off in the same pass.
        Assert.Null(f.App.Server);
        Assert.False(f.App.ServerPanel.IsOn);
    }

    [Fact]
    public void StoppingTheServerKeepsAClaimedJobThatCannotGoBackToTheQueue()
    {
        var f = new SolveFixture();
        var queue = Directory.CreateDirectory(Path.Combine(f.Dir, "Queue"));
        var session = DispatchTools.GetServerSessionDispatchDir(queue, true);
        // The session folder holds the note this server has claimed.
        File.WriteAllText(Path.Combine(session.FullName, "garberen.dispatch.note.1.xml"), "claimed");
        // A note of the same name already waits in the queue, so the claimed one can't be moved back.
        File.WriteAllText(Path.Combine(queue.FullName, "garberen.dispatch.note.1.xml"), "queued");
        // The panel gets its handler and external event before StopServer is called.
        var panel = new GarbeRen.Revit.Views.ServerPanel { DispatchQueue = queue.FullName };
        panel.m_Handler = new ServerPanelHandler();
        panel.m_ExEvent = Autodesk.Revit.UI.ExternalEvent.Create(panel.m_Handler);

        panel.StopServer();

        // Moving the claimed note back would collide with the queued one, so it stays in the
        // session folder with its content unchanged.
        Assert.Equal("claimed", File.ReadAllText(Path.Combine(session.FullName, "garberen.dispatch.note.1.xml")));
    }
}
