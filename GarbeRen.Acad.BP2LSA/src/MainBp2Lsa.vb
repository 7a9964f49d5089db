' Converts a source project folder into a new option layout. It copies the folder to the output
' folder, then reads the option list and the master option-set XML files from the source and adds
' option groups, option selections and option sets to an XML file in the output folder. Finally it
' opens the copied project's .apj and scans model-space entities of the project's drawing,
' material and view files for single-option extension-dictionary records. The folder paths and the
' dictionary and xrecord names are module-level fields shared by every step, and Execute runs the
' steps in a fixed order.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Aec.Project
Imports System.IO
Imports System.Windows
Imports System.Collections.ObjectModel
Imports GarbeRen.Acad.BP2LSA.Helpers
Imports GarbeRen.Acad.BP2LSA.Models
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports System.Xml.Linq

Public Module MainBp2Lsa

    ''' <summary>
    ''' Source project folder; every input file is read from here, and the whole folder is copied to
    ''' pathOutput.
    ''' </summary>
    Dim pathBP As String = "D:\GARBEREN\Task\INIT-115\Example\03\00-Initial Information\6246 (SPEC 1) 2x4"
    ''' <summary>
    ''' Destination folder; it receives the copy and the output XML file, and it is searched for the
    ''' .apj to open.
    ''' </summary>
    Dim pathOutput As String = "D:\GARBEREN\Task\INIT-115\Example\Output\03\03-Submittal\6246 (SPEC 1) 2x4"

    ''' <summary>
    ''' Key in an entity's extension dictionary that holds a nested dictionary; SingleOptionXrecName
    ''' is the xrecord key inside that nested dictionary, and both hold the same text.
    ''' </summary>
    Dim SingleOptionDictName = "SingleOption"
    Dim SingleOptionXrecName = "SingleOption"

    Public Sub Execute()
        '1. Clone Project File 
        '2. Remap the Option Sels
        '3. Remap Option Sets
        '4. Migrate Single Options to Object Options

        Try
            ' Order matters: later steps write garberen.xml into the output folder and open the
            ' .apj from the copy, so cloning must run first.
            CloneProject()
            RemapOptionSel()
            RemapOptionSet()
            MigrateSingleOptionsToObjectOptions()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught here; IO and parse errors from
            ' RemapOptionSel and RemapOptionSet reach the caller.
            MsgBox(ex.Message)
        End Try
    End Sub

#Region "Clone Project File"
    ''' <summary>
    ''' Copies the whole source folder, including subfolders, to the output folder.
    ''' </summary>
    Private Sub CloneProject()
        Dim folderAPJ As String = pathBP
        Dim destinationFolder As String = pathOutput

        CopyFolderContents(folderAPJ, destinationFolder)
    End Sub

    ''' <summary>
    ''' Copies the contents of one folder (and its subfolders) to another.
    ''' </summary>
    ''' <param name="sourceFolder"></param>
    ''' <param name="destinationFolder"></param>
    Public Sub CopyFolderContents(sourceFolder As String, destinationFolder As String)
        ' After the message it returns without throwing, so the caller carries on as if the copy
        ' had run.
        If Not Directory.Exists(sourceFolder) Then
            MessageBox.Show($"Source folder '{sourceFolder}' does not exist.")
            Return
        End If

        ' CreateDirectory also creates any missing parent folders, so a deep output path needs no
        ' prior setup.
        If Not Directory.Exists(destinationFolder) Then
            Directory.CreateDirectory(destinationFolder)
        End If

        ' Copy files
        Dim files() As String = Directory.GetFiles(sourceFolder)
        For Each sourceFile As String In files
            Dim fileName As String = Path.GetFileName(sourceFile)
            Dim destinationFilePath As String = Path.Combine(destinationFolder, fileName)
            ' Overwrite is True, so a rerun replaces files already copied; files that exist only
            ' in the destination are left in place.
            File.Copy(sourceFile, destinationFilePath, True)
        Next

        ' Recursively copy subfolders
        Dim subfolders() As String = Directory.GetDirectories(sourceFolder)
        For Each subfolder As String In subfolders
            Dim folderName As String = Path.GetFileName(subfolder)
            Dim destinationSubfolderPath As String = Path.Combine(destinationFolder, folderName)
            ' Recursion is depth-first, and each call creates its own destination subfolder
            ' through the existence check above.
            CopyFolderContents(subfolder, destinationSubfolderPath)
        Next

    End Sub
#End Region

#Region "Remap OptSels to OptGroup"
    ''' <summary>
    ''' Reads each child of the ModelOptions.xml root, drops the three hardcoded option values,
    ''' sorts the rest and groups them by the text before the first underscore. Each group becomes
    ''' one numbered option group in the output XML, and each value in it becomes an option
    ''' selection for that group.
    ''' </summary>
    Public Sub RemapOptionSel()
        Try
            Dim pathXmlIn = pathBP + "\ModelOptions.xml"
            Dim pathXmlOut = pathOutput + "\garberen.xml"

            ' Makes sure the output XML exists before the add calls below write to it;
            ' RemapOptionSet later writes to the same file.
            GarbeRenXml.CreateNewFileIfDontExist(pathXmlOut)
            Dim xmlDoc As XDocument = XDocument.Load(pathXmlIn)
            Dim rootElem = xmlDoc.Root
            ' Only direct children of the root are used, and each child's Value is the joined text
            ' of the element and its descendants.
            Dim optionList = rootElem.Elements.Select(Function(xelem) xelem)

            Dim optionCount As Integer = optionList.Count
            ' With no child elements nothing is added, although the output file was already
            ' created above.
            If optionCount < 1 Then
                Return
            End If

            Dim optList As New List(Of String)

            For Each optElem In optionList

                ' The value is upper-cased before comparing, so 'always' or 'Mirror' are dropped
                ' as well.
                If optElem.Value.ToUpper = "ALWAYS" Or optElem.Value.ToUpper = "MIRROR" Or optElem.Value.ToUpper = "NEVER" Then
                    'Otherwise Exclude the Always/Mirror/Never due to those are hardcoded options
                    Continue For
                End If
                optList.Add(optElem.Value)

            Next
            ' GroupBy keeps the order in which keys first appear, so sorting first ties the group
            ' numbers to the alphabetical order of the prefixes.
            optList.Sort()
            ' Example: 'A_1', 'A_2' and 'B_1' give A -> [A_1, A_2] and B -> [B_1]; a value with no
            ' underscore is its own prefix, so 'C' forms the group C -> [C].
            Dim Dict As Dictionary(Of String, List(Of String)) = optList.GroupBy(Function(s) GetPrefix(s)).ToDictionary(Function(g) g.Key, Function(g) g.ToList())
            Dim groupCount = 1

            For Each key In Dict
                Dim optionGroup As New OptGroup

                ' Two-digit formatting: the first group is 'Group 01' with Sort '01', and the
                ' 100th becomes 'Group 100'.
                optionGroup.Name = "Group " + String.Format("{0:00}", groupCount)
                optionGroup.Sort = String.Format("{0:00}", groupCount)
                optionGroup.Code = " "
                optionGroup.MultiSel = False
                optionGroup.RequireSel = False

                ' The group is added before its selections, and each selection holds a reference
                ' to this group object.
                GarbeRenXml.AddOptGroup(pathXmlOut, optionGroup)
                For Each optName In key.Value

                    Dim optionSel As New OptSel
                    optionSel.OptGroup = optionGroup
                    optionSel.Code = optName
                    optionSel.Name = optName
                    optionSel.Rule = ""
                    ' Code and Name keep the full value, while Abbr takes only the second
                    ' underscore segment: 'A_1_x' gives '1'.
                    optionSel.Abbr = GetSuffix(optName)
                    optionSel.IncludeAllOptSets = False
                    optionSel.IsDefault = False

                    GarbeRenXml.AddOptSel(pathXmlOut, optionSel)
                Next
                groupCount += 1
            Next

        Catch ex As System.Exception
            MsgBox(ex.Message)
            ' The bare Throw keeps the original stack trace after the user has seen the message.
            Throw
        End Try


    End Sub
    ''' <summary>
    ''' Returns the text before the first underscore: 'AB_12' gives 'AB', 'AB' gives 'AB', and an
    ''' empty string gives an empty string.
    ''' </summary>
    Function GetPrefix(s As String) As String
        Dim parts() As String = s.Split("_"c)

        If parts.Length > 0 Then
            Return parts(0)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' 'AB_12_3' gives '12'; without an underscore the whole string is returned, so 'AB' gives
    ''' 'AB'.
    ''' </summary>
    Function GetSuffix(ByVal s As String) As String
        Dim parts() As String = s.Split("_"c)

        If parts.Length > 1 Then
            Return parts(1)
        Else
            Return parts(0)
        End If
    End Function
#End Region

#Region "Remap OptionSetNames"
    ''' <summary>
    ''' Loads the master option-set XML, groups its entries by OptionSetID and adds one option set
    ''' per ID to the output XML, skipping sets named BLANK.
    ''' </summary>
    Public Sub RemapOptionSet()
        Dim pathXmlIn = pathBP + "\ProjectMasterOptionSets.xml"
        Dim pathXmlOut = pathOutput + "\garberen.xml"

        Dim xmlDoc As XElement = XElement.Load(pathXmlIn)
        Dim optSetAll As Dictionary(Of Integer, List(Of ProjectMasterOptionSet)) = ParseXml(xmlDoc)

        Dim optSetCount = 1
        For Each key In optSetAll

            Dim _OptSet As New OptSet
            _OptSet.Code = String.Format("{0:00}", optSetCount)
            _OptSet.Description = ""
            _OptSet.ForMaterials = True

            Dim optSels As New ObservableCollection(Of OptSel)
            For Each masterSet In key.Value
                ' When several entries share an ID, the last entry's Description becomes the name,
                ' and the options of all those entries are merged into one list.
                _OptSet.Name = masterSet.Description
                For Each opt In masterSet.Options
                    If opt.OptionName.ToUpper = "ALWAYS" Or opt.OptionName.ToUpper = "MIRROR" Or opt.OptionName.ToUpper = "NEVER" Then
                        'Otherwise Exclude the Always/Mirror/Never due to those are hardcoded options

                        Continue For
                    End If
                    ' Each option becomes a selection with an empty second argument and False;
                    ' duplicate option names are kept.
                    optSels.Add(New OptSel(opt.OptionName, "", False))
                Next
            Next
            _OptSet.OptSels = optSels

            ' The check is case-insensitive, and a skipped set does not advance optSetCount: IDs
            ' 1, 2 (BLANK) and 3 give the codes 01 and 02.
            If _OptSet.Name.ToUpper <> "BLANK" Then
                GarbeRenXml.AddOptSet(pathXmlOut, _OptSet)
                optSetCount += 1
            End If
        Next

    End Sub
    ''' <summary>
    ''' Each ProjectMasterOptionSetNames child becomes one set, and its options are all
    ''' ProjectMasterOptionSetOpts siblings with the same OptionSetID, so the option list is scanned
    ''' again for each set. Integer.Parse throws on a missing or non-numeric ID, and a missing
    ''' Description or OptionName element raises a null reference; only an option's Description may
    ''' be absent, and it defaults to empty.
    ''' </summary>
    Public Function ParseXml(xml As XElement) As Dictionary(Of Integer, List(Of ProjectMasterOptionSet))
        Dim optSetByID As New Dictionary(Of Integer, List(Of ProjectMasterOptionSet))
        For Each optionSetEntry In xml.Elements("ProjectMasterOptionSetNames")
            Dim masterSet As New ProjectMasterOptionSet()
            masterSet.OptionSetID = Integer.Parse(optionSetEntry.Element("OptionSetID").Value)
            masterSet.Description = optionSetEntry.Element("Description").Value

            ' This query is deferred and runs when ToList below materializes it for this set's ID.
            Dim optSetOpts = xml.Elements("ProjectMasterOptionSetOpts").Where(Function(opt) Integer.Parse(opt.Element("OptionSetID").Value) = masterSet.OptionSetID)
            masterSet.Options = optSetOpts.Select(
                Function(opt)
                    Dim optSetOpt As New ProjectMasterOptionSetOpt()
                    optSetOpt.OptionName = opt.Element("OptionName").Value
                    optSetOpt.Description = If(opt.Element("Description") IsNot Nothing, opt.Element("Description").Value, "")
                    Return optSetOpt
                End Function).ToList()

            ' An entry with an ID already seen is appended to that ID's list rather than replacing
            ' it. Because each such entry collects every option with that ID, RemapOptionSet then
            ' adds those options once per entry.
            If optSetByID.ContainsKey(masterSet.OptionSetID) Then
                optSetByID(masterSet.OptionSetID).Add(masterSet)
            Else
                optSetByID.Add(masterSet.OptionSetID, New List(Of ProjectMasterOptionSet) From {masterSet})
            End If
        Next
        Return optSetByID
    End Function
#End Region

#Region "Migrate Single-Options to Project-Wide Option"
    ''' <summary>
    ''' Opens the first .apj in the output folder for reading. For each project file it reads the
    ''' DWG without a document and collects model-space entities whose extension dictionary holds
    ''' the nested single-option dictionary, joining the xrecord's non-empty values with ' OR ' into
    ''' a rule.
    ''' </summary>
    Private Sub MigrateSingleOptionsToObjectOptions()
        Dim pathOutputXml As String = pathOutput + "\garberen.xml"

        Try

            Dim dir As New DirectoryInfo(pathOutput)
            ' Only the top level of the output folder is searched, and only the first match is
            ' used.
            Dim apjFiles As FileInfo() = dir.GetFiles("*.apj")
            Dim apjFile As FileInfo = If(apjFiles.Length > 0, apjFiles(0), Nothing)
            If apjFile Is Nothing Then
                MessageBox.Show(vbNewLine + "Migrate Process Failed: APJ file not found." + vbNewLine)
                Return
            End If
            Dim pm As Autodesk.Aec.Project.ProjectBaseManager = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
            ' The Finally below closes the project even when the loop ends with an exception that
            ' is not an AutoCAD runtime exception.
            Dim prj As Autodesk.Aec.Project.Project = pm.OpenProject(OpenMode.ForRead, apjFile.FullName)
            Try

            'get the Files via project pallet

            Dim files As ObservableCollection(Of FileModel) = New ObservableCollection(Of FileModel)(GetProjectFiles(prj))
            'loops all the files to check the data in module envelope XRecord 
            For Each filmodel As FileModel In files

                'get the FullPath of the LSTMP
                Using dwg As New Database(False, True)
                    ' Every '.\' in the relative path is removed before it is appended to
                    ' ProjectLocation, so '.\A\B.dwg' becomes ProjectLocation followed by
                    ' 'A\B.dwg'.
                    Dim fullpath As String = prj.Configuration.ProjectLocation & Replace(filmodel.FilePath, ".\", "")
                    ' Database(False, True) creates an empty database with no document; the file
                    ' is read with shared access, and Using disposes the database after each file.
                    dwg.ReadDwgFile(fullpath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)


                    Dim objectOpts As List(Of ObjectOpt) = New List(Of ObjectOpt)

                    'open the dict and check the XRec
                    ' access all of the objects within the database.
                    Try
                        Using tx As Transaction = dwg.TransactionManager.StartTransaction()
                            ' open the block table with read access.
                            Dim btr As BlockTableRecord = Nothing
                            ' Only model space is scanned; entities in paper-space layouts or in
                            ' other block definitions are not visited.
                            btr = DirectCast(tx.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(dwg), OpenMode.ForRead), BlockTableRecord)

                            ' Iterate over all objects in the block table record.
                            For Each entId As ObjectId In btr
                                ' GetObject returns a DBObject, and assigning it to Entity relies
                                ' on model-space records being entities.
                                Dim ent As Entity = tx.GetObject(entId, OpenMode.ForRead)
                                If ent.IsErased Then Continue For

                                If Not ent.ExtensionDictionary.IsNull Then
                                    Dim objDict As DBDictionary = DirectCast(tx.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

                                    If objDict.Contains(SingleOptionDictName) Then
                                        ' access the object stored in the dictionary.
                                        Dim dictObjID As ObjectId = objDict.GetAt(SingleOptionDictName)
                                        Dim dictsingleDict As DBDictionary = DirectCast(tx.GetObject(dictObjID, OpenMode.ForRead), DBDictionary)

                                        Dim xrecID As ObjectId = dictsingleDict.GetAt(SingleOptionXrecName)
                                        Dim myxrec As Xrecord = DirectCast(tx.GetObject(xrecID, OpenMode.ForRead), Xrecord)
                                        Dim eachobjectOpt As New ObjectOpt
                                        eachobjectOpt.Ent = ent
                                        eachobjectOpt.Rule = ""
                                        ' Example: the values 'A_1', '' and 'B_2' give the rule
                                        ' 'A_1 OR B_2'; null and empty values are skipped, and an
                                        ' entity whose rule stays empty is not collected.
                                        If myxrec.Data.AsArray.Count > 0 Then
                                            For Each value As TypedValue In myxrec.Data.AsArray
                                                If value.Value IsNot Nothing Then
                                                    If value.Value.ToString <> "" Then
                                                        If eachobjectOpt.Rule = "" Then
                                                            eachobjectOpt.Rule = value.Value
                                                        Else
                                                            eachobjectOpt.Rule = eachobjectOpt.Rule & " OR " & value.Value
                                                            MsgBox(eachobjectOpt.Rule)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If

                                        If eachobjectOpt.Rule <> "" Then
                                            objectOpts.Add(eachobjectOpt)
                                        End If
                                    End If
                                End If
                            Next
                        End Using
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ' Any AutoCAD runtime exception while scanning a file abandons that file,
                        ' including entries already collected for it, and moves on to the next
                        ' file; the Using still disposes its database.
                        Continue For
                    End Try

                End Using
            Next
            Finally
                ' Runs before the outer handler or the caller sees an error, so the project is
                ' closed on every exit path.
                pm.CloseProject(prj, False)
            End Try

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Collects the non-category entries of the drawing, material and view categories, in that
    ''' order, into FileModels whose path is relative to the .apj file; the migration step turns
    ''' these back into full paths.
    ''' </summary>
    Public Function GetProjectFiles(prj As Autodesk.Aec.Project.Project) As List(Of FileModel)
        Dim prjFileInfo As System.IO.FileInfo = New System.IO.FileInfo(prj.Configuration.ProjectFilePath)

        Dim actcat As FileCategory
        Dim files As List(Of FileModel) = New List(Of FileModel)

        ' The index only selects the three categories in turn.
        For i As Integer = 0 To 2
            If i = 0 Then
                actcat = FileCategory.DrawingFile
            ElseIf i = 1 Then
                actcat = FileCategory.MaterialFile
            ElseIf i = 2 Then
                actcat = FileCategory.ViewFile
            End If

            For Each f As ProjectFile In prj.GetFiles(actcat)
                ' Entries flagged as categories are skipped, so only file entries become models.
                If Not f.IsCategory Then
                    Dim newFileModel As FileModel = Nothing

                    newFileModel = New FileModel(f.FileName, f.Category, GarbeRen.Common.Tools.GetRelativePath(f.DrawingFullPath, prjFileInfo.FullName), f.FileCategory, False)
                    files.Add(newFileModel)

                End If
            Next
        Next

        Return files
    End Function

#End Region

End Module
