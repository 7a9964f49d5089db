Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml.Linq
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs

''' <summary>
''' The garberen.xml members the Revit add-in calls: the Autodesk Docs settings, the per-user
''' option-set and preview selections, option links, project details and detail settings. Like
''' GarbeRenXml.Data.vb, each binds the DAOs to the file it is given and passes the call on.
''' </summary>
Partial Public Module GarbeRenXml

#Region "Autodesk Docs settings (attributes of the AutodeskDocs element)"
    ''' <summary>
    ''' Every Autodesk Docs getter goes through here. UseFile(path) runs before the DAO call so the
    ''' read targets the file at path, and create is handed to the DAO unchanged.
    ''' </summary>
    Private Function GetAutodeskDocsValue(path As String, name As String, Optional create As Boolean = False) As String
        UseFile(path)
        Return autodeskDocsAttributeDao.GetAutodeskDocsAttributeValue(name, create)
    End Function

    Private Sub SaveAutodeskDocsValue(path As String, name As String, value As String)
        UseFile(path)
        autodeskDocsAttributeDao.SaveAutodeskDocsAttributeValue(name, value)
    End Sub

    ''' <summary>An unset or unreadable flag reads as False.</summary>
    Private Function GetAutodeskDocsFlag(path As String, name As String, Optional create As Boolean = False) As Boolean
        ' Boolean.TryParse leaves value False when parsing fails and ignores case, so "true" or
        ' "TRUE" read as True, while "yes", "1" or Nothing read as False.
        Dim value As Boolean
        Boolean.TryParse(GetAutodeskDocsValue(path, name, create), value)
        Return value
    End Function

    ''' <summary>
    ''' Hub, project and folder selections are plain string IDs stored under SelHub, SelProject and
    ''' SelFolder, with no parsing on either side.
    ''' </summary>
    Public Function GetAutodeskDocsSelHubSettings(path As String) As String
        Return GetAutodeskDocsValue(path, "SelHub")
    End Function

    Public Sub SaveAutodeskDocsSelHubSettings(path As String, hubId As String)
        SaveAutodeskDocsValue(path, "SelHub", hubId)
    End Sub

    Public Function GetAutodeskDocsSelProjectSettings(path As String) As String
        Return GetAutodeskDocsValue(path, "SelProject")
    End Function

    Public Sub SaveAutodeskDocsSelProjectSettings(path As String, projectId As String)
        SaveAutodeskDocsValue(path, "SelProject", projectId)
    End Sub

    Public Function GetAutodeskDocsSelFolderSettings(path As String) As String
        Return GetAutodeskDocsValue(path, "SelFolder")
    End Function

    Public Sub SaveAutodeskDocsSelFolderSettings(path As String, folderId As String)
        SaveAutodeskDocsValue(path, "SelFolder", folderId)
    End Sub

    Public Function GetAutodeskDocsEnableVersionLimitSettings(path As String) As Boolean
        Return GetAutodeskDocsFlag(path, "EnableVersionLimit")
    End Function

    Public Sub SaveAutodeskDocsEnableVersionLimitSettings(path As String, enable As Boolean)
        ' Boolean.ToString writes "True" or "False", which GetAutodeskDocsFlag parses back.
        SaveAutodeskDocsValue(path, "EnableVersionLimit", enable.ToString())
    End Sub

    ''' <summary>An unset or non-numeric count reads as 0.</summary>
    Public Function GetAutodeskDocsMaxSolvedProjectsToKeepSettings(path As String) As Integer
        ' Integer.TryParse tolerates surrounding spaces, so " 7 " reads as 7. "7.5" or a value
        ' above Integer.MaxValue leaves count at 0.
        Dim count As Integer
        Integer.TryParse(GetAutodeskDocsValue(path, "MaxSolvedProjectsToKeep"), count)
        Return count
    End Function

    Public Sub SaveAutodeskDocsMaxSolvedProjectsToKeepSettings(path As String, count As Integer)
        ' The count is written as a plain decimal string so the getter's Integer.TryParse reads it
        ' back. A saved 0 and an unset value look the same on read.
        SaveAutodeskDocsValue(path, "MaxSolvedProjectsToKeep", count.ToString())
    End Sub

    ''' <summary>
    ''' The flag GarbeRenXmlService.SaveXdoc reads to skip the backup copy.
    ''' </summary>
    Public Function GetAutodeskDocsDisableBackupGarberenXMLSettings(path As String, Optional create As Boolean = False) As Boolean
        ' Of the flag getters, only this one lets the caller pass create through to the DAO.
        Return GetAutodeskDocsFlag(path, "DisableBackupGarberenXML", create)
    End Function

    Public Sub SaveAutodeskDocsDisableBackupGarberenXMLSettings(path As String, disable As Boolean)
        SaveAutodeskDocsValue(path, "DisableBackupGarberenXML", disable.ToString())
    End Sub

    Public Function GetAutodeskDocsIncludeNonRevitFileInACCUploadSettings(path As String) As Boolean
        Return GetAutodeskDocsFlag(path, "IncludeNonRevitFileInACCUpload")
    End Function

    Public Sub SaveAutodeskDocsIncludeNonRevitFileInACCUploadSettings(path As String, include As Boolean)
        SaveAutodeskDocsValue(path, "IncludeNonRevitFileInACCUpload", include.ToString())
    End Sub
#End Region

#Region "Per-user option-set and preview selections"
    ''' <summary>
    ''' Per-user selections go through UserData(userPath) rather than UseFile and the module DAOs
    ''' used by the project-file members.
    ''' </summary>
    Public Function GetUserOptSetSels(userPath As String) As List(Of OptSet)
        Dim mapper As New OptSetMapper()
        ' One mapper converts each DTO to an OptSet in the order the DAO returns them. ToList
        ' makes the result a new list that callers can change.
        Return UserData(userPath).GetUserOptSetSels().Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function

    Public Sub SaveUserOptSetSels(userPath As String, optSets As IEnumerable(Of OptSet))
        Dim mapper As New OptSetMapper()
        ' The DTO list is built before the save call. A Nothing optSets throws from Select before
        ' the DAO is called.
        UserData(userPath).SaveUserOptSetSels(optSets.Select(Function(o) mapper.MapToDto(o)).ToList())
    End Sub

    ''' <summary>
    ''' This has the same shape as the plain option-set pair, but reads the QC selection list, which
    ''' is stored and read separately.
    ''' </summary>
    Public Function GetUserQcOptSetSels(userPath As String) As List(Of OptSet)
        Dim mapper As New OptSetMapper()
        Return UserData(userPath).GetUserQcOptSetSels().Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function

    Public Sub SaveUserQcOptSetSels(userPath As String, optSets As IEnumerable(Of OptSet))
        Dim mapper As New OptSetMapper()
        UserData(userPath).SaveUserQcOptSetSels(optSets.Select(Function(o) mapper.MapToDto(o)).ToList())
    End Sub

    Public Function GetUserOptSetFileSels(userPath As String) As List(Of String)
        ' ToList copies the stored selections into a new list.
        Return UserData(userPath).GetUserOptSetFileSels().ToList()
    End Function

    Public Sub SaveUserOptSetFileSels(userPath As String, fileSels As IEnumerable(Of String))
        UserData(userPath).SaveUserOptSetFileSels(fileSels.ToList())
    End Sub

    ''' <summary>
    ''' The four scope-box preview flags are read one at a time, and none has a save counterpart
    ''' here.
    ''' </summary>
    Public Function GetUserScopeBoxPreview3DOnlySel(userPath As String) As Boolean
        Return UserData(userPath).GetUserScopeBoxPreview3DOnlySel()
    End Function

    Public Function GetUserScopeBoxPreview3DActiveSel(userPath As String) As Boolean
        Return UserData(userPath).GetUserScopeBoxPreview3DActiveSel()
    End Function

    Public Function GetUserScopeBoxPreview3DSelectedSel(userPath As String) As Boolean
        Return UserData(userPath).GetUserScopeBoxPreview3DSelectedSel()
    End Function

    Public Function GetUserScopeBoxPreview3DAllPlansSel(userPath As String) As Boolean
        Return UserData(userPath).GetUserScopeBoxPreview3DAllPlansSel()
    End Function
#End Region

#Region "Project details, exclusions, detail settings, QC option sets"
    Public Sub SaveProjectDetails(path As String, fileName As String, cats As IEnumerable(Of ProjectDetailsCategory))
        UseFile(path)
        Dim mapper As New ProjectDetailsCategoryMapper()
        ' Categories are mapped to DTOs up front and passed to the DAO together with fileName.
        projectDetailsCategoryDao.SaveProjectDetails(fileName, cats.Select(Function(c) mapper.MapToDto(c)).ToList())
    End Sub

    Public Sub SavePostLotExcludeFilesAndFolders(path As String, files As IEnumerable(Of FileInfo))
        UseFile(path)
        ' FileInfo entries are passed as a materialised list, without mapping.
        excludeFilesFoldersDao.SavePostLotExcludeFilesAndFolders(files.ToList())
    End Sub

    Public Function GetRevitDetailSettings(path As String) As RevitDetailSettingsModelDto
        UseFile(path)
        ' Detail settings stay in DTO form both ways, with no mapper involved.
        Return revitDetailSettingDao.GetDetailSettings()
    End Function

    Public Sub SaveRevitDetailSettings(path As String, detailSettings As RevitDetailSettingsModelDto)
        UseFile(path)
        revitDetailSettingDao.SaveDetailSettings(detailSettings)
    End Sub

    ''' <summary>The stored QC option set with item's code, with its options; Nothing if none.</summary>
    Public Function GetQcOptionSetItem(path As String, item As QcOptionSetItem) As QcOptionSetItem
        UseFile(path)
        Dim mapper As New QcOptionSetItemMapper()
        ' item is mapped to a DTO only to serve as the lookup key. The DAO's result, not item, is
        ' what gets returned.
        Dim dto = qcOptionSetItemDao.GetQcOptionSetItem(mapper.MapToDto(item), True)
        ' A missing set stays Nothing instead of going through the mapper.
        Return If(dto Is Nothing, Nothing, mapper.MapToDomain(dto))
    End Function
#End Region

#Region "Solve history"
    ''' <summary>
    ''' Adds one run to the solve history file at path; the shared history DAO is bound to that
    ''' file first, as GarbeRenXml.Data.vb binds the project-file DAOs.
    ''' </summary>
    Public Sub UpdateSolveHistory(path As String, slg As SolveLogRevitDto)
        ' The state service is optional. When it is Nothing, this step is skipped and only the
        ' local history DAO is bound.
        If garbeRenXmlStateService IsNot Nothing Then garbeRenXmlStateService.InitializeSolveHistoryXmlDataAccess(path)
        ' The history DAO is rebuilt only when IsBoundTo says it is not bound to path, so repeated
        ' updates to the same file reuse it, and a different path replaces it.
        If Not IsBoundTo(solveHistoryDao, path) Then
            solveHistoryDao = New DataIsolation.DAOs.SolveHistoryRevitDao(path, XmlService())
        End If
        solveHistoryDao.UpdateSolveHistory(slg)
    End Sub
#End Region

End Module
