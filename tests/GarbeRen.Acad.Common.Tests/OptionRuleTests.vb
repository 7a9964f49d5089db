Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports Xunit

''' <summary>
''' These tests check how object, text, property, polyline and location options are stored on
''' entities and read back, including the errors-only reads.
''' </summary>
Public Class OptionRuleTests

    <Fact>
    Public Sub ObjectOptionIsKeptOnTheEntityAndInTheSavedDrawing()
        NewProject()
        Dim db = NewDrawing("A and G2")
        Dim ln As Entity = DwgTools.GetAllObjectOpts(Nothing, False, db)(0).Ent
        ' The option is read straight from the entity here, not from the drawing-wide list.
        Dim opt = DwgTools.GetObjectOpt(ln, db)
        Assert.Equal("A and G2", opt.Rule)
        ' An option with no else-if rule reads back as an empty string.
        Assert.Equal("", opt.ElseIfRule)

        ' A fresh file name under a temp subfolder keeps separate runs from clashing.
        Dim file = Path.Combine(Path.GetTempPath(), "garberen-acad-tests", Guid.NewGuid().ToString("N") & ".dwg")
        db.SaveAs(file, DwgVersion.Current)
        Using back As New Database(False, True)
            ' The file is read into a new Database built without default contents and without a
            ' document, which shows that the option survives the save.
            back.ReadDwgFile(file, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Assert.Equal({"A and G2"}, RulesIn(back))
        End Using
    End Sub

    <Fact>
    Public Sub ErrorsOnlyListsJustTheConditionsWhoseOwnRuleFails()
        NewProject()
        Dim db = NewDrawing("A")
        Dim ln As Entity = DwgTools.GetAllObjectOpts(Nothing, False, db)(0).Ent
        Dim pl As New Polyline()
        Dim refs = AddDatums(db, pl)
        ' "Z" names no option of the project, "A" does: each kind gets a failing rule, then a valid one.
        Dim txt As New TextOpt(ln)
        Dim prop As New PropertyOpt(ln)
        Dim po As New PolyOpt With {.Polyline = pl}
        Dim loc As New LocationOpt With {.Ent = ln}
        ' Z is added before A for each kind, so a failing condition comes before a valid one.
        For Each r In {"Z", "A"}
            txt.Conditions.Add(New TextOptCond(txt, r))
            ' The property condition sets layer 0 as a plain value.
            prop.Conditions.Add(New PropertyOptCond(prop, r) With {.SelProperty = New PropertyModel("Layer"), .OptValue = "0"})
            po.Conditions.Add(New PolyOptCond(po, r))
            ' Origin and destination are the datum references' handles as strings; refs(0) lies
            ' inside the square and refs(1) outside it.
            loc.Conditions.Add(New LocationOptCond(loc, r) With {.OriginHandle = refs(0).Handle.ToString(), .DestinationHandle = refs(1).Handle.ToString()})
        Next
        DwgTools.SaveTextOpt(ln, txt, db)
        DwgTools.SavePropertyOpt(ln, prop, db)
        ' SavePolyOpt and SaveLocationOpt report success as a Boolean, which must be True here.
        Assert.True(DwgTools.SavePolyOpt(pl, po, db))
        Assert.True(DwgTools.SaveLocationOpt(ln, loc, db))

        ' With errors only set to True, each kind returns its one option holding just the Z
        ' condition; the valid A condition is left out.
        Assert.Equal({"Z"}, DwgTools.GetAllTextOpts(Nothing, True, db).Single().Conditions.Select(Function(c) c.Rule))
        Assert.Equal({"Z"}, DwgTools.GetAllPropertyOpts(Nothing, True, db).Single().Conditions.Select(Function(c) c.Rule))
        Assert.Equal({"Z"}, DwgTools.GetAllPolyOpts(Nothing, True, db).Single().Conditions.Select(Function(c) c.Rule))
        Assert.Equal({"Z"}, DwgTools.GetAllLocationOpt(Nothing, True, db).Single().Conditions.Select(Function(c) c.Rule))
    End Sub

    <Fact>
    Public Sub ALocationConditionWhoseDatumsAreGoneLeavesTheOthersReadable()
        NewProject()
        Dim db = NewDrawing("A")
        Dim ln As Entity = DwgTools.GetAllObjectOpts(Nothing, False, db)(0).Ent
        Dim refs = AddDatums(db, New Polyline())
        ' The first condition's datums were erased since it was drawn: its record is saved empty.
        Dim loc As New LocationOpt With {.Ent = ln, .Delete = True}
        ' These handles belong to neither datum added by AddDatums.
        loc.Conditions.Add(New LocationOptCond(loc, "B") With {.OriginHandle = "FFFFF", .DestinationHandle = "FFFFF"})
        loc.Conditions.Add(New LocationOptCond(loc, "A") With {.OriginHandle = refs(0).Handle.ToString(), .DestinationHandle = refs(1).Handle.ToString()})
        ' Saving still succeeds despite the first condition.
        Assert.True(DwgTools.SaveLocationOpt(ln, loc, db))

        Dim back = DwgTools.GetLocationOpt(ln, db)
        ' Reading the entity back drops the unreadable condition and keeps A.
        Assert.Equal({"A"}, back.Conditions.Select(Function(c) c.Rule))
        ' The option's Delete flag survives along with the readable condition.
        Assert.True(back.Delete)
        Dim all = Assert.Single(DwgTools.GetAllLocationOpt(Nothing, False, db))
        ' The drawing-wide read returns the same single condition.
        Assert.Equal({"A"}, all.Conditions.Select(Function(c) c.Rule))
        Assert.True(all.Delete)
    End Sub

    ''' <summary>Adds pl (a 100 x 100 square) and two option datums to the drawing's model space.</summary>
    Private Shared Function AddDatums(db As Database, pl As Polyline) As List(Of BlockReference)
        ' SetWorkingDatabase returns the previous working database; db is working only while
        ' CreateBlockId runs, and then the previous one is restored.
        Dim prev = DwgTools.SetWorkingDatabase(db)
        Dim datum = DwgTools.CreateBlockId(GarbeRen.Acad.Common.GarbeRenDefaults.DatumBlockName)
        DwgTools.SetWorkingDatabase(prev)
        Dim refs As New List(Of BlockReference)
        Using tr = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            For Each p In {New Point2d(0, 0), New Point2d(100, 0), New Point2d(100, 100), New Point2d(0, 100)}
                ' Inserting at NumberOfVertices appends, so the vertices keep the order listed.
                pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
            Next
            pl.Closed = True
            ms.AppendEntity(pl)
            tr.AddNewlyCreatedDBObject(pl, True)
            ' (10,10) lies inside the 100 x 100 square and (160,10) lies outside it; callers use
            ' refs(0) as origin and refs(1) as destination.
            For Each p In {New Point3d(10, 10, 0), New Point3d(160, 10, 0)}
                Dim br As New BlockReference(p, datum)
                ms.AppendEntity(br)
                tr.AddNewlyCreatedDBObject(br, True)
                refs.Add(br)
            Next
            tr.Commit()
        End Using
        ' Only the datum references are returned; pl is filled in place.
        Return refs
    End Function
End Class
