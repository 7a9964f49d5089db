' Creates a LotJobSummaryDao for a path and delegate, passing both through unchanged.
Imports GarbeRen.DataIsolation.DAOs
Public Class LotJobSummaryFactory
    Public Shared Function Create(path As String, getOptSel As LotJobSummaryDao.GetOptSelDelegate) As LotJobSummaryDao
        Return New LotJobSummaryDao(path, getOptSel)
    End Function
End Class
