' Provides project-level helpers for the Autodesk AEC project that is current in AutoCAD: listing
' drawings on disk, building a folder tree or a flat list of project files, collecting xrefs,
' renaming and purging option-set drawings and folders, and small name and file utilities. Most
' methods open a project through ProjectBaseServices.Service.ProjectManager, walk its three
' drawing categories (Elements, Systems/constructs, Views) in that fixed order, and close it again
' before returning. Option-set drawings live in a folder named by
' GarbeRenDefaults.OptionSetsCategory inside each category, and the rename, purge and solve-item
' code all find them by matching that name plus a backslash inside paths. Xref walkers read each
' drawing into a side database, take its xref graph and skip node 0, which is the host drawing.
' Methods that change the project on disk call RefreshActiveProject afterwards so Project
' Navigator picks up the changes.
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports System.IO
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Aec.Project
Imports System.Windows
Imports System.Xml.Linq

Public Module ProjectTools

    ''' <summary>Get all drawing files in a directory using a DirectoryInfo object</summary>
    ''' <param name="dir">DirectoryInfo</param>
    ''' <returns>List(Of FileInfo)</returns>
    ''' <remarks></remarks>
    Public Function GetAllDrawingFiles(ByVal dir As DirectoryInfo) As List(Of FileInfo)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetAllDrawingFiles)), Nothing)
        Dim fileList As New List(Of FileInfo)
        ' GetDirFiles fills the list with every file below dir, at any depth, before the extension
        ' filter runs; a folder that cannot be read is logged and skipped there, so the result can
        ' be partial instead of raising an exception.
        Call GetDirFiles(dir, fileList)
        ' The extension is compared ignoring case, so a file ending in ".DWG" is also
        ' kept.
        fileList.RemoveAll(Function(x) Not String.Equals(x.Extension, ".dwg", StringComparison.OrdinalIgnoreCase))
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetAllDrawingFiles)), Nothing)
        Return fileList
    End Function


    ''' <summary>Iterate through all files/folders in a root directory recursivly using a DirectoryInfo object</summary>
    ''' <param name="di">DirectoryInfo</param>
    ''' <param name="fileList">List[FileInfo]</param>
    ''' <remarks></remarks>
    Private Sub GetDirFiles(ByVal di As DirectoryInfo, ByRef fileList As List(Of FileInfo))
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetDirFiles)), Nothing)
        ' The Try covers this one folder: if listing fails, files already added stay in the shared
        ' list and the caller's loop over sibling folders carries on.
        Try
            'get files
            Dim fiArr As FileInfo() = di.GetFiles()
            For Each fi As FileInfo In fiArr
                fileList.Add(fi)
            Next
            'get subs and execercise recursive call to this function passing the new directory and the list of fileinfos
            Dim subDirArray() As DirectoryInfo = di.GetDirectories()
            For Each subDir As DirectoryInfo In subDirArray
                ' The same list object is passed down on each call, so every level appends to one
                ' shared result; there is no return value to merge.
                GetDirFiles(subDir, fileList)
            Next
        Catch ex As Exception
            ' Only message and stack trace are logged; the exception is swallowed so a single
            ' locked or missing folder does not stop the whole scan.
            GarbeRen.Logging.LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace), Nothing)
        End Try
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetDirFiles)), Nothing)
    End Sub

    ''' <summary>Take a List of FindReplace objects and renames a project drawing file to a new name.</summary>
    ''' <param name="frs">List of FindReplace objects.</param>
    ''' <param name="refresh">Default=True. The project browser will automatically be refreshed. Pass No if you plan to rename additional files.</param>
    ''' <remarks>The drawing directly honoring the Find value will also be renamed.</remarks>
    Public Sub RenameProjectFiles(ByVal frs As List(Of FindReplace), Optional ByVal refresh As Boolean = True)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(RenameProjectFiles)), Nothing)
        ' The wait cursor is disposed at End Using, so it is restored on every exit from the
        ' block, including the early Exit Sub when no project is current.
        Using New GarbeRen.Common.WaitCursor()
            Dim xmlfile As String = GarbeRenDefaults.GetGarbeRenXML
            Dim setts As ProjectSettings = GarbeRenXml.GetProjectSettings(xmlfile)
            Dim projectMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager 'AecProjectBaseMgd
            ' With no current project nothing is opened or renamed and the method returns quietly.
            If projectMgr.HasCurrentProject = False Then Exit Sub
            ' The current project is opened once and reused for every FindReplace entry; it is
            ' closed only after all renames have been tried.
            Dim aecjecProj As Project = projectMgr.OpenProject(OpenMode.ForRead, projectMgr.CurrentProjectFileName.Path)
            Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim needToRefreshApj As Boolean = False
            ' The repath queue file sits beside the project file with the same name and an .rpq
            ' extension, e.g. D:\Jobs\P1\P1.apj gives D:\Jobs\P1\P1.rpq. Its path is captured here
            ' and handed to ShowWarningAboutRepathQueueItems at the end.
            Dim existingRepathQueueFile As New FileInfo(fi.FullName.Replace(".apj", ".rpq"))
            For Each fr As FindReplace In frs
                Dim strCategory As String = ""
                Dim strLocation As String = ""
                ' The three passes pair a category name with its configured disk folder: 0 is
                ' Elements, 1 is Systems (construct location) and 2 is Views. The category name is
                ' what the project API uses to build relative names, the location is what is
                ' scanned on disk.
                For mnu As Integer = 0 To 2
                    If mnu = 0 Then
                        strCategory = aecjecProj.ElementCategory
                        strLocation = aecjecProj.Configuration.ElementLocation
                    ElseIf mnu = 1 Then
                        strCategory = aecjecProj.SystemCategory
                        strLocation = aecjecProj.Configuration.ConstructLocation
                    ElseIf mnu = 2 Then
                        strCategory = aecjecProj.ViewCategory
                        strLocation = aecjecProj.Configuration.ViewLocation
                    End If
                    ' The option-set folder name is appended with no separator added, so the
                    ' scanned folder is the configured location followed directly by that name.
                    strLocation &= GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory
                    Dim dir As New DirectoryInfo(strLocation)
                    ' A category without an option-set folder on disk is skipped for this
                    ' FindReplace entry.
                    If dir.Exists = True Then
                        ' Only the direct subfolders are scanned; each one is treated as the
                        ' folder of one option set, named by its code. The array is taken before
                        ' any rename, so renaming a folder below does not disturb this loop.
                        Dim subs As DirectoryInfo() = dir.GetDirectories
                        For Each dirSub As DirectoryInfo In subs
                            'rename sheet(s)
                            Dim strFind As String = "\" & fr.Find
                            ' A full path always starts with a drive or share prefix, so the
                            ' StartsWith test is only false for a path that literally begins with
                            ' a backslash plus the code; the Contains test is the real pre-filter.
                            If dirSub.FullName.Contains(strFind) AndAlso dirSub.FullName.StartsWith(strFind) = False Then
                                ' Takes the text after the backslash of the last "\Find"
                                ' occurrence. For D:\P\Elements\<sets>\AB with Find "AB" this is
                                ' "AB"; for a folder named ABC it is "ABC".
                                Dim lastFind As String = dirSub.FullName.Substring(dirSub.FullName.LastIndexOf(strFind) + 1)
                                ' Only a folder whose own name equals the Find code exactly
                                ' (case-sensitive) is renamed, so a search for AB leaves ABC and
                                ' XAB alone.
                                If lastFind = fr.Find Then
                                    'rename files
                                    Dim fiFiles As New List(Of FileInfo)
                                    ' Every file below the matched option-set folder is collected,
                                    ' including files in nested subfolders.
                                    Call GetDirFiles(dirSub, fiFiles)
                                    For Each fiFile As FileInfo In fiFiles
                                        ' Option-set files carry the code as a hyphen suffix
                                        ' before the extension: with Find "AB", a file Wall-AB.xml
                                        ' is matched through "-AB.xml".
                                        Dim strFindFile As String = "-" & fr.Find & fiFile.Extension
                                        If fiFile.FullName.Contains(strFindFile) AndAlso fiFile.FullName.StartsWith(strFindFile) = False Then
                                            Try
                                                'logging breadcrumb debug
                                                GarbeRen.Logging.LogService._logger.LogDebug(String.Format("{0}", NameOf(RenameProjectFiles)),
                                                                                            New Dictionary(Of String, String) From {{"File", fiFile.Name},
                                                                                                                                    {"Path", fiFile.FullName}})
                                                ' The project identifies a file by category, its
                                                ' folder's path relative to the category, and its
                                                ' name without extension; the old name is built here
                                                ' from the file as it sits on disk now.
                                                Dim ARelPath As String = Path.GetFileNameWithoutExtension(fiFile.FullName)
                                                ' Example: category Elements, folder relative path
                                                ' <sets>\AB, file Wall-AB.xml gives
                                                ' Elements\<sets>\AB\Wall-AB. The folder part still
                                                ' holds the old code because the folder itself is
                                                ' renamed only after all its files.
                                                Dim Aout As String = strCategory & "\" & aecjecProj.GetCategoryRelativePath(fiFile.Directory.FullName) & "\" & ARelPath
                                                ' Every "-Find" in the base name becomes "-Replace":
                                                ' Wall-AB becomes Wall-XY when Replace is "XY".
                                                Dim ARelPathNew As String = Path.GetFileNameWithoutExtension(fiFile.FullName).Replace("-" & fr.Find, "-" & fr.Replace)
                                                Dim AoutNew As String = strCategory & "\" & aecjecProj.GetCategoryRelativePath(fiFile.Directory.FullName) & "\" & ARelPathNew
                                                ' RenameFile is called only for entries whose
                                                ' extension is exactly ".xml" (case-sensitive);
                                                ' files with any other extension pass through this
                                                ' loop without a call.
                                                If fiFile.Extension = ".xml" Then
                                                    ' A successful rename sets the flag that later
                                                    ' triggers the repath-queue check; a False result
                                                    ' only shows a warning and the loop moves on to the
                                                    ' next file.
                                                    If aecjecProj.RenameFile(Aout, AoutNew, ARelPathNew) Then
                                                        needToRefreshApj = True
                                                    Else
                                                        MessageBox.Show("Unable to rename file." & vbCrLf & vbCrLf & Aout, "Unable To Rename File", MessageBoxButton.OK, MessageBoxImage.Warning)
                                                    End If
                                                End If
                                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                MsgBox(ex.Message)
                                                'logging breadcrumb error
                                                GarbeRen.Logging.LogService._logger.LogError(String.Format("Error in {0}", NameOf(RenameProjectFiles)), ex)
                                            End Try
                                        End If
                                    Next
                                    'rename the sheet subfolder
                                    Try
                                        'logging breadcrumb debug
                                        GarbeRen.Logging.LogService._logger.LogDebug(String.Format("{0}", NameOf(RenameProjectFiles)),
                                                                                    New Dictionary(Of String, String) From {{"Category", strCategory & "\" & aecjecProj.GetCategoryRelativePath(dirSub.FullName)},
                                                                                                                            {"Path", strCategory & "\" & aecjecProj.GetCategoryRelativePath(dirSub.FullName)}})

                                        ' The folder is renamed as a project subcategory after its
                                        ' files: old name Elements\<sets>\AB becomes
                                        ' Elements\<sets>\XY, because the relative path has every
                                        ' "\AB" replaced by "\XY".
                                        If aecjecProj.RenameSubcategory(strCategory & "\" & aecjecProj.GetCategoryRelativePath(dirSub.FullName),
                                            strCategory & "\" & aecjecProj.GetCategoryRelativePath(dirSub.FullName).Replace("\" & fr.Find, "\" & fr.Replace)) Then
                                            ' Either a file rename or this subcategory rename is
                                            ' enough to set the flag, so the repath-queue check
                                            ' runs if anything in the project changed.
                                            needToRefreshApj = True
                                        Else
                                            MessageBox.Show("Unable to rename category." & vbCrLf & vbCrLf &
                                                strCategory & "\" & aecjecProj.GetCategoryRelativePath(dirSub.FullName),
                                                "Unable To Rename Category", MessageBoxButton.OK, MessageBoxImage.Warning)
                                        End If
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                        MsgBox(ex.Message)
                                        'logging breadcrumb error
                                        GarbeRen.Logging.LogService._logger.LogError(String.Format("Error in {0}", NameOf(RenameProjectFiles)), ex)
                                    End Try
                                    ' Once the matching option-set folder in this category has
                                    ' been handled, the remaining subfolders are not examined; the
                                    ' next category is still scanned for the same code.
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            ' The project is closed before the refresh command is sent, so the refresh rereads the
            ' project after every rename has been made.
            projectMgr.CloseProject(aecjecProj, True)
            ' Callers renaming in several batches pass refresh = False and refresh once at the
            ' end; with False the repath-queue message is skipped too.
            If refresh = True Then
                RefreshActiveProject()
                'Show a message if needed.
                If needToRefreshApj = True Then
                    ' The message appears only when at least one rename succeeded and the queue
                    ' file named at the start holds one or more items.
                    ShowWarningAboutRepathQueueItems(existingRepathQueueFile)
                End If
            End If
        End Using
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(RenameProjectFiles)), Nothing)
    End Sub

    ''' <summary>Show a warning message if 1 or more files have been renamed and receed a repath in the project.</summary>
    ''' <param name="rpqFile">The old repath file info object. This is the rpq file before project changes occured.</param>
    ''' <remarks>This is a release 2017.4 relaited feature.</remarks>
    Public Sub ShowWarningAboutRepathQueueItems(ByVal rpqFile As FileInfo)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(ShowWarningAboutRepathQueueItems)), Nothing)
        ' Without a queue file nothing is shown and nothing is read.
        If rpqFile.Exists = True Then
            Try
                ' The file is read at the time of this call, so entries written by earlier renames
                ' are counted.
                Dim xdoc As XDocument = XDocument.Load(rpqFile.FullName)
                ' The file must have a RepathQueueItems element under its root. Any error
                ' while reading it is logged.
                Dim xelems = From xelem In xdoc.Root.Element("RepathQueueItems").Elements()
                             Select xelem
                ' Only direct children of RepathQueueItems are counted; their names and contents
                ' are not checked.
                Dim itemCount As Integer = xelems.Count
                ' Any count above zero gives the same single information box; zero items show
                ' nothing.
                If itemCount > 0 Then
                    MessageBox.Show("Please check the 'Repath Que' in Project Navigator.", "Project Files Have Been Renamed", MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            Catch ex As Exception
                GarbeRen.Logging.LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace), Nothing)
            End Try
        End If
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(ShowWarningAboutRepathQueueItems)), Nothing)
    End Sub


    ''' <summary>Return a folder model of the project drawings housed on the disk.</summary>
    ''' <param name="lspecfile">File path to the garberen xml file.</param>
    ''' <param name="apj">File path to the aecproject file.</param>
    ''' <param name="IgnoreSolvedFiles">Default=True.</param>
    ''' <param name="IgnoreSolvedSetFiles">Default=True.</param>
    ''' <returns>A folder model of the projects drawings.</returns>
    ''' <remarks></remarks>
    Public Function GetProjectFiles(ByVal lspecfile As String, ByVal apj As String,
                                    Optional ByVal IgnoreSolvedFiles As Boolean = True,
                                    Optional ByVal IgnoreSolvedSetFiles As Boolean = True,
                                    Optional ByVal OnlyInclude As List(Of FileModel) = Nothing) As FolderModel
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetProjectFiles)), Nothing)
        Dim setts As ProjectSettings = GarbeRenXml.GetProjectSettings(lspecfile)
        'iterate project cats for project files
        Dim rtn As New FolderModel ' Main project folder model.
        Dim catElements As New FolderModel("Elements") ' rtn folder
        Dim catConstructs As New FolderModel("Constructs") ' rtn folder
        Dim catViews As New FolderModel("Views") ' rtn folder
        rtn.Folders.Add(catElements) ' catElements folder
        rtn.Folders.Add(catConstructs) ' catConstructs folder
        rtn.Folders.Add(catViews) ' catViews folder

        Dim projectMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        ' The project is opened from the given apj path rather than taken from the current
        ' project, so it can differ from the one shown in Project Navigator. It is closed on
        ' success and on a caught AutoCAD error.
        Dim lsprojProj As Project = projectMgr.OpenProject(OpenMode.ForRead, apj)
        'Loop through the 3 file categories.
        For count As Integer = 0 To 2
            ' The counter is mapped to a file category in the same order as the three top-level
            ' folders, so files of Systems land under Constructs.
            Dim pfCat As FileCategory
            If count = 0 Then
                pfCat = Autodesk.Aec.Project.FileCategory.Elements
            ElseIf count = 1 Then
                pfCat = Autodesk.Aec.Project.FileCategory.Systems
            ElseIf count = 2 Then
                pfCat = Autodesk.Aec.Project.FileCategory.Views
            End If
            Try
                'Loop through the files.
                For Each pf As ProjectFile In lsprojProj.GetFiles(pfCat)
                    ' Entries that are categories themselves are skipped; only drawing files
                    ' become FileModel entries.
                    If pf.IsCategory = False Then
                        'Remove solved / solved sets if user requests it. We do not want to obtian data for these files for list/schedule data.
                        Dim relCat As String = pf.RelativeCategory.Split("\")(0)
                        ' Solved and option-set drawings are dropped only when their flags are
                        ' True, which is the default; passing False keeps them in the tree.
                        If relCat = GarbeRen.Common.GarbeRenDefaults.SolvedCategory AndAlso IgnoreSolvedFiles = True Then
                            Continue For
                        ElseIf relCat = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory AndAlso IgnoreSolvedSetFiles = True Then
                            Continue For
                        End If
                        'Only include if found in the OnlyInclude list.
                        If OnlyInclude IsNot Nothing Then
                            Dim linqq = From fmTmp As FileModel In OnlyInclude
                                        Where fmTmp.FilePath = pf.DrawingFullPath
                            Select Case linqq.Count
                                Case Is < 1
                                    Continue For
                            End Select
                        End If
                        'Walk tree or create new branches.
                        Dim currentFolderModel As FolderModel = rtn.Folders.Item(count)
                        If String.IsNullOrEmpty(pf.RelativeCategory) = False Then
                            ' The relative category is walked segment by segment, reusing a child
                            ' folder with the same name or creating it. Example: Floors\L1 reuses
                            ' Floors if present, then creates L1 under it and the file is added
                            ' there.
                            For Each subcatTmp As String In pf.RelativeCategory.Split("\")
                                Dim childCat = From childCat1 In currentFolderModel.Folders
                                               Where childCat1.Name = subcatTmp
                                Select Case childCat.Count
                                    Case Is > 0
                                        'Walk down tree
                                        currentFolderModel = childCat(0)
                                    Case Else
                                        'Build new sub branch
                                        Dim newChild As New FolderModel(subcatTmp)
                                        currentFolderModel.Folders.Add(newChild)
                                        currentFolderModel = newChild
                                End Select

                            Next
                        End If
                        'Create a fileModel for the ProjectFile object found to be added to the tree.
                        Dim fmNew As New FileModel(pf.FileName,
                                                   pf.Category,
                                                   pf.DrawingFullPath,
                                                   pf.FileCategory,
                                                   True)
                        'set opts
                        fmNew.FileOpt = GarbeRenXml.GetFileOpt(lspecfile, apj, fmNew)
                        'Add to the branch.
                        currentFolderModel.Files.Add(fmNew)
                    End If
                Next
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' The category is put in the message so the thrown GetFilesException says which of
                ' the three categories failed.
                Dim errorMessage As String = String.Format("Error while processing FileCategory '{0}': {1}", pfCat, ex.Message)
                ' The project is closed before the exception is rethrown as a GetFilesException;
                ' only AutoCAD runtime exceptions are translated this way.
                projectMgr.CloseProject(lsprojProj, False)
                Throw New HandleException.GetFilesException(errorMessage)
            End Try
        Next
        'close the project
        projectMgr.CloseProject(lsprojProj, False)
        'prune
        If rtn.Folders(2).Files.Count < 1 AndAlso rtn.Folders(2).Folders.Count < 1 Then rtn.Folders.RemoveAt(2)
        If rtn.Folders(1).Files.Count < 1 AndAlso rtn.Folders(1).Folders.Count < 1 Then rtn.Folders.RemoveAt(1)
        If rtn.Folders(0).Files.Count < 1 AndAlso rtn.Folders(0).Folders.Count < 1 Then rtn.Folders.RemoveAt(0)

        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetProjectFiles)), Nothing)
        Return rtn
    End Function

    ''' <summary>Return a list of file models for a current project xrefs</summary>
    ''' <param name="db">Database dwg Database object</param>
    ''' <returns>List(Of FileModel)</returns>
    ''' <remarks></remarks>
    Public Function GetXrefs(ByVal lspecfile As String, ByVal db As Autodesk.AutoCAD.DatabaseServices.Database, ByVal prj As Project) As ObservableCollection(Of FileModel)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetXrefs)), Nothing)
        ' The settings are read at the start of the call.
        Dim setts As ProjectSettings = GarbeRenXml.GetProjectSettings(lspecfile)
        ' The host drawing's project file supplies the folder that relative xref paths are
        ' resolved against in the resolved-xref branch.
        Dim pfHostDwg As ProjectFile = prj.GetFile(db)
        Dim proj_xrefs As New ObservableCollection(Of FileModel)
        ' The active document is locked for the whole scan, and the transaction below is used only
        ' to open xref block records for read, so nothing is committed.
        Using dlock = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument
            Using objTrans As Transaction = db.TransactionManager.StartTransaction()
                ' The graph includes nested xrefs, and node 0 is the host drawing, so the loop
                ' starts at 1 and visits every xref at any depth.
                Dim xrefGraph As XrefGraph = db.GetHostDwgXrefGraph(True)
                For i As Integer = 1 To xrefGraph.NumNodes - 1
                    'Set db and get the xref name. 
                    Dim xrefNode As XrefGraphNode = xrefGraph.GetXrefNode(i)
                    Dim xrefBTR As BlockTableRecord = objTrans.GetObject(xrefNode.BlockTableRecordId, OpenMode.ForRead)
                    Dim xrefStatus As XrefStatus = xrefBTR.XrefStatus
                    ' PathName is the path stored in the drawing for the xref and may be relative,
                    ' e.g. ..\..\Elements\Wall.dwg.
                    Dim xrefPath As String = xrefBTR.PathName  'This is a database property used for initially setting the path of an xref.
                    'ignore option sets
                    If xrefPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then
                        Continue For
                    End If
                    'Handle unresolved or mis-located xref.
                    If xrefStatus = XrefStatus.FileNotFound OrElse xrefStatus = XrefStatus.Unreferenced Then
                        ' A solved xref is mapped back to the drawing it came from by removing the
                        ' solved folder segment and the solved suffix:
                        ' ...\<solved>\Wall<suffix>.dwg becomes ...\Wall.dwg.
                        If xrefPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\") >= 0 Then
                            xrefPath = Replace(xrefPath, GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\", "")
                            xrefPath = Replace(xrefPath, GarbeRen.Common.GarbeRenDefaults.SolvedExtension & ".dwg", ".dwg")
                        End If
                        ' Leading dots and backslashes are stripped in any mix, so
                        ' ..\..\Elements\Wall.dwg becomes Elements\Wall.dwg, a fragment that can
                        ' be found inside a full path.
                        xrefPath = xrefPath.TrimStart({"."c, "\"c})

                        ' When the project can place the trimmed path in one of the three drawing
                        ' categories, only that category is searched; otherwise every project file
                        ' is searched below.
                        Dim fc As FileCategory = prj.GetCategory(xrefPath)
                        If fc = FileCategory.Elements OrElse fc = FileCategory.Systems OrElse fc = FileCategory.Views Then

                            ' The first project file whose full path contains the fragment wins
                            ' (case-sensitive); if several files share that tail, the one GetFiles
                            ' lists first is returned.
                            Dim projectfileS As ProjectFile() = prj.GetFiles(fc)
                            Dim query = From pf As ProjectFile In projectfileS
                                         Where pf.DrawingFullPath.IndexOf(xrefPath) >= 0
                            If query.Count > 0 Then
                                Dim pfFile As ProjectFile = query(0)
                                Dim fmNew As New FileModel(pfFile.Name,
                                                      pfFile.Category,
                                                      pfFile.DrawingFullPath,
                                                      pfFile.FileCategory,
                                                      False)
                                'add to return
                                proj_xrefs.Add(fmNew)
                            End If
                        Else
                            ' The fallback search spans all project files but keeps only those in
                            ' Elements, Systems or Views, so sheets and other categories are never
                            ' returned.
                            Dim projFileS As ProjectFile() = prj.GetAllFiles(False)
                            Dim query = From pf As ProjectFile In projFileS
                                         Where pf.DrawingFullPath.IndexOf(xrefPath) >= 0 _
                                                AndAlso (pf.FileCategory = FileCategory.Elements _
                                                         OrElse pf.FileCategory = FileCategory.Systems _
                                                         OrElse pf.FileCategory = FileCategory.Views)
                            If query.Count > 0 Then
                                Dim pfFile As ProjectFile = query(0)
                                Dim fmNew As New FileModel(pfFile.Name,
                                                      pfFile.Category,
                                                      pfFile.DrawingFullPath,
                                                      pfFile.FileCategory,
                                                      False)
                                'add to return
                                proj_xrefs.Add(fmNew)
                            End If
                        End If
                    Else
                        'Handle normal resolved xrefs.
                        xrefPath = Path.GetFullPath(Path.Combine(pfHostDwg.CategoryFullPath, xrefPath))

                        'Load xref project file
                        If prj.FileBelongToProject(xrefPath) = True Then
                            Dim xFileCat As FileCategory = prj.GetCategory(xrefPath)
                            If xFileCat = FileCategory.Elements OrElse xFileCat = FileCategory.Systems OrElse xFileCat = FileCategory.Views Then
                                ' The option-set test is repeated on the resolved full path, since
                                ' a relative stored path need not contain the folder name the
                                ' earlier test looks for.
                                If xrefPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then Continue For
                                If xrefPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\") >= 0 Then
                                    'For solved files extract just the category name. Do not include \.lspec\ portion.
                                    xrefPath = Replace(xrefPath, GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\", "")
                                    xrefPath = Replace(xrefPath, GarbeRen.Common.GarbeRenDefaults.SolvedExtension & ".dwg", ".dwg")
                                End If
                                ' A path that the project does not know after mapping returns
                                ' Nothing and is skipped.
                                Dim pfFile As ProjectFile = prj.GetFile(xrefPath)
                                If pfFile IsNot Nothing Then
                                    'Create file model
                                    Dim fmNew As New FileModel(pfFile.Name,
                                                               pfFile.Category,
                                                               pfFile.DrawingFullPath,
                                                               pfFile.FileCategory,
                                                               False)
                                    'Add for return.
                                    proj_xrefs.Add(fmNew)
                                End If
                            End If
                        End If
                    End If

                Next
            End Using
        End Using
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetXrefs)), Nothing)
        ' Entries follow xref graph order and are not de-duplicated, so a drawing attached through
        ' two nodes can appear twice.
        Return proj_xrefs
    End Function

    ''' <summary>Return a flat list of project files.</summary>
    ''' <param name="lspecfile">File path to the garberen xml file.</param>
    ''' <param name="prj">AecProject Project file.</param>
    ''' <param name="IgnoreBuildFiles">Default=True.</param>
    ''' <param name="IgnoreBuildSetFiles">Default=True.</param>
    ''' <param name="OnlyInclude">Default=Nothing. None obvious. Ignore this.</param>
    ''' <param name="RelativePaths">Default=False.</param>
    ''' <returns>List(Of Model.FileModel)</returns>
    ''' <remarks></remarks>
    Public Function GetProjectFilesFlat(ByVal lspecfile As String, ByVal prj As Project,
                                        Optional ByVal IgnoreBuildFiles As Boolean = True,
                                        Optional ByVal IgnoreBuildSetFiles As Boolean = True,
                                        Optional ByVal OnlyInclude As List(Of FileModel) = Nothing,
                                        Optional ByVal RelativePaths As Boolean = False,
                                        Optional ByVal ignoreXref As Boolean = False) As List(Of FileModel)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetProjectFilesFlat)), Nothing)
        ' Relative paths are made against the current project's file, not against prj, so the two
        ' should be the same project when RelativePaths is True.
        Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim setts As ProjectSettings = GarbeRenXml.GetProjectSettings(lspecfile)
        Dim rtn As New List(Of FileModel)
        'Loop through the 3 file categories.
        For count As Integer = 0 To 2
            Dim pfCat As FileCategory
            If count = 0 Then
                pfCat = Autodesk.Aec.Project.FileCategory.Elements
            ElseIf count = 1 Then
                pfCat = Autodesk.Aec.Project.FileCategory.Systems
            ElseIf count = 2 Then
                pfCat = Autodesk.Aec.Project.FileCategory.Views
            End If
            'Loop through the files.
            For Each pf As ProjectFile In prj.GetFiles(pfCat)
                If pf.IsCategory = False Then
                    'Remove solved / solved sets if user requests it. We do not want to obtian data for these files for list/schedule data.
                    Dim relCat As String = pf.RelativeCategory.Split("\")(0)
                    If relCat = GarbeRen.Common.GarbeRenDefaults.SolvedCategory AndAlso IgnoreBuildFiles = True Then
                        Continue For
                    ElseIf relCat = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory AndAlso IgnoreBuildSetFiles = True Then
                        Continue For
                    End If
                    'Only include if found in the OnlyInclude list.
                    If OnlyInclude IsNot Nothing Then
                        Dim linqq = From fmTmp As FileModel In OnlyInclude
                                    Where fmTmp.FilePath = pf.DrawingFullPath
                        Select Case linqq.Count
                            Case Is < 1
                                Continue For
                        End Select
                    End If
                    'Create a fileModel for the ProjectFile object found to be added to the tree.
                    Dim fmNew As FileModel = Nothing
                    ' With RelativePaths, FilePath holds the path from Tools.GetRelativePath
                    ' instead of the full drawing path.
                    If RelativePaths = True Then
                        fmNew = New FileModel(pf.FileName,
                                                       pf.Category,
                                                       GarbeRen.Common.Tools.GetRelativePath(pf.DrawingFullPath, fi.FullName),
                                                       pf.FileCategory,
                                                       False)
                    Else
                        fmNew = New FileModel(pf.FileName,
                                                       pf.Category,
                                                       pf.DrawingFullPath,
                                                       pf.FileCategory,
                                                       False)
                    End If
                    'do not consider xrefs of design file during purge
                    If ignoreXref = False Then
                        ' The side database builds no default drawing and belongs to no document;
                        ' the Using block disposes it as soon as its xrefs have been read.
                        Using pDb As New Autodesk.AutoCAD.DatabaseServices.Database(False, True)
                            ' OpenForReadAndAllShare reads the drawing without taking write
                            ' access, so it can stay open elsewhere. Exceptions from reading are
                            ' not caught in this method and end the whole list.
                            pDb.ReadDwgFile(pf.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                            ' GetXrefs works on the side database, while its document lock applies
                            ' to the active document.
                            fmNew.XrefsFlat = GetXrefs(lspecfile, pDb, prj)
                        End Using
                    End If
                    'Add to the branch.
                    rtn.Add(fmNew)
                End If
            Next
        Next
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetProjectFilesFlat)), Nothing)
        Return rtn
    End Function


    ''' <summary>Delete any solved set files that are not xref to any sheets.</summary>
    ''' <remarks>Will delete project files and drawing files without prompting the user.</remarks>
    Public Sub PurgeSolvedSets()
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(PurgeSolvedSets)), Nothing)
        'get flattened projfiles
        Dim xrefs As New List(Of FileInfo)
        ' The active project is opened here and must be closed on every exit path; the error
        ' branch and the normal end both do so.
        Dim prj As Project = GetActiveProject()
        If prj Is Nothing Then Exit Sub
        Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        ' The settings file is expected beside the project file under the fixed name garberen.xml.
        Dim xmlFile As String = fi.DirectoryName & "\garberen.xml"
        Dim setts As ProjectSettings = GarbeRenXml.GetProjectSettings(xmlFile)

        'loop through sheets and get nested flattened xrefs
        Dim projectSheets As ProjectFile() = prj.GetSheets(False)

        Dim cntPf As Integer = 0
        Dim cntBackupFiles As Integer = 0
        Dim cntFolders As Integer = 0

        Using New GarbeRen.Common.WaitCursor()

            ' The meter only reports progress; it does not affect what is collected or removed.
            Dim pmTmp As New Autodesk.AutoCAD.Runtime.ProgressMeter()
            pmTmp.Start("Analyzing " & projectSheets.Count.ToString & " Sheets")
            pmTmp.SetLimit(projectSheets.Count - 1)
            ' The shared list ends up holding every option-set drawing reachable from any sheet,
            ' found through GetNestedXrefs.
            For Each pfSheet As ProjectFile In projectSheets
                'update progress bar message
                pmTmp.MeterProgress()
                If pfSheet.IsCategory = False Then
                    Try
                        'logging breadcrumb debug
                        GarbeRen.Logging.LogService._logger.LogDebug(String.Format("{0}", NameOf(PurgeOptionSets)),
                                                                    New Dictionary(Of String, String) From {{"Sheet", pfSheet.Name},
                                                                                                            {"Path", pfSheet.DrawingFullPath}})
                        ' Every sheet's option-set xrefs must be collected before anything
                        ' below is removed, because any option-set file missing from this list
                        ' gets deleted. If a sheet cannot be read, the purge stops before
                        ' anything is removed.
                        GetNestedXrefs(pfSheet.DrawingFullPath, xrefs)
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        MsgBox(ex.Message)
                        'logging breadcrumb error
                        GarbeRen.Logging.LogService._logger.LogError(String.Format("Error in {0}", NameOf(PurgeSolvedSets)), ex)
                        pmTmp.Stop()
                        ProjectBaseServices.Service.ProjectManager.CloseProject(prj, False)
                        Exit Sub
                    End Try
                End If
            Next
            pmTmp.Stop()

            'purge elements
            Dim pfElementS As ProjectFile() = prj.GetFiles(prj.GetCategoryString(FileCategory.Elements) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, True)
            'update progress bar message
            pmTmp = New Autodesk.AutoCAD.Runtime.ProgressMeter()
            pmTmp.Start("Deleting Elements")
            pmTmp.SetLimit(pfElementS.Count)
            For Each pfELem As ProjectFile In pfElementS
                pmTmp.MeterProgress()
                ' Paths are compared lower-cased, so D:\P\Elements\<sets>\AB\Wall-AB.dwg in the
                ' xref list keeps d:\p\elements\<sets>\ab\wall-ab.dwg in the project.
                Dim InXrefCollection = From fiTmp As FileInfo In xrefs
                                       Where fiTmp.FullName.ToLower = pfELem.DrawingFullPath.ToLower
                Select Case InXrefCollection.Count
                    Case Is < 1
                        ' A drawing no sheet reaches is removed from the project through
                        ' RemoveConstruct, without any prompt, and counted for the summary.
                        prj.RemoveConstruct(pfELem.Category, pfELem.Name)
                        cntPf = cntPf + 1
                End Select
            Next
            pmTmp.Stop()

            'purge constructs
            Dim pfConstructS As ProjectFile() = prj.GetFiles(prj.GetCategoryString(FileCategory.Systems) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, True)
            'update progress bar message
            pmTmp = New Autodesk.AutoCAD.Runtime.ProgressMeter()
            pmTmp.Start("Deleting Constructs")
            pmTmp.SetLimit(pfConstructS.Count)
            For Each pfConstruct As ProjectFile In pfConstructS
                pmTmp.MeterProgress()
                Dim InXrefCollection = From fiTmp As FileInfo In xrefs
                                       Where fiTmp.FullName.ToLower = pfConstruct.DrawingFullPath.ToLower
                Select Case InXrefCollection.Count
                    Case Is < 1
                        prj.RemoveConstruct(pfConstruct.Category, pfConstruct.Name)
                        cntPf = cntPf + 1
                End Select
            Next
            pmTmp.Stop()

            'purge views
            Dim pfViewS As ProjectFile() = prj.GetFiles(prj.GetCategoryString(FileCategory.Views) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, True)
            'update progress bar message
            pmTmp = New Autodesk.AutoCAD.Runtime.ProgressMeter()
            pmTmp.Start("Deleting Views")
            pmTmp.SetLimit(pfViewS.Count)
            For Each pfView As ProjectFile In pfViewS
                pmTmp.MeterProgress()
                Dim InXrefCollection = From fiTmp As FileInfo In xrefs
                                       Where fiTmp.FullName.ToLower = pfView.DrawingFullPath.ToLower
                Select Case InXrefCollection.Count
                    Case Is < 1
                        prj.RemoveConstruct(pfView.Category, pfView.Name)
                        cntPf = cntPf + 1
                End Select
            Next
            pmTmp.Stop()

            'Delete backup files and empty folders
            pmTmp = New Autodesk.AutoCAD.Runtime.ProgressMeter()
            pmTmp.Start("Cleaning up...")
            pmTmp.SetLimit(1)
            pmTmp.MeterProgress()

            ' The three option-set folders are resolved through the project, so this clean-up
            ' covers the same trees the removal loops worked on.
            Dim dirElem As New DirectoryInfo(prj.GetFullPath(prj.GetCategoryString(FileCategory.Elements) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory))
            Dim dirConst As New DirectoryInfo(prj.GetFullPath(prj.GetCategoryString(FileCategory.Systems) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory))
            Dim dirView As New DirectoryInfo(prj.GetFullPath(prj.GetCategoryString(FileCategory.Views) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory))

            'Must delete empty folders until no sub folders remain.
            Do
                Dim deletedFolder As Boolean = False
                If dirElem.Exists = True Then
                    'delete bak files
                    For Each fiBak As FileInfo In dirElem.GetFiles("*.bak", System.IO.SearchOption.AllDirectories)
                        fiBak.Delete()
                        cntBackupFiles = cntBackupFiles + 1
                        ' Deleting a backup file also sets the flag, since it can leave its folder
                        ' empty for the next pass.
                        deletedFolder = True
                    Next
                    'delete empty directories
                    Dim dir_list As New List(Of DirectoryInfo)
                    ' Only subfolders are listed, so the option-set root folder itself is never
                    ' deleted even when it ends up empty.
                    For Each sub_dir As DirectoryInfo In dirElem.GetDirectories("*", System.IO.SearchOption.AllDirectories)
                        If sub_dir.GetDirectories().Count < 1 AndAlso sub_dir.GetFiles().Count < 1 Then
                            dir_list.Add(sub_dir)
                        End If
                    Next
                    For Each dir As DirectoryInfo In dir_list
                        If dir.Exists = True Then
                            ' Empty here means no files and no subfolders of any kind, and the
                            ' recursive delete removes the folder from disk directly.
                            dir.Delete(True)
                            cntFolders = cntFolders + 1
                            deletedFolder = True
                        End If
                    Next
                End If

                If dirConst.Exists = True Then
                    'delete bak files
                    For Each fiBak As FileInfo In dirConst.GetFiles("*.bak", System.IO.SearchOption.AllDirectories)
                        fiBak.Delete()
                        cntBackupFiles = cntBackupFiles + 1
                        deletedFolder = True
                    Next
                    'delete empty directories
                    Dim dir_list As New List(Of DirectoryInfo)
                    For Each sub_dir As DirectoryInfo In dirConst.GetDirectories("*", System.IO.SearchOption.AllDirectories)
                        If sub_dir.GetDirectories().Count < 1 AndAlso sub_dir.GetFiles().Count < 1 Then
                            dir_list.Add(sub_dir)
                        End If
                    Next
                    For Each dir As DirectoryInfo In dir_list
                        If dir.Exists = True Then
                            dir.Delete(True)
                            cntFolders = cntFolders + 1
                            deletedFolder = True
                        End If
                    Next
                End If

                If dirView.Exists = True Then
                    'delete bak files
                    For Each fiBak As FileInfo In dirView.GetFiles("*.bak", System.IO.SearchOption.AllDirectories)
                        fiBak.Delete()
                        cntBackupFiles = cntBackupFiles + 1
                        deletedFolder = True
                    Next
                    'delete empty directories
                    Dim dir_list As New List(Of DirectoryInfo)
                    For Each sub_dir As DirectoryInfo In dirView.GetDirectories("*", System.IO.SearchOption.AllDirectories)
                        If sub_dir.GetDirectories().Count < 1 AndAlso sub_dir.GetFiles().Count < 1 Then
                            dir_list.Add(sub_dir)
                        End If
                    Next
                    For Each dir As DirectoryInfo In dir_list
                        If dir.Exists = True Then
                            dir.Delete(True)
                            cntFolders = cntFolders + 1
                            deletedFolder = True
                        End If
                    Next
                End If

                ' The loop ends on the first pass that deletes neither a backup file nor a folder.
                If deletedFolder = False Then Exit Do
            Loop
            pmTmp.Stop()
        End Using
        ' The project is closed only after the disk clean-up, and the summary shows the three
        ' counts.
        ProjectBaseServices.Service.ProjectManager.CloseProject(prj, True)
        MessageBox.Show("(" & cntPf & ") project files deleted." & vbCrLf & vbCrLf & "(" & cntBackupFiles & ") backup files deleted." & vbCrLf & vbCrLf & "(" & cntFolders & ") folders deleted.", "Purge results", MessageBoxButton.OK, MessageBoxImage.Information)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(PurgeSolvedSets)), Nothing)
    End Sub

    ''' <summary>Iteratively get nested Xrefs</summary>
    ''' <param name="xHostPath">The path to the Xref HostDwg.</param>
    ''' <param name="xrefs">The List to add Xref Files.</param>
    ''' <remarks></remarks>
    Private Sub GetNestedXrefs(ByVal xHostPath As String, ByRef xrefs As List(Of FileInfo))
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetNestedXrefs)), Nothing)
        Dim fi As New FileInfo(xHostPath)
        ' A host drawing that is missing on disk adds nothing and raises no error.
        If fi.Exists = False Then Exit Sub
        Try
            Using db As New Autodesk.AutoCAD.DatabaseServices.Database(False, True) 'SetDefaults As Boolean 'BuildDefaultDrawing As Boolean
                db.ReadDwgFile(xHostPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)

                Using objTrans As Transaction = db.TransactionManager.StartTransaction()
                    Dim xrefGraph As XrefGraph = db.GetHostDwgXrefGraph(True)
                    'loop through the top level xrefs only
                    For i As Integer = 1 To xrefGraph.NumNodes - 1
                        Dim xrefNode As XrefGraphNode = xrefGraph.GetXrefNode(i)
                        If xrefNode.IsNested = False Then
                            Dim xrefBTR As BlockTableRecord = objTrans.GetObject(xrefNode.BlockTableRecordId, OpenMode.ForRead)
                            Dim xPath As String = xrefBTR.PathName 'This is a database property used for initially setting the path of an xref.
                            'filter
                            xPath = Path.GetFullPath(Path.Combine(fi.DirectoryName, xPath))
                            'We want only option set files
                            If xPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") < 0 Then
                                Continue For
                            End If
                            'Skip files that were already collected
                            Dim query = From fiTmp As FileInfo In xrefs
                                         Where fiTmp.FullName.ToLower = xPath.ToLower
                            ' The case-insensitive duplicate test keeps the list unique and also
                            ' stops recursion on drawings already visited, including circular
                            ' references.
                            If query.Count > 0 Then Continue For
                            'logging breadcrumb debug
                            GarbeRen.Logging.LogService._logger.LogDebug(String.Format("{0}", NameOf(GetNestedXrefs)),
                                                                        New Dictionary(Of String, String) From {{"xPath", xPath}})
                            ' The path is added before recursing, so a drawing that refers back to
                            ' it finds it already listed.
                            xrefs.Add(New FileInfo(xPath))
                            GetNestedXrefs(xPath, xrefs)
                        End If
                    Next
                End Using
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            'logging breadcrumb error
            GarbeRen.Logging.LogService._logger.LogError(String.Format("Error in {0}", NameOf(GetNestedXrefs)), ex)
            ' Rethrowing lets PurgeSolvedSets stop before anything is removed; only AutoCAD
            ' runtime exceptions are logged here first.
            Throw
        End Try
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetNestedXrefs)), Nothing)
    End Sub

    ''' <summary>Get a list of options sets and options packages applied to the project.</summary>
    ''' <returns>List(Of SolveItem)</returns>
    Public Function GetAllSheetSolveItems() As List(Of SolveItem)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetAllSheetSolveItems)), Nothing)
        Dim solveItems As New List(Of SolveItem)
        'get flattened projfiles
        Dim prj As Project = GetActiveProject()
        If prj Is Nothing Then Return solveItems

        Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim xmlFile As String = fi.DirectoryName & "\garberen.xml"
        ' The settings XML is loaded once and the same document is handed to every recursive call,
        ' so lookups do not reload the file per xref.
        Dim docXml As XDocument = XDocument.Load(xmlFile)
        Dim setts As ProjectSettings = GarbeRenXml.GetProjectSettings(docXml)

        'loop through sheets and get nested flattened xrefs
        Dim projectSheets As ProjectFile() = prj.GetSheets(False)
        Dim pmTmp As New Autodesk.AutoCAD.Runtime.ProgressMeter()
        pmTmp.Start("Analyzing " & projectSheets.Count.ToString & " Sheets")
        pmTmp.SetLimit(projectSheets.Count - 1)
        For Each pfSheet As ProjectFile In projectSheets
            'update progress bar message
            pmTmp.MeterProgress()
            If pfSheet.IsCategory = False Then
                Try
                    'logging breadcrumb debug
                    GarbeRen.Logging.LogService._logger.LogDebug(String.Format("{0}", NameOf(GetAllSheetSolveItems)),
                                                                New Dictionary(Of String, String) From {{"Sheet", pfSheet.Name},
                                                                                                        {"Category", pfSheet.Category},
                                                                                                        {"DrawingFullPath", pfSheet.DrawingFullPath}})
                    ' Recursive is True, so option-set drawings nested inside other option-set
                    ' drawings are followed as well; the one shared list gathers items from all
                    ' sheets.
                    GetNestedSolveItems(docXml, prj, pfSheet, solveItems, True)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MsgBox(ex.Message)
                    'logging breadcrumb error
                    GarbeRen.Logging.LogService._logger.LogError(String.Format("Error in {0}", NameOf(GetAllSheetSolveItems)), ex)
                End Try
            End If
        Next
        pmTmp.Stop()
        ' The project opened by GetActiveProject is closed before the items are returned.
        ProjectBaseServices.Service.ProjectManager.CloseProject(prj, False)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetAllSheetSolveItems)), Nothing)
        Return solveItems
    End Function

    ''' <summary>Iteratively get nested solve items</summary>
    ''' <param name="SolveItems">The List to add solve items to.</param>
    ''' <remarks></remarks>
    Public Sub GetNestedSolveItems(ByVal xdoc As XDocument, ByVal prj As Project, ByVal pfXref As ProjectFile, ByRef SolveItems As List(Of SolveItem), ByVal Recursive As Boolean)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetNestedSolveItems)), Nothing)
        Try
            ' Category entries have no drawing to read, so they add nothing.
            If pfXref.IsCategory = False Then
                Using db As New Autodesk.AutoCAD.DatabaseServices.Database(False, True)
                    db.ReadDwgFile(pfXref.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                    Using objTrans As Transaction = db.TransactionManager.StartTransaction()
                        Dim xrefGraph As XrefGraph = db.GetHostDwgXrefGraph(True)
                        'loop through the top level xrefs only
                        For i As Integer = 1 To xrefGraph.NumNodes - 1
                            Dim xrefNode As XrefGraphNode = xrefGraph.GetXrefNode(i)
                            If xrefNode.IsNested = False Then
                                Dim xrefBTR As BlockTableRecord = objTrans.GetObject(xrefNode.BlockTableRecordId, OpenMode.ForRead)
                                Dim xPath As String = xrefBTR.PathName 'This is a database property used for initially setting the path of an xref.
                                'We want only option set files
                                If xPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") < 0 Then Continue For
                                xPath = xPath.TrimStart({"."c, "\"c})
                                ' The category is taken from the trimmed relative path before it
                                ' is shortened to the option-set part below.
                                Dim XREFcategory As FileCategory = prj.GetCategory(xPath)

                                ' Example: ..\Elements\<sets>\AB\Walls\Wall-AB.dwg is trimmed to
                                ' Elements\<sets>\AB\Walls\Wall-AB.dwg, cut here to
                                ' <sets>\AB\Walls\Wall-AB.dwg, then reduced to
                                ' AB\Walls\Wall-AB.dwg, so the first segment AB is the option-set
                                ' code.
                                xPath = xPath.Substring(xPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", 0))
                                xPath = Replace(xPath, GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", "")  'Strip off the option sets category from the relative path.
                                Dim SourceRelCat As String = xPath.Split("\")(0)
                                Dim IsValid As Boolean = True
                                Dim optset As OptSet = New OptSet
                                optset.Code = SourceRelCat
                                'To insure the find/replace settings have no performance impact, just get a list of all lspec.xml codes for the project options sets.
                                optset = GarbeRenXml.GetOptSet(xdoc, optset, True)
                                'Check for the mirror modules.
                                If optset Is Nothing Then
                                    ' A code without its own settings entry that starts with the
                                    ' mirror prefix borrows the data of the set without that
                                    ' prefix, but keeps the prefixed code so items stay distinct
                                    ' from the unmirrored set.
                                    If Left(SourceRelCat, Len(GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet)) = GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet Then
                                        Dim Newoptset As OptSet = New OptSet
                                        Newoptset.Code = Replace(SourceRelCat, GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet, "") 'Remove the mirror prefix.
                                        Newoptset = GarbeRenXml.GetOptSet(xdoc, Newoptset, True)
                                        If Newoptset IsNot Nothing Then
                                            optset = Newoptset
                                            optset.Code = SourceRelCat
                                        End If
                                    End If
                                End If
                                ' When neither lookup finds data, a bare set with only the code is
                                ' used and the item is marked invalid instead of being dropped.
                                If optset Is Nothing Then
                                    'This only occurs when the optionset has no lspec.xml data.
                                    optset = New OptSet
                                    optset.Code = SourceRelCat
                                    IsValid = False
                                End If
                                'File model of the option set file.
                                Dim FileName As String = Path.GetFileNameWithoutExtension(xPath)
                                Dim FileRelCat As String = prj.GetCategoryRelativePath(xPath)
                                FileRelCat = FileRelCat.Replace(Path.GetFileName(xPath), "")
                                FileRelCat = FileRelCat.TrimEnd("\")
                                FileRelCat = prj.GetCategoryString(XREFcategory) & "\" & FileRelCat
                                ' This model describes the option-set drawing itself, with
                                ' FilePath holding the shortened path such as
                                ' AB\Walls\Wall-AB.dwg.
                                Dim sourceFM As FileModel = New FileModel(FileName, FileRelCat, xPath, XREFcategory, False)

                                'Strip the option set code off to get the source file.
                                xPath = Replace(xPath, SourceRelCat & "\", "")
                                xPath = Replace(xPath, "-" & SourceRelCat & ".dwg", ".dwg")
                                Dim xFileName As String = Path.GetFileNameWithoutExtension(xPath)
                                Dim xFileRelCat As String = prj.GetCategoryRelativePath(xPath)
                                xFileRelCat = xFileRelCat.Replace(Path.GetFileName(xPath), "")
                                xFileRelCat = xFileRelCat.TrimEnd("\")
                                xFileRelCat = prj.GetCategoryString(XREFcategory) & "\" & xFileRelCat
                                ' The full source path is built from the project folder of the
                                ' computed category plus the file name.
                                xPath = prj.GetFullPath(xFileRelCat) & "\" & Path.GetFileName(xPath)

                                'Check if the solve item already exists
                                Dim exists = From si As SolveItem In SolveItems
                                             Where si.OptSet.Code = optset.Code _
                                             AndAlso
                                             si.SourceFile.FilePath = xPath
                                If exists.Count < 1 Then
                                    'logging breadcrumb debug
                                    GarbeRen.Logging.LogService._logger.LogDebug(String.Format("{0}", NameOf(GetNestedSolveItems)),
                                                                                New Dictionary(Of String, String) From {{"OptSet", optset.Code},
                                                                                                                        {"SourceFile", xPath},
                                                                                                                        {"SolvedFile", sourceFM.FilePath}})
                                    Dim xFile As FileModel = New FileModel(xFileName, xFileRelCat, xPath, XREFcategory, False)

                                    ' The SolveItem takes the set, the source drawing model and
                                    ' the option-set drawing model in that order; the last
                                    ' argument is Nothing.
                                    Dim solveItm As SolveItem = New SolveItem(optset, xFile, sourceFM, Nothing) 'set the solve data before adding it
                                    solveItm.IsValid = IsValid
                                    SolveItems.Add(solveItm)

                                    'Continue walking down the tree.
                                    If Recursive = True Then
                                        ' Recursion follows the stored xref path resolved against
                                        ' the current file's category folder, so it descends into
                                        ' the option-set drawing itself rather than the computed
                                        ' source.
                                        Dim xrefPath As String = Path.GetFullPath(Path.Combine(pfXref.CategoryFullPath, xrefBTR.PathName))
                                        ' A path the project does not know returns Nothing and
                                        ' ends the walk on that branch.
                                        Dim pfXrefNew As ProjectFile = prj.GetFile(xrefPath)
                                        If pfXrefNew IsNot Nothing Then
                                            GetNestedSolveItems(xdoc, prj, pfXrefNew, SolveItems, Recursive)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End Using
                End Using
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Errors are shown and logged, and items already added to the list are kept.
            MsgBox(ex.Message)
            'logging breadcrumb error
            GarbeRen.Logging.LogService._logger.LogError(String.Format("Error in {0}", NameOf(GetNestedSolveItems)), ex)
        End Try
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetNestedSolveItems)), Nothing)
    End Sub


    ''' <summary>Delete option sets for a given project. If project opens sheet: command will refresh the project browser.</summary>
    ''' <param name="lspecfile">File path to the garberen xml file.</param>
    ''' <param name="apj">File path to the aecproject file.</param>
    ''' <param name="OptSets">List(Of Model.OptSets)</param>
    ''' <remarks>If there is no current project, then the action is ignored.</remarks>
    Public Sub PurgeOptionSets(ByVal lspecfile As String, ByVal apj As String, ByVal OptSets As List(Of OptSet))
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(PurgeOptionSets)), Nothing)
        Dim setts As ProjectSettings = GarbeRenXml.GetProjectSettings(lspecfile)
        Dim projectMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        ' The project is opened from the apj path passed in and closed before the refresh.
        Dim lsprojProj As Project = projectMgr.OpenProject(OpenMode.ForRead, apj)
        Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim needToRefreshApj As Boolean = False
        ' A Nothing list opens and closes the project without any change.
        If OptSets Is Nothing Then
            projectMgr.CloseProject(lsprojProj, False)
            Exit Sub
        End If
        'Loop through the OptSets.
        For Each optset As OptSet In OptSets
            ' The set's settings entry is deleted before its folders, and even when no folder is
            ' found on disk.
            GarbeRenXml.DelOptSet(lspecfile, optset)
            Dim strCategory As String = ""
            Dim strLocation As String = ""
            For mnu As Integer = 0 To 2
                If mnu = 0 Then
                    strCategory = lsprojProj.ElementCategory
                    strLocation = lsprojProj.Configuration.ElementLocation
                ElseIf mnu = 1 Then
                    strCategory = lsprojProj.SystemCategory
                    strLocation = lsprojProj.Configuration.ConstructLocation
                ElseIf mnu = 2 Then
                    strCategory = lsprojProj.ViewCategory
                    strLocation = lsprojProj.Configuration.ViewLocation
                End If
                strLocation &= GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory
                Dim dir As New DirectoryInfo(strLocation)
                If dir.Exists = True Then
                    Dim subs As DirectoryInfo() = dir.GetDirectories
                    For Each dirSub As DirectoryInfo In subs
                        'Delete sub folder.
                        Dim strFind As String = "\" & optset.Code
                        ' Same exact-name folder match as in RenameProjectFiles: only a folder
                        ' whose own name equals the code is picked.
                        If dirSub.FullName.Contains(strFind) AndAlso dirSub.FullName.StartsWith(strFind) = False Then
                            Dim lastFind As String = dirSub.FullName.Substring(dirSub.FullName.LastIndexOf(strFind) + 1)
                            If lastFind = optset.Code Then
                                ' The whole option-set folder, files included, is deleted straight
                                ' from disk rather than through the project API, which is why the
                                ' project is refreshed afterwards.
                                dirSub.Delete(True)
                                needToRefreshApj = True
                                ' At most one folder per category is deleted for each set.
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next
        Next
        projectMgr.CloseProject(lsprojProj, False)
        ' The refresh command is sent only when at least one folder was deleted.
        If needToRefreshApj Then
            RefreshActiveProject()
        End If
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(PurgeOptionSets)), Nothing)
    End Sub

    ''' <summary>Delete the option packages selected.</summary>
    ''' <param name="lspecFile">File path to the garberen xml file.</param>
    ''' <param name="optPackages">List(Of OptPackage)</param>
    Public Sub PurgeOptionPackages(ByVal lspecFile As String, ByVal optPackages As List(Of OptPackage))
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(PurgeOptionPackages)), Nothing)
        ' Only entries in the settings file are removed; no drawings or folders are touched.
        If optPackages Is Nothing Then Exit Sub
        For Each optPack As OptPackage In optPackages
            GarbeRenXml.DelOptPackage(lspecFile, optPack)
        Next
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(PurgeOptionPackages)), Nothing)
    End Sub

    ''' <summary>Test if the name is valid. Used to ensure the project object has a valid name.</summary>
    ''' <param name="name">Proposed name of object.</param>
    ''' <param name="ExcludePeriod">Default=false.</param>
    ''' <returns>True/False</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 1.14.2016 - period is not allowed in the filename by default
    ''' </history>
    Public Function IsValidName(ByVal name As String, Optional ByVal ExcludePeriod As Boolean = False) As Boolean
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(IsValidName)), Nothing)
        ' Each listed string is a single character that must not appear anywhere in the name.
        Dim InValidName As New List(Of String)
        InValidName.Add("#") '35. Number Sign.
        InValidName.Add("%") '37. Percent Sign.
        InValidName.Add("&") '38. Ampersand.
        InValidName.Add("{") '123. Left Curly Brackets.
        InValidName.Add("}") '125. Right Curly Brackets.
        InValidName.Add("\") '92. Back Slash.
        InValidName.Add("<") '60. Left Arrow.
        InValidName.Add(">") '62. Right Arrow.
        InValidName.Add("*") '42. Asterisk.
        InValidName.Add("?") '63. Question Mark.
        InValidName.Add("/") '47. Forward Slash.
        InValidName.Add("$") '36. Dollar sign.
        InValidName.Add("!") '33. Exclamation point.
        InValidName.Add("'") '39. Single Quotes.
        InValidName.Add("""") '34. Double Quotes.
        InValidName.Add(":") '58. Colon.
        InValidName.Add("@") '64. At Symbol.
        InValidName.Add("+") '43. Plus.
        InValidName.Add("`") '96. Accent grave.
        InValidName.Add("|") '124. Pipe.
        InValidName.Add("=") '61. Equal Sign.
        ' With ExcludePeriod True the period is left off the list, so "A.B" is accepted; by
        ' default it is rejected.
        If ExcludePeriod = False Then InValidName.Add(".")
        For Each str As String In InValidName
            ' InStr returns the 1-based position or 0, so any hit rejects the name. An empty or
            ' Nothing name contains nothing and is accepted.
            If InStr(name, str) > 0 Then Return False
        Next
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(IsValidName)), Nothing)
        Return True
    End Function

    ''' <summary>Open the project and return a reference to the project</summary>
    ''' <returns>AecProject
    ''' <example>Simple usage: Project projectFile = GetActiveProject()</example>
    ''' </returns>
    ''' <remarks>
    ''' Will not try to load from a file location
    ''' </remarks>
    Public Function GetActiveProject() As Project
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetActiveProject)), Nothing)
        Dim projectMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        ' The project is opened read-only from the current project path; each caller in this
        ' module closes it with CloseProject when finished.
        If projectMgr.HasCurrentProject Then
            Return projectMgr.OpenProject(OpenMode.ForRead, projectMgr.CurrentProjectFileName.Path)
        Else
            GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetActiveProject)), Nothing)
            ' No current project gives Nothing, and callers test for that before using the result.
            Return Nothing
        End If
    End Function


    ''' <summary>Resfresh an active project in AutoCAD by running the refresh command.</summary>
    Public Sub RefreshActiveProject()
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(RefreshActiveProject)), Nothing)
        ' An active document is made available first, because the command is sent through it.
        DwgTools.EnsureActiveDocument()
        ' The trailing space acts like pressing Enter, so the refresh command is submitted, not
        ' just typed.
        Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("_AecRefreshProject ")
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(RefreshActiveProject)), Nothing)
    End Sub


    ''' <summary>
    ''' Try to delete a file.
    ''' </summary>
    ''' <param name="path">The path to the file.</param>
    ''' <returns>True/False - delete was successful.</returns>
    ''' <remarks></remarks>
    Public Function RemoveDrawings(path As String) As Boolean
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(RemoveDrawings)), Nothing)
        Dim deleted As Boolean = True
        Try
            ' The drawing goes to the recycle bin and only error dialogs are shown; a cancel by
            ' the user raises nothing and just leaves the file in place.
            Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(path, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin, Microsoft.VisualBasic.FileIO.UICancelOption.DoNothing)
            ' Success is judged by whether the drawing is gone afterwards, not by the delete call
            ' itself.
            If System.IO.File.Exists(path) = False Then
                ' The companion XML shares the drawing's name: D:\P\Wall.dwg pairs with
                ' D:\P\Wall.xml. The replacement is case-sensitive.
                Dim pathXml As String = path.Replace(".dwg", ".xml")
                ' A drawing without an XML companion still counts as deleted.
                If System.IO.File.Exists(pathXml) Then
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(pathXml, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin, Microsoft.VisualBasic.FileIO.UICancelOption.DoNothing)
                End If
            Else
                deleted = False
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught here; other exception types propagate to
            ' the caller.
            GarbeRen.Logging.LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace), Nothing)
            ' False is also returned for Autodesk runtime exceptions, as it is when the
            ' drawing still exists.
            deleted = False
        End Try
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(RemoveDrawings)), Nothing)
        Return deleted
    End Function

    ''' <summary>
    ''' Builds the list of mirrored option sets that exist as folders in the project but have no
    ''' settings entry of their own, naming each after the set it mirrors when that set is known.
    ''' Returns Nothing when no project is current.
    ''' </summary>
    Public Function GetMirrorOptSets() As ObservableCollection(Of OptSet)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(ProjectTools), NameOf(GetMirrorOptSets)), Nothing)
        'get flattened projfiles
        Dim prj As Project = GetActiveProject()
        If prj Is Nothing Then Return Nothing
        Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim xmlFile As String = fi.DirectoryName & "\garberen.xml"

        Dim allFileCategories() As FileCategory = {FileCategory.Elements, FileCategory.Systems, FileCategory.Views}
        Dim rtn As New ObservableCollection(Of OptSet)
        'Iterate list of file categories.
        For Each count As FileCategory In allFileCategories
            Dim projFiles() As Autodesk.Aec.Project.ProjectFile
            ' Lists the drawings inside each category's option-set folder.
            projFiles = prj.GetFiles(prj.GetCategoryString(count) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, True)
            Dim projectFilesStripped = From pf As ProjectFile In projFiles
                                       Select pf, optSetCode = pf.RelativeCategory.Split("\")(1)
            ' Only codes beginning with the mirror prefix are kept, each once per category.
            Dim projFileMirrorOptCodes = From b In projectFilesStripped
                                         Where Left(b.optSetCode, Len(GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet)) = GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet
                                         Select b.optSetCode Distinct
            For Each item As String In projFileMirrorOptCodes
                Dim optSetTmp1 As New OptSet
                optSetTmp1.Code = item
                ' A code already collected from an earlier category is not added again.
                Dim osList1 = From os In rtn Where os.Code = optSetTmp1.Code Select os

                'Add the code to the collection.
                If osList1.Any = False Then
                    ' Codes that have their own settings entry are left out; only mirror codes
                    ' that exist only on disk are returned.
                    Dim optSetLspec As OptSet = GarbeRenXml.GetOptSet(xmlFile, optSetTmp1, True)
                    If optSetLspec Is Nothing Then
                        Dim mirrorOpt As OptSet = New OptSet
                        mirrorOpt.Code = Replace(item, GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet, "") 'Remove the mirror prefix.
                        Dim optSetMirror As OptSet = GarbeRenXml.GetOptSet(xmlFile, mirrorOpt, True)
                        ' The name is copied from the set without the prefix when that set exists;
                        ' otherwise the entry is added with just its code.
                        If optSetMirror IsNot Nothing Then optSetTmp1.Name = optSetMirror.Name
                        rtn.Add(optSetTmp1)
                    End If
                End If
            Next
        Next
        ' The project opened by GetActiveProject is closed before returning.
        ProjectBaseServices.Service.ProjectManager.CloseProject(prj, False)
        GarbeRen.Logging.LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(ProjectTools), NameOf(GetMirrorOptSets)), Nothing)
        Return rtn
    End Function

    Public Function IsProjectOpen(ByVal mgr As ProjectBaseManager, ByVal fiApj As FileInfo) As Boolean
        GarbeRen.Logging.LogService._logger.LogDebug(String.Format("{0}.{1}", NameOf(ProjectTools), NameOf(IsProjectOpen)), Nothing)
        ' The paths are compared case-insensitively, and the result is False whenever no project
        ' is current.
        Return mgr.HasCurrentProject AndAlso mgr.CurrentProjectFileName.Path.ToLower = fiApj.FullName.ToLower
    End Function

    ''' <summary>
    ''' Get a list of project files that are selected
    ''' </summary>
    ''' <returns></returns>
    Public Function GetSelectedProjectFiles(ByVal lspecfile As String, ByVal fiApj As FileInfo, ByVal prj As Project) As List(Of FileModel)
        GarbeRen.Logging.LogService._logger.LogDebug(String.Format("{0}.{1}", NameOf(ProjectTools), NameOf(GetSelectedProjectFiles)), Nothing)
        ' The tree is built with solved and option-set drawings excluded and no include filter.
        Dim projectFiles As FolderModel = ProjectTools.GetProjectFiles(lspecfile, fiApj.FullName, True, True, Nothing)
        ' Every file in the tree is selected, so the returned list holds all project drawings that
        ' were kept when the tree was built.
        projectFiles.SelAllFiles(True)
        Return projectFiles.GetSelectedFiles
    End Function

End Module
