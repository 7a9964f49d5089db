Imports System.IO
Imports Autodesk.AutoCAD.PlottingServices
Imports Xunit
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>Beside the sheet tests, whose set-up builds the project's sheet set.</summary>
Partial Public Class SheetTests

    <Fact>
    Public Sub PublishingTheCheckedSheetsHereHandsThePublisherOneListOfTheirDrawingsAndLayouts()
        Dim sheets = ProjectSheets()
        sheets.SelAllSheets(True)
        ' What Publish Selected Sheets does for sheets that passed its checks, published here as PDF.
        Dim entries As New DsdEntryCollection()
        For Each s In sheets.GetSelectedSheets()
            entries.Add(New DsdEntry With {.DwgName = s.FilePath, .Layout = s.LayoutName, .Title = s.LayoutName, .Nps = "", .NpsSourceDwg = ""})
        Next
        Dim output = Path.Combine(_dir, "Plan.pdf")
        GarbeRen.Acad.Common.SolveTools.Publish(Path.Combine(_dir, "publish.dsd"), entries, output, SheetType.MultiPdf, DateTime.MinValue)

        Dim published = CoreApp.Publisher.Published.Last()
        Assert.Equal(output, published.DestinationName)
        Assert.Equal(SheetType.MultiPdf, published.SheetType)
        ' Each sheet's original path is its own drawing.
        Assert.Equal({"S1|S1.dwg", "S2|S2.dwg"}, published.GetDsdEntryCollection().Select(Function(e) e.Layout & "|" & Path.GetFileName(e.NpsSourceDwg)))
    End Sub
End Class
