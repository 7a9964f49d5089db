Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration

' The add-in works on one drawing and one project at a time from AutoCAD's single thread, and
' GarbeRenXml keeps one shared set of data-access objects: the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A project as AutoCAD Architecture keeps it (an .apj with Elements and Constructs folders and
''' a garberen.xml beside it), made current, and drawings with option rules on their objects.
''' </summary>
Friend Module TestDrawings

    Private _logReady As Boolean
    ''' <summary>
    ''' Windows Forms, which the long loops use for their Esc message filter, needs a display: an
    ''' Xvfb server of this machine, started once when there is none, by a shell that ends it when
    ''' this test process is gone.
    ''' </summary>
    Private Sub StartDisplay()
        If Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then Return
        Dim watch = $"Xvfb -displayfd 1 -nolisten tcp & x=$!; while kill -0 {Process.GetCurrentProcess().Id} 2>/dev/null; do sleep 1; done; kill $x"
        Dim sh = Process.Start(New ProcessStartInfo("sh", "-c """ & watch & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Environment.SetEnvironmentVariable("DISPLAY", ":" & sh.StandardOutput.ReadLine())
    End Sub

    ''' <summary>
    ''' LogService as the add-ins start it, writing its file log into the temp folder.
    ''' </summary>
    Sub StartLog()
        If _logReady Then Return
        StartDisplay()
        Dim settings As New Dictionary(Of String, String) From {
            {"Logging:Debug:Enabled", "false"},
            {"Logging:FileLogging:LogFilePath", Path.Combine(Path.GetTempPath(), "garberen-acad-tests", "log.txt")},
            {"Logging:LocalFileLevel:Information", "false"}, {"Logging:LocalFileLevel:Warning", "true"},
            {"Logging:LocalFileLevel:Err", "true"}, {"Logging:LocalFileLevel:Critical", "true"},
            {"Logging:LocalFileLevel:Debug", "false"}, {"Logging:LocalFileLevel:Trace", "false"},
            {"Logging:ApplicationInsightsLevel:Information", "false"}
        }
        LogService.Initialize(New ConfigurationBuilder().AddInMemoryCollection(settings).Build(), "Tests", "GarbeRen for AutoCAD", "1.0", "AutoCAD Architecture", "24.3")
        _logReady = True
    End Sub

    ''' <summary>
    ''' A new current project with option groups EXT (A brick, B siding) and GAR (G2, G3), the
    ''' option set A.G2 and labels grouped within 10 feet. Returns the path of its garberen.xml.
    ''' </summary>
    Function NewProject() As String
        StartLog()
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.CloseAll()
        Dim dir = Path.Combine(Path.GetTempPath(), "garberen-acad-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Elements"))
        Directory.CreateDirectory(Path.Combine(dir, "Constructs"))
        Dim apj = Path.Combine(dir, "Plan.apj")
        File.WriteAllText(apj, "<Project/>")
        ProjectBaseServices.Service.ProjectManager.SetCurrentProject(apj)

        Dim spec = Path.Combine(dir, "garberen.xml")
        GarbeRenXml.CreateNewFileIfDontExist(spec)
        Dim ext As New OptGroup("1", "Exterior", "", False, False) With {.Code = "EXT"}
        Dim gar As New OptGroup("2", "Garage", "", False, False) With {.Code = "GAR"}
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
        ' Option labels closer than 10 feet share one label, as set in the Settings window.
        Dim ps = GarbeRenXml.GetProjectSettings(spec)
        ps.CenterLabelMaxObjectExtents = 10
        ps.GroupLabelsMaxObjectDistance = 10
        GarbeRenXml.SaveProjectSettings(spec, ps)
        ' AutoCAD always has a drawing open; commands report to its command line.
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Add("")
        Return spec
    End Function

    ''' <summary>A new drawing with one line per rule, each carrying that rule as its object option.</summary>
    Function NewDrawing(ParamArray rules As String()) As Database
        Dim db As New Database(True, True)
        Dim lines As New List(Of Line)
        Using tr = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            For i = 0 To rules.Length - 1
                Dim ln As New Line(New Point3d(0, i * 10, 0), New Point3d(20, i * 10, 0))
                ms.AppendEntity(ln)
                tr.AddNewlyCreatedDBObject(ln, True)
                lines.Add(ln)
            Next
            tr.Commit()
        End Using
        For i = 0 To rules.Length - 1
            DwgTools.SaveObjectOpt(lines(i), New ObjectOpt With {.Rule = rules(i), .ElseIfRule = "", .ElseIfLayer = New LayerModel()}, db)
        Next
        Return db
    End Function

    ''' <summary>
    ''' A drawing of the current project's Elements folder, made by NewDrawing and opened as the
    ''' active document, where the add-in's commands work.
    ''' </summary>
    Function OpenDrawing(name As String, ParamArray rules As String()) As Autodesk.AutoCAD.ApplicationServices.Document
        Dim apj = ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path
        Dim file = Path.Combine(Path.GetDirectoryName(apj), "Elements", name & ".dwg")
        NewDrawing(rules).SaveAs(file, DwgVersion.Current)
        Return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(file)
    End Function

    ''' <summary>The object-option rules left in a drawing's model space, in drawing order.</summary>
    Function RulesIn(db As Database) As List(Of String)
        Return DwgTools.GetAllObjectOpts(Nothing, False, db).Select(Function(o) o.Rule).ToList()
    End Function
End Module
