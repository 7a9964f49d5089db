' Deletes an option group or option selection from the lspec file, then cleans up whatever
' referred to it. DelOpt dispatches on the object's type. Each path first asks EditOptionTools to
' delete, and only if that succeeds asks whether to purge whole option sets and packages or merely
' edit them. It then offers a project-wide find/replace of option rules and finally refreshes
' psGarbeRen. Every helper reads the shared lspecFile, which must be set before DelOpt is called.
Imports GarbeRen.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Logging
Imports GarbeRen.Acad.Common.Tools.DwgTools
Imports GarbeRen.Common.Constants
Imports System.IO
Imports System.Windows
Imports GarbeRen.Acad.Common.Tools
Imports Autodesk.Aec.Project

Public Class ucEditOptionsViewModel

    ''' <summary>
    ''' Path of the lspec file used by every helper. Because it is Shared, one value serves all
    ''' callers.
    ''' </summary>
    Public Shared Property lspecFile As String

    Private Shared Sub HandleOptGroupDeletion(og As OptGroup)
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(HandleOptGroupDeletion)}", Nothing)
        ' If the delete reports failure, nothing else runs. Linked selections are left out of
        ' qOptSels and so are never purged, edited or replaced. With no unlinked selections,
        ' AndAlso skips the prompt, and the Else branch runs HandleOptGroupPurgeNo over an empty
        ' list, which does nothing. Find/replace is skipped too. For example, a group whose three
        ' selections are all linked is only deleted and refreshed.
        If EditOptionTools.DelOptGroup(og, lspecFile) Then
            '1. Select Opt Sels that are NOT linked
            Dim qOptSels = (From os In og.OptSels
                            Where os.IsLinked = False).ToList
            '2. Is qOptSels > 0? Ask user (global change), display msg box
            If qOptSels.Count > 0 AndAlso MessageBox.Show("Purge Option Sets, Option Packages and Project Files that contain Option Selections from  the '" & og.Name & "' Option Group?" & vbCrLf & vbCrLf &
                                        "Warning: " & vbCrLf & vbCrLf &
                                        "By selecting 'Yes', GarbeRen will remove any option set/option package that contain Option Selections from the '" & og.Name & "' Option Group." & vbCrLf & vbCrLf &
                                        "By selecting 'No', GarbeRen will remove options contained within the '" & og.Name & "' Option Group from the option sets/packages but will preserve the option set/package.", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                '3. Loop thru qOptSels and purge Opt sets, Opt Packages, and Project Files
                HandleOptGroupPurgeYes(qOptSels)
            Else
                ' A No answer edits the containing sets and packages instead of removing them.
                HandleOptGroupPurgeNo(qOptSels)
            End If
            '4. batch find & Replace call if necessary
            If qOptSels.Count > 0 Then HandleBatchFindAndReplace(qOptSels)

            ' The refresh comes after every file change so the display reflects them all.
            psGarbeRen.RefreshAll()
        End If
    End Sub

    ''' <summary>
    ''' With an open project, each selection's containing option sets are purged together with the
    ''' project file path, and its packages are purged too. With no project open, the sets and
    ''' packages go through the Edit helpers instead, so nothing is purged.
    ''' </summary>
    Private Shared Sub HandleOptGroupPurgeYes(qOptSels As List(Of OptSel))
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(HandleOptGroupPurgeYes)}", Nothing)
        If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            ' FileInfo turns the project manager's path into the full path that PurgeOptionSets
            ' receives.
            Dim projectFileInfo = New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            For Each os As OptSel In qOptSels
                ProjectTools.PurgeOptionSets(lspecFile, projectFileInfo.FullName, GarbeRenXml.GetOptSetsContaining(lspecFile, os))
                ProjectTools.PurgeOptionPackages(lspecFile, GarbeRenXml.GetOptPackagesContaining(lspecFile, os))
            Next
        Else
            'make edits to any optPackages and OptSets that contain the items in qOptSels
            For Each os As OptSel In qOptSels
                EditOptPackagesIfExists(lspecFile, os)
                EditOptSetsIfExists(lspecFile, os)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The parameter shadows the shared lspecFile. A Nothing lookup result is skipped, and each
    ''' package found is passed in both argument positions of EditOptPackage.
    ''' </summary>
    Private Shared Sub EditOptPackagesIfExists(lspecFile As String, os As OptSel)
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(EditOptPackagesIfExists)}", Nothing)
        Dim listOP = GarbeRenXml.GetOptPackagesContaining(lspecFile, os)
        If listOP IsNot Nothing Then
            For Each op In listOP
                GarbeRenXml.EditOptPackage(lspecFile, op, op)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as EditOptPackagesIfExists, applied to option sets.
    ''' </summary>
    Private Shared Sub EditOptSetsIfExists(lspecFile As String, os As OptSel)
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(EditOptSetsIfExists)}", Nothing)
        Dim listOS = GarbeRenXml.GetOptSetsContaining(lspecFile, os)
        If listOS IsNot Nothing Then
            For Each o In listOS
                GarbeRenXml.EditOptSet(lspecFile, o, o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the same edit pass as the two IfExists helpers for each selection. The package lookup
    ''' is made twice, once for the Nothing test and once for the loop.
    ''' </summary>
    Private Shared Sub HandleOptGroupPurgeNo(qOptSels As List(Of OptSel))
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(HandleOptGroupPurgeNo)}", Nothing)
        For Each os As OptSel In qOptSels
            If GarbeRenXml.GetOptPackagesContaining(lspecFile, os) IsNot Nothing Then
                For Each op In GarbeRenXml.GetOptPackagesContaining(lspecFile, os)
                    GarbeRenXml.EditOptPackage(lspecFile, op, op)
                Next
            End If
            For Each o In GarbeRenXml.GetOptSetsContaining(lspecFile, os)
                GarbeRenXml.EditOptSet(lspecFile, o, o)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs only if the user confirms. The codes of all unlinked selections are passed as a list,
    ''' so selections coded A and B give {A, B}, with empty strings in the two string positions.
    ''' </summary>
    Private Shared Sub HandleBatchFindAndReplace(qOptSels As List(Of OptSel))
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(HandleBatchFindAndReplace)}", Nothing)
        If MessageBox.Show("Execute Find/Replace option rule in project?", "Option Code Changed", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Dim replacements = (From item In qOptSels Select item.Code).ToList()
            DwgTools.BatchFindAndReplaceOptionRule(True, "", "", replacements)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors HandleOptGroupDeletion for a single selection, but has no linked check. The prompt
    ''' always appears after a successful delete, and the find/replace offer follows either answer.
    ''' </summary>
    Private Shared Sub HandleOptSelDeletion(os As OptSel)
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(HandleOptSelDeletion)}", Nothing)
        If EditOptionTools.DelOptSel(os, lspecFile) Then
            If MessageBox.Show("Delete Option Sets/Packages that contain the '" & os.Name & "' Option Selection?" & vbCrLf & vbCrLf &
                                       "Warning:" & vbCrLf & vbCrLf &
                                       "By selecting 'Yes', GarbeRen will remove any option set/option package associated with the '" & os.Name & "' option selection." & vbCrLf & vbCrLf &
                                       "By selecting 'No', GarbeRen will remove the '" & os.Name & "' option selection from within any associated option sets/packages but will preserve the option set/package.", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' On Yes, sets and packages are purged only when a project is open. With none
                ' open, this branch changes nothing.
                If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                    Dim projectFileInfo = New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                    ProjectTools.PurgeOptionSets(lspecFile, projectFileInfo.FullName, GarbeRenXml.GetOptSetsContaining(lspecFile, os))
                    ProjectTools.PurgeOptionPackages(lspecFile, GarbeRenXml.GetOptPackagesContaining(lspecFile, os))
                End If
            Else
                HandleOptSelPurgeNo(os)
            End If
            HandleOptSelBatchFindAndReplace(os)
            psGarbeRen.RefreshAll()
        End If
    End Sub

    ''' <summary>
    ''' Edit pass for one selection. Nothing results from either lookup are skipped.
    ''' </summary>
    Private Shared Sub HandleOptSelPurgeNo(os As OptSel)
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(HandleOptSelPurgeNo)}", Nothing)
        Dim optPackages = GarbeRenXml.GetOptPackagesContaining(lspecFile, os)
        If optPackages IsNot Nothing Then
            For Each op In optPackages
                GarbeRenXml.EditOptPackage(lspecFile, op, op)
            Next
        End If

        Dim optSets = GarbeRenXml.GetOptSetsContaining(lspecFile, os)
        If optSets IsNot Nothing Then
            For Each o In optSets
                GarbeRenXml.EditOptSet(lspecFile, o, o)
            Next
        End If
    End Sub

    Private Shared Sub HandleOptSelBatchFindAndReplace(os As OptSel)
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(HandleOptSelBatchFindAndReplace)}", Nothing)
        If MessageBox.Show("Execute Find/Replace option rule in project?", "Option Code Changed", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ' Passes the single code in the first string position and Nothing for the list, unlike
            ' the group path.
            DwgTools.BatchFindAndReplaceOptionRule(True, os.Code, "", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Any other type, including Nothing, falls through with no action. The Object argument reaches
    ''' the typed parameters by implicit conversion, which holds because the TypeOf test has just
    ''' passed.
    ''' </summary>
    Public Shared Sub DelOpt(obj As Object)
        LogService._logger.LogDebug($"{NameOf(ucEditOptionsViewModel)}.{NameOf(DelOpt)}", Nothing)
        If TypeOf obj Is OptGroup Then
            HandleOptGroupDeletion(obj)
        ElseIf TypeOf obj Is OptSel Then
            HandleOptSelDeletion(obj)
        End If
    End Sub

End Class
