Imports System.IO
Imports ACSMCOMPONENTSLib
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.SSM.Models
Imports GarbeRen.Common
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration
Imports Xunit

' The sheet tools work on the current project and its one open sheet set at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit creates a new instance for each test, so each test runs against its own project folder and
''' sheet set, built by the constructor.
''' </summary>
Public Class SheetTests

    Shared Sub New()
        ' The shared constructor runs once: it loads appsettings.json from the test folder and
        ' points the file log into the temp folder before LogService starts.
        Dim config = New ConfigurationBuilder().SetBasePath(AppDomain.CurrentDomain.BaseDirectory).AddJsonFile("appsettings.json").Build()
        config("Logging:FileLogging:LogFilePath") = Path.Combine(Path.GetTempPath(), "garberen-ssm-tests", "log.txt")
        LogService.Initialize(config, "Tests", "GarbeRen for AutoCAD", "1.0", "AutoCAD Architecture", "24.3")
    End Sub

    Private _dir As String
    Private _set As AcSmSheetSet

    ''' <summary>
    ''' A current project Plan.apj with its sheet set Plan.dst, whose new sheets go to Sheets: subset
    ''' A holds sheet A1 (Sheets\A\S1.dwg); the root holds A2 (Sheets\S2.dwg, which shows option set
    ''' A.G2 of a floor plan) and an unnumbered sheet (Sheets\S3.dwg).
    ''' </summary>
    Public Sub New()
        ' A new GUID-named folder keeps each test's files apart.
        _dir = Path.Combine(Path.GetTempPath(), "garberen-ssm-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(_dir, "Sheets", "A"))
        Dim apj = Path.Combine(_dir, "Plan.apj")
        File.WriteAllText(apj, "<Project/>")
        ProjectBaseServices.Service.ProjectManager.SetCurrentProject(apj)
        GarbeRenXml.CreateNewFileIfDontExist(Path.Combine(_dir, "garberen.xml"))

        _set = New AcSmSheetSetMgr().CreateDatabase(Path.Combine(_dir, "Plan.dst"), "", True).GetSheetSet()
        ' New sheets are placed under Sheets, which is why a sheet pasted into subset B lands in
        ' Sheets, B.
        Dim loc As New AcSmFileReference()
        loc.InitNew(_set)
        loc.SetFileName(Path.Combine(_dir, "Sheets"))
        _set.SetNewSheetLocation(loc)
        AddSheet(_set.CreateSubset("A", ""), Path.Combine(_dir, "Sheets", "A", "S1.dwg"), "S1", "A1", "Plan")
        ' The xref path names option set A.G2 of the solved floor plan; the sheet list reads this
        ' sheet's solve item from it.
        AddSheet(_set, Path.Combine(_dir, "Sheets", "S2.dwg"), "S2", "A2", "Front", "..\Elements\SOLVED SETS\A.G2\Floor-A.G2.dwg")
        ' The empty number leaves S3 unnumbered, and the sheet list leaves it out.
        AddSheet(_set, Path.Combine(_dir, "Sheets", "S3.dwg"), "S3", "", "Draft")
    End Sub

    Private Shared Sub AddSheet(subset As AcSmSubset, dwg As String, layout As String, number As String, title As String, ParamArray xrefs As String())
        Using db As New Database(True, True)
            Dim prev = HostApplicationServices.WorkingDatabase
            ' LayoutManager.Current works on the working database, so db is made the working
            ' database only for CreateLayout.
            HostApplicationServices.WorkingDatabase = db
            LayoutManager.Current.CreateLayout(layout)
            HostApplicationServices.WorkingDatabase = prev
            For Each x In xrefs
                ' Each xref is named after its file name without the extension.
                db.AttachXref(x, Path.GetFileNameWithoutExtension(x))
            Next
            db.SaveAs(dwg, DwgVersion.Current)
        End Using
        ' The sheet is imported from a layout reference that names the drawing and the layout.
        Dim ref As New AcSmAcDbLayoutReference()
        ref.InitNew(subset)
        ref.SetFileName(dwg)
        ref.SetName(layout)
        Dim sheet = subset.ImportSheet(ref)
        sheet.SetNumber(number)
        sheet.SetTitle(title)
        subset.InsertComponentAfter(sheet, Nothing)
    End Sub

    Private Function ProjectSheets() As SubsetModel
        Return SheetTools.GetProjectSheets(XDocument.Load(Path.Combine(_dir, "garberen.xml")), True)
    End Function

    ''' <summary>
    ''' Without a licence, Initialize throws AutoCAD's runtime exception, and IsBP2LSA on the
    ''' plugin's lv stays false.
    ''' </summary>
    <Fact>
    Public Sub WithoutALicenceInitializeStops()
        Dim plugin As New MyPlugin()
        Assert.Throws(Of Autodesk.AutoCAD.Runtime.Exception)(Sub() plugin.Initialize())
        Assert.False(GarbeRen.Common.QLM.LicenseTools.IsBP2LSA(plugin.lv))
    End Sub

    <Fact>
    Public Sub TheSheetListToPublishHoldsTheNumberedSheetsWithTheOptionSetsTheyShow()
        Dim sheets = ProjectSheets()

        ' There is one root subset for the sheet set. Inside it is subset A with A1, and A2 stands
        ' alone at root level because S3 has no number.
        Dim root = Assert.Single(sheets.Subsets)
        Assert.Equal("Plan", root.Name)
        Assert.Equal("A1", Assert.Single(Assert.Single(root.Subsets).Sheets).SheetNumber)
        Dim front = Assert.Single(root.Sheets)
        Assert.Equal("A.G2", Assert.Single(front.SolveItems).OptSet.Code)

        ' What the publish command turns into drawing-set entries: file and layout of each checked sheet.
        sheets.SelAllSheets(True)
        ' Paths are made relative by cutting off the Sheets folder and its separator; S3 is not
        ' among the checked sheets.
        Assert.Equal({"A" & Path.DirectorySeparatorChar & "S1.dwg|S1", "S2.dwg|S2"},
                     sheets.GetSelectedSheets().Select(Function(s) s.FilePath.Substring(Path.Combine(_dir, "Sheets").Length + 1) & "|" & s.LayoutName))
    End Sub

    <Fact>
    Public Sub PastingASheetCopiesItsDrawingIntoTheSubsetAndNumbersARepeat()
        ' Subsets(0) of the root is subset A, and its only sheet is A1.
        Dim plan = Assert.Single(Assert.Single(ProjectSheets().Subsets).Subsets(0).Sheets)
        Dim target = _set.CreateSubset("B", "")

        SheetTools.PasteSheets(target, New List(Of SheetModel) From {plan})
        ' The same sheet is pasted twice; the second copy gets (1) added to its title, layout and
        ' drawing name, while its number repeats.
        SheetTools.PasteSheets(target, New List(Of SheetModel) From {plan})

        Dim pasted As New List(Of AcSmSheet)
        ' The enumerator returns Nothing after the last sheet, which ends the loop.
        Dim it = target.GetSheetEnumerator()
        Dim c = it.Next()
        While c IsNot Nothing
            pasted.Add(c)
            c = it.Next()
        End While
        Assert.Equal({"A1 Plan S1", "A1 Plan(1) S1(1)"}, pasted.Select(Function(s) $"{s.GetNumber()} {s.GetTitle()} {s.GetLayout().GetName()}"))
        Dim copy = Path.Combine(_dir, "Sheets", "B", "S1(1).dwg")
        Using db As New Database(False, True)
            db.ReadDwgFile(copy, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using tr = db.TransactionManager.StartTransaction()
                Dim layouts As DBDictionary = tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead)
                ' The copied drawing's own layout is renamed as well, to match the sheet's layout
                ' name.
                Assert.True(layouts.Contains("S1(1)"))
            End Using
        End Using
    End Sub
End Class
