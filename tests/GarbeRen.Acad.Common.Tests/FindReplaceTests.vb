Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

''' <summary>
''' Each test builds a project with NewProject, runs one path of Find/Replace Rule, or the drawing
''' search used by Rename Project Files, and checks the outcome in the drawings, in garberen.xml and
''' in the report.
''' </summary>
Public Class FindReplaceTests

    <Fact>
    Public Sub FindAndReplaceRewritesTheRulesOfOpenAndClosedDrawingsAndOfTheSettings()
        Dim spec = NewProject()
        ' This is the .apj path of the project that NewProject leaves current; the settings calls
        ' and OpenProject need it alongside spec.
        Dim apj = ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path
        Dim porch = Path.Combine(Path.GetDirectoryName(spec), "Elements", "Porch.dwg")
        ' Porch is written to disk and never opened, so it covers the closed-drawing case; "BA" is
        ' there to show that an A inside a longer token is not replaced.
        NewDrawing("B or A", "BA").SaveAs(porch, DwgVersion.Current)
        ' Floor stays open as a document, so its rules have to change both in memory and in the
        ' file on disk.
        Dim doc = OpenDrawing("Floor", "A", "A and G2", "B")
        GarbeRenXml.EditFileOpt(spec, apj, New FileOpt(New FileModel("Porch", "Elements", porch, FileCategory.Elements)) With {.Rule = "A"})
        ' This rule is lower case, and the expected "NOT G3" shows that a rewritten rule comes
        ' back in upper case.
        GarbeRenXml.AddSolveRoutine(spec, New AcadSolveRoutine With {.Rule = "not A", .ActionString = "ZOOM E", .IsEnabled = True, .GUID = Guid.NewGuid().ToString()})
        Dim prj = ProjectBaseServices.Service.ProjectManager.OpenProject(OpenMode.ForRead, apj)

        ' The steps of the Find/Replace Rule command once its window is confirmed for all files.
        Dim v As New Views.BatchFindReplaceOptRule("a", "G3") With {.lspecFile = spec}
        v.ProjectFiles = ProjectTools.GetProjectFiles(spec, apj, True, True, Nothing)
        ' Selecting every file makes ProcessSelectedFiles visit both Floor and Porch.
        v.ProjectFiles.SelAllFiles(True)
        BatchFindAndReplaceOptionRuleTool.PrepareFindReplaceValues(v)
        Dim report As New List(Of String)
        Dim locked As New List(Of String)
        BatchFindAndReplaceOptionRuleTool.ProcessSelectedFiles(v, prj, spec, report, locked, New MyMessageFilter(), New ProgressMeter(), Nothing)
        ' This runs after the drawings and covers what spec holds: the file option and the solve
        ' routine checked below.
        BatchFindAndReplaceOptionRuleTool.ProcessGarbeRenSettings(v, New FileInfo(apj), spec, report, Nothing)

        ' Worked case: find "a" matches the token A in any case, so "A and G2" becomes "G3 AND
        ' G2", while "B", which has no A, is left as it was.
        Assert.Equal({"G3", "G3 AND G2", "B"}, RulesIn(doc.Database))
        Using floor As New Database(False, True)
            ' Reading the file back proves the open drawing was also saved, not only edited in
            ' memory.
            floor.ReadDwgFile(doc.Name, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Assert.Equal({"G3", "G3 AND G2", "B"}, RulesIn(floor))
        End Using
        Using closed As New Database(False, True)
            closed.ReadDwgFile(porch, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            ' "B or A" becomes "B OR G3" but "BA" stays, so only whole tokens match.
            Assert.Equal({"B OR G3", "BA"}, RulesIn(closed))
        End Using
        Assert.Equal("G3", GarbeRenXml.GetFileOpts(spec).Single().Rule)
        Assert.Equal("NOT G3", GarbeRenXml.GetSolveRoutines(spec).Single().Rule)
        ' Floor being open as a document does not put it on the locked list.
        Assert.Empty(locked)
    End Sub

    <Fact>
    Public Sub FindAndReplaceGetsPastABraceInALayerNameAndAPropertyValueThatNoLongerOpens()
        Dim spec = NewProject()
        Dim db = NewDrawing("B")
        ' This is the entity that carries the drawing's one object option (rule "B"); the property
        ' option is added to it.
        Dim ln As Entity = DwgTools.GetAllObjectOpts(Nothing, False, db)(0).Ent
        ' A property option that puts the line on layer Old, a layer erased since.
        Dim old = DwgTools.CreateLayer("Old", 1, db:=db)
        Dim po As New PropertyOpt(ln)
        ' The condition stores the Layer property as an ObjectId that points at Old.
        po.Conditions.Add(New PropertyOptCond(po, "A") With {.SelProperty = New PropertyModel("Layer") With {.IsObjectId = True}, .OptValueAsObjectIdModel = New ObjectIdModel(old, "Old")})
        DwgTools.SavePropertyOpt(ln, po, db)
        Using tr = db.TransactionManager.StartTransaction()
            ' After this erase, the saved condition's value points at an erased layer.
            tr.GetObject(old, OpenMode.ForWrite).Erase()
            tr.Commit()
        End Using
        ' The braces in this layer name have to come through to the report literally.
        DwgTools.CreateLayer("Roof {1}", 2, db:=db)
        Dim roof = DwgTools.GetLayers(db, True).Single(Function(l) l.Name = "Roof {1}")
        DwgTools.SaveLayerOpt(Nothing, roof.LayerTableRecord, New LayerOpt With {.Rule = "A", .ElseIfRule = "not A", .ElseIfLayer = New LayerModel() With {.Name = "0"}}, db)
        Dim file = Path.Combine(Path.GetDirectoryName(spec), "Elements", "Roof.dwg")
        db.SaveAs(file, DwgVersion.Current)

        Dim report As New List(Of String)
        ' Find and replace both carry spaces and lower case; the expected "G3" shows that they are
        ' trimmed and the result upper-cased.
        DwgTools.FindAndReplaceOptionRule(" a ", " g3 ", New FileModel("Roof", "Elements", file, FileCategory.Elements), Nothing, spec, report, db)

        Assert.Equal("G3", DwgTools.GetAllPropertyOpts(Nothing, False, db).Single().Conditions.Single().Rule)
        ' A layer option's report entry names its layer in brackets, and its Rule and ElseIfRule
        ' each get a separate entry.
        Assert.Contains("(Roof {1}) : Old = A    New = G3", report)
        Assert.Contains("(Roof {1}) : Old = not A    New = NOT G3", report)
    End Sub

    <Fact>
    Public Sub FindAndReplaceGetsPastABraceInTheDrawingPathOfAFileOption()
        Dim spec = NewProject()
        Dim apj = ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path
        Dim porch = Path.Combine(Path.GetDirectoryName(spec), "Elements", "Porch {Draft}.dwg")
        NewDrawing("B").SaveAs(porch, DwgVersion.Current)
        ' The drawing's file name itself contains braces.
        GarbeRenXml.EditFileOpt(spec, apj, New FileOpt(New FileModel("Porch {Draft}", "Elements", porch, FileCategory.Elements)) With {.Rule = "A"})

        Dim v As New Views.BatchFindReplaceOptRule("a", "G3") With {.lspecFile = spec}
        Dim report As New List(Of String)
        ' Only the settings are processed here; no drawing is selected.
        BatchFindAndReplaceOptionRuleTool.ProcessGarbeRenSettings(v, New FileInfo(apj), spec, report, Nothing)

        Assert.Equal("G3", GarbeRenXml.GetFileOpts(spec).Single().Rule)
        ' The report names the file by its path relative to the project folder, with the braces
        ' kept.
        Assert.Contains("(.\Elements\Porch {Draft}.dwg) : Old = A    New = G3", report)
    End Sub

    <Fact>
    Public Sub TheDrawingsWhoseXrefsARenameRepathsAreFoundWhateverTheCaseOfTheirExtension()
        Dim spec = NewProject()
        Dim elements = Path.Combine(Path.GetDirectoryName(spec), "Elements")
        NewDrawing("A").SaveAs(Path.Combine(elements, "Floor.dwg"), DwgVersion.Current)
        NewDrawing("B").SaveAs(Path.Combine(elements, "Porch.DWG"), DwgVersion.Current)
        ' This file has another extension and must not be returned.
        File.WriteAllText(Path.Combine(elements, "Notes.txt"), "")
        ' The files Rename Project Files walks to repath their xrefs.
        Dim found = ProjectTools.GetAllDrawingFiles(New DirectoryInfo(elements)).Select(Function(f) f.Name).OrderBy(Function(n) n)
        ' OrderBy keeps the check independent of enumeration order; "Porch.DWG" counts as a
        ' drawing despite its upper-case extension.
        Assert.Equal({"Floor.dwg", "Porch.DWG"}, found)
    End Sub
End Class
