Imports System.IO
Imports GarbeRen.Common
Imports GarbeRen.DataIsolation
Imports GarbeRen.DataIsolation.DTOs
Imports Xunit

''' <summary>
''' The Revit add-in's remote jobs in the dispatch queue: QC option-set and multifamily notes, written
''' by the DataIsolation DAO as the add-in writes them, are claimed by a Revit server only.
''' </summary>
Public Class RevitJobTests

    <Fact>
    Public Sub QcAndMultifamilyNotes_AreTakenByARevitServer()
        Dim dir = TestFiles.NewDir()
        Dim queue = Directory.CreateDirectory(Path.Combine(dir, "Queue"))

        Dim mf As New DispatchNoteDto With {
            .IsRevitJob = True, .JobId = "mf-1", .JobName = "Block A", .CreatedBy = "tester",
            .JobType = Enums.JobType.Multifamily, .JobPriority = Enums.JobPriority.Normal,
            .MultifamilyUnits = New List(Of MultifamilyUnitDto) From {New MultifamilyUnitDto With {.UnitNumber = 1, .UnitTitle = "Unit 1"}}}
        DispatchNoteDaoFactory.Create(Path.Combine(queue.FullName, DispatchTools.DispatchNotePrefix & "mf-1.xml")).CreateMultifamilyDispatchNote(mf)

        Assert.Null(DispatchTools.GetNextDispatchNote(ServerType.AutoCAD, queue))
        Dim dn = DispatchTools.GetNextDispatchNote(ServerType.Revit, queue)
        Assert.Equal(JobType.Multifamily, dn.JobType)
        ' The server's multifamily job reads the units from the note itself.
        Assert.Equal("Unit 1", Assert.Single(DispatchNoteDaoFactory.Create(dn.DispatchNoteFile.FullName).GetDispatchNote(True).MultifamilyUnits).UnitTitle)
        dn.DispatchNoteFile.Delete()

        Dim qc As New DispatchNoteDto With {
            .IsRevitJob = True, .JobId = "qc-1", .JobName = "A.G2", .CreatedBy = "tester", .Source = Enums.JobSource.GarbeRen,
            .JobType = Enums.JobType.QcMasterSet, .JobPriority = Enums.JobPriority.Normal,
            .GarbeRenFile = New FileInfo(TestFiles.NewSpec(dir))}
        Dim dao = DispatchNoteDaoFactory.Create(Path.Combine(queue.FullName, DispatchTools.DispatchNotePrefix & "qc-1.xml"))
        dao.SaveDispatchNote(dao.CreateDispatchNote(qc))

        Assert.Null(DispatchTools.GetNextDispatchNote(ServerType.AutoCAD, queue))
        dn = DispatchTools.GetNextDispatchNote(ServerType.Revit, queue)
        Assert.Equal(JobType.QcMasterSet, dn.JobType)
        Assert.Equal("A.G2", dn.JobName)
    End Sub

End Class
