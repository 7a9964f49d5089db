Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports Xunit

Public Class PolyPreviewTests

    <Fact>
    Public Sub APartialPreviewMovesWhatThePickedPolylineBoundsAndRestoresIt()
        Dim circle As New Circle(New Point3d(20, 20, 0), Vector3d.ZAxis, 5)
        ' DrawPolyOption leaves the circle inside a 100 x 100 closed polyline, with an origin
        ' datum at (10, 10) and a destination datum at (160, 10), both also in model space.
        Dim pl = DrawPolyOption(circle)
        ' What the command does for the picked polyline once it has opened its undo group, then
        ' the Next and Restore buttons of its palette (WPF, which cannot be shown here; the
        ' palette's view model would also stay hooked to the documents without it).
        Dim noOptions As New List(Of GarbeRen.Common.Models.OptSel)
        ' The same empty option list is set on the tool and passed to PrepareData, so no option is
        ' selected.
        PreviewDrawingTool.PreviewListOptSel = noOptions
        Assert.True(PreviewDrawingTool.PrepareData(New List(Of Polyline) From {pl}, noOptions, Enums.PreviewMode.PreviewPartial))
        ' Single throws unless exactly one review entry has RuleSolve set, so this also checks
        ' that no other entry solves.
        Dim review = PreviewDrawingTool.ListPolyReview.Single(Function(r) r.RuleSolve)
        ' The circle must be the only entity queued to move. The line at (200, 200) lies outside
        ' the square.
        Assert.Equal(circle.ObjectId, Assert.Single(review.ListEntityMove).ObjectId)
        PreviewDrawingTool.NextPreview(review, Enums.PreviewMode.PreviewPartial)
        ' The move is the datum offset (160, 10) minus (10, 10), which is (150, 0), so the center
        ' (20, 20) becomes (170, 20).
        Assert.Equal(New Point3d(170, 20, 0), CenterOf(circle))
        PreviewDrawingTool.RestorePreview(Enums.PreviewMode.PreviewPartial)
        ' Restore has to put the circle back at its drawn center, not just stop the preview.
        Assert.Equal(New Point3d(20, 20, 0), CenterOf(circle))
    End Sub

    <Fact>
    Public Sub AFullPreviewMovesAnEntityWhoseRuleFailsButWhoseElseIfRuleSolves()
        Dim circle As New Circle(New Point3d(20, 20, 0), Vector3d.ZAxis, 5)
        Dim pl = DrawPolyOption(circle)
        ' The circle gets its own option: keep if A, else if B then layer 0. With only B selected,
        ' A fails and the else-if branch applies.
        DwgTools.SaveObjectOpt(circle, New ObjectOpt With {.Rule = "A", .ElseIfRule = "B", .ElseIfLayer = New LayerModel() With {.Name = "0"}}, circle.Database)
        Dim optB As New List(Of GarbeRen.Common.Models.OptSel) From {New GarbeRen.Common.Models.OptSel("B")}
        PreviewDrawingTool.PreviewListOptSel = optB
        ' Same set-up as the partial test, but run in full preview mode with option B selected.
        Assert.True(PreviewDrawingTool.PrepareData(New List(Of Polyline) From {pl}, optB, Enums.PreviewMode.PreviewAll))
        Dim review = PreviewDrawingTool.ListPolyReview.Single(Function(r) r.RuleSolve)
        ' The circle is still listed to move, because its else-if rule solves even though its main
        ' rule fails.
        Assert.Equal(circle.ObjectId, Assert.Single(review.ListEntityMove).ObjectId)
    End Sub

    Private Shared Function DrawPolyOption(circle As Circle) As Polyline
        Dim doc = OpenDrawing()
        ' The drawing sits in Elements under the project folder, so "..\garberen.xml" is the spec
        ' in the project folder itself.
        GarbeRen.Common.GarbeRenXml.CreateNewFileIfDontExist(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(doc.Name), "..", "garberen.xml"))
        ' A 100 x 100 poly option whose condition moves what it bounds from one datum to another,
        ' 150 to the right; the circle inside moves, the line outside does not.
        Dim db = doc.Database
        Dim datum = DwgTools.CreateBlockId(GarbeRenDefaults.DatumBlockName)
        Dim pl As New Polyline()
        ' Both datums reference the same block and are 150 apart in x, which gives the move
        ' checked by the first test.
        Dim origin As New BlockReference(New Point3d(10, 10, 0), datum)
        Dim dest As New BlockReference(New Point3d(160, 10, 0), datum)
        Using tr = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            For Each p In {New Point2d(0, 0), New Point2d(100, 0), New Point2d(100, 100), New Point2d(0, 100)}
                ' Passing NumberOfVertices as the index appends each corner in order, tracing the
                ' square counter-clockwise.
                pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
            Next
            ' Closing the polyline makes it bound the 100 x 100 area instead of being an open
            ' three-segment path.
            pl.Closed = True
            For Each ent As Entity In {pl, circle, New Line(New Point3d(200, 200, 0), New Point3d(210, 200, 0)), origin, dest}
                ms.AppendEntity(ent)
                ' Each new entity must be added to the transaction before Commit, or it is not
                ' properly made part of the database.
                tr.AddNewlyCreatedDBObject(ent, True)
            Next
            tr.Commit()
        End Using
        Dim po As New PolyOpt With {.Polyline = pl}
        ' The condition is keyed on option "B" and stores the datums by handle string. The handles
        ' are read after the commit, when the references are already in the database.
        po.Conditions.Add(New PolyOptCond(po, "B") With {.OriginHandle = origin.Handle.ToString(), .DestinationHandle = dest.Handle.ToString()})
        ' The test stops here if the option cannot be saved on the polyline, since both previews
        ' depend on it.
        Assert.True(DwgTools.SavePolyOpt(pl, po, db))
        Return pl
    End Function

    ''' <summary>
    ''' The circle is reopened by its ObjectId in a fresh transaction, so the center read back is
    ''' the one the database holds after the preview has moved it.
    ''' </summary>
    Private Shared Function CenterOf(c As Circle) As Point3d
        Using tr = c.Database.TransactionManager.StartTransaction()
            Return CType(tr.GetObject(c.ObjectId, OpenMode.ForRead), Circle).Center
        End Using
    End Function
End Class
