/*
 * Checks the option DAOs against one project file: groups and their selections, option sets,
 * bulk-set lookups, package groups with colours and defaults, links to shared option files, rule
 * parsing, and file options. The DAOs come from Project, which builds them over the same path and
 * service, so what one DAO writes is resolved by the others. The lower-case queries show that
 * lookups by code or name are expected to ignore case.
 */
using System.IO;
using System.Linq;
using System.Windows.Media;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.DTOs;
using Xunit;

public class OptionDaoTests
{
    [Fact]
    public void GroupsAndSelectionsAreWrittenAndRead()
    {
        using var p = new Project();
        // AddGroup names each option code + " name" and sets its abbreviation to the lower-case
        // code, and later assertions rely on both.
        var og = p.AddGroup("EL", "2", "ELA", "ELB");
        p.AddGroup("GA", "1", "G2");
        var edited = new OptGroupDto("2", "EL group", "", false, true) { Code = "EL", DefaultSel = new OptSelDto("ELB") };
        // The edit finds the stored group through og and writes the new name and the default
        // selection ELB.
        Assert.True(p.Groups.EditOptGroup(og, edited));

        // Passing ELA as the current selection marks it IsSelected. Groups come back in Sort
        // order, so GA (sort 1) precedes EL (sort 2), even though EL was added first.
        var groups = p.Groups.GetOptGroups(new[] { new OptSelDto("ELA") }, null, true);
        Assert.Equal(new[] { "GA", "EL" }, groups.Select(g => g.Code));
        var el = groups[1];
        Assert.Equal(new[] { "ELA", "ELB" }, el.OptSels.Select(s => s.Code));
        Assert.True(el.OptSels[0].IsSelected);
        Assert.Equal("ELB", el.DefaultSel.Code);

        // Lower-case elb finds ELB, and the selection comes back with its owning group, including
        // code and sort, filled in.
        var os = p.Sels.GetOptSel(p.Xml, new OptSelDto("elb"));
        Assert.Equal("ELB name", os.Name);
        Assert.Equal("EL", os.OptGroup.Code);
        Assert.Equal("2", os.OptGroup.Sort);
        // The lookup goes by Abbr, so G2 is found even though the DTO's code is x.
        Assert.Equal("G2", p.Sels.GetOptSelByAbbr(p.Xml, new OptSelDto("x") { Abbr = "G2" }, false).Code);

        // Matching on the lower-case name alone finds the edited group, and each of its selections
        // points back at that same group instance.
        var byName = p.Groups.GetOptGroup(null, new OptGroupDto("", "el group", "", false, false), false);
        Assert.Same(byName, byName.OptSels[0].OptGroup);

        // Deleting the group also removes its selections from the file.
        Assert.True(p.Groups.DelOptGroup(og));
        Assert.Null(p.Sels.GetOptSel(p.Xml, new OptSelDto("ELA")));
    }

    [Fact]
    public void OptionSetsHoldTheirSelections()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA", "ELB");
        var set = new OptSetDto("A.B", "Set AB") { Description = "d", ForMaterials = false };
        set.OptSels.Add(new OptSelDto("ELA"));
        // GONE belongs to no group, so reading the set back yields only ELA.
        set.OptSels.Add(new OptSelDto("GONE"));
        Assert.True(p.Sets.AddOptSet(set));

        var read = p.Sets.GetOptSets().Single();
        Assert.Equal(("A.B", "Set AB", "d", false), (read.Code, read.Name, read.Description, read.ForMaterials));
        // Selections are resolved against the option groups; unknown codes are dropped.
        Assert.Equal("ELA name", read.OptSels.Single().Name);
        // A.B is found for ELA plus an unknown code but not for ELB plus the same unknown code, so
        // ELA decides the match here.
        Assert.Equal("A.B", p.Sets.GetOptSetBySels(new[] { new OptSelDto("ELA"), new OptSelDto("GONE") }).Code);
        Assert.Null(p.Sets.GetOptSetBySels(new[] { new OptSelDto("ELB"), new OptSelDto("GONE") }));
        // Deletion matches the code without regard to case, and a second delete of the same code
        // reports false.
        Assert.True(p.Sets.DelOptSet(new OptSetDto("a.b", "")));
        Assert.Empty(p.Sets.GetOptSets());
        Assert.False(p.Sets.DelOptSet(new OptSetDto("a.b", "")));
    }

    [Fact]
    public void BulkOptionSetsMissingFromTheProjectAreFound()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA");
        var bulk = new BulkOptionSetDao(p.Xml, p.Service);
        // Reports true while the project file has no set with that code, and the check ignores
        // case.
        Assert.True(bulk.CheckOptionNotExistInProject(new OptSetDto("A", "")));
        p.Sets.AddOptSet(new OptSetDto("A", "Set A") { Description = "" });
        Assert.False(bulk.CheckOptionNotExistInProject(new OptSetDto("a", "")));
        Assert.True(bulk.CheckOptionNotExistInProject(new OptSetDto("B", "")));
    }

    [Fact]
    public void PackagesKeepColoursDefaultsAndSelections()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA", "ELB");
        // The brush is built from an ARGB hex string, and the same instance serves the group and
        // its later edit.
        var red = new SolidColorBrushModelDto { SolidColorBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FFFF0000") };
        var opg = new OptPackageGroupDto { Sort = "1", Name = "Kitchens", Color = red };
        Assert.True(p.PackageGroups.AddOptPackageGroup(opg));
        // An empty colour string leaves the package without a colour of its own, so it takes the
        // group's colour, as the Same assertion shows.
        var pack = new OptPackageDto("Deluxe", "", false, opg);
        pack.OptSels.Add(new OptSelDto("ELB"));
        Assert.True(p.Packages.AddOptPackage(pack));
        // Basic has its own colour and is added after Deluxe, yet it is listed first: packages
        // come back ordered by name.
        Assert.True(p.Packages.AddOptPackage(new OptPackageDto("Basic", "#FF00FF00", false, opg)));
        // The default package is set through an edit after both packages exist.
        Assert.True(p.PackageGroups.EditOptPackageGroup(opg, new OptPackageGroupDto
            { Sort = "1", Name = "Kitchens", RequireSel = true, Color = red, DefaultPackage = pack }));

        var group = p.PackageGroups.GetOptPackageGroups(true).Single();
        Assert.Equal("#FFFF0000", group.Color.SolidColorBrush.Color.ToString());
        Assert.Equal(new[] { "Basic", "Deluxe" }, group.OptPackages.Select(x => x.Name));
        Assert.Equal("#FF00FF00", group.OptPackages[0].Color.SolidColorBrush.Color.ToString());
        // Deluxe has no colour of its own, so it holds the group's colour object itself, not a
        // copy.
        Assert.Same(group.Color, group.OptPackages[1].Color);
        Assert.Equal("Deluxe", group.DefaultPackage.Name);
        Assert.Equal("ELB name", group.OptPackages[1].OptSels.Single().Name);

        // Name lookup ignores case and fills in the owning package group.
        Assert.Equal("Kitchens", p.Packages.GetOptPackageByName(new OptPackageDto { Name = "deluxe" }).OptPackageGroup.Name);
        Assert.Equal("Deluxe", p.Packages.GetOptPackagesContaining(new OptSelDto("ELB")).Single().Name);
    }

    [Fact]
    public void LinkedFilesLendTheirGroupsAndSelections()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA");
        var linkDir = Path.Combine(p.Dir, "shared");
        Directory.CreateDirectory(linkDir);
        using var lib = new Project(linkDir);
        // The library file is created as an option-link file before any groups are added to it.
        lib.Links.CreateNewOptionLinkFile(lib.Xml);
        // The library repeats EL with ELA and adds ELC, while the project's own EL has only ELA.
        // RF exists only in the library.
        lib.AddGroup("EL", "1", "ELA", "ELC");
        lib.AddGroup("RF", "2", "RFA");
        // The link's Rule is ELA, and linked groups and options carry that rule.
        Assert.True(p.Links.AddOptionLink(new OptionLinkDto { FilePath = lib.Xml, Rule = "ELA" }));

        Assert.Equal(lib.Xml, p.Links.GetOptionLinks().Single().FilePath);
        // RFA exists only in the library and is found through the link. With false as the third
        // argument, the link is not searched and the result is null.
        var os = p.Sels.GetOptSel(p.Xml, new OptSelDto("RFA"));
        Assert.Equal("RF", os.OptGroup.Code);
        Assert.Null(p.Sels.GetOptSel(p.Xml, new OptSelDto("RFA"), false));

        var groups = p.Groups.GetOptGroups();
        var el = groups.Single(g => g.Code == "EL");
        // EL stays a local group but merges ELC from the library, and that merged option carries
        // the link's rule.
        Assert.False(el.IsLinked);
        Assert.Equal(new[] { "ELA", "ELC" }, el.OptSels.Select(s => s.Code));
        Assert.Equal("ELA", el.OptSels[1].Rule);
        var rf = groups.Single(g => g.Code == "RF");
        Assert.True(rf.IsLinked);
        Assert.Equal("ELA", rf.Rule);

        // Deletion compares paths without regard to case, so the upper-cased path still removes
        // the link.
        Assert.True(p.Links.DeleteOptionLink(new OptionLinkDto { FilePath = lib.Xml.ToUpper() }));
        Assert.Empty(p.Links.GetOptionLinks());
    }

    [Fact]
    public void RulesAreSplitIntoParts()
    {
        using var p = new Project();
        p.AddGroup("EL", "1", "ELA");
        var xdoc = p.Service.GetXdoc(p.Xml);
        // The input is trimmed and tokenised. Keywords and known option codes come back upper
        // case, and ! becomes NOT. An unknown word such as xyz keeps its case but is still typed
        // OptSel.
        var rule = p.Rules.GetOptRule(xdoc, " ( ela or NOT el ) and ! xyz Always ");
        Assert.Equal(new[] { "(", "ELA", "OR", "NOT", "EL", ")", "AND", "NOT", "xyz", "ALWAYS" },
            rule.Parts.Select(x => x.DisplayText));
        Assert.Equal(new[] { OptRuleType.OpenParen, OptRuleType.OptSel, OptRuleType.Operator, OptRuleType.Negation, OptRuleType.OptSel,
                OptRuleType.CloseParen, OptRuleType.Operator, OptRuleType.Negation, OptRuleType.OptSel, OptRuleType.OptSel },
            rule.Parts.Select(x => x.PartType));
        Assert.Equal("ELA name", rule.Parts[1].OptSel.Name);
        // Joining the parts gives their display forms separated by single spaces.
        Assert.Equal("( ELA OR NOT EL ) AND NOT xyz ALWAYS", p.Rules.GetRuleString(rule.Parts));
        // An empty rule yields no parts.
        Assert.Empty(p.Rules.GetOptRule(xdoc, "").Parts);
    }

    [Fact]
    public void AFileOptionWhoseFirstConditionIsBlankKeepsItsOtherCondition()
    {
        using var p = new Project();
        var dao = new FileOptDao(p.Xml, p.Service);
        string apj = Path.Combine(p.Dir, "Project.apj");
        var porch = new FileModelDto { FilePath = Path.Combine(p.Dir, "Elements", "Porch.dwg") };
        var fo = new FileOptDto { GUID = "g1", FileModel = porch };
        // A blank first condition sits before a real one, and after the save only Front is read
        // back.
        fo.Conditions.Add(new FileOptCondDto { Name = "", Rule = "" });
        fo.Conditions.Add(new FileOptCondDto { Name = "Front", Rule = "A" });

        Assert.True(dao.EditFileOpt(apj, fo));

        Assert.Equal("Front", Assert.Single(dao.GetFileOpt(apj, porch).Conditions).Name);
    }
}
