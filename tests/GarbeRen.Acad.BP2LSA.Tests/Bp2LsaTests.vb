Imports System.IO
Imports GarbeRen.Acad.BP2LSA.DI
Imports GarbeRen.Acad.BP2LSA.ViewModel
Imports GarbeRen.Common
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration
Imports Xunit

' The migration works on one project at a time, and GarbeRenXml keeps one set of data-access objects.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Bp2LsaTests

    Shared Sub New()
        Dim config = New ConfigurationBuilder().SetBasePath(AppDomain.CurrentDomain.BaseDirectory).AddJsonFile("appsettings.json").Build()
        config("Logging:FileLogging:LogFilePath") = Path.Combine(Path.GetTempPath(), "garberen-bp2lsa-tests", "log.txt")
        LogService.Initialize(config, "Tests", "GarbeRen for AutoCAD", "1.0", "AutoCAD Architecture", "24.3")
    End Sub

    ''' <summary>
    ''' A BP project folder: House1.apj, its options (two prefixes and the ALWAYS keyword) and its
    ''' master option sets (one named, one BLANK, one without a description).
    ''' </summary>
    Private Shared Function NewBpProject() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "garberen-bp2lsa-tests", Guid.NewGuid().ToString("N"), "House1")
        Directory.CreateDirectory(Path.Combine(dir, "Elements"))
        File.WriteAllText(Path.Combine(dir, "House1.apj"), "<Project/>")
        File.WriteAllText(Path.Combine(dir, "Elements", "Floor.dwg"), "")
        File.WriteAllText(Path.Combine(dir, "ModelOptions.xml"),
            "<ModelOptions><Option>ds_1</Option><Option>da_2</Option><Option>ALWAYS</Option><Option>da_1</Option></ModelOptions>")
        File.WriteAllText(Path.Combine(dir, "ProjectMasterOptionSets.xml"),
            "<Sets>" &
            "<ProjectMasterOptionSetNames><OptionSetID>1</OptionSetID><Description>Elev A</Description></ProjectMasterOptionSetNames>" &
            "<ProjectMasterOptionSetNames><OptionSetID>2</OptionSetID><Description>Blank</Description></ProjectMasterOptionSetNames>" &
            "<ProjectMasterOptionSetNames><OptionSetID>3</OptionSetID><Description></Description></ProjectMasterOptionSetNames>" &
            "<ProjectMasterOptionSetOpts><OptionSetID>1</OptionSetID><OptionName>da_1</OptionName></ProjectMasterOptionSetOpts>" &
            "<ProjectMasterOptionSetOpts><OptionSetID>1</OptionSetID><OptionName>MIRROR</OptionName></ProjectMasterOptionSetOpts>" &
            "<ProjectMasterOptionSetOpts><OptionSetID>3</OptionSetID><OptionName>ds_1</OptionName></ProjectMasterOptionSetOpts>" &
            "</Sets>")
        Return dir
    End Function

    <Fact>
    Public Sub WithoutALicenceInitializeStopsAndTheMigrationOpensNothing()
        Dim plugin As New MyPlugin()

        Assert.Throws(Of Autodesk.AutoCAD.Runtime.Exception)(Sub() plugin.Initialize())

        Assert.Same(plugin, MyPlugin.thisApp)
        ' The command checks the BP2LSA licence feature itself and does nothing without it.
        Call New Commands().tortetorBP2LSA()
    End Sub

    <Fact>
    Public Sub TheClonedProjectGetsTheBpOptionsGroupedByPrefixAndTheNamedSets()
        Dim bp = NewBpProject()
        Dim lsa = Path.Combine(Path.GetDirectoryName(bp), "Out", "House1")
        Dim vm As New Bp2LsaViewModel(Nothing, New MessageBoxService(), New MouseService()) With {.PathFolderBp = bp, .PathProjectLsa = lsa}

        vm.CopyFolderContents(bp, lsa)
        vm.RemapOptionSel()
        vm.RemapOptionSet()

        Assert.True(File.Exists(Path.Combine(lsa, "Elements", "Floor.dwg")))
        Dim spec = Path.Combine(lsa, "garberen.xml")
        Dim sels = GarbeRenXml.GetOptSels(spec, False)
        Assert.Equal({"da_1 Group 01 1", "da_2 Group 01 2", "ds_1 Group 02 1"}, sels.Select(Function(s) $"{s.Code} {s.OptGroup.Name} {s.Abbr}").OrderBy(Function(s) s))
        ' The BLANK set is left out without using up a code; keywords never become options.
        Dim sets = GarbeRenXml.GetOptSets(spec)
        Assert.Equal({"00 Elev A da_1", "01 01 ds_1"}, sets.Select(Function(s) $"{s.Code} {s.Name} {String.Join(",", s.OptSels.Select(Function(o) o.Code))}"))
    End Sub

    <Fact>
    Public Sub TheRemapDialogOffersTheBpCodesAndKeepsOnlyValidChanges()
        Dim bp = NewBpProject()
        Dim codes = New Bp2LsaViewModel(Nothing, New MessageBoxService(), New MouseService()).ExtractBpOptionCodes(bp)
        Assert.Equal({"da_1", "da_2", "ds_1"}, codes)

        Dim remap As New OptionCodeRemapViewModel(Nothing, codes, New MessageBoxService())
        remap.Mappings(0).NewCode = "da 10"
        Assert.Equal("Code cannot contain spaces.", remap.ValidateMappings())
        remap.Mappings(0).NewCode = "Mirror"
        Assert.Equal("ALWAYS/NEVER/MIRROR cannot be created.", remap.ValidateMappings())
        remap.Mappings(0).NewCode = "DS_2"
        remap.Mappings(2).NewCode = "ds_2"
        Assert.Equal("Code 'ds_2' already exists.", remap.ValidateMappings())
        remap.Mappings(1).NewCode = "da_2"
        remap.Mappings(2).NewCode = ""
        Assert.Null(remap.ValidateMappings())

        ' An unchanged code maps nowhere; the old code is matched in any case.
        Dim mapping = remap.BuildMappingDictionary()
        Assert.Equal("DS_2", Assert.Single(mapping).Value)
        Assert.Equal("DS_2", mapping("DA_1"))
    End Sub

    <Fact>
    Public Sub AMalformedOptionsFileStillLetsTheRemapDialogOfferTheOptionSetCodes()
        Dim bp = NewBpProject()
        File.WriteAllText(Path.Combine(bp, "ModelOptions.xml"), "<ModelOptions><Option>ds_1</Option>")

        Dim codes = New Bp2LsaViewModel(Nothing, New MessageBoxService(), New MouseService()).ExtractBpOptionCodes(bp)

        Assert.Equal({"da_1", "ds_1"}, codes)
    End Sub
End Class
