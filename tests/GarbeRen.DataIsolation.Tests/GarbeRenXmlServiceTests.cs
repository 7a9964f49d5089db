/*
 * Exercises the project-file service on a real file in its own temp folder. The tests cover
 * seeding a new file, checking or adding root sections, the backup copy taken on each save, the
 * project-file switch that turns backups off, and how read errors surface. Each test builds its
 * own Project, so no files or backups are shared between tests.
 */
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using GarbeRen.DataIsolation.DAOs;
using Xunit;

public class GarbeRenXmlServiceTests
{
    [Fact]
    public void NewFileIsSeededAndSectionsAreCheckedOrAdded()
    {
        using var p = new Project();
        p.Service.CreateNewFileIfDontExist(p.Xml);
        var root = XDocument.Load(p.Xml).Root;
        Assert.Equal("GarbeRen", root.Name.LocalName);
        // A new file holds the GarbeRen root with these four sections in this order. The
        // comparison is by sequence, so changing the seed order fails the test.
        Assert.Equal(new[] { "SolveRoutines", "OptGroups", "OptSets", "UserSelections" },
            root.Elements().Select(e => e.Name.LocalName));

        // An existing file is never overwritten.
        p.Service.SaveRootAttribute(p.Xml, "Marker", "1");
        p.Service.CreateNewFileIfDontExist(p.Xml);
        Assert.Equal("1", p.Service.GetRootAttribute(p.Xml, "Marker"));

        // Without create the check only reads. The assertion after the false result proves that
        // the absent section was not added.
        Assert.True(p.Service.ValRootElem(p.Xml, "OptGroups"));
        Assert.False(p.Service.ValRootElem(p.Xml, "Drawings"));
        Assert.Null(XDocument.Load(p.Xml).Root.Element("Drawings"));
        // With create set to true, the absent section is written and the call reports true.
        Assert.True(p.Service.ValRootElem(p.Xml, "Drawings", create: true));
        Assert.NotNull(XDocument.Load(p.Xml).Root.Element("Drawings"));
        // A file that does not exist is not created by the check, which reports false instead.
        Assert.False(p.Service.ValRootElem(Path.Combine(p.Dir, "missing.xml"), "OptGroups", create: true));
    }

    [Fact]
    public void NewFileSeedsTheLabelDistancesWhereTheyAreRead()
    {
        using var p = new Project();
        p.Service.CreateNewFileIfDontExist(p.Xml);
        var ps = new ProjectSettingsDao(p.Xml, p.Service).GetProjectSettings();
        Assert.Equal(3.0, ps.CenterLabelMaxObjectExtents);
        Assert.Equal(10.0, ps.GroupLabelsMaxObjectDistance);
    }

    [Fact]
    public void SavingKeepsTheTenNewestBackups()
    {
        using var p = new Project();
        p.Service.CreateNewFileIfDontExist(p.Xml);
        // Thirteen saves, each preceded by a backup copy, must leave only ten backups, so the
        // oldest copies are pruned.
        for (int i = 0; i < 13; i++)
        {
            p.Service.SaveRootAttribute(p.Xml, "Count", i.ToString());
            // The short pause keeps consecutive saves apart in time, because the newest backup is
            // picked below by ordering file names.
            System.Threading.Thread.Sleep(5);
        }
        var backups = new DirectoryInfo(Path.Combine(p.Dir, "backup")).GetFiles();
        Assert.Equal(10, backups.Length);
        // The copy is taken before the save, so the newest backup holds the previous contents.
        var newest = backups.OrderBy(f => f.Name).Last();
        // Worked case: the saves write Count 0 to 12, and the copy taken before the save of 12
        // still holds 11, so the newest backup reads 11.
        Assert.Equal("11", (string)XDocument.Load(newest.FullName).Root.Attribute("Count"));
    }

    [Fact]
    public void BackupsCanBeTurnedOffInTheProjectFile()
    {
        using var p = new Project();
        // The switch is a project attribute written through the docs-attribute DAO. Once it is
        // true, a later save creates no backup folder at all.
        new AutodeskDocsAttributeDao(p.Xml, p.Service).SaveAutodeskDocsAttributeValue("DisableBackupGarberenXML", "true");
        p.Service.SaveRootAttribute(p.Xml, "Count", "1");
        Assert.False(Directory.Exists(Path.Combine(p.Dir, "backup")));
    }

    [Fact]
    public void ReadErrorsNameTheFile()
    {
        using var p = new Project();
        // An unclosed root element makes the file unreadable XML.
        File.WriteAllText(p.Xml, "<GarbeRen>");
        var ex = Assert.Throws<XmlException>(() => p.Service.GetXdoc(p.Xml));
        Assert.Contains(p.Xml, ex.Message);
        // On an unreadable file, ValRootElem reports false even with create, and GetRootAttribute
        // falls back to a blank value instead of throwing.
        Assert.False(p.Service.ValRootElem(p.Xml, "OptGroups", create: true));
        Assert.Equal("", p.Service.GetRootAttribute(p.Xml, "Any"));
    }
}
