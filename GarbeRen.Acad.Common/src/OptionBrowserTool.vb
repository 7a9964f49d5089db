' Removes and edits option data stored in drawings and in an XML spec file, for an option browser
' window. The drawing procedures share one sequence. They build an absolute DWG path from the
' current project's location, then either reuse a matching open document or read the file into a
' side database. They lock the document when it is open, write or delete an extension dictionary
' on entities or a layer table record, and save. Finally they release the lock or dispose the side
' database. The file option, solve routine and lot sheet procedures change elements of the spec
' file through XDocument. Most successful paths end with RefreshAll on the view model so the
' browser reloads.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Internal
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.ViewModel
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Module OptionBrowserTool
    ''' <summary>
    ''' Public module-level flag that starts False; because it lives in a Module it is reachable
    ''' unqualified from any code in the assembly.
    ''' </summary>
    Public TortetorOptionBrowserRunning As Boolean = False

    ''' <summary>
    ''' Deletes the extension dictionary for the tool's option type from every listed element,
    ''' rebuilds that type's labels when the drawing is open in the editor, then saves and
    ''' refreshes. An empty element list ends the call without saving or refreshing.
    ''' </summary>
    Public Sub RemoveMainOptionTool(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal optionTool As OptionTool, ByVal listElement As ObservableCollection(Of ElementModel))
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveMainOptionTool)} START")
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        ' Starts as an empty side database with no document attached, ready for ReadDwgFile; if
        ' the file turns out to be open already, this object is disposed and replaced by the
        ' document's database.
        Dim tmpDb As Database = New Database(False, True)
        Dim docLock As DocumentLock = Nothing
        Dim alreadyOpen As Boolean = False

        Dim dm As DocumentCollection = Application.DocumentManager
        Dim pjMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        ' The project is opened read-only only to reach its ProjectLocation, which anchors the
        ' relative file path of the tool.
        Dim pj As Project = pjMgr.OpenProject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, pjMgr.CurrentProjectFileName.Path)
        ' Every ".\" in the stored path is removed and the remainder is appended directly, with no
        ' separator inserted, so ProjectLocation must already end with one; e.g. "P:\Job\" plus
        ' ".\Plans\A.dwg" gives "P:\Job\Plans\A.dwg".
        Dim dwgFile = pj.Configuration.ProjectLocation & Replace(optionTool.FileModel.FilePath, ".\", String.Empty)
        Dim ent As Entity
        Dim ids As ObjectId
        Dim selEnts As New List(Of Entity)

        ' Open documents are matched by their database filename, compared in lower case, so a
        ' difference in letter case alone still counts as the same drawing.
        For Each doctmp As Document In dm
            If doctmp.Database.Filename.ToLower = dwgFile.ToLower Then
                alreadyOpen = True
                ' The unused side database is disposed before tmpDb is pointed at the open
                ' document's database, because it will not be referenced again.
                tmpDb.Dispose()
                tmpDb = doctmp.Database
                doc = doctmp
                Exit For ' Stop searching once we find the first match
            End If
        Next
        If alreadyOpen = True Then
            ' The matched document is made active before tmpDb is taken from the host's working
            ' database, so later label calls and the save act on the drawing shown in the editor.
            dm.MdiActiveDocument = doc
            tmpDb = HostApplicationServices.WorkingDatabase
        Else
            ' For a closed drawing, a locked or read-only file stops the operation here with a
            ' warning, before anything is read or changed.
            If DwgTools.IsDrawingLockedOrReadonly(New FileInfo(dwgFile)) Then
                MessageBox.Show("Drawing file is write protected", "Option Browser", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            ' Loads the file into the side database with read-and-all-share access, no code page
            ' conversion and no password; it is later saved back under the same filename.
            tmpDb.ReadDwgFile(dwgFile, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
        End If

        ' The side database is disposed only when this procedure created it; the database of an
        ' open document belongs to the editor and must stay alive.
        If listElement.Count < 1 Then
            If Not alreadyOpen Then tmpDb.Dispose()
            Exit Sub
        End If

        ' Each handle string is resolved to an ObjectId in tmpDb and opened for read inside its
        ' own short transaction; the resulting entities are collected in selEnts in list order.
        For Each el As ElementModel In listElement
            ids = DwgTools.GetObjectIdByHandle(el.Handle, tmpDb)
            Using trans As Transaction = tmpDb.TransactionManager.StartTransaction()
                ent = trans.GetObject(ids, OpenMode.ForRead)
                selEnts.Add(ent)
            End Using
        Next

        ' The counter serves two purposes: the first iteration takes the document lock and the
        ' last iteration saves and releases it.
        Dim i = 0
        For Each e As Entity In selEnts
            i += 1
            ' Only an open document needs a lock for writing, and it is taken once, on the first
            ' entity, then held until the final save.
            If alreadyOpen AndAlso i = 1 Then docLock = doc.LockDocument()

            ' Each case removes that type's extension dictionary. For an open drawing it also
            ' deletes every label of the type and regenerates them from the options that remain,
            ' so the labels match the removal. This label rebuild runs once per entity, so N
            ' entities rebuild the labels N times.
            Select Case optionTool.Type
                Case Enums.OptionToolType.ObjectOption
                    DwgTools.RemoveExtDict(e, GarbeRenDefaults.ObjectOptDictName, tmpDb)
                    If alreadyOpen Then
                        DwgTools.DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName)
                        DwgTools.AddAllObjectOptLabels(Nothing, False, tmpDb)
                    End If
                Case Enums.OptionToolType.PropertyOption
                    DwgTools.RemoveExtDict(e, GarbeRenDefaults.PropertyOptDictName, tmpDb)
                    If alreadyOpen Then
                        DwgTools.DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName)
                        DwgTools.AddAllPropertyOptLabels(Nothing, False, tmpDb)
                    End If
                Case Enums.OptionToolType.TextOption
                    DwgTools.RemoveExtDict(e, GarbeRenDefaults.TextOptDictName, tmpDb)
                    If alreadyOpen Then
                        DwgTools.DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName)
                        DwgTools.AddAllTextOptLabels(Nothing, False, tmpDb)
                    End If
                Case Enums.OptionToolType.LocationOption
                    DwgTools.RemoveExtDict(e, GarbeRenDefaults.LocationOptDictName, tmpDb)
                    If alreadyOpen Then
                        DwgTools.DeleteOptionLabels(GarbeRenDefaults.LocationOptionLabelDictName)
                        DwgTools.AddAllLocationOptLabels(Nothing, False, tmpDb)
                    End If
                Case Enums.OptionToolType.PolyOption
                    DwgTools.RemoveExtDict(e, GarbeRenDefaults.PolyOptDictName, tmpDb)
                    If alreadyOpen Then
                        ' Unlike the other cases, the poly case deletes two label dictionaries,
                        ' the label and the title, and passes tmpDb explicitly to the delete call.
                        DwgTools.DeleteOptionLabels(GarbeRenDefaults.PolyOptionLabelDictName, Nothing, tmpDb)
                        DwgTools.DeleteOptionLabels(GarbeRenDefaults.PolyOptionTitleDictName, Nothing, tmpDb)
                        DwgTools.AddAllPolyOptLabels(Nothing, False, tmpDb)
                    End If
            End Select

            ' When the counter reaches the number of entities, this is the last one, so saving and
            ' cleanup happen exactly once, after every dictionary has been removed.
            If i = selEnts.Count Then
                If alreadyOpen Then
                    ' DBMOD is nonzero while the drawing has unsaved changes; converted to Int16,
                    ' a nonzero value reads as True, so an unchanged drawing is not rewritten.
                    Dim dbmod = Application.GetSystemVariable("DBMOD")
                    If Convert.ToInt16(dbmod) Then
                        ' Saves over the active document's own name with the backup-and-rename
                        ' flag set, in the AC1027 format, keeping the database's security
                        ' parameters.
                        tmpDb.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027, tmpDb.SecurityParameters)
                    End If
                    ' The lock taken on the first entity is released only after the save, so the
                    ' changes and the write happen under one lock.
                    docLock.Dispose()
                Else
                    ' A side database is always written back over the file it was read from,
                    ' whether or not anything changed, and then disposed because this procedure
                    ' owns it.
                    tmpDb.SaveAs(tmpDb.Filename, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027)
                    tmpDb.Dispose()
                End If
            End If

        Next

        optionBrowserViewModel.RefreshAll()
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveMainOptionTool)} END")
    End Sub

    ''' <summary>
    ''' Removes the layer option dictionary from one layer table record, found by handle, using the
    ''' same open-or-read sequence. The save step runs for every option type, while only LayerOption
    ''' changes anything.
    ''' </summary>
    Public Sub RemoveLayerOptionInSettingDialog(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal optionTool As OptionTool, ByVal layer As LayerModel)
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveLayerOptionInSettingDialog)} START")
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim tmpDb As Database = New Database(False, True)
        Dim docLock As DocumentLock = Nothing
        Dim alreadyOpen As Boolean = False

        Dim dm As DocumentCollection = Application.DocumentManager
        Dim pjMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim pj As Project = pjMgr.OpenProject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, pjMgr.CurrentProjectFileName.Path)
        Dim dwgFile = pj.Configuration.ProjectLocation & Replace(optionTool.FileModel.FilePath, ".\", String.Empty)

        For Each doctmp As Document In dm
            If doctmp.Database.Filename.ToLower = dwgFile.ToLower Then
                alreadyOpen = True
                tmpDb.Dispose()
                tmpDb = doctmp.Database
                doc = doctmp
                Exit For ' Stop searching once we find the first match
            End If
        Next
        If alreadyOpen = True Then
            dm.MdiActiveDocument = doc
            tmpDb = HostApplicationServices.WorkingDatabase
        Else
            If DwgTools.IsDrawingLockedOrReadonly(New FileInfo(dwgFile)) Then
                MessageBox.Show("Drawing file is write protected", "Option Browser", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            tmpDb.ReadDwgFile(dwgFile, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
        End If

        ' For an open document the lock is taken before the type check, so it is held for the
        ' removal and the save that follows.
        If alreadyOpen Then docLock = doc.LockDocument()

        Select Case optionTool.Type
            Case Enums.OptionToolType.LayerOption
                ' The layer model's record is replaced with the one resolved in tmpDb, so the
                ' removal below acts on the record from the database that will be saved.
                Dim layerTblRec = DwgTools.GetLayerTableRecordByHandle(layer.Handle, tmpDb)
                layer.LayerTableRecord = layerTblRec
                DwgTools.RemoveExtDict(Nothing, layer.LayerTableRecord, GarbeRenDefaults.LayerOptDictName, tmpDb)
        End Select

        ' The same save rule applies as for entities: an open drawing is saved only when DBMOD
        ' shows changes, and a side database is always saved and then disposed.
        If alreadyOpen Then
            Dim dbmod = Application.GetSystemVariable("DBMOD")
            If Convert.ToInt16(dbmod) Then
                tmpDb.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027, tmpDb.SecurityParameters)
            End If
            docLock.Dispose()
        Else
            tmpDb.SaveAs(tmpDb.Filename, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027)
            tmpDb.Dispose()
        End If

        optionBrowserViewModel.RefreshAll()
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveLayerOptionInSettingDialog)} END")
    End Sub

    ''' <summary>
    ''' Resolves the drawing of the currently selected option tool and hands control to the edit
    ''' handler for its type. The handler receives tmpDb, the document, the alreadyOpen flag and the
    ''' lock by reference, and it owns the save, the lock release and the disposal. Types other than
    ''' the five listed fall through with no action.
    ''' </summary>
    Public Sub EditMainOptionTool(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal listElement As ObservableCollection(Of ElementModel))
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(EditMainOptionTool)}")
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim tmpDb As Database = New Database(False, True)
        Dim docLock As DocumentLock = Nothing
        Dim alreadyOpen As Boolean = False

        Dim dm As DocumentCollection = Application.DocumentManager
        Dim pjMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim pj As Project = pjMgr.OpenProject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, pjMgr.CurrentProjectFileName.Path)
        ' The path comes from the view model's selected tool rather than from a parameter, so the
        ' selection must be set before this is called.
        Dim dwgFile = pj.Configuration.ProjectLocation & Replace(optionBrowserViewModel.Options.SelOptionTool.FileModel.FilePath, ".\", String.Empty)
        For Each doctmp As Document In dm
            If doctmp.Database.Filename.ToLower = dwgFile.ToLower Then
                alreadyOpen = True
                tmpDb.Dispose()
                tmpDb = doctmp.Database
                doc = doctmp
                Exit For
            End If
        Next
        If alreadyOpen = True Then
            dm.MdiActiveDocument = doc
            tmpDb = HostApplicationServices.WorkingDatabase
        Else
            If DwgTools.IsDrawingLockedOrReadonly(New FileInfo(dwgFile)) Then
                MessageBox.Show("Drawing file is write protected", "Option Browser", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            tmpDb.ReadDwgFile(dwgFile, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
        End If

        Select Case optionBrowserViewModel.Options.SelOptionTool.Type
            Case Enums.OptionToolType.ObjectOption
                HandleObjectOptionEdit(optionBrowserViewModel, listElement, tmpDb, doc, alreadyOpen, docLock)
            Case Enums.OptionToolType.PropertyOption
                HandlePropertyOptionEdit(optionBrowserViewModel, listElement, tmpDb, doc, alreadyOpen, docLock)
            Case Enums.OptionToolType.TextOption
                HandleTextOptionEdit(optionBrowserViewModel, listElement, tmpDb, doc, alreadyOpen, docLock)
            Case Enums.OptionToolType.PolyOption
                HandlePolyOptionEdit(optionBrowserViewModel, listElement, tmpDb, doc, alreadyOpen, docLock)
            Case Enums.OptionToolType.LocationOption
                HandleLocationOptionEdit(optionBrowserViewModel, listElement, tmpDb, doc, alreadyOpen, docLock)
        End Select
    End Sub

    ''' <summary>
    ''' Edits the object option of the listed entities. It builds the layer list, picks or creates
    ''' the option to edit, shows the EditObjectOpt dialog and, on OK, writes it to each covered
    ''' entity. On cancel a side database is disposed. Only AutoCAD runtime exceptions are caught;
    ''' they are logged and any lock taken is released.
    ''' </summary>
    Private Sub HandleObjectOptionEdit(optionBrowserViewModel As OptionBrowserViewModel, listElement As ObservableCollection(Of ElementModel), tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(HandleObjectOptionEdit)}")
        Dim selEnts As List(Of Entity) = GetSelectedEntities(listElement, tmpDb)
        Dim v As New EditObjectOpt With {
            .lspecFile = optionBrowserViewModel.LspecFile
        }
        ' The layer list is loaded before the empty check, so it is built even when the call then
        ' exits.
        v.Layers = GetLayersWithBlank(tmpDb)

        ' GetSelectedEntities returns one entity per element, so this exits exactly when the
        ' element list is empty; nothing is saved or refreshed on this path.
        If selEnts.Count < 1 Then Exit Sub

        v.ObjectOpt = GetObjectOptForSelection(selEnts, tmpDb)

        ' Replaces ElseIfLayer with the same-named instance from the list handed to the dialog, so
        ' the option refers to an object that is actually in that list rather than to a separate
        ' object with an equal name.
        SetElseIfLayer(v.ObjectOpt, v.Layers)
        ' This counts the entities attached to the chosen option; when several distinct options
        ' were found, it can be smaller than the selection.
        v.SelEntCount = v.ObjectOpt.Ents.Count
        ' The release-anchor control is offered only when every covered entity is anchored.
        v.ShowReleaseAnchor = CheckShowReleaseAnchor(v.ObjectOpt.Ents.ToList())

        Try
            If Application.ShowModalWindow(v) Then
                Dim freshData = False
                ' freshData is set by reference inside the save; the view model is refreshed only
                ' if at least one entity was written or cleared.
                SaveObjectOptEntities(v, selEnts, tmpDb, actDoc, alreadyOpen, ld, freshData)
                If freshData Then optionBrowserViewModel.RefreshAll()
            ElseIf Not alreadyOpen Then
                tmpDb.Dispose()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            ' After an error the lock is released if one was taken; the database is left as is.
            If ld IsNot Nothing Then ld.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Opens every listed handle for read, each in its own transaction, and returns the entities in
    ''' list order; an empty list gives an empty result.
    ''' </summary>
    Private Function GetSelectedEntities(listElement As ObservableCollection(Of ElementModel), tmpDb As Database) As List(Of Entity)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(GetSelectedEntities)}")
        Dim selEnts As New List(Of Entity)

        For Each el As ElementModel In listElement
            Dim ids As ObjectId = DwgTools.GetObjectIdByHandle(el.Handle, tmpDb)
            Using trans As Transaction = tmpDb.TransactionManager.StartTransaction()
                Dim ent As Entity = trans.GetObject(ids, OpenMode.ForRead)
                selEnts.Add(ent)
            End Using
        Next

        Return selEnts
    End Function

    ''' <summary>
    ''' Returns all layers from GetLayers(tmpDb, True) with an empty LayerModel inserted at index 0,
    ''' giving the dialog a blank first choice.
    ''' </summary>
    Private Function GetLayersWithBlank(tmpDb As Database) As ObservableCollection(Of LayerModel)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(GetLayersWithBlank)}")
        Dim layers = New ObservableCollection(Of LayerModel)(DwgTools.GetLayers(tmpDb, True))
        layers.Insert(0, New LayerModel())

        Return layers
    End Function

    ''' <summary>
    ''' With two or more entities the options are grouped and the user may be asked to choose; with
    ''' one, its own option is used. At least one entity is required, since selEnts(0) throws on an
    ''' empty list.
    ''' </summary>
    Private Function GetObjectOptForSelection(selEnts As List(Of Entity), tmpDb As Database) As ObjectOpt
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(GetObjectOptForSelection)}")
        If selEnts.Count > 1 Then
            Dim distinctObjectOpts = BuildDistinctObjectOpts(selEnts, tmpDb)
            Return SelectObjectOptFromDistinct(distinctObjectOpts, selEnts.Count)
        End If

        Return GetSingleObjectOpt(selEnts(0), tmpDb)
    End Function

    ''' <summary>
    ''' Groups the entities by equal object option. Each entity's stored option, or a blank one when
    ''' none is stored, is compared with the groups already built through FindDuplicate. The entity
    ''' then joins the matching group or starts a new one. For example, A and C with the same rule
    ''' and B with none give two groups: the rule with {A, C} and a blank option with {B}.
    ''' </summary>
    Private Function BuildDistinctObjectOpts(selEnts As List(Of Entity), tmpDb As Database) As List(Of ObjectOpt)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(BuildDistinctObjectOpts)}")
        Dim distinctObjectOpts As New List(Of ObjectOpt)

        For Each en As Entity In selEnts
            Dim objOpt = DwgTools.GetObjectOpt(en, tmpDb)
            If objOpt Is Nothing Then objOpt = New ObjectOpt()

            Dim objOptDup = objOpt.FindDuplicate(distinctObjectOpts)
            If objOptDup Is Nothing Then
                objOpt.Ents.Add(en)
                distinctObjectOpts.Add(objOpt)
            Else
                objOptDup.Ents.Add(en)
            End If
        Next

        Return distinctObjectOpts
    End Function

    Private Function SelectObjectOptFromDistinct(distinctOpts As List(Of ObjectOpt), selEntCount As Integer) As ObjectOpt
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(SelectObjectOptFromDistinct)}")
        ' A single group means every entity shares one option, so no chooser is shown.
        If distinctOpts.Count = 1 Then Return distinctOpts(0)
        If distinctOpts.Count > 1 Then
            Dim v As New SelObjectOpt() With {.ObjectOpts = New ObservableCollection(Of ObjectOpt)(distinctOpts)}
            v.SelEntCount = selEntCount
            ' Groups are ordered by entity count, largest first; this sorted collection replaces
            ' the unsorted one set in the initializer before the chooser opens.
            Dim sortedByEntCount As List(Of ObjectOpt) = distinctOpts.OrderByDescending(Function(opt) opt.Ents.Count).ToList()

            v.ObjectOpts = New ObservableCollection(Of ObjectOpt)(sortedByEntCount)

            ' On OK the user's chosen group is returned; on cancel control falls through to a new
            ' ObjectOpt that has no entities added to it.
            If Application.ShowModalWindow(v) Then
                Return v.SelObjOpt
            End If
        End If

        Return New ObjectOpt
    End Function

    ''' <summary>
    ''' Uses the entity's stored option, or a new one whose Ent is set to the entity, and in both
    ''' cases appends the entity to Ents so the save loop will reach it.
    ''' </summary>
    Private Function GetSingleObjectOpt(ent As Entity, tmpDb As Database) As ObjectOpt
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(GetSingleObjectOpt)}")
        Dim obOpt = DwgTools.GetObjectOpt(ent, tmpDb)
        If obOpt Is Nothing Then
            Dim newObjOpt As New ObjectOpt()
            newObjOpt.Ent = ent
            newObjOpt.Ents.Add(ent)
            Return newObjOpt
        End If

        obOpt.Ents.Add(ent)
        Return obOpt
    End Function

    ''' <summary>
    ''' Looks for a layer with the same name; if none matches, or ElseIfLayer is Nothing, the option
    ''' keeps its current value.
    ''' </summary>
    Private Sub SetElseIfLayer(objOpt As ObjectOpt, layers As ObservableCollection(Of LayerModel))
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(SetElseIfLayer)}")
        If objOpt.ElseIfLayer IsNot Nothing Then
            For Each layer In layers
                If layer.Name = objOpt.ElseIfLayer.Name Then
                    objOpt.ElseIfLayer = layer
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns False at the first entity that is not anchored, otherwise True; an empty list also
    ''' gives True.
    ''' </summary>
    Private Function CheckShowReleaseAnchor(ents As List(Of Entity)) As Boolean
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(CheckShowReleaseAnchor)}")
        For Each e In ents
            If Not DwgTools.IsAnchored(e) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Iterates the entities attached to the edited option, not the whole selection, so when one of
    ''' several groups was chosen, only that group's entities are written. The 1-based counter lets
    ''' the first call take the lock and the last call finalize.
    ''' </summary>
    Private Sub SaveObjectOptEntities(v As EditObjectOpt, selEnts As List(Of Entity), tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock, ByRef freshData As Boolean)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(SaveObjectOptEntities)}")
        Dim i = 0
        For Each ent In v.ObjectOpt.Ents
            i += 1
            HandleObjectOptEntity(ent, v, tmpDb, actDoc, alreadyOpen, ld, i, freshData)

            If i = v.ObjectOpt.Ents.Count Then
                FinalizeObjectOptSave(v, tmpDb, actDoc, alreadyOpen, ld)
            End If
        Next
    End Sub

    ''' <summary>
    ''' An empty Rule means the user cleared the option, so the dictionary is removed; otherwise the
    ''' option is written. Either outcome marks the data as changed.
    ''' </summary>
    Private Sub HandleObjectOptEntity(ent As Entity, v As EditObjectOpt, tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock, count As Integer, ByRef freshData As Boolean)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(HandleObjectOptEntity)}")
        If alreadyOpen AndAlso count = 1 Then ld = actDoc.LockDocument()

        If String.IsNullOrEmpty(v.ObjectOpt.Rule) Then
            DwgTools.RemoveExtDict(ent, GarbeRenDefaults.ObjectOptDictName, tmpDb)
            freshData = True
        Else
            DwgTools.SaveObjectOpt(ent, v.ObjectOpt, tmpDb)
            freshData = True
        End If
    End Sub

    ''' <summary>
    ''' For an open drawing with unsaved changes, this refreshes the labels of the edited option and
    ''' saves over the active document's name; it then releases the lock taken on the first entity.
    ''' A side database is always saved to its own file and disposed.
    ''' </summary>
    Private Sub FinalizeObjectOptSave(v As EditObjectOpt, tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(FinalizeObjectOptSave)}")
        If alreadyOpen Then
            Dim dbmod = Application.GetSystemVariable("DBMOD")
            If Convert.ToInt16(dbmod) Then
                Dim objectOptList As New List(Of ObjectOpt)
                objectOptList.Add(v.ObjectOpt)
                DwgTools.RefreshObjectOptLabels(objectOptList, tmpDb)
                tmpDb.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027, tmpDb.SecurityParameters)
            End If
            ld.Dispose()
        Else
            tmpDb.SaveAs(tmpDb.Filename, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027)
            tmpDb.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Edits the property option of the listed entities. It chooses the option, lists the
    ''' properties of the option's representative entity, marks values that differ across the
    ''' covered entities and re-links saved conditions to that list, then shows EditPropertyOpt. On
    ''' OK it saves and always refreshes; on cancel it disposes a side database.
    ''' </summary>
    Private Sub HandlePropertyOptionEdit(optionBrowserViewModel As OptionBrowserViewModel, listElement As ObservableCollection(Of ElementModel), tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(HandlePropertyOptionEdit)}")
        If listElement.Count < 1 Then Exit Sub
        Dim selEnts As List(Of Entity) = GetSelectedEntities(listElement, tmpDb)
        Dim v As New EditPropertyOpt() With {
            .lspecFile = optionBrowserViewModel.LspecFile
        }

        v.PropertyOpt = GetPropertyOptForSelection(selEnts, tmpDb)

        ' Properties are read from the option's single Ent, the representative entity, so the list
        ' shows that entity's values before they are compared with the others.
        v.PropertyOpt.Properties = New ObservableCollection(Of PropertyModel)(DwgTools.GetPropListByEntity(v.PropertyOpt.Ent, tmpDb))
        v.SelEntCount = v.PropertyOpt.Ents.Count

        ' Check if a property is different among selected entities
        SetVariesFlagForProperties(v.PropertyOpt.Properties, v.PropertyOpt.Ents.ToList(), tmpDb)
        v.PropertyOpt.IsLoading = True ' So reset conds do not fire property changed
        ' This must follow the property reload, because it re-links each condition to an instance
        ' in the new list by name.
        SetSelectedPropertyForConditions(v.PropertyOpt.Conditions, v.PropertyOpt.Properties)
        v.PropertyOpt.IsLoading = False ' So reset conds do not fire property changed

        Try
            If Application.ShowModalWindow(v) Then
                ' Unlike the object option path, the refresh here does not depend on a changed
                ' flag; it follows every confirmed dialog.
                SavePropertyOptEntities(v, tmpDb, actDoc, alreadyOpen, ld)
                optionBrowserViewModel.RefreshAll()
            ElseIf Not alreadyOpen Then
                tmpDb.Dispose()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            If ld IsNot Nothing Then ld.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same branching as the object option: two or more entities are grouped and possibly chosen
    ''' from, one entity uses its own option, and an empty list cannot be handled.
    ''' </summary>
    Private Function GetPropertyOptForSelection(selEnts As List(Of Entity), tmpDb As Database) As PropertyOpt
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(GetPropertyOptForSelection)}")
        If selEnts.Count > 1 Then
            Dim distinctPropOpts = BuildDistinctPropertyOpts(selEnts, tmpDb)
            Return SelectPropertyOptFromDistinct(distinctPropOpts, selEnts.Count)
        Else
            Return GetSinglePropertyOpt(selEnts(0), tmpDb)
        End If
    End Function

    Private Function BuildDistinctPropertyOpts(selEnts As List(Of Entity), tmpDb As Database) As List(Of PropertyOpt)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(BuildDistinctPropertyOpts)}")
        Dim distinctPropOpts As New List(Of PropertyOpt)

        For Each en As Entity In selEnts
            Dim propOpt = DwgTools.GetPropertyOpt(en, tmpDb)
            ' An entity with no stored option gets a new option carrying one empty condition, so
            ' every group the user sees has at least one condition to edit.
            If propOpt Is Nothing Then
                propOpt = New PropertyOpt(en)
                propOpt.Conditions.Add(New PropertyOptCond(propOpt))
            End If

            ' FindDuplicate compares against the groups collected so far, with tmpDb passed in; a
            ' match adds the entity to the existing group instead of starting another.
            Dim propOptDup = propOpt.FindDuplicate(distinctPropOpts, False, Nothing, tmpDb)
            If propOptDup Is Nothing Then
                propOpt.Ents.Add(en)
                distinctPropOpts.Add(propOpt)
            Else
                propOptDup.Ents.Add(en)
            End If
        Next

        Return distinctPropOpts
    End Function

    Private Function SelectPropertyOptFromDistinct(distinctOpts As List(Of PropertyOpt), selEntCount As Integer) As PropertyOpt
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(SelectPropertyOptFromDistinct)}")
        If distinctOpts.Count = 1 Then Return distinctOpts(0)
        If distinctOpts.Count > 1 Then
            Dim v As New SelPropertyOpt() With {.PropertyOpts = New ObservableCollection(Of PropertyOpt)(distinctOpts)}
            v.SelEntCount = selEntCount
            Dim sortedByClass As List(Of PropertyOpt) = distinctOpts.OrderBy(Function(opt) opt.Ent.GetType().ToString()).ThenByDescending(Function(opt) opt.Ents.Count).ToList()
            v.PropertyOpts = New ObservableCollection(Of PropertyOpt)(sortedByClass)

            If Application.ShowModalWindow(v) Then
                Return v.SelPropertyOpt
            End If
        End If

        ' On cancel, or with no groups, a new PropertyOpt built with Nothing is returned instead
        ' of any group.
        Return New PropertyOpt(Nothing)
    End Function

    ''' <summary>
    ''' Returns the entity's stored option, or a new one with one empty condition, and appends the
    ''' entity to Ents in both cases.
    ''' </summary>
    Private Function GetSinglePropertyOpt(ent As Entity, tmpDb As Database) As PropertyOpt
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(GetSinglePropertyOpt)}")
        Dim prOpt = DwgTools.GetPropertyOpt(ent, tmpDb)
        If prOpt Is Nothing Then
            Dim newPropOpt As New PropertyOpt(ent)
            newPropOpt.Conditions.Add(New PropertyOptCond(newPropOpt))
            newPropOpt.Ents.Add(ent)
            Return newPropOpt
        End If

        prOpt.Ents.Add(ent)
        Return prOpt
    End Function

    ''' <summary>
    ''' For each property of the representative, this scans the property lists of the covered
    ''' entities. The first same-named property with a different value appends " *VARIES*" to the
    ''' displayed value, and scanning for that property stops. For example, layer "A" against
    ''' another entity's "B" shows "A *VARIES*". The property list is fetched once per property per
    ''' entity.
    ''' </summary>
    Private Sub SetVariesFlagForProperties(properties As ObservableCollection(Of PropertyModel), ents As List(Of Entity), tmpDb As Database)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(SetVariesFlagForProperties)}")
        For Each prop In properties
            Dim varies = False
            For Each en In ents
                For Each pm In DwgTools.GetPropListByEntity(en, tmpDb)
                    If pm.Name = prop.Name AndAlso Not pm.Value = prop.Value Then
                        prop.Value &= " " & "*VARIES*"
                        varies = True
                        Exit For
                    End If
                Next
                ' Evaluates as Not (varies = False), which is true once a difference was found, so
                ' no more entities are checked for this property.
                If Not varies = False Then Exit For
            Next
        Next
    End Sub

    ''' <summary>
    ''' Re-links each condition's selected property to the same-named instance in the current list.
    ''' Conditions with no or empty names, and names not in the list, are skipped. For object-id
    ''' properties, the condition's value is also re-linked to the allowed model with the same
    ''' handle. An AutoCAD error there is logged and the old value kept.
    ''' </summary>
    Private Sub SetSelectedPropertyForConditions(conditions As ObservableCollection(Of PropertyOptCond), properties As ObservableCollection(Of PropertyModel))
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(SetSelectedPropertyForConditions)}")
        For Each cond In conditions
            If cond.SelProperty Is Nothing OrElse String.IsNullOrEmpty(cond.SelProperty.Name) Then Continue For
            Dim prop = properties.FirstOrDefault(Function(p) p.Name = cond.SelProperty.Name)
            If prop Is Nothing Then Continue For

            cond.SelProperty = prop
            If prop.IsObjectId AndAlso cond.OptValueAsObjectIdModel IsNot Nothing Then
                Try
                    Dim idModel = prop.AllowedObjectIdModels.FirstOrDefault(Function(oim) cond.OptValueAsObjectIdModel.ObjectId.Handle = oim.ObjectId.Handle)
                    If idModel IsNot Nothing Then cond.OptValueAsObjectIdModel = idModel
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the edited property option to every covered entity, or removes it when the dialog
    ''' left no conditions; the counter drives the lock on the first entity and the finalize on the
    ''' last.
    ''' </summary>
    Private Sub SavePropertyOptEntities(v As EditPropertyOpt, tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(SavePropertyOptEntities)}")
        Dim removeExtDict = False
        Dim i = 0
        For Each ent In v.PropertyOpt.Ents
            i += 1
            HandlePropertyOptLock(actDoc, alreadyOpen, i, ld)

            ' Deleting every condition in the dialog is how the user asks for the property option
            ' to be removed from the entities.
            If v.PropertyOpt.Conditions.Count < 1 Then
                RemovePropertyOptExtDict(ent, tmpDb, removeExtDict)
            Else
                SavePropertyOptExtDict(ent, v.PropertyOpt, tmpDb, removeExtDict)
            End If

            If i = v.PropertyOpt.Ents.Count Then
                FinalizePropertyOptSave(v, tmpDb, actDoc, alreadyOpen, ld)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Takes the document lock once, on the first entity, and only for a drawing open in the
    ''' editor.
    ''' </summary>
    Private Sub HandlePropertyOptLock(actDoc As Document, alreadyOpen As Boolean, count As Integer, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(HandlePropertyOptLock)}")
        If alreadyOpen AndAlso count = 1 Then ld = actDoc.LockDocument()
    End Sub

    Private Sub RemovePropertyOptExtDict(ent As Entity, tmpDb As Database, ByRef freshData As Boolean)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(RemovePropertyOptExtDict)}")
        DwgTools.RemoveExtDict(ent, GarbeRenDefaults.PropertyOptDictName, tmpDb)
        freshData = True
    End Sub

    Private Sub SavePropertyOptExtDict(ent As Entity, propOpt As PropertyOpt, tmpDb As Database, ByRef freshData As Boolean)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(SavePropertyOptExtDict)}")
        DwgTools.SavePropertyOpt(ent, propOpt, tmpDb)
        freshData = True
    End Sub

    ''' <summary>
    ''' For an open drawing with changes, the option is read back from the first entity after the
    ''' save, so the labels are refreshed from what is stored in the drawing, using the edited Ents
    ''' list. If the option was removed, the read returns Nothing and the refresh gets an empty
    ''' list.
    ''' </summary>
    Private Sub FinalizePropertyOptSave(v As EditPropertyOpt, tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(FinalizePropertyOptSave)}")
        If alreadyOpen Then
            Dim dbmod = Application.GetSystemVariable("DBMOD")
            If Convert.ToInt16(dbmod) Then
                Dim propertyOptList As New List(Of PropertyOpt)
                ' Ents(0) exists here because this runs inside the loop over Ents, on its last
                ' item.
                Dim propOpt = DwgTools.GetPropertyOpt(v.PropertyOpt.Ents(0), tmpDb)
                If propOpt IsNot Nothing Then
                    propOpt.Ents = v.PropertyOpt.Ents
                    propertyOptList.Add(propOpt)
                End If

                DwgTools.RefreshPropertyOptLabels(propertyOptList, tmpDb)
                tmpDb.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027, tmpDb.SecurityParameters)
            End If
            ld.Dispose()
        Else
            tmpDb.SaveAs(tmpDb.Filename, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027)
            tmpDb.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Edits the text option of the listed entities with the same steps as the property option,
    ''' written inline: read the entities, group them or take the single entity's option, show
    ''' EditTextOpt, then write or remove per entity and save on the last one.
    ''' </summary>
    Private Sub HandleTextOptionEdit(optionBrowserViewModel As OptionBrowserViewModel, listElement As ObservableCollection(Of ElementModel), tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(HandleTextOptionEdit)}")
        Dim selEnts As New List(Of Entity)
        Dim v As New EditTextOpt()
        v.lspecFile = optionBrowserViewModel.LspecFile

        If listElement.Count < 1 Then Exit Sub

        For Each el As ElementModel In listElement
            Dim ids As ObjectId = DwgTools.GetObjectIdByHandle(el.Handle, tmpDb)
            Using trans As Transaction = tmpDb.TransactionManager.StartTransaction()
                Dim ent As Entity = trans.GetObject(ids, OpenMode.ForRead)
                selEnts.Add(ent)
            End Using
        Next

        ' With two or more entities the first always starts a group, so opts holds at least one
        ' entry after this loop.
        If selEnts.Count > 1 Then
            Dim selTextOpts As New List(Of TextOpt)
            Dim opts As New List(Of TextOpt)
            For Each en As Entity In selEnts
                Dim tOpt = DwgTools.GetTextOpt(en, tmpDb)
                If tOpt Is Nothing Then
                    tOpt = New TextOpt(en)
                    tOpt.Conditions.Add(New TextOptCond(tOpt))
                End If

                ' FindDuplicate decides grouping; an equal option already in opts takes the
                ' entity, otherwise this option becomes a new group holding it.
                Dim opt = tOpt.FindDuplicate(opts, False, Nothing)
                If opt Is Nothing Then
                    tOpt.Ents.Add(en)
                    opts.Add(tOpt)
                Else
                    opt.Ents.Add(en)
                End If
                selTextOpts.Add(tOpt)
            Next

            If opts.Count < 1 Then
            ElseIf opts.Count = 1 Then
                v.EditOpt = opts(0)
            Else
                Dim sVue As New SelTextOpt()
                sVue.Opts = New ObservableCollection(Of TextOpt)(opts)
                sVue.SelEntCount = selEnts.Count
                ' The text chooser orders groups by entity count ascending, smallest first; groups
                ' of 4 and 1 are listed as 1 then 4.
                Dim sortedOpts As List(Of TextOpt) = opts.OrderBy(Function(opt) opt.Ents.Count).ToList()
                sVue.Opts = New ObservableCollection(Of TextOpt)(sortedOpts)
                ' EditOpt is assigned only when the chooser is confirmed; a cancel leaves it as
                ' set by the EditTextOpt constructor.
                If Application.ShowModalWindow(sVue) Then
                    v.EditOpt = sVue.SelOpt
                End If
            End If

        Else
            ' A single entity uses its stored option, or a new one with one empty condition, and
            ' is appended to Ents in either case.
            Dim ent As Entity = selEnts(0)
            Dim txtOpt = DwgTools.GetTextOpt(ent, tmpDb)
            If txtOpt Is Nothing Then
                v.EditOpt = New TextOpt(ent)
                v.EditOpt.Conditions.Add(New TextOptCond(v.EditOpt))
            Else
                v.EditOpt = txtOpt
            End If
            v.EditOpt.Ents.Add(ent)
        End If

        v.SelEntCount = v.EditOpt.Ents.Count
        Try
            If Application.ShowModalWindow(v) Then
                Dim freshData = False, i = 0
                For Each ent As Entity In v.EditOpt.Ents
                    i += 1
                    If alreadyOpen AndAlso i = 1 Then ld = actDoc.LockDocument()
                    ' An option left with no conditions is removed from the entity instead of
                    ' saved.
                    If v.EditOpt.Conditions.Count < 1 Then
                        DwgTools.RemoveExtDict(ent, GarbeRenDefaults.TextOptDictName, tmpDb)
                        freshData = True
                    Else
                        DwgTools.SaveTextOpt(ent, v.EditOpt, tmpDb)
                        freshData = True
                    End If

                    ' On the last entity an open drawing with changes gets its text labels
                    ' refreshed and is saved, and its lock is released; a side database is saved
                    ' to its own file and disposed.
                    If i = v.EditOpt.Ents.Count Then
                        If alreadyOpen Then
                            Dim dbmod = Application.GetSystemVariable("DBMOD")
                            If Convert.ToInt16(dbmod) Then
                                Dim textOptList As New List(Of TextOpt)
                                textOptList.Add(v.EditOpt)
                                DwgTools.RefreshTextOptLabels(textOptList, tmpDb)
                                tmpDb.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027, tmpDb.SecurityParameters)
                            End If
                            ld.Dispose()
                        Else
                            tmpDb.SaveAs(tmpDb.Filename, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027)
                            tmpDb.Dispose()
                        End If
                    End If

                Next
                If freshData Then optionBrowserViewModel.RefreshAll()
            ElseIf Not alreadyOpen Then
                tmpDb.Dispose()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            If ld IsNot Nothing Then ld.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Edits the poly option of the first listed element only. That element must be a Polyline,
    ''' because the assignment converts it to one and throws otherwise. An option with no conditions
    ''' ends the call; otherwise EditPolyOpt is shown and, on OK, the stretch flag is checked and
    ''' the option saved.
    ''' </summary>
    Private Sub HandlePolyOptionEdit(optionBrowserViewModel As OptionBrowserViewModel, listElement As ObservableCollection(Of ElementModel), tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(HandlePolyOptionEdit)}")
        Dim selEnts As List(Of Entity) = GetPolySelectedEntities(listElement, tmpDb)
        If selEnts.Count < 1 Then Exit Sub
        Dim pl As Polyline = selEnts(0)
        Dim v As New EditPolyOpt() With {
            .lspecFile = optionBrowserViewModel.LspecFile,
            .IsModalDialog = True
        }
        Dim pOpt = DwgTools.GetPolyOpt(pl, tmpDb)
        ' GetPolyOpt is expected to return an object; when it has no conditions there is nothing
        ' to edit, so an owned side database is disposed and the call ends.
        If pOpt.Conditions.Count < 1 Then
            If Not alreadyOpen Then tmpDb.Dispose()
            Exit Sub
        End If

        v.PolyOpt = pOpt
        Try
            If Application.ShowModalWindow(v) Then
                ' Runs before saving so an option cannot be stored with stretch on while a
                ' condition lacks an end point.
                ValidatePolyOptStretch(v.PolyOpt)
                SavePolyOptAndRefresh(v, pl, tmpDb, actDoc, alreadyOpen, ld)
                optionBrowserViewModel.RefreshAll()
            ElseIf Not alreadyOpen Then
                tmpDb.Dispose()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            If ld IsNot Nothing Then ld.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves only the first element's handle; an empty list gives an empty result, which the
    ''' caller checks.
    ''' </summary>
    Private Function GetPolySelectedEntities(listElement As ObservableCollection(Of ElementModel), tmpDb As Database) As List(Of Entity)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(GetPolySelectedEntities)}")
        Dim selEnts As New List(Of Entity)
        If listElement.Count < 1 Then Return selEnts

        Dim ids As ObjectId = DwgTools.GetObjectIdByHandle(listElement(0).Handle, tmpDb)
        Using trans As Transaction = tmpDb.TransactionManager.StartTransaction()
            Dim ent As Entity = trans.GetObject(ids, OpenMode.ForRead)
            selEnts.Add(ent)
        End Using

        Return selEnts
    End Function

    ''' <summary>
    ''' Clears Stretch when any condition lacks an origin or destination handle. For example, with
    ''' three conditions where the second has an empty DestinationHandle, Stretch becomes False.
    ''' </summary>
    Private Sub ValidatePolyOptStretch(polyOpt As PolyOpt)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(ValidatePolyOptStretch)}")
        If polyOpt.Stretch = True Then
            For Each cond In polyOpt.Conditions
                If String.IsNullOrEmpty(cond.OriginHandle) OrElse String.IsNullOrEmpty(cond.DestinationHandle) Then
                    polyOpt.Stretch = False
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Locks an open document for the whole write. It saves the option on the polyline and, if
    ''' DBMOD shows changes, refreshes its label and saves over the active document's name before
    ''' releasing the lock. A side database is saved to its file and disposed.
    ''' </summary>
    Private Sub SavePolyOptAndRefresh(v As EditPolyOpt, pl As Polyline, tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(SavePolyOptAndRefresh)}")
        If alreadyOpen Then ld = actDoc.LockDocument()
        DwgTools.SavePolyOpt(pl, v.PolyOpt, tmpDb)
        If alreadyOpen Then
            Dim dbmod = Application.GetSystemVariable("DBMOD")
            If Convert.ToInt16(dbmod) Then
                DwgTools.RefreshPolyOptLabel(v.PolyOpt, True, tmpDb)
                tmpDb.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027, tmpDb.SecurityParameters)
            End If
            ld.Dispose()
        Else
            tmpDb.SaveAs(tmpDb.Filename, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027)
            tmpDb.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Edits the location option of the first listed element. If the stored option has no
    ''' conditions, it is replaced with a new one tied to the entity, with one empty condition and
    ''' Delete set to True. The dialog result is then saved with the same lock, DBMOD and dispose
    ''' steps as the other handlers.
    ''' </summary>
    Private Sub HandleLocationOptionEdit(optionBrowserViewModel As OptionBrowserViewModel, listElement As ObservableCollection(Of ElementModel), tmpDb As Database, actDoc As Document, alreadyOpen As Boolean, ByRef ld As DocumentLock)
        LogService._logger.LogDebug($"{NameOf(OptionBrowserTool)}.{NameOf(HandleLocationOptionEdit)}")
        Dim selEnts As New List(Of Entity)
        If listElement.Count < 1 Then Exit Sub
        Dim ids As ObjectId = DwgTools.GetObjectIdByHandle(listElement(0).Handle, tmpDb)
        Using trans As Transaction = tmpDb.TransactionManager.StartTransaction()
            Dim ent As Entity = trans.GetObject(ids, OpenMode.ForRead)
            selEnts.Add(ent)
        End Using

        Dim v As New EditLocationOpt()
        v.lspecFile = optionBrowserViewModel.LspecFile
        Dim pOpt = DwgTools.GetLocationOpt(selEnts(0), tmpDb)
        If pOpt.Conditions.Count < 1 Then
            pOpt = New LocationOpt()
            pOpt.Ent = selEnts(0)
            pOpt.Conditions.Add(New LocationOptCond(pOpt))
            pOpt.Delete = True
        End If

        v.LocationOpt = pOpt
        Try
            ' IsModalDialog is set before the window is shown, since the dialog is opened through
            ' ShowModalWindow.
            v.IsModalDialog = True
            If Application.ShowModalWindow(v) Then
                If alreadyOpen Then ld = actDoc.LockDocument()
                DwgTools.SaveLocationOpt(selEnts(0), v.LocationOpt, tmpDb)
                If alreadyOpen Then
                    Dim dbmod = Application.GetSystemVariable("DBMOD")
                    If Convert.ToInt16(dbmod) Then
                        DwgTools.RefreshLocationOptLabel(v.LocationOpt, tmpDb)
                        tmpDb.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027, tmpDb.SecurityParameters)
                    End If
                    ld.Dispose()
                Else
                    tmpDb.SaveAs(tmpDb.Filename, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027)
                    tmpDb.Dispose()
                End If
                optionBrowserViewModel.RefreshAll()
            ElseIf Not alreadyOpen Then
                tmpDb.Dispose()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            If ld IsNot Nothing Then ld.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Edits the layer option of one layer, found by handle in the selected tool's drawing. The
    ''' layer list has a blank first entry, the option is read or created, and ElseIfLayer is
    ''' re-linked to the list instance. On OK an empty Rule removes the dictionary and any other
    ''' rule saves the option, followed by the usual save and cleanup.
    ''' </summary>
    Public Sub EditLayerOptionInSettingDialog(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal layer As LayerModel)
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(EditLayerOptionInSettingDialog)} START")
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim tmpDb As Database = New Database(False, True)
        Dim docLock As DocumentLock = Nothing
        Dim alreadyOpen As Boolean = False

        Dim dm As DocumentCollection = Application.DocumentManager
        Dim pjMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim pj As Project = pjMgr.OpenProject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, pjMgr.CurrentProjectFileName.Path)
        Dim dwgFile = pj.Configuration.ProjectLocation & Replace(optionBrowserViewModel.Options.SelOptionTool.FileModel.FilePath, ".\", String.Empty)

        For Each doctmp As Document In dm
            If doctmp.Database.Filename.ToLower = dwgFile.ToLower Then
                alreadyOpen = True
                tmpDb.Dispose()
                tmpDb = doctmp.Database
                doc = doctmp
                Exit For ' Stop searching once we find the first match
            End If
        Next
        If alreadyOpen = True Then
            dm.MdiActiveDocument = doc
            tmpDb = HostApplicationServices.WorkingDatabase
        Else
            If DwgTools.IsDrawingLockedOrReadonly(New FileInfo(dwgFile)) Then
                MessageBox.Show("Drawing file is write protected", "Option Browser", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            tmpDb.ReadDwgFile(dwgFile, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
        End If

        Select Case optionBrowserViewModel.Options.SelOptionTool.Type
            Case Enums.OptionToolType.LayerOption
                Dim layerTblRec = DwgTools.GetLayerTableRecordByHandle(layer.Handle, tmpDb)
                layer.LayerTableRecord = layerTblRec
                Dim v As New EditLayerOpt()
                v.lspecFile = optionBrowserViewModel.LspecFile
                ' The record was resolved in tmpDb, so its Database is the database that will be
                ' saved.
                Dim layers = New ObservableCollection(Of LayerModel)(DwgTools.GetLayers(layerTblRec.Database, True))
                layers.Insert(0, New LayerModel())
                v.Layers = layers
                ' The option is read inside a transaction that ends without Commit, which aborts
                ' it; nothing is written here, so only the read matters.
                Using trans As Transaction = layerTblRec.Database.TransactionManager.StartTransaction()
                    Dim lOpt = DwgTools.GetLayerOpt(layerTblRec)
                    If lOpt Is Nothing Then
                        v.LayerOpt = New LayerOpt()
                        v.LayerOpt.LayerTableRecord = layerTblRec
                    Else
                        v.LayerOpt = lOpt
                    End If
                End Using

                If v.LayerOpt.ElseIfLayer IsNot Nothing Then
                    For Each lm In v.Layers
                        If lm.Name = v.LayerOpt.ElseIfLayer.Name Then
                            v.LayerOpt.ElseIfLayer = lm
                            Exit For
                        End If
                    Next
                End If
                Try
                    If Application.ShowModalWindow(v) Then
                        If alreadyOpen Then docLock = doc.LockDocument()
                        ' A blank rule is how the dialog asks for removal, so the layer's option
                        ' dictionary is deleted rather than saved empty.
                        If String.IsNullOrEmpty(v.LayerOpt.Rule) Then
                            DwgTools.RemoveExtDict(Nothing, layer.LayerTableRecord, GarbeRenDefaults.LayerOptDictName, tmpDb)
                        Else
                            DwgTools.SaveLayerOpt(Nothing, layerTblRec, v.LayerOpt, tmpDb)
                        End If
                        If alreadyOpen Then
                            Dim dbmod = Application.GetSystemVariable("DBMOD")
                            If Convert.ToInt16(dbmod) Then
                                tmpDb.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027, tmpDb.SecurityParameters)
                            End If
                            docLock.Dispose()
                        Else
                            tmpDb.SaveAs(tmpDb.Filename, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027)
                            tmpDb.Dispose()
                        End If
                        optionBrowserViewModel.RefreshAll()
                    ElseIf Not alreadyOpen Then
                        tmpDb.Dispose()
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    If docLock IsNot Nothing Then docLock.Dispose()
                End Try
        End Select
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(EditLayerOptionInSettingDialog)} END")
    End Sub

    ''' <summary>
    ''' Shows one element in its drawing. It requires a current project, builds the absolute path
    ''' and activates the open document with that name, or opens the file. It then resolves the hex
    ''' handle in the working database, selects and zooms to the object, and minimizes the browser.
    ''' Only AutoCAD runtime exceptions reach the "Unable to locate object" message.
    ''' </summary>
    Public Sub FindElement(ByVal selEnt As ElementModel, ByVal filePath As String, ByVal optionBrowserVm As OptionBrowserViewModel)
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(FindElement)} START")
        Try
            Dim pjMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
            If Not pjMgr.HasCurrentProject Then
                MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            Dim pj As Project = pjMgr.OpenProject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, pjMgr.CurrentProjectFileName.Path)

            Dim dwgFile = pj.Configuration.ProjectLocation & Replace(filePath, ".\", String.Empty)

            LogService._logger.LogDebug($"{NameOf(FindElement)}", New Dictionary(Of String, String) From {
                                        {"DrawingFullPath", dwgFile},
                                        {"Handle", selEnt.Handle}
            })

            ' Matches on the document's Name, not on its database filename as the other procedures
            ' do, again ignoring letter case.
            Dim docs = From docTmp As Document In Application.DocumentManager
                       Where docTmp.Name.ToLower() = dwgFile.ToLower()
            Dim ids As List(Of ObjectId)
            If docs.Count > 0 Then
                Application.DocumentManager.MdiActiveDocument = docs(0)
            Else
                Dim dm As DocumentCollection = Application.DocumentManager
                ' Opens the drawing with read-only set to False, so it can be edited, and makes it
                ' active so the working database below is this drawing's.
                Dim newDoc As Document = dm.Open(dwgFile, False)
                Application.DocumentManager.MdiActiveDocument = newDoc
            End If

            ids = New List(Of ObjectId)
            ' The handle string is parsed as hexadecimal, so "2A3" becomes 675; with
            ' createIfNotFound False, an unknown handle ends in the AutoCAD exception caught
            ' below.
            ids.Add(HostApplicationServices.WorkingDatabase.GetObjectId(False, New Handle(Long.Parse(selEnt.Handle, System.Globalization.NumberStyles.AllowHexSpecifier)), 0))
            Utils.SelectObjects(ids.ToArray())
            DwgTools.ZoomObjects(New ObjectIdCollection(ids.ToArray()))
            ' Minimizing the browser window leaves the selected, zoomed object visible in the
            ' editor.
            optionBrowserVm.WindowState = WindowState.Minimized
        Catch ex2 As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogError($"Error in {NameOf(FindElement)}", ex2)
            MessageBox.Show("Unable to locate object.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(FindElement)} END")
    End Sub

    ''' <summary>
    ''' Edits one file option in the spec file, and does nothing without a current project. A new
    ''' option is created when fo is Nothing; otherwise the stored copy is reloaded by GUID, so the
    ''' dialog works on saved values. The view model refreshes after the dialog whether or not it
    ''' was confirmed.
    ''' </summary>
    Friend Sub EditFileOptionInSettingDialog(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal fo As FileOpt)
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(EditFileOptionInSettingDialog)} START")
        If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            Dim pj As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim pjMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
            Dim proj As Project = pjMgr.OpenProject(OpenMode.ForRead, pj.FullName)

            Dim v As New EditFileOpt()
            v.lspecFile = optionBrowserViewModel.LspecFile
            v.Files = New ObservableCollection(Of FileModel)(optionBrowserViewModel.GetProjectFiles(proj))
            If fo Is Nothing Then
                fo = New FileOpt(Nothing)
            Else
                fo = GarbeRenXml.GetFileOpt(optionBrowserViewModel.LspecFile, fo.GUID)
            End If

            v.FileOpt = fo
            ' Links the option's file to the matching entry in the project file list, compared
            ' case-insensitively, or clears it when the file is no longer in the project.
            If v.FileOpt.FileModel IsNot Nothing Then
                Dim selFiles = From fm In v.Files
                               Where fm.FilePath.ToLower() = fo.FileModel.FilePath.ToLower()
                If selFiles.Count > 0 Then
                    v.FileOpt.FileModel = selFiles(0)
                Else
                    v.FileOpt.FileModel = Nothing
                End If
            End If

            ' The dialog always gets at least one condition to show, and the first condition is
            ' preselected.
            If v.FileOpt.Conditions.Count < 1 Then v.FileOpt.Conditions.Add(New FileOptCond(v.FileOpt, "", ""))
            v.SelCond = v.FileOpt.Conditions(0)

            If Application.ShowModalWindow(v) Then
                ' Only a confirmed dialog writes the option back, together with the full project
                ' file path.
                GarbeRenXml.EditFileOpt(optionBrowserViewModel.LspecFile, pj.FullName, v.FileOpt)
            End If

            optionBrowserViewModel.RefreshAll()
        End If
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(EditFileOptionInSettingDialog)} END")
    End Sub

    ''' <summary>
    ''' Edits a solve routine through a copy. tmpDefaults is built field by field from sr, so dialog
    ''' edits change the copy while OriginalSolveRoutine still points to the unmodified routine. On
    ''' OK the copy is written to the spec file under the original GUID.
    ''' </summary>
    Friend Sub EditSolveRoutinesOptionInSettingDialog(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal sr As AcadSolveRoutine)
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(EditSolveRoutinesOptionInSettingDialog)} START")
        Try
            Dim v As New EditSolveRoutine()
            v.lspecFile = optionBrowserViewModel.LspecFile
            v.OriginalSolveRoutine = sr
            LogService._logger.LogDebug($"{NameOf(EditSolveRoutinesOptionInSettingDialog)}", New Dictionary(Of String, String) From {
                {"ActionString", sr.ActionString},
                {"ExecutePostMirror", sr.ExecutePostMirror.ToString()},
                {"Rule", sr.Rule},
                {"IsEnabled", sr.IsEnabled.ToString()},
                {"GUID", sr.GUID}
                                        })
            Dim tmpDefaults = New AcadSolveRoutine(sr.Trigger, sr.Action, sr.ActionString, sr.ExecutePostMirror, sr.Rule, sr.IsEnabled, sr.GUID)
            v.tmpSolveRoutine = tmpDefaults
            If Application.ShowModalWindow(v) Then
                GarbeRenXml.EditSolveRoutine(v.lspecFile, v.tmpSolveRoutine, sr.GUID)
                optionBrowserViewModel.RefreshAll()
            End If
        Catch ex3 As Autodesk.AutoCAD.Runtime.Exception
            ' AutoCAD runtime errors are shown to the user and then logged; the END log line still
            ' runs after the catch.
            MsgBox(ex3.Message)
            LogService._logger.LogError($"Error in {NameOf(EditSolveRoutinesOptionInSettingDialog)}", ex3)
        End Try
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(EditSolveRoutinesOptionInSettingDialog)} END")
    End Sub

    ''' <summary>
    ''' Rebuilds a lot sheet's rule with the RuleBuilder dialog, seeded with the sheet's current
    ''' rule and all option groups. On OK the new rule string is stored on the sheet and written to
    ''' the first LotSheets element whose Sort and Layout match. The refresh runs after a cancel
    ''' too, but not after the early exits.
    ''' </summary>
    Friend Sub EditLotJobOptionInSettingDialog(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal ls As LotSheet)
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(EditLotJobOptionInSettingDialog)} START")
        Try
            Dim v As New GarbeRen.Common.Views.RuleBuilder(optionBrowserViewModel.LspecFile)
            v.Rule = New OptRule(optionBrowserViewModel.LspecFile, ls.Rule)
            v.OptGroups = GarbeRenXml.GetOptGroups(optionBrowserViewModel.LspecFile, Nothing, Nothing, True)

            If Application.ShowModalWindow(v) Then
                ' This logs the sheet's values before the rule is overwritten with the dialog
                ' result, so the entry records the previous rule.
                LogService._logger.LogDebug($"{NameOf(EditLotJobOptionInSettingDialog)}", New Dictionary(Of String, String) From {
                    {"Rule", ls.Rule},
                    {"Sort", ls.Sort},
                    {"Layout", ls.Layout},
                    {"FilePath", ls.FileModel.FilePath}
                                        })
                ls.Rule = v.Rule.GetRuleString()

                ' The XML is touched only when the LotSheets root element passes the check;
                ' otherwise the call ends without refreshing.
                If Not GarbeRenXml.ValRootElem(optionBrowserViewModel.LspecFile, "LotSheets", False) Then Exit Sub
                Dim xdoc = XDocument.Load(optionBrowserViewModel.LspecFile)
                Dim xelems = From xelem In xdoc.Root.Element("LotSheets").Elements()
                             Where xelem.Attribute("Sort").Value = ls.Sort AndAlso
                                   xelem.Attribute("Layout").Value = ls.Layout
                If xelems.Count < 1 Then Exit Sub
                Dim xe = xelems(0)
                ' Sort and Layout are written back with the same values used to find the element;
                ' only FilePath and Rule can differ from what was stored.
                xe.Attribute("Sort").SetValue(ls.Sort)
                xe.Attribute("Layout").SetValue(ls.Layout)
                xe.Attribute("FilePath").SetValue(ls.FileModel.FilePath)
                xe.Attribute("Rule").SetValue(ls.Rule)

                GarbeRenXml.SaveXdoc(xdoc, optionBrowserViewModel.LspecFile, True)
            End If

            optionBrowserViewModel.RefreshAll()

        Catch ex3 As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex3.Message)
            LogService._logger.LogError($"Error in {NameOf(EditLotJobOptionInSettingDialog)}", ex3)
        End Try
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(EditLotJobOptionInSettingDialog)} END")
    End Sub

    ''' <summary>
    ''' Removes every FileOptions element whose GUID matches, ignoring letter case, then saves the
    ''' spec file and refreshes.
    ''' </summary>
    Friend Sub RemoveFileOptionInSettingDialog(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal fOpt As FileOpt)
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveFileOptionInSettingDialog)} START")
        Try
            If Not GarbeRenXml.ValRootElem(optionBrowserViewModel.LspecFile, "FileOptions", True) Then Exit Sub
            Dim xdoc = XDocument.Load(optionBrowserViewModel.LspecFile)
            Dim rootElem = xdoc.Root.Element("FileOptions")
            Dim xelems = From xelem As XElement In rootElem.Elements()
                         Where xelem.Attribute("GUID").Value.ToLower() = fOpt.GUID.ToLower()
            ' The matches are copied with ToList first, because removing elements while the live
            ' query is still enumerating them would change the sequence being read.
            For Each xe In xelems.ToList
                xe.Remove()
            Next

            GarbeRenXml.SaveXdoc(xdoc, optionBrowserViewModel.LspecFile, True)

            optionBrowserViewModel.RefreshAll()

        Catch ex3 As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex3.Message} | StackTrace: {ex3.StackTrace}")
        End Try
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveFileOptionInSettingDialog)} END")
    End Sub

    ''' <summary>
    ''' Removes only the first SolveRoutines element whose GUID matches; unlike file option removal,
    ''' this comparison is case-sensitive.
    ''' </summary>
    Friend Sub RemoveSolveRoutinesOptionInSettingDialog(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal acadSolveRoutine As AcadSolveRoutine)
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveSolveRoutinesOptionInSettingDialog)} START")
        Try
            If Not GarbeRenXml.ValRootElem(optionBrowserViewModel.LspecFile, "SolveRoutines", False) Then Exit Sub
            Dim xdoc = XDocument.Load(optionBrowserViewModel.LspecFile)
            Dim xelems = From xelem In xdoc.Root.Element("SolveRoutines").Elements()
                         Where xelem.Attribute("GUID").Value = acadSolveRoutine.GUID
            ' With no matching element the call ends without saving or refreshing.
            If xelems.Count < 1 Then Exit Sub
            Dim xelem1 = xelems(0)
            xelem1.Remove()
            GarbeRenXml.SaveXdoc(xdoc, optionBrowserViewModel.LspecFile, True)
            optionBrowserViewModel.RefreshAll()
        Catch ex3 As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex3.Message} | StackTrace: {ex3.StackTrace}")
        End Try
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveSolveRoutinesOptionInSettingDialog)} END")
    End Sub

    ''' <summary>
    ''' Removes the first LotSheets element whose Sort and Layout both match the sheet, then saves
    ''' and refreshes; with no match it returns without either.
    ''' </summary>
    Friend Sub RemoveLotJobOptionInSettingDialog(ByVal optionBrowserViewModel As OptionBrowserViewModel, ByVal lotSheet As LotSheet)
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveLotJobOptionInSettingDialog)} START")
        Try
            If Not GarbeRenXml.ValRootElem(optionBrowserViewModel.LspecFile, "LotSheets", False) Then Exit Sub
            Dim xdoc = XDocument.Load(optionBrowserViewModel.LspecFile)
            Dim xelems = From xelem In xdoc.Root.Element("LotSheets").Elements()
                         Where xelem.Attribute("Sort").Value = lotSheet.Sort AndAlso
                               xelem.Attribute("Layout").Value = lotSheet.Layout
            If xelems.Count < 1 Then Exit Sub
            Dim xelem1 = xelems(0)
            xelem1.Remove()
            GarbeRenXml.SaveXdoc(xdoc, optionBrowserViewModel.LspecFile, True)

            optionBrowserViewModel.RefreshAll()

        Catch ex3 As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex3.Message} | StackTrace: {ex3.StackTrace}")
        End Try
        LogService._logger.LogInformation($"{NameOf(OptionBrowserTool)}.{NameOf(RemoveLotJobOptionInSettingDialog)} END")
    End Sub

End Module
