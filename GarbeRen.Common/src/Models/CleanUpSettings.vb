Namespace Models

    ''' <summary>
    ''' The clean-up choices stored in garberen.xml, one flag per kind of file.
    ''' </summary>
    Public Class CleanUpSettings
        Public Property IsProjectFileSelected As Boolean
        Public Property IsSheetsFileSelected As Boolean
        Public Property IsXMLFileSelected As Boolean
        Public Property IsSelectAllSelected As Boolean
        Public Property IsBackupSolvedFilesSelected As Boolean
        Public Property IsSolvedXMLFileSelected As Boolean
        Public Property IsSolveHistoryXMLFileSelected As Boolean
        Public Property IsBackupRevitFilesSelected As Boolean
        Public Property IsPostBackupRevitFilesSelected As Boolean
    End Class

End Namespace
