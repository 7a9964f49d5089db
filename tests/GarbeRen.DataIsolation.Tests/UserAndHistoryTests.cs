/*
 * Covers per-user data and solve history. A user file stores selections, sets, packages, settings
 * and file lists for each user. An XML solve history is appended to and purged. A SQLite file
 * (garberen.s3db) holds solve-log dates and the solve index. The user and log DAOs resolve codes
 * through the Project's option DAOs, so codes saved bare come back as full DTOs and unknown ones
 * drop out.
 */
using System;
using System.IO;
using System.Linq;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.DTOs;
using Xunit;

public class UserAndHistoryTests
{
    [Fact]
    public void UserFileKeepsSelectionsPerUser()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA");
        var opg = new OptPackageGroupDto { Sort = "1", Name = "Kitchens" };
        p.PackageGroups.AddOptPackageGroup(opg);
        p.Packages.AddOptPackage(new OptPackageDto("Deluxe", "", false, opg));
        // The user file is named after the current OS user and sits beside the project file.
        var userFile = Path.Combine(p.Dir, "garberen-" + Environment.UserName + ".xml");
        var user = new UserDataDao(userFile, p.Sels, p.Packages, p.Service);

        Assert.Empty(user.GetUserOptSels());
        Assert.False(user.GetUserMirrorSel());
        // GONE matches no option, so only ELA reads back.
        user.SaveUserOptSels(new[] { new OptSelDto("ELA"), new OptSelDto("GONE") });
        user.SaveUserOptSetSels(new[] { new OptSetDto("A.B", "") });
        user.SaveUserOptPacks(new[] { new OptPackageDto { Name = "Deluxe" } });
        user.SaveUserSolveSetting("ColorOptSel", "True");
        // Mirror is set true here and false later, checking that the last write wins.
        user.SaveUserMirrorSel(true);
        user.SaveUserFileSels(new[] { "a.dwg", "b.dwg" });
        user.SaveUserMirrorSel(false);

        // Codes are resolved against garberen.xml beside the user file; unknown ones are dropped.
        Assert.Equal("ELA name", user.GetUserOptSels().Single().Name);
        Assert.Equal("A.B", user.GetUserOptSetSels().Single().Code);
        // Nothing was saved as QC sets, so they read empty.
        Assert.Empty(user.GetUserQcOptSetSels());
        Assert.Equal("Kitchens", user.GetUserOptPacks().Single().OptPackageGroup.Name);
        Assert.True(user.GetUserSolveSetting("ColorOptSel"));
        // A setting that was never saved reads as false.
        Assert.False(user.GetUserSolveSetting("HideOptLys"));
        Assert.False(user.GetUserMirrorSel());
        Assert.Equal(new[] { "a.dwg", "b.dwg" }, user.GetUserFileSels());
        // Every save went into one User element rather than adding one per call.
        Assert.Single(p.Service.GetXdoc(userFile).Root.Element("UserSelections").Elements("User"));
    }

    [Fact]
    public void SolveHistoryIsAppendedAndPurged()
    {
        using var p = new Project();
        var dao = new SolveHistoryRevitDao(Path.Combine(p.Dir, "SolveHistory.xml"), p.Service);
        // Worked case: Elapsed of 90 seconds is read back as SolveTime 1.5, that is, in minutes.
        var log = new SolveLogRevitDto("3")
        {
            User = "u", ProjectFileName = "a.rvt", SolvedFilePath = "s.rvt", StartTime = DateTime.Now.AddMinutes(-2),
            Elapsed = TimeSpan.FromSeconds(90), Mirror = true, OptionSet = "A.B"
        };
        // Selections added as ELB then ELA are read back as ELA then ELB.
        log.SelectedOptions.Add(new OptSelDto("ELB"));
        log.SelectedOptions.Add(new OptSelDto("ELA"));
        log.RevitFailureMessages.Add(new FailureMessageModelDto { Severity = "Warning", DefaultResolution = "", Description = "bad\u0001", FailingElementIds = { 12 } });
        log.GarbeRenFailureMessages.Add(new FailureMessageDto { Message = "m", StackTrace = "st" });
        // The same log object is written twice, and each call appends a new entry rather than
        // replacing the first.
        dao.UpdateSolveHistory(log);
        log.Failed = true;
        // A null option set reads back as null, not as an empty value.
        log.OptionSet = null;
        dao.UpdateSolveHistory(log);

        var logs = dao.GetSolveLogs();
        Assert.Equal(2, logs.Count);
        var first = logs[0];
        Assert.Equal(("3", "a.rvt", 1.5, true, "A.B"), (first.SolveType, first.ProjectFileName, first.SolveTime, first.Mirror, first.OptionSet));
        Assert.Equal(new[] { "ELA", "ELB" }, first.SelectedOptions.Select(o => o.Code));
        Assert.Equal("bad", first.RevitFailureMessages.Single().Description);
        Assert.Equal(12L, first.RevitFailureMessages.Single().FailingElementIds.Single());
        Assert.Equal("st", first.GarbeRenFailureMessages.Single().StackTrace);
        Assert.True(logs[1].Failed);
        Assert.Null(logs[1].OptionSet);

        dao.PurgeSolveHistory(new[] { logs[1] });
        Assert.True(dao.GetSolveLogs().Single().Failed);
    }

    [Fact]
    public void SolveHistoryKeepsARunWithoutProjectFile()
    {
        using var p = new Project();
        var dao = new SolveHistoryRevitDao(Path.Combine(p.Dir, "SolveHistory.xml"), p.Service);
        // A run with no project file name is still recorded and reads back with a null name.
        dao.UpdateSolveHistory(new SolveLogRevitDto("3") { User = "u", StartTime = DateTime.Now.AddMinutes(-1) });
        Assert.Null(dao.GetSolveLogs().Single().ProjectFileName);
    }

    [Fact]
    public void SolveLogAndIndexLiveInSqlite()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA");
        var set = new OptSetDto("A", "Set A") { Description = "" };
        set.OptSels.Add(new OptSelDto("ELA"));
        p.Sets.AddOptSet(set);
        // The log store takes the set DAO, which it uses to resolve set codes against the project
        // file.
        var dao = new SolveLogItemDao(Path.Combine(p.Dir, "garberen.s3db"), p.Sets);
        var plan = new FileModelDto { FilePath = Path.Combine(p.Dir, "plans", "a.dwg") };

        var item = new SolveItemDto(new OptSetDto("A", ""), plan);
        // An item that was never logged reads DateTime.MinValue.
        Assert.Equal(DateTime.MinValue, dao.GetSolveLogDate(item));
        dao.AddSolveLogItem(item);
        // Codes a and A name the same set, so this logs the same item a second time.
        dao.AddSolveLogItem(new SolveItemDto(new OptSetDto("a", ""), plan));
        Assert.True(DateTime.Now - dao.GetSolveLogDate(item) < TimeSpan.FromMinutes(1));
        Assert.Equal(DateTime.MinValue, dao.GetSolveLogDate(new SolveItemDto(new OptSetDto("B", ""), plan)));

        // Saving replaces the whole index. GONE is kept but marked invalid because no set has that
        // code, while A resolves to Set A.
        dao.SaveSolveIndex(new[] { item, new SolveItemDto(new OptSetDto("GONE", ""), plan) });
        var index = dao.GetSolveIndex();
        Assert.Equal(2, index.Count);
        Assert.Equal(("Set A", true), (index[0].OptSet.Name, index[0].IsValid));
        Assert.Equal(("GONE", false), (index[1].OptSet.Code, index[1].IsValid));
        // Stored paths may use backslashes, so they are converted to the local separator before
        // the comparison.
        Assert.Equal(plan.FilePath, Path.GetFullPath(index[0].SourceFile.FilePath.Replace('\\', Path.DirectorySeparatorChar)));
        // An empty list clears the index.
        dao.SaveSolveIndex(new SolveItemDto[0]);
        Assert.Empty(dao.GetSolveIndex());
    }
}
