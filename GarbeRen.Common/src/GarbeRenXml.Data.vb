Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml.Linq
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DAOs
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Helpers
Imports GarbeRen.DataIsolation.Interfaces

''' <summary>
''' The garberen.xml members that go through 005's data-access objects. Each function takes the
''' file it works on; the DAO set in the shared fields is bound to that file first (rebuilt when
''' it points at another one), then the call is passed on and the DTOs are mapped with the
''' mappers of this library. The Revit add-in assigns the same fields through its state service.
''' </summary>
Partial Public Module GarbeRenXml

#Region "Shared data access"
    ''' <summary>
    ''' When set, this service is asked to bind the DAOs before UseFile or UserData build their own.
    ''' Its binding is kept if it leaves optGroupDao, or userDataDao for UserData, bound to the
    ''' asked path.
    ''' </summary>
    Public garbeRenXmlStateService As IGarbeRenXmlStateService
    ''' <summary>
    ''' Filled on first use by XmlService unless assigned beforehand. Every DAO built in this module
    ''' then shares it.
    ''' </summary>
    Public garbeRenXmlService As IGarbeRenXmlService
    ''' <summary>
    ''' These fields hold one set of DAOs for one file at a time. A call with another path replaces
    ''' all of them, so DAO objects kept from earlier still point at the earlier file.
    ''' </summary>
    Public optionLinkDao As IOptionLinkDao
    Public optSelDao As IOptSelDao
    Public optSetDao As IOptSetDao
    Public lotSheetDao As ILotSheetDao
    Public fileOptDao As IFileOptDao
    Public findReplaceDao As IFindReplaceDao
    Public optPackageGroupDao As IOptPackageGroupDao
    Public cleanUpSettingsDao As ICleanUpSettingsDao
    Public revitProjectFileDao As IRevitProjectFileDao
    Public projectDetailsCategoryDao As IProjectDetailsCategoryDao
    Public optGroupDao As IOptGroupDao
    Public optRuleDao As IOptRuleDao
    Public optPackageDao As IOptPackageDao
    Public projectSettingsDao As IProjectSettingsDao
    Public excludeFolderDao As IExcludeFoldersDao
    Public excludeFilesFoldersDao As ILotExcludeFilesAndFoldersDao
    Public drawingPathDao As IDrawingPathDao
    Public autodeskDocsAttributeDao As IAutodeskDocsAttributeDao
    Public validationBrowserDao As IValidationBrowserDao
    ''' <summary>
    ''' userDataDao is bound by UserData against the per-user file, not by UseFile, so rebinding the
    ''' project file does not replace it.
    ''' </summary>
    Public userDataDao As IUserDataDao
    ''' <summary>
    ''' UseFile's own build list does not include solveHistoryDao, bulkOptionSetDao or
    ''' revitSolveRoutineDao's neighbour userDataDao. solveHistoryDao and bulkOptionSetDao are
    ''' assigned only through the public fields or the state service.
    ''' </summary>
    Public solveHistoryDao As ISolveHistoryRevitDao
    Public bulkOptionSetDao As IBulkOptionSetDao
    Public revitSolveRoutineDao As IRevitSolveRoutineDao
    Public revitDetailSettingDao As IRevitDetailSettingDao
    Public qcOptionSetItemDao As IQcOptionSetItemDao
    Public acadSolveRoutineDao As IAcadSolveRoutineDao

    ''' <summary>
    ''' The shared XML service, made with the default label distances when nobody set one.
    ''' </summary>
    Private Function XmlService() As IGarbeRenXmlService
        ' Made at most once while the field stays set. Later calls, and a service assigned from
        ' outside, are reused as they are.
        If garbeRenXmlService Is Nothing Then
            garbeRenXmlService = New GarbeRenXmlService(GarbeRenDefaults.CenterLabelMaxObjectExtents, GarbeRenDefaults.GroupLabelsMaxObjectDistance)
        End If
        Return garbeRenXmlService
    End Function

    Private Function IsBoundTo(dao As Object, path As String) As Boolean
        ' A DAO that is Nothing or does not implement IDataAccessObject counts as unbound, so the
        ' first call always builds. Case is ignored, so "C:\Job\garberen.xml" matches
        ' "c:\job\GARBEREN.XML", but a relative and a full spelling of one file do not match and
        ' cause a rebuild.
        Dim d = TryCast(dao, IDataAccessObject)
        Return d IsNot Nothing AndAlso String.Equals(d.getDatabaseIdentifier(), path, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Binds the project-file DAOs to path. An empty path keeps the current binding.
    ''' </summary>
    Private Sub UseFile(path As String)
        ' Only optGroupDao is checked, as the marker for the whole set, so all the fields are
        ' expected to be bound together. An empty path keeps whatever binding exists, and when
        ' none exists yet the fields stay Nothing.
        If String.IsNullOrEmpty(path) OrElse IsBoundTo(optGroupDao, path) Then Return
        If garbeRenXmlStateService IsNot Nothing Then
            ' The binding is checked again after the service ran, and the local build is skipped
            ' entirely if the service bound the set to path.
            garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(path)
            If IsBoundTo(optGroupDao, path) Then Return
        End If
        ' One XML service instance is handed to every DAO built below.
        Dim svc = XmlService()
        ' Each DAO takes those built before it, so the order matters.
        optionLinkDao = New OptionLinkDao(path, svc)
        optGroupDao = New OptGroupDao(path, optionLinkDao, svc)
        optSelDao = New OptSelDao(path, optionLinkDao, optGroupDao, svc)
        optSetDao = New OptSetDao(path, optSelDao, svc)
        lotSheetDao = New LotSheetDao(path, svc)
        fileOptDao = New FileOptDao(path, svc)
        ' optRuleDao needs optSelDao and optGroupDao, findReplaceDao needs optRuleDao, and the
        ' package and QC DAOs need optSelDao, so these lines must stay after the ones they take.
        optRuleDao = New OptRuleDao(path, optSelDao, optGroupDao, svc)
        findReplaceDao = New FindReplaceDao(path, optRuleDao, svc)
        optPackageGroupDao = New OptPackageGroupDao(path, optSelDao, svc)
        cleanUpSettingsDao = New CleanUpSettingsDao(path, svc)
        revitProjectFileDao = New RevitProjectFileDao(path, svc)
        projectDetailsCategoryDao = New ProjectDetailsCategoryDao(path, svc)
        optPackageDao = New OptPackageDao(path, optSelDao, svc)
        projectSettingsDao = New ProjectSettingsDao(path, svc)
        excludeFolderDao = New ExcludeFoldersDao(path, svc)
        excludeFilesFoldersDao = New LotExcludeFilesAndFoldersDao(path, svc)
        drawingPathDao = New DrawingPathDao(path, svc)
        autodeskDocsAttributeDao = New AutodeskDocsAttributeDao(path, svc)
        validationBrowserDao = New ValidationBrowserDao(path, svc)
        revitSolveRoutineDao = New RevitSolveRoutineDao(path, svc)
        revitDetailSettingDao = New RevitDetailSettingDao(path, svc)
        qcOptionSetItemDao = New QcOptionSetItemDao(path, optSelDao, svc)
        acadSolveRoutineDao = New AcadSolveRoutineDao(path, svc)
    End Sub

    ''' <summary>
    ''' Binds the user-data DAO to a per-user file ("garberen-user.xml"); its option lookups go to
    ''' the garberen.xml beside it.
    ''' </summary>
    Private Function UserData(userPath As String) As IUserDataDao
        ' The per-user file is expected to be named "garberen-" plus Environment.UserName plus
        ' ".xml". Replacing that name gives the garberen.xml in the same folder, so
        ' "C:\Job\garberen-<user>.xml" becomes "C:\Job\garberen.xml". Replace is case-sensitive:
        ' if the name does not match exactly, the path is left unchanged and the project DAOs are
        ' bound to the user file itself.
        UseFile(userPath.Replace("garberen-" & Environment.UserName & ".xml", "garberen.xml"))
        ' The same two steps as UseFile: the state service first, then a local build only if the
        ' service did not bind userDataDao to userPath.
        If Not IsBoundTo(userDataDao, userPath) Then
            If garbeRenXmlStateService IsNot Nothing Then garbeRenXmlStateService.InitializeUserXmlDataAccess(userPath)
            If Not IsBoundTo(userDataDao, userPath) Then
                ' It is built after UseFile so that it takes the optSelDao and optPackageDao of
                ' the garberen.xml just bound.
                userDataDao = New UserDataDao(userPath, optSelDao, optPackageDao, XmlService())
            End If
        End If
        Return userDataDao
    End Function
#End Region

#Region "File"
    Public Function GetXdoc(path As String) As XDocument
        ' The File calls go straight to the XML service and leave the DAO binding alone.
        Return XmlService().GetXdoc(path)
    End Function

    Public Sub SaveXdoc(xdoc As XDocument, path As String, Optional backUp As Boolean = False)
        XmlService().SaveXdoc(xdoc, path, backUp)
    End Sub

    Public Function ValRootElem(path As String, rootElemName As String, Optional create As Boolean = False) As Boolean
        Return XmlService().ValRootElem(path, rootElemName, create)
    End Function

    Public Function ValRootElem(xdoc As XDocument, rootElemName As String) As Boolean
        Return XmlService().ValRootElem(xdoc, rootElemName)
    End Function

    Public Sub CreateNewFileIfDontExist(path As String)
        XmlService().CreateNewFileIfDontExist(path)
    End Sub
#End Region

#Region "Option links, groups, selections"
    Public Function GetOptionLinks(path As String) As List(Of OptionLink)
        UseFile(path)
        Dim mapper As New OptionLinkMapper()
        ' path both binds the DAOs and is passed on to the lookup.
        Return optionLinkDao.GetOptionLinks(path).Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function

    Public Function GetOptionLinks(xdoc As XDocument) As List(Of OptionLink)
        Dim mapper As New OptionLinkMapper()
        ' A throwaway DAO with an empty path reads the given document, so the shared binding is
        ' not touched.
        Return New OptionLinkDao("", XmlService()).GetOptionLinks(xdoc).Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function

    ''' <summary>
    ''' The option groups of path, sorted, with the options of selList marked selected.
    ''' </summary>
    Public Function GetOptGroups(path As String, Optional selList As List(Of OptSel) = Nothing, Optional xdoc As XDocument = Nothing, Optional includeLinks As Boolean = True) As ObservableCollection(Of OptGroup)
        UseFile(path)
        ' A missing selList is passed on as Nothing, not as an empty list.
        Dim sels As IList(Of OptSelDto) = If(selList Is Nothing, Nothing, selList.Select(Function(os) OptSelFactory.CreateOptSelDto(os)).ToList())
        Dim groups As New ObservableCollection(Of OptGroup)
        For Each dto In optGroupDao.GetOptGroups(sels, xdoc, includeLinks)
            ' DirectCast throws if the factory returns something that is not an OptGroup.
            groups.Add(DirectCast(OptGroupFactory.CreateOptGroup(dto), OptGroup))
        Next
        Return groups
    End Function

    Public Function AddOptGroup(path As String, og As OptGroup) As Boolean
        UseFile(path)
        Return optGroupDao.AddOptGroup(DirectCast(OptGroupFactory.CreateOptGroupDto(og), OptGroupDto))
    End Function

    Public Function EditOptGroup(path As String, og As OptGroup, tog As OptGroup) As Boolean
        UseFile(path)
        ' og is the group before the edit and tog the edited group; both are converted and handed
        ' on together.
        Return optGroupDao.EditOptGroup(DirectCast(OptGroupFactory.CreateOptGroupDto(og), OptGroupDto), DirectCast(OptGroupFactory.CreateOptGroupDto(tog), OptGroupDto))
    End Function

    Public Function GetOptSels(path As String, Optional includeLinks As Boolean = True) As ObservableCollection(Of OptSel)
        UseFile(path)
        Return New ObservableCollection(Of OptSel)(optSelDao.GetOptSels(includeLinks).Select(Function(d) OptSelFactory.CreateOptSel(d)))
    End Function

    Public Function GetDefaultOptSetOptSels(path As String, Optional includeLinks As Boolean = True) As List(Of OptSel)
        UseFile(path)
        ' path is passed again to the DAO beside the binding done by UseFile.
        Return optSelDao.GetDefaultOptSetOptSels(path, includeLinks).Select(Function(d) OptSelFactory.CreateOptSel(d)).ToList()
    End Function

    Public Function AddOptSel(path As String, os As OptSel) As Boolean
        UseFile(path)
        Return optSelDao.AddOptSel(OptSelFactory.CreateOptSelDto(os))
    End Function

    Public Function EditOptSel(path As String, os As OptSel, tos As OptSel) As Boolean
        UseFile(path)
        Return optSelDao.EditOptSel(OptSelFactory.CreateOptSelDto(os), OptSelFactory.CreateOptSelDto(tos))
    End Function
#End Region

#Region "Option sets and packages"
    Public Function GetOptSets(path As String) As ObservableCollection(Of OptSet)
        UseFile(path)
        Dim mapper As New OptSetMapper()
        Return New ObservableCollection(Of OptSet)(optSetDao.GetOptSets().Select(Function(d) mapper.MapToDomain(d)))
    End Function

    Public Function GetOptSetsContaining(path As String, os As OptSel) As List(Of OptSet)
        UseFile(path)
        Dim mapper As New OptSetMapper()
        ' The DAO gives Nothing when the file has no OptSets section: no set contains os then.
        Return If(optSetDao.GetOptSetsContaining(OptSelFactory.CreateOptSelDto(os)), New List(Of OptSetDto)).Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function

    Public Function AddOptSet(path As String, ost As OptSet) As Boolean
        UseFile(path)
        Return optSetDao.AddOptSet(New OptSetMapper().MapToDto(ost))
    End Function

    Public Function AddOptSets(path As String, osts As List(Of OptSet)) As Boolean
        UseFile(path)
        Dim mapper As New OptSetMapper()
        ' The whole list is converted before the single DAO call. A Nothing list throws
        ' ArgumentNullException in Select before anything is written.
        Return optSetDao.AddOptSets(osts.Select(Function(o) mapper.MapToDto(o)).ToList())
    End Function

    Public Function GetOptPackageGroups(path As String, Optional inheritColorFromGroup As Boolean = False) As ObservableCollection(Of OptPackageGroup)
        UseFile(path)
        Return New ObservableCollection(Of OptPackageGroup)(optPackageGroupDao.GetOptPackageGroups(inheritColorFromGroup).Select(Function(d) OptPackageGroupFactory.CreateOptPackageGroup(d)))
    End Function

    Public Function AddOptPackageGroup(path As String, opg As OptPackageGroup) As Boolean
        UseFile(path)
        ' The OptPackageGroupFactory overload taking a domain group returns the DTO form the DAO
        ' takes.
        Return optPackageGroupDao.AddOptPackageGroup(OptPackageGroupFactory.CreateOptPackageGroup(opg))
    End Function

    Public Function GetOptPackageByName(path As String, op As OptPackage) As OptPackage
        UseFile(path)
        ' The package is converted to its DTO, looked up by name, and the result is converted back
        ' through the other CreateOptPackage overload.
        Return OptPackageFactory.CreateOptPackage(optPackageDao.GetOptPackageByName(OptPackageFactory.CreateOptPackage(op)))
    End Function

    Public Function GetOptPackagesContaining(path As String, os As OptSel) As List(Of OptPackage)
        UseFile(path)
        ' Nothing from the DAO (no OptPackageGroups section) means no package contains os.
        Return If(optPackageDao.GetOptPackagesContaining(OptSelFactory.CreateOptSelDto(os)), New List(Of OptPackageDto)).Select(Function(d) OptPackageFactory.CreateOptPackage(d)).ToList()
    End Function

    Public Function AddOptPackage(path As String, op As OptPackage) As Boolean
        UseFile(path)
        Return optPackageDao.AddOptPackage(OptPackageFactory.CreateOptPackage(op))
    End Function
#End Region

#Region "Per-user selections"
    Public Function GetUserOptSels(userPath As String) As List(Of OptSel)
        ' Per-user calls take only the user file path; UserData works out and binds the project
        ' file from it.
        Return UserData(userPath).GetUserOptSels().Select(Function(d) OptSelFactory.CreateOptSel(d)).ToList()
    End Function

    Public Sub SaveUserOptSels(userPath As String, optSels As IEnumerable(Of OptSel))
        UserData(userPath).SaveUserOptSels(optSels.Select(Function(os) OptSelFactory.CreateOptSelDto(os)).ToList())
    End Sub

    Public Function GetUserOptPacks(userPath As String) As List(Of OptPackage)
        Return UserData(userPath).GetUserOptPacks().Select(Function(d) OptPackageFactory.CreateOptPackage(d)).ToList()
    End Function

    Public Sub SaveUserOptPacks(userPath As String, optPacks As IEnumerable(Of OptPackage))
        UserData(userPath).SaveUserOptPacks(optPacks.Select(Function(op) OptPackageFactory.CreateOptPackage(op)).ToList())
    End Sub

    Public Function GetUserSolveSetting(userPath As String, name As String) As Boolean
        Return UserData(userPath).GetUserSolveSetting(name)
    End Function

    Public Sub SaveUserSolveSetting(userPath As String, name As String, value As Object)
        ' value is turned into text with CStr before storing, so a Boolean True is stored as
        ' "True".
        UserData(userPath).SaveUserSolveSetting(name, CStr(value))
    End Sub

    Public Function GetUserFileSels(userPath As String) As List(Of String)
        Return UserData(userPath).GetUserFileSels().ToList()
    End Function

    Public Sub SaveUserFileSels(userPath As String, fileSels As IEnumerable(Of String))
        UserData(userPath).SaveUserFileSels(fileSels.ToList())
    End Sub

    Public Function GetUserMirrorSel(userPath As String) As Boolean
        Return UserData(userPath).GetUserMirrorSel()
    End Function

    Public Sub SaveUserMirrorSel(userPath As String, mirror As Boolean)
        UserData(userPath).SaveUserMirrorSel(mirror)
    End Sub

    Public Function GetUserShowProgressionSel(userPath As String) As Boolean
        Return UserData(userPath).GetUserShowProgressionSel()
    End Function

    Public Sub SaveUserShowProgressionSel(userPath As String, showProgression As Boolean)
        UserData(userPath).SaveUserShowProgressionSel(showProgression)
    End Sub
#End Region

#Region "Project and lot settings"
    Public Function GetProjectSettings(path As String) As ProjectSettings
        UseFile(path)
        Dim dto = projectSettingsDao.GetProjectSettings()
        ' With no settings in the file, Nothing is returned rather than default settings.
        Return If(dto Is Nothing, Nothing, New ProjectSettingsMapper().MapToDomain(dto))
    End Function

    Public Function SaveProjectSettings(path As String, ps As ProjectSettings) As Boolean
        UseFile(path)
        Return projectSettingsDao.SaveProjectSettings(New ProjectSettingsMapper().MapToDto(ps))
    End Function

    Public Function GetCleanUpSettings(path As String) As CleanUpSettings
        UseFile(path)
        Dim dto = cleanUpSettingsDao.GetCleanUpSettings()
        ' With no clean-up settings in the file, Nothing is returned rather than defaults.
        Return If(dto Is Nothing, Nothing, New CleanUpSettingsMapper().MapToDomain(dto))
    End Function

    Public Function SaveCleanUpSettings(path As String, cus As CleanUpSettings) As Boolean
        UseFile(path)
        Return cleanUpSettingsDao.SaveCleanUpSettings(New CleanUpSettingsMapper().MapToDto(cus))
    End Function

    Public Function GetFileOpts(path As String) As List(Of FileOpt)
        UseFile(path)
        Return fileOptDao.GetFileOpts().Select(Function(d) FileOptFactory.CreateFileOpt(d)).ToList()
    End Function

    Public Function GetFileOpt(path As String, autodeskProjectInformationPath As String, fm As FileModel) As FileOpt
        UseFile(path)
        ' This overload finds the file options of a FileModel, where the one in
        ' GarbeRenXml.Acad.vb finds them by guid.
        Return FileOptFactory.CreateFileOpt(fileOptDao.GetFileOpt(autodeskProjectInformationPath, New FileModelMapper().MapToDto(fm)))
    End Function

    Public Function GetLotSheets(path As String) As List(Of LotSheet)
        UseFile(path)
        Dim mapper As New LotSheetMapper()
        Return lotSheetDao.GetLotSheets().Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function

    Public Sub SaveLotSheets(path As String, lotSheets As IEnumerable(Of LotSheet))
        UseFile(path)
        Dim mapper As New LotSheetMapper()
        ' The whole sequence is converted to a list and saved in one call.
        lotSheetDao.SaveLotSheets(lotSheets.Select(Function(ls) mapper.MapToDto(ls)).ToList())
    End Sub

    Public Function GetLotExcludeFolders(path As String) As List(Of DirectoryInfo)
        UseFile(path)
        ' ToList returns a new list, so callers can change it without touching the DAO's result.
        Return excludeFolderDao.GetLotExcludeFolders().ToList()
    End Function

    Public Sub SaveLotExcludeFolders(path As String, folders As IEnumerable(Of DirectoryInfo))
        UseFile(path)
        excludeFolderDao.SaveLotExcludeFolders(folders.ToList())
    End Sub

    Public Function GetLotExcludeFilesAndFolders(path As String) As List(Of FileInfo)
        UseFile(path)
        Return excludeFilesFoldersDao.GetLotExcludeFilesAndFolders().ToList()
    End Function

    Public Sub SaveLotExcludeFilesAndFolders(path As String, files As IEnumerable(Of FileInfo))
        UseFile(path)
        excludeFilesFoldersDao.SaveLotExcludeFilesAndFolders(files.ToList())
    End Sub

    Public Function GetPostLotExcludeFilesAndFolders(path As String) As List(Of FileInfo)
        UseFile(path)
        ' The post-lot list is read through the same DAO as the list saved by
        ' SaveLotExcludeFilesAndFolders.
        Return excludeFilesFoldersDao.GetPostLotExcludeFilesAndFolders().ToList()
    End Function

    Public Function GetRevitProjectFiles(path As String) As List(Of RevitProjectFile)
        UseFile(path)
        Dim mapper As New RevitProjectFileMapper()
        Return revitProjectFileDao.GetRevitProjectFiles().Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function

    Public Function GetProjectDetails(path As String, fileName As String) As List(Of ProjectDetailsCategory)
        UseFile(path)
        Dim mapper As New ProjectDetailsCategoryMapper()
        ' fileName picks the details to read, while path only chooses the garberen.xml bound.
        Return projectDetailsCategoryDao.GetProjectDetails(fileName).Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function

    Public Function GetSolveRoutines(path As String) As List(Of AcadSolveRoutine)
        UseFile(path)
        Dim mapper As New AcadSolveRoutineMapper()
        Return acadSolveRoutineDao.GetSolveRoutines().Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function
#End Region

#Region "QC option sets"
    Public Function GetQcOptionSetItems(path As String) As List(Of QcOptionSetItem)
        UseFile(path)
        Dim mapper As New QcOptionSetItemMapper()
        ' Each stored item is mapped to its domain form in file order.
        Return qcOptionSetItemDao.GetQcOptionSetItems().Select(Function(d) mapper.MapToDomain(d)).ToList()
    End Function

    Public Function AddQcOptionSetItem(path As String, item As QcOptionSetItem) As Boolean
        UseFile(path)
        Return qcOptionSetItemDao.AddQcOptionSetItem(New QcOptionSetItemMapper().MapToDto(item))
    End Function

    Public Function EditQcOptionSetItem(path As String, item As QcOptionSetItem, updated As QcOptionSetItem) As Boolean
        UseFile(path)
        Dim mapper As New QcOptionSetItemMapper()
        ' The stored item and its updated form go through one mapper and are handed to the DAO
        ' together.
        Return qcOptionSetItemDao.EditQcOptionSetItem(mapper.MapToDto(item), mapper.MapToDto(updated))
    End Function

    Public Function DelQcOptionSetItem(path As String, item As QcOptionSetItem) As Boolean
        UseFile(path)
        Return qcOptionSetItemDao.DelQcOptionSetItem(New QcOptionSetItemMapper().MapToDto(item))
    End Function

    Public Function SaveQcOptionSetItemStatus(path As String, item As QcOptionSetItem) As Boolean
        UseFile(path)
        ' Only the item is passed; the DAO decides which of its values count as the status it
        ' saves.
        Return qcOptionSetItemDao.SaveQcOptionSetItemStatus(New QcOptionSetItemMapper().MapToDto(item))
    End Function
#End Region

End Module
