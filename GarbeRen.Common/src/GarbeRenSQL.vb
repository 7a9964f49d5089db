' Keeps solve records in a SQLite database file. The SolveLog table stores when each option set
' was last solved for a source file, and the SolveIndex table lists option-set and file pairs.
' File paths are stored relative to the database path through Tools.GetRelativePath and resolved
' back to full paths when read. Each method opens its own connection and swallows exceptions
' raised inside its Try, so a query failure yields defaults or no rows. Opening the connection
' happens before the Try, so a failure there still reaches the caller.
Imports GarbeRen.Common.Models
Imports System.Data.SQLite
Imports System.IO
Imports System.Xml.Linq

Public Module GarbeRenSQL

    ''' <summary>
    ''' Works as an upsert: the matching row is deleted case-insensitively and a fresh one is
    ''' inserted, so this method leaves at most one row per code and path.
    ''' </summary>
    Public Sub AddSolveLogItem(ByVal path As String, ByVal si As SolveItem)

        Dim sourcefile As String = Tools.GetRelativePath(si.SourceFile.FilePath, path)

        Dim SQLiteconnection As New SQLiteConnection("Data Source=" + path + "; Version=3;")
        SQLiteconnection.Open()

        Try
            Dim SQLitecommand As SQLiteCommand
            SQLitecommand = SQLiteconnection.CreateCommand

            ' Created on demand so the first write to a new database file succeeds.
            SQLitecommand.CommandText = "CREATE TABLE IF NOT EXISTS SolveLog (OptionSetCode TEXT, FilePath TEXT, DateSolved TEXT);"
            SQLitecommand.ExecuteNonQuery()

            SQLitecommand.CommandText = "DELETE FROM SolveLog WHERE LOWER(OptionSetCode) = @code AND LOWER(FilePath) = @path;"
            SQLitecommand.Parameters.AddWithValue("@code", si.OptSet.Code.ToLower)
            SQLitecommand.Parameters.AddWithValue("@path", sourcefile.ToLower)
            SQLitecommand.ExecuteNonQuery()

            ' The command object is reused, so the old parameters must go. The insert binds the
            ' original casing, while lookups compare lowered values.
            SQLitecommand.Parameters.Clear()
            SQLitecommand.CommandText = "INSERT INTO SolveLog (OptionSetCode, FilePath, DateSolved) VALUES (@code, @path, @date);"
            SQLitecommand.Parameters.AddWithValue("@code", si.OptSet.Code)
            SQLitecommand.Parameters.AddWithValue("@path", sourcefile)
            ' Quoting the colons keeps them literal regardless of the culture's time separator,
            ' giving sortable 24-hour text that GetDateTime can parse back.
            SQLitecommand.Parameters.AddWithValue("@date", Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss"))
            SQLitecommand.ExecuteNonQuery()

        Catch ex As Exception

        End Try

        SQLiteconnection.Close()

    End Sub

    ''' <summary>
    ''' Returns the default Date (DateTime.MinValue) when there is no row, no table, or an error. If
    ''' several rows match, the last one read wins.
    ''' </summary>
    Public Function GetSolveLogDate(ByVal path As String, ByVal si As SolveItem) As Date

        Dim d As Date = Nothing

        Dim sourcefile As String = Tools.GetRelativePath(si.SourceFile.FilePath, path)

        Dim SQLiteconnection As New SQLiteConnection("Data Source=" + path + "; Version=3;")
        SQLiteconnection.Open()

        Try
            Dim SQLitecommand As SQLiteCommand
            SQLitecommand = SQLiteconnection.CreateCommand

            SQLitecommand.CommandText = "SELECT DateSolved FROM SolveLog WHERE LOWER(OptionSetCode) = @code AND LOWER(FilePath) = @path;"
            SQLitecommand.Parameters.AddWithValue("@code", si.OptSet.Code.ToLower)
            SQLitecommand.Parameters.AddWithValue("@path", sourcefile.ToLower)
            Using r As SQLiteDataReader = SQLitecommand.ExecuteReader
                Do While r.Read
                    d = r.GetDateTime(0)
                Loop
            End Using

        Catch ex As Exception

        End Try

        SQLiteconnection.Close()

        Return d

    End Function

    ''' <summary>
    ''' Replaces the whole index with the given list. The command text is set once and only the
    ''' parameters change per item.
    ''' </summary>
    Public Sub SaveSolveIndex(ByVal path As String, ByVal sis As List(Of SolveItem))

        Dim SQLiteconnection As New SQLiteConnection("Data Source=" + path + "; Version=3;")
        SQLiteconnection.Open()

        Try
            Dim SQLitecommand As SQLiteCommand
            SQLitecommand = SQLiteconnection.CreateCommand

            SQLitecommand.CommandText = "CREATE TABLE IF NOT EXISTS SolveIndex (OptionSetCode TEXT, FilePath TEXT);"
            SQLitecommand.ExecuteNonQuery()

            ' One explicit transaction around the delete and the loop commits once instead of once
            ' per row, and a failed insert leaves the old index in place.
            SQLitecommand.CommandText = "BEGIN TRANSACTION;"
            SQLitecommand.ExecuteNonQuery()

            SQLitecommand.CommandText = "DELETE FROM SolveIndex;"
            SQLitecommand.ExecuteNonQuery()
            SQLitecommand.CommandText = "INSERT INTO SolveIndex (OptionSetCode, FilePath) VALUES (@code, @path);"
            For Each si As SolveItem In sis
                Dim SQLiteFilePath As String = Tools.GetRelativePath(si.SourceFile.FilePath, path)
                SQLitecommand.Parameters.Clear()
                SQLitecommand.Parameters.AddWithValue("@code", si.OptSet.Code)
                SQLitecommand.Parameters.AddWithValue("@path", SQLiteFilePath)
                SQLitecommand.ExecuteNonQuery()
            Next
            SQLitecommand.Parameters.Clear()
            SQLitecommand.CommandText = "COMMIT;"
            SQLitecommand.ExecuteNonQuery()


        Catch ex As Exception

        End Try

        SQLiteconnection.Close()

    End Sub

    ''' <summary>
    ''' The lspec XML is loaded once, outside the Try, so a missing or malformed file throws to the
    ''' caller rather than giving an empty list.
    ''' </summary>
    Public Function GetSolveIndex(ByVal s3db As String, ByVal lspecfile As String) As List(Of SolveItem)

        Dim xdoc As XDocument = XDocument.Load(lspecfile)

        Dim sis As New List(Of SolveItem)

        Dim SQLiteconnection As New SQLiteConnection("Data Source=" + s3db + "; Version=3;")
        SQLiteconnection.Open()

        Try
            Dim SQLitecommand As SQLiteCommand
            SQLitecommand = SQLiteconnection.CreateCommand

            SQLitecommand.CommandText = "SELECT OptionSetCode, FilePath FROM SolveIndex;"
            Using r As SQLiteDataReader = SQLitecommand.ExecuteReader
                Do While r.Read

                    Dim solveitem_isvalid As Boolean = True

                    Dim solveOS As OptSet = New OptSet
                    solveOS.Code = r.GetString(0)
                    ' GetOptSet returns Nothing when the code is absent from the lspec document.
                    solveOS = GarbeRenXml.GetOptSet(xdoc, solveOS, False)

                    If (solveOS Is Nothing) Then
                        ' The stale entry is kept with just its code and IsValid set to False, so
                        ' callers can see index rows that no longer match the lspec.
                        solveOS = New OptSet
                        solveOS.Code = r.GetString(0)
                        solveitem_isvalid = False
                    End If

                    Dim siFile As String = r.GetString(1)
                    ' The stored path is relative to the database file, so it is resolved against
                    ' that file's folder, keeping any parent steps.
                    Dim osFile As New FileModel
                    osFile.FilePath = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(s3db)), siFile))

                    Dim newsis As New SolveItem(solveOS, osFile, Nothing, Nothing)
                    newsis.IsValid = solveitem_isvalid

                    sis.Add(newsis)

                Loop
            End Using

        Catch ex As Exception

        End Try

        SQLiteconnection.Close()

        Return sis


    End Function

End Module
