' Creates a SolveLotDao for the given path, with nothing else added.
Imports GarbeRen.DataIsolation.DAOs
Public Class SolveLotFactory
    Public Shared Function Create(path As String) As SolveLotDao
        Return New SolveLotDao(path)
    End Function
End Class
