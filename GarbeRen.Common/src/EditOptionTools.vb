' Runs the modal dialogs that add, edit, copy, delete and import option groups, option selections,
' option package groups, option packages and option sets kept in an XML file whose path is passed
' in as lspecfile. Each add, edit and copy routine builds a dialog window, gives it the file path,
' an "original" model and a working "temp" model, and shows it modally. Only when ShowDialog
' returns True is the temp model passed to the matching GarbeRenXml routine to be written. The
' edit functions return the written copy on acceptance and otherwise their own argument, so
' callers can replace their item with the result. Exceptions in these routines are shown with
' MsgBox rather than rethrown, while the two import routines catch nothing.
Imports System.Windows

Public Module EditOptionTools
    ''' <summary>
    ''' Both the original and the working group start as fresh empty OptGroup objects, so the dialog
    ''' opens blank. What the dialog fills into tmpOptGroup is what gets written.
    ''' </summary>
    Public Sub AddOptGroup(lspecfile As String, Optional isRevit As Boolean = False)
        Try
            Dim eog As New Views.EditOptGroup(isRevit)
            eog.lspecFile = lspecfile
            eog.OriginalOptGroup = New Models.OptGroup(isRevit)
            eog.tmpOptGroup = New Models.OptGroup(isRevit)

            ' ShowDialog returns a nullable Boolean, and the If treats both False and Nothing as
            ' not accepted, so a cancelled dialog writes nothing.
            If eog.ShowDialog() Then
                Call GarbeRenXml.AddOptGroup(lspecfile, eog.tmpOptGroup)
            End If

            ' Clears the window's binding source once the dialog has closed. On an exception this
            ' step is skipped, because it sits inside the Try.
            eog.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' og is optional. When given, it is mapped through GetOptGroupFromList against the group list
    ''' just read from the file, and the result becomes the new selection's group. When og is
    ''' Nothing, the new selection starts with whatever group the OptSel constructor gives.
    ''' </summary>
    Public Sub AddOptSel(og As Models.OptGroup, lspecfile As String, Optional isRevit As Boolean = False)
        Try
            Dim eos As New Views.EditOptSel(isRevit)
            eos.lspecFile = lspecfile
            eos.OriginalOptSel = New Models.OptSel(isRevit)
            eos.isRevit = isRevit
            eos.tmpOptSel = New Models.OptSel(isRevit)
            eos.OptGroups = GarbeRenXml.GetOptGroups(lspecfile)
            If og IsNot Nothing Then
                eos.tmpOptSel.OptGroup = og.GetOptGroupFromList(eos.OptGroups.ToList())
            End If

            If eos.ShowDialog() Then
                Call GarbeRenXml.AddOptSel(lspecfile, eos.tmpOptSel)
            End If

            eos.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a detached copy of og for the dialog to edit, so that cancelling leaves og's fields
    ''' untouched. Returns og itself on cancel or error, or the edited copy after it has been
    ''' written.
    ''' </summary>
    Public Function EditOptGroup(og As Models.OptGroup, lspecfile As String, Optional isRevit As Boolean = False) As Models.OptGroup
        Dim tmpOG As Models.OptGroup = og
        Try
            Dim eog As New Views.EditOptGroup(isRevit)
            eog.lspecFile = lspecfile

            Dim ogs As ObjectModel.ObservableCollection(Of Models.OptGroup) = GarbeRenXml.GetOptGroups(lspecfile)
            ' This change is made on the caller's object before the dialog opens, so a Nothing
            ' Prefix stays as "" even if the user cancels.
            If og.Prefix Is Nothing Then
                og.Prefix = ""
            End If
            eog.OriginalOptGroup = og
            ' Code is not a constructor argument, so it is copied separately just below.
            Dim tmpOG2 As New Models.OptGroup(og.Sort, og.Name, og.Rule, og.MultiSel, og.RequireSel, og.DefaultSel, isRevit)
            tmpOG2.Code = og.Code
            ' Prefix, Elevations and FloorsFoundations are carried over only in Revit mode.
            ' Otherwise the copy keeps the constructor's values for them.
            If isRevit Then
                tmpOG2.Prefix = og.Prefix
                tmpOG2.Elevations = og.Elevations
                tmpOG2.FloorsFoundations = og.FloorsFoundations
            End If
            'avoid passing the original option group's option sels as a reference. Otherwise it messes with the original list.
            tmpOG2.OptSels = New ObjectModel.ObservableCollection(Of Models.OptSel)
            ' Only selections with IsLinked False go into the copy's new collection. Because the
            ' collection is new, adding or removing entries in the dialog does not change
            ' og.OptSels.
            For Each tmpOS As Models.OptSel In og.OptSels
                If tmpOS.IsLinked = False Then
                    tmpOG2.OptSels.Add(tmpOS)
                End If
            Next

            eog.tmpOptGroup = tmpOG2

            If eog.ShowDialog() Then
                ' The XML routine is given both the unchanged original and the edited copy.
                Call GarbeRenXml.EditOptGroup(lspecfile, og, tmpOG2)
                tmpOG = tmpOG2
            End If

            eog.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' For example, if the user cancels, tmpOG still holds og and the caller gets back the same
        ' object it passed in.
        Return tmpOG
    End Function

    ''' <summary>
    ''' Works the same way as EditOptGroup, but for one selection. If os.OptGroup is Nothing, the
    ''' lookup below throws, the message is shown, and os is returned unchanged.
    ''' </summary>
    Public Function EditOptSel(os As Models.OptSel, lspecfile As String, Optional isRevit As Boolean = False) As Models.OptSel
        'create temp option so if replies with no, original option sel isn't updated.
        Dim tmpOS As Models.OptSel = os
        Try
            Dim eos As New Views.EditOptSel(isRevit)
            eos.lspecFile = lspecfile
            eos.OptGroups = GarbeRenXml.GetOptGroups(lspecfile)
            ' Normalizes a Nothing Number on the caller's object, whether or not the edit is
            ' accepted.
            If os.Number Is Nothing Then
                os.Number = ""
            End If

            eos.OriginalOptSel = os
            ' The selection's group is replaced by the matching entry from the freshly loaded
            ' list, so the copy refers to a group from the same list the dialog shows.
            Dim og As Models.OptGroup = os.OptGroup.GetOptGroupFromList(eos.OptGroups.ToList())
            Dim tmpOS2 As New Models.OptSel(os.Code, os.Name, os.Rule, os.Abbr, os.IsDefault, og, isRevit)
            ' IncludeAllOptSets and, in Revit mode, Number are not constructor arguments here, so
            ' they are copied after construction.
            tmpOS2.IncludeAllOptSets = os.IncludeAllOptSets
            If isRevit Then tmpOS2.Number = os.Number
            eos.tmpOptSel = tmpOS2

            If eos.ShowDialog Then
                Call GarbeRenXml.EditOptSel(lspecfile, os, tmpOS2)
                tmpOS = tmpOS2
            End If

            eos.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return tmpOS
    End Function

    ''' <summary>
    ''' Opens the dialog prefilled with og's values but with a blank OriginalOptGroup, and on
    ''' acceptance writes the result through AddOptGroup, so a new group is added beside og.
    ''' RequireSel is forced to False and DefaultSel to Nothing. Prefix, Elevations and
    ''' FloorsFoundations are passed whatever isRevit is. og's selections are not copied.
    ''' </summary>
    Public Sub CopyOptGroup(og As Models.OptGroup, lspecfile As String, Optional isRevit As Boolean = False)
        Try
            Dim eog As New Views.EditOptGroup(isRevit)
            eog.lspecFile = lspecfile
            Dim ogs As ObjectModel.ObservableCollection(Of Models.OptGroup) = GarbeRenXml.GetOptGroups(lspecfile)
            eog.OriginalOptGroup = New Models.OptGroup(isRevit)
            Dim tmpOG As New Models.OptGroup(og.Sort, og.Name, og.Rule, og.MultiSel, False, Nothing, isRevit, og.Prefix, og.Elevations, og.FloorsFoundations)
            tmpOG.Code = og.Code
            eog.tmpOptGroup = tmpOG

            If eog.ShowDialog Then
                Call GarbeRenXml.AddOptGroup(lspecfile, tmpOG)
            End If

            eog.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prefills a new selection from os with IsDefault forced to False and its group resolved
    ''' against the file's group list, then adds it as a new entry when accepted.
    ''' </summary>
    Public Sub CopyOptSel(os As Models.OptSel, lspecfile As String, Optional isRevit As Boolean = False)
        Try
            Dim eos As New Views.EditOptSel(isRevit)
            eos.lspecFile = lspecfile
            eos.OptGroups = GarbeRenXml.GetOptGroups(lspecfile)
            eos.OriginalOptSel = New Models.OptSel(isRevit)
            Dim og As Models.OptGroup = os.OptGroup.GetOptGroupFromList(eos.OptGroups.ToList())
            Dim tmpOS As New Models.OptSel(os.Code, os.Name, os.Rule, os.Abbr, False, og, isRevit, os.Number)
            eos.tmpOptSel = tmpOS

            If eos.ShowDialog Then
                Call GarbeRenXml.AddOptSel(lspecfile, tmpOS)
            End If

            eos.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the user answers Yes and GarbeRenXml.DelOptGroup returns without
    ''' throwing.
    ''' </summary>
    Public Function DelOptGroup(og As Models.OptGroup, lspecfile As String) As Boolean
        Dim res As Boolean
        If MessageBox.Show("Delete Option Group?" & vbCrLf & vbCrLf & _
                            "Note: This will also delete all options within the option group.", "", MessageBoxButton.YesNo, MessageBoxImage.Question) _
                = MessageBoxResult.Yes Then
            Try
                Call GarbeRenXml.DelOptGroup(lspecfile, og)
                res = True
            Catch ex As Exception
                MsgBox(ex.Message)
                ' A failed delete jumps to the label in the Else branch, so it ends with res False
                ' just like a No answer.
                GoTo r1
            End Try
        Else
r1:
            res = False
        End If

        Return res
    End Function

    Public Function DelOptSel(os As Models.OptSel, lspecfile As String) As Boolean
        Dim res As Boolean
        If MessageBox.Show("Delete Option?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Try
                Call GarbeRenXml.DelOptSel(lspecfile, os)
                res = True
            Catch ex As Exception
                MsgBox(ex.Message)
                GoTo r1
            End Try
        Else
r1:
            res = False
        End If

        Return res
    End Function

    ''' <summary>
    ''' Same flow as AddOptGroup for package groups, with no Revit variant.
    ''' </summary>
    Public Sub AddOptPackageGroup(lspecfile As String)
        Try
            Dim eopg As New Views.EditOptPackageGroup
            eopg.lspecFile = lspecfile
            eopg.OriginalOptPackageGroup = New Models.OptPackageGroup
            eopg.tmpOptPackageGroup = New Models.OptPackageGroup

            If eopg.ShowDialog() Then
                Call GarbeRenXml.AddOptPackageGroup(lspecfile, eopg.tmpOptPackageGroup)
            End If

            eopg.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The dialog gets the file's option groups and package groups. A given opg is mapped through
    ''' GetOptPackageGroupFromList onto the loaded package-group list before it is preselected on
    ''' the new package.
    ''' </summary>
    Public Sub AddOptPackage(opg As Models.OptPackageGroup, lspecfile As String)
        Try
            Dim eop As New Views.EditOptPackage
            eop.lspecFile = lspecfile
            eop.OptGroups = GarbeRenXml.GetOptGroups(lspecfile, Nothing, , True)
            eop.OriginalOptPackage = New Models.OptPackage
            eop.tmpOptPackage = New Models.OptPackage
            eop.OptPackageGroups = GarbeRenXml.GetOptPackageGroups(lspecfile)
            If opg IsNot Nothing Then
                eop.tmpOptPackage.OptPackageGroup _
                = opg.GetOptPackageGroupFromList(eop.OptPackageGroups.ToList())
            End If

            If eop.ShowDialog() Then
                Call GarbeRenXml.AddOptPackage(lspecfile, eop.tmpOptPackage)
            End If

            eop.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies opg's fields and its packages into a new group for the dialog. Returns opg on cancel
    ''' or error, or the copy after it has been written.
    ''' </summary>
    Public Function EditOptPackageGroup(opg As Models.OptPackageGroup, lspecfile As String) As Models.OptPackageGroup
        Dim tmpOPG As Models.OptPackageGroup = opg
        Try
            Dim eopg As New Views.EditOptPackageGroup
            eopg.lspecFile = lspecfile
            eopg.OriginalOptPackageGroup = opg
            Dim tmpOPG2 As New Models.OptPackageGroup(opg.Sort, opg.Name, opg.MultiSel, opg.RequireSel, opg.Color, opg.DefaultPackage)
            'avoid passing the original option group's option sels as a reference. Otherwise it messes with the original list.
            For Each tmpOP As Models.OptPackage In opg.OptPackages
                ' The packages are added to the copy's own OptPackages collection, so list changes
                ' in the dialog do not reach opg.OptPackages.
                tmpOPG2.OptPackages.Add(tmpOP)
            Next

            eopg.tmpOptPackageGroup = tmpOPG2
            'disable one of the pre-defined colors if selected by option package group
            If eopg.tmpOptPackageGroup.Color IsNot Nothing Then
                eopg.EnableColor = True
                ' Looks for a predefined color whose brush prints the same as the group's brush,
                ' for example two brushes that both print "#FFFF0000". That entry then replaces
                ' the copy's Color, so the selected color is the same object held in the dialog's
                ' Colors list.
                Dim tmp_scbms = From tmp_scbm In eopg.Colors _
                    Where tmp_scbm.SolidColorBrush.ToString = eopg.tmpOptPackageGroup.Color.SolidColorBrush.ToString
                ' With no match, the copy keeps the Color object it took from opg.
                If tmp_scbms.Count > 0 Then eopg.tmpOptPackageGroup.Color = tmp_scbms(0)
            End If

            If eopg.ShowDialog() Then
                Call GarbeRenXml.EditOptPackageGroup(lspecfile, opg, tmpOPG2)
                tmpOPG = tmpOPG2
            End If

            eopg.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return tmpOPG
    End Function

    ''' <summary>
    ''' Builds a new package from op's name, color and default flag, with its package group resolved
    ''' against the file's list. op's current selections are passed to GetOptGroups together with
    ''' the file path rather than copied into tmpOP2.
    ''' </summary>
    Public Function EditOptPackage(op As Models.OptPackage, lspecfile As String) As Models.OptPackage
        'create temp option so if replies with no, original option sel isn't updated.
        Dim tmpOP As Models.OptPackage = op
        Try
            Dim eop As New Views.EditOptPackage
            eop.lspecFile = lspecfile
            eop.OptGroups = GarbeRenXml.GetOptGroups(lspecfile, op.OptSels.ToList, , True)
            eop.OptPackageGroups = GarbeRenXml.GetOptPackageGroups(lspecfile)

            eop.OriginalOptPackage = op
            Dim opg As Models.OptPackageGroup _
                = op.OptPackageGroup.GetOptPackageGroupFromList(eop.OptPackageGroups.ToList)
            Dim tmpOP2 As New Models.OptPackage(op.Name, op.Color, op.IsDefault, opg)
            eop.tmpOptPackage = tmpOP2
            'disable one of the pre-defined colors if selected by option package
            If eop.tmpOptPackage.Color IsNot Nothing Then
                eop.EnableColor = True
                Dim tmp_scbms = From tmp_scbm In eop.Colors _
                    Where tmp_scbm.SolidColorBrush.ToString = eop.tmpOptPackage.Color.SolidColorBrush.ToString
                ' Only the working copy's Color is swapped for the list entry; op.Color is left as
                ' it was.
                If tmp_scbms.Count > 0 Then eop.tmpOptPackage.Color = tmp_scbms(0)
            End If

            If eop.ShowDialog Then
                Call GarbeRenXml.EditOptPackage(lspecfile, op, tmpOP2)
                ' The caller receives tmpOP2 only after the XML edit call has returned without
                ' throwing.
                tmpOP = tmpOP2
            End If

            eop.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return tmpOP
    End Function

    ''' <summary>
    ''' Creates an unsaved package group from og with RequireSel forced to False and DefaultPackage
    ''' Nothing, and adds it as a new group if accepted. og's packages are not copied into it.
    ''' </summary>
    Public Sub CopyOptPackageGroup(og As Models.OptPackageGroup, lspecfile As String)
        Try
            Dim eopg As New Views.EditOptPackageGroup
            eopg.lspecFile = lspecfile
            eopg.OriginalOptPackageGroup = New Models.OptPackageGroup
            Dim tmpOPG As New Models.OptPackageGroup(og.Sort, og.Name, og.MultiSel, False, og.Color, Nothing)
            eopg.tmpOptPackageGroup = tmpOPG

            If eopg.ShowDialog Then
                Call GarbeRenXml.AddOptPackageGroup(lspecfile, tmpOPG)
            End If

            eopg.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prefills a new package from op with IsDefault False and its group resolved against the
    ''' file's list. The color is matched to a predefined entry, and each of op's selections is
    ''' added to the new package's own collection before it is added to the file.
    ''' </summary>
    Public Sub CopyOptPackage(op As Models.OptPackage, lspecfile As String)
        Try
            Dim eop As New Views.EditOptPackage
            eop.lspecFile = lspecfile
            eop.OptGroups = GarbeRenXml.GetOptGroups(lspecfile, op.OptSels.ToList, , True)
            eop.OptPackageGroups = GarbeRenXml.GetOptPackageGroups(lspecfile)
            eop.OriginalOptPackage = New Models.OptPackage

            Dim opg As Models.OptPackageGroup _
                = op.OptPackageGroup.GetOptPackageGroupFromList(eop.OptPackageGroups.ToList)
            Dim tmpOP As New Models.OptPackage(op.Name, op.Color, False, opg)
            If tmpOP.Color IsNot Nothing Then
                eop.EnableColor = True
                Dim tmp_scbms = From tmp_scbm In eop.Colors _
                    Where tmp_scbm.SolidColorBrush.ToString = tmpOP.Color.SolidColorBrush.ToString
                If tmp_scbms.Count > 0 Then tmpOP.Color = tmp_scbms(0)
            End If
            For Each tmpOS As Models.OptSel In op.OptSels
                tmpOP.OptSels.Add(tmpOS)
            Next
            eop.tmpOptPackage = tmpOP

            If eop.ShowDialog Then
                Call GarbeRenXml.AddOptPackage(lspecfile, tmpOP)
            End If

            eop.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same confirm-then-delete flow as DelOptGroup: True only on Yes plus a delete that does not
    ''' throw.
    ''' </summary>
    Public Function DelOptPackageGroup(opg As Models.OptPackageGroup, lspecfile As String) As Boolean
        Dim res As Boolean
        If MessageBox.Show("Delete Option Package Group?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Try
                Call GarbeRenXml.DelOptPackageGroup(lspecfile, opg)
                res = True
            Catch ex As Exception
                MsgBox(ex.Message)
                GoTo r1
            End Try
        Else
r1:
            res = False
        End If

        Return res
    End Function

    ''' <summary>
    ''' Same confirm-then-delete flow for a single package.
    ''' </summary>
    Public Function DelOptPackage(op As Models.OptPackage, lspecfile As String) As Boolean
        Dim res As Boolean
        If MessageBox.Show("Delete Option Package?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Try
                Call GarbeRenXml.DelOptPackage(lspecfile, op)
                res = True
            Catch ex As Exception
                MsgBox(ex.Message)
                GoTo r1
            End Try
        Else
r1:
            res = False
        End If

        Return res
    End Function

    ''' <summary>
    ''' Lets the user pick an XML file, lists its groups and selections, and marks the ones already
    ''' present in the OptGroups argument as disabled. On acceptance it copies the checked items
    ''' into lspecfile, adding only what GetOptGroup and GetOptSel do not already find there.
    ''' </summary>
    Public Sub ImportOpt(OptGroups As List(Of Models.OptGroup), lspecfile As String)
        Dim openImp As New Forms.OpenFileDialog
        openImp.Title = "Import Options"
        openImp.Filter = "XML|*.xml|All files (*.*)|*.*"
        If openImp.ShowDialog = Forms.DialogResult.OK Then
            Dim impOpt As New Views.ImportOptions
            impOpt.lspecFile = openImp.FileName
            impOpt.OptGroups = GarbeRenXml.GetOptGroups(impOpt.lspecFile)
            'disable any level or option imports that are already in the level
            For Each tmpOG As Models.OptGroup In impOpt.OptGroups
                'disable level if its already in the schedule
                Dim tmpOG2 = From tmpOG3 In OptGroups _
                                Where tmpOG3.Name = tmpOG.Name
                ' A group counts as present when any group in the caller's list has the same Name.
                If tmpOG2.Count > 0 Then tmpOG.IsEnabled = False
                'disable option imports if already in the schedule
                For Each tmpOS As Models.OptSel In tmpOG.OptSels
                    For Each tmpOG4 As Models.OptGroup In OptGroups
                        Dim tmpOS2 = From tmpOS3 In tmpOG4.OptSels _
                                        Where tmpOS3.Code.ToLower = tmpOS.Code.ToLower
                        If tmpOS2.Count > 0 Then
                            tmpOS.IsEnabled = False
                            ' Stops scanning the caller's groups once one of them contains the
                            ' code. The outer loop then moves on to the next imported selection.
                            Exit For
                        End If
                    Next
                Next
            Next
            If impOpt.ShowDialog Then
                'copy levels and options that are checked from the import file to the schedule file
                For Each tmpOG As Models.OptGroup In impOpt.OptGroups
                    ' Collects the imported selections the user checked in this group.
                    Dim tmpOS2 = From tmpOS3 In tmpOG.OptSels _
                                    Where tmpOS3.IsSelected = True
                    Dim tmpOG2 As Models.OptGroup = GarbeRenXml.GetOptGroup(lspecfile, tmpOG, False)
                    ' AndAlso binds tighter than OrElse, so the group is added when it is missing
                    ' from the file and is either checked itself or has at least one checked
                    ' selection. A group is therefore created whenever its selections need it.
                    If tmpOG.IsSelected = True AndAlso tmpOG2 Is Nothing _
                    OrElse (tmpOS2.Count > 0 AndAlso tmpOG2 Is Nothing) Then
                        ' A Nothing Prefix is stored as "" on the imported group before it is
                        ' written.
                        If tmpOG.Prefix Is Nothing Then tmpOG.Prefix = ""
                        Call GarbeRenXml.AddOptGroup(lspecfile, tmpOG)
                        tmpOG2 = GarbeRenXml.GetOptGroup(lspecfile, tmpOG, False)
                    End If
                    For Each tmpOS As Models.OptSel In tmpOS2
                        Dim tmpOS3 As Models.OptSel = GarbeRenXml.GetOptSel(lspecfile, tmpOS, False)
                        If tmpOS.Number Is Nothing Then
                            tmpOS.Number = ""
                        End If
                        ' Checked selections already found in the file are skipped rather than
                        ' added again.
                        If tmpOS3 Is Nothing Then
                            Call GarbeRenXml.AddOptSel(lspecfile, tmpOS)
                        End If
                    Next
                Next
            End If

            impOpt.DataContext = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick an XML file of option sets and marks as disabled those that duplicate a
    ''' set in lspecfile or use a selection the file lacks. Every set left checked after the dialog
    ''' is then written with AddOptSet.
    ''' </summary>
    Public Sub ImportOptSet(lspecfile As String)
        Dim openImp As New Forms.OpenFileDialog
        openImp.Title = "Import Option Sets"
        openImp.Filter = "XML|*.xml|All files (*.*)|*.*"
        If openImp.ShowDialog = Forms.DialogResult.OK Then
            Dim impOS As New Views.ImportOptSets
            impOS.lspecFile = openImp.FileName
            impOS.OptSets = GarbeRenXml.GetOptSets(openImp.FileName)
            Dim OptSets As ObjectModel.ObservableCollection(Of Models.OptSet) = GarbeRenXml.GetOptSets(lspecfile)
            Dim OptSels As ObjectModel.ObservableCollection(Of Models.OptSel) = GarbeRenXml.GetOptSels(lspecfile, True)
            ' If the file returns no selection list, an empty one is used. Then every imported set
            ' with at least one selection is disabled by the check below, while a set with no
            ' selections is not.
            If OptSels Is Nothing Then OptSels = New ObjectModel.ObservableCollection(Of Models.OptSel)
            'disable option sets that are already in the schedule
            For Each tmpOS In impOS.OptSets
                For Each tmpOS2 As Models.OptSet In OptSets
                    'disable option set if code is the same
                    If tmpOS.Code.ToLower = tmpOS2.Code.ToLower Then
                        tmpOS.IsEnabled = False
                        Exit For
                    Else
                        'disable if all option sels in the import are already an option set in the schedule
                        Dim numOSFound As Integer = 0
                        ' Counts how many imported selections have a match in this existing set.
                        ' Each one counts at most once, because of the Exit For.
                        For Each tmpOS3 As Models.OptSel In tmpOS.OptSels
                            For Each tmpOS4 As Models.OptSel In tmpOS2.OptSels
                                If tmpOS3.Code.ToLower = tmpOS4.Code.ToLower Then
                                    'adding 1 to numOSFound if tmpOS3 is already in tmpOS2; not yet comparing with other import files.
                                    numOSFound += 1
                                    Exit For
                                End If
                            Next
                        Next
                        ' For example, imported {A,B} against existing {b,a} gives 2, equal to
                        ' both counts, so it is disabled. Imported {A} against {A,B} gives 1
                        ' against 2, so it stays enabled.
                        If numOSFound = tmpOS2.OptSels.Count AndAlso numOSFound = tmpOS.OptSels.Count Then
                            tmpOS.IsEnabled = False
                            ' One matching existing set is enough, so scanning of the remaining
                            ' sets stops.
                            Exit For
                        End If
                    End If
                Next
                'disable option set if option doesn't exist in the schedule file
                Dim tmpOSel As Models.OptSel
                ' Every selection of the imported set must exist in lspecfile by code. The first
                ' one missing disables the set and ends the scan.
                For Each tmpOSel In tmpOS.OptSels
                    Dim isFound As Boolean = False
                    For Each tmpOS3 In OptSels
                        'disable option set if selection is not present in the schedule file
                        If tmpOSel.Code.ToLower = tmpOS3.Code.ToLower Then
                            isFound = True
                            Exit For
                        End If
                    Next
                    If isFound = False Then
                        tmpOS.IsEnabled = False
                        Exit For
                    End If
                Next
            Next
            If impOS.ShowDialog Then
                'copy option sets that are checked from the import file to the schedule file
                For Each tmpOS3 As Models.OptSet In impOS.OptSets
                    ' Writing depends only on IsSelected after the dialog has closed.
                    If tmpOS3.IsSelected = True Then
                        Call GarbeRenXml.AddOptSet(lspecfile, tmpOS3)
                    End If
                Next
            End If

            ' Releases the import window's binding source. This is reached only when a file was
            ' picked, because it sits inside the outer If.
            impOS.DataContext = Nothing
        End If
    End Sub
End Module
