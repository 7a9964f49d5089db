' Registers the plug-in's AutoCAD commands: help links, project settings, option editing and
' labels, solving, roof tools, remote server commands and polyline previews. The option and solve
' commands share one shape. Each checks MyPlugin.commandStatus, logs a usage event, and confirms
' there is a current AutoCAD Architecture project. It then reads garberen.xml from the folder of
' the project file, and sometimes a per-user copy named after the Windows user. Next it shows a
' WPF dialog modally through the AutoCAD application and writes the results into entity extension
' dictionaries through DwgTools. Command bodies sit in Try blocks that report through
' MyPlugin.thisApp.LogCriticalException.
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.HandleException
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.QLM
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Interop
Imports Project = Autodesk.Aec.Project


Public Class Commands

#Region "Help"

    ''' <summary>
    ''' Shows the About view modally, passing the license object, the running version, the settings
    ''' file path and the release notes address. CommandFlags.Session runs the command in
    ''' application context rather than inside one document's command stack. The logged event name
    ''' is the same one tortetorManageLicense logs, so usage logs cannot tell the two commands
    ''' apart.
    ''' </summary>
    <CommandMethod("tortetorAbout", CommandFlags.Session)> Public Sub tortetorAbout()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Manage License")

            Dim curVersion = MyPlugin.thisApp.GetCurrentVersion()

            Dim vwAbout = New GarbeRen.Common.Views.About(MyPlugin.thisApp.lv, curVersion, MyPlugin.thisApp.QlmSettingsFilePath, "https://help.vendortech.example/garberenaca/release-notes/", True)
            vwAbout.ShowDialog()

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorAbout", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the vendor home page in the default browser. A failure to launch is only logged; the
    ''' user sees no message.
    ''' </summary>
    <CommandMethod("tortetorResources")> Public Sub tortetorResources()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Resources")

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://www.vendor.example/")

            ' With UseShellExecute set, the shell resolves the address to its registered handler
            ' (the browser) instead of trying to start it as an executable path. The other link
            ' commands below set it for the same reason.
            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorResources", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the same About view as tortetorAbout.
    ''' </summary>
    <CommandMethod("tortetorManageLicense", CommandFlags.Session)> Public Sub tortetorManageLicense()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Manage License")

            Dim curVersion = MyPlugin.thisApp.GetCurrentVersion()

            Dim vwAbout = New GarbeRen.Common.Views.About(MyPlugin.thisApp.lv, curVersion, MyPlugin.thisApp.QlmSettingsFilePath, "https://help.vendortech.example/garberenaca/release-notes/", True)
            vwAbout.ShowDialog()

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorManageLicense", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the default mail client with a new message whose subject carries the running version.
    ''' For example, if GetCurrentVersion returns "5.2", the subject becomes "GarbeRen for AutoCAD
    ''' Architecture v5.2 Support Request".
    ''' </summary>
    <CommandMethod("tortetorEmailSupport")> Public Sub tortetorEmailSupport()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Email Support")

            Dim curVersion = MyPlugin.thisApp.GetCurrentVersion()

            Dim mailtoSubject = ""
            Dim mailtoLink = ""
            mailtoSubject = "GarbeRen for AutoCAD Architecture v" & curVersion & " Support Request"
            ' The subject is appended as plain text after "?subject=", so whatever
            ' GetCurrentVersion returns ends up inside the link unchanged.
            mailtoLink = "mailto:GARBEREN.SUPPORT@VENDOR.EXAMPLE?subject=" & mailtoSubject

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo(mailtoLink)

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorEmailSupport", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the release notes page. It is the same address the About view receives in
    ''' tortetorAbout and tortetorManageLicense.
    ''' </summary>
    <CommandMethod("tortetorReleaseNotes")> Public Sub tortetorReleaseNotes()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Release Notes")

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://help.vendortech.example/garberenaca/release-notes/")

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorReleaseNotes", ex)
        End Try
    End Sub

    <CommandMethod("tortetorDownloads")> Public Sub tortetorDownloads()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Downloads")

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://help.vendortech.example/garberenaca/downloads/")

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorDownloads", ex)
        End Try
    End Sub

    <CommandMethod("tortetorVideos")> Public Sub tortetorVideos()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Videos")

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://help.vendortech.example/garberenaca/videos/")

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorVideos", ex)
        End Try
    End Sub

    <CommandMethod("tortetorTraining")> Public Sub tortetorTraining()
        Try

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorTraining", ex)
        End Try
    End Sub

    <CommandMethod("tortetorDocumentation")> Public Sub tortetorDocumentation()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Documentation")

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://help.vendortech.example/garberenaca/doc/")

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorDocumentation", ex)
        End Try
    End Sub

    <CommandMethod("tortetorMarketplace")> Public Sub tortetorMarketplace()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Marketplace")

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://help.vendortech.example/marketplace/")

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorMarketplace", ex)
        End Try
    End Sub

    <CommandMethod("tortetorBuilderSoftware")> Public Sub tortetorBuilderSoftware()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Builder Software")

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://www.vendor.example/solutions/software/builders")

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorBuilderSoftware", ex)
        End Try
    End Sub

    <CommandMethod("tortetorOutdoorLivingSoftware")> Public Sub tortetorOutdoorLivingSoftware()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Outdoor Living Software")

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://www.vendor.example/solutions/outdoor-living")

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorOutdoorLivingSoftware", ex)
        End Try
    End Sub

    <CommandMethod("tortetorComponentManufacturerSoftware")> Public Sub tortetorComponentManufacturerSoftware()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Component Manufacturer Software")

            Dim startInfo As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://www.vendor.example/products/connectors/ics")

            startInfo.UseShellExecute = True

            System.Diagnostics.Process.Start(startInfo)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorComponentManufacturerSoftware", ex)
        End Try
    End Sub

    <CommandMethod("tortetorLBMSoftware")> Public Sub tortetorLBMSoftware()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - LBM Software")

            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://www.vendor.example/solutions/software/lbm")

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorLBMSoftware", ex)
        End Try
    End Sub

    <CommandMethod("tortetorSpecificationSoftware")> Public Sub tortetorSpecificationSoftware()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Specification Software")
            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("https://www.vendor.example/softwareandwebapplications/category")

            psi.UseShellExecute = True

            System.Diagnostics.Process.Start(psi)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorSpecificationSoftware", ex)
        End Try
    End Sub

#End Region

#Region "Settings"

    ''' <summary>
    ''' Edits the project-wide settings kept in the project's garberen file. Each step is delegated
    ''' to TortetorSettingsCommand, and the order matters. The file must exist before it is read,
    ''' the view must be initialized before document settings are filled in, and panels are
    ''' refreshed only after FinalizeSettings returns.
    ''' </summary>
    <CommandMethod("tortetorSettings", CommandFlags.Session)>
    Public Sub tortetorSettings()
        ' This debug line sits outside the Try, so a logging failure here is not routed to
        ' LogCriticalException.
        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(tortetorSettings)}")

        Try
            Dim settingsCommand = New TortetorSettingsCommand()

            ' The availability check comes before the usage event is logged, so refused
            ' invocations leave no "Settings" event.
            If settingsCommand.IsCommandAvailable() = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Settings")

            If settingsCommand.ProjectHasCurrent() Then
                Dim currentProject = settingsCommand.GetCurrentProject()
                Dim filePath = settingsCommand.GetGarbeRenFilePath()

                ' Creating the file first ensures GetProjectSettings always has a file to parse,
                ' even for a project that was never configured.
                GarbeRen.Common.GarbeRenXml.CreateNewFileIfDontExist(filePath)

                Dim prjSettings As GarbeRen.Common.Models.ProjectSettings = GarbeRen.Common.GarbeRenXml.GetProjectSettings(filePath)

                ' InitializeSettings receives both the path and the settings just read, so the
                ' view opens with the stored values.
                Dim settingsView As Views.Settings = settingsCommand.InitializeSettings(filePath, prjSettings)

                '' Save project settings.
                Dim newProjectSettings = New GarbeRen.Common.Models.ProjectSettings(prjSettings.IsRotatedPlan, prjSettings.CenterLabelMaxObjectExtents, prjSettings.GroupLabelsMaxObjectDistance, True, "", True)

                ' Document-level settings come from the current project object, not from
                ' garberen.xml, and are loaded into the same view before it is shown.
                settingsCommand.PopulateDocumentSettings(currentProject, settingsView)

                '' Show settings view.
                settingsCommand.FinalizeSettings(filePath, settingsView, newProjectSettings)

                ' Runs after FinalizeSettings so that any open panels reread the values that were
                ' just saved.
                settingsCommand.RefreshPanels()
            Else
                ' Without a current project, nothing is created or read; the user gets only the
                ' message.
                settingsCommand.ShowNoProjectMessage()
            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorSettings", ex)
        End Try
    End Sub

#End Region

#Region "Options"

    ''' <summary>
    ''' Opens the options palette. The availability check runs before the Try, so an exception
    ''' thrown by it is not logged here. Without a current project the command simply returns, with
    ''' no message.
    ''' </summary>
    <CommandMethod("tortetorEditOptions", CommandFlags.Session)> Public Sub tortetorEditOptions()
        If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

        Try
            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen - Options Palette")

                psGarbeRen.OpenPalette()
            Else
            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorEditOptions", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edits the object option attached to one or more picked entities. The selection is grouped by
    ''' equal options. One group goes straight to EditObjectOpt; several groups first let the user
    ''' pick one in SelObjectOpt. On OK, the option is saved to, or removed from, each entity's
    ''' extension dictionary. The While loop only repeats when the user cancels the group picker;
    ''' every other path leaves after one pass.
    ''' </summary>
    <CommandMethod("tortetorObjectOption")> Public Sub tortetorObjectOption()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Option - Object")

            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject = False Then
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Exit Sub
            End If

            ' The project file path decides where garberen.xml is read from; only the folder part
            ' is used.
            Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim dlg = New Acad.Common.Views.EditObjectOpt()
            ' garberen.xml is read from the folder that holds the project file.
            dlg.lspecFile = fi.DirectoryName & "\garberen.xml"
            ' GetLayers is called with True on the working database. The result is wrapped in an
            ' ObservableCollection so the dialog's bindings see later changes.
            Dim layers As New ObservableCollection(Of Acad.Common.Models.LayerModel)(DwgTools.GetLayers(HostApplicationServices.WorkingDatabase, True))
            ' A blank LayerModel at index 0 gives the layer list an empty first entry ahead of the
            ' drawing's layers.
            layers.Insert(0, New Acad.Common.Models.LayerModel())
            dlg.Layers = layers

            ' Each pass starts a fresh entity selection. Continue While is used only after the
            ' group picker is cancelled, so the user can pick again.
            While True
                Dim ents As List(Of Autodesk.AutoCAD.DatabaseServices.Entity) = UserInput.SelectEntities()

                ' A null or empty selection, for example when the user presses Esc, drops to the
                ' Else branch and ends the loop without showing any dialog.
                If ents IsNot Nothing AndAlso ents.Count >= 1 Then
                    If ents.Count > 1 Then

                        Dim obOpts As List(Of Common.Models.ObjectOpt) = New List(Of Common.Models.ObjectOpt)
                        Dim obTmps As List(Of Common.Models.ObjectOpt) = New List(Of Common.Models.ObjectOpt)

                        '' First loop through entities for same option
                        For Each ent As Entity In ents
                            ' An entity without stored option data gets a new empty ObjectOpt, so
                            ' entities with no option are grouped together like any other option.
                            Dim obOpt As Common.Models.ObjectOpt = DwgTools.GetObjectOpt(ent)
                            If obOpt Is Nothing Then obOpt = New Common.Models.ObjectOpt

                            '' Compare whether option exists
                            Dim obTmp As Common.Models.ObjectOpt = obOpt.FindDuplicate(obTmps)

                            '' Compare against previous entities
                            If obTmp Is Nothing Then
                                obOpt.Ents.Add(ent)
                                obTmps.Add(obOpt)
                            Else
                                obTmp.Ents.Add(ent)
                            End If

                            obOpts.Add(obOpt)
                        Next

                        ' An empty branch: obTmps cannot be empty here, because every entity
                        ' either starts a group or joins one.
                        If obTmps.Count < 1 Then
                        ElseIf obTmps.Count = 1 Then
                            ' All selected entities share one option, so that option is edited
                            ' directly without asking which group to use.
                            Dim obOpt As Common.Models.ObjectOpt = obTmps(0)

                            '' Return to palette and add objects to options
                            dlg.ObjectOpt = obOpt
                            ' Labels are refreshed and the group's entities are highlighted before
                            ' the dialog opens, so the user sees which objects the edit will
                            ' affect.
                            DwgTools.RefreshObjectOptLabels(obTmps)
                            DwgTools.HighlightEnts(dlg.ObjectOpt.Ents.ToList)
                        Else
                            '' Send options to SelObjectOpt window
                            Dim selObjOpt As Views.SelObjectOpt = New Views.SelObjectOpt()

                            ' This first assignment is replaced a few lines below by the sorted
                            ' list. The picker receives the total selection count separately from
                            ' the groups.
                            selObjOpt.ObjectOpts = New ObservableCollection(Of Common.Models.ObjectOpt)(obTmps)
                            selObjOpt.SelEntCount = ents.Count

                            '' Sort objects into ListView by entity count
                            Dim query As List(Of Common.Models.ObjectOpt) = obTmps.OrderByDescending(Function(opt) opt.Ents.Count).ToList
                            ' Groups are listed largest first. With groups of 3, 1 and 2 entities,
                            ' the picker shows them in the order 3, 2, 1.
                            selObjOpt.ObjectOpts = New ObservableCollection(Of Common.Models.ObjectOpt)(query)

                            '' Handle which object option was selected from the SelObjectOpt window
                            If Core.Application.ShowModalWindow(selObjOpt) Then
                                ' Only the group chosen in the picker is carried forward; entities
                                ' in the other groups are left unchanged.
                                dlg.ObjectOpt = selObjOpt.SelObjOpt
                            Else
                                ' On cancel, the object option labels are cleared, highlighting is
                                ' removed and the view is regenerated before the next selection
                                ' prompt, so no leftover markers remain.
                                DwgTools.DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName)
                                DwgTools.HighlightEnts(selObjOpt.SelObjOpt.Ents.ToList, False)
                                DocumentManager.MdiActiveDocument.Editor.Regen()
                                Continue While
                            End If
                        End If
                    Else
                        ' The single-entity path skips grouping. The entity's own option is used
                        ' when it has one; otherwise a new option is bound to the entity through
                        ' Ent.
                        Dim ent As Entity = ents(0)
                        Dim curObjectOpt As Common.Models.ObjectOpt = DwgTools.GetObjectOpt(ent)

                        '' Return to palette and add objects to options
                        If curObjectOpt Is Nothing Then
                            dlg.ObjectOpt = New Common.Models.ObjectOpt

                            dlg.ObjectOpt.Ent = ent
                        Else
                            dlg.ObjectOpt = curObjectOpt
                        End If

                        ' The entity is added to Ents on both paths. Ents is the list the save
                        ' loop below iterates.
                        dlg.ObjectOpt.Ents.Add(ent)
                        Dim objectOpts As New List(Of Common.Models.ObjectOpt)
                        objectOpts.Add(dlg.ObjectOpt)
                        DwgTools.RefreshObjectOptLabels(objectOpts)
                        DwgTools.HighlightEnts(ents)
                    End If

                    ' The saved ElseIfLayer is replaced by the item of the same name from
                    ' dlg.Layers, so the dialog's layer list holds the stored choice as one of its
                    ' own items. If no name matches, the saved object is kept.
                    If dlg.ObjectOpt.ElseIfLayer IsNot Nothing Then
                        For Each layer In dlg.Layers
                            If layer.Name = dlg.ObjectOpt.ElseIfLayer.Name Then
                                dlg.ObjectOpt.ElseIfLayer = layer
                                Exit For
                            End If
                        Next
                    End If

                    ' The count shown in the dialog is the size of the chosen group, which can be
                    ' smaller than the whole selection.
                    dlg.SelEntCount = dlg.ObjectOpt.Ents.Count

                    ' The release-anchor control is offered only when every entity in the group is
                    ' anchored. A single unanchored entity hides it.
                    dlg.ShowReleaseAnchor = True
                    For Each ent As Entity In dlg.ObjectOpt.Ents
                        If Not DwgTools.IsAnchored(ent) Then
                            dlg.ShowReleaseAnchor = False
                            Exit For
                        End If
                    Next

                    ' A runtime error while the dialog is open or while saving is logged as a
                    ' warning. Execution then continues to the unhighlight step, so highlighting
                    ' is still cleared.
                    Try
                        If Core.Application.ShowModalWindow(dlg) Then
                            For Each ent As Entity In dlg.ObjectOpt.Ents
                                ' An empty rule means "no option": the entity's option dictionary
                                ' is deleted rather than saved empty. Any other rule is written to
                                ' every entity in the group.
                                If String.IsNullOrEmpty(dlg.ObjectOpt.Rule) Then
                                    DwgTools.RemoveExtDict(ent, GarbeRenDefaults.ObjectOptDictName)
                                Else
                                    DwgTools.SaveObjectOpt(ent, dlg.ObjectOpt)
                                End If
                            Next

                            Dim objectOpts As New List(Of Common.Models.ObjectOpt)
                            objectOpts.Add(dlg.ObjectOpt)
                            DwgTools.RefreshObjectOptLabels(objectOpts)
                        End If
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    End Try

                    ' Highlighting is removed whether the dialog was accepted or cancelled, and
                    ' the loop ends after this single edit.
                    DwgTools.HighlightEnts(dlg.ObjectOpt.Ents.ToList, False)
                    Exit While
                Else
                    Exit While
                End If
            End While

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorObjectOption", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds every option label for the chosen objects. CommandFlags.UsePickSet lets a selection
    ''' made before the command is started be used. All labels and titles are deleted first so
    ''' labels are not duplicated, then labels are added for the IDs returned by
    ''' GetSelectedObjectIds.
    ''' </summary>
    <CommandMethod("tortetorAddAllOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorAddAllOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - On All")

            DwgTools.DeleteAllOptionLabels(DelTitles:=True)
            DwgTools.AddAllOptionLabels(ObjIds:=UserInput.GetSelectedObjectIds())

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorAddAllOptionLabels", ex)
        End Try
    End Sub

    <CommandMethod("tortetorDeleteAllOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorDeleteAllOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - Off All")

            ' Unlike the add command, this passes DelTitles False, so option titles stay in the
            ' drawing.
            DwgTools.DeleteAllOptionLabels(DelTitles:=False)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorDeleteAllOptionLabels", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes only object option labels. The old ones are deleted before new ones are added for
    ''' the selected IDs, so running the command twice does not stack labels.
    ''' </summary>
    <CommandMethod("tortetorAddObjectOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorAddObjectOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - On Object")

            DwgTools.DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName)
            DwgTools.AddAllObjectOptLabels(ObjIds:=UserInput.GetSelectedObjectIds())

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorAddObjectOptionLabels", ex)
        End Try
    End Sub

    <CommandMethod("tortetorDeleteObjectOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorDeleteObjectOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub
            GarbeRen.Logging.LogService._logger.LogEvent("Label - Off Object")

            ' Removes only labels stored under the object option label dictionary; labels of other
            ' option kinds remain.
            DwgTools.DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorDeleteObjectOptionLabels", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches or edits a polyline option on a closed polyline. The polyline is either picked or
    ''' drawn on the poly option layer, which is created if it is missing. The stored option, or a
    ''' new one with a single empty condition, is edited in EditPolyOpt and saved on OK. On cancel,
    ''' the label is redrawn from the stored data so that unsaved edits disappear.
    ''' </summary>
    <CommandMethod("tortetorPolyOption")> Public Sub tortetorPolyOption()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Option - Poly")

            '' Lock option layers
            Dim datumLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionDatumLayerName)
            ' Only layers that already exist are added to the list passed to LockLayers. An
            ' invalid ID means the layer is absent, and the layer is then skipped.
            Dim polyLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.PolyOptLayerName)
            Dim optionLayers As New List(Of LayerModel)
            If datumLayerId.IsValid Then
                optionLayers.Add(DwgTools.GetLayerModel(HostApplicationServices.WorkingDatabase, datumLayerId))
            End If
            If polyLayerId.IsValid Then
                optionLayers.Add(DwgTools.GetLayerModel(HostApplicationServices.WorkingDatabase, polyLayerId))
            End If
            ' The datum and poly option layers are passed with False before any selection starts.
            DwgTools.LockLayers(optionLayers, False)
            Dim ed As Editor = DocumentManager.MdiActiveDocument.Editor

            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                Dim garberenLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.PolyOptLayerName)
                ' The layer is created on demand, with its color index taken from the defaults, so
                ' new polylines always have a target layer.
                If Not garberenLayerId.IsValid Then garberenLayerId = DwgTools.CreateLayer(GarbeRenDefaults.PolyOptLayerName, GarbeRenDefaults.PolyOptLayerColor.ColorIndex, "")

                Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

                ' A null ObjectId on the returned polyline is treated as a cancelled pick or draw,
                ' and the command ends.
                Dim selPolyline As Polyline = UserInput.AddOrSelectClosedPolyline(garberenLayerId)

                If selPolyline.ObjectId.IsNull Then
                    Exit Sub
                End If

                Dim dlg = New Acad.Common.Views.EditPolyOpt()
                dlg.lspecFile = fi.DirectoryName & "\garberen.xml"
                ' Each use of the polyline's option data is wrapped in a transaction that opens
                ' the polyline for read and then commits. The three blocks below follow the same
                ' pattern.
                Using polyT As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    polyT.GetObject(selPolyline.ObjectId, OpenMode.ForRead)
                Dim curPolyOpt As Common.Models.PolyOpt = DwgTools.GetPolyOpt(selPolyline)

                ' A polyline with no stored conditions is treated as new: a fresh PolyOpt is bound
                ' to it with exactly one empty condition, so the dialog always has a row to edit.
                If curPolyOpt.Conditions.Count < 1 Then
                    curPolyOpt = New Common.Models.PolyOpt
                    curPolyOpt.Polyline = selPolyline
                    curPolyOpt.Conditions.Add(New Common.Models.PolyOptCond(curPolyOpt))
                End If
                dlg.PolyOpt = curPolyOpt
                ' The label is drawn before the dialog opens, so the user sees the current state
                ' of the option while editing.
                DwgTools.RefreshPolyOptLabel(dlg.PolyOpt)
                    polyT.Commit()
                End Using

                If Core.Application.ShowModalWindow(dlg) Then
                    ' Stretch survives only if every condition has both an origin and a
                    ' destination handle. For example, with two conditions where the second lacks
                    ' a DestinationHandle, Stretch is turned off before saving.
                    If dlg.PolyOpt.Stretch Then
                        For Each cond As Common.Models.PolyOptCond In dlg.PolyOpt.Conditions
                            If String.IsNullOrEmpty(cond.OriginHandle) OrElse String.IsNullOrEmpty(cond.DestinationHandle) Then
                                dlg.PolyOpt.Stretch = False
                                Exit For
                            End If
                        Next
                    End If

                    Using polyT As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                        polyT.GetObject(selPolyline.ObjectId, OpenMode.ForRead)
                    ' Saves the option data and then redraws the label from the saved option.
                    DwgTools.SavePolyOpt(selPolyline, dlg.PolyOpt)
                    DwgTools.RefreshPolyOptLabel(dlg.PolyOpt)
                        polyT.Commit()
                    End Using
                Else
                    Using polyT As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                        polyT.GetObject(selPolyline.ObjectId, OpenMode.ForRead)
                    ' Cancelling rereads the stored option, so the label shows what is in the
                    ' drawing, not the abandoned edits.
                    DwgTools.RefreshPolyOptLabel(DwgTools.GetPolyOpt(selPolyline))
                        polyT.Commit()
                    End Using
                End If
            Else
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorPolyOption", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes polyline option labels. Both the label dictionary and the title dictionary are
    ''' cleared before labels are added for the selected IDs.
    ''' </summary>
    <CommandMethod("tortetorAddPolyOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorAddPolyOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - On Poly")

            DwgTools.DeleteOptionLabels(GarbeRenDefaults.PolyOptionLabelDictName)
            DwgTools.DeleteOptionLabels(GarbeRenDefaults.PolyOptionTitleDictName)
            DwgTools.AddAllPolyOptLabels(ObjIds:=UserInput.GetSelectedObjectIds())

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorAddPolyOptionLabels", ex)
        End Try
    End Sub

    <CommandMethod("tortetorDeletePolyOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorDeletePolyOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - Off Poly")

            ' Only the label dictionary is cleared here; polyline option titles are removed by the
            ' add command above or by the all-labels commands.
            DwgTools.DeleteOptionLabels(GarbeRenDefaults.PolyOptionLabelDictName)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorDeletePolyOptionLabels", ex)
        End Try
    End Sub

#End Region

#Region "Solve"

    ''' <summary>
    ''' Solves the active drawing through TortetorSolveDrawingCommand. It requires a current
    ''' project, a drawing that belongs to that project, and a project file in the Element,
    ''' Construct or View category. Each failed check shows its own message.
    ''' </summary>
    <CommandMethod("tortetorSolveDrawing", CommandFlags.Session)> Public Sub tortetorSolveDrawing()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Solve - Drawing")

            Dim projectManager As Project.ProjectBaseManager = Project.ProjectBaseServices.Service.ProjectManager
            Dim dwg As Database = HostApplicationServices.WorkingDatabase

            If projectManager.HasCurrentProject Then

                Dim commonService = New SolveCommonService()
                Dim solveDrawingCommand = New TortetorSolveDrawingCommand(commonService)
                ' The project is opened read-only from the project manager's current file path;
                ' SolveDrawingMain receives it together with the drawing's ProjectFile and
                ' database.
                Dim prj As Project.Project = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path)

                '' Check if dwg belongs to active project
                If prj.FileBelongToProject(dwg) Then
                    Dim pf As Project.ProjectFile = prj.GetFile(dwg)

                    If pf.FileCategory = Project.FileCategory.Element OrElse pf.FileCategory = Project.FileCategory.Construct OrElse pf.FileCategory = Project.FileCategory.View Then
                        solveDrawingCommand.SolveDrawingMain(prj, pf, dwg)
                    Else
                        System.Windows.MessageBox.Show("Drawing must be an Element, Construct or View.", "Not Element, Constrcut or View.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                    End If
                Else
                    System.Windows.MessageBox.Show("Current drawing does not belong to project.", "Does not belong to project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                End If
            Else
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            End If
        Catch ex As System.Exception
            ' An exception whose message is exactly "eNoDocument" is ignored without logging; any
            ' other exception is logged as critical.
            If ex.Message = "eNoDocument" Then
            Else
                MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorSolveDrawing", ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Solves the whole project. It gathers xref files, fills the solve dialog from garberen.xml
    ''' and the user's saved choices, and saves open drawings. If HandleOpenSolveFiles fails, the
    ''' command stops; otherwise the dialog is shown and, on OK, the workflow runs with both the
    ''' shared and the per-user file.
    ''' </summary>
    <CommandMethod("tortetorSolveProject", CommandFlags.Session)> Public Sub tortetorSolveProject()
        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(Commands)}.{NameOf(tortetorSolveProject)}")

        Try
            ' The timer is reset before the availability check, so it restarts even when the
            ' command is refused.
            SolveTools.ResetTotalExecutionTime()

            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Solve - Project")

            Dim projectManager As Project.ProjectBaseManager = Project.ProjectBaseServices.Service.ProjectManager
            Dim dwg As Database = HostApplicationServices.WorkingDatabase

            If projectManager.HasCurrentProject Then

                Dim commonService = New SolveCommonService()
                Dim solveProjectCommand = New TortetorSolveProjectCommand(commonService)

                Dim prj As Project.Project = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path)
                Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                Dim apjFile As String = fi.DirectoryName & "\garberen.xml"
                ' The per-user file sits beside garberen.xml with the Windows user name added.
                ' Example: "C:\Jobs\Plan\garberen.xml" for user "builder1" becomes
                ' "C:\Jobs\Plan\garberen-builder1.xml".
                Dim apjFileRecvr = apjFile.Replace("garberen.xml", "garberen-" & Environment.UserName & ".xml")

                Dim dlg = New Acad.Common.Views.SolveDrawing
                dlg.lspecFile = apjFile

                ' The shared file is created before GetProjectFiles reads it, so a project that
                ' was never configured still gets a file to read.
                GarbeRen.Common.GarbeRenXml.CreateNewFileIfDontExist(apjFile)

                '' Get xref files
                Dim xrefFiles As List(Of GarbeRen.Common.Models.FileModel) = solveProjectCommand.GetXrefFiles(prj)

                '' Populate files from garberen.xml for solve
                dlg.Xrefs = ProjectTools.GetProjectFiles(apjFile, fi.FullName, True, True)

                '' Checks for prior user selections when loading
                solveProjectCommand.LoadUserSelections(apjFileRecvr, dlg)
                dlg.Xrefs.SelFiles(GarbeRen.Common.GarbeRenXml.GetUserFileSels(apjFileRecvr))

                '' Save and close any open drawing files
                Dim doc As Document = DocumentManager.MdiActiveDocument
                ' isSolving starts False and is passed to both the save step and the open-file
                ' check before the dialog is shown.
                Dim isSolving As Boolean = False
                solveProjectCommand.SaveOpenDrawings(prj, dwg, doc, isSolving)
                ' If HandleOpenSolveFiles returns False, the command ends before the dialog is
                ' shown, so nothing is solved.
                If solveProjectCommand.HandleOpenSolveFiles(prj, xrefFiles, doc, isSolving) = False Then Exit Sub

                If Core.Application.ShowModalWindow(dlg) Then
                    solveProjectCommand.SolveProjectWorkflow(fi, apjFile, apjFileRecvr, dlg, prj, doc, isSolving)
                End If
            Else
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            End If
        Catch closeEx As CloseDrawingException
            ' Failures to close or save drawings are reported to the user with a hint, through
            ' ErrorHandler, rather than logged as critical.
            ErrorHandler.NotifyAndLogException(closeEx, "Please ensure no commands are active and try again.", "tortetorSolveProject")
        Catch saveEx As SaveDrawingException
            ErrorHandler.NotifyAndLogException(saveEx, "Please ensure no other session is opening this file.", "tortetorSolveProject")
        Catch ex As System.Exception
            ' An exception whose message is exactly "eNotFromThisDocument" is dropped without
            ' logging.
            If ex.Message = "eNotFromThisDocument" Then
            Else
                MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorSolveProject", ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens the solve history window modelessly after RefreshAll has loaded it, so the user can
    ''' keep working in the drawing while it is open.
    ''' </summary>
    <CommandMethod("tortetorSolveHistory", CommandFlags.Session)> Public Sub tortetorSolveHistory()
        Try
            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                GarbeRen.Logging.LogService._logger.LogEvent("Solve - View Solve History")

                Dim vwSolveHistory = New Views.SolveHistory()
                vwSolveHistory.RefreshAll()
                vwSolveHistory.Show()
            Else
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorSolveHistory", ex)
        End Try
    End Sub

#End Region

#Region "Utilities"

    ''' <summary>
    ''' Opens the auto-dimension palette once the availability check passes; the command needs no
    ''' project.
    ''' </summary>
    <CommandMethod("tortetorAutoDimBlocks")> Public Sub tortetorAutoDimBlocks()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Utilities - Auto Dim Blocks")

            psAutoDimBlocks.OpenPalette()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorAutoDimBlocks", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks a closed polyline as a "don't mirror" region. The polyline is picked or drawn, its old
    ''' marker is removed, an empty DBDictionary is stored under DontMirrorDictName in its extension
    ''' dictionary, the polyline is moved to the don't-mirror layer and labelled, all in one
    ''' committed transaction.
    ''' </summary>
    <CommandMethod("tortetorDontMirror")> Public Sub tortetorDontMirror()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Utilities - Don’t Mirror")

            '' Lock option layers
            Dim dontMirrorLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.DontMirrorLayerName)
            ' The layer is added to the list passed to LockLayers only if it already exists; a
            ' missing layer is created further down, once a project is confirmed.
            Dim dontMirrorLayers As New List(Of LayerModel)
            If dontMirrorLayerId.IsValid Then
                dontMirrorLayers.Add(DwgTools.GetLayerModel(HostApplicationServices.WorkingDatabase, dontMirrorLayerId))
            End If
            DwgTools.LockLayers(dontMirrorLayers, False)
            Dim ed As Editor = DocumentManager.MdiActiveDocument.Editor

            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                Dim garberenLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.DontMirrorLayerName)
                If Not garberenLayerId.IsValid Then garberenLayerId = DwgTools.CreateLayer(GarbeRenDefaults.DontMirrorLayerName, GarbeRenDefaults.DontMirrorLayerColor.ColorIndex, "")

                Dim selPolyline As Polyline = UserInput.AddOrSelectClosedPolyline(garberenLayerId)
                If selPolyline.ObjectId.IsNull Then
                    Exit Sub
                End If

                ' A second check on the same polyline: an ID that is not null but also not valid
                ' also ends the command.
                If selPolyline.ObjectId.IsValid = False Then
                    Exit Sub
                End If

                Using lockT As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    ' The polyline is opened for write because its extension dictionary, layer and
                    ' label all change in this transaction.
                    lockT.GetObject(selPolyline.ObjectId, OpenMode.ForWrite)

                    '' Purge any existing entry, if the user modifies an existing polyline for 'don't mirror'
                    DwgTools.RemoveExtDict(selPolyline, GarbeRenDefaults.DontMirrorDictName)

                    '' Create the extension dictionary if it doesn't exist
                    '' Open extension dictionary for write
                    If selPolyline.ExtensionDictionary.IsNull Then
                        ' The extension dictionary is created only when missing, so other data
                        ' already stored on the polyline is kept.
                        selPolyline.CreateExtensionDictionary()
                    End If
                    Dim extDict As Autodesk.AutoCAD.DatabaseServices.DBDictionary = CType(lockT.GetObject(selPolyline.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

                    '' Add dictionary
                    Dim xtDict As New Autodesk.AutoCAD.DatabaseServices.DBDictionary()
                    ' The marker is an empty dictionary. Code that checks for "don't mirror" only
                    ' needs the key to be present. AddNewlyCreatedDBObject makes the transaction
                    ' own the new object so it is committed with the rest.
                    extDict.SetAt(GarbeRenDefaults.DontMirrorDictName, xtDict)
                    lockT.AddNewlyCreatedDBObject(xtDict, True)
                    ' Moving the polyline to the don't-mirror layer applies even when the user
                    ' picked an existing polyline from another layer.
                    selPolyline.LayerId = garberenLayerId

                    ' The label is added while the polyline is still open, after the marker is in the database.
                    DwgTools.AddDontMirrorLabel(selPolyline)
                    lockT.Commit()
                End Using
            Else
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorDontMirror", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one closed rectangle around the combined extents of the selected entities on the
    ''' object-extent layer. It tags the rectangle with an empty dictionary under
    ''' ObjectExtentDictName.
    ''' </summary>
    <CommandMethod("tortetorShowObjectExtents")> Public Sub tortetorShowObjectExtents()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Utilities - Show Object Extents")

            ' SelectEntities is called with False here, unlike the option commands, which call it
            ' without arguments.
            Dim ents As List(Of Entity) = UserInput.SelectEntities(False)
            If ents Is Nothing OrElse ents.Count < 1 Then Exit Sub

            Dim layerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.ObjectExtentLayerName)
            If Not layerId.IsValid Then layerId = DwgTools.CreateLayer(GarbeRenDefaults.ObjectExtentLayerName, GarbeRenDefaults.ObjectExtentLayerColor.ColorIndex, "")

            Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim modelSpace As BlockTableRecord = CType(trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)
                ' The bounds start at zero but are replaced by the first entity that reports
                ' extents, because counter is 1 until then. This keeps the origin from leaking
                ' into the result.
                Dim minX As Double = 0.0
                Dim minY As Double = 0.0
                Dim maxX As Double = 0.0
                Dim maxY As Double = 0.0
                Dim counter As Integer = 1

                ' Example: extents (0,0)-(10,5) and (4,-2)-(12,3) give minX 0, minY -2, maxX 12,
                ' maxY 5, so the rectangle runs from (0,-2) to (12,5).
                For Each ent In ents
                    Try
                        GarbeRen.Logging.LogService._logger.LogDebug($"{ NameOf(tortetorShowObjectExtents)}", New Dictionary(Of String, String) From {{"EntityHandle", ent.Handle.ToString()}, {"EntityName", ent.GetType().Name}})

                        ' Reading GeometricExtents can throw for entities without geometry. Such
                        ' an entity is reported and skipped, and counter does not advance, so it
                        ' does not affect the bounds.
                        Dim pt1 As New Point2d(ent.GeometricExtents.MinPoint.X, ent.GeometricExtents.MinPoint.Y)
                        Dim pt2 As New Point2d(ent.GeometricExtents.MaxPoint.X, ent.GeometricExtents.MaxPoint.Y)

                        If counter = 1 OrElse pt1.X < minX Then minX = pt1.X
                        If counter = 1 OrElse pt1.Y < minY Then minY = pt1.Y
                        If counter = 1 OrElse pt2.X > maxX Then maxX = pt2.X
                        If counter = 1 OrElse pt2.Y > maxY Then maxY = pt2.Y

                        ' If every entity fails, counter stays 1 and all four vertices remain at
                        ' 0,0.
                        counter = counter + 1
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Error")
                        GarbeRen.Logging.LogService._logger.LogError($"Error in {NameOf(tortetorShowObjectExtents)}", ex)
                    End Try
                Next

                ' Vertices go min-min, min-max, max-max, max-min with zero bulge and width, giving
                ' a plain rectangle that Closed then joins back to the start.
                Dim extPoly As New Polyline()
                extPoly.AddVertexAt(0, New Point2d(minX, minY), 0, 0, 0)
                extPoly.AddVertexAt(1, New Point2d(minX, maxY), 0, 0, 0)
                extPoly.AddVertexAt(2, New Point2d(maxX, maxY), 0, 0, 0)
                extPoly.AddVertexAt(3, New Point2d(maxX, minY), 0, 0, 0)
                extPoly.Closed = True
                extPoly.LayerId = layerId

                ' The polyline must be appended to model space and added to the transaction before
                ' it can have an extension dictionary.
                modelSpace.AppendEntity(extPoly)
                trans.AddNewlyCreatedDBObject(extPoly, True)

                extPoly.CreateExtensionDictionary()
                Dim extDict As Autodesk.AutoCAD.DatabaseServices.DBDictionary = CType(trans.GetObject(extPoly.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

                '' Add dictionary
                Dim xtDict As New Autodesk.AutoCAD.DatabaseServices.DBDictionary()
                ' An empty dictionary under ObjectExtentDictName tags the rectangle as an extents
                ' outline.
                extDict.SetAt(GarbeRenDefaults.ObjectExtentDictName, xtDict)
                trans.AddNewlyCreatedDBObject(xtDict, True)

                trans.Commit()
            End Using
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorShowObjectExtents", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edits the location option on one picked entity. A new option gets one empty condition and
    ''' Delete set True. The label is shown before the dialog, then saved and redrawn on OK, or
    ''' redrawn from the stored data on cancel.
    ''' </summary>
    <CommandMethod("tortetorLocationOption")> Public Sub tortetorLocationOption()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Option - Location")

            '' Lock option layers
            Dim datumLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionDatumLayerName)
            ' Only the datum layer is passed here; the location option uses no layer of its own.
            Dim optionLayers As New List(Of LayerModel)
            If datumLayerId.IsValid Then
                optionLayers.Add(DwgTools.GetLayerModel(HostApplicationServices.WorkingDatabase, datumLayerId))
            End If
            DwgTools.LockLayers(optionLayers, False)
            Dim ed As Editor = DocumentManager.MdiActiveDocument.Editor

            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

                ' A null entity or one with a null ObjectId is treated as a cancelled pick.
                Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = UserInput.SelectEntity("Select object:")

                If ent Is Nothing OrElse ent.ObjectId.IsNull Then
                    Exit Sub
                End If

                Dim dlg = New Acad.Common.Views.EditLocationOpt()
                dlg.lspecFile = fi.DirectoryName & "\garberen.xml"
                Dim curLocationOpt As Common.Models.LocationOpt = DwgTools.GetLocationOpt(ent)
                ' No stored conditions means the entity has no location option yet. The new option
                ' starts with Delete set True, so that is the default the user sees.
                If curLocationOpt.Conditions.Count < 1 Then
                    curLocationOpt = New Common.Models.LocationOpt
                    curLocationOpt.Ent = ent
                    curLocationOpt.Conditions.Add(New Common.Models.LocationOptCond(curLocationOpt))
                    curLocationOpt.Delete = True
                End If
                dlg.LocationOpt = curLocationOpt
                ' The label is drawn before the dialog opens, so the object's current state is
                ' visible while editing.
                DwgTools.RefreshLocationOptLabel(dlg.LocationOpt)

                If Core.Application.ShowModalWindow(dlg) Then
                    DwgTools.SaveLocationOpt(ent, dlg.LocationOpt)
                    DwgTools.RefreshLocationOptLabel(dlg.LocationOpt)
                Else
                    ' Cancelling discards the dialog's copy and redraws from what GetLocationOpt
                    ' reads back from the entity.
                    DwgTools.RefreshLocationOptLabel(DwgTools.GetLocationOpt(ent))
                End If
            Else
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorLocationOption", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Edits property options on picked entities, with the per-step logic in
    ''' tortetorPropertyOptionCommand. The availability and project checks come before the usage
    ''' event is logged. The loop repeats only when none of the picked objects have properties.
    ''' </summary>
    <CommandMethod("tortetorPropertyOption")> Public Sub tortetorPropertyOption()
        Try
            Dim propertyOptionCommand = New tortetorPropertyOptionCommand
            If Not propertyOptionCommand.IsCommandAvailable() Then Exit Sub

            If Not propertyOptionCommand.HasCurrentProject() Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Option - Property")

            Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim dlg = New Acad.Common.Views.EditPropertyOpt()
            dlg.lspecFile = fi.DirectoryName & "\garberen.xml"

            While True
                Dim ents As List(Of Entity) = UserInput.SelectEntities()

                ' An invalid or empty selection, for example after Esc, ends the command before
                ' any filtering.
                If Not propertyOptionCommand.HasValidEntities(ents) Then Exit While

                ' Filtering changes ents in place, so the check below sees only the entities that
                ' have properties.
                propertyOptionCommand.FilterEntitiesWithProperties(ents)

                If Not propertyOptionCommand.HasValidEntities(ents) Then
                    System.Windows.MessageBox.Show("No properties found on selected objects.", "No Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                    ' The user is told why nothing happened and is prompted to select again.
                    Continue While
                End If

                If ents.Count > 1 Then
                    propertyOptionCommand.HandleMultipleEntities(ents, dlg)
                Else
                    propertyOptionCommand.HandleSingleEntity(ents, dlg)
                End If

                ' The property list is rebuilt from the option's primary entity, PropertyOpt.Ent,
                ' not from the whole group.
                dlg.PropertyOpt.Properties = New ObservableCollection(Of PropertyModel)(DwgTools.GetPropListByEntity(ent:=dlg.PropertyOpt.Ent))

                dlg.SelEntCount = dlg.PropertyOpt.Ents.Count

                ' Properties are marked as varying and conditions are set only after the list is
                ' rebuilt; both steps work on dlg.PropertyOpt.Properties.
                propertyOptionCommand.MarkVariesProperties(dlg)
                propertyOptionCommand.SetPropertyOptConditions(dlg)

                ' IsLoading is cleared only after all setup above, just before the dialog opens.
                dlg.PropertyOpt.IsLoading = False

                ' As in the object option command, runtime errors while the dialog is open or
                ' while saving are logged as warnings, and unhighlighting still runs.
                Try
                    If Core.Application.ShowModalWindow(dlg) Then
                        propertyOptionCommand.SavePropertyOptions(dlg)
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try

                DwgTools.HighlightEnts(dlg.PropertyOpt.Ents.ToList, False)

                ' The loop always ends after one dialog, whether the dialog was accepted or not.
                Exit While
            End While

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorPropertyOption", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edits text options on selected MText, multileader and text objects. It uses the same
    ''' grouping and picker flow as tortetorObjectOption, with SelTextOpt as the picker. A new
    ''' TextOpt is built around its entity and starts with one empty condition.
    ''' </summary>
    <CommandMethod("tortetorTextOption")> Public Sub tortetorTextOption()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Option - Text")

            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject = False Then
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim dlg = New Acad.Common.Views.EditTextOpt()
            dlg.lspecFile = fi.DirectoryName & "\garberen.xml"

            Dim mtexts(0) As TypedValue
            ' DxfCode.Start filters on entity type. A comma-separated value matches any of the
            ' listed types, so only those three kinds can be selected.
            mtexts.SetValue(New TypedValue(DxfCode.Start, "MTEXT,MULTILEADER,TEXT"), 0)
            Dim mtextFilter As SelectionFilter = New SelectionFilter(mtexts)

            While True
                Dim ents As List(Of Autodesk.AutoCAD.DatabaseServices.Entity) = UserInput.SelectEntities(SelFilter:=mtextFilter)

                If ents IsNot Nothing AndAlso ents.Count >= 1 Then
                    If ents.Count > 1 Then

                        Dim editOpts As List(Of Common.Models.TextOpt) = New List(Of Common.Models.TextOpt)
                        Dim tmpEditOpts As List(Of Common.Models.TextOpt) = New List(Of Common.Models.TextOpt)

                        '' First loop through entities for same option
                        For Each ent As Entity In ents
                            Dim editOpt As Common.Models.TextOpt = DwgTools.GetTextOpt(ent)

                            ' Unlike the object option path, a missing text option is given one
                            ' empty condition at once, so FindDuplicate compares options that have
                            ' the same structure.
                            If editOpt Is Nothing Then
                                editOpt = New Common.Models.TextOpt(ent)
                                editOpt.Conditions.Add(New Common.Models.TextOptCond(editOpt))
                            End If

                            '' Compare whether option exists
                            Dim editTmp As Common.Models.TextOpt = editOpt.FindDuplicate(tmpEditOpts)

                            '' Compare against previous entities
                            If editTmp Is Nothing Then
                                editOpt.Ents.Add(ent)
                                tmpEditOpts.Add(editOpt)
                            Else
                                editTmp.Ents.Add(ent)
                            End If

                            editOpts.Add(editOpt)
                        Next

                        ' Cannot be empty at this point, because each entity either starts a group
                        ' or joins one.
                        If tmpEditOpts.Count < 1 Then
                        ElseIf tmpEditOpts.Count = 1 Then
                            Dim editOpt As Common.Models.TextOpt = tmpEditOpts(0)

                            '' Return to palette and add objects to options
                            dlg.EditOpt = editOpt
                            DwgTools.RefreshTextOptLabels(tmpEditOpts)
                            DwgTools.HighlightEnts(dlg.EditOpt.Ents.ToList)
                        Else
                            '' Send options to SelTextOpt window
                            Dim selEditOpt As Views.SelTextOpt = New Views.SelTextOpt()

                            selEditOpt.Opts = New ObservableCollection(Of Common.Models.TextOpt)(tmpEditOpts)
                            selEditOpt.SelEntCount = ents.Count

                            '' Sort objects into ListView by entity count
                            Dim query As List(Of Common.Models.TextOpt) = tmpEditOpts.OrderBy(Function(opt) opt.Ents.Count).ToList
                            ' Unlike the object option picker, groups are sorted in ascending
                            ' order of entity count, so the smallest group is listed first.
                            selEditOpt.Opts = New ObservableCollection(Of Common.Models.TextOpt)(query)

                            '' Handle which object option was selected from the SelTextOpt window
                            If Core.Application.ShowModalWindow(selEditOpt) Then
                                dlg.EditOpt = selEditOpt.SelOpt
                            Else
                                ' On cancel, the text option labels are cleared and highlighting
                                ' is removed before the selection prompt is repeated.
                                DwgTools.DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName)
                                DwgTools.HighlightEnts(selEditOpt.SelOpt.Ents.ToList, False)
                                DocumentManager.MdiActiveDocument.Editor.Regen()
                                Continue While
                            End If
                        End If
                    Else
                        Dim ent As Entity = ents(0)
                        Dim editOpt As Common.Models.TextOpt = DwgTools.GetTextOpt(ent)

                        '' Return to palette and add objects to options
                        If editOpt Is Nothing Then
                            ' The single-entity path builds the same default as the grouping loop:
                            ' a TextOpt bound to the entity with one empty condition.
                            dlg.EditOpt = New Common.Models.TextOpt(ent)

                            dlg.EditOpt.Conditions.Add(New Common.Models.TextOptCond(dlg.EditOpt))
                        Else
                            dlg.EditOpt = editOpt
                        End If

                        dlg.EditOpt.Ents.Add(ent)
                        Dim editOpts As New List(Of Common.Models.TextOpt)
                        editOpts.Add(dlg.EditOpt)
                        DwgTools.RefreshTextOptLabels(editOpts)
                        DwgTools.HighlightEnts(dlg.EditOpt.Ents.ToList)
                    End If

                    ' The count shown is the size of the group being edited.
                    dlg.SelEntCount = dlg.EditOpt.Ents.Count

                    Try
                        If Core.Application.ShowModalWindow(dlg) Then
                            For Each ent As Entity In dlg.EditOpt.Ents
                                ' A text option left with no conditions is removed from every
                                ' entity in the group; otherwise the option is written to each of
                                ' them.
                                If dlg.EditOpt.Conditions.Count < 1 Then
                                    DwgTools.RemoveExtDict(ent, GarbeRenDefaults.TextOptDictName)
                                Else
                                    DwgTools.SaveTextOpt(ent, dlg.EditOpt)
                                End If
                            Next

                            Dim editOpts As New List(Of Common.Models.TextOpt)
                            editOpts.Add(dlg.EditOpt)
                            DwgTools.RefreshTextOptLabels(editOpts)
                        End If
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    End Try

                    ' Highlighting is cleared on both OK and cancel, and the command finishes
                    ' after this one edit.
                    DwgTools.HighlightEnts(dlg.EditOpt.Ents.ToList, False)
                    Exit While
                Else
                    Exit While
                End If
            End While

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorTextOption", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies option data from one source entity to destination entities. All labels are hidden
    ''' first. TortetorMatchInPlaceOptionsCommand picks the source and reports which option kinds it
    ''' carries. The choice dialog appears only when there is more than one kind to match.
    ''' </summary>
    <CommandMethod("tortetorMatchInPlaceOptions")> Public Sub tortetorMatchInPlaceOptions()
        Try
            GarbeRen.Logging.LogService._logger.LogDebug($"{ NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(tortetorMatchInPlaceOptions)}")

            If Not MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Utilities - Match Option Data")

            Dim ed As Editor = DocumentManager.MdiActiveDocument.Editor

            If Not Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Return
            End If

            Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

            '' Hide option labels
            DwgTools.DeleteAllOptionLabels(DelTitles:=True)

            ' The three option variables start as Nothing. SelectSourceEntityAndOptions passes
            ' them by reference and fills whichever kinds the source has.
            Dim sourceObjectOpt As Common.Models.ObjectOpt = Nothing
            Dim sourcePropertyOpt As Common.Models.PropertyOpt = Nothing
            Dim sourceTextOpt As Common.Models.TextOpt = Nothing
            Dim sourceEntity As Entity = Nothing

            '' Select source object
            Dim matchInPlaceOptionsCommand = New TortetorMatchInPlaceOptionsCommand()

            sourceEntity = matchInPlaceOptionsCommand.SelectSourceEntityAndOptions(ed, sourceObjectOpt, sourcePropertyOpt, sourceTextOpt)

            ' No source entity, for example because the pick was cancelled, ends the command with
            ' the labels still hidden.
            If sourceEntity Is Nothing Then Exit Sub

            Dim matchInPlaceOptionsView = New Views.MatchInPlaceOptions(sourceEntity)

            ' SetMatchOptions sets the view's MatchObjectOpt, MatchPropertyOpt and MatchTextOpt
            ' flags from the options found on the source.
            matchInPlaceOptionsCommand.SetMatchOptions(matchInPlaceOptionsView, sourceObjectOpt, sourcePropertyOpt, sourceTextOpt)

            '' If above one option is available, present Match In Place Options menu
            If Convert.ToInt32(matchInPlaceOptionsView.MatchObjectOpt) + Convert.ToInt32(matchInPlaceOptionsView.MatchPropertyOpt) + Convert.ToInt32(matchInPlaceOptionsView.MatchTextOpt) > 1 Then
                If Not Core.Application.ShowModalWindow(matchInPlaceOptionsView) Then Exit Sub

                ' Runs only after the user accepts the dialog; cancelling it ends the command
                ' before anything is matched.
                matchInPlaceOptionsCommand.DeleteUnmatchedOptionLabels(matchInPlaceOptionsView)
            End If

            '' Save option data to selected objects
            matchInPlaceOptionsCommand.MatchOptionsToDestinationEntities(matchInPlaceOptionsView, sourceEntity, sourceObjectOpt, sourcePropertyOpt, sourceTextOpt)
            ' The view is closed here because it was created even when the dialog was never shown.
            matchInPlaceOptionsView.Close()

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorMatchInPlaceOptions", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Strips every kind of option data from the selected entities by deleting the five option
    ''' dictionaries from each one. It then clears all labels and titles so no label is left for
    ''' data that no longer exists.
    ''' </summary>
    <CommandMethod("tortetorRemoveOptionData")> Public Sub tortetorRemoveOptionData()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Utilities - Remove Option Data")

            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject = False Then
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim ents As List(Of Autodesk.AutoCAD.DatabaseServices.Entity) = UserInput.SelectEntities()
            ' An empty or cancelled selection ends the command before any data or labels change.
            If ents Is Nothing OrElse ents.Count < 1 Then Exit Sub

            '' For each entity, remove all options
            For Each ent As Entity In ents
                ' Each removal targets one named entry, so an entity without that kind of option
                ' passes through each call.
                DwgTools.RemoveExtDict(ent, GarbeRenDefaults.ObjectOptDictName)
                DwgTools.RemoveExtDict(ent, GarbeRenDefaults.PropertyOptDictName)
                DwgTools.RemoveExtDict(ent, GarbeRenDefaults.TextOptDictName)
                DwgTools.RemoveExtDict(ent, GarbeRenDefaults.LocationOptDictName)
                DwgTools.RemoveExtDict(ent, GarbeRenDefaults.PolyOptDictName)
            Next

            '' Remove all option labels
            DwgTools.DeleteAllOptionLabels(DelTitles:=True)

            ' The confirmation appears after the labels are deleted, and the view is regenerated
            ' once the user dismisses it.
            System.Windows.MessageBox.Show("Option data removed from selected objects.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorRemoveOptionData", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to BatchFindAndReplaceOptionRule with False. It runs in session context so the
    ''' batch can reach beyond the active document.
    ''' </summary>
    <CommandMethod("tortetorFindAndReplaceOptionRule", CommandFlags.Session)> Public Sub tortetorFindAndReplaceOptionRule()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Utilities - Find/Replace Rule")

            DwgTools.BatchFindAndReplaceOptionRule(False)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorFindAndReplaceOptionRule", ex)
        End Try
    End Sub

#End Region

#Region "Reports"

#End Region

#Region "Labels"

    ''' <summary>
    ''' Rebuilds location option labels. The label dictionary is cleared before labels are added for
    ''' the selected or preselected IDs, so repeated runs replace labels instead of adding more.
    ''' </summary>
    <CommandMethod("tortetorAddLocationOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorAddLocationOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - On Location")

            DwgTools.DeleteOptionLabels(GarbeRenDefaults.LocationOptionLabelDictName)
            DwgTools.AddAllLocationOptLabels(ObjIds:=UserInput.GetSelectedObjectIds())

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorAddLocationOptionLabels", ex)
        End Try
    End Sub

    <CommandMethod("tortetorDeleteLocationOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorDeleteLocationOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - Off Location")

            DwgTools.DeleteOptionLabels(GarbeRenDefaults.LocationOptionLabelDictName)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorDeleteLocationOptionLabels", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds property option labels the same way: the label dictionary is cleared, labels are
    ''' added for the selected IDs, and the view is regenerated so they appear.
    ''' </summary>
    <CommandMethod("tortetorAddPropertyOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorAddPropertyOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - On Property")

            DwgTools.DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName)
            DwgTools.AddAllPropertyOptLabels(ObjIds:=UserInput.GetSelectedObjectIds())

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorAddPropertyOptionLabels", ex)
        End Try
    End Sub

    <CommandMethod("tortetorDeletePropertyOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorDeletePropertyOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - Off Property")

            DwgTools.DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorDeletePropertyOptionLabels", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds text option labels: the text label dictionary is cleared first, then labels are
    ''' added for the selected IDs.
    ''' </summary>
    <CommandMethod("tortetorAddTextOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorAddTextOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - On Text")

            DwgTools.DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName)
            DwgTools.AddAllTextOptLabels(ObjIds:=UserInput.GetSelectedObjectIds())

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorAddTextOptionLabels", ex)
        End Try
    End Sub

    <CommandMethod("tortetorDeleteTextOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorDeleteTextOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - Off Text")

            DwgTools.DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorDeleteTextOptionLabels", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears every label and title, then labels only the selected objects that ErrorsOnly reports
    ''' as having errors.
    ''' </summary>
    <CommandMethod("tortetorAddErrorOptionLabels", CommandFlags.UsePickSet)> Public Sub tortetorAddErrorOptionLabels()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Label - On Errors")

            DwgTools.DeleteAllOptionLabels(DelTitles:=True)
            ' Same as tortetorAddAllOptionLabels, with addErrors set.
            DwgTools.AddAllOptionLabels(ObjIds:=UserInput.GetSelectedObjectIds(), ErrorsOnly:=True)

            DocumentManager.MdiActiveDocument.Editor.Regen()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorAddErrorOptionLabels", ex)
        End Try
    End Sub

#End Region

#Region "Solve Option Sets"

    ''' <summary>
    ''' Solves option sets for the project. The dialog is filled from the shared garberen.xml and
    ''' the per-user file. Open drawings are saved and closed before the dialog is shown. On OK the
    ''' workflow receives the project, the project file info and the per-user path.
    ''' </summary>
    <CommandMethod("tortetorSolveOptionSets", CommandFlags.Session)> Public Sub tortetorSolveOptionSets()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Solve - Option Sets")

            Dim projectManager As Project.ProjectBaseManager = Project.ProjectBaseServices.Service.ProjectManager
            Dim dwg As Database = HostApplicationServices.WorkingDatabase

            If projectManager.HasCurrentProject Then

                Dim commonService = New SolveCommonService()
                Dim solveOptionSetsCommand = New TortetorSolveOptionSetsCommand(commonService)

                Dim prj As Project.Project = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path)
                Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                Dim dlg = New Acad.Common.Views.SolveOptionSets()
                dlg.lspecFile = fi.DirectoryName & "\garberen.xml"

                ' Builds the per-user file name from the Windows user name, in the same way as
                ' tortetorSolveProject.
                Dim lspecFile = dlg.lspecFile.Replace("garberen.xml", "garberen-" & Environment.UserName & ".xml")

                ' Set form sel values based on user saved selections and defaults
                solveOptionSetsCommand.InitializeOptionSets(dlg, lspecFile)

                '' Save and close any open drawing files
                Dim doc As Document = DocumentManager.MdiActiveDocument
                Dim isSolving As Boolean = False

                ' oDocuments starts empty and is passed only to SaveAndCloseDrawings.
                Dim oDocuments As New List(Of Document)
                ' Saving and closing happen before the dialog is shown, so they take place even
                ' when the user then cancels the dialog.
                solveOptionSetsCommand.SaveAndCloseDrawings(prj, dwg, doc, isSolving, oDocuments)

                If Core.Application.ShowModalWindow(dlg) Then
                    solveOptionSetsCommand.HandleSolveOptionSetsWorkflow(dlg, prj, fi, lspecFile, doc, isSolving)
                End If
            Else
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            End If
        Catch closeEx As CloseDrawingException
            ' Each specific failure type gets its own user-facing hint; only exceptions not
            ' matched here reach LogCriticalException.
            HandleException.ErrorHandler.NotifyAndLogException(closeEx, "Please ensure no commands are active and try again.", "tortetorSolveOptionSets")
        Catch saveXMLEx As SaveDrawingXMLException
            HandleException.ErrorHandler.NotifyAndLogException(saveXMLEx, "Please ensure no commands are active and try again.", "tortetorSolveOptionSets")
        Catch getFilesEx As GetFilesException
            HandleException.ErrorHandler.NotifyAndLogException(getFilesEx, "Please try again or contact support if the issue persists.", "tortetorSolveOptionSets")
        Catch saveEx As SaveDrawingException
            HandleException.ErrorHandler.NotifyAndLogException(saveEx, "Please ensure no other session is opening this file.", "tortetorSolveOptionSets")
        Catch openEx As OpenDrawingException
            HandleException.ErrorHandler.NotifyAndLogException(openEx, "This file may be corrupted or unreadable. Please refer to Autodesk's recommended solution steps:" & vbCrLf & "https://www.autodesk.com/support/technical/article/caas/sfdcarticles/sfdcarticles/Error-decrypting-data-message-when-opening-project-drawing.html", "tortetorSolveOptionSets")
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorSolveOptionSets", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation and purges unused solved-set files only on Yes; No or closing the box
    ''' does nothing.
    ''' </summary>
    <CommandMethod("tortetorPurgeSolvedSets", CommandFlags.Session)> Public Sub tortetorPurgeSolvedSets()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Solve - Purge Solved Sets")

            If System.Windows.MessageBox.Show("Purge unused Solved Set files?", "Purge Solved Sets?", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then
                ProjectTools.PurgeSolvedSets()
            End If

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorPurgeSolvedSets", ex)
        End Try
    End Sub

#End Region

#Region "Solve Lot Job"

    ''' <summary>
    ''' Solves a lot job, either by writing a dispatch note for the server or locally with a
    ''' progress window. solveProgress is declared outside the Try so the RetryFailedException
    ''' handler can close a progress window that is still open.
    ''' </summary>
    <CommandMethod("tortetorSolveLot", CommandFlags.Session)> Public Sub tortetorSolveLot()
        Dim solveProgress As Views.SolveProjectProgress = Nothing

        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Solve - Lot Job")

            ' The dialog is built before the project check, so it can open without a current
            ' project, with only the AutoCAD-setting defaults filled in.
            Dim dlg = New GarbeRen.Common.Views.SolveLot(False, False)
            Dim projectManager As Project.ProjectBaseManager = Project.ProjectBaseServices.Service.ProjectManager
            Dim dwg As Database = HostApplicationServices.WorkingDatabase

            Dim fi As System.IO.FileInfo
            Dim prj As Project.Project
            ' Without a current project the dialog opens with no garberen file loaded.
            If projectManager.HasCurrentProject Then
                ' With a current project, the dialog loads the project's garberen.xml through
                ' ReloadGarbeRenFile.
                prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path)
                fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                dlg.GarbeRenFile = fi.DirectoryName & "\garberen.xml"
                dlg.ReloadGarbeRenFile()
            End If

            ' Defaults come from the AutoCAD settings under ServerSectionName, and priority starts
            ' at Normal.
            dlg.JobLocation = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultJobLocationSettingName)
            dlg.DispatchQueue = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName)
            dlg.NotifyEmailAddress = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultNotifyEmailAddressSettingName)
            dlg.JobPriority = GarbeRen.Common.JobPriority.Normal

            '' Process dialog logic 
            If Core.Application.ShowModalWindow(dlg) Then
                ' A dialog accepted without a job file does nothing.
                If dlg.fiJob Is Nothing = False Then
                    If dlg.SolveOnServer Then
                        ' On the server path, only a dispatch note is written, at the priority
                        ' chosen in the dialog; no local solve or project refresh happens.
                        GarbeRen.Common.DispatchTools.CreateLotDispatchNote(dlg, dlg.JobPriority)
                    Else
                        ' For a local solve, the DispatchNote is built by hand and carries only
                        ' the job folder and the job file taken from dlg.fiJob.
                        Dim dispatch As New GarbeRen.Common.Models.DispatchNote
                        dispatch.JobDirectory = dlg.fiJob.Directory
                        dispatch.JobFile = dlg.fiJob

                        solveProgress = New Views.SolveProjectProgress()
                        ' The progress window is modeless so it stays on screen while SolveLotJob
                        ' runs in this same call.
                        Core.Application.ShowModelessWindow(solveProgress)
                        SolveTools.SolveLotJob(dispatch)
                        ' The running window is closed once solving returns, and a second window
                        ' with IsSolving False is shown modally. The project refreshes only after
                        ' the user closes it.
                        solveProgress.Close()

                        solveProgress = New Views.SolveProjectProgress()
                        solveProgress.IsSolving = False
                        Core.Application.ShowModalWindow(solveProgress)
                        ProjectTools.RefreshActiveProject()
                    End If
                End If
            End If
        Catch retryFailEx As RetryFailedException
            ' If a retry gives up, the running progress window is closed first, so the warning box
            ' is not left behind an orphaned window.
            If solveProgress IsNot Nothing Then
                solveProgress.Close()
            End If

            System.Windows.MessageBox.Show(retryFailEx.Message, "SolveLot Failed", MessageBoxButton.OK, MessageBoxImage.Warning)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorSolveLot", ex)
        End Try
    End Sub

#End Region

#Region "Find Source Object"

    ''' <summary>
    ''' Opens the source drawing of the active solved or option-set drawing and selects the source
    ''' object that matches a picked entity. The source path comes either from a stored source file
    ''' name or from the active drawing's own path and name. The object is found by a stored source
    ''' handle, or by the picked entity's own handle when none is stored.
    ''' </summary>
    <CommandMethod("tortetorFindSourceObject", CommandFlags.Session)> Public Sub tortetorFindSourceObject()
        Try
            Dim projectManager As Project.ProjectBaseManager
            Dim prj As Project.Project
            Dim pf As Project.ProjectFile
            Dim dwgName As String
            Dim pfTmp As Project.ProjectFile

            '' Check if command is available for use
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Utilities -  Find Source Object")

            '' Get project manager
            projectManager = Project.ProjectBaseServices.Service.ProjectManager

            '' Check if a project is open and has file
            If projectManager.HasCurrentProject = False Then
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Exit Sub
            End If

            '' Get project
            prj = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path)

            '' Check if dwg belongs to active project
            If prj.FileBelongToProject(HostApplicationServices.WorkingDatabase) = False Then
                System.Windows.MessageBox.Show("Drawing does not belong to active project.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Exit Sub
            End If

            '' Get project file
            pf = prj.GetFile(HostApplicationServices.WorkingDatabase)

            '' Check if .e.s, .c.s. or .v.s file
            Dim pfPath As String = prj.GetFullPath(pf.Category).ToLower & "\"
            ' Paths and names are lowercased so the folder and extension checks below ignore case.
            Dim pfFile As String = pf.FileName.ToLower
            Dim solvedDir As String = "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower & "\"
            Dim optionSetsDir As String = "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory.ToLower & "\"
            ' dwgName stays empty if an option-set folder yields no set name; GetFile then has to
            ' resolve an empty name.
            dwgName = ""

            ' Solved case, example: pfPath "c:\job\elements\S\" with S the solved folder, and
            ' pfFile "plan1" followed by the solved extension. This gives "c:\job\elements\" plus
            ' "plan1" plus ".dwg".
            If pfPath.Contains(solvedDir) AndAlso pfFile.EndsWith(GarbeRen.Common.GarbeRenDefaults.SolvedExtension.ToLower) Then
                Dim dwgPath As String = pfPath.Replace(solvedDir, "\")
                Dim dwgFile As String = pfFile.Replace(GarbeRen.Common.GarbeRenDefaults.SolvedExtension.ToLower, "")
                dwgName = dwgPath & dwgFile & ".dwg"
            ElseIf pfPath.Contains(optionSetsDir) Then
                '' Get option set (.o.s.) folder
                Dim dwgPath As String = pfPath.Substring(pfPath.IndexOf(optionSetsDir, 0))
                ' Option-set case: the part of the path from the option-set folder onward is cut
                ' out, and the folder marker is replaced by "\". That leaves "\setname\...", so
                ' element 1 of the split is the set name.
                dwgPath = Replace(dwgPath, optionSetsDir, "\")
                Dim dwgPathParts = dwgPath.Split(New Char() {"\"c})
                Dim optionSetName As String = dwgPathParts(1)

                If String.IsNullOrEmpty(optionSetName) = False Then
                    '' Get solved drawing path and file name
                    Dim dwgPathNew As String = pfPath.Replace(optionSetsDir & optionSetName & "\", "\")
                    ' Example: pfPath "c:\job\views\O\a1\" with O the option-set folder and pfFile
                    ' "plan-a1". This gives the path "c:\job\views\" and the file "plan", so
                    ' dwgName becomes "c:\job\views\plan.dwg".
                    Dim dwgFileNew As String = pfFile.Replace("-" & optionSetName, "")
                    dwgName = dwgPathNew & dwgFileNew & ".dwg"
                End If
            Else
                System.Windows.MessageBox.Show("Active drawing must be a valid Solved drawing.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Exit Sub
            End If


            ' A source file name stored in the drawing takes priority over the name derived above.
            ' Any ".\" in it is removed, and the result is joined to the project's
            ' PalettesLocation.
            Dim srcFileName As String = DwgTools.GetSourceFileName(HostApplicationServices.WorkingDatabase)

            If srcFileName <> "" Then
                dwgName = prj.Configuration.PalettesLocation & Replace(srcFileName, ".\", "")
            End If

            ' The derived name must map to a file of the project; otherwise the user is told and
            ' nothing is opened.
            pfTmp = prj.GetFile(dwgName)
            If pfTmp Is Nothing Then
                System.Windows.MessageBox.Show("Unable to locate source drawing.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Dim selEnt As Entity = Nothing
            selEnt = UserInput.SelectEntity("Select object:")

            If selEnt Is Nothing Then Exit Sub
            ' The source handle is read from the picked entity before switching documents, because
            ' the entity belongs to the drawing being left.
            Dim hand As Handle = DwgTools.GetSourceEntityHandle(selEnt)

            ' An already open document with the same name, compared without regard to case, is
            ' reused instead of opening a second copy.
            Dim matchedDocs = From docTmp As Autodesk.AutoCAD.ApplicationServices.Document In DocumentManager _
                    Where docTmp.Name.ToLower = dwgName.ToLower Select docTmp

            Dim dwg As Document = Nothing

            If matchedDocs.Count > 0 Then
                dwg = matchedDocs(0)

            Else
                dwg = DocumentManager.Open(dwgName, False)
            End If

            ' Sends the AutoLISP expression (command) with no arguments to the current document.
            ' This ends any command running there before the active document changes.
            Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("(command)" & vbCr)
            DocumentManager.MdiActiveDocument = dwg

            Try
                Dim target As New List(Of Autodesk.AutoCAD.DatabaseServices.ObjectId)

                GarbeRen.Logging.LogService._logger.LogDebug($"{ NameOf(tortetorFindSourceObject)}", New Dictionary(Of String, String) From {{"sourceHandle", hand.ToString()}, {"SelEntHandle", selEnt.Handle.ToString()}})

                ' A handle of "0" means no source handle was stored. The picked entity's own
                ' handle is then looked up in the source drawing. A lookup that finds nothing
                ' throws, which the Catch below reports as an unknown source object.
                If hand.ToString <> "0" Then
                    target.Add(HostApplicationServices.WorkingDatabase.GetObjectId(False, hand, 0))
                Else
                    target.Add(HostApplicationServices.WorkingDatabase.GetObjectId(False, New Handle(selEnt.Handle.Value), 0))
                End If

                ' The found object is selected and then zoomed to, so the user lands on it in the
                ' source drawing.
                Autodesk.AutoCAD.Internal.Utils.SelectObjects(target.ToArray)
                DwgTools.ZoomObjects(New ObjectIdCollection(target.ToArray()))
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                System.Windows.MessageBox.Show("Unable to locate source object.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                GarbeRen.Logging.LogService._logger.LogError($"Error in {NameOf(tortetorFindSourceObject)}", ex)
            End Try
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorFindSourceObject", ex)
        End Try
    End Sub

#End Region

#Region "Show Roof Lines"

    ''' <summary>
    ''' Offers to delete existing roof lines, then asks the user to pick roof slabs. Roof lines are
    ''' built only when more than one slab is returned; picking a single slab changes nothing.
    ''' </summary>
    <CommandMethod("tortetorRoofLines")> Public Sub RslvRoofLines()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Utilities - Show Roof Lines")

            '' Get existing lines
            Dim rLines As List(Of Entity) = DwgTools.GetRoofLines
            ' The delete question is asked only when roof lines already exist; answering No keeps
            ' them, and new ones are added beside them.
            If rLines.Count > 0 Then
                If System.Windows.MessageBox.Show("Delete existing Roof Lines?", "GarbeRen", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    DwgTools.DeleteRoofLines(rLines)
                End If
            End If

            '' Do user selection of roof slabs
            Dim rTiles As ArrayList = UserInput.SelectRoofSlabs

            If rTiles.Count > 1 Then
                '' Get bottom edges from roof slabs
                DwgTools.CreateRoofLines(rTiles)
            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in RslvRoofLines", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the ROOFSLABMITER command in model space until the user stops. It requires a saved
    ''' drawing and uses lspRoofMiterRunning to block a second run. It switches to model space and
    ''' toggles viewports as needed, and restores both afterwards unless the document changed or the
    ''' miter failed.
    ''' </summary>
    <CommandMethod("tortetorRoofMiter")> Public Sub RslvRoofMiter()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub
            ' A run already in progress on this instance makes a second call return at once,
            ' without saving or prompting.
            If lspRoofMiterRunning = True Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Utilities - Miter Roof Edges")

            Dim db As Database = HostApplicationServices.WorkingDatabase
            ' DBMOD is nonzero when the drawing has unsaved changes; any nonzero value triggers
            ' the save question.
            Dim curDbMod As Object = Core.Application.GetSystemVariable("DBMOD")
            Dim ed As Editor = DocumentManager.MdiActiveDocument.Editor

            '' Save file
            If Convert.ToInt16(curDbMod) <> 0 Then
                ' Declining the save ends the command before the running flag is set.
                Dim result As MessageBoxResult = System.Windows.MessageBox.Show("The drawing must be saved before executing this command, would you like to save this drawing?", "Save Drawing", MessageBoxButton.YesNo, MessageBoxImage.Warning)
                If result = MessageBoxResult.Yes Then
                    ' _QSAVE saves under the current name; the leading underscore selects the
                    ' English command name.
                    ed.Command("_QSAVE")
                Else
                    Exit Sub
                End If
            End If

            ' The flag is set only after the save check. Every exit after this point, including
            ' the keyword cancel and the Finally, clears it.
            lspRoofMiterRunning = True
            ' Edges is the default keyword, so pressing Enter mitres by edges.
            Dim pKeyOpts As New PromptKeywordOptions("Miter by: ")
            pKeyOpts.Keywords.Add("Edges")
            pKeyOpts.Keywords.Add("Intersection")
            pKeyOpts.Keywords.Default = "Edges"
            pKeyOpts.AppendKeywordsToMessage = True
            Dim pKeyRes As PromptResult = ed.GetKeywords(pKeyOpts)

            ' Only Cancel is handled here. Any other non-OK status skips the loop below, because
            ' the loop requires PromptStatus.OK.
            If pKeyRes.Status = PromptStatus.Cancel Then
                lspRoofMiterRunning = False
                Exit Sub
            End If

            Dim filterMiter As New Common.MyMessageFilter
            filterMiter.cancelCommand = True
            ' The filter stays registered with Windows Forms for the whole loop; the Finally
            ' removes it on every path out.
            System.Windows.Forms.Application.AddMessageFilter(filterMiter)
            Try

            Dim statusSpace As Boolean = False
            Dim layoutCur As String = ""

            Using t As Transaction = db.TransactionManager.StartTransaction()
                Dim layoutMgr As LayoutManager = LayoutManager.Current
                Dim curLayout As Layout = CType(t.GetObject(layoutMgr.GetLayoutId(layoutMgr.CurrentLayout), OpenMode.ForRead), Layout)
                layoutCur = curLayout.LayoutName
            End Using

            ' statusSpace is True only when the current layout is named "Model"; every paper-space
            ' layout is switched away from and restored afterwards.
            If layoutCur = "Model" Then
                statusSpace = True
            End If

            Dim iDoc As Document = DocumentManager.MdiActiveDocument

            If statusSpace = False Then
                ' Changing the current layout from session context needs a document lock.
                Using docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = iDoc.LockDocument()
                    LayoutManager.Current.CurrentLayout = "Model"
                End Using
            End If

            ' The viewport toggle is sent only when more than one viewport is active. The same
            ' toggle is sent again after the loop.
            Dim vpCount As Integer = DwgTools.GetNumberOfCurViewports()
            Dim currentVp As Boolean = vpCount > 1

            If currentVp Then
                ed.Command("_-vports", "Toggle")
            End If

            '' Process document changed
            Dim docCurrent As Document = DocumentManager.MdiActiveDocument
            Dim msgExit As Boolean = False

            ' pKeyRes does not change inside the loop, so its status only decides whether the loop
            ' starts. The loop then runs until the active document changes, the filter reports
            ' bCanceled, or the command throws.
            Do While iDoc = docCurrent AndAlso pKeyRes.Status = PromptStatus.OK
                If filterMiter.bCanceled Then
                    Exit Do
                End If

                Try
                    GarbeRen.Logging.LogService._logger.LogDebug($"{ NameOf(RslvRoofMiter)}",
                    New Dictionary(Of String, String) From {{"pKeyRes.StringResult", pKeyRes.StringResult},
                                                        {"intersectionKey", "Intersection"},
                                                        {"edgesKey", "Edges"}})

                    ' The keyword result picks the miter mode. A result matching neither case runs
                    ' nothing but keeps the loop going.
                    Select Case pKeyRes.StringResult
                        Case "Intersection"
                            ed.Command("_ROOFSLABMITER", "INTERSECTION")
                        Case "Edges"
                            ed.Command("_ROOFSLABMITER", "EDGES")
                    End Select
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    GarbeRen.Logging.LogService._logger.LogError($"Error in {NameOf(RslvRoofMiter)}", ex)
                    ' msgExit records that the loop ended on an error, so viewport and layout
                    ' restoration is skipped afterwards.
                    msgExit = True
                    Exit Do
                End Try

                ' Rereading the active document after each miter is what stops the loop when the
                ' user switches drawings.
                docCurrent = DocumentManager.MdiActiveDocument
            Loop


            System.Windows.Forms.Application.RemoveMessageFilter(filterMiter)

            ' Restoration is done only when the starting document is still active and no error
            ' occurred; otherwise the layout and viewport state are left as they are.
            If iDoc = docCurrent AndAlso msgExit = False Then
                If currentVp Then
                    ed.Command("_-vports", "Toggle")
                End If
                If statusSpace = False Then
                    Using docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = iDoc.LockDocument()
                        ' layoutCur is the layout name captured before the switch, so the user
                        ' returns to the layout they started in.
                        LayoutManager.Current.CurrentLayout = layoutCur
                    End Using
                End If
            End If

            lspRoofMiterRunning = False
            Finally
                ' Runs on every exit from the inner Try, so an exception cannot leave the message
                ' filter registered or the command blocked.
                System.Windows.Forms.Application.RemoveMessageFilter(filterMiter)
                lspRoofMiterRunning = False
            End Try
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in RslvRoofMiter", ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Re-entry flag for tortetorRoofMiter. It is an instance field, so it guards calls made on the
    ''' same Commands instance only.
    ''' </summary>
    Dim lspRoofMiterRunning As Boolean = False

#Region "garberen Remote"

    ''' <summary>
    ''' Opens the remote server palette when the license reports server rights; without them the
    ''' command does nothing. The availability check sits outside the Try.
    ''' </summary>
    <CommandMethod("tortetorServer", CommandFlags.Session)> Public Sub lspecServer()
        If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub
        Try
            If GarbeRen.Common.QLM.LicenseTools.IsServer(MyPlugin.thisApp.lv) Then

                GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen Remote - Remote")

                psServer.OpenPalette()

            Else

            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in lspecServer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the remote server directly, without opening the palette. It uses the same license
    ''' check as tortetorServer and does nothing without server rights.
    ''' </summary>
    <CommandMethod("tortetorStartServer", CommandFlags.Session)> Public Sub lspecStartServer()
        Try

            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            If GarbeRen.Common.QLM.LicenseTools.IsServer(MyPlugin.thisApp.lv) Then

                GarbeRen.Logging.LogService._logger.LogEvent("GarbeRen Remote - Start")

                psServer.StartServer()

            Else

            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in lspecStartServer", ex)
        End Try
    End Sub

#End Region

#Region "Option Browser Commands"

    ''' <summary>
    ''' Opens the option browser as a modeless window. Only one is allowed at a time, through
    ''' OptionBrowserTool.TortetorOptionBrowserRunning. The command requires a current project with
    ''' garberen.xml beside its project file.
    ''' </summary>
    <CommandMethod("tortetorOptionBrowser", CommandFlags.Session)>
    Public Sub tortetorOptionBrowser()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub
            If OptionBrowserTool.TortetorOptionBrowserRunning = True Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Option - Option Browser")

            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject = False Then
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

            ' Without garberen.xml beside the project file, the command ends silently.
            If System.IO.File.Exists(fi.DirectoryName & "\garberen.xml") = False Then
                Exit Sub
            End If

            Dim browserView As Common.Views.OptionBrowser = New Common.Views.OptionBrowser
            ' Making the AutoCAD main window the owner keeps the modeless browser above AutoCAD
            ' and ties it to that window.
            Dim helper = New WindowInteropHelper(browserView)
            helper.Owner = Core.Application.MainWindow.Handle
            ' The running flag is set before Show, so a second call made while the window is
            ' opening is already refused.
            OptionBrowserTool.TortetorOptionBrowserRunning = True
            browserView.Show()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorOptionBrowser", ex)
        End Try
    End Sub

#End Region


#Region "Monitor Commands"
    ''' <summary>
    ''' Opens the remote monitor window modelessly, owned by the AutoCAD main window. It is guarded
    ''' by psServer.TortetorRemoteMonitorRunning so only one monitor runs.
    ''' </summary>
    <CommandMethod("tortetorRemoteMonitor", CommandFlags.Session)>
    Public Sub tortetorRemoteMonitor()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False) = False Then Exit Sub
            If psServer.TortetorRemoteMonitorRunning = True Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Solve - GarbeRen Remote Monitor")

            If Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject = False Then
                System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Dim monitorView As Views.ServerMonitor = New Views.ServerMonitor
            Dim helper = New WindowInteropHelper(monitorView)
            helper.Owner = Core.Application.MainWindow.Handle
            psServer.TortetorRemoteMonitorRunning = True
            ' The monitor is loaded with RefreshAll before it becomes visible.
            monitorView.RefreshAll()
            monitorView.Show()
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorRemoteMonitor", ex)
        End Try
    End Sub

#End Region


#Region "Poly Commands"

    ''' <summary>
    ''' Runs the polyline preview only for polylines the user picks, passing PreviewPartial to the
    ''' shared routine.
    ''' </summary>
    <CommandMethod("tortetorPolyPartial", CommandFlags.Session)> Public Sub tortetorPolyPartialDrawing()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Solve - Poly Partial")

            ProcessPolyPreviewDrawing(GarbeRen.Acad.Common.Enums.PreviewMode.PreviewPartial)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorPolyPartialDrawing", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the polyline preview for all option packages chosen in the solve dialog, passing
    ''' PreviewAll to the shared routine.
    ''' </summary>
    <CommandMethod("tortetorPolyPreview", CommandFlags.Session)> Public Sub tortetorPolyPreviewDrawing()
        Try
            If MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, True) = False Then Exit Sub

            GarbeRen.Logging.LogService._logger.LogEvent("Solve - Poly Preview")

            ProcessPolyPreviewDrawing(GarbeRen.Acad.Common.Enums.PreviewMode.PreviewAll)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorPolyPreviewDrawing", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared body of the two preview commands. It checks the project, the membership of the
    ''' drawing and the file category, and saves the drawing if it has changes. It then collects
    ''' selections according to mode and hands them to MainPolyReview. AutoCAD runtime errors are
    ''' logged as warnings rather than treated as critical.
    ''' </summary>
    Sub ProcessPolyPreviewDrawing(mode As Acad.Common.Enums.PreviewMode)
        Dim projectManager As Project.ProjectBaseManager = Project.ProjectBaseServices.Service.ProjectManager

        Dim dwg As Database = HostApplicationServices.WorkingDatabase

        If projectManager.HasCurrentProject Then

            Try
                '' Get project
                Dim prj As Project.Project = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path)

                '' Check if dwg belongs to active project
                If prj.FileBelongToProject(dwg) Then
                    Dim pf As Project.ProjectFile = prj.GetFile(dwg)

                    If pf.FileCategory = Project.FileCategory.Element OrElse pf.FileCategory = Project.FileCategory.Construct OrElse pf.FileCategory = Project.FileCategory.View Then

                        Dim fi = New System.IO.FileInfo(Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                        Dim lspecFile As String = fi.DirectoryName & "\garberen.xml"
                        ' Per-user file name, built the same way as in tortetorSolveProject; only
                        ' the PreviewAll path writes to it.
                        Dim lspecfileRecvr As String = lspecFile.Replace("garberen.xml", "garberen-" & Environment.UserName & ".xml")

                        Dim curDbMod As Object = Core.Application.GetSystemVariable("DBMOD")
                        ' A modified drawing is saved under its own name before previewing, so a
                        ' later close needs no save prompt. The second argument asks SaveAs to
                        ' keep a backup of the previous file.
                        If Convert.ToInt16(curDbMod) <> 0 Then
                            '' File can be closed without prompting to save when starting a tool.
                            Using docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = DocumentManager.MdiActiveDocument.LockDocument
                                dwg.SaveAs(DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027, dwg.SecurityParameters)

                            End Using
                        End If

                        Dim listPolylineSelected As List(Of Polyline) = New List(Of Polyline)
                        Select Case mode
                            Case GarbeRen.Acad.Common.Enums.PreviewMode.PreviewAll
                                listPolylineSelected = New List(Of Polyline)

                                '' Get option groups and their selected options for project sol set
                                Dim dlg = New Acad.Common.Views.SolveDrawing()
                                ' IsPreview switches the solve dialog into preview use, and it is
                                ' pointed at the project's shared garberen.xml.
                                dlg.IsPreview = True
                                dlg.lspecFile = lspecFile
                                If Not System.IO.File.Exists(dlg.lspecFile) Then
                                    ' A missing garberen.xml is created here only after an
                                    ' existence check, using CreateNewFileIfDontExist.
                                    GarbeRen.Common.GarbeRenXml.CreateNewFileIfDontExist(dlg.lspecFile)
                                End If

                                Dim listXrefs As List(Of GarbeRen.Common.Models.FileModel) = ProjectTools.GetXrefs(dlg.lspecFile, HostApplicationServices.WorkingDatabase, prj).ToList()
                                ' Project files from garberen.xml are merged with the drawing's
                                ' xrefs, and every file is preselected with SelAllFiles(True).
                                dlg.Xrefs = ProjectTools.GetProjectFiles(dlg.lspecFile, fi.FullName, True, True, ProjectTools.GetXrefs(dlg.lspecFile, HostApplicationServices.WorkingDatabase, prj).ToList())
                                dlg.Xrefs.SelAllFiles(True)

                                If Core.Application.ShowModalWindow(dlg) Then
                                    '' Collect selected option packages
                                    Dim optPacks As List(Of GarbeRen.Common.Models.OptPackage) = New List(Of GarbeRen.Common.Models.OptPackage)
                                    ' Selected packages are gathered from every package group into
                                    ' optPacks.
                                    For Each packGroup As GarbeRen.Common.Models.OptPackageGroup In dlg.SelOptsControl.OptPackageGroups
                                        For Each pack As GarbeRen.Common.Models.OptPackage In packGroup.GetSelPacks
                                            optPacks.Add(pack)
                                        Next
                                    Next

                                    '' Save opts selected in xml file for user, for updates
                                    Dim optSels As List(Of GarbeRen.Common.Models.OptSel) = New List(Of GarbeRen.Common.Models.OptSel)
                                    ' The selected options of every group are flattened into one
                                    ' list, which is both saved and passed on.
                                    For Each grp As GarbeRen.Common.Models.OptGroup In dlg.SelOptsControl.OptGroups
                                        For Each sel As GarbeRen.Common.Models.OptSel In grp.GetSelOpts
                                            optSels.Add(sel)
                                        Next
                                    Next

                                    ' The user's choices are saved before "ALWAYS" is appended, so
                                    ' the per-user file never stores that entry, while the preview
                                    ' still receives it.
                                    GarbeRen.Common.GarbeRenXml.SaveUserOptSels(lspecfileRecvr, optSels)

                                    optSels.Add(New GarbeRen.Common.Models.OptSel("ALWAYS", "", False))

                                    MainPolyReview(pf, dwg, optSels, fi, mode, listPolylineSelected, lspecFile)
                                End If

                                Exit Select

                            Case GarbeRen.Acad.Common.Enums.PreviewMode.PreviewPartial
                                Dim optSels As List(Of GarbeRen.Common.Models.OptSel) = New List(Of GarbeRen.Common.Models.OptSel)

                                ' An empty or cancelled polyline pick ends the routine. Otherwise
                                ' the preview runs with an empty option list, because the partial
                                ' mode works from the picked polylines.
                                listPolylineSelected = UserInput.SelectMultiPolyline()
                                If listPolylineSelected Is Nothing OrElse listPolylineSelected.Count = 0 Then
                                    Exit Sub
                                Else
                                    MainPolyReview(pf, dwg, optSels, fi, mode, listPolylineSelected, lspecFile)
                                End If

                                Exit Select

                        End Select
                    Else
                        System.Windows.MessageBox.Show("Drawing must be an Element, Construct or View.", "Not Element, Constrcut or View.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                    End If
                Else
                    System.Windows.MessageBox.Show("Current drawing does not belong to project.", "Does not belong to project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
        Else
            System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
        End If
    End Sub


    ''' <summary>
    ''' Runs one preview pass inside an undo group. For non-View drawings it saves layer data first.
    ''' It then marks an undo point, clears labels, and prepares the data. If preparation fails it
    ''' undoes back to the mark; otherwise it opens the preview palette. Finally it restores the
    ''' saved layer data.
    ''' </summary>
    Sub MainPolyReview(pf As Project.ProjectFile, db As Database, optSels As List(Of GarbeRen.Common.Models.OptSel), apjFile As System.IO.FileInfo, mode As Acad.Common.Enums.PreviewMode, listPolylineSelected As List(Of Polyline), lspecfile As String)
        '' Save layer data for garberen.dwg
        Dim dt As DataTable = SolveTools.GetEmptyLayerDataTable
        ' View drawings skip both the layer snapshot here and the restore at the end.
        If pf.FileCategory <> Project.FileCategory.View Then
            ' The transaction is used only to read layer data into dt. It is disposed without
            ' Commit, so nothing is written through it.
            Using t As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction
                '' Save all layer data
                SolveTools.SaveLayerData(t, db, dt)
            End Using
        End If

        ' UNDO BEGIN and UNDO MARK are sent first so that UNDO BACK can roll the drawing back to
        ' this point if preparation fails.
        Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("UNDO BEGIN" & vbCr)
        Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("UNDO MARK" & vbCr)

        '' Delete all option labels
        Using docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = DocumentManager.MdiActiveDocument.LockDocument
            DwgTools.DeleteAllOptionLabels(DelTitles:=True)
        End Using

        Dim rtnObj As Boolean
        Using docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = DocumentManager.MdiActiveDocument.LockDocument
            ' PrepareData runs under a document lock because the routine is reached from
            ' session-context commands.
            rtnObj = Acad.Common.PreviewDrawingTool.PrepareData(listPolylineSelected, optSels, mode)
        End Using

        ' On failure the drawing is undone to the mark and the undo group is closed before
        ' returning; layer data is then not restored by this routine.
        If Not rtnObj Then
            Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("UNDO BACK" & vbCr)
            Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("UNDO END" & vbCr)
            Exit Sub
        End If

        Dim previewViewModel As Acad.Common.ViewModel.PreviewDrawingViewModel

        previewViewModel = New Acad.Common.ViewModel.PreviewDrawingViewModel(optSels)
        ' The view model gets the garberen.xml path rebuilt from the project file's folder, the
        ' same path callers pass in as lspecfile.
        previewViewModel.lspecFile = apjFile.DirectoryName & "\garberen.xml"
        previewViewModel.Mode = mode

        ' The layer data restore below runs right after this call returns.
        Acad.Common.PreviewDrawingTool.OpenPaletteTestSolvePolyOption(previewViewModel)

        If pf.FileCategory <> Project.FileCategory.View Then
            '' Restore layer data

            Using docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = DocumentManager.MdiActiveDocument.LockDocument
                ' Layer states saved before the preview are written back, using the garberen.xml
                ' path passed in.
                SolveTools.RestoreAllLayerData(lspecfile, dt)
            End Using
        End If

    End Sub

#End Region
#Region "Dimension Group Commands"

    ''' <summary>
    ''' Turns dimension groups off by passing 0 to OpenDimGroupDlg. This command and the turn-on
    ''' command skip the availability check.
    ''' </summary>
    <CommandMethod("tortetorTurnOffDimensionGroup")> Public Sub tortetorTurnOffDimensionGroup()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("Label - Off Dimension")

            OpenDimGroupDlg(0)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorTurnOffDimensionGroup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns dimension groups on by passing 1 to OpenDimGroupDlg.
    ''' </summary>
    <CommandMethod("tortetorTurnOnDimensionGroup")> Public Sub tortetorTurnOnDimensionGroup()
        Try
            GarbeRen.Logging.LogService._logger.LogEvent("Label - On Dimension")

            OpenDimGroupDlg(1)

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorTurnOnDimensionGroup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the dimension group dialog and applies OnOff to each checked group by name. Only 1
    ''' means on; any other value titles the dialog as "Turn Off" and is passed unchanged to
    ''' SetVisibleRotateDim.
    ''' </summary>
    Public Sub OpenDimGroupDlg(OnOff As Integer)
        Dim groupDlg = New Views.DimGroupDlg()

        If OnOff = 1 Then
            groupDlg.Title = "Turn On Dimension Group"
        Else
            groupDlg.Title = "Turn Off Dimension Group"
        End If

        ' With no groups to list, the dialog is never shown and the result is False. A dialog
        ' closed without a result also counts as false in the If below.
        Dim result As Boolean? = If(groupDlg.CheckBoxItems.Count > 0, groupDlg.ShowDialog(), False)
        If result Then
            For Each levelDim As Acad.Common.Models.GroupLevelDim In groupDlg.CheckBoxItems
                ' Unchecked groups are left as they are; only checked ones are changed.
                If levelDim.IsChecked Then
                    Acad.Common.DwgTools.SetVisibleRotateDim(levelDim.Name, OnOff)
                End If
            Next
        End If
    End Sub

#End Region


#Region "Beta"
    ''' <summary>
    ''' Shows the file version of the running assembly, for beta builds only; in other builds the
    ''' command returns without logging.
    ''' </summary>
    <CommandMethod("tortetorBeta")> Public Sub tortetorBeta()

        Try
            If Not MyPlugin.thisApp.isBeta Then
                Exit Sub
            End If
            GarbeRen.Logging.LogService._logger.LogEvent("Beta")

            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            ' The version comes from the file's version resource at the assembly's location, not
            ' from the assembly version.
            Dim fvi As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(asm.Location)

            System.Windows.MessageBox.Show("You are using GarbeRen Beta Version: " & fvi.FileVersion, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException("Unhandled exception in tortetorBeta", ex)
        End Try
    End Sub

#End Region
End Class
