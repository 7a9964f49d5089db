Imports System.IO
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

''' <summary>
''' The SQLite solve history (GarbeRenSQL) on the system's libsqlite3.
''' </summary>
Public Class SolveLogTests

    ''' <summary>
    ''' Builds a solve item whose option set gets the code as both of its first two arguments, with
    ''' the file path as the source.
    ''' </summary>
    Private Shared Function Item(code As String, file As String) As SolveItem
        Return New SolveItem(New OptSet(code, code), New FileModel With {.FilePath = file})
    End Function

    <Fact>
    Public Sub SolveLog_KeepsOneDatePerCodeAndFile()
        Dim dir = TestFiles.NewDir()
        Dim db = Path.Combine(dir, "garberen.s3db")
        Dim si = Item("A1", Path.Combine(dir, "Plans", "plan.dwg"))

        ' Nothing has been logged for this code and file yet, so the lookup gives Date.MinValue.
        Assert.Equal(Date.MinValue, GarbeRenSQL.GetSolveLogDate(db, si))
        GarbeRenSQL.AddSolveLogItem(db, si)
        ' A second entry for the same file, with a code that differs only in case.
        GarbeRenSQL.AddSolveLogItem(db, Item("a1", si.SourceFile.FilePath))

        Dim solved = GarbeRenSQL.GetSolveLogDate(db, si)
        Assert.True((Date.Now - solved).TotalMinutes < 5, $"solve date {solved}")
        ' Another code on the same file has no entry of its own.
        Assert.Equal(Date.MinValue, GarbeRenSQL.GetSolveLogDate(db, Item("B2", si.SourceFile.FilePath)))
    End Sub

End Class
