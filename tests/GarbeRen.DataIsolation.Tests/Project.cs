/*
 * Each instance gets its own folder under the temp directory unless a folder is passed in. It
 * points every DAO at garberen.xml in that folder and shares one service among them. Dispose
 * deletes the folder and ignores IO errors.
 */
using System;
using System.IO;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;

/// <summary>
/// A project folder in the temp directory with the DAO set wired as the Revit add-in's
/// GarbeRenXmlStateService wires it.
/// </summary>
public sealed class Project : IDisposable
{
    public readonly string Dir, Xml;
    /// <summary>
    /// The settings test reads these two numbers back as the seeded label distances 3.0 and 10.0.
    /// </summary>
    public readonly GarbeRenXmlService Service = new GarbeRenXmlService(3.0, 10.0);
    public readonly OptionLinkDao Links;
    public readonly OptGroupDao Groups;
    public readonly OptSelDao Sels;
    public readonly OptSetDao Sets;
    public readonly OptPackageDao Packages;
    public readonly OptPackageGroupDao PackageGroups;
    public readonly OptRuleDao Rules;

    public Project(string dir = null)
    {
        Dir = dir ?? Path.Combine(Path.GetTempPath(), "grtest-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Dir);
        Xml = Path.Combine(Dir, "garberen.xml");
        // Order matters: each DAO takes the ones built before it, with links first, then groups,
        // then selections.
        Links = new OptionLinkDao(Xml, Service);
        Groups = new OptGroupDao(Xml, Links, Service);
        Sels = new OptSelDao(Xml, Links, Groups, Service);
        Sets = new OptSetDao(Xml, Sels, Service);
        Packages = new OptPackageDao(Xml, Sels, Service);
        PackageGroups = new OptPackageGroupDao(Xml, Sels, Service);
        Rules = new OptRuleDao(Xml, Sels, Groups, Service);
    }

    /// <summary>Adds a group with the given option codes (name = code + " name", abbr = lower code).</summary>
    public OptGroupDto AddGroup(string code, string sort, params string[] optCodes)
    {
        // The group's name is the code + " group", which the name lookups in the tests rely on.
        var og = new OptGroupDto(sort, code + " group", "", false, false) { Code = code };
        Groups.AddOptGroup(og);
        foreach (var c in optCodes)
            Sels.AddOptSel(new OptSelDto(c, c + " name", "", c.ToLower(), false, og));
        return og;
    }

    public void Dispose()
    {
        // A file still held open makes the delete throw IOException. Swallowing it leaves the
        // folder behind rather than failing the test.
        try { Directory.Delete(Dir, true); } catch (IOException) { }
    }
}
