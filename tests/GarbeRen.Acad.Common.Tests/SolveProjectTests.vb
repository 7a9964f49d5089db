Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' These tests drive SolveTools.SolveDrawing the way Solve Project does and check what its solved
''' copies keep.
''' </summary>
Public Class SolveProjectTests

    <Fact>
    Public Sub SolvingTheProjectWritesASolvedCopyOfEachDrawingRunsItsRoutinesAndKeepsTheRun()
        Dim spec = NewProject()
        Dim mgr = ProjectBaseServices.Service.ProjectManager
        Dim apj = mgr.CurrentProjectFileName.Path
        ' Floor, under Elements, holds rule A, rule B and one empty rule.
        NewDrawing("A", "B", "").SaveAs(Path.Combine(Path.GetDirectoryName(spec), "Elements", "Floor.dwg"), DwgVersion.Current)
        ' Garage, under Constructs, holds G2 and G3.
        NewDrawing("G2", "G3").SaveAs(Path.Combine(Path.GetDirectoryName(spec), "Constructs", "Garage.dwg"), DwgVersion.Current)
        ' A pre-solve routine as the Settings window adds one (no action chosen), for brick only.
        GarbeRenXml.AddSolveRoutine(spec, New AcadSolveRoutine With {.Trigger = AcadSolveRoutine.SolveRoutineTrigger.PreSolve, .ActionString = "BRICKHATCH ", .Rule = "A", .IsEnabled = True, .GUID = Guid.NewGuid().ToString()})
        Dim prj = mgr.OpenProject(OpenMode.ForRead, apj)

        ' What Solve Project does once its window is confirmed for brick and two car, all files.
        Dim optSels = GarbeRenXml.GetOptSets(spec)(0).OptSels.ToList()
        ' An extra selection is added to the option set's own selections before solving.
        optSels.Add(New OptSel("ALWAYS", "", False))
        Dim files = ProjectTools.GetProjectFiles(spec, apj, True, True)
        files.SelAllFiles(True)
        Dim sl As New SolveLog(optSels, False)
        Dim sent As New List(Of String)
        ' Each document's command log is collected as the document is destroyed, so the commands
        ' sent into the solved drawings can be counted after they close.
        Dim keepLog As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventHandler = Sub(s, e) sent.AddRange(e.Document.CommandLog)
        AddHandler CoreApp.DocumentManager.DocumentToBeDestroyed, keepLog
        ' Only selected files are solved; each gets its own SolveLogFile in sl, which is finished
        ' after its solve.
        For Each fm In files.GetSelectedFiles()
            Dim sf As New SolveLogFile()
            sl.SolveLogFiles.Add(sf)
            SolveTools.SolveDrawing(spec, optSels, prj.GetFile(fm.FilePath), prj, False, sf, True, False, "Solve Project")
            sf.SetFinishAndSolveTime()
        Next
        ' The handler is removed after the loop, so later tests see none.
        RemoveHandler CoreApp.DocumentManager.DocumentToBeDestroyed, keepLog
        ' Writes the run to SolveHistory.xml beside the .apj, and the Solve History window reads
        ' it from there.
        sl.UpdateSolveHistory(Path.Combine(Path.GetDirectoryName(apj), "SolveHistory.xml"), False)

        ' Each entry is category|drawing|expected rules; "A," splits into A and an empty rule, so
        ' Floor keeps A and "" and drops B, while Garage keeps G2 and drops G3.
        For Each solved In {"Elements|Floor|A,", "Constructs|Garage|G2"}
            Dim p = solved.Split("|"c)
            Using db As New Database(False, True)
                ' The solved copy sits in a SolvedCategory folder under the drawing's own
                ' category, named after the drawing plus SolvedExtension.
                db.ReadDwgFile(Path.Combine(Path.GetDirectoryName(spec), p(0), GarbeRen.Common.GarbeRenDefaults.SolvedCategory, p(1) & GarbeRen.Common.GarbeRenDefaults.SolvedExtension & ".dwg"), FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                Assert.Equal(p(2).Split(","c), RulesIn(db))
            End Using
        Next
        ' The routine runs in each solved drawing, as it opens.
        Assert.Equal(2, sent.Where(Function(c) c = "BRICKHATCH ").Count())
        Dim history As New Views.SolveHistory()
        history.RefreshAll()
        Dim run = Assert.Single(history.SolveLogs)
        ' Source paths are relative to the project folder, carry no extension, and appear in the
        ' order solved.
        Assert.Equal({"Elements\Floor", "Constructs\Garage"}, run.SolveLogFiles.Select(Function(f) f.SourceFilePath))
        Assert.All(run.SolveLogFiles, Sub(f) Assert.Empty(f.ErrorMessages))
    End Sub

    <Fact>
    Public Sub SolvingADrawingRepathsItsSpreadsheetLinkAndKeepsTheLinkedSheet()
        Dim spec = NewProject()
        Dim mgr = ProjectBaseServices.Service.ProjectManager
        Dim prj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path)
        Dim src = Path.Combine(Path.GetDirectoryName(spec), "Elements", "Floor.dwg")
        ' A link to sheet Areas of a workbook in the project's Data folder, kept in the drawing.
        Dim db = NewDrawing("A")
        Using tr = db.TransactionManager.StartTransaction()
            Dim links As New DBDictionary()
            ' The data link dictionary goes under ACAD_DATALINK in the named objects dictionary
            ' before the link is added to it.
            CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite), DBDictionary).SetAt("ACAD_DATALINK", links)
            tr.AddNewlyCreatedDBObject(links, True)
            ' The path is relative to the Elements folder, so it points at the Data folder beside
            ' Elements; !Areas names the sheet.
            Dim dl As New DataLink With {.Name = "Rooms", .DataAdapterId = "AcExcel", .ConnectionString = "..\Data\Rooms.xlsx!Areas"}
            links.SetAt("Rooms", dl)
            tr.AddNewlyCreatedDBObject(dl, True)
            ' Registering the link with DataLinkManager lets GetDataLink list it when the solved
            ' copy is read below.
            db.DataLinkManager.AddDataLink(dl)
            tr.Commit()
        End Using
        db.SaveAs(src, DwgVersion.Current)

        ' The drawing is solved with the first option set's selections and a log file that is not
        ' checked afterwards.
        SolveTools.SolveDrawing(spec, GarbeRenXml.GetOptSets(spec)(0).OptSels.ToList(), prj.GetFile(src), prj, False, New SolveLogFile())

        Using solved As New Database(False, True)
            solved.ReadDwgFile(Path.Combine(Path.GetDirectoryName(spec), "Elements", GarbeRen.Common.GarbeRenDefaults.SolvedCategory, "Floor" & GarbeRen.Common.GarbeRenDefaults.SolvedExtension & ".dwg"), FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using tr = solved.TransactionManager.StartTransaction()
                ' Exactly one link is expected in the solved copy.
                Dim link As DataLink = tr.GetObject(Assert.Single(solved.DataLinkManager.GetDataLink().Cast(Of ObjectId)), OpenMode.ForRead)
                ' The copy sits one folder deeper; the sheet stays Areas.
                Assert.Equal("..\..\Data\Rooms.xlsx!Areas", link.ConnectionString)
            End Using
        End Using
    End Sub
End Class
