/*
 * Writes dispatch notes and lot job files to XML, then reads them back through DispatchNoteDao,
 * SolveLotDao and LotJobSummaryDao. Each test makes a Project in a using declaration, so it is
 * disposed when the test ends, and uses its Dir, Xml, Sets and Sels. A DispatchNoteDto is written
 * by one of the Create methods and read back by GetDispatchNote. The bool passed to
 * GetDispatchNote decides whether solve items are built through the option-set lookup that was
 * given to the DAO.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.DTOs;
using Xunit;
using static GarbeRen.DataIsolation.Enums;

public class DispatchAndJobTests
{
    /// <summary>
    /// Builds a lot note whose JobFile is the path passed in and whose PullLocation is the project
    /// folder; Source is not set here.
    /// </summary>
    static DispatchNoteDto LotNote(Project p, string jobFile) => new DispatchNoteDto
    {
        JobId = "42", JobName = "Lot 12", JobNumber = "J-12", JobType = JobType.Lot, JobPriority = JobPriority.High,
        JobFile = new FileInfo(jobFile), CloudModel = true, NotifyEmailAddress = "a@b.c", PullLocation = p.Dir, CreatedBy = "me"
    };

    [Fact]
    public void LotNoteIsQueuedFailedAndRead()
    {
        using var p = new Project();
        var jobFile = Path.Combine(p.Dir, "job.xml");
        File.WriteAllText(jobFile, "<GarbeRenJob/>");
        // A null lookup is enough here, because no test reads solve items through this DAO.
        var dao = new DispatchNoteDao(Path.Combine(p.Dir, "garberen.dispatch.note.42.xml"), null);
        dao.CreateLotDispatchNote(LotNote(p, jobFile));
        // Both failures are kept: NumFailed reads 2, and the messages come back in the order they
        // were added.
        dao.FailJob("first");
        dao.FailJob("second");

        var dn = dao.GetDispatchNote(false);
        // Source reads back as GarbeRen although LotNote never sets it.
        Assert.Equal(("42", "Lot 12", JobType.Lot, JobPriority.High, JobSource.GarbeRen), (dn.JobId, dn.JobName, dn.JobType, dn.JobPriority, dn.Source));
        Assert.Equal((jobFile, true, "me"), (dn.JobFile.FullName, dn.CloudModel, dn.CreatedBy));
        Assert.Equal(2, dn.NumFailed);
        Assert.Equal(new[] { "first", "second" }, dn.FailureMessages.Select(m => m.Message));

        // A lot note whose job file is gone is not a job.
        File.Delete(jobFile);
        // When the job file no longer exists, the whole note reads as null rather than as a note
        // with a missing file.
        Assert.Null(dao.GetDispatchNote(false));
    }

    [Fact]
    public void MasterSetNoteLooksUpItsOptionSets()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA");
        var set = new OptSetDto("A", "Set A") { Description = "" };
        set.OptSels.Add(new OptSelDto("ELA"));
        p.Sets.AddOptSet(set);
        // The lookup loads the project XML from the given path and asks Sets for the option set
        // that matches the one in the note.
        var dao = new DispatchNoteDao(Path.Combine(p.Dir, "note.xml"), (xml, ost) => p.Sets.GetOptSet(p.Service.GetXdoc(xml), ost));
        dao.CreateMasterSetDispatchNote(new DispatchNoteDto
        {
            JobId = "7", JobName = "Master", JobType = JobType.MasterSet, JobPriority = JobPriority.Low, MirrorPlan = true,
            GarbeRenFile = new FileInfo(p.Xml), Source = JobSource.GarbeRen,
            SolveItems = { new SolveItemDto(new OptSetDto("M-A", ""), new FileModelDto { FilePath = "a.dwg" }) }
        });

        // With false the lookup is skipped and there are no solve items.
        Assert.Empty(dao.GetDispatchNote(false).SolveItems);
        var si = dao.GetDispatchNote(true).SolveItems.Single();
        // The item keeps its own code, M-A, but takes its name and selections from Set A through
        // the lookup.
        Assert.Equal(("M-A", "Set A", "ELA", "a.dwg"), (si.OptSet.Code, si.OptSet.Name, si.OptSet.OptSels.Single().Code, si.SourceFile.FilePath));
    }

    [Fact]
    public void RevitAndMultifamilyNotesRoundTrip()
    {
        using var p = new Project();
        var revit = new DispatchNoteDao(Path.Combine(p.Dir, "revit.xml"), null);
        // CreateDispatchNote only builds the note; SaveDispatchNote writes it to the file.
        revit.SaveDispatchNote(revit.CreateDispatchNote(new DispatchNoteDto
        {
            IsRevitJob = true, JobId = "1", JobName = "A", JobType = JobType.QcMasterSet, GarbeRenFile = new FileInfo(p.Xml), CreatedBy = "me", ExportPDF = true,
            ProjectFiles = new List<RevitProjectFileDto> { new RevitProjectFileDto("1", "a.rvt", "a-s.rvt", "", false, "g") { IsCloudModel = true } },
            ExportViews = new List<ExportViewDto> { new ExportViewDto { SourceViewName = "Level 1" } }
        }));
        var dn = revit.GetDispatchNote(true);
        Assert.Equal((JobType.QcMasterSet, true, true), (dn.JobType, dn.IsRevitJob, dn.ExportPDF));
        // A Revit note gives no solve items, even when they are asked for.
        Assert.Empty(dn.SolveItems);
        Assert.Equal(("a-s.rvt", true), (revit.GetSelProjectFiles().Single().SolvedFileName, revit.GetSelProjectFiles().Single().IsCloudModel));
        // BuildExportViews stamps the code it is given onto each view.
        Assert.Equal(("Level 1", "A"), (revit.BuildExportViews("A").Single().SourceViewName, revit.BuildExportViews("A").Single().OptSetCode));

        var mf = new DispatchNoteDao(Path.Combine(p.Dir, "mf.xml"), null);
        var unit = new MultifamilyUnitDto { UnitNumber = 3, FrontBackUnitOffset = "1.5", IsMirrorProject = true, SelectedOptGroups = { "EL" },
            SelectedOptSels = { new MultifamilyOptSelDto { Code = "ELA", Name = "A" }, new MultifamilyOptSelDto { Code = "" } } };
        mf.CreateMultifamilyDispatchNote(new DispatchNoteDto { JobId = "2", JobType = JobType.Multifamily, MultifamilyUnits = new List<MultifamilyUnitDto> { unit }, IsPDF = true });
        var read = mf.GetDispatchNote(false);
        Assert.True(read.IsPDF);
        var u = read.MultifamilyUnits.Single();
        Assert.Equal((3, "1.5", true, "EL", "ELA"), (u.UnitNumber, u.FrontBackUnitOffset, u.IsMirrorProject, u.SelectedOptGroups.Single(), u.SelectedOptSels.Single().Code));
    }

    [Fact]
    public void RevitNoteKeepsAProjectFileMarkedNotToBeMirrored()
    {
        using var p = new Project();
        var revit = new DispatchNoteDao(Path.Combine(p.Dir, "revit.xml"), null);
        revit.SaveDispatchNote(revit.CreateDispatchNote(new DispatchNoteDto
        {
            IsRevitJob = true, JobId = "1", JobName = "A", GarbeRenFile = new FileInfo(p.Xml), CreatedBy = "me",
            ProjectFiles = new List<RevitProjectFileDto> { new RevitProjectFileDto("1", "a.rvt", "a-s.rvt", "", true, "g") }
        }));
        // The fifth constructor argument, true, is read back as DontMirror.
        Assert.True(revit.GetSelProjectFiles().Single().DontMirror);
    }

    [Fact]
    public void PipelineJobFileIsReadAsALotJob()
    {
        using var p = new Project();
        var options = Path.Combine(p.Dir, "42.txt");
        // " Mirror " keeps its spaces in Options, yet it is still read as Mirror = true.
        File.WriteAllLines(options, new[] { "ELA", " Mirror " });
        var details = Path.Combine(p.Dir, "42.info");
        // "Lot=12=A" is split at the first '=', giving Lot and 12=A; "Note" has no '=', so its
        // value is empty.
        File.WriteAllLines(details, new[] { "Lot=12=A", "Note" });
        var jobFile = Path.Combine(p.Dir, "42.xml");
        var dn = LotNote(p, jobFile);
        dn.JobOptionsFile = new FileInfo(options);
        dn.JobDetailsFile = new FileInfo(details);
        // The job file is written at the same path as the note's JobFile, with "GarbeRenJob" as
        // its root element.
        new DispatchNoteDao(jobFile, null).CreateJobFile(dn, "GarbeRenJob");

        var job = new SolveLotDao(jobFile).GetJob(false);
        Assert.Equal(("42", "Lot 12", "Lot", true, true, false), (job.JobId, job.JobName, job.JobType, job.CloudModel, job.Mirror, job.CollectDetails));
        Assert.Equal(new[] { "ELA", " Mirror " }, job.Options);
        var entries = job.ProjectDetailsFiles.Single().ProjectDetails.Single().Entries;
        Assert.Equal(new[] { ("Lot", "12=A"), ("Note", "") }, entries.Select(e => (e.Name, e.Value)));
    }

    [Fact]
    public void LotJobIsWrittenReadAndSummarised()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA");
        var jobFile = Path.Combine(p.Dir, "job.xml");
        var lot = new SolveLotDto
        {
            JobId = "42", JobName = "Lot 12", JobNumber = "J-12", JobType = "Lot", IsRevitProject = true, CloudModel = true,
            OutputName = "Out", OutputLocation = "", OutputDWF = "False", OutputDWFx = "False", OutputPDF = "True",
            GarbeRenFile = p.Xml, Options = { "ELA", "GONE" },
            ProjectDetailsFiles = { new ProjectDetailsFileDto { FileName = "a.rvt", ProjectDetails = { new ProjectDetailsCategoryDto { Name = "Site",
                Entries = { new ProjectDetailsEntryDto { Name = "Lot", Value = "12" }, new ProjectDetailsEntryDto { Name = "Blank" } } } } } }
        };
        new SolveLotDao(jobFile).CreateJobXml(lot);

        var job = new SolveLotDao(jobFile).GetJob(true);
        Assert.Equal(("42", true, "True"), (job.JobId, job.CloudModel, job.OutputPDF));
        Assert.True(File.Exists(job.GarbeRenFile));
        // The Blank entry has no Value and reads back as an empty string.
        Assert.Equal(new[] { "12", "" }, job.ProjectDetailsFiles.Single().ProjectDetails.Single().Entries.Select(e => e.Value));

        var dn = LotNote(p, jobFile);
        dn.IsRevitJob = true;
        dn.JobDirectory = new DirectoryInfo(p.Dir);
        // The empty OutputLocation becomes the job directory, and the text "True"/"False" becomes
        // booleans.
        var summary = new LotJobSummaryDao(p.Xml, p.Sels.GetOptSel).GetLotJobSummary(dn);
        Assert.Equal(("Out", p.Dir, true, false), (summary.OutputName, summary.OutputLocation, summary.OutputPDF, summary.OutputDWF));
        Assert.Equal("ELA name", summary.SelectedOptions.Single().Name);
        var file = summary.ProjectDetailsSummary.Single();
        // Only the Lot entry reaches the summary; Blank, with no value, is left out.
        Assert.Equal(("a.rvt", "Lot"), (file.FileName, file.ProjectDetails.Single().Entries.Single().Name));
    }

    [Fact]
    public void LotJobSummaryBuiltFromThePathAloneLooksUpItsOptions()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA");
        var jobFile = Path.Combine(p.Dir, "job.xml");
        File.WriteAllText(jobFile, "<GarbeRenJob><Options><OptSel>ELA</OptSel></Options></GarbeRenJob>");
        var dn = LotNote(p, jobFile);
        dn.JobDirectory = new DirectoryInfo(p.Dir);
        // Without a lookup delegate, the DAO still finds the option name from the project file
        // alone.
        Assert.Equal("ELA name", new LotJobSummaryDao(p.Xml).GetLotJobSummary(dn).SelectedOptions.Single().Name);
    }
}
