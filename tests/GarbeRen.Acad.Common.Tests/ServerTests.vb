Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

''' <summary>
''' The job server's Idle loop, as it runs once tortetorStartServer has passed the server licence
''' check (which stays refused here): the tests start behind it, at the Idle handler.
''' </summary>
Public Class ServerTests

    Private Shared Function UseQueue(spec As String) As String
        Dim queue = Path.Combine(Path.GetDirectoryName(spec), "Queue")
        GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName, queue)
        Return queue
    End Function

    <Fact>
    Public Sub AnIdleServerSolvesAQueuedOptionSetJobAndLogsItInTheHistoryAndTheSolveIndex()
        Dim spec = NewProject()
        Dim src = Path.Combine(Path.GetDirectoryName(spec), "Elements", "Floor.dwg")
        NewDrawing("A", "B", "").SaveAs(src, DwgVersion.Current)
        Dim queue = UseQueue(spec)
        Dim ost = GarbeRenXml.GetOptSets(spec)(0)
        Dim fm As New FileModel("Floor", "Elements", src, FileCategory.Elements)
        ' The note Solve Option Sets queues for the server.
        DispatchTools.CreateMasterSetDispatchNote(spec, queue, ost, New List(Of FileModel) From {fm}, False)

        ServerTools.OnIdle(Nothing, EventArgs.Empty)

        Using solved As New Database(False, True)
            solved.ReadDwgFile(Path.Combine(Path.GetDirectoryName(src), GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, "A.G2", "Floor-A.G2.dwg"), FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Assert.Equal({"A", ""}, RulesIn(solved))
        End Using
        Assert.Single(Directory.GetFiles(Path.Combine(queue, "Complete"), "garberen.dispatch.note.*.xml"))
        Assert.Empty(Directory.GetFiles(queue, "*.xml"))
        ' The solve index (SQLite, beside garberen.xml) dates the drawing's solve for the set.
        Dim solvedOn = GarbeRenSQL.GetSolveLogDate(Path.Combine(Path.GetDirectoryName(spec), "garberen.s3db"), New SolveItem(ost, fm))
        Assert.Equal(Date.Today, solvedOn.Date)
        ' The Solve History window lists the run.
        Dim history As New Views.SolveHistory()
        history.RefreshAll()
        Dim run = Assert.Single(history.SolveLogs)
        Assert.Equal("A.G2", run.OptionSet)
        Assert.Empty(run.ErrorMessages)
    End Sub
End Class
