' Reports a file as locked when opening it for read-write with no sharing throws an IOException,
' including the FileNotFoundException for a missing file.
Partial Public Module SolveTools

#Region "File Lock"
    Public Function IsFileLocked(ByVal filePath As String) As Boolean
        Try
            Using fStream As IO.FileStream = IO.File.Open(filePath, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                fStream.Close()
            End Using
        Catch ex As IO.IOException
            Return True
        End Try
        Return False
    End Function
#End Region
End Module
