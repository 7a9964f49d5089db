Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports Xunit
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Application

''' <summary>
''' Runs the add-in's commands against drawings opened by OpenDrawing and feeds prompt answers
''' through the editor's PreparedResults queue, in the order the command asks for them.
''' </summary>
Public Class AcadTests

    <Fact>
    Public Sub WithoutALicenceInitializeStopsBeforeTheMenus()
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Dim plugin As New MyPlugin()

        Assert.ThrowsAny(Of Exception)(Sub() plugin.Initialize())

        ' No partial menu is loaded, so Initialize stopped before loading the menus.
        Assert.Empty(AcadApp.LoadedPartialMenus)
        Assert.False(GarbeRen.Common.QLM.LicenseTools.IsServer(plugin.lv))
        ' The menus it would load ship beside the add-in.
        Assert.True(File.Exists(plugin.cuiGarbeRen), plugin.cuiGarbeRen)
        Assert.True(File.Exists(plugin.cuiGarbeRenServer))
    End Sub

    <Fact>
    Public Sub ShowObjectExtentsDrawsOneMarkedRectangleAroundTheSelection()
        ' The two lines together span x from -2 to 10 and y from 0 to 12.
        Dim doc = OpenDrawing(New Line(New Point3d(0, 0, 0), New Point3d(10, 5, 0)), New Line(New Point3d(-2, 3, 0), New Point3d(8, 12, 0)))
        Dim ids = ModelSpaceIds(doc.Database)
        ' The queued selection answers the command's prompt for objects.
        doc.Editor.PreparedResults.Enqueue(New PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(ids)))

        Call New Commands().tortetorShowObjectExtents()

        Using tr = doc.Database.TransactionManager.StartTransaction()
            ' The rectangle is the last entity appended to model space.
            Dim rect As Polyline = ModelSpace(doc.Database, tr).Last()
            Assert.True(rect.Closed)
            ' The corners run from the lower left, up, across and down: -2,0, -2,12, 10,12, 10,0.
            Assert.Equal({New Point2d(-2, 0), New Point2d(-2, 12), New Point2d(10, 12), New Point2d(10, 0)}, Enumerable.Range(0, rect.NumberOfVertices).Select(Function(i) rect.GetPoint2dAt(i)))
            Assert.Equal(GarbeRenDefaults.ObjectExtentLayerName, rect.Layer)
            Dim ext As DBDictionary = tr.GetObject(rect.ExtensionDictionary, OpenMode.ForRead)
            Assert.True(ext.Contains(GarbeRenDefaults.ObjectExtentDictName))
        End Using
    End Sub

    <Fact>
    Public Sub DontMirrorMarksTheDrawnPolylineAndLabelsIt()
        Dim doc = OpenDrawing()
        ' The two answers are the opposite corners of the outline.
        doc.Editor.PreparedResults.Enqueue(New PromptPointResult(PromptStatus.OK, New Point3d(0, 0, 0)))
        doc.Editor.PreparedResults.Enqueue(New PromptPointResult(PromptStatus.OK, New Point3d(40, 30, 0)))

        Call New Commands().tortetorDontMirror()

        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim ents = ModelSpace(doc.Database, tr)
            Dim pl = Assert.Single(ents.OfType(Of Polyline)())
            Assert.Equal(GarbeRenDefaults.DontMirrorLayerName, pl.Layer)
            Dim ext As DBDictionary = tr.GetObject(pl.ExtensionDictionary, OpenMode.ForRead)
            Assert.True(ext.Contains(GarbeRenDefaults.DontMirrorDictName))
            ' There are exactly two entities: the outline and its label.
            Assert.Equal(2, ents.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveOptionDataStripsTheOptionsBeforeItsClosingMessage()
        Dim doc = OpenDrawing(New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)))
        Dim ln As Entity
        Using tr = doc.Database.TransactionManager.StartTransaction()
            ln = ModelSpace(doc.Database, tr).Single()
        End Using
        DwgTools.SaveObjectOpt(ln, New ObjectOpt With {.Rule = "A", .ElseIfRule = "", .ElseIfLayer = New LayerModel()}, doc.Database)
        Assert.NotNull(DwgTools.GetObjectOpt(ln, doc.Database))
        ' The selection answers the command's prompt for the objects to strip.
        doc.Editor.PreparedResults.Enqueue(New PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(ModelSpaceIds(doc.Database))))

        ' The closing message box is WPF, which cannot be shown here.
        Assert.Throws(Of InvalidOperationException)(Sub() Call New Commands().tortetorRemoveOptionData())

        ' The option is gone even though the command then threw, so stripping happens before the
        ' message.
        Assert.Null(DwgTools.GetObjectOpt(ln, doc.Database))
    End Sub

    ''' <summary>
    ''' Opens its own transaction only to read the model-space ids.
    ''' </summary>
    Private Shared Function ModelSpaceIds(db As Database) As ObjectId()
        Using tr = db.TransactionManager.StartTransaction()
            Return ModelSpace(db, tr).Select(Function(e) e.ObjectId).ToArray()
        End Using
    End Function
End Class
