Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports ACSMCOMPONENTSLib
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.SSM.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging


''' <summary>
''' 	Provides a set of helper functions for working with Sheets and Subsets from code clsModules in a SheetSet Manager Project
''' </summary>
Public Module SheetTools
    ''' <summary>
    ''' ' Check if given path exists in the Sheets location of the current APJ
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    Function IsProjectSheet(ByVal path As String) As Boolean
        LogService._logger.LogInformation($"SheetTools.IsProjectSheet START")

        Dim mgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        If mgr.HasCurrentProject Then
            Dim prj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path)
            ' False is returned for an empty path, for a file outside the project, and when there
            ' is no current project.
            If Not String.IsNullOrEmpty(path) AndAlso prj.FileBelongToProject(path) Then
                ' Only files in the Sheets category count.
                If prj.GetFile(path).FileCategory = FileCategory.Sheets Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' ' Return a List of Subset Models representing all Subsets in this APJ
    ''' </summary>
    ''' <returns></returns>
    Function GetSubsets() As List(Of SubsetModel)
        LogService._logger.LogInformation($"SheetTools.GetSubsets START")

        Dim result As New List(Of SubsetModel)
        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        Dim ssm As New AcSmSheetSetMgr()

        ' The sheet set file is the project file with ".apj" replaced, so "C:\P\Tower.apj" gives
        ' "C:\P\Tower.dst". The sheet set must already be open, because FindOpenDatabase searches
        ' only open databases.
        Dim db As AcSmDatabase = ssm.FindOpenDatabase(Replace(projectManager.CurrentProjectFileName.Path, ".apj", ".dst"))

        ' Get and Reset the Iterator for us
        Dim iter As IAcSmEnumComponent
        iter = db.GetSheetSet.GetSheetEnumerator()
        ' Reset starts the walk from the first component of the sheet set.
        iter.Reset()
        ' Subsets are added depth first, each parent before the subsets nested inside it.
        RecursiveGetSubsets(iter, result)
        projectManager.CloseProject(prj, False)

        LogService._logger.LogInformation($"SheetTools.GetSubsets END")
        Return result
    End Function

    ''' <summary>
    ''' ' Travel from top to bottom recursively adding Subsets to the ByRef list we receive
    ''' </summary>
    ''' <param name="iter"></param>
    ''' <param name="Subsets"></param>
    Sub RecursiveGetSubsets(ByVal iter As IAcSmEnumComponent, ByRef Subsets As List(Of SubsetModel))
        LogService._logger.LogInformation($"SheetTools.RecursiveGetSubsets START")

        Dim iterComp = iter.Next()
        While iterComp IsNot Nothing
            Dim strTypeName As String = iterComp.GetTypeName
            If strTypeName = "AcSmSubset" Then
                '  Module level Try Catch block will capture Exceptions and Errors, normally not a good practice but the SheetSetManager API is inconsistent at best sometimes and it is better to catch it and log a warning so we know something is wrong and still let the application operate on the parts it is able to manipulate
                Try
                    Dim AcsmSubSet As AcSmSubset = CType(iterComp, AcSmSubset)
                    ' A subset with an empty name is skipped together with everything nested
                    ' inside it.
                    If Not AcsmSubSet.GetName.Equals(String.Empty) Then
                        Dim s As New SubsetModel(AcsmSubSet)
                        Subsets.Add(s)
                        ' Recurse into the Subset for nested subsets
                        Dim subIter As IAcSmEnumComponent = AcsmSubSet.GetSheetEnumerator
                        RecursiveGetSubsets(subIter, Subsets)
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' Only AutoCAD runtime exceptions are logged and skipped here. Other exception
                    ' types leave the walk.
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            End If
            ' next item in Iterator
            iterComp = iter.Next()
        End While
        LogService._logger.LogInformation($"SheetTools.RecursiveGetSubsets END")
    End Sub


    ''' <summary>
    ''' ' Same as GetSubsets but for all Sheet Layouts in the Project
    ''' </summary>
    ''' <param name="xdoc"></param>
    ''' <param name="IncludeXrefs"></param>
    ''' <returns></returns>
    Function GetProjectSheets(ByVal xdoc As XDocument, ByVal IncludeXrefs As Boolean) As SubsetModel
        LogService._logger.LogInformation($"SheetTools.GetProjectSheets START")

        Dim result As New SubsetModel()
        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        Dim ssm As New AcSmSheetSetMgr()

        Dim db As AcSmDatabase = ssm.FindOpenDatabase(Replace(projectManager.CurrentProjectFileName.Path, ".apj", ".dst"))

        ' Top level iterator will have all sheets in it, no need to call Reset before recursing
        Dim iter As IAcSmEnumComponent = db.GetSheetSet.GetSheetEnumerator()

        ' Now Recursively get all the Sheets in the topset and into result starting with first Subset in Result
        ' Add a single top level subset
        Dim oSubset As New SubsetModel
        ' The result holds one top-level subset named after the sheet set, and all sheets and
        ' subsets are placed below it.
        oSubset.Name = db.GetSheetSet.GetName()
        result.Subsets.Add(oSubset)

        Dim prjFiles = prj.GetSheets(False)
        '  Taking a long time to process some bigger projects, let's put a ProgressBar up here to muddle the handful of seconds....
        Dim pm As New ProgressMeter
        ' The limit is the number of sheet files in the project, while the walk advances once for
        ' each sheet component in the sheet set, so the two counts need not agree.
        pm.Start("Analyzing " & prjFiles.Count.ToString & " Sheets")
        pm.SetLimit(prjFiles.Count)
        RecursiveGetSheets(xdoc, iter, oSubset, prj, IncludeXrefs, pm)
        pm.Stop()

        projectManager.CloseProject(prj, False)

        LogService._logger.LogInformation($"SheetTools.GetProjectSheets END")
        Return result
    End Function

    ''' <summary>
    ''' ' Sets are in order from top to bottom, but nested does not have an inherent order with AutoCAD Design Center, so it is up to us to do ordering by getting SubsetName and SheetNumbers etc.
    ''' </summary>
    ''' <param name="xdoc"></param>
    ''' <param name="iter"></param>
    ''' <param name="ss"></param>
    ''' <param name="prj"></param>
    ''' <param name="IncludeXrefs"></param>
    Sub RecursiveGetSheets(ByVal xdoc As XDocument, ByVal iter As IAcSmEnumComponent, ByVal ss As SubsetModel, ByVal prj As Project, ByVal IncludeXrefs As Boolean, ByVal pm As ProgressMeter)
        LogService._logger.LogInformation($"SheetTools.RecursiveGetSheets START")

        Dim apj As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

        Dim lspecXml As String = apj.DirectoryName & "\garberen.xml"

        Dim iterComp = iter.Next()
        While iterComp IsNot Nothing
            ' Make sure we Reset our ByRef to whatever current subset we are inspecting
            Dim strTypeName As String = iterComp.GetTypeName
            If strTypeName = "AcSmSubset" Then
                Try
                    Dim AcsmSubSet As AcSmSubset = CType(iterComp, AcSmSubset)
                    If Not AcsmSubSet.GetName.Equals(String.Empty) Then
                        Dim s As New SubsetModel(AcsmSubSet)
                        ss.Subsets.Add(s)
                        ' Recurse into the Subset for nested
                        Dim subIter As IAcSmEnumComponent = AcsmSubSet.GetSheetEnumerator
                        RecursiveGetSheets(xdoc, subIter, s, prj, IncludeXrefs, pm)
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            ElseIf strTypeName = "AcSmSheet" Then
                ' The meter advances for every sheet component, including the ones filtered out
                ' below.
                pm.MeterProgress()
                Try
                    Dim AcSmSheet As AcSmSheet = CType(iterComp, AcSmSheet)
                    Dim sheetFP As String = AcSmSheet.GetLayout().GetFileName()
                    ' Regarding the File.Exists Checks, weird bug/error in the .DST/sheet set? can result from some sort of file name case sensitivity issues if i remember. With the Exists check this is easily caught here instead of corrupting things downstream...
                    If File.Exists(sheetFP) AndAlso prj.FileBelongToProject(sheetFP) Then
                        Dim prjFile As ProjectFile = prj.GetFile(AcSmSheet.GetLayout().GetFileName())
                        If prjFile IsNot Nothing Then
                            Try
                                ' Category entries and sheets with an empty number or name are
                                ' left out of the list.
                                If prjFile.IsCategory = False AndAlso Not String.IsNullOrEmpty(AcSmSheet.GetNumber()) AndAlso Not String.IsNullOrEmpty(AcSmSheet.GetName()) Then
                                    Dim rlf As New SheetModel(AcSmSheet)
                                    rlf.IsExpanded = False
                                    ss.Sheets.Add(rlf)
                                    If IncludeXrefs Then
                                        ' Add table showing all nested Specification XREFs
                                        '  use AutoCAD database access to get xrefs fast, this is fast and doesn't depend on GarbeRen.xml file at all
                                        Using acDb As New Database(False, True)
                                            ' This reads into a side database built with no
                                            ' default drawing and no document.
                                            ' OpenForReadAndAllShare lets the file be read while
                                            ' others have it open.
                                            acDb.ReadDwgFile(prjFile.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                                            Using tr As Transaction = acDb.TransactionManager.StartTransaction()
                                                Dim xg As XrefGraph = acDb.GetHostDwgXrefGraph(True)
                                                ' Node 0 of the xref graph is the host drawing
                                                ' itself, so the loop starts at 1.
                                                For i As Integer = 1 To (xg.NumNodes - 1)
                                                    Dim xgNode As XrefGraphNode = xg.GetXrefNode(i)
                                                    ' Only xrefs attached directly to this drawing are
                                                    ' listed. Nested ones are skipped.
                                                    If xgNode.IsNested = False Then
                                                        Dim btr As BlockTableRecord = CType((tr.GetObject(xgNode.BlockTableRecordId, OpenMode.ForRead)), BlockTableRecord)
                                                        Dim optSetPathName As String = btr.PathName
                                                        ' A worked example, taking OptionSetsCategory as
                                                        ' OPT. The saved path "..\..\OPT\A1\Wall-A1.dwg"
                                                        ' loses its leading dots and backslashes and becomes
                                                        ' "OPT\A1\Wall-A1.dwg". It keeps that form through
                                                        ' the Substring, becomes "A1\Wall-A1.dwg" once the
                                                        ' category folder is removed, and yields the code
                                                        ' "A1". TrimStart strips any mix of '.' and '\'
                                                        ' characters, so both "..\..\" and ".\" disappear
                                                        ' completely.
                                                        If optSetPathName.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then
                                                            '  Normalize the optSetPathName for some quirks
                                                            '  Get rid of the ./ or other leading ".\" crap
                                                            optSetPathName = optSetPathName.TrimStart(".", "\")
                                                            ' The category is resolved from the trimmed path,
                                                            ' before the path is cut to start at the option sets
                                                            ' folder, so keep this order. For an absolute saved
                                                            ' path TrimStart leaves the drive part in place, and
                                                            ' the Substring below cuts it away. IndexOf there
                                                            ' cannot miss, because the enclosing If already
                                                            ' found the same text. The Replace after it removes
                                                            ' every occurrence of the category folder text, not
                                                            ' only the first.
                                                            Dim optSetCategory As FileCategory = prj.GetCategory(optSetPathName)
                                                            '  Force paths starting at root like MDS style paths for valid XML lookups
                                                            optSetPathName = optSetPathName.Substring(optSetPathName.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", 0))
                                                            '  Remove Fully-qualified path here so we can compare match strings correctly
                                                            optSetPathName = Replace(optSetPathName, GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", "")
                                                            'Pre-look up the OptSet in GarbeRen.xml
                                                            Dim optSetCode As String = optSetPathName.Split("\")(0)
                                                            ' The first path segment after the category folder
                                                            ' is taken as the option set code. A file stored
                                                            ' directly in the category folder would give its
                                                            ' file name as the code.
                                                            Dim optSet As New OptSet With {.Code = optSetCode}
                                                            optSet = GarbeRenXml.GetOptSet(xdoc, optSet, True)
                                                            ' When garberen.xml has no entry for the code, a
                                                            ' bare OptSet carrying only the code keeps the xref
                                                            ' in the list.
                                                            If optSet Is Nothing Then
                                                                optSet = New OptSet With {.Code = optSetCode}
                                                            End If
                                                            Dim FileName As String = IO.Path.GetFileNameWithoutExtension(optSetPathName)
                                                            Dim RelPath As String = prj.GetCategoryRelativePath(optSetPathName)
                                                            RelPath = RelPath.Replace(IO.Path.GetFileName(optSetPathName), "")
                                                            RelPath = RelPath.TrimEnd("\")
                                                            RelPath = prj.GetCategoryString(optSetCategory) & "\" & RelPath
                                                            Dim fmSource As New FileModel(FileName, RelPath, optSetPathName, optSetCategory, False)
                                                            ' Here the file model goes into the third
                                                            ' constructor argument, whereas GetNestedSolveItems
                                                            ' passes its file as the second.
                                                            Dim si As New SolveItem(optSet, Nothing, fmSource, Nothing)
                                                            rlf.SolveItems.Add(si)
                                                        End If
                                                    End If
                                                Next
                                            End Using
                                        End Using
                                    End If
                                End If
                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                            End Try
                        End If
                    Else
                        If File.Exists(sheetFP) AndAlso prj.FileBelongToProject(sheetFP) = False Then
                            ' This is reached when the file exists but is not part of the project,
                            ' and only then is the user warned.
                            MessageBox.Show("Warning: XML for sheet file " & sheetFP & " is missing.", "GarbeRen Quick Sheets", MessageBoxButton.OK, MessageBoxImage.Warning)
                        End If
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            End If
            ' next item in Iterator
            iterComp = iter.Next()
        End While
        LogService._logger.LogInformation($"SheetTools.RecursiveGetSheets END")
    End Sub


    ''' <summary>
    ''' ' Get a hard Sheet interface reference back with all properties from the SheetModel we send in
    ''' </summary>
    ''' <param name="sm"></param>
    ''' <returns></returns>
    Function GetSheet(ByVal sm As SheetModel) As IAcSmSheet
        LogService._logger.LogInformation($"SheetTools.GetSheet START")

        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        Dim ssm As New AcSmSheetSetMgr()
        Dim db As AcSmDatabase = ssm.FindOpenDatabase(Replace(projectManager.CurrentProjectFileName.Path, ".apj", ".dst"))
        Dim iter As IAcSmEnumComponent = db.GetSheetSet.GetSheetEnumerator()
        Dim result As AcSmSheet = RecursiveGetSheet(sm, iter)
        projectManager.CloseProject(prj, False)

        LogService._logger.LogInformation($"SheetTools.GetSheet END")
        Return result
    End Function


    ''' <summary>
    ''' ' Travel from top to bottom finding our SheetModel matching the Sheet object exactly
    ''' </summary>
    ''' <param name="sm"></param>
    ''' <param name="iter"></param>
    ''' <returns></returns>
    Function RecursiveGetSheet(ByVal sm As SheetModel, ByVal iter As IAcSmEnumComponent) As AcSmSheet
        LogService._logger.LogInformation($"SheetTools.RecursiveGetSheet START")

        Dim iterComp = iter.Next()
        While iterComp IsNot Nothing
            ' Make sure we Reset our ByRef to whatever current subset we are inspecting
            Dim strTypeName As String = iterComp.GetTypeName
            If strTypeName = "AcSmSubset" Then
                Try
                    Dim AcsmSubSet As AcSmSubset = CType(iterComp, AcSmSubset)
                    ' Subsets with an empty name are not searched, and neither are the subsets
                    ' nested inside them.
                    If Not AcsmSubSet.GetName.Equals(String.Empty) Then
                        Dim subIter As IAcSmEnumComponent = AcsmSubSet.GetSheetEnumerator
                        Dim result As AcSmSheet = RecursiveGetSheet(sm, subIter)
                        If Not result Is Nothing Then
                            Return result
                        End If
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            ElseIf strTypeName = "AcSmSheet" Then
                ' The cast is outside any handler, so a failure here leaves the search.
                Dim AcSmSheet As AcSmSheet = CType(iterComp, AcSmSheet)
                ' if the FileName and LayoutName of the current sheet matches what we have as a SheetModel match it!
                If AcSmSheet.GetLayout().GetFileName() = sm.FilePath Then
                    If sm.LayoutName = AcSmSheet.GetLayout().GetName Then
                        Return AcSmSheet
                    End If
                End If
            End If
            'next item in Iterator
            iterComp = iter.Next()
        End While
        LogService._logger.LogInformation($"SheetTools.RecursiveGetSheet END")
        Return Nothing
    End Function

    ''' <summary>
    ''' ' Get a hard Subset interface reference back with all properties from the SubsetModel we send in
    ''' </summary>
    ''' <param name="sm"></param>
    ''' <returns></returns>
    Function GetSubset(ByVal sm As SubsetModel) As IAcSmSubset
        LogService._logger.LogInformation($"SheetTools.GetSubset START")

        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        Dim ssm As New AcSmSheetSetMgr()
        Dim db As AcSmDatabase = ssm.FindOpenDatabase(Replace(projectManager.CurrentProjectFileName.Path, ".apj", ".dst"))
        Dim iter As IAcSmEnumComponent = db.GetSheetSet.GetSheetEnumerator()
        Dim result As AcSmSubset = RecursiveGetSubset(sm, iter)
        projectManager.CloseProject(prj, False)

        LogService._logger.LogInformation($"SheetTools.GetSubset END")
        Return result
    End Function

    ''' <summary>
    ''' ' Travel from top to bottom recursively finding our SheetModel matching the Subset object exactly
    ''' </summary>
    ''' <param name="sm"></param>
    ''' <param name="iter"></param>
    ''' <returns></returns>
    Function RecursiveGetSubset(ByVal sm As SubsetModel, ByVal iter As IAcSmEnumComponent) As AcSmSubset
        LogService._logger.LogInformation($"SheetTools.RecursiveGetSubset START")

        Dim iterComp = iter.Next()
        While iterComp IsNot Nothing
            ' Make sure we Reset our ByRef to whatever current subset we are inspecting
            Dim strTypeName As String = iterComp.GetTypeName
            If strTypeName = "AcSmSubset" Then
                Try
                    Dim AcsmSubSet As AcSmSubset = CType(iterComp, AcSmSubset)
                    ' Subsets are matched by handle. Unlike the other walks, subsets with an empty
                    ' name are searched too.
                    If AcsmSubSet.GetObjectId.GetHandle() = sm.Handle Then
                        Return AcsmSubSet
                    End If
                    Dim subIter As IAcSmEnumComponent = AcsmSubSet.GetSheetEnumerator
                    AcsmSubSet = RecursiveGetSubset(sm, subIter)
                    If Not AcsmSubSet Is Nothing Then
                        Return AcsmSubSet
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            End If
            'go to the next one
            iterComp = iter.Next()
        End While
        LogService._logger.LogInformation($"SheetTools.RecursiveGetSubset END")
        Return Nothing
    End Function

    ''' <summary>
    ''' ' Meant for sheet layouts only, it will recursively cycle through Xrefs in the sheet file matching up OptSets from the XML and the Source,Solved files themselves
    ''' </summary>
    ''' <param name="sh"></param>
    ''' <returns></returns>
    Function GetSheetSolveItems(ByVal sh As AcSmSheet, ByVal Recursive As Boolean) As List(Of SolveItem)
        LogService._logger.LogInformation($"SheetTools.GetSheetSolveItems START")

        Dim Results As New List(Of SolveItem)

        Dim prj As Project = ProjectTools.GetActiveProject()
        ' An empty list is returned when there is no active project.
        If prj Is Nothing Then Return Results

        Dim ProjectFolder As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim GarbeRenXmlFile As String = ProjectFolder.DirectoryName & "\garberen.xml"
        Dim projSettings As ProjectSettings = GarbeRenXml.GetProjectSettings(GarbeRenXmlFile)

        ' Get the Layout.ToDwgName for the AcSmSheet
        Dim pf As ProjectFile = prj.GetFile(sh.GetLayout().GetFileName)
        ' The sheet's layout file must be a project file, because the walk reads pfXref.IsCategory
        ' first.
        GetNestedSolveItems(GarbeRenXmlFile, prj, pf, Results, Recursive)
        ProjectBaseServices.Service.ProjectManager.CloseProject(prj, False)

        LogService._logger.LogInformation($"SheetTools.GetSheetSolveItems END")

        Return Results
    End Function

    ''' <summary>
    ''' Adds one SolveItem for each option set xref attached directly to pfXref, keyed by option set
    ''' code and source drawing path. With Recursive True it also walks the xrefs of every
    ''' referenced project drawing. Category entries are ignored, and SolveItems is filled in place.
    ''' </summary>
    Sub GetNestedSolveItems(ByVal lspecFile As String, ByVal prj As Project, ByVal pfXref As ProjectFile, ByRef SolveItems As List(Of SolveItem), ByVal Recursive As Boolean)
        Try
            LogService._logger.LogInformation($"SheetTools.GetNestedSolveItems START")

            If pfXref.IsCategory = False Then
                Using adb As New Database(False, True)
                    adb.ReadDwgFile(pfXref.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                    ' Use the XrefGraph to get the nested XREFs - it won't suffer name truncations like ModelSpace BlockTableRecords
                    ' https://help.autodesk.com/view/OARX/2021/ENU/?guid=GUID-7AEA698D-1DB0-4042-BA3A-0C13D657B9C4
                    Using tr As Transaction = adb.TransactionManager.StartTransaction()
                        Dim xg As XrefGraph = adb.GetHostDwgXrefGraph(True)
                        For i As Integer = 1 To (xg.NumNodes - 1)
                            Dim xgNode As XrefGraphNode = xg.GetXrefNode(i)
                            If xgNode.IsNested = False Then
                                Dim btr As BlockTableRecord = CType((tr.GetObject(xgNode.BlockTableRecordId, OpenMode.ForRead)), BlockTableRecord)
                                Dim optSetPathName As String = btr.PathName
                                ' The path is normalised the same way as in RecursiveGetSheets.
                                ' Taking OptionSetsCategory as OPT, "..\..\OPT\A1\Wall-A1.dwg"
                                ' reaches the steps below as "A1\Wall-A1.dwg" with the code "A1".
                                If optSetPathName.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then
                                    '  Normalize the optSetPathName for some quirks
                                    '  Get rid of the ./ or other leading ".\" crap
                                    optSetPathName = optSetPathName.TrimStart(".", "\")
                                    Dim optSetCategory As FileCategory = prj.GetCategory(optSetPathName)
                                    '  Force paths starting at root like MDS style paths for valid XML lookups
                                    optSetPathName = optSetPathName.Substring(optSetPathName.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", 0))
                                    '  Remove Fully-qualified path here so we can compare match strings correctly
                                    optSetPathName = Replace(optSetPathName, GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", "")
                                    'Pre-look up the OptSet in GarbeRen.xml
                                    Dim optSetCode As String = optSetPathName.Split("\")(0)
                                    Dim optSet As New OptSet With {.Code = optSetCode}
                                    optSet = GarbeRenXml.GetOptSet(lspecFile, optSet, True)
                                    If optSet Is Nothing Then
                                        optSet = New OptSet With {.Code = optSetCode}
                                    End If
                                    ' Get the Solved Result Filename first - with the OptSelCode removed from the end of just the filename, not the fpath
                                    optSetPathName = Replace(optSetPathName, optSetCode & "\", "")
                                    ' Continuing the example, the line above turned
                                    ' "A1\Wall-A1.dwg" into "Wall-A1.dwg", and this line gives
                                    ' "Wall.dwg". The source file name is therefore the xref name
                                    ' without its "-code" suffix. The previous Replace removes
                                    ' every "A1\" in the path, not only the leading folder.
                                    optSetPathName = Replace(optSetPathName, "-" & optSetCode & ".dwg", ".dwg")
                                    Dim FileName As String = IO.Path.GetFileNameWithoutExtension(optSetPathName)
                                    Dim RelPath As String = prj.GetCategoryRelativePath(optSetPathName)
                                    RelPath = RelPath.Replace(IO.Path.GetFileName(optSetPathName), "")
                                    RelPath = RelPath.TrimEnd("\")
                                    RelPath = prj.GetCategoryString(optSetCategory) & "\" & RelPath
                                    ' The path is rebuilt in full because the duplicate check
                                    ' below compares it with SourceFile.FilePath of the items
                                    ' already collected.
                                    optSetPathName = prj.GetFullPath(RelPath) & "\" & IO.Path.GetFileName(optSetPathName)
                                    ' Each pair of option set code and source path is recorded
                                    ' once. Recursion happens only for a newly added pair, so
                                    ' xrefs that lead back to a pair already seen are not walked
                                    ' again, and this also ends cycles between drawings.
                                    Dim existingSIs As IEnumerable(Of SolveItem) = SolveItems.Where(Function(si) si.OptSet.Code = optSet.Code AndAlso si.SourceFile.FilePath = optSetPathName)
                                    If existingSIs.Count < 1 Then
                                        Dim fmSource As New FileModel(FileName, RelPath, optSetPathName, optSetCategory, False)
                                        LogService._logger.LogDebug($"GetNestedSolveItems", New Dictionary(Of String, String) From {{"OptSet", optSet.Code}, {"SourceFile", optSetPathName}, {"Category", RelPath}, {"FileModel Name", fmSource.Name}})

                                        SolveItems.Add(New SolveItem(optSet, fmSource, Nothing, Nothing))

                                        If Recursive Then
                                            ' The unmodified saved xref path is resolved against
                                            ' pfXref.CategoryFullPath, and GetFullPath collapses
                                            ' the "..\" parts. Example: "C:\P\Sheets\" combined
                                            ' with "..\OPT\A1\Wall-A1.dwg" gives
                                            ' "C:\P\OPT\A1\Wall-A1.dwg". Path.Combine returns an
                                            ' absolute saved path unchanged.
                                            Dim lpath As String = IO.Path.GetFullPath(IO.Path.Combine(pfXref.CategoryFullPath, btr.PathName))
                                            Dim pfInFolder As ProjectFile = prj.GetFile(lpath)
                                            ' Xrefs that are not project files are listed but not
                                            ' walked into.
                                            If pfInFolder IsNot Nothing Then
                                                GetNestedSolveItems(lspecFile, prj, pfInFolder, SolveItems, Recursive)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End Using
                End Using
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' In a recursive call, the message and the log entry come from the nested drawing
            ' only, and the calling level carries on with its remaining xrefs. Only AutoCAD
            ' runtime exceptions are caught here, so other types reach the caller.
            MsgBox(ex.Message)
            LogService._logger.LogError($"Error in {NameOf(GetNestedSolveItems)}", ex)
        End Try
        LogService._logger.LogInformation($"SheetTools.GetNestedSolveItems END")
    End Sub

    ''' <summary>
    ''' ' Make sure a list is in an IEnumerable before sending it to us, Meant for sheet layouts only, takes lists of Drawings to Replace, finds the SolveItem matching i.e. FA and switches with ID and reloads sheet.
    ''' </summary>
    ''' <param name="FindOptSets"></param>
    ''' <param name="ReplaceOptSets"></param>
    ''' <param name="fms"></param>
    ''' <param name="isSheet"></param>
    ''' <param name="findViewName"></param>
    ''' <param name="replaceViewName"></param>
    Sub FindReplaceSheetOptSet(Of T As {FileModel})(ByVal FindOptSets As List(Of OptSet), ByVal ReplaceOptSets As List(Of OptSet), ByVal fms As IEnumerable(Of FileModel), Optional ByVal isSheet As Boolean = True, Optional ByVal findViewName As String = "", Optional ByVal replaceViewName As String = "")
        LogService._logger.LogInformation($"SheetTools.FindReplaceSheetOptSet START")

        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        Dim ssm As New AcSmSheetSetMgr()
        Dim db As AcSmDatabase = ssm.FindOpenDatabase(Replace(projectManager.CurrentProjectFileName.Path, ".apj", ".dst"))
        ' LockDatabase returns False whenever the sheet set is not unlocked, and that includes a
        ' lock already held by this session. A caller must therefore release its own lock before
        ' calling with isSheet True. When the lock fails, no drawing is opened and nothing is
        ' changed.
        If isSheet AndAlso LockDatabase(db, True) = False Then
            MessageBox.Show("Unable to lock Sheet Set for editing.", "Could not lock.", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If
        ' FindOptSets and ReplaceOptSets are paired by index, so ReplaceOptSets needs at least as
        ' many entries as FindOptSets.
        For Each fm As FileModel In fms
            Dim noFind As New List(Of OptSet)

            Dim DrawingDatabase As New Database(False, True)

            ' this is for adjust the main drawing database purge and ReloadReference if needed
            Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
            Dim docLock As DocumentLock = Nothing

            Dim isOpen As Boolean = False

            For Each acDocument As Document In Application.DocumentManager
                ' An open drawing is matched by its full path, ignoring case.
                If acDocument.Database.Filename.ToLower = fm.FilePath.ToLower Then
                    isOpen = True
                    DrawingDatabase = acDocument.Database
                    acDoc = acDocument
                    Exit For
                End If
            Next

            If isOpen Then
                Application.DocumentManager.MdiActiveDocument = acDoc
                ' The document is made active before it is locked, because the working database is
                ' taken as the drawing to edit.
                docLock = acDoc.LockDocument()

                ' this is for the current drawing scenario so we cannot set this database as a working database
                DrawingDatabase = HostApplicationServices.WorkingDatabase
            Else
                ' A closed drawing is read into a side database and saved back to the same path
                ' further down.
                DrawingDatabase.ReadDwgFile(fm.FilePath, FileShare.ReadWrite, False, "")
            End If


            ' collect xrefs for reload later
            Dim reloadReferencesIds As New ObjectIdCollection


            Dim DrawingTransaction As Transaction = DrawingDatabase.TransactionManager.StartTransaction()
            ' get XrefGraph
            Dim xg As XrefGraph = DrawingDatabase.GetHostDwgXrefGraph(True)

            ' open up the block table in write mode so we can adjust it
            Dim blockTable As BlockTable = CType(DrawingTransaction.GetObject(DrawingDatabase.BlockTableId, OpenMode.ForWrite), BlockTable)
            For i As Integer = 0 To FindOptSets.Count - 1
                Dim dontContinue As Boolean = False

                Dim findOptSet As String = FindOptSets(i).Code
                Dim replaceOptSet As String = ReplaceOptSets(i).Code

                'look at all XREF nodes in the graph
                'change their path and name
                For j As Integer = 1 To xg.NumNodes - 1
                    Dim xgNode As XrefGraphNode = xg.GetXrefNode(j)
                    If Not xgNode.IsNested() Then
                        Dim btr As BlockTableRecord = CType(DrawingTransaction.GetObject(xgNode.BlockTableRecordId, OpenMode.ForWrite), BlockTableRecord)
                        Try
                            ' This is the matching rule, shown for view name "Wall" and code "A1".
                            ' The record name must contain "Wall-A1" and must end in "-A1".
                            ' "Wall-A1" matches, but "Wall-A12" and "Wall-A1(2)" do not, because
                            ' the text from the last "-A1" onwards is then "-A12" or "-A1(2)".
                            ' With the default empty view name, any name ending in "-A1" matches.
                            If btr.Name.Contains(findViewName & "-" & findOptSet) Then
                                If btr.Name.Substring(btr.Name.LastIndexOf("-" & findOptSet)) = "-" & findOptSet Then
                                    ' Every occurrence of view name plus code is replaced. For
                                    ' example, replacing with view name Wall2 and code B2 turns
                                    ' "Wall-A1" into "Wall2-B2".
                                    btr.Name = btr.Name.Replace(findViewName & "-" & findOptSet, replaceViewName & "-" & replaceOptSet)
                                    'adjusting the overall XREF saved path here as well (we do not adjust for just a depedency)
                                    'this action may conflict with Step 4 (that adjusts External Dependencies) 

                                    'This action (just a minor operation for pruning path to have a right set name after being solved) may conflict with the Step 4 (adjust External Dependencies) in Solve Operation)
                                    btr.PathName = btr.PathName.Replace("\" & findOptSet & "\", "\" & replaceOptSet & "\")
                                    ' The line above moved the folder from "\A1\" to "\B2\", and
                                    ' this line renames the file. Together they turn
                                    ' "..\OPT\A1\Wall-A1.dwg" into "..\OPT\B2\Wall2-B2.dwg". The
                                    ' folder replacement needs a backslash on both sides, so a
                                    ' code that appears only inside a file name is left alone by
                                    ' it.
                                    btr.PathName = btr.PathName.Replace(findViewName & "-" & findOptSet & ".dwg", replaceViewName & "-" & replaceOptSet & ".dwg")
                                    ' This runs after the rename so that the "..\" depth is
                                    ' corrected on the final path, measured from fm.FilePath.
                                    ModifySavedPathOfXref(projectManager, fm, btr)
                                    ' The collected ids are used only to reload xrefs when the
                                    ' drawing is open in the editor.
                                    reloadReferencesIds.Add(btr.Id)

                                End If
                            End If
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                            ' A failure on any xref node marks the whole code pair as failed. Its
                            ' layers, named views and sheet view titles are then left alone, while
                            ' renames already made on earlier nodes stay. The remaining nodes for
                            ' this pair are still processed.
                            dontContinue = True
                            noFind.Add(FindOptSets(i))
                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                        End Try
                    End If
                Next

                If dontContinue Then
                    Continue For
                End If

                'look at all Layers
                'change their name if they have "-FA" in their name
                Dim findLayerTable As LayerTable = DrawingTransaction.GetObject(DrawingDatabase.LayerTableId, OpenMode.ForRead)
                For Each findLayerId As ObjectId In findLayerTable
                    ' The check below passes over xref-dependent layers and names no longer than
                    ' the code.
                    Dim findLayerTableRecord As LayerTableRecord = DrawingTransaction.GetObject(findLayerId, OpenMode.ForRead)
                    'different problem for non confirming names
                    If Not findLayerTableRecord.IsDependent AndAlso findLayerTableRecord.Name.Length > findOptSet.Length Then
                        If findLayerTableRecord.Name.Contains("-" & findOptSet) Then
                            ' A name ending in "-A1" has every "-A1" replaced. Any other name
                            ' containing "-A1" is changed only where "-A1 (" occurs, so "Wall-A1
                            ' (1)" becomes "Wall-B2 (1)". Layers expect a space before the
                            ' parenthesis, while named views and sheet views do not.
                            If findLayerTableRecord.Name.Substring(findLayerTableRecord.Name.LastIndexOf("-" & findOptSet)) = "-" & findOptSet Then
                                ' Reopening the id through the same transaction upgrades the
                                ' record already held in findLayerTableRecord to write, and the
                                ' Name assignment needs that.
                                Try
                                    'SetDatabaseDefaults method needs the only one side that is open for write
                                    DrawingTransaction.GetObject(findLayerId, OpenMode.ForWrite)
                                    findLayerTableRecord.Name = findLayerTableRecord.Name.Replace("-" & findOptSet, "-" & replaceOptSet)
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                End Try
                            Else
                                Try
                                    'SetDatabaseDefaults method needs the only one side that is open for write
                                    DrawingTransaction.GetObject(findLayerId, OpenMode.ForWrite)
                                    findLayerTableRecord.Name = findLayerTableRecord.Name.Replace("-" & findOptSet & " (", "-" & replaceOptSet & " (")
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                End Try
                            End If
                        End If
                    End If
                Next

                'Look at all the Named views
                'change their name if they have "-FA" in their name
                Dim viewTable As ViewTable = DrawingTransaction.GetObject(DrawingDatabase.ViewTableId, OpenMode.ForRead)
                Dim i1 As Integer = 1
                For Each findViewId As ObjectId In viewTable
                    'This function could be merged into the Step 2 function for processing the open and closed drawings
                    Dim findViewRecord As ViewTableRecord = CType(DrawingTransaction.GetObject(findViewId, OpenMode.ForRead), ViewTableRecord)
                    ' Only "-code" is required here, but the rename below replaces view name plus
                    ' code. A view that lacks findViewName before the code is opened for write and
                    ' still keeps its name.
                    If findViewRecord.Name.Length > findOptSet.Length AndAlso findViewRecord.Name.Contains("-" & findOptSet) Then
                        Try
                            If findViewRecord.Name.Contains("-" & findOptSet) Then
                                If findViewRecord.Name.Substring(findViewRecord.Name.LastIndexOf("-" & findOptSet)) = "-" & findOptSet Then
                                    Try
                                        'SetDatabaseDefaults method needs the only one side that is open for write
                                        DrawingTransaction.GetObject(findViewRecord.ObjectId, OpenMode.ForWrite)
                                        findViewRecord.Name = findViewRecord.Name.Replace(findViewName & "-" & findOptSet, replaceViewName & "-" & replaceOptSet)
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                    End Try
                                Else
                                    Try
                                        DrawingTransaction.GetObject(findViewRecord.ObjectId, OpenMode.ForWrite)
                                        findViewRecord.Name = findViewRecord.Name.Replace(findViewName & "-" & findOptSet & "(", replaceViewName & "-" & replaceOptSet & "(")
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                    End Try
                                End If
                            End If
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                        End Try
                    End If
                    i1 = i1 + 1
                Next
            Next
            ' The reload runs before the commit, and only for a drawing open in the editor, which
            ' is the active document at this point.
            If isOpen AndAlso reloadReferencesIds.Count > 0 Then
                Application.DocumentManager.MdiActiveDocument.Database.ReloadXrefs(reloadReferencesIds)
            End If
            ' save changes to the block table and layer table
            ' also set the current layout view to unsolved
            DrawingTransaction.Commit()
            ' An open drawing is saved through its editor document. A closed drawing is written
            ' back to its own path in the AutoCAD 2013 format, whatever format it had before.
            If isOpen Then
                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.Save()
                docLock.Dispose()
            Else
                DrawingDatabase.SaveAs(DrawingDatabase.Filename, DwgVersion.AC1027)
                DrawingDatabase.Dispose()
            End If


            ' also find the necessary OptSel and fix its parent Views etc then Save and XREF and Layer Changes
            If TypeOf fm Is SheetModel Then
                ' The SheetModel must match a sheet in the set by file path and layout name.
                ' Otherwise GetSheet returns Nothing, and the GetSheetViews call below has no
                ' handler around it.
                Dim sh As AcSmSheet = GetSheet(CType(fm, SheetModel))
                Dim shViews As AcSmSheetViews = sh.GetSheetViews
                If Not shViews Is Nothing Then
                    Dim shIter As IAcSmEnumSheetView = shViews.GetEnumerator()
                    Dim empIter As IAcSmSheetView = shIter.Next
                    While Not empIter Is Nothing
                        Try
                            Dim empView As AcSmSheetView = CType(empIter, AcSmSheetView)
                            For i As Integer = 0 To FindOptSets.Count - 1
                                Dim findOptSet As String = FindOptSets(i).Code
                                Dim replaceOptSet As String = ReplaceOptSets(i).Code
                                'Verify if OptSerConflict has been already considered and corresponding Layers for the OptSet replaced
                                ' to avoid second pass within Sheet Layouts
                                Dim QResult As IEnumerable(Of OptSet) = noFind.Where(Function(ost) ost.Code = findOptSet)
                                If QResult.Count > 0 Then
                                    Continue For
                                End If
                                If empView.GetTitle.Length > findOptSet.Length AndAlso empView.GetTitle.Contains("-" & findOptSet) Then
                                    Try
                                        If empView.GetTitle.Contains("-" & findOptSet) Then
                                            If empView.GetTitle.Substring(empView.GetTitle.LastIndexOf("-" & findOptSet)) = "-" & findOptSet Then
                                                Try
                                                    ' Both the name and the title are built from the
                                                    ' current title. Afterwards the view name equals the
                                                    ' new title, even if it differed before.
                                                    empView.SetName(empView.GetTitle.Replace("-" & findOptSet, "-" & replaceOptSet))
                                                    empView.SetTitle(empView.GetTitle.Replace("-" & findOptSet, "-" & replaceOptSet))
                                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                                End Try
                                            Else
                                                Try
                                                    empView.SetName(empView.GetTitle.Replace("-" & findOptSet & "(", "-" & replaceOptSet & "("))
                                                    empView.SetTitle(empView.GetTitle.Replace("-" & findOptSet & "(", "-" & replaceOptSet & "("))
                                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                                End Try
                                            End If
                                        End If
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                    End Try
                                End If
                            Next
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                        End Try
                        empIter = shIter.Next
                    End While
                End If
            End If
        Next

        ' The lock is released only when it was taken above. As with every LockDatabase call, it
        ' is released only if this session holds it.
        If isSheet Then
            LockDatabase(db, False)
        End If

        LogService._logger.LogInformation($"SheetTools.FindReplaceSheetOptSet END")
    End Sub


    ''' <summary>
    ''' ' Ensure we look up FilePath in project for correct Category/FileName if it is available, this function is meant for use when loading many solved sheets and Source file may have been deleted from the APJ
    ''' </summary>
    ''' <param name="mgr"></param>
    ''' <param name="fm"></param>
    ''' <param name="brec"></param>
    Private Sub ModifySavedPathOfXref(ByVal mgr As ProjectBaseManager, ByVal fm As FileModel, ByRef brec As BlockTableRecord)
        ' Rewrites the run of "..\" in an xref's saved path so it matches how deep fm sits below
        ' the project folder. Only paths that contain the option sets or the solved category
        ' folder are changed, and the Contains test is case-sensitive.
        LogService._logger.LogInformation($"SheetTools.ModifySavedPathOfXref START")

        'this function should not be called too frequent for solving entire Sheet Set level
        'may break a change into sheet fm load and assign it to the view component 
        'when assign only one time for solving operation
        'no find functions with changes have the same problem

        'Expected value if Solve Operation is within the OPTIONSET Category
        If Not brec.PathName.Contains(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory) AndAlso Not brec.PathName.Contains(GarbeRen.Common.GarbeRenDefaults.SolvedCategory) Then
            Exit Sub
        End If

        ' This is the number of folder levels between the project folder and the drawing's own
        ' folder, counted as a difference in backslashes. Example: the project Location "C:\P\"
        ' has 2 backslashes and the FilePath "C:\P\Sheets\A\S1.dwg" has 4, giving 2. A path
        ' relative to the sheet then needs "..\..\" to reach the project root. For this reason
        ' fm.FilePath must be a full path written in the same form as the project Location.
        Dim numOfUpDir As Integer = ((GetNoOfOccurrenceOf("\", fm.FilePath)) - (GetNoOfOccurrenceOf("\", mgr.CurrentProjectFileName.Location)))
        Dim numOfUpDirSaved As Object

        ' Only drawings below the project folder are adjusted. A depth of 0 or less leaves the
        ' saved path as it is.
        If numOfUpDir >= 1 Then
            numOfUpDirSaved = GetNoOfOccurrenceOf("..\", brec.PathName)
            If numOfUpDir <> numOfUpDirSaved Then

                Dim strTemp As New StringBuilder
                Dim strTemp2 As New StringBuilder

                For i As Object = 1 To numOfUpDirSaved
                    strTemp.Append("..\")
                Next

                For i As Integer = 1 To numOfUpDir
                    strTemp2.Append("..\")
                Next

                Dim tempOld As String = strTemp.ToString
                Dim tempNew As String = strTemp2.ToString

                ' tempOld is empty when the saved path holds no "..\", for example an absolute
                ' path, and such paths are never rewritten. Replace changes every occurrence of
                ' the old run. With one "..\" saved and two needed, "..\OPT\A1\Wall.dwg" becomes
                ' "..\..\OPT\A1\Wall.dwg".
                If tempOld <> "" Then
                    brec.PathName = brec.PathName.Replace(tempOld, tempNew)
                End If
            End If
        End If
        LogService._logger.LogInformation($"SheetTools.ModifySavedPathOfXref END")
    End Sub

    ''' <summary>
    ''' ' Utility function to count occurances of a subString in a string
    ''' </summary>
    ''' <param name="subStringToFind"></param>
    ''' <param name="strReference"></param>
    ''' <returns></returns>
    Private Function GetNoOfOccurrenceOf(ByVal subStringToFind As String, ByVal strReference As String)
        LogService._logger.LogInformation($"SheetTools.GetNoOfOccurrenceOf START")

        ' Counts non-overlapping occurrences by removing them all and dividing the lost length by
        ' the search length. Example: "C:\P\S\x.dwg" has 12 characters and 9 without its
        ' backslashes, so (12 - 9) / 1 = 3. The "/" operator gives a Double, which is returned as
        ' Object. subStringToFind must not be empty, because its length is the divisor.
        Dim referenceLength As Object = Len(strReference)
        Dim tempString As Object = Replace(strReference, subStringToFind, "")
        Dim numOfOccurrence As Object = (referenceLength - Len(tempString)) / (Len(subStringToFind))

        LogService._logger.LogInformation($"SheetTools.GetNoOfOccurrenceOf END")

        Return numOfOccurrence
    End Function

    ''' <summary>
    ''' ' PasteSheets will either Paste Sheets as new layouts named i.e. Plumbing(1) if the PasteSheet already exists in our target paste Subset or simply paste the .dwg from Windows Explorer as a new dwg if it's not already in our target sheetset and has not already been given a new name/path
    ''' </summary>
    ''' <param name="ssPaste"></param>
    ''' <param name="shts"></param>
    Sub PasteSheets(ByVal ssPaste As AcSmSubset, ByVal shts As List(Of SheetModel))
        LogService._logger.LogInformation($"SheetTools.PasteSheets START")

        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        Dim ssm As New AcSmSheetSetMgr()
        Dim db As AcSmDatabase = ssm.FindOpenDatabase(Replace(projectManager.CurrentProjectFileName.Path, ".apj", ".dst"))

        If LockDatabase(db, True) = False Then
            MessageBox.Show("Unable to lock Sheet Set for editing.", "Could not lock.", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        For Each sh As SheetModel In shts
            Try
                Dim fiSource As New FileInfo(sh.FilePath)
                ' A missing source file is reported and skipped, and the remaining sheets
                ' continue.
                If Not fiSource.Exists Then
                    MessageBox.Show("Source file missing. " & fiSource.FullName, "File missing", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Continue For
                End If

                '  Also get Category and FileName for db, both create-from-sheet or simple file copy cases
                Dim SourceLayoutMatches As Boolean = False
                Using acDb As New Database(False, True)
                    acDb.ReadDwgFile(fiSource.FullName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                    Using tr As Transaction = acDb.TransactionManager.StartTransaction
                        Dim lDict As DBDictionary = CType(tr.GetObject(acDb.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                        If lDict.Contains(sh.LayoutName) = False Then
                            MessageBox.Show("Source layout missing. " & sh.LayoutName, "Layout missing", MessageBoxButton.OK, MessageBoxImage.Warning)
                            ' Leaving the Using blocks with Continue For still disposes the
                            ' transaction and the side database.
                            Continue For
                        End If
                    End Using
                End Using

                ' No UserInput so allow auto and easier rename of DWG files to ordered sheet names/layout names up front...
                ' Create a new SheetModel for this sheet to be Pasted
                Dim newSheet As New SheetModel()
                newSheet.SheetNumber = sh.SheetNumber
                newSheet.SheetTitle = sh.SheetTitle
                newSheet.SheetName = sh.SheetName
                ' The pasted sheet is named after the source file, not the sheet title, and the
                ' layout gets the same name.
                newSheet.Name = System.IO.Path.GetFileNameWithoutExtension(fiSource.FullName)
                newSheet.LayoutName = newSheet.Name

                Dim fiNewSheet As FileInfo
                ' Cannot auto-rename to same name, will error
                '  Always copy to the right location first and then adjust the newSheet filename etc...
                If ssPaste Is Nothing Then
                    ' The target is the new sheet location of the sheet set root when ssPaste is
                    ' Nothing, and otherwise that of ssPaste.
                    fiNewSheet = New FileInfo(db.GetSheetSet.GetNewSheetLocation().GetFileName() & "\" & fiSource.Name)
                Else
                    fiNewSheet = New FileInfo(ssPaste.GetNewSheetLocation.GetFileName & "\" & fiSource.Name)
                End If

                ' When "S1.dwg" is taken, "S1(1).dwg", "S1(2).dwg" and so on are tried, and the
                ' first free name is used. Its number is added to the title as well, for example
                ' "Plan(1)", and SheetName is rebuilt as number, space, title. If the target is
                ' free, the title stays unchanged.
                If fiNewSheet.Exists Then
                    Dim iSuffix As Integer = 1
                    While True
                        Dim strNewSheet = fiNewSheet.Directory.FullName & "\" & System.IO.Path.GetFileNameWithoutExtension(fiNewSheet.FullName) & "(" & iSuffix & ")" & ".dwg"
                        If File.Exists(strNewSheet) = False Then
                            newSheet.SheetTitle = sh.SheetTitle & "(" & iSuffix & ")"
                            newSheet.SheetName = newSheet.SheetNumber & " " & newSheet.SheetTitle
                            newSheet.Name = System.IO.Path.GetFileNameWithoutExtension(strNewSheet)
                            newSheet.LayoutName = newSheet.Name
                            fiNewSheet = New FileInfo(strNewSheet)
                            Exit While
                        End If
                        iSuffix += 1
                    End While
                End If
                Dim result As AcSmSheet = Nothing
                Dim SheetLoc As String = ""
                ' Create the folder if necessary (NewSheetLocation probably doesn't exist yet for this subset if paste location not already in sheet set)
                If ssPaste Is Nothing Then
                    SheetLoc = db.GetSheetSet.GetNewSheetLocation().GetFileName()
                Else
                    SheetLoc = ssPaste.GetNewSheetLocation.GetFileName
                End If

                Dim databasechange As Boolean = False
                Dim pf As ProjectFile = prj.GetFile(sh.FilePath)

                LogService._logger.LogDebug($"PasteSheets", New Dictionary(Of String, String) From {{"Category", pf.Category}, {"FileName", pf.FileName}, {"NewSheetLoc", SheetLoc}, {"NewSheetName", newSheet.Name}})

                ' When the project copy fails, nothing further happens and no message is shown.
                If prj.CopyFile(pf.Category & "\" & pf.FileName, SheetLoc & "\" & newSheet.Name, newSheet.Name, True) Then

                    ' rename layout...
                    Using acDb As New Database(False, True)
                        acDb.ReadDwgFile(fiNewSheet.FullName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                        Using tr As Transaction = acDb.TransactionManager.StartTransaction
                            Dim lDict As DBDictionary = CType(tr.GetObject(acDb.LayoutDictionaryId, OpenMode.ForWrite), DBDictionary)
                            ' If the source layout name is not in the copy, databasechange stays
                            ' False, and the copied file is neither added to the sheet set nor
                            ' re-pathed.
                            If lDict.Contains(sh.LayoutName) = False Then
                            Else
                                Dim mLayout As Layout = CType(tr.GetObject(lDict.GetAt(sh.LayoutName), OpenMode.ForWrite), Layout)
                                mLayout.LayoutName = newSheet.LayoutName
                                databasechange = True
                            End If
                            tr.Commit()
                        End Using
                        ' The copy is saved in the AutoCAD 2013 format even when no layout was
                        ' renamed.
                        acDb.SaveAs(fiNewSheet.FullName, DwgVersion.AC1027)
                    End Using


                    If databasechange = True Then
                        Dim acSmRef As AcSmAcDbLayoutReference
                        acSmRef = New AcSmAcDbLayoutReference

                        ' The original sheet is the insertion anchor, so it must still be found in
                        ' the sheet set by its file path and layout name.
                        Dim lSheet As IAcSmSheet = GetSheet(sh)

                        If ssPaste Is Nothing Then
                            acSmRef.InitNew(db.GetSheetSet)
                            acSmRef.SetFileName(fiNewSheet.FullName)
                            acSmRef.SetName(newSheet.Name)
                            result = db.GetSheetSet.ImportSheet(acSmRef)
                            result.SetNumber(newSheet.SheetNumber)
                            result.SetTitle(newSheet.SheetTitle)
                            ' Insert New Sheet after (Data) Sheet (should be at the end too)
                            If lSheet.GetOwner.GetTypeName() = "AcSmSubset" Then
                                ' This branch runs when the original sheet sits in a subset, and
                                ' the new sheet is then inserted with no anchor. It follows the
                                ' original only when the original sits directly in the root.
                                db.GetSheetSet.InsertComponentAfter(result, Nothing)
                            Else
                                db.GetSheetSet.InsertComponentAfter(result, lSheet)
                            End If
                        Else
                            acSmRef.InitNew(ssPaste)
                            acSmRef.SetFileName(fiNewSheet.FullName)
                            acSmRef.SetName(newSheet.Name)
                            result = ssPaste.ImportSheet(acSmRef)
                            result.SetNumber(newSheet.SheetNumber)
                            result.SetTitle(newSheet.SheetTitle)
                            ' Insert New Sheet after (Data) Sheet (should be at the end too)
                            If lSheet.GetOwner.GetTypeName() = "AcSmSubset" AndAlso lSheet.GetOwner.GetObjectId.GetHandle = ssPaste.GetObjectId.GetHandle Then
                                ssPaste.InsertComponentAfter(result, lSheet)
                            Else
                                ssPaste.InsertComponentAfter(result, Nothing)
                            End If
                        End If
                        ' Relative xref paths in the copy are corrected for the depth of its new
                        ' folder.
                        ReplaceXRef(newSheet, projectManager, fiNewSheet)
                    Else
                    End If
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' Only AutoCAD runtime exceptions are reported for each sheet, after which the
                ' loop continues with the next sheet.
                MsgBox(ex.Message)
                LogService._logger.LogError($"Error in {NameOf(PasteSheets)}", ex)
            End Try
        Next
        ' This pairs with the lock taken before the loop.
        LockDatabase(db, False)
        LogService._logger.LogInformation($"SheetTools.PasteSheets END")
    End Sub

    ''' <summary>
    ''' Rewrites the "..\" depth of every xref attached directly to the newly copied sheet, then
    ''' saves the file in place.
    ''' </summary>
    Private Sub ReplaceXRef(ByVal newSheet As SheetModel, ByVal mgr As ProjectBaseManager, ByVal fiNewSheet As FileInfo)
        LogService._logger.LogInformation($"SheetTools.ReplaceXRef START")

        Dim acDb As New Database(False, True)
        ' The path is rebuilt from the copy's folder and the sheet name, then written into
        ' newSheet.FilePath, because ModifySavedPathOfXref measures depth from that field.
        ' Example: "C:\P\Sheets\A" and "A-101 Plan" give "C:\P\Sheets\A\A-101 Plan.dwg".
        Dim newSheetDwg As String = fiNewSheet.Directory.FullName & "\" & newSheet.Name & ".dwg"
        newSheet.FilePath = newSheetDwg
        acDb.ReadDwgFile(newSheet.FilePath, FileShare.ReadWrite, False, "")

        ' Adjust the saved paths of the XREFs in the new sheet
        Dim tr As Transaction = acDb.TransactionManager.StartTransaction
        ' Node 0 is the host drawing, so the loop starts at 1.
        Dim xg As XrefGraph = acDb.GetHostDwgXrefGraph(True)
        For i As Integer = 1 To xg.NumNodes - 1
            Dim xgNode As XrefGraphNode = xg.GetXrefNode(i)
            If xgNode.IsNested = False Then
                Try
                    Dim btr As BlockTableRecord = CType((tr.GetObject(xgNode.BlockTableRecordId, OpenMode.ForWrite)), BlockTableRecord)
                    ModifySavedPathOfXref(mgr, newSheet, btr)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            End If
        Next
        tr.Commit()
        ' The file is saved in place in the AutoCAD 2013 format.
        acDb.SaveAs(acDb.Filename, DwgVersion.AC1027)
        acDb.Dispose()

        LogService._logger.LogInformation($"SheetTools.ReplaceXRef END")
    End Sub

    ''' <summary>
    ''' ' CloneSheets currently only works one at a time
    ''' </summary>
    ''' <param name="ssOriginal"></param>
    ''' <param name="shts"></param>
    ''' <param name="lspecFile"></param>
    Sub CloneSheets(ByVal ssOriginal As AcSmSubset, ByVal shts As ObservableCollection(Of SheetModel), ByVal lspecFile As String)
        LogService._logger.LogInformation($"SheetTools.CloneSheets START")

        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        Dim ssm As New AcSmSheetSetMgr()
        Dim db As AcSmDatabase = ssm.FindOpenDatabase(Replace(projectManager.CurrentProjectFileName.Path, ".apj", ".dst"))
        If LockDatabase(db, True) = False Then
            MessageBox.Show("Unable to lock Sheet Set for editing.", "Could not lock.", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        ' Get a collection of Subsets to pick from when choosing to Clone out to a new Subset (if using CTRL+Click option in GarbeRen Projects UserControl)
        Dim subsets As New ObservableCollection(Of SubsetModel)
        ' The subsets are read once before the loop, so subsets created during this run are not
        ' offered.
        Dim ls As List(Of SubsetModel) = SheetTools.GetSubsets()
        For Each subset As SubsetModel In ls
            subsets.Add(subset)
        Next

        For Each sh As SheetModel In shts
            Try
                ' run this inside Sheet clones to preserve the original view
                ' functionality
                Dim selOptSel As OptSel
                Dim newSelOptSel As OptSel
                ' as one sheet clone operation at time

                Dim fiSource As New FileInfo(sh.FilePath)
                If Not fiSource.Exists Then
                    MessageBox.Show("Source file missing. " & fiSource.FullName, "File missing", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Continue For
                End If
                '  Also get Category and FileName for db, both create-from-sheet or simple file copy cases
                Dim SourceLayoutMatches As Boolean = False
                Using acDb As New Database(False, True)
                    acDb.ReadDwgFile(fiSource.FullName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                    Using tr As Transaction = acDb.TransactionManager.StartTransaction
                        Dim lDict As DBDictionary = CType(tr.GetObject(acDb.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                        If lDict.Contains(sh.LayoutName) = False Then
                            MessageBox.Show("Source layout missing. " & sh.LayoutName, "Layout missing", MessageBoxButton.OK, MessageBoxImage.Warning)
                            Continue For
                        End If
                    End Using
                End Using

                ' Get all OptSel's uptop for models to bind
                Dim OptSets As ObservableCollection(Of OptSet) = GarbeRenXml.GetOptSets(lspecFile)
                ' OptSets and OptSels are read again from garberen.xml for each sheet, so the
                ' dialog always reflects the file as it is now.
                Dim optsels As ObservableCollection(Of OptSel) = GarbeRenXml.GetOptSels(lspecFile, True)
                ' Let's add some virtual 'OptSets' here too, to represent flip, flop, mirror and rotate - if they are not manual sk components with matching OptSel.Name it is safe to do this here and automatically let user work on it without an OptionSet explicitly assigned/used
                For Each virtualOptSet As OptSet In ProjectTools.GetMirrorOptSets()
                    ' The mirror option sets are appended only to this sheet's list.
                    OptSets.Add(virtualOptSet)
                Next

                Dim v As New Views.CloneSheet(sh, subsets, OptSets, optsels, projectManager.CurrentProjectFileName.Path)

                Dim NewSheet As New SheetModel()
                Dim useOriginalSubSet As Boolean = True
                Dim useNewSheetViews As Boolean = True
                Dim OriginalSheetViews As New ObservableCollection(Of SheetViewModel)
                Dim IsGlobalOptSetChange As Boolean = False
                Dim IsGlobalOptSelChange As Boolean = False

                selOptSel = Nothing
                newSelOptSel = Nothing

                ' Cancelling the dialog ends the whole loop, and the remaining sheets are not
                ' cloned.
                If Application.ShowModalWindow(v) Then
                    NewSheet.SheetNumber = v.NewSheet.SheetNumber
                    NewSheet.SheetTitle = v.NewSheet.SheetTitle
                    ' The sheet name, file name and layout name are all "number title", for
                    ' example "A-101 Floor Plan".
                    NewSheet.SheetName = NewSheet.SheetNumber & " " & NewSheet.SheetTitle
                    NewSheet.Name = NewSheet.SheetNumber & " " & NewSheet.SheetTitle
                    NewSheet.LayoutName = NewSheet.SheetNumber & " " & NewSheet.SheetTitle

                    ' When SheetSetRoot is False, the clone goes to the subset chosen in the
                    ' dialog. If no subset was chosen, the file stays in the source folder and the
                    ' sheet goes to the sheet set root.
                    If v.SheetSetRoot = False Then
                        useOriginalSubSet = False
                    End If
                    OriginalSheetViews = v.OriginalViews
                    If Not v.SelOptSet Is Nothing Then
                        IsGlobalOptSetChange = True
                        Dim optSetGlobal As OptSet = v.SelOptSet
                    End If

                    If Not v.SelOptSel Is Nothing Then
                        IsGlobalOptSelChange = True
                        selOptSel = v.SelOptSel
                        newSelOptSel = v.NewSelOptSel
                    End If

                Else
                    Exit For
                End If

                LogService._logger.LogDebug($"CloneSheet", New Dictionary(Of String, String) From {{"NewSheet.SheetNumber", NewSheet.SheetNumber}, {"NewSheet.SheetTitle", NewSheet.SheetTitle}, {"NewSheet.SheetName", NewSheet.SheetName}, {"NewSheet.Name", NewSheet.Name}, {"NewSheet.LayoutName", NewSheet.LayoutName}, {"useOriginalSubSet", useOriginalSubSet.ToString}, {"OriginalSheetViews", OriginalSheetViews.Count.ToString}, {"IsGlobalOptSetChange", IsGlobalOptSetChange.ToString}})

                Dim fiNewSheet As FileInfo
                If useOriginalSubSet Then
                    ' Unlike PasteSheets, no "(n)" suffix is added when a file of this name
                    ' already exists. The name comes straight from the dialog.
                    fiNewSheet = New FileInfo(fiSource.DirectoryName & "\" & NewSheet.Name)
                Else
                    If Not v.SelSubset Is Nothing Then
                        Dim iss As IAcSmSubset = SheetTools.GetSubset(v.SelSubset)
                        fiNewSheet = New FileInfo(iss.GetNewSheetLocation.GetFileName & "\" & NewSheet.Name)
                    Else
                        fiNewSheet = New FileInfo(fiSource.DirectoryName & "\" & NewSheet.Name)
                    End If
                End If

                ' Cannot auto-rename to same name, will error
                Dim newSheetDwg As String = fiNewSheet.Directory.FullName & "\" & NewSheet.Name & ".dwg"
                ' This path is both the file the copy is reopened from and the key GetSheet later
                ' uses to find the imported sheet.
                NewSheet.FilePath = newSheetDwg
                fiNewSheet = New FileInfo(newSheetDwg)


                Dim result As AcSmSheet = Nothing
                Dim iSetLoc As String = ""

                '  Always copy to the right location first with a full path to hopefully avoid scenario where SheetSet was 'foreign' selected and NewSheetLoc is not set and file ends up in Project root
                If useOriginalSubSet Then
                    ' This must pick the same folder as fiNewSheet above, because the copy is
                    ' reopened from fiNewSheet.
                    iSetLoc = fiSource.DirectoryName
                Else
                    If Not v.SelSubset Is Nothing Then
                        Dim iss As IAcSmSubset = SheetTools.GetSubset(v.SelSubset)
                        iSetLoc = iss.GetNewSheetLocation.GetFileName()
                    Else
                        iSetLoc = fiSource.DirectoryName
                    End If
                End If

                Dim databasechange As Boolean = False
                Dim pf As ProjectFile = prj.GetFile(sh.FilePath)
                Dim strCategoryFilename As String = pf.Category & "\" & pf.FileName
                Dim strNewLocationfileName As String = iSetLoc & "\" & NewSheet.Name

                If prj.CopyFile(pf.Category & "\" & pf.FileName, iSetLoc & "\" & NewSheet.Name, NewSheet.Name, True) Then

                    ' rename layout...
                    Using acDb As New Database(False, True)
                        acDb.ReadDwgFile(fiNewSheet.FullName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                        Using tr As Transaction = acDb.TransactionManager.StartTransaction
                            Dim lDict As DBDictionary = CType(tr.GetObject(acDb.LayoutDictionaryId, OpenMode.ForWrite), DBDictionary)
                            ' If the source layout is missing from the copy, databasechange stays
                            ' False, and the copied file is neither added to the sheet set nor
                            ' processed further.
                            If lDict.Contains(sh.LayoutName) = False Then
                            Else
                                Dim mLayout As Layout = CType(tr.GetObject(lDict.GetAt(sh.LayoutName), OpenMode.ForWrite), Layout)
                                mLayout.LayoutName = NewSheet.LayoutName
                                databasechange = True
                            End If
                            tr.Commit()
                        End Using
                        acDb.SaveAs(fiNewSheet.FullName, DwgVersion.AC1027)
                    End Using

                    If databasechange = True Then
                        Dim acSmRef As AcSmAcDbLayoutReference
                        acSmRef = New AcSmAcDbLayoutReference

                        Dim lSheet As IAcSmSheet = GetSheet(sh)

                        ' When the original subset is requested but no ssOriginal is given, the
                        ' clone goes to the chosen subset, or else to the sheet set root.
                        If useOriginalSubSet AndAlso Not ssOriginal Is Nothing Then
                            acSmRef.InitNew(ssOriginal)
                            acSmRef.SetFileName(fiNewSheet.FullName)
                            acSmRef.SetName(NewSheet.LayoutName)

                            result = ssOriginal.ImportSheet(acSmRef)

                            result.SetNumber(NewSheet.SheetNumber)
                            result.SetTitle(NewSheet.SheetTitle)

                            ' The new sheet is placed right after the original only when both
                            ' belong to this subset, compared by handle.
                            If lSheet.GetOwner.GetTypeName() = "AcSmSubset" AndAlso lSheet.GetOwner.GetObjectId.GetHandle = ssOriginal.GetObjectId.GetHandle Then
                                ssOriginal.InsertComponentAfter(result, lSheet)
                            Else
                                ssOriginal.InsertComponentAfter(result, Nothing)
                            End If

                        Else
                            If Not v.SelSubset Is Nothing Then
                                Dim iss As IAcSmSubset = SheetTools.GetSubset(v.SelSubset)
                                acSmRef.InitNew(iss)
                                acSmRef.SetFileName(fiNewSheet.FullName)
                                acSmRef.SetName(NewSheet.LayoutName)
                                result = iss.ImportSheet(acSmRef)

                                result.SetNumber(NewSheet.SheetNumber)
                                result.SetTitle(NewSheet.SheetTitle)
                                If lSheet.GetOwner.GetTypeName() = "AcSmSubset" AndAlso lSheet.GetOwner.GetObjectId.GetHandle = iss.GetObjectId.GetHandle Then
                                    iss.InsertComponentAfter(result, lSheet)
                                Else
                                    iss.InsertComponentAfter(result, Nothing)
                                End If
                            Else
                                acSmRef.InitNew(db.GetSheetSet)
                                acSmRef.SetFileName(fiNewSheet.FullName)
                                acSmRef.SetName(NewSheet.LayoutName)
                                result = db.GetSheetSet.ImportSheet(acSmRef)
                                result.SetNumber(NewSheet.SheetNumber)
                                result.SetTitle(NewSheet.SheetTitle)
                                ' At the root, the original is used as the anchor only when it
                                ' does not sit inside a subset.
                                If lSheet.GetOwner.GetTypeName() = "AcSmSubset" Then
                                    db.GetSheetSet.InsertComponentAfter(result, Nothing)
                                Else
                                    db.GetSheetSet.InsertComponentAfter(result, lSheet)
                                End If
                            End If
                        End If

                        'resolve and reopen to implement Solve Operations
                        If OriginalSheetViews.Count > 0 Then
                            For Each Vw As SheetViewModel In OriginalSheetViews
                                Dim findOptSet As New List(Of OptSet)
                                Dim replaceOptset As New List(Of OptSet)
                                findOptSet.Add(Vw.OriginalOptSet)

                                ' With no new option set chosen, the code is replaced by itself,
                                ' so only the view name changes.
                                If Not Vw.NewOptSet Is Nothing Then
                                    replaceOptset.Add(Vw.NewOptSet)
                                Else
                                    replaceOptset.Add(Vw.OriginalOptSet)
                                End If

                                ' A view whose list holds a single empty view name is left
                                ' untouched.
                                Dim findViewName As String = Vw.SourceViewName

                                ' same functionality for rename within the sheet view
                                If Vw.Views.Count = 1 AndAlso Vw.Views(0) = "" Then
                                    Continue For
                                End If

                                Dim replaceViewName As String
                                ' With no new view name, only the option set code changes.
                                If Not Vw.NewSourceViewName Is Nothing Then
                                    replaceViewName = Vw.NewSourceViewName
                                Else
                                    replaceViewName = Vw.SourceViewName
                                End If

                                Dim noFind As New List(Of OptSet)
                                Dim DrawingDatabase As New Database(False, True)
                                Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
                                Dim docLock As DocumentLock = Nothing

                                Dim isOpen As Boolean = False

                                For Each acDocument As Document In Application.DocumentManager
                                    ' An open drawing is matched by its full path, ignoring case.
                                    If acDocument.Database.Filename.ToLower = NewSheet.FilePath.ToLower Then
                                        isOpen = True
                                        DrawingDatabase = acDocument.Database
                                        acDoc = acDocument
                                        Exit For
                                    End If
                                Next

                                If isOpen Then
                                    Application.DocumentManager.MdiActiveDocument = acDoc
                                    docLock = acDoc.LockDocument()

                                    ' this is for the current drawing scenario so we cannot set this database as a working database
                                    DrawingDatabase = HostApplicationServices.WorkingDatabase
                                Else
                                    DrawingDatabase.ReadDwgFile(NewSheet.FilePath, FileShare.ReadWrite, False, "")
                                End If

                                ' collect xrefs for reload later
                                Dim reloadReferencesIds As New ObjectIdCollection

                                Dim DrawingTransaction As Transaction = DrawingDatabase.TransactionManager.StartTransaction()
                                ' get XrefGraph
                                Dim xg As XrefGraph = DrawingDatabase.GetHostDwgXrefGraph(True)

                                ' open up the block table in write mode so we can adjust it
                                Dim blockTable As BlockTable = CType(DrawingTransaction.GetObject(DrawingDatabase.BlockTableId, OpenMode.ForWrite), BlockTable)

                                For i As Integer = 0 To findOptSet.Count - 1
                                    Dim dontContinue As Boolean = False

                                    Dim findOptSetC As String = findOptSet(i).Code
                                    Dim replaceOptSetC As String = replaceOptset(i).Code

                                    'look at all XREF nodes in the graph
                                    'change their path and name
                                    For j As Integer = 1 To xg.NumNodes - 1
                                        Dim xgNode As XrefGraphNode = xg.GetXrefNode(j)
                                        If Not xgNode.IsNested() Then
                                            Dim btr As BlockTableRecord = CType(DrawingTransaction.GetObject(xgNode.BlockTableRecordId, OpenMode.ForWrite), BlockTableRecord)
                                            Try
                                                If btr.Name.Contains(findViewName & "-" & findOptSetC) Then
                                                    If btr.Name.Substring(btr.Name.LastIndexOf("-" & findOptSetC)) = "-" & findOptSetC Then
                                                        btr.Name = btr.Name.Replace(findViewName & "-" & findOptSetC, replaceViewName & "-" & replaceOptSetC)
                                                        'adjusting the overall XREF saved path here as well (we do not adjust for just a depedency)
                                                        'this action may conflict with Step 4 (that adjusts External Dependencies) 
                                                        btr.PathName = btr.PathName.Replace("\" & findOptSetC & "\", "\" & replaceOptSetC & "\")
                                                        btr.PathName = btr.PathName.Replace(findViewName & "-" & findOptSetC & ".dwg", replaceViewName & "-" & replaceOptSetC & ".dwg")
                                                        ModifySavedPathOfXref(projectManager, NewSheet, btr)
                                                        reloadReferencesIds.Add(btr.Id)

                                                    End If
                                                End If
                                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                ' The failure skips layers and named views for this
                                                ' pair, but the code is not added to noFind, so the
                                                ' sheet view titles below are still renamed.
                                                dontContinue = True
                                                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                            End Try
                                        End If
                                    Next

                                    If dontContinue Then
                                        Continue For
                                    End If

                                    'look at all Layers
                                    'change their name if they have "-FA" in their name
                                    Dim findLayerTable As LayerTable = DrawingTransaction.GetObject(DrawingDatabase.LayerTableId, OpenMode.ForRead)
                                    For Each findLayerId As ObjectId In findLayerTable
                                        Dim findLayerTableRecord As LayerTableRecord = DrawingTransaction.GetObject(findLayerId, OpenMode.ForRead)
                                        'different problem for non confirming names
                                        If Not findLayerTableRecord.IsDependent AndAlso findLayerTableRecord.Name.Length > findOptSetC.Length Then
                                            If findLayerTableRecord.Name.Contains("-" & findOptSetC) Then
                                                If findLayerTableRecord.Name.Substring(findLayerTableRecord.Name.LastIndexOf("-" & findOptSetC)) = "-" & findOptSetC Then
                                                    Try
                                                        'SetDatabaseDefaults method needs the only one side that is open for write
                                                        DrawingTransaction.GetObject(findLayerId, OpenMode.ForWrite)
                                                        findLayerTableRecord.Name = findLayerTableRecord.Name.Replace("-" & findOptSetC, "-" & replaceOptSetC)
                                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                                    End Try
                                                Else
                                                    Try
                                                        'SetDatabaseDefaults method needs the only one side that is open for write
                                                        DrawingTransaction.GetObject(findLayerId, OpenMode.ForWrite)
                                                        findLayerTableRecord.Name = findLayerTableRecord.Name.Replace("-" & findOptSetC & " (", "-" & replaceOptSetC & " (")
                                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    Next

                                    'Look at all the Named views
                                    'change their name if they have "-FA" in their name
                                    Dim viewTable As ViewTable = DrawingTransaction.GetObject(DrawingDatabase.ViewTableId, OpenMode.ForRead)
                                    Dim i1 As Integer = 1
                                    For Each findViewId As ObjectId In viewTable
                                        'This function could be merged into the Step 2 function for processing the open and closed drawings
                                        Dim findViewRecord As ViewTableRecord = CType(DrawingTransaction.GetObject(findViewId, OpenMode.ForRead), ViewTableRecord)
                                        ' Unlike FindReplaceSheetOptSet, a view here must contain
                                        ' the view name plus the code, not just "-code". The sheet
                                        ' view titles below follow the same rule.
                                        If findViewRecord.Name.Length > findOptSetC.Length AndAlso findViewRecord.Name.Contains(findViewName & "-" & findOptSetC) Then
                                            Try
                                                If findViewRecord.Name.Contains(findViewName & "-" & findOptSetC) Then
                                                    If findViewRecord.Name.Substring(findViewRecord.Name.LastIndexOf(findViewName & "-" & findOptSetC)) = findViewName & "-" & findOptSetC Then
                                                        Try
                                                            'SetDatabaseDefaults method needs the only one side that is open for write
                                                            DrawingTransaction.GetObject(findViewRecord.ObjectId, OpenMode.ForWrite)
                                                            findViewRecord.Name = findViewRecord.Name.Replace(findViewName & "-" & findOptSetC, replaceViewName & "-" & replaceOptSetC)
                                                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                                        End Try
                                                    Else
                                                        Try
                                                            DrawingTransaction.GetObject(findViewRecord.ObjectId, OpenMode.ForWrite)
                                                            findViewRecord.Name = findViewRecord.Name.Replace(findViewName & "-" & findOptSetC & "(", replaceViewName & "-" & replaceOptSetC & "(")
                                                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                                        End Try
                                                    End If
                                                End If
                                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                            End Try
                                        End If
                                        i1 = i1 + 1
                                    Next
                                Next

                                If isOpen AndAlso reloadReferencesIds.Count > 0 Then
                                    Application.DocumentManager.MdiActiveDocument.Database.ReloadXrefs(reloadReferencesIds)
                                End If

                                ' save changes to the block table and layer table
                                ' also set the current layout view to unsolved
                                DrawingTransaction.Commit()


                                If isOpen Then
                                    Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.Save()
                                    docLock.Dispose()
                                Else
                                    DrawingDatabase.SaveAs(DrawingDatabase.Filename, DwgVersion.AC1027)
                                    DrawingDatabase.Dispose()
                                End If


                                ' also find the necessary OptSel and fix its parent Views etc then Save and XREF and Layer Changes
                                Dim resultSheet As AcSmSheet = GetSheet(NewSheet)
                                ' GetSheet found the new sheet by NewSheet.FilePath and
                                ' LayoutName, which must be the same strings that were used when
                                ' the sheet was imported above.
                                Dim resultViews As AcSmSheetViews = resultSheet.GetSheetViews
                                If Not resultViews Is Nothing Then
                                    Dim shIter As IAcSmEnumSheetView = resultViews.GetEnumerator()
                                    Dim empIter As IAcSmSheetView = shIter.Next
                                    While Not empIter Is Nothing
                                        Try
                                            Dim empView As AcSmSheetView = CType(empIter, AcSmSheetView)
                                            For i As Integer = 0 To findOptSet.Count - 1
                                                Dim findOptSetS As String = findOptSet(i).Code
                                                Dim replaceOptSetS As String = replaceOptset(i).Code
                                                'Verify if OptSerConflict has been already considered and corresponding Layers for the OptSet replaced
                                                ' to avoid second pass within Sheet Layouts
                                                Dim QResult As IEnumerable(Of OptSet) = noFind.Where(Function(ost) ost.Code = findOptSetS)
                                                If QResult.Count > 0 Then
                                                    Continue For
                                                End If
                                                If empView.GetTitle.Length > findOptSetS.Length AndAlso empView.GetTitle.Contains(findViewName & "-" & findOptSetS) Then
                                                    Try
                                                        If empView.GetTitle.Contains(findViewName & "-" & findOptSetS) Then
                                                            If empView.GetTitle.Substring(empView.GetTitle.LastIndexOf(findViewName & "-" & findOptSetS)) = findViewName & "-" & findOptSetS Then
                                                                Try
                                                                    empView.SetName(empView.GetTitle.Replace(findViewName & "-" & findOptSetS, replaceViewName & "-" & replaceOptSetS))
                                                                    empView.SetTitle(empView.GetTitle.Replace(findViewName & "-" & findOptSetS, replaceViewName & "-" & replaceOptSetS))
                                                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                                                End Try
                                                            Else
                                                                Try
                                                                    empView.SetName(empView.GetTitle.Replace(findViewName & "-" & findOptSetS & "(", replaceViewName & "-" & replaceOptSetS & "("))
                                                                    empView.SetTitle(empView.GetTitle.Replace(findViewName & "-" & findOptSetS & "(", replaceViewName & "-" & replaceOptSetS & "("))
                                                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                                                End Try
                                                            End If
                                                        End If
                                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                                    End Try
                                                End If
                                            Next
                                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                        End Try
                                        empIter = shIter.Next
                                    End While
                                End If
                                ' This releases the sheet set lock taken at the start of
                                ' CloneSheets as soon as the first view is processed. On later
                                ' views the sheet set is no longer locked locally, so this call
                                ' returns False and does nothing. Once the lock is released,
                                ' FindReplaceSheetOptSet further down can take its own lock,
                                ' which it needs because LockDatabase only locks a sheet set that
                                ' is unlocked.
                                LockDatabase(db, False)
                            Next
                        End If


                        If IsGlobalOptSetChange Then

                        End If

                        If IsGlobalOptSelChange Then
                            Dim findOptSet As New List(Of OptSet)
                            Dim replaceOptSet As New List(Of OptSet)
                            Dim newDrawings As New List(Of SheetModel)
                            Dim doc As XDocument = XDocument.Load(lspecFile)

                            Dim dwgFile As ProjectFile = prj.GetFile(NewSheet.FilePath)
                            Dim lstSolveItems As New List(Of SolveItem)
                            ProjectTools.GetNestedSolveItems(doc, prj, dwgFile, lstSolveItems, False)
                            NewSheet.SolveItems = New ObservableCollection(Of SolveItem)(lstSolveItems)

                            For Each SolveItem As SolveItem In NewSheet.SolveItems
                                ' selOptSel is always set when IsGlobalOptSelChange is True.
                                ' Example: a solve item whose option set is made of selections A
                                ' and B, with A replaced by C, gives {B, C}. GetOptSetBySels looks
                                ' up the option set defined by that combination, and the pair is
                                ' used only when one exists.
                                If SolveItem.OptSet.ContainsOptSel(selOptSel.Code) Then
                                    Dim tempOptSet As OptSet = SolveItem.OptSet
                                    Dim tempOptSet1 As New OptSet(tempOptSet.Code, tempOptSet.Name)
                                    Dim tempOptSels As New ObservableCollection(Of OptSel)
                                    For Each osl As OptSel In tempOptSet.OptSels
                                        ' The copies carry only the code, so the lookup below
                                        ' works on codes alone.
                                        tempOptSels.Add(New OptSel(osl.Code, "", False))
                                    Next
                                    Dim ExcludeOptSels As List(Of OptSel) = tempOptSels.Where(Function(os) os.Code = selOptSel.Code).ToList
                                    If ExcludeOptSels.Count > 0 Then
                                        For Each osl As OptSel In ExcludeOptSels
                                            tempOptSels.Remove(osl)
                                        Next
                                        'Add new OptSets.Flip OptSel compliant to OptSel based conditions
                                        Dim ExcludeOptSet As List(Of OptSel) = tempOptSels.Where(Function(os) os.Code = newSelOptSel.Code).ToList
                                        ' The new selection is added only once, even when the set
                                        ' already contains it.
                                        If ExcludeOptSet.Count < 1 Then tempOptSels.Add(newSelOptSel)
                                        Dim mergedOptSet As OptSet = GarbeRenXml.GetOptSetBySels(lspecFile, tempOptSels.ToList)
                                        If Not mergedOptSet Is Nothing Then
                                            findOptSet.Add(tempOptSet)
                                            'if used Flip, Flop. as part of OptSel improve it to be used with mirrored View transformations...
                                            If Left(tempOptSet.Code, Len(GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet)) = GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet Then mergedOptSet.Code = GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet & mergedOptSet.Code
                                            ' When the original code starts with the mirror
                                            ' prefix, the merged set's code is given the same
                                            ' prefix.
                                            replaceOptSet.Add(mergedOptSet)
                                        End If
                                    End If
                                End If
                            Next

                            newDrawings.Add(NewSheet)

                            ' isSheet is left True, so this call takes the sheet set lock itself
                            ' and exits with a warning if it cannot.
                            FindReplaceSheetOptSet(Of SheetModel)(findOptSet, replaceOptSet, newDrawings)

                        End If
                    Else
                    End If
                End If

                ' This runs only after the dialog was accepted, and it does not take the sheet set
                ' lock.
                If Not String.IsNullOrEmpty(v.tbFind.Text) Then
                    Dim lshts As New List(Of SheetModel)(New SheetModel() {NewSheet})
                    FindReplaceSheetText(Of SheetModel)(v.tbFind.Text, v.tbReplace.Text, lshts, False)
                End If

            Catch ex As ArgumentException
                ' Any ArgumentException raised during the clone is reported as an invalid path,
                ' whatever its source.
                MsgBox("The file path contains invalid characters.")
                LogService._logger.LogError($"Error in {NameOf(CloneSheets)}", ex)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox(ex.Message)
                LogService._logger.LogError($"Error in {NameOf(CloneSheets)}", ex)
            End Try

        Next

        ' The lock is released only if this session still holds it, which may no longer be the
        ' case after view processing.
        LockDatabase(db, False)
        LogService._logger.LogInformation($"SheetTools.CloneSheets END")
    End Sub

    ''' <summary>
    ''' ' Given a list of Sheets do the Toggle Delete for each, locking/unlocking before calling us please...  FYI( 4 ) fcDrawing FYI( 5 ) fcCheckplot FYI( 6 ) fcHidden FYI( 7 ) fcSheets FYI( 9 ) fcAll  
    ''' </summary>
    ''' <param name="DelSheets"></param>
    Sub DeleteSheets(Of T As {FileModel})(ByVal DelSheets As IEnumerable(Of FileModel), Optional ByVal isSheet As Boolean = True)
        LogService._logger.LogInformation($"SheetTools.DeleteSheets START")

        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        Dim ssm As New AcSmSheetSetMgr()
        Dim db As AcSmDatabase = ssm.FindOpenDatabase(Replace(projectManager.CurrentProjectFileName.Path, ".apj", ".dst"))
        ' The sheet set is locked only for sheets. DeleteDrawings passes False.
        If isSheet AndAlso LockDatabase(db, True) = False Then
            MessageBox.Show("Unable to lock Sheet Set for editing.", "Could not lock.", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        For Each Sh As FileModel In DelSheets
            ' Files that do not belong to the project are skipped without a message.
            If prj.FileBelongToProject(Sh.FilePath) Then
                Dim pf As ProjectFile = prj.GetFile(Sh.FilePath)
                Dim flag As Boolean = False

                If TypeOf Sh Is SheetModel Then
                    ' Remove it from the current APJ, this will remove all SheetLayouts/Link Files from the drawing
                    '  Remove from APJ first, this disassociates everything and removes all Links etc from the AcSmSheet
                    If prj.RemoveSheet(pf.Category, pf.Name) Then
                        ' The sheet set entry is removed from its owner, which is either a subset
                        ' or the sheet set root, and only after the project removal succeeded.
                        Try
                            LogService._logger.LogDebug($"DeleteSheets", New Dictionary(Of String, String) From {{"Category", pf.Category}, {"FileName", pf.FileName}, {"FilePath", Sh.FilePath}})
                            Dim sheet As AcSmSheet = GetSheet(CType(Sh, SheetModel))
                            Dim parent As IAcSmComponent = sheet.GetOwner()
                            If parent.GetTypeName = "AcSmSubset" Then
                                Dim iss As IAcSmSubset = CType(sheet.GetOwner(), IAcSmSubset)
                                iss.RemoveSheet(sheet)
                            Else
                                Dim ss As AcSmSheetSet = CType(parent, AcSmSheetSet)
                                ss.RemoveSheet(sheet)
                            End If

                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                            MsgBox(ex.Message)
                            LogService._logger.LogError($"Error in DeleteSheets", ex)
                        End Try
                    Else
                        ' A failed project removal leaves the sheet set untouched and is reported
                        ' below.
                        flag = True
                    End If
                ElseIf TypeOf Sh Is FileModel Then
                    ' Every item that is not a SheetModel takes this branch, because all items are
                    ' FileModels.
                    If ProjectTools.RemoveDrawings(Sh.FilePath) = False Then
                        flag = True
                    End If
                End If
                If flag Then
                    Dim name As String = Sh.Name
                    If TypeOf Sh Is SheetModel Then
                        name = CType(Sh, SheetModel).SheetName
                    End If
                    ' Sheets are named by SheetName in the message, and plain drawings by Name.
                    MessageBox.Show("Cannot delete '" & name & "' .", "Cannot delete drawing.", MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If
        Next
        If isSheet Then LockDatabase(db, False)
        LogService._logger.LogInformation($"SheetTools.DeleteSheets END")
    End Sub

    ''' <summary>
    ''' ' Feed us a list of LayoutModels and F/R text in contents and text values of active layouts
    ''' </summary>
    ''' <param name="findText"></param>
    ''' <param name="replaceText"></param>
    ''' <param name="fms"></param>
    ''' <param name="lockSheetSet"></param>
    Sub FindReplaceSheetText(Of T As {FileModel})(ByVal findText As String, ByVal replaceText As String, ByVal fms As IEnumerable(Of FileModel), ByVal lockSheetSet As Boolean)
        LogService._logger.LogInformation($"SheetTools.FindReplaceSheetText START")

        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        Dim ssm As New AcSmSheetSetMgr()
        Dim db As AcSmDatabase = ssm.FindOpenDatabase(Replace(projectManager.CurrentProjectFileName.Path, ".apj", ".dst"))
        ' The sheet set is locked only when lockSheetSet is True. CloneSheets and CloneDrawings
        ' pass False.
        If lockSheetSet AndAlso LockDatabase(db, True) = False Then
            MessageBox.Show("Unable to lock Sheet Set for editing.", "Could not lock.", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        For Each fm As FileModel In fms

            Dim DrawingDatabase As New Database(False, True)

            ' this is for adjust the main drawing database purge and ReloadReference if needed
            Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
            Dim docLock As DocumentLock = Nothing

            Dim isOpen As Boolean = False

            For Each acDocument As Document In Application.DocumentManager
                ' An open drawing is matched by its full path, ignoring case.
                If acDocument.Database.Filename.ToLower = fm.FilePath.ToLower Then
                    isOpen = True
                    DrawingDatabase = acDocument.Database
                    acDoc = acDocument
                    Exit For
                End If
            Next

            If isOpen Then
                Application.DocumentManager.MdiActiveDocument = acDoc
                docLock = acDoc.LockDocument()

                ' this is for the current drawing scenario so we cannot set this database as a working database
                DrawingDatabase = HostApplicationServices.WorkingDatabase
            Else
                DrawingDatabase.ReadDwgFile(fm.FilePath, FileShare.ReadWrite, False, "")
            End If

            Using DrawingTransaction As Transaction = DrawingDatabase.TransactionManager.StartTransaction()
                Dim blockTable As BlockTable = CType(DrawingTransaction.GetObject(DrawingDatabase.BlockTableId, OpenMode.ForRead), BlockTable)
                If TypeOf fm Is SheetModel Then
                    ' The choice depends on the runtime type of each item, so a SheetModel passed
                    ' through FindReplaceDrawingText is still searched in paper space.
                    FindReplaceText(blockTable, DrawingTransaction, findText, replaceText, True)
                Else
                    FindReplaceText(blockTable, DrawingTransaction, findText, replaceText, False)
                End If
                DrawingTransaction.Commit()
            End Using

            If isOpen Then
                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.Save()
                docLock.Dispose()
            Else
                ' A closed drawing is written back to its own path in the AutoCAD 2013 format.
                DrawingDatabase.SaveAs(DrawingDatabase.Filename, DwgVersion.AC1027)
                DrawingDatabase.Dispose()
            End If

        Next
        If lockSheetSet Then LockDatabase(db, False)

        LogService._logger.LogInformation($"SheetTools.FindReplaceSheetText END")
    End Sub

    ''' <summary>
    ''' ' Function that handles using AutoCAD API instead of Autodesk Document Machine to replace text in MTexts and returns whether it succeeded or failed for layout list
    ''' </summary>
    ''' <param name="bTable"></param>
    ''' <param name="tr"></param>
    ''' <param name="findText"></param>
    ''' <param name="replaceText"></param>
    ''' <returns></returns>
    Private Sub FindReplaceText(ByVal bTable As BlockTable, ByVal tr As Transaction, ByVal findText As String, ByVal replaceText As String, Optional isSheet As Boolean = True)
        LogService._logger.LogInformation($"SheetTools.FindReplaceText START")

        Dim result As Boolean = True
        Dim btrType As String = BlockTableRecord.PaperSpace
        If isSheet = False Then
            btrType = BlockTableRecord.ModelSpace
        End If

        ' BlockTableRecord.PaperSpace is the paper space block of the last active layout only, so
        ' other layouts of a sheet drawing are not searched. Plain drawings are searched in model
        ' space.
        Dim sheetBTR As BlockTableRecord = CType(tr.GetObject(bTable(btrType), mode:=OpenMode.ForWrite), BlockTableRecord)
        ' Only entities lying directly in this space are searched. Text inside block references,
        ' attributes or tables is not changed.
        For Each objID As ObjectId In sheetBTR
            ' throws an invalid cast exception when not MText - cannot cast when types are different!
            ' so test if it is an MText object and then cast to MText
            Dim oMText As Object
            If isSheet Then
                ' Every entity is opened for write, not only text. In paper space, opening an
                ' entity on a locked layer for write fails. The model space branch passes
                ' forceOpenOnLockedLayer so that such entities are still opened.
                oMText = tr.GetObject(objID, mode:=OpenMode.ForWrite)
            Else
                ' AcCAD 2021 and above
                oMText = tr.GetObject(objID, OpenMode.ForWrite, False, True)
            End If
            If TypeOf oMText Is MText Then
                Dim mt As MText = CType(oMText, MText)
                ' Contents holds the raw MText string with its formatting codes. Text split by a
                ' code is therefore not found, and a find string can also match inside a code. The
                ' search is ordinal and case-sensitive. findText must not be empty: Contains then
                ' returns True and String.Replace throws an ArgumentException, which is not caught
                ' here.
                If mt.Contents.Contains(findText) Then
                    ' cannot find and replace directly so find entire contents, replace all in the .net environment and replace contents
                    Dim newContents As String = mt.Contents.Replace(findText, replaceText)
                    mt.Contents = newContents
                End If
            ElseIf TypeOf oMText Is DBText Then
                Dim dt As DBText = CType(oMText, DBText)
                ' DBText is matched and replaced the same way, ordinal and case-sensitive.
                If dt.TextString.Contains(findText) Then
                    Dim newTextString As String = dt.TextString.Replace(findText, replaceText)
                    dt.TextString = newTextString
                End If
            End If
        Next

        LogService._logger.LogInformation($"SheetTools.FindReplaceText END")
    End Sub

    ''' <summary>
    ''' ' Need to be able to Lock/Unlock database i.e. AcSmSheetSetMgr instead of ACAD document
    ''' </summary>
    ''' <param name="ssdb"></param>
    ''' <param name="lockFlag"></param>
    ''' <returns></returns>
    Private Function LockDatabase(ByRef ssdb As AcSmDatabase, lockFlag As Boolean) As Boolean
        LogService._logger.LogInformation($"SheetTools.LockDatabase START")

        Dim retVal As Boolean = False

        ' The sheet set is locked only from the unlocked state, and only a lock held by this
        ' session is released. Any other state, such as a lock held elsewhere, returns False and
        ' leaves the status unchanged. UnlockDb with True commits the changes made while the sheet
        ' set was locked.
        If lockFlag = True AndAlso ssdb.GetLockStatus = AcSmLockStatus.AcSmLockStatus_UnLocked Then
            'set lock
            ssdb.LockDb(ssdb)
            retVal = True
        ElseIf lockFlag = False AndAlso ssdb.GetLockStatus = AcSmLockStatus.AcSmLockStatus_Locked_Local Then
            'release lock
            ssdb.UnlockDb(ssdb, True)
            retVal = True
        Else
            retVal = False
        End If

        LogService._logger.LogInformation($"SheetTools.LockDatabase END")

        Return retVal
    End Function

    ''' <summary>
    ''' ' Feed us a list of Files(DWGs) [ AcSmDatabases ] and F/R text in contents and text values of all Layouts and ModelSpace in a drawing
    ''' </summary>
    ''' <param name="findText"></param>
    ''' <param name="replaceText"></param>
    ''' <param name="fms"></param>
    Sub FindReplaceDrawingText(ByVal findText As String, ByVal replaceText As String, ByVal fms As IEnumerable(Of FileModel))
        LogService._logger.LogInformation($"SheetTools.FindReplaceDrawingText START")

        ' The sheet set is not locked. Items are still searched in paper space when they are
        ' SheetModels.
        FindReplaceSheetText(Of FileModel)(findText, replaceText, fms, False)

        LogService._logger.LogInformation($"SheetTools.FindReplaceDrawingText END")
    End Sub


    ''' <summary>
    ''' ' Meant for sheet layouts only, takes lists of Drawings to Replace, finds the SolveItem matching i.e. FA and switches with ID and reloads XREF and re-applies Layer True-color Overrides
    ''' </summary>
    ''' <param name="FindOptSets"></param>
    ''' <param name="ReplaceOptSets"></param>
    ''' <param name="fms"></param>
    Sub FindReplaceDrawingOptSet(ByVal FindOptSets As List(Of OptSet), ByVal ReplaceOptSets As List(Of OptSet), ByVal fms As IEnumerable(Of FileModel), Optional ByVal findViewName As String = "", Optional ByVal replaceViewName As String = "")
        LogService._logger.LogInformation($"SheetTools.FindReplaceDrawingOptSet START")

        ' isSheet is False, so no sheet set lock is taken, but SheetModel items still get their
        ' sheet view titles updated.
        FindReplaceSheetOptSet(Of FileModel)(FindOptSets, ReplaceOptSets, fms, False, findViewName, replaceViewName)

        LogService._logger.LogInformation($"SheetTools.FindReplaceDrawingOptSet END")
    End Sub


    ''' <summary>
    ''' Builds paired find and replace option set lists for a change of one selection inside fm's
    ''' option sets, appending them to the caller's lists.
    ''' </summary>
    Sub FindReplaceOptSel(ByVal findOptSel As OptSel, ByVal replaceOptSel As OptSel, ByVal lspecFile As String, ByVal fm As FileModel, ByVal listFindOptSets As List(Of OptSet), ByVal listReplaceOptSets As List(Of OptSet))
        LogService._logger.LogInformation($"SheetTools.FindReplaceOptSel START")

        ' Both lists are appended to only together, so listFindOptSets(i) and
        ' listReplaceOptSets(i) always form a pair, as FindReplaceSheetOptSet expects. A solve
        ' item adds nothing when its option set lacks findOptSel or when the new combination has
        ' no option set.
        For Each sill As SolveItem In fm.SolveItems
            If sill.OptSet.ContainsOptSel(findOptSel.Code) Then
                Dim tempOptSet As OptSet = sill.OptSet
                Dim tempOptSet1 As New OptSet(tempOptSet.Code, tempOptSet.Name)
                Dim tempOptSels As New ObservableCollection(Of OptSel)
                For Each osl As OptSel In tempOptSet.OptSels
                    ' The copies keep only the code, so the combination lookup works on codes
                    ' alone.
                    tempOptSels.Add(New OptSel(osl.Code, "", False))
                Next
                Dim ExcludeOptSels As List(Of OptSel) = tempOptSels.Where(Function(os) os.Code = findOptSel.Code).ToList
                If ExcludeOptSels.Count > 0 Then
                    For Each osl As OptSel In ExcludeOptSels
                        tempOptSels.Remove(osl)
                    Next
                    'Add new OptSets.Flip OptSel compliant to OptSel based conditions
                    Dim ExcludeOptSet As List(Of OptSel) = tempOptSels.Where(Function(os) os.Code = replaceOptSel.Code).ToList
                    ' replaceOptSel is added only once, even if the set already holds it.
                    If ExcludeOptSet.Count < 1 Then tempOptSels.Add(replaceOptSel)
                    Dim mergedOptSet As OptSet = GarbeRenXml.GetOptSetBySels(lspecFile, tempOptSels.ToList)

                    If Not mergedOptSet Is Nothing Then

                        ' An original code starting with the mirror prefix passes that prefix on
                        ' to the merged code.
                        listFindOptSets.Add(tempOptSet)
                        'if used Flip, Flop. as part of OptSel improve it to be used with mirrored View transformations...
                        If Left(tempOptSet.Code, Len(GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet)) = GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet Then mergedOptSet.Code = GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet & mergedOptSet.Code
                        listReplaceOptSets.Add(mergedOptSet)
                    End If
                End If

            End If
        Next
        LogService._logger.LogInformation($"SheetTools.FindReplaceOptSel END")
    End Sub


    ''' <summary>
    ''' Given a list of Drawings (AcSmDatabases, not Sheet Layouts) do the Toggle Delete for each, locking/unlocking before calling us please...  FYI( 4 ) fcDrawing FYI( 5 ) fcCheckplot FYI( 6 ) fcHidden FYI( 7 ) fcSheets FYI( 9 ) fcAll  
    ''' </summary>
    ''' <param name="DelSheets"></param>
    Sub DeleteDrawings(ByVal DelSheets As IEnumerable(Of FileModel))
        LogService._logger.LogInformation($"SheetTools.DeleteDrawings START")

        ' isSheet is False, so no sheet set lock is taken, yet any SheetModel in the list is still
        ' removed from the sheet set.
        DeleteSheets(Of FileModel)(DelSheets, False)

        LogService._logger.LogInformation($"SheetTools.DeleteDrawings END")
    End Sub

    ''' <summary>
    ''' ' Given a list of Drawings clone into our TargetSubset
    ''' </summary>
    ''' <param name="fms"></param>
    ''' <param name="destPath"></param>
    Sub PasteDrawings(ByVal fms As List(Of FileModel), ByVal destPath As String)
        LogService._logger.LogInformation($"SheetTools.PasteDrawings START")

        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)

        For Each originalDrawing As FileModel In fms
            Try
                Dim fiSource As New FileInfo(originalDrawing.FilePath)
                If Not fiSource.Exists Then
                    MessageBox.Show("Source file missing. " & fiSource.FullName, "File missing", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Continue For
                End If

                '  Call PasteDrawing here to avoid procedural issues
                ' Paste drawing in the same Category as original with no name change in root path without using CategoryEditor.
                LogService._logger.LogDebug($"PasteDrawings", New Dictionary(Of String, String) From {{"originalDrawing.Name", originalDrawing.Name}, {"originalDrawing.FilePath", originalDrawing.FilePath}, {"destPath", destPath}})
                ' Each drawing keeps its name, with a "(n)" suffix if taken. No sheet set lock is
                ' involved, because only drawings are copied.
                PasteDrawing(originalDrawing, prj, destPath, "")
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox(ex.Message)
                LogService._logger.LogError($"Error in {NameOf(PasteDrawings)}", ex)
            End Try
        Next

        LogService._logger.LogInformation($"SheetTools.PasteDrawings END")
    End Sub

    ''' <summary>
    ''' Copies one project drawing into destPath under the same category, avoiding existing names
    ''' with a "(n)" suffix, and returns the new file model.
    ''' </summary>
    Private Function PasteDrawing(ByVal originalDrawing As FileModel, ByVal prj As Project, ByVal destPath As String, Optional ByVal newName As String = "") As FileModel
        LogService._logger.LogInformation($"SheetTools.PasteDrawing START")

        Dim newDrawing As FileModel = Nothing

        ' path of new file must be created because it is used in prj.CopyFile() as a destPath parameter
        Dim strDrawingName As String
        ' An empty newName keeps the original drawing's name.
        If newName = "" Then
            strDrawingName = originalDrawing.Name
        Else
            strDrawingName = newName
        End If

        ' destPath must end with a backslash: "C:\P\Details\" and "Wall" give
        ' "C:\P\Details\Wall.dwg".
        Dim newFile As New FileInfo(destPath & strDrawingName & ".dwg")

        ' Cannot auto-rename to same name, will error
        If newFile.Exists Then
            Dim iSuffix As Integer = 1
            While True
                ' If the name is taken, "Wall(1).dwg", "Wall(2).dwg" and so on are tried, and the
                ' first free one is used.
                Dim strNewDrawing = newFile.Directory.FullName & "\" & strDrawingName & "(" & iSuffix & ")" & ".dwg"
                If File.Exists(strNewDrawing) = False Then
                    newFile = New FileInfo(strNewDrawing)
                    Exit While
                End If
                iSuffix += 1
            End While
        End If

        Dim pf As ProjectFile = prj.GetFile(originalDrawing.FilePath)
        ' The chosen base name, possibly with a suffix, is used both for the copy and for the
        ' returned FileModel.
        strDrawingName = System.IO.Path.GetFileNameWithoutExtension(newFile.FullName)
        ' Nothing is returned when the project copy fails.
        If prj.CopyFile(pf.Category & "\" & pf.FileName, destPath & strDrawingName, strDrawingName, True) Then
            pf = prj.GetFile(newFile.FullName)
            newDrawing = New FileModel(strDrawingName, pf.Category, newFile.FullName, 0, False)
        End If

        LogService._logger.LogInformation($"SheetTools.PasteDrawing END")

        Return newDrawing
    End Function

    ''' <summary>
    ''' ' Given a list of Drawings (simple AcSmDatabases not Sheet Layouts) support only clone one at a time for now (calling code can easily Loop at the top)
    ''' </summary>
    ''' <param name="fms"></param>
    ''' <param name="lspecFile"></param>
    Sub CloneDrawings(ByVal fms As ObservableCollection(Of FileModel), ByVal lspecFile As String)
        LogService._logger.LogInformation($"SheetTools.CloneDrawings START")

        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path, True)
        For Each originalDrawing As FileModel In fms
            ' get an ObservableCollection of Folders for user to Clone into
            Dim Folders As New ObservableCollection(Of FolderModel)
            ' get a ordered flat List(Of Categrories) to populate the ComboFolder for merge-in destinations, for now, no sub-folders etc just simple merge-in for attachments
            Dim ls As List(Of FolderModel) = SheetTools.GetFolders()
            For Each folder As FolderModel In ls
                ' The root project folder is the entry that has no name.
                If folder.Name Is Nothing Then
                    '  Get Ride of the root Project folder with no name
                Else
                    ' In here i need to filter folders as other than the original originalDrawing.Category otherwise cannot perform copy operation by in different folders...
                    If Not folder.Location.Contains("\" & originalDrawing.Category & "\") Then
                        Continue For
                    End If
                    Folders.Add(folder)
                End If
            Next
            Try
                Dim fiSource As New FileInfo(originalDrawing.FilePath)
                If Not fiSource.Exists Then
                    MessageBox.Show("Source file missing. " & fiSource.FullName, "File missing", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Continue For
                End If

                ' Get all OptSets/OptSels uptop for models to bind
                Dim OptSets As ObservableCollection(Of OptSet) = GarbeRenXml.GetOptSets(lspecFile)
                ' Let's add some virtual 'OptSets' here too, to represent flip, flop, mirror and rotate - if they are not manual sk components with matching OptSel.Name it is safe to do this here and automatically let user work on it without an OptionSet explicitly assigned/used
                For Each virtualOptSet As OptSet In ProjectTools.GetMirrorOptSets()
                    OptSets.Add(virtualOptSet)
                Next

                Dim optsels As ObservableCollection(Of OptSel) = GarbeRenXml.GetOptSels(lspecFile, True)

                Dim v As New Views.CloneDrawing(originalDrawing, Folders, OptSets, optsels, projectManager.CurrentProjectFileName.Path)

                Dim NewDrawing As New FileModel()
                Dim useOriginalFolder As Boolean = True
                Dim useNewSheetViews As Boolean = True
                Dim OriginalDrawingViews As New ObservableCollection(Of DrawingViewModel)
                Dim IsGlobalOptSetChange As Boolean = False
                Dim IsGlobalOptSelChange As Boolean = False
                Dim selOptSel As OptSel = Nothing
                Dim newSelOptSel As OptSel = Nothing

                ' Cancelling the dialog ends the whole loop, and the remaining drawings are not
                ' cloned.
                If Application.ShowModalWindow(v) Then
                    ' No Name change for original operation

                    If v.DrawingSetRoot = False Then
                        useOriginalFolder = False
                    End If
                    OriginalDrawingViews = v.OriginalViews
                    If Not v.SelOptSet Is Nothing Then
                        IsGlobalOptSetChange = True
                        Dim optSetGlobal As OptSet = v.SelOptSet
                    End If

                    If Not v.SelOptSel Is Nothing Then
                        IsGlobalOptSelChange = True
                        selOptSel = v.SelOptSel
                        newSelOptSel = v.NewSelOptSel
                    End If

                Else
                    Exit For
                End If
                Dim FolderPath As String
                ' destination of a clone with the original name
                If useOriginalFolder = False AndAlso Not v.SelFolder Is Nothing Then
                    ' Folder Locations from GetFolders always end with a backslash, as
                    ' PasteDrawing requires. The default below is built from the project Location,
                    ' which GetFolders also treats as ending in one.
                    FolderPath = v.SelFolder.Location
                Else
                    FolderPath = projectManager.CurrentProjectFileName.Location & originalDrawing.Category & "\"
                End If

                LogService._logger.LogDebug($"CloneDrawings", New Dictionary(Of String, String) From {{"originalDrawing.Name", originalDrawing.Name}, {"originalDrawing.FilePath", originalDrawing.FilePath}, {"destPath", FolderPath}, {"NewDrawing.Name", NewDrawing.Name}})

                ' An empty name from the dialog keeps the original name, with a "(n)" suffix if
                ' taken.
                NewDrawing = PasteDrawing(originalDrawing, prj, FolderPath, v.NewDrawing.Name)

                ' When the copy fails, no option set or view changes run.
                If Not NewDrawing Is Nothing Then
                    If OriginalDrawingViews.Count > 0 Then
                        For Each Vw As DrawingViewModel In OriginalDrawingViews
                            Dim findOptSet As New List(Of OptSet)
                            Dim replaceOptset As New List(Of OptSet)
                            findOptSet.Add(Vw.OriginalOptSet)

                            ' With no new option set, the code is replaced by itself, so only the
                            ' view name changes.
                            If Not Vw.NewOptSet Is Nothing Then
                                replaceOptset.Add(Vw.NewOptSet)
                            Else
                                replaceOptset.Add(Vw.OriginalOptSet)
                            End If

                            Dim findViewName As String = Vw.SourceViewName

                            ' same functionality for rename within the sheet view
                            If Vw.Views.Count = 1 AndAlso Vw.Views(0) = "" Then
                                Continue For
                            End If

                            Dim replaceViewName As String
                            ' With no new view name, only the option set code changes.
                            If Not Vw.NewSourceViewName Is Nothing Then
                                replaceViewName = Vw.NewSourceViewName
                            Else
                                replaceViewName = Vw.SourceViewName
                            End If
                            FindReplaceDrawingOptSet(findOptSet, replaceOptset, New List(Of FileModel)({NewDrawing}), findViewName, replaceViewName)
                        Next
                    End If

                    If IsGlobalOptSetChange Then

                    End If

                    If IsGlobalOptSelChange Then
                        Dim findOptSet As New List(Of OptSet)
                        Dim replaceOptSet As New List(Of OptSet)
                        Dim newDrawings As New List(Of FileModel)
                        Dim doc As XDocument = XDocument.Load(lspecFile)

                        Dim dwgFile As ProjectFile = prj.GetFile(NewDrawing.FilePath)
                        Dim lstSolveItems As New List(Of SolveItem)
                        ProjectTools.GetNestedSolveItems(doc, prj, dwgFile, lstSolveItems, False)
                        NewDrawing.SolveItems = New ObservableCollection(Of SolveItem)(lstSolveItems)

                        ' The two lists come back paired by index. FindReplaceSheetOptSet is then
                        ' called with isSheet left True, so it takes the sheet set lock even for a
                        ' plain drawing.
                        FindReplaceOptSel(selOptSel, newSelOptSel, lspecFile, NewDrawing, findOptSet, replaceOptSet)
                        newDrawings.Add(NewDrawing)
                        'stays for drawing only for the case
                        FindReplaceSheetOptSet(Of FileModel)(findOptSet, replaceOptSet, newDrawings)
                    End If
                Else
                End If

                If NewDrawing IsNot Nothing AndAlso Not String.IsNullOrEmpty(v.tbFind.Text) Then
                    Dim lshts As New List(Of FileModel)(New FileModel() {NewDrawing})
                    FindReplaceSheetText(Of FileModel)(v.tbFind.Text, v.tbReplace.Text, lshts, False)
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox(ex.Message)
                LogService._logger.LogError($"Error in {NameOf(CloneDrawings)}", ex)
            End Try
        Next

        LogService._logger.LogInformation($"SheetTools.CloneDrawings END")
    End Sub

    ''' <summary>
    ''' ' Return a flat List of strings for all Folders in the APJ with implied sort order by specifying FullName and using a List instead of ObservableCollection (unsorted)
    ''' </summary>
    ''' <returns></returns>
    Function GetFolders() As List(Of FolderModel)
        LogService._logger.LogInformation($"SheetTools.GetFolders START")

        Dim Folders As New List(Of FolderModel)

        ' An empty list is returned when there is no current project or when garberen.xml is
        ' missing.
        If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            Dim mgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
            Dim prj = mgr.OpenProject(OpenMode.ForRead, mgr.CurrentProjectFileName.Path, True)

            Dim ProjectFolder As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim GarbeRenXmlFile As String = ProjectFolder.DirectoryName & "\garberen.xml"

            If File.Exists(GarbeRenXmlFile) Then
                Dim fm As FolderModel = ProjectTools.GetProjectFiles(GarbeRenXmlFile, ProjectFolder.FullName, False, False, Nothing)
                If Not fm Is Nothing Then
                    Dim prjFolder As String = mgr.CurrentProjectFileName.Location
                    ' The project Location loses its trailing backslash, so "C:\P\" becomes
                    ' "C:\P". RecursiveGetFolders adds the root's empty name and a backslash back,
                    ' giving "C:\P\".
                    fm.Location = Left(prjFolder, Len(prjFolder) - 1)
                    '  Pass Folders by Ref into Recursive method and use it as a flat List to be built up alongwith our initial top level Folders
                    RecursiveGetFolders(prj, Folders, fm)
                End If
            End If

            mgr.CloseProject(prj, False)
        End If

        LogService._logger.LogInformation($"SheetTools.GetFolders END")
        Return Folders
    End Function


    Private Sub RecursiveGetFolders(ByVal prj As Project, ByRef Folders As List(Of FolderModel), ByVal folder As FolderModel)
        LogService._logger.LogInformation($"SheetTools.RecursiveGetFolders START")

        ' Each folder's Location becomes its parent's Location plus its own name and a backslash.
        ' The root gives "C:\P\" and a child "Sheets" gives "C:\P\Sheets\". Folders are added
        ' parent first, depth first.
        folder.Location += folder.Name & "\"
        Folders.Add(folder)
        If folder.Folders.Count = 0 Then
        Else
            For Each parentFolder As FolderModel In folder.Folders
                ' The child's Location is overwritten before recursing, so each path depends only
                ' on the names of its ancestors.
                parentFolder.Location = folder.Location
                RecursiveGetFolders(prj, Folders, parentFolder)
            Next
        End If

        LogService._logger.LogInformation($"SheetTools.RecursiveGetFolders END")
    End Sub

    ''' <summary>
    ''' ' Meant for sheet layouts only, it will recursively cycle through Xrefs in the sheet file matching up OptSets from the XML and the Source,Solved files themselves
    ''' </summary>
    ''' <param name="OriginalDrawing"></param>
    ''' <returns></returns>
    Function GetDrawingSolveItems(ByVal OriginalDrawing As FileModel, ByVal Recursive As Boolean) As List(Of SolveItem)
        LogService._logger.LogInformation($"SheetTools.GetDrawingSolveItems START")

        Dim Results As New List(Of SolveItem)

        Dim prj As Project = ProjectTools.GetActiveProject()
        ' An empty list is returned when there is no active project.
        If prj Is Nothing Then Return Results

        Dim ProjectFolder As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim GarbeRenXmlFile As String = ProjectFolder.DirectoryName & "\garberen.xml"
        ' XDocument.Load throws when garberen.xml is missing.
        Dim doc As XDocument = XDocument.Load(GarbeRenXmlFile)
        Dim projSettings As ProjectSettings = GarbeRenXml.GetProjectSettings(GarbeRenXmlFile)

        '  Get the Layout.ToDwgName for the AcSmSheet
        Dim pf As ProjectFile = prj.GetFile(OriginalDrawing.FilePath)
        ProjectTools.GetNestedSolveItems(doc, prj, pf, Results, False)
        ProjectBaseServices.Service.ProjectManager.CloseProject(prj, False)

        LogService._logger.LogInformation($"SheetTools.GetDrawingSolveItems END")

        Return Results
    End Function

End Module
