Imports System.Collections.ObjectModel
Imports System.Xml.Linq
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DAOs

''' <summary>
''' The garberen.xml members the AutoCAD side calls beside those of GarbeRenXml.Data.vb: option sets
''' and project settings read from a loaded document, file options, option links and solve routines.
''' Each passes on to 005's data-access objects the way GarbeRenXml.Data.vb does.
''' </summary>
Partial Public Module GarbeRenXml

#Region "Read from a loaded document"
    Public Function GetOptSets(xdoc As XDocument) As ObservableCollection(Of OptSet)
        Dim svc = XmlService()
        Dim links As New OptionLinkDao("", svc)
        Dim sels As New OptSelDao("", links, New OptGroupDao("", links, svc), svc)
        Dim mapper As New OptSetMapper()
        Return New ObservableCollection(Of OptSet)(New OptSetDao("", sels, svc).GetOptSets(xdoc).Select(Function(d) mapper.MapToDomain(d)))
    End Function

    Public Function GetProjectSettings(xdoc As XDocument) As ProjectSettings
        Dim dto = New ProjectSettingsDao("", XmlService()).GetProjectSettings(xdoc)
        Return If(dto Is Nothing, Nothing, New ProjectSettingsMapper().MapToDomain(dto))
    End Function
#End Region

#Region "File options"
    Public Function GetFileOpt(path As String, guid As String) As FileOpt
        UseFile(path)
        Return FileOptFactory.CreateFileOpt(fileOptDao.GetFileOpt(guid))
    End Function

    Public Function EditFileOpt(path As String, autodeskProjectInformationPath As String, fo As FileOpt) As Boolean
        UseFile(path)
        Return fileOptDao.EditFileOpt(autodeskProjectInformationPath, FileOptFactory.CreateFileOptDto(fo))
    End Function

    Public Sub DeleteFileOpt(path As String, fo As FileOpt)
        UseFile(path)
        fileOptDao.DeleteFileOpt(FileOptFactory.CreateFileOptDto(fo))
    End Sub
#End Region

#Region "Option links"
    ''' <summary>
    ''' The link to the option file linkPath, with the option groups that file holds.
    ''' </summary>
    Public Function GetOptionLink(path As String, linkPath As String) As OptionLink
        UseFile(path)
        Return New OptionLinkMapper().MapToDomain(optionLinkDao.GetOptionLink(linkPath))
    End Function

    Public Function AddOptionLink(path As String, ol As OptionLink) As Boolean
        UseFile(path)
        Return optionLinkDao.AddOptionLink(New OptionLinkMapper().MapToDto(ol))
    End Function

    Public Function EditOptionLink(path As String, ol As OptionLink, newOl As OptionLink) As Boolean
        UseFile(path)
        Dim mapper As New OptionLinkMapper()
        Return optionLinkDao.EditOptionLink(mapper.MapToDto(ol), mapper.MapToDto(newOl))
    End Function

    Public Function DelOptionLink(path As String, ol As OptionLink) As Boolean
        UseFile(path)
        Return optionLinkDao.DeleteOptionLink(New OptionLinkMapper().MapToDto(ol))
    End Function

    ''' <summary>
    ''' Writes an empty option file at linkPath and returns a link to it.
    ''' </summary>
    Public Function CreateNewOptionLinkFile(linkPath As String) As OptionLink
        Return New OptionLinkMapper().MapToDomain(New OptionLinkDao("", XmlService()).CreateNewOptionLinkFile(linkPath))
    End Function
#End Region

#Region "Solve routines"
    Public Sub AddSolveRoutine(path As String, sr As AcadSolveRoutine)
        UseFile(path)
        acadSolveRoutineDao.AddSolveRoutine(New AcadSolveRoutineMapper().MapToDto(sr))
    End Sub

    ''' <summary>
    ''' Replaces the routine stored under id with sr.
    ''' </summary>
    Public Sub EditSolveRoutine(path As String, sr As AcadSolveRoutine, id As String)
        UseFile(path)
        acadSolveRoutineDao.EditSolveRoutine(New AcadSolveRoutineMapper().MapToDto(sr), id)
    End Sub

    Public Sub DeleteSolveRoutine(path As String, sr As AcadSolveRoutine)
        UseFile(path)
        acadSolveRoutineDao.DeleteSolveRoutine(New AcadSolveRoutineMapper().MapToDto(sr))
    End Sub
#End Region

End Module
