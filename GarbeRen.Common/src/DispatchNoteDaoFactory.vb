' Builds a DispatchNoteDao for a path, passing the optional delegate through unchanged, so
' omitting it gives the DAO Nothing.
Imports GarbeRen.DataIsolation.DAOs
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class DispatchNoteDaoFactory
    Public Shared Function Create(path As String, Optional getOptSet As DispatchNoteDao.GetOptSetDelegate = Nothing) As DispatchNoteDao
        Return New DispatchNoteDao(path, getOptSet)
    End Function
End Class
