Imports System.IO
Imports GarbeRen.Common
Imports GarbeRen.Common.Models

' GarbeRenXml keeps one shared set of data-access objects, bound to one file at a time, as the
' add-ins use it from their single UI thread: the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestFiles
    ''' <summary>A new empty folder under the temp folder.</summary>
    Function NewDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "garberen-common-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' A garberen.xml written through GarbeRenXml: group EXT (options A, B; one choice) and group
    ''' GAR, enabled only by rule "A" (options G2, G3), and the option set A.G2.
    ''' </summary>
    Function NewSpec(dir As String) As String
        Dim spec = Path.Combine(dir, "garberen.xml")
        GarbeRenXml.CreateNewFileIfDontExist(spec)
        Dim ext As New OptGroup("1", "Exterior", "", False, False) With {.Code = "EXT"}
        Dim gar As New OptGroup("2", "Garage", "A", False, False) With {.Code = "GAR"}
        GarbeRenXml.AddOptGroup(spec, ext)
        GarbeRenXml.AddOptGroup(spec, gar)
        GarbeRenXml.AddOptSel(spec, New OptSel("A", "Brick", "", "A", False, ext))
        GarbeRenXml.AddOptSel(spec, New OptSel("B", "Siding", "", "B", False, ext))
        GarbeRenXml.AddOptSel(spec, New OptSel("G2", "Two car", "", "G2", False, gar))
        GarbeRenXml.AddOptSel(spec, New OptSel("G3", "Three car", "", "G3", False, gar))
        Dim ost As New OptSet("A.G2", "Brick, Two car")
        ost.OptSels.Add(New OptSel("A", "Brick", "", "A", False, ext))
        ost.OptSels.Add(New OptSel("G2", "Two car", "", "G2", False, gar))
        GarbeRenXml.AddOptSet(spec, ost)
        Return spec
    End Function
End Module
