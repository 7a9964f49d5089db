Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

''' <summary>
''' Checks that solving a drawing for an option set keeps or drops its content according to that
''' set's options. Each solve test starts with NewProject, which makes a fresh project current with
''' the single option set A.G2 (options A and G2). It then saves a source drawing into the project's
''' Elements folder and calls SolveTools.SolveOptionSet with that set and file. The result is read
''' back from Elements, OptionSetsCategory, A.G2, as name-A.G2.dwg. Two tests instead call the
''' xref-freeze and mirror steps of DwgTools directly.
''' </summary>
Public Class SolveTests

    <Fact>
    Public Sub SolvingAnOptionSetKeepsTheObjectsItsOptionsAllowAndWritesTheSolvedDrawing()
        ' The returned garberen.xml path is the spec that the solve reads its option sets from.
        Dim spec = NewProject()
        Dim mgr = ProjectBaseServices.Service.ProjectManager
        Dim prj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path)
        ' Source drawings sit directly in Elements, and solved copies go to a subfolder of it.
        Dim src = Path.Combine(prj.GetFullPath("Elements"), "Floor.dwg")
        ' Against A.G2: A holds, B fails, "A and G2" holds, "G3 or B" fails, the empty rule is
        ' kept and G3 fails, so only its else-if rule can keep the last line.
        Dim db = NewDrawing("A", "B", "A and G2", "G3 or B", "", "G3")
        ' The last line fails its rule but has an else-if rule that holds: it goes to layer Alt.
        DwgTools.CreateLayer("Alt", 1, db:=db)
        ' GetAllObjectOpts lists options in drawing order, so Last is the G3 line, which was drawn
        ' last.
        Dim last = DwgTools.GetAllObjectOpts(Nothing, False, db).Last().Ent
        ' This replaces the option NewDrawing saved on that line; Rule stays G3, which is why the
        ' solved drawing still reports G3 for it.
        DwgTools.SaveObjectOpt(last, New ObjectOpt With {.Rule = "G3", .ElseIfRule = "A", .ElseIfLayer = New LayerModel() With {.Name = "Alt"}}, db)
        db.SaveAs(src, DwgVersion.Current)

        Dim slf As New SolveLogFile()
        ' GetOptSets(spec)(0) is A.G2, the only set NewProject adds.
        SolveTools.SolveOptionSet(spec, New SolveItem(GarbeRenXml.GetOptSets(spec)(0), New FileModel("Floor", "Elements", src, FileCategory.Elements)), prj, slf)

        ' Nothing in this drawing should make the solve log an error, unlike the file-option case
        ' below.
        Assert.Empty(slf.ErrorMessages)
        Using solved As New Database(False, True)
            solved.ReadDwgFile(Path.Combine(prj.GetFullPath("Elements"), GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, "A.G2", "Floor-A.G2.dwg"), FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Dim opts = DwgTools.GetAllObjectOpts(Nothing, False, solved)
            ' The rules of the kept lines, in order: A, "A and G2", the empty rule, and G3, which
            ' was kept through its else-if rule A.
            Assert.Equal({"A", "A and G2", "", "G3"}, opts.Select(Function(o) o.Rule))
            ' The kept G3 line has been moved to its else-if layer.
            Assert.Equal("Alt", opts.Last().Ent.Layer)
        End Using
        Using source As New Database(False, True)
            source.ReadDwgFile(src, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            ' The solve writes a new file, so the source still has all six lines.
            Assert.Equal(6, RulesIn(source).Count)
        End Using
    End Sub

    <Fact>
    Public Sub AFileOptionWhoseRuleFailsKeepsTheDrawingFromBeingSolved()
        Dim spec = NewProject()
        Dim mgr = ProjectBaseServices.Service.ProjectManager
        Dim prj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path)
        Dim src = Path.Combine(prj.GetFullPath("Elements"), "Porch.dwg")
        ' The single line has rule A, which A.G2 would keep, so only the file option can stop the
        ' solve.
        NewDrawing("A").SaveAs(src, DwgVersion.Current)
        Dim fm As New FileModel("Porch", "Elements", src, FileCategory.Elements)
        ' Stores a file option with rule B for Porch in the project's garberen.xml; A.G2 lacks B,
        ' so the rule fails.
        GarbeRenXml.EditFileOpt(spec, mgr.CurrentProjectFileName.Path, New FileOpt(fm) With {.Rule = "B"})

        Dim slf As New SolveLogFile()
        SolveTools.SolveOptionSet(spec, New SolveItem(GarbeRenXml.GetOptSets(spec)(0), fm), prj, slf)

        ' Exactly one error is logged, and it names the file.
        Assert.Contains("File Option prevented 'Porch'", Assert.Single(slf.ErrorMessages).Description)
        ' Not even the solved-sets folder is created, so nothing is written for a file its file
        ' option prevents.
        Assert.False(Directory.Exists(Path.Combine(prj.GetFullPath("Elements"), GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory)))
    End Sub

    <Fact>
    Public Sub APolyOptionMovesWhatItBoundsByItsFirstConditionThatHolds()
        Dim spec = NewProject()
        Dim mgr = ProjectBaseServices.Service.ProjectManager
        Dim prj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path)
        Dim src = Path.Combine(prj.GetFullPath("Elements"), "Garage.dwg")

        ' A 100 x 100 boundary around a circle and an origin datum; "B" would move them right,
        ' "A" (which set A.G2 has) moves them up.
        Dim db As New Database(True, True)
        ' db is the working database while the datum block is defined and the poly option is
        ' saved; the earlier one is restored before db is saved.
        Dim prev = DwgTools.SetWorkingDatabase(db)
        ' References to this datum block mark the origin and the destination of each move.
        Dim datum = DwgTools.CreateBlockId(GarbeRen.Acad.Common.GarbeRenDefaults.DatumBlockName)
        Dim pl As New Polyline()
        Dim refs As New List(Of BlockReference)
        Using tr = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            ' The square boundary runs from 0,0 to 100,100, and the circle at 20,20 lies inside
            ' it.
            For Each p In {New Point2d(0, 0), New Point2d(100, 0), New Point2d(100, 100), New Point2d(0, 100)}
                pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
            Next
            pl.Closed = True
            For Each ent As Entity In {pl, New Circle(New Point3d(20, 20, 0), Vector3d.ZAxis, 5)}
                ms.AppendEntity(ent)
                tr.AddNewlyCreatedDBObject(ent, True)
            Next
            ' Datums at 10,10 (the origin, inside the boundary), 160,10 and 10,160: origin to
            ' refs(1) is 150 to the right, and origin to refs(2) is 150 up.
            For Each p In {New Point3d(10, 10, 0), New Point3d(160, 10, 0), New Point3d(10, 160, 0)}
                Dim br As New BlockReference(p, datum)
                ms.AppendEntity(br)
                tr.AddNewlyCreatedDBObject(br, True)
                refs.Add(br)
            Next
            tr.Commit()
        End Using
        Dim po As New PolyOpt With {.Polyline = pl}
        ' Condition B comes first but fails for A.G2, so the second condition, A, decides: 20,20
        ' plus 0,150 gives 20,170.
        po.Conditions.Add(New PolyOptCond(po, "B") With {.OriginHandle = refs(0).Handle.ToString(), .DestinationHandle = refs(1).Handle.ToString()})
        po.Conditions.Add(New PolyOptCond(po, "A") With {.OriginHandle = refs(0).Handle.ToString(), .DestinationHandle = refs(2).Handle.ToString()})
        ' The option must be stored before the drawing is saved, or the solve would find no poly
        ' option to apply.
        Assert.True(DwgTools.SavePolyOpt(pl, po, db))
        DwgTools.SetWorkingDatabase(prev)
        db.SaveAs(src, DwgVersion.Current)

        Dim si As New SolveItem(GarbeRenXml.GetOptSets(spec)(0), New FileModel("Garage", "Elements", src, FileCategory.Elements))
        SolveTools.SolveOptionSet(spec, si, prj, New SolveLogFile())

        Using solved As New Database(False, True)
            solved.ReadDwgFile(Path.Combine(prj.GetFullPath("Elements"), GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, "A.G2", "Garage-A.G2.dwg"), FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using tr = solved.TransactionManager.StartTransaction()
                Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(solved), OpenMode.ForRead)
                ' Erased objects are filtered out, so only what the solve left counts.
                Dim left = ms.Cast(Of ObjectId).Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).Where(Function(o) Not o.IsErased).ToList()
                ' The boundary and the datums are gone; the circle went up by 150.
                Dim circle = Assert.IsType(Of Circle)(Assert.Single(left))
                Assert.Equal(New Point3d(20, 170, 0), circle.Center)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub XrefsMovedAsideForASectionGoBackToTheirLayersPastObjectsWithNoExtensionDictionary()
        ' Only the set-up matters here; the returned spec path is not used.
        NewProject()
        Dim db As New Database(True, True)
        ' Walls is the xref's own layer, and Hidden is the layer it is moved aside to.
        DwgTools.CreateLayer("Walls", 1, db:=db)
        Dim hidden = DwgTools.CreateLayer("Hidden", 2, db:=db)
        ' Site.dwg is attached by name; the test needs only its block record to make a reference.
        Dim site = db.AttachXref("Site.dwg", "Site")
        Dim br As New BlockReference(Point3d.Origin, site)
        Using tr = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            ' The line comes first and has no extension dictionary, so restoring must pass over it
            ' to reach the xref.
            For Each ent As Entity In {New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)), br}
                ms.AppendEntity(ent)
                tr.AddNewlyCreatedDBObject(ent, True)
            Next
            br.Layer = "Walls"
            tr.Commit()
        End Using

        ' What the solve of a section drawing does around its post-mirror routines.
        Dim prev = DwgTools.SetWorkingDatabase(db)
        ' FreezeXrefs puts the xref reference on Hidden; RestoreOldLayers must then find its
        ' earlier layer again.
        DwgTools.FreezeXrefs(hidden)
        Assert.Equal("Hidden", br.Layer)
        DwgTools.RestoreOldLayers()
        DwgTools.SetWorkingDatabase(prev)

        ' The reference is back on Walls after the working database has been restored.
        Assert.Equal("Walls", br.Layer)
    End Sub

    <Fact>
    Public Sub MirroringLeavesOutWhatADontMirrorOutlineHoldsWhateverTheDecimalSeparator()
        Dim spec = NewProject()
        ' Floor opens as the active document, and the mirror command is recorded in its command
        ' log.
        Dim doc = OpenDrawing("Floor", "A")
        Dim pl As New Polyline()
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(doc.Database), OpenMode.ForWrite)
            ' The outline's vertices have fractional coordinates, which a German culture would
            ' write with a decimal comma.
            For Each p In {New Point2d(0.5, 0), New Point2d(40.25, 0), New Point2d(40.25, 30.5)}
                pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
            Next
            pl.Closed = True
            ms.AppendEntity(pl)
            tr.AddNewlyCreatedDBObject(pl, True)
            ' The marker dictionary under DontMirrorDictName is what makes this polyline a
            ' don't-mirror outline.
            pl.CreateExtensionDictionary()
            Dim ext As DBDictionary = tr.GetObject(pl.ExtensionDictionary, OpenMode.ForWrite)
            Dim marker As New DBDictionary()
            ext.SetAt(GarbeRen.Acad.Common.GarbeRenDefaults.DontMirrorDictName, marker)
            tr.AddNewlyCreatedDBObject(marker, True)
            tr.Commit()
        End Using

        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE formats 0.5 as 0,5, which on a command line would read as two coordinates.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            DwgTools.MirrorAll(spec)
        Finally
            ' Finally puts the culture back, so later tests run unaffected even if MirrorAll
            ' throws.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        ' The command mirrors ALL, removes (r) whatever lies inside a window polygon (wp) through
        ' the outline's vertices, ends the polygon and the selection with two empty answers,
        ' mirrors about the line from 0,0 to 0,100 and answers y to erase the source objects.
        Assert.Equal("mirror ALL r wp 0.5,0 40.25,0 40.25,30.5   0,0 0,100 y ", doc.CommandLog.Last())
    End Sub

    <Fact>
    Public Sub ACopyPolyOptionCopiesWhatItBoundsWithinTheSpaceItIsIn()
        Dim spec = NewProject()
        Dim mgr = ProjectBaseServices.Service.ProjectManager
        Dim prj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path)
        Dim src = Path.Combine(prj.GetFullPath("Elements"), "Bay.dwg")

        ' The same copy option, in model space and in block Bay marked for solving: a 100 x 100
        ' boundary around a circle, copied up by 150 for "A".
        Dim db As New Database(True, True)
        Dim prev = DwgTools.SetWorkingDatabase(db)
        Dim datum = DwgTools.CreateBlockId(GarbeRen.Acad.Common.GarbeRenDefaults.DatumBlockName)
        ' Bay is a block definition that is never inserted.
        Dim bay As New BlockTableRecord With {.Name = "Bay"}
        Using tr = db.TransactionManager.StartTransaction()
            CType(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable).Add(bay)
            tr.AddNewlyCreatedDBObject(bay, True)
            bay.CreateExtensionDictionary()
            Dim mark As New DBDictionary()
            ' The marker in Bay's extension dictionary under SolveBlockDictName is what marks the
            ' block for solving.
            CType(tr.GetObject(bay.ExtensionDictionary, OpenMode.ForWrite), DBDictionary).SetAt(GarbeRen.Acad.Common.GarbeRenDefaults.SolveBlockDictName, mark)
            tr.AddNewlyCreatedDBObject(mark, True)
            tr.Commit()
        End Using
        ' Each pass builds the same boundary, circle and datums in one owner: model space first,
        ' then Bay.
        For Each owner In {SymbolUtilityServices.GetBlockModelSpaceId(db), bay.ObjectId}
            Dim pl As New Polyline()
            Dim refs As New List(Of BlockReference)
            Using tr = db.TransactionManager.StartTransaction()
                Dim btr As BlockTableRecord = tr.GetObject(owner, OpenMode.ForWrite)
                For Each p In {New Point2d(0, 0), New Point2d(100, 0), New Point2d(100, 100), New Point2d(0, 100)}
                    pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
                Next
                pl.Closed = True
                ' The datums at -10,-10 and -10,140 lie outside the boundary; origin to
                ' destination is 0,150, so the circle at 20,20 is copied to 20,170.
                For Each ent As Entity In {pl, New Circle(New Point3d(20, 20, 0), Vector3d.ZAxis, 5), New BlockReference(New Point3d(-10, -10, 0), datum), New BlockReference(New Point3d(-10, 140, 0), datum)}
                    btr.AppendEntity(ent)
                    tr.AddNewlyCreatedDBObject(ent, True)
                    ' refs holds the origin and then the destination, in the order they were
                    ' appended.
                    If TypeOf ent Is BlockReference Then refs.Add(ent)
                Next
                tr.Commit()
            End Using
            ' IsCopy makes this a copy option instead of a move.
            Dim po As New PolyOpt With {.Polyline = pl, .IsCopy = True}
            po.Conditions.Add(New PolyOptCond(po, "A") With {.OriginHandle = refs(0).Handle.ToString(), .DestinationHandle = refs(1).Handle.ToString()})
            Assert.True(DwgTools.SavePolyOpt(pl, po, db))
        Next
        DwgTools.SetWorkingDatabase(prev)
        db.SaveAs(src, DwgVersion.Current)

        SolveTools.SolveOptionSet(spec, New SolveItem(GarbeRenXml.GetOptSets(spec)(0), New FileModel("Bay", "Elements", src, FileCategory.Elements)), prj, New SolveLogFile())

        Using solved As New Database(False, True)
            solved.ReadDwgFile(Path.Combine(prj.GetFullPath("Elements"), GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, "A.G2", "Bay-A.G2.dwg"), FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using tr = solved.TransactionManager.StartTransaction()
                Dim bt As BlockTable = tr.GetObject(solved.BlockTableId, OpenMode.ForRead)
                ' bt("Bay") looks the block up by name in the solved drawing.
                For Each owner In {SymbolUtilityServices.GetBlockModelSpaceId(solved), bt("Bay")}
                    Dim btr As BlockTableRecord = tr.GetObject(owner, OpenMode.ForRead)
                    ' Only circles that are not erased are counted.
                    Dim circles = btr.Cast(Of ObjectId).Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).OfType(Of Circle).Where(Function(c) Not c.IsErased)
                    ' Each space keeps one circle, the copy, 150 up.
                    Assert.Equal(New Point3d(20, 170, 0), Assert.Single(circles).Center)
                Next
            End Using
        End Using
    End Sub
End Class
