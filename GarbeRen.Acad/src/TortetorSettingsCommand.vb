' Builds, shows and saves the project settings dialog for the current project. Callers first check
' availability and that a project is open. They then build a Settings view from stored
' ProjectSettings, fill it with per-drawing data from every open drawing in the project, and pass
' it to FinalizeSettings. FinalizeSettings shows it modally and, on OK, writes values back to the
' project's garberen.xml, the drawings and the application settings. The Settings instance is the
' only state shared between these steps. The class holds no fields of its own.
Imports System.IO
Imports System.Windows
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Enums
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils
Imports GarbeRen.Acad.Common.ViewModels
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

''' <summary>
''' Public steps for a settings command, meant to be called in the order InitializeSettings,
''' PopulateDocumentSettings, FinalizeSettings, passing the same Settings instance through.
''' </summary>
Public Class TortetorSettingsCommand
    Public Function IsCommandAvailable() As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(IsCommandAvailable)}",Nothing)
        Return MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.GarbeRenSettings, False)
    End Function


    Public Function ProjectHasCurrent() As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(ProjectHasCurrent)}",Nothing)
        ' Check this before GetCurrentProject or GetGarbeRenFilePath, both of which read
        ' CurrentProjectFileName.Path.
        Return ProjectBaseServices.Service.ProjectManager.HasCurrentProject
    End Function

    Public Sub ShowNoProjectMessage()
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(ShowNoProjectMessage)}",Nothing)
        MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    End Sub

    Public Function GetCurrentProject() As Project
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(GetCurrentProject)}",Nothing)
        Dim pm As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        ' Opens the current project read-only, by the file path of the current project.
        Return pm.OpenProject(OpenMode.ForRead, pm.CurrentProjectFileName.Path)
    End Function

    Public Function GetGarbeRenFilePath() As String
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(GetGarbeRenFilePath)}",Nothing)
        ' The settings file sits beside the project file, so a project at ...\Jobs\A\proj.apj
        ' gives ...\Jobs\A\garberen.xml.
        Dim fi As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Return $"{fi.DirectoryName}\garberen.xml"
    End Function

    Public Function InitializeSettings(lspecfile As String,
                                       ps As ProjectSettings) As Views.Settings
        
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(InitializeSettings)}",Nothing)
        Dim v As New Settings
        v.lspecFile = lspecfile
        v.OriginalProjectSettings = ps
        ' Both unit view models are created with an IMPERIAL unit type, and stored values are in
        ' feet, converted below for display according to the project unit.
        v.CenterLabelMaxObjectExtents = New UnitViewModel(DisplayUnit.IMPERIAL)
        v.GroupLabelsMaxObjectDistance = New UnitViewModel(DisplayUnit.IMPERIAL)
        v.IsRotatedPlan = ps.IsRotatedPlan
        Dim tmpProjSets As New ProjectSettings(ps.IsRotatedPlan, ps.CenterLabelMaxObjectExtents, ps.GroupLabelsMaxObjectDistance, True, "", True)
        v.CenterLabelMaxObjectExtents.UserInputValue = ConverterUnitUtils.FromFeetToDisplayValue(ps.CenterLabelMaxObjectExtents, ConverterUnitUtils.GetProjectUnit(), v.CenterLabelMaxObjectExtents.UnitType)
        v.GroupLabelsMaxObjectDistance.UserInputValue = ConverterUnitUtils.FromFeetToDisplayValue(ps.GroupLabelsMaxObjectDistance, ConverterUnitUtils.GetProjectUnit(), v.CenterLabelMaxObjectExtents.UnitType)
        ' The hint is set only for imperial projects, so other projects keep the view model's
        ' default hint.
        If ConverterUnitUtils.GetProjectUnit() = DisplayUnit.IMPERIAL Then
            v.CenterLabelMaxObjectExtents.Hint = "Enter values in decimal feet without the feet symbol."
            v.GroupLabelsMaxObjectDistance.Hint = v.CenterLabelMaxObjectExtents.Hint
        End If

        Return v
    End Function

    Public Sub PopulateDocumentSettings(prj As Project, v As Settings)
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(PopulateDocumentSettings)}",Nothing)
        ' The active document at entry is the reference for which per-drawing entry is preselected
        ' in the dialog.
        Dim docBackup As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim mustCleanup As Boolean = False

        For Each d As Document In Core.Application.DocumentManager
            If prj.FileBelongToProject(d.Database) Then
                ' Drawings filed under the solved or option-set categories contribute no entries
                ' to any of the three lists.
                If IsSolvedOrOptionSetCategory(prj, d) Then
                    Continue For
                End If
                ProcessDocumentSettings(d, v, docBackup)
            End If
        Next

        If mustCleanup Then
            Core.Application.DocumentManager.MdiActiveDocument = docBackup
        End If

        ' Falls back to the first auto-dim entry when the active drawing produced none, e.g. when
        ' it is not part of the project; with no entries at all SelAutoDim stays Nothing.
        If v.SelAutoDim Is Nothing AndAlso v.AutoDims.Count > 0 Then
            v.SelAutoDim = v.AutoDims(0)
        End If
    End Sub

    Private Sub ProcessDocumentSettings(doc As Document, v As Settings, docBackup As Document)
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(ProcessDocumentSettings)}",Nothing)
        ' Each processed drawing adds exactly one entry to each of AutoDims, SolveBlockSettings
        ' and LayerOptionSettings, so the three lists stay index-aligned by drawing.
        Dim ads = DwgTools.GetAutoDimSettings(doc, True)
        UpdateAutoDimSettings(ads)
        v.AutoDims.Add(ads)

        ' Preselects this drawing's entry when its file name matches the active drawing's,
        ' compared case-insensitively.
        If IsActiveDocument(ads.Document.Database.Filename, docBackup.Database.Filename) Then
            v.SelAutoDim = ads
        End If

        Dim sbs As New SolveBlockSettings(doc)
        ' The solve blocks are wrapped in an ObservableCollection so the dialog can add or remove
        ' items and raise change notifications.
        sbs.SolveBlocks = New ObjectModel.ObservableCollection(Of SolveBlock)(DwgTools.GetSolveBlocks(doc, True))
        v.SolveBlockSettings.Add(sbs)

        If IsActiveDocument(sbs.Document.Database.Filename, Core.Application.DocumentManager.MdiActiveDocument.Database.Filename) Then
            v.SelSolveBlockSetting = sbs
        End If

        Dim layerOptionsSettings As New LayerOptionSettings(doc)
        ' Dependent layers (IsDependent, i.e. xref-dependent) are left out, so only the drawing's
        ' own layers are offered.
        layerOptionsSettings.Layers = New ObjectModel.ObservableCollection(Of LayerModel)(GetNonDependentLayers(doc.Database))
        UpdateLayerOptionsDescriptions(layerOptionsSettings)
        v.LayerOptionSettings.Add(layerOptionsSettings)

        If IsActiveDocument(layerOptionsSettings.Document.Database.Filename, Core.Application.DocumentManager.MdiActiveDocument.Database.Filename) Then
            v.SelLayerOptionSetting = layerOptionsSettings
        End If
    End Sub

    Private Function IsSolvedOrOptionSetCategory(prj As Project, doc As Document) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(IsSolvedOrOptionSetCategory)}",Nothing)
        Dim pf = prj.GetFile(doc.Database)
        ' Only the top-level category counts: a RelativeCategory of "X\Sub" yields "X", and an
        ' empty category yields an empty string that matches neither constant.
        Dim category = pf.RelativeCategory.Split("\"c)(0)
        Return category = GarbeRen.Common.GarbeRenDefaults.SolvedCategory OrElse category = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory
    End Function

    Private Sub UpdateAutoDimSettings(ads As AutoDimSettings)
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(UpdateAutoDimSettings)}",Nothing)
        ' The UseGroupAutoDim flag decides whether the per-group selections or the single layer
        ' and style selections are re-bound.
        If ads.UseGroupAutoDim Then
            UpdateGroupAutoDimSettings(ads)
        Else
            UpdateSingleAutoDimSettings(ads)
        End If
    End Sub

    Private Sub UpdateGroupAutoDimSettings(ads As AutoDimSettings)
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(UpdateGroupAutoDimSettings)}",Nothing)
        ' Re-binds each group's selected layer, style and level to the object with the same name
        ' in the lists the group now shows, so selection and list hold the same instances.
        For Each g As GroupAutoDimension In ads.ListGroupAutoDimension
            g.Layers = ads.Layers
            g.Styles = ads.DimStyles
            ' When no item has the selected name, the old selection object is kept unchanged.
            If g.Layers.Any(Function(x) x.Name = g.SelLayer.Name) Then
                g.SelLayer = g.Layers.Where(Function(x) x.Name = g.SelLayer.Name).FirstOrDefault
            End If
            If g.Styles.Any(Function(x) x.Name = g.SelStyle.Name) Then
                g.SelStyle = g.Styles.Where(Function(x) x.Name = g.SelStyle.Name).FirstOrDefault
            End If
            ' Unlike layers and styles, the group's Levels list is not replaced here; only
            ' SelLevel is matched against it.
            If g.Levels.Any(Function(x) x.Name = g.SelLevel.Name) Then
                g.SelLevel = g.Levels.Where(Function(x) x.Name = g.SelLevel.Name).FirstOrDefault
            End If
        Next
    End Sub

    Private Sub UpdateSingleAutoDimSettings(ads As AutoDimSettings)
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(UpdateSingleAutoDimSettings)}",Nothing)
        ' The first layer with a matching name replaces AutoDimLayer; if none matches, the
        ' original object stays.
        For Each l In ads.Layers
            If l.Name = ads.AutoDimLayer.Name Then
                ads.AutoDimLayer = l
                Exit For
            End If
        Next

        For Each st In ads.DimStyles
            If st.Name = ads.DimStyle.Name Then
                ads.DimStyle = st
                Exit For
            End If
        Next
    End Sub

    Private Function IsActiveDocument(filename As String, docBackupFilename As String) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(IsActiveDocument)}",Nothing)
        ' Compares through ToLower, so "A.DWG" and "a.dwg" count as the same document, and two
        ' empty file names also count as equal.
        Return filename.ToLower = docBackupFilename.ToLower
    End Function

    Private Function GetNonDependentLayers(db As Database) As List(Of LayerModel)
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(GetNonDependentLayers)}",Nothing)
        Dim returnvar As New List(Of LayerModel)
        For Each layer In DwgTools.GetLayers(db, True)
            If layer.LayerTableRecord.IsDependent Then
                Continue For
            End If
            returnvar.Add(layer)
        Next
        Return returnvar
    End Function


    Private Sub UpdateLayerOptionsDescriptions(los As LayerOptionSettings)
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(UpdateLayerOptionsDescriptions)}",Nothing)
        For Each l In los.Layers
            Dim lo As LayerOpt = DwgTools.GetLayerOpt(l.LayerTableRecord)
            ' Layers without an option or with an empty rule keep whatever description they
            ' already had.
            If lo Is Nothing OrElse String.IsNullOrEmpty(lo.Rule) Then
                Continue For
            End If
            Dim lopt As String = "Keep If: " & lo.Rule
            ' The else part is added only when both the else rule and the else layer name are
            ' non-empty. For example, rule "A", else rule "B" and layer "L1" give "Keep If: A Else
            ' If: B Then: L1".
            If Not String.IsNullOrEmpty(lo.ElseIfRule) AndAlso Not String.IsNullOrEmpty(lo.ElseIfLayer.Name) Then
                lopt &= " Else If: " & lo.ElseIfRule & " Then: " & lo.ElseIfLayer.Name
            End If
            l.LayerOptDescription = lopt
        Next
    End Sub

    Public Sub FinalizeSettings(lspecfile As String,
                           v As Views.Settings,
                           tmpProjSets As ProjectSettings)
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(FinalizeSettings)}",Nothing)
        ' Lot exclude folders and lot sheets are read from the settings file just before the
        ' dialog opens, so the dialog starts from the saved state.
        v.LotExcludeFolders = New ObjectModel.ObservableCollection(Of DirectoryInfo)(GarbeRenXml.GetLotExcludeFolders(lspecfile))
        v.LotSheets = New ObjectModel.ObservableCollection(Of LotSheet)(GarbeRenXml.GetLotSheets(lspecfile))
        'Have to call from command to prevent freeze.
        If Core.Application.ShowModalWindow(v) = True Then
            'Save global settings to settings file. 
            GarbeRen.Acad.Common.GarbeRenDefaults.SaveAcadSetting(GarbeRen.Acad.Common.GarbeRenDefaults.ServerSectionName, GarbeRen.Acad.Common.GarbeRenDefaults.DefaultNotifyEmailAddressSettingName, v.DefaultNotifyEmailAddress)

            'backto garberen.xml
            tmpProjSets.CenterLabelMaxObjectExtents = ConverterUnitUtils.FromDisplayToFeetValue(v.CenterLabelMaxObjectExtents.UserInputValue,
                                                                                                ConverterUnitUtils.GetProjectUnit(),
                                                                                                v.CenterLabelMaxObjectExtents.UnitType)

            ' Converts the dialog values back to feet, the reverse of the conversion in
            ' InitializeSettings, before writing them into tmpProjSets.
            tmpProjSets.GroupLabelsMaxObjectDistance = ConverterUnitUtils.FromDisplayToFeetValue(v.GroupLabelsMaxObjectDistance.UserInputValue,
                                                                                                ConverterUnitUtils.GetProjectUnit(),
                                                                                                v.GroupLabelsMaxObjectDistance.UnitType)
            ' tmpProjSets is updated only in these three values; its other values are saved as the
            ' caller passed them in.
            tmpProjSets.IsRotatedPlan = v.IsRotatedPlan
            ' Everything after this point runs only if the project settings were written. A failed
            ' save leaves the drawings, the lot lists and the cleanup and priority settings
            ' untouched, while the notify email address has already been saved.
            If GarbeRenXml.SaveProjectSettings(lspecfile, tmpProjSets) Then
                SaveDocumentSettings(v)
                'Save lot exclude folder.
                GarbeRenXml.SaveLotExcludeFolders(lspecfile, v.LotExcludeFolders.ToList)
                ' Both lot lists are written back in full from the dialog's collections, replacing
                ' what was read before the dialog opened.
                GarbeRenXml.SaveLotSheets(lspecfile, v.LotSheets.ToList)
                'Save source drawing cleanup to settings file.
                GarbeRen.Acad.Common.GarbeRenDefaults.SaveAcadSetting(GarbeRen.Acad.Common.GarbeRenDefaults.ServerSectionName, GarbeRen.Acad.Common.GarbeRenDefaults.SourceDrawingCleanupSettingName, CStr(CInt(v.SelSourceDrawingCleanup)))
                ' Enum selections are stored as their integer value in text, so an enum value of 2
                ' is saved as "2".
                GarbeRen.Acad.Common.GarbeRenDefaults.SaveAcadSetting(GarbeRen.Acad.Common.GarbeRenDefaults.ServerSectionName, GarbeRen.Acad.Common.GarbeRenDefaults.GlobalPrioritySettingName, CStr(CInt(v.SelGlobalPriority)))
            End If
        End If
    End Sub

    Private Sub SaveDocumentSettings(v As Settings)
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(SaveDocumentSettings)}",Nothing)
        For Each ads As AutoDimSettings In v.AutoDims
            ' Read-only drawings are skipped, so their auto-dim edits from the dialog are not
            ' written.
            If Not ads.Document.IsReadOnly Then
                DwgTools.SaveAutoDimSettings(ads)
            End If
        Next

        For Each sbs As SolveBlockSettings In v.SolveBlockSettings
            ' Solve-block edits are likewise written only to drawings that are not read-only.
            If Not sbs.Document.IsReadOnly Then
                DwgTools.SaveSolveBlocks(sbs)
            End If
        Next
    End Sub

    Public Sub RefreshPanels()
        LogService._logger.LogDebug($"{NameOf(TortetorSettingsCommand)}.{NameOf(RefreshPanels)}",Nothing)
        psGarbeRen.RefreshAll()
        psServer.RefreshAll()
    End Sub

End Class
