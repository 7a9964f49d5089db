Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml.Linq
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

''' <summary>
''' garberen.xml written and read through GarbeRenXml: the DAO-backed members (005) and the
''' XDocument ones beside them.
''' </summary>
Public Class GarbeRenXmlTests

    <Fact>
    Public Sub OptionFile_RoundTripsGroupsOptionsAndSets()
        ' Going by the asserts, the spec NewSpec writes has groups EXT and GAR, options A and B
        ' under EXT, G2 and G3 under GAR, and one set, A.G2.
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())

        Dim groups = GarbeRenXml.GetOptGroups(spec)
        Assert.Equal({"EXT", "GAR"}, groups.Select(Function(g) g.Code))
        Assert.Equal({"A", "B"}, groups(0).OptSels.Select(Function(o) o.Code))
        ' Options point back to the very group object that holds them, not to a copy.
        Assert.Same(groups(1), groups(1).OptSels(0).OptGroup)
        Assert.Equal("A", groups(1).Rule)

        ' Options named in the selection list come back selected.
        Dim selected = GarbeRenXml.GetOptGroups(spec, New List(Of OptSel) From {New OptSel("B")})
        Assert.True(selected(0).OptSels(1).IsSelected)
        Assert.False(selected(0).OptSels(0).IsSelected)

        Dim sets = GarbeRenXml.GetOptSets(spec)
        Assert.Equal("A.G2", Assert.Single(sets).Code)
        Assert.Equal({"A", "G2"}, sets(0).OptSels.Select(Function(o) o.Code))
        ' The set can be found again from its list of options.
        Assert.Equal("A.G2", GarbeRenXml.GetOptSetBySels(spec, sets(0).OptSels.ToList()).Code)
        Assert.Equal(4, GarbeRenXml.GetOptSels(spec).Count)
        ' The lookup by code ignores case: "gar" finds the group coded GAR.
        Assert.Equal("Garage", GarbeRenXml.GetOptGroupByCode(spec, "gar").Name)
    End Sub

    <Fact>
    Public Sub EditAndDelete_ChangeTheFile()
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())
        Dim os = GarbeRenXml.GetOptSels(spec).First(Function(o) o.Code = "B")
        ' Read twice so that the old and new values are separate objects. EditOptSel finds the
        ' option by the old one and writes the new one.
        Dim renamed = GarbeRenXml.GetOptSels(spec).First(Function(o) o.Code = "B")
        renamed.Name = "Stucco"
        Assert.True(GarbeRenXml.EditOptSel(spec, os, renamed))
        Assert.Equal("Stucco", GarbeRenXml.GetOptGroups(spec)(0).OptSels(1).Name)

        ' DelOptSets matches name and code.
        Assert.True(GarbeRenXml.DelOptSets(spec, New List(Of OptSet) From {New OptSet("a.g2", "BRICK, TWO CAR")}))
        Assert.Empty(GarbeRenXml.GetOptSets(spec))
        ' Group index 1 is GAR, so only EXT remains.
        Assert.True(GarbeRenXml.DelOptGroup(spec, GarbeRenXml.GetOptGroups(spec)(1)))
        Assert.Equal("EXT", Assert.Single(GarbeRenXml.GetOptGroups(spec)).Code)
    End Sub

    <Fact>
    Public Sub DelOptSel_RemovesTheOptionByItsCode()
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())

        ' Only the code G3 is given, yet the option is removed from its group.
        Assert.True(GarbeRenXml.DelOptSel(spec, New OptSel("G3")))
        Assert.Equal({"G2"}, GarbeRenXml.GetOptGroups(spec)(1).OptSels.Select(Function(o) o.Code))
    End Sub

    <Fact>
    Public Sub UserSelections_AreKeptPerUserBesideTheOptionFile()
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())
        ' The per-user file sits beside garberen.xml and is named with the current user's name.
        Dim userFile = spec.Replace("garberen.xml", "garberen-" & Environment.UserName & ".xml")
        GarbeRenXml.CreateNewFileIfDontExist(userFile)

        Assert.Empty(GarbeRenXml.GetUserOptSels(userFile))
        ' GONE matches no option in the spec, and the read-back drops it.
        GarbeRenXml.SaveUserOptSels(userFile, {New OptSel("B"), New OptSel("G3"), New OptSel("GONE")})
        GarbeRenXml.SaveUserSolveSetting(userFile, "EnableOptPackages", True)

        ' Codes are resolved against garberen.xml; an unknown one is dropped.
        Dim sels = GarbeRenXml.GetUserOptSels(userFile)
        Assert.Equal({"B", "G3"}, sels.Select(Function(o) o.Code))
        ' The saved entry carried only a code. The name Siding comes from the matching option in
        ' garberen.xml.
        Assert.Equal("Siding", sels(0).Name)
        Assert.True(GarbeRenXml.GetUserSolveSetting(userFile, "EnableOptPackages"))

        Dim groups = GarbeRenXml.GetOptGroups(spec)
        ' LoadUserOptSels marks the saved selections on group objects read from the spec.
        EvalSelections.LoadUserOptSels(userFile, groups)
        Assert.Equal({"B", "G3"}, groups.SelectMany(Function(g) g.OptSels).Where(Function(o) o.IsSelected).Select(Function(o) o.Code))
    End Sub

    <Fact>
    Public Sub GroupWithoutCode_DoesNotHideTheGroupsWithOne()
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())
        Dim xdoc = XDocument.Load(spec)
        ' The new group has no Code attribute, unlike the groups written by NewSpec.
        xdoc.Root.Element("OptGroups").Add(New XElement("OptGroup", New XAttribute("Sort", "3"), New XAttribute("Name", "Roof"),
            New XAttribute("Rule", ""), New XAttribute("MultiSel", "False"), New XAttribute("RequireSel", "False"), New XElement("OptSels")))
        xdoc.Save(spec)

        Dim gar As New OptGroup(False) With {.Code = "GAR"}
        ' A group built with only its code, GAR, is still found by that code even though a
        ' codeless group is now in the list.
        Assert.Equal("Garage", GarbeRenXml.GetOptGroup(spec, gar, False).Name)
        Assert.True(GarbeRenXml.DelOptGroup(spec, gar))
        ' Only Garage is deleted. The codeless Roof group stays, after Exterior, in file order.
        Assert.Equal({"Exterior", "Roof"}, XDocument.Load(spec).Root.Element("OptGroups").Elements().Select(Function(g) g.Attribute("Name").Value))
    End Sub

    <Fact>
    Public Sub FindReplaceOptSet_ReportsNoRenamesWhenNothingIsSaved()
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())
        Dim xdoc = XDocument.Load(spec)
        ' This set has no OptSels element at all.
        xdoc.Root.Element("OptSets").Add(New XElement("OptSet", New XAttribute("Code", "B"), New XAttribute("Name", "Siding")))
        xdoc.Save(spec)

        ' The set without options stops the pass, so the file keeps A.G2 and no rename is reported.
        Dim renames = GarbeRenXml.FindReplaceOptSet(spec, New OptSel("A", "Brick", "", "A", False), New OptSel("C", "Stone", "", "C", False))
        Assert.Empty(renames)
        ' A.G2 is still the first set in the file, so the file was left unchanged.
        Assert.Equal("A.G2", XDocument.Load(spec).Root.Element("OptSets").Elements().First().Attribute("Code").Value)
    End Sub

    <Fact>
    Public Sub CopiedSetName_KeepsEverySeparatorWhenANameRepeats()
        ' The view is created without running its constructor. The test sets only the properties
        ' that GetNewOptionSetName needs.
        Dim view = CType(FormatterServices.GetUninitializedObject(GetType(Views.CopyOptSet)), Views.CopyOptSet)
        view.UseName = True
        view.SelCopyOptSetFindName = "Two car"
        view.SelCopyOptSetReplaceName = "Three car"
        Dim ext As New OptGroup("1", "Exterior", "", False, False)
        Dim gar As New OptGroup("2", "Garage", "", False, False)
        Dim fp As New OptGroup("3", "Fireplace", "", False, False)

        ' A name in parts is rebuilt from its parts; a one-part name from the options' names.
        Dim ost As New OptSet("S.G2.B", "Stucco, Brick, Two car, Brick")
        ' Only the part equal to the find name, "Two car", is replaced. Both "Brick" parts and
        ' every ", " separator are kept.
        Assert.Equal("Stucco, Brick, Three car, Brick", CopyOptSetDialogViewModel.GetNewOptionSetName(view, ost))
        ost = New OptSet("B.G2.B", "Custom")
        ost.OptSels.Add(New OptSel("B", "Brick", "", "B", False, ext))
        ost.OptSels.Add(New OptSel("G2", "Two car", "", "G2", False, gar))
        ost.OptSels.Add(New OptSel("FB", "Brick", "", "B", False, fp))
        ' "Custom" has one part, so the name is rebuilt from the options' names, Brick, Two car
        ' and Brick, with Two car replaced.
        Assert.Equal("Brick, Three car, Brick", CopyOptSetDialogViewModel.GetNewOptionSetName(view, ost))
    End Sub

    <Fact>
    Public Sub OptionLookups_GiveNoSetOrPackageWhenTheFileHasNone()
        ' A project with options but no option set or package yet: deleting an option looks up
        ' the sets and packages that contain it, and must find none rather than throw.
        Dim spec = Path.Combine(TestFiles.NewDir(), "garberen.xml")
        ' This spec has one group and one option, but no set or package elements.
        GarbeRenXml.CreateNewFileIfDontExist(spec)
        Dim ext As New OptGroup("1", "Exterior", "", False, False) With {.Code = "EXT"}
        GarbeRenXml.AddOptGroup(spec, ext)
        GarbeRenXml.AddOptSel(spec, New OptSel("A", "Brick", "", "A", False, ext))

        Assert.Empty(GarbeRenXml.GetOptSetsContaining(spec, New OptSel("A")))
        Assert.Empty(GarbeRenXml.GetOptPackagesContaining(spec, New OptSel("A")))
    End Sub

    <Fact>
    Public Sub ProjectFiles_ListTheSolvedFolderWhenAskedTo()
        Dim dir = TestFiles.NewDir()
        Dim spec = TestFiles.NewSpec(dir)
        ' The project file maps the element, construct and view locations to folders beside it.
        File.WriteAllText(Path.Combine(dir, "Lot.apj"), "<Project><FileLocations><ElementLocation>Elements</ElementLocation>" &
                          "<ConstructLocation>Constructs</ConstructLocation><ViewLocation>Views</ViewLocation></FileLocations></Project>")
        Directory.CreateDirectory(Path.Combine(dir, "Elements", "Walls", GarbeRenDefaults.SolvedCategory))
        Directory.CreateDirectory(Path.Combine(dir, "Constructs"))
        Directory.CreateDirectory(Path.Combine(dir, "Views"))

        ' With IgnoreSolvedFiles False, exactly one top folder comes back. Its single subfolder
        ' (Walls) holds the solved folder.
        Dim elements = Assert.Single(Tools.GetProjectFiles(spec, IgnoreSolvedFiles:=False).Folders)
        Assert.Equal(GarbeRenDefaults.SolvedCategory, Assert.Single(Assert.Single(elements.Folders).Folders).Name)
    End Sub

End Class
