' Shared helpers for a job-folder workflow. They validate names and e-mail addresses, compute
' relative paths and check file locks, copy and delete job folders, and build a FolderModel tree
' of drawings from the FileLocations in an .apj file. They also list Revit files in a job, write
' option and sheet-schedule CSVs, send SMTP mail and list the WPF named brushes. The module holds
' no fields, so the methods share no state; most take the path of an lspec file, treat that file's
' directory as the job directory and read settings through GarbeRenXml. CopyJobFolder recurses
' through itself and hands files in the solved-category folder to CopyFileInSolvedFolderACAOnly,
' while GetProjectFiles creates four top folders and fills the first three through
' GetRecursiveProjectFiles, which uses GetRelativePath.
Imports System.IO
Imports System.Net.Mail
Imports System.Reflection
Imports System.Windows.Media
Imports GarbeRen.Common.Models
Imports System.Xml.Linq


Public Module Tools
    ''' <summary>
    ''' Returns False as soon as the name contains any listed character; a period is rejected unless
    ''' ExcludePeriod is True. An empty name contains none of them and returns True.
    ''' </summary>
    Public Function IsValidName(name As String, Optional ExcludePeriod As Boolean = False) As Boolean
        Dim lsProhibitedChar As New List(Of String)
        lsProhibitedChar.Add("#")
        lsProhibitedChar.Add("%")
        lsProhibitedChar.Add("&")
        lsProhibitedChar.Add("{")
        lsProhibitedChar.Add("}")
        lsProhibitedChar.Add("\")
        lsProhibitedChar.Add("<")
        lsProhibitedChar.Add(">")
        lsProhibitedChar.Add("*")
        lsProhibitedChar.Add("?")
        lsProhibitedChar.Add("/")
        lsProhibitedChar.Add("$")
        lsProhibitedChar.Add("!")
        lsProhibitedChar.Add("'")
        lsProhibitedChar.Add("""")
        lsProhibitedChar.Add(":")
        lsProhibitedChar.Add("@")
        lsProhibitedChar.Add("+")
        lsProhibitedChar.Add("`")
        lsProhibitedChar.Add("|")
        lsProhibitedChar.Add("=")
        lsProhibitedChar.Add(":")
        lsProhibitedChar.Add("[")
        lsProhibitedChar.Add("]")
        lsProhibitedChar.Add(";")
        lsProhibitedChar.Add("~")
        lsProhibitedChar.Add("¶")
        If ExcludePeriod = False Then
            lsProhibitedChar.Add(".")
        End If

        ' InStr is 1-based and returns 0 when the character is absent, so any positive result
        ' means a hit.
        For Each strProhibitedChar In lsProhibitedChar
            If InStr(name, strProhibitedChar) > 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    'Returns relative path of a file relative from a base path
    Public Function GetRelativePath(fullPath As String, basePath As String) As String
        Try
            ' Both paths must be absolute for Uri to parse them; any failure here, or later in the
            ' method, lands in the catch and returns fullPath unchanged.
            Dim pathUri As New Uri(basePath)
            Dim fileFullPath As New Uri(fullPath)
            Dim relativeUri As Uri = pathUri.MakeRelativeUri(fileFullPath)
            ' Separators are switched to backslashes before unescaping, so an escaped character
            ' such as %20 becomes a space only after the slash replacement.
            Dim unescapedString As String = Uri.UnescapeDataString(relativeUri.ToString.Replace("/", "\"))
            ' The result is given a leading ".\" unless it already starts with a dot (as "..\"
            ' results do). If the relative result is empty, Substring throws and the catch returns
            ' fullPath.
            If unescapedString.Substring(0, 1) <> "." Then
                unescapedString = ".\" & unescapedString
            End If
            Return unescapedString
        Catch ex As Exception
            Return fullPath
        End Try
    End Function

    ''' <summary>
    ''' Reads the text of the root's Version element; a missing file, bad XML or a missing element
    ''' all fall to the catch, which returns a fixed fallback string instead of throwing.
    ''' </summary>
    Public Function GetApjVersion(apj As String) As String
        Try
            Dim xdoc = XDocument.Load(apj)
            Dim xeVersion = xdoc.Root.Element("Version")
            Return xeVersion.Value
        Catch ex As Exception
            Return "77"
        End Try
    End Function
    ''' <summary>
    ''' Tests the file by trying to open it for read-write with no sharing. Only an IOException
    ''' counts as locked; other exceptions, such as access denied, propagate to the caller.
    ''' </summary>
    Public Function IsFileLocked(path As String) As Boolean
        Dim result As Boolean
        Dim fi = New FileInfo(path)
        Dim stream As FileStream = Nothing
        Try
            stream = fi.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        Catch ex As IOException
            ' The file is unavailable because it is:
            ' still being written to
            ' or being processed by another thread
            ' or does not exist (has already been processed)
            result = True
            Return True
        Finally
            ' Runs on both paths, so a stream that did open is closed before False is returned.
            If (Not stream Is Nothing) Then
                stream.Close()
            End If
        End Try
        'file is not locked
        result = False
        Return False
    End Function

    'Copies job folder to the target directory(usually JobFile folder).
    Public Sub CopyJobFolder(SourceFolderPath As String, JobFolderPath As String,
                             ExcludeFolderList As List(Of DirectoryInfo),
                             ByRef ErrorList As List(Of FailureMessage),
                             ExcludeFileList As List(Of FileInfo), lspecfile As String, isRevitProject As Boolean, Optional optSels As List(Of OptSel) = Nothing)
        ' Used only to find the lspec file's own directory when backup Revit files are cleaned up.
        Dim fiLspec = New FileInfo(lspecfile)
        Try
            ' The target is created first so files can be copied into it; each recursive call does
            ' the same for its subfolder.
            If Not System.IO.Directory.Exists(JobFolderPath) Then
                System.IO.Directory.CreateDirectory(JobFolderPath)
            End If

            For Each sourceFile As String In System.IO.Directory.GetFiles(SourceFolderPath)
                Try
                    Dim JobFile As String = Path.Combine(JobFolderPath, System.IO.Path.GetFileName(sourceFile))
                    ' Inside the solved-category folder of a non-Revit project, a file is copied
                    ' only if a matching file option selects it, and the exclusion handling below
                    ' is skipped.
                    If isRevitProject = False AndAlso IsSolvedFolder(SourceFolderPath) Then

                        CopyFileInSolvedFolderACAOnly(lspecfile, sourceFile, optSels, JobFile)
                        Continue For
                    End If

                    ' With no exclusions every file is copied, overwriting any existing copy in
                    ' the target.
                    If ExcludeFileList.Count = 0 Then
                        System.IO.File.Copy(sourceFile, JobFile, True)
                    Else
                        Dim setting = GarbeRenXml.GetCleanUpSettings(lspecfile)
                        ' When cleanup keeps Revit backups, numbered backups found beside the
                        ' lspec file are deleted from the job folder on every file pass. For
                        ' House.0001.rvt: removing the last extension gives House.0001,
                        ' GetFileNameWithoutExtension gives House, and the pattern House.####.rvt
                        ' matches, so House.0001.rvt is deleted.
                        If setting.IsBackupRevitFilesSelected Then
                            For Each fiTemp In fiLspec.Directory.GetFiles
                                If fiTemp.Extension = ".rvt" Then
                                    Dim strTemp = Path.GetFileNameWithoutExtension(fiTemp.Name.Remove(fiTemp.Name.LastIndexOf("."))) & "."
                                    If fiTemp.Name Like strTemp & "####.rvt" Then
                                        File.Delete(JobFolderPath & "\" & fiTemp.Name)
                                    End If
                                End If
                            Next
                        End If
                        ' The file is copied once for each exclusion entry it does not match, and
                        ' deleted when it meets a matching entry. With entries a.txt and b.dwg,
                        ' source b.dwg is copied on the first entry and then deleted on the
                        ' second.
                        For Each fiExclude In ExcludeFileList
                            If JobFile = JobFolderPath & "\" & fiExclude.Name Then

                                If fiExclude.Extension = ".rvt" Then
                                    Dim strTemp = Path.GetFileNameWithoutExtension(fiExclude.Name.Remove(fiExclude.Name.LastIndexOf("."))) & "."
                                    ' A numbered backup such as House.0001.rvt that matches an
                                    ' entry is neither deleted here nor ends the loop, so later
                                    ' entries can still copy it.
                                    If Not fiExclude.Name Like strTemp & "####.rvt" Then
                                        File.Delete(JobFolderPath & "\" & fiExclude.Name)
                                        Exit For
                                    End If
                                Else
                                    File.Delete(JobFolderPath & "\" & fiExclude.Name)
                                    Exit For
                                End If
                            Else
                                File.Copy(sourceFile, JobFile, True)
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' A failure on one file is recorded and the loop moves on to the next file;
                    ' the location recorded is the job folder itself.
                    ErrorList.Add(New FailureMessage(ex.Message, Path.Combine(JobFolderPath, "")))
                End Try
            Next

            For Each subDir As String In Directory.GetDirectories(SourceFolderPath)

                Dim dnTemp = Path.GetFileName(subDir).ToLower
                ' Revit projects skip the solved-category subfolder entirely. Names are compared
                ' in lower case, so the match ignores case.
                If isRevitProject AndAlso dnTemp = GarbeRenDefaults.SolvedCategory.ToLower Then
                Else
                    ' Subfolders named like either option-set category, or named backup, are also
                    ' skipped; the negated condition is true exactly for those three names.
                    If Not (dnTemp <> GarbeRenDefaults.OptionSetsCategory.ToLower AndAlso dnTemp <> GarbeRenDefaults.OptionSetsXrayCategory.ToLower) OrElse dnTemp.ToLower = "backup" Then
                    Else
                        ' A subfolder is also skipped when its full path, ignoring case, appears
                        ' in either the folder or the file exclusion list.
                        Dim lResult1 = From diTmp As DirectoryInfo In ExcludeFolderList
                                       Where diTmp.FullName.ToLower = subDir.ToLower
                        If lResult1.Count > 0 Then Continue For

                        Dim lResult2 = From fiTmp As FileInfo In ExcludeFileList
                                       Where fiTmp.FullName.ToLower = subDir.ToLower
                        If lResult2.Count > 0 Then Continue For


                        ' Recursively copy all subdirectories.  
                        Dim strTargetJob As String = Path.Combine(JobFolderPath, Path.GetFileName(subDir))
                        ' Recursion passes the same lists and the same ErrorList, so errors from
                        ' every level accumulate in one list.
                        CopyJobFolder(subDir, strTargetJob, ExcludeFolderList, ErrorList, ExcludeFileList, lspecfile, isRevitProject, optSels)
                    End If
                End If

            Next
        Catch ex As Exception
            ' Errors that stop a whole level, such as an unreadable source folder, are recorded
            ' with an empty location.
            ErrorList.Add(New FailureMessage(ex.Message, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Copies fiSource only when a file option names it. An option qualifies if
    ''' RefreshOverrideSetting is set and its rule holds for optSels. Its expected name is the
    ''' option's file name without extension, replaced by the name of the first condition whose rule
    ''' holds. For example, an option for Plan.dwg with no true condition expects a source named
    ''' Plan, then SolvedExtension, then any final extension. A source that no option names is not
    ''' copied.
    ''' </summary>
    Private Sub CopyFileInSolvedFolderACAOnly(lspecfile As String, fiSource As String, optSels As List(Of OptSel), fiJob As String)
        Dim nameWithoutExtension = Path.GetFileNameWithoutExtension(fiSource)
        Dim lsFileOpts = GarbeRenXml.GetFileOpts(lspecfile)
        For Each fopt In lsFileOpts
            If fopt.RefreshOverrideSetting AndAlso OptionRule.SolveRule(optSels, fopt.Rule) Then
                Dim nmTmp = Path.GetFileNameWithoutExtension(fopt.FileModel.FilePath)
                If fopt.Conditions.Any Then
                    For Each cond In fopt.Conditions
                        If OptionRule.SolveRule(optSels, cond.Rule) Then
                            nmTmp = cond.Name
                            Exit For
                        End If
                    Next
                End If
                Dim pf = nmTmp + GarbeRenDefaults.SolvedExtension
                ' The source name minus its last extension must equal the chosen name followed by
                ' GarbeRenDefaults.SolvedExtension.
                If nameWithoutExtension = pf Then
                    File.Copy(fiSource, fiJob, True)
                    ' The first matching option wins; later options are not checked.
                    Exit For
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Case-insensitive match of the folder's last path segment against the solved category name.
    ''' </summary>
    Private Function IsSolvedFolder(sourceFolderPath As String) As Boolean
        Dim dnTemp = Path.GetFileName(sourceFolderPath).ToLower
        If dnTemp = GarbeRenDefaults.SolvedCategory.ToLower Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Deletes every file in the tree, recursing into each subdirectory; the directories themselves
    ''' are left in place. A missing directory is a no-op.
    ''' </summary>
    Public Sub DeleteDirectory(di As DirectoryInfo)
        If di.Exists Then
            Dim fiArr As FileInfo() = di.GetFiles()
            For Each fi In fiArr
                fi.Delete()
            Next
            Dim diArr As DirectoryInfo() = di.GetDirectories()
            For Each dri In diArr
                DeleteDirectory(dri)
            Next
        End If
    End Sub

    Public Sub DirectoryCopy(ByVal sourceDirName As String, ByVal destDirName As String, ByVal copySubDirs As Boolean)
        ' Get the subdirectories for the specified directory.
        Dim dir As DirectoryInfo = New DirectoryInfo(sourceDirName)

        If Not dir.Exists Then
            Throw New DirectoryNotFoundException(
                "Source directory does not exist or could not be found: " _
                & sourceDirName)
        End If

        ' The subdirectory list is taken before the destination is created, so a new destination
        ' inside the source is not copied into itself.
        Dim dirs As DirectoryInfo() = dir.GetDirectories()
        ' If the destination directory doesn't exist, create it.
        If Not Directory.Exists(destDirName) Then
            Directory.CreateDirectory(destDirName)
        End If

        ' Get the files in the directory and copy them to the new location.
        Dim files As FileInfo() = dir.GetFiles()
        For Each fi As FileInfo In files
            Dim temppath As String = Path.Combine(destDirName, fi.Name)
            ' Overwrite is False, so a file that already exists in the destination makes CopyTo
            ' throw and ends the copy.
            fi.CopyTo(temppath, False)
        Next

        ' If copying subdirectories, copy them and their contents to new location.
        If copySubDirs Then
            For Each subdir As DirectoryInfo In dirs
                Dim temppath As String = Path.Combine(destDirName, subdir.Name)
                DirectoryCopy(subdir.FullName, temppath, copySubDirs)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty FolderModel when the lspec file is missing or its directory has no .apj
    ''' file. Otherwise it returns up to four top folders (Elements, Constructs, Views, Revit),
    ''' keeping only those that hold files or subfolders.
    ''' </summary>
    Public Function GetProjectFiles(lspecfile As String,
                                    Optional IgnoreSolvedFiles As Boolean = True, Optional IgnoreSolvedSetFiles As Boolean = True, Optional OnlyInclude As List(Of FileModel) = Nothing) As FolderModel

        Dim fm As New FolderModel
        If File.Exists(lspecfile) = False Then Return fm

        Dim fiLspec = New FileInfo(lspecfile)
        Dim diJob As DirectoryInfo = fiLspec.Directory
        Dim fiApj As FileInfo = Nothing
        Try
            ' The first .apj returned by the directory listing is used; when there is none,
            ' indexing throws and fiApj stays Nothing.
            fiApj = diJob.GetFiles("*.apj")(0)
        Catch ex As Exception
        End Try
        If fiApj Is Nothing Then Return fm

        Dim ps = GarbeRenXml.GetProjectSettings(lspecfile)

        Dim fldElement As New FolderModel("Elements")
        Dim fldConstruct As New FolderModel("Constructs")
        Dim fldView As New FolderModel("Views")
        Dim fldRevit As New FolderModel("Revit")
        ' The order of adding matters: indexes 0 to 2 are filled by the loop below by position,
        ' and index 3 is Revit.
        fm.Folders.Add(fldElement)
        fm.Folders.Add(fldConstruct)
        fm.Folders.Add(fldView)
        fm.Folders.Add(fldRevit)

        Dim apjDoc = XDocument.Load(fiApj.FullName)
        Dim xeFilelocation = apjDoc.Root.Element("FileLocations")
        ' Returns the tree with four empty, unpruned folders when FileLocations is absent, or when
        ' any of its three location elements is absent.
        If xeFilelocation Is Nothing Then Return fm

        Dim xeElementLoc = xeFilelocation.Element("ElementLocation")
        Dim XeConstructLoc = xeFilelocation.Element("ConstructLocation")
        Dim XeViewLoc = xeFilelocation.Element("ViewLocation")

        If xeElementLoc Is Nothing OrElse XeConstructLoc Is Nothing OrElse XeViewLoc Is Nothing Then Return fm

        ' Location values are appended to the job directory, so they are read as paths relative to
        ' it.
        Dim diElement = New DirectoryInfo(diJob.FullName & "\" & xeElementLoc.Value)
        Dim diConstruct = New DirectoryInfo(diJob.FullName & "\" & XeConstructLoc.Value)
        Dim DiView = New DirectoryInfo(diJob.FullName & "\" & XeViewLoc.Value)

        Dim diCat As DirectoryInfo = Nothing
        Dim FileCat As Integer = 0
        For iType = 0 To 2
            If iType = 0 Then
                diCat = diElement
                FileCat = FolderType.ElementLocation
            ElseIf iType = 1 Then
                diCat = diConstruct
                FileCat = FolderType.ConstructLocation
            ElseIf iType = 2 Then
                diCat = DiView
                FileCat = FolderType.ViewLocation
            End If

            GetRecursiveProjectFiles(lspecfile, fiApj.FullName, FileCat, diCat, diCat, fm.Folders(iType), ps, IgnoreSolvedFiles, IgnoreSolvedSetFiles, OnlyInclude)
        Next iType

        Dim diRevit = New DirectoryInfo(diJob.FullName & "\Revit")
        ' The Revit entry is found only under the name Revit\ plus the .apj base name with .rvt,
        ' for example Revit\House.rvt for House.apj.
        Dim fiRevit = New FileInfo(diJob.FullName & "\Revit\" & Path.GetFileNameWithoutExtension(fiApj.FullName) & ".rvt")
        If fiRevit.Exists Then
            Dim fm1 = New FileModel(Path.GetFileNameWithoutExtension(fiRevit.FullName), "Revit", fiRevit.FullName, FolderType.RevitLocation, True)
            fldRevit.Files.Add(fm1)
        End If

        ' Empty folders are removed from the highest index down, so each removal leaves the
        ' indexes still to be checked unchanged.
        If fm.Folders(3).Files.Count < 1 AndAlso fm.Folders(3).Folders.Count < 1 Then
            fm.Folders.RemoveAt(3)
        End If
        If fm.Folders(2).Files.Count < 1 AndAlso fm.Folders(2).Folders.Count < 1 Then
            fm.Folders.RemoveAt(2)
        End If
        If fm.Folders(1).Files.Count < 1 AndAlso fm.Folders(1).Folders.Count < 1 Then
            fm.Folders.RemoveAt(1)
        End If
        If fm.Folders(0).Files.Count < 1 AndAlso fm.Folders(0).Folders.Count < 1 Then
            fm.Folders.RemoveAt(0)
        End If

        Return fm
    End Function
    ''' <summary>
    ''' Fills fld with a child FolderModel for each subdirectory (depth first) and a FileModel for
    ''' each valid drawing in di. diCat stays the category root, so relative paths are measured from
    ''' it.
    ''' </summary>
    Private Sub GetRecursiveProjectFiles(lspecfile As String, apj As String, FileCat As Integer, diCat As DirectoryInfo, di As DirectoryInfo, ByRef fld As FolderModel, ps As ProjectSettings, Optional IgnoreSolvedFiles As Boolean = True,
                                 Optional IgnoreSolvedSetFiles As Boolean = True, Optional OnlyInclude As List(Of FileModel) = Nothing)
        For Each subDir As DirectoryInfo In di.GetDirectories
            ' Unlike CopyJobFolder, these names are compared without lowercasing. Subfolders that
            ' are kept are added even if they end up empty, because pruning happens only at the
            ' top level.
            If subDir.Name = GarbeRenDefaults.SolvedCategory AndAlso IgnoreSolvedFiles = True Then
                Continue For
            End If
            If subDir.Name = GarbeRenDefaults.OptionSetsCategory AndAlso IgnoreSolvedSetFiles = True Then
                Continue For
            End If
            Dim subFld As New FolderModel(subDir.Name)
            fld.Folders.Add(subFld)
            GetRecursiveProjectFiles(lspecfile, apj, FileCat, diCat, subDir, subFld, ps, IgnoreSolvedFiles, IgnoreSolvedSetFiles, OnlyInclude)
        Next

        For Each fiXml As FileInfo In di.GetFiles("*.xml")
            ' With OnlyInclude given, an XML file is kept only if some entry's FilePath equals the
            ' XML file's full path.
            If Not OnlyInclude Is Nothing Then
                Dim lrstOnlyInclude = From fmTmp As FileModel In OnlyInclude
                                      Where fmTmp.FilePath = fiXml.FullName
                If lrstOnlyInclude.Count < 1 Then
                    Continue For
                End If
            End If
            Dim fiName As String = Path.GetFileNameWithoutExtension(fiXml.FullName)
            Dim xdoc = XDocument.Load(fiXml.FullName)
            Dim xeRoot As XElement = xdoc.Root

            ' A file counts as a drawing only if three things hold: its XML root is File, the
            ' root's Name attribute equals the file's base name ignoring case, and a .dwg with the
            ' same base name sits beside it.
            If xeRoot Is Nothing OrElse xeRoot.Name <> "File" Then Continue For

            Dim xaName = xeRoot.Attribute("Name")
            If xaName Is Nothing OrElse xaName.Value.ToLower <> fiName.ToLower Then
                Continue For
            End If

            Dim relativePath As String = ""
            Dim fiDwg = New FileInfo(di.FullName & "\" & fiName & ".dwg")

            If (fiDwg.Exists = False) Then
                Continue For
            End If

            ' Files at the category root get the category folder's name. Deeper files get the
            ' relative path: for root C:\Job\Elements and folder C:\Job\Elements\Walls, Uri yields
            ' Elements/Walls, which becomes .\Elements\Walls and is trimmed to Elements\Walls.
            If di.FullName = diCat.FullName Then
                relativePath = diCat.Name
            Else
                relativePath = Tools.GetRelativePath(di.FullName, diCat.FullName)
                relativePath = relativePath.TrimStart("."c, "\"c)
            End If

            Dim fm = New FileModel(fiName, relativePath, fiDwg.FullName, FileCat, True)
            ' Each model's option is looked up with the model already built, since the lookup
            ' takes the model as an argument.
            fm.FileOpt = GarbeRenXml.GetFileOpt(lspecfile, apj, fm)
            fld.Files.Add(fm)

        Next

    End Sub

    ''' <summary>
    ''' Lists the .rvt files in the lspec file's directory and removes numbered backups and the
    ''' named file. For example, House.0003.rvt has base name House.0003 and suffix 3, which is
    ''' positive, so it is removed; House.rvt has no dot in its base name and is kept.
    ''' </summary>
    Public Function GetRevitFiles(lspecfile As String, Optional ExcludeFileName As String = Nothing, Optional ExcludeBackups As Boolean = True) As List(Of FileInfo)
        Dim fiLspec = New FileInfo(lspecfile)
        Dim lsRevitInJob As List(Of FileInfo) = fiLspec.Directory.GetFiles("*.rvt").ToList
        ' The loop walks a copy of the list, so removing items from lsRevitInJob does not disturb
        ' the iteration.
        For Each fiRevit In lsRevitInJob.ToList
            If (ExcludeBackups = True) Then
                Dim strFn = Path.GetFileNameWithoutExtension(fiRevit.FullName)
                Dim index = strFn.LastIndexOf(".")
                ' index > 0 ignores a dot in first position. A suffix that does not parse as a
                ' number throws, the empty catch swallows it, and the file is kept.
                If index > 0 Then
                    Try
                        Dim nbr = CDbl(strFn.Substring(index + 1))
                        If nbr > 0 Then
                            lsRevitInJob.Remove(fiRevit)
                            Continue For
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            If Not ExcludeFileName Is Nothing Then
                ' The excluded name must include the extension, for example House.rvt.
                If fiRevit.Name = ExcludeFileName Then lsRevitInJob.Remove(fiRevit)
            End If
        Next
        Return lsRevitInJob
    End Function


    ''' <summary>
    ''' Writes two CSVs into di. The master lists every option of every group, prefixed X, when
    ''' selected or just a comma when not, with a lone comma line after each group. The second lists
    ''' only selected options. Each file has its own Try, so a failure writing the first does not
    ''' stop the second, and errors are not reported.
    ''' </summary>
    Public Sub SaveSelectedOptionsCSV(di As DirectoryInfo, OptGroups As List(Of OptGroup))
        Try
            Dim strFileName_master = di.FullName & "\SelectedOptions(Master).csv"
            If File.Exists(strFileName_master) Then File.Delete(strFileName_master)

            Using sw As StreamWriter = File.CreateText(strFileName_master)
                For Each og In OptGroups
                    For Each sel In og.OptSels
                        If sel.IsSelected = True Then
                            sw.WriteLine("X," & sel.Name)
                        Else
                            sw.WriteLine("," & sel.Name)
                        End If
                    Next
                    sw.WriteLine(",")
                Next
            End Using

        Catch ex As Exception

        End Try

        Try
            Dim strFileName = di.FullName & "\SelectedOptions.csv"
            If File.Exists(strFileName) Then File.Delete(strFileName)

            Using sw As StreamWriter = File.CreateText(strFileName)
                For Each og In OptGroups
                    For Each sel In og.OptSels
                        If sel.IsSelected = True Then
                            sw.WriteLine("X," & sel.Name)
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Keeps each lot sheet whose rule holds for OptSels and whose file exists under di, then
    ''' writes one line per sheet to SheetSchedule.csv. Loading the sheets happens outside the Try,
    ''' so errors there reach the caller; write errors are swallowed.
    ''' </summary>
    Public Sub SaveSheetScheduleCSV(lspecfile As String, OptSels As List(Of OptSel), di As DirectoryInfo)
        Dim lstBothTrueConstruct As New List(Of LotSheet)
        Dim lstSummary = GarbeRenXml.GetLotSheets(lspecfile)
        For Each ls In lstSummary
            If OptionRule.SolveRule(OptSels, ls.Rule) = False Then
                Continue For
            End If

            Dim fiConstruct As New FileInfo(Path.Combine(di.FullName, ls.FileModel.FilePath))
            If fiConstruct.Exists = True Then
                lstBothTrueConstruct.Add(ls)
            End If

        Next
        Try

            Dim strFileName = di.FullName & "\SheetSchedule.csv"
            If File.Exists(strFileName) Then File.Delete(strFileName)

            Using sw As StreamWriter = File.CreateText(strFileName)
                For Each sheet In lstBothTrueConstruct
                    Dim pf = ""
                    Dim cf = ""
                    ' The layout is split at its first space: A1 Floor Plan becomes A1,Floor Plan,
                    ' while a layout with no space gets an empty first column, as in ,Cover,.
                    Dim idx = sheet.Layout.IndexOf(" ")

                    If idx >= 0 Then
                        pf = sheet.Layout.Substring(0, idx)
                        cf = sheet.Layout.Substring(idx + 1)
                    Else
                        cf = sheet.Layout
                    End If
                    sw.WriteLine(pf & "," & cf & ",")
                Next
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Public Function ValidateEmailAddress(EmailAddress As String) As Boolean

        Try
            Dim addresses = EmailAddress.Split(","c)
            For Each address In addresses
                Dim email As New MailAddress(address)
            Next
            Return True
        Catch ex As Exception
            'invalid email address
            Return False
        End Try

    End Function
    ' Send Html email Form one email Address to antoher email address
    'smtp server and port specified, optional attchment

    Public Sub SendMail(_From As String, _To As String, _Subject As String, _Body As String, _Attachments As List(Of String), _Server As String, _Port As String, _Password As String, _UseSSL As Boolean)
        ' A missing recipient is a silent no-op, not an error.
        If String.IsNullOrEmpty(_To) Then Return

        Dim mMessage As New MailMessage()
        mMessage.From = New MailAddress(_From)
        mMessage.To.Add(_To) ' can add as many email addressas as you need
        mMessage.Subject = _Subject
        mMessage.Body = _Body
        mMessage.IsBodyHtml = True

        If _Attachments IsNot Nothing Then
            For Each _FileName As String In _Attachments
                If Not String.IsNullOrEmpty(_FileName) AndAlso File.Exists(_FileName) Then
                    ' Attachments that are blank or point to missing files are skipped without
                    ' notice.
                    mMessage.Attachments.Add(New Attachment(_FileName, "application/octet-stream"))
                End If
            Next
        End If

        Dim smtp As SmtpClient = New SmtpClient()
        smtp.Host = _Server
        ' CInt throws for a port that is not numeric, and this method has no Try, so the caller
        ' gets the error.
        smtp.Port = CInt(_Port)
        smtp.EnableSsl = _UseSSL
        smtp.UseDefaultCredentials = False
        ' The sender address also serves as the SMTP user name.
        smtp.Credentials = New System.Net.NetworkCredential(_From, _Password)
        smtp.Send(mMessage)
        ' Disposing the attachments releases the handles they hold on the attached files.
        mMessage.Attachments.Dispose()

    End Sub
    ''' <summary>
    ''' True whenever a debugger is attached, regardless of build configuration.
    ''' </summary>
    Public Function IsDebugMode() As Boolean
        Return System.Diagnostics.Debugger.IsAttached
    End Function

    ''' <summary>
    ''' When the file already exists, rewrites _path to the first free name of the form name(i).ext,
    ''' starting at 2. For Report.pdf with Report(2).pdf also present, the result is Report(3).pdf.
    ''' The path is left unchanged when there is no clash or the directory is missing.
    ''' </summary>
    Public Sub IncrementFileName(ByRef _path As String)
        Dim fi = New FileInfo(_path)

        If fi.Directory.Exists Then
            Dim lrstFi = From fiTmp As FileInfo In fi.Directory.GetFiles
                         Where fiTmp.Name = fi.Name
            If lrstFi.Count > 0 Then
                Dim i = 2
                Dim isDone = False
                Do
                    ' The directory is listed again on each attempt, so files created meanwhile
                    ' are taken into account.
                    Dim lrst = From fiTmp As FileInfo In fi.Directory.GetFiles
                               Where fiTmp.Name = Path.GetFileNameWithoutExtension(fi.FullName) & "(" & i & ")" & fi.Extension


                    If lrst.Count < 1 Then
                        _path = fi.DirectoryName & "\" & Path.GetFileNameWithoutExtension(fi.FullName) & "(" & i & ")" & fi.Extension
                        isDone = True
                    Else
                        i += 1
                    End If


                Loop While isDone = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses reflection over the public static properties of the WPF Brushes class and keeps those
    ''' typed SolidColorBrush, pairing each brush with its property name, such as Red.
    ''' </summary>
    Public Function GetAllColors() As List(Of SolidColorBrushModel)
        Dim colorProperties As PropertyInfo() = GetType(Brushes).GetProperties(BindingFlags.Static Or BindingFlags.Public)
        Dim colors As List(Of SolidColorBrushModel) = New List(Of SolidColorBrushModel)()
        For Each propInfo As PropertyInfo In colorProperties
            If (propInfo.PropertyType = GetType(SolidColorBrush)) Then colors.Add(New SolidColorBrushModel(CType(propInfo.GetValue(Nothing, Nothing), SolidColorBrush), propInfo.Name))
        Next

        Return colors
    End Function
End Module
