Imports System.IO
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
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())

        Dim groups = GarbeRenXml.GetOptGroups(spec)
        Assert.Equal({"EXT", "GAR"}, groups.Select(Function(g) g.Code))
        Assert.Equal({"A", "B"}, groups(0).OptSels.Select(Function(o) o.Code))
        Assert.Same(groups(1), groups(1).OptSels(0).OptGroup)
        Assert.Equal("A", groups(1).Rule)

        ' Options named in the selection list come back selected.
        Dim selected = GarbeRenXml.GetOptGroups(spec, New List(Of OptSel) From {New OptSel("B")})
        Assert.True(selected(0).OptSels(1).IsSelected)
        Assert.False(selected(0).OptSels(0).IsSelected)

        Dim sets = GarbeRenXml.GetOptSets(spec)
        Assert.Equal("A.G2", Assert.Single(sets).Code)
        Assert.Equal({"A", "G2"}, sets(0).OptSels.Select(Function(o) o.Code))
        Assert.Equal("A.G2", GarbeRenXml.GetOptSetBySels(spec, sets(0).OptSels.ToList()).Code)
        Assert.Equal(4, GarbeRenXml.GetOptSels(spec).Count)
        Assert.Equal("Garage", GarbeRenXml.GetOptGroupByCode(spec, "gar").Name)
    End Sub

    <Fact>
    Public Sub EditAndDelete_ChangeTheFile()
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())
        Dim os = GarbeRenXml.GetOptSels(spec).First(Function(o) o.Code = "B")
        Dim renamed = GarbeRenXml.GetOptSels(spec).First(Function(o) o.Code = "B")
        renamed.Name = "Stucco"
        Assert.True(GarbeRenXml.EditOptSel(spec, os, renamed))
        Assert.Equal("Stucco", GarbeRenXml.GetOptGroups(spec)(0).OptSels(1).Name)

        ' DelOptSets matches name and code.
        Assert.True(GarbeRenXml.DelOptSets(spec, New List(Of OptSet) From {New OptSet("a.g2", "BRICK, TWO CAR")}))
        Assert.Empty(GarbeRenXml.GetOptSets(spec))
        Assert.True(GarbeRenXml.DelOptGroup(spec, GarbeRenXml.GetOptGroups(spec)(1)))
        Assert.Equal("EXT", Assert.Single(GarbeRenXml.GetOptGroups(spec)).Code)
    End Sub

    <Fact>
    Public Sub DelOptSel_RemovesTheOptionByItsCode()
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())

        Assert.True(GarbeRenXml.DelOptSel(spec, New OptSel("G3")))
        Assert.Equal({"G2"}, GarbeRenXml.GetOptGroups(spec)(1).OptSels.Select(Function(o) o.Code))
    End Sub

    <Fact>
    Public Sub UserSelections_AreKeptPerUserBesideTheOptionFile()
        Dim spec = TestFiles.NewSpec(TestFiles.NewDir())
        Dim userFile = spec.Replace("garberen.xml", "garberen-" & Environment.UserName & ".xml")
        GarbeRenXml.CreateNewFileIfDontExist(userFile)

        Assert.Empty(GarbeRenXml.GetUserOptSels(userFile))
        GarbeRenXml.SaveUserOptSels(userFile, {New OptSel("B"), New OptSel("G3"), New OptSel("GONE")})
        GarbeRenXml.SaveUserSolveSetting(userFile, "EnableOptPackages", True)

        ' Codes are resolved against garberen.xml; an unknown one is dropped.
        Dim sels = GarbeRenXml.GetUserOptSels(userFile)
        Assert.Equal({"B", "G3"}, sels.Select(Function(o) o.Code))
        Assert.Equal("Siding", sels(0).Name)
        Assert.True(GarbeRenXml.GetUserSolveSetting(userFile, "EnableOptPackages"))

        Dim groups = GarbeRenXml.GetOptGroups(spec)
        EvalSelections.LoadUserOptSels(userFile, groups)
        Assert.Equal({"B", "G3"}, groups.SelectMany(Function(g) g.OptSels).Where(Function(o) o.IsSelected).Select(Function(o) o.Code))
    End Sub

End Class
