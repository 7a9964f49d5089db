' Manages option labels and extension-dictionary entries in AutoCAD drawings: it erases labels
' found through an extension-dictionary key, adds and removes a "DONT MIRROR" MText tied to a
' polyline, strips named extension-dictionary entries, and reads layouts, entity properties and
' block ids. AddDontMirrorLabel builds a nested structure on the MText's extension dictionary: key
' PolyOptionTitleDictName leads to a child dictionary, the same key leads to an Xrecord, and that
' Xrecord's first value is a soft pointer to the polyline. DelPolyOptTitle walks that same
' structure to find the label for a given polyline. DeleteOptionLabels and the entity overload of
' RemoveExtDict switch the working database with SetWorkingDatabase and switch it back in a
' Finally block, so code between those calls acts on HostApplicationServices.WorkingDatabase.
' Methods that add or erase objects commit their own transaction, while GetDwgLayouts,
' GetPropListByEntity and GetBlockId only read and let theirs dispose.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Microsoft.Extensions.Configuration
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils
Imports GarbeRen.Common.Models
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports GarbeRen.Logging

Partial Public Module DwgTools


    ''' <summary>
    ''' Deletes all Option Label entities for a given extension dictionary key.
    ''' Iterates all entities in ModelSpace (or provided BlockTableRecord),
    ''' checks if the extension dictionary contains the specified label key,
    ''' and erases the matching entity if the LongTransaction workset includes it (or if no long transaction).
    ''' Unlocks the OptionTitles layer before erasing.
    ''' </summary>
    ''' <param name="dictName">The extension dictionary key for Option Title labels.</param>
    ''' <param name="btr">Optional BlockTableRecord to search in. Defaults to ModelSpace.</param>
    ''' <param name="db">Optional Database. Defaults to HostApplicationServices.WorkingDatabase.</param>
    Public Sub DeleteOptionLabels(dictName As String,
                                  Optional btr As BlockTableRecord = Nothing,
                                  Optional db As Database = Nothing)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteOptionLabels)} START")

        ' owningLT stays the null ObjectId unless no db is passed, so the work-set filter below
        ' only applies to the active document's current long transaction.
        Dim owningLT As New ObjectId

        'If no db parameter is provided, get the current long transaction of the active document
        If db Is Nothing Then
            owningLT = AcadApp.LongTransactionManager.CurrentLongTransactionFor(AcadApp.DocumentManager.MdiActiveDocument)
        End If

        'Set the working database,if it is different from the Current one
        Dim CurrentWorkingDatabase As Database = Nothing

        Try
            ' The value returned here is handed back to SetWorkingDatabase in Finally, so the
            ' previous working database comes back even when an exception escapes; until then
            ' every HostApplicationServices.WorkingDatabase reference means db when one was given.
            CurrentWorkingDatabase = SetWorkingDatabase(db)

            'Unlock the layer so you can erase entity
            LockOptionLabelLayers(False, HostApplicationServices.WorkingDatabase)

            Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim lt As LongTransaction = Nothing
                If owningLT.IsNull = False Then
                    ' Opening the long transaction lets each candidate id be tested against its
                    ' work set in the loop.
                    lt = DirectCast(trans.GetObject(owningLT, OpenMode.ForRead), LongTransaction)
                End If

                'Default the btr to the ModelSpace Block
                If btr Is Nothing Then
                    ' A caller-supplied btr is used as is; otherwise model space of the working
                    ' database is opened, and only its ids are enumerated.
                    btr = trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
                End If

                'Filter to get all Autocad entities with an extension dictionary
                Dim list = btr.Cast(Of Object).Select(Function(id) CType(id, ObjectId)).Where(Function(id) Not trans.GetObject(id, OpenMode.ForRead).ExtensionDictionary.IsNull).ToList
                For Each id As ObjectId In list

                    If lt IsNot Nothing Then
                        ' With a long transaction active, entities outside its work set are
                        ' skipped and left untouched.
                        If Not lt.WorkSetHas(id, False) Then
                            Continue For
                        End If
                    End If

                    Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = trans.GetObject(id, OpenMode.ForRead, False, False)
                    Dim extDict As DBDictionary = trans.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                    If extDict.Contains(dictName) Then
                        ' A key that exists but maps to a null id is treated as no label, and the
                        ' entity is kept.
                        If (extDict.GetAt(dictName).IsNull = False) Then
                            Try
                                ' Reopening the same id for write in this transaction upgrades the
                                ' already open ent, which lets ent.Erase succeed; with
                                ' forceOpenOnLockedLayer False this open fails on a locked layer,
                                ' hence the unlock of the label layers above.
                                trans.GetObject(id, OpenMode.ForWrite, False, False)
                                ent.Erase()
                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                ' A failure on one entity is logged and the loop moves on, so one
                                ' bad entity does not stop the others from being erased.
                                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                            End Try
                        End If
                    End If

                Next

                ' Erasures only take effect on Commit; an exception escaping before it disposes
                ' the transaction and undoes every erase made in this call.
                trans.Commit()

            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught and logged here; any other exception
            ' propagates after Finally has run.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        Finally
            'Set the working database back to original
            CurrentWorkingDatabase = SetWorkingDatabase(CurrentWorkingDatabase)
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteOptionLabels)} END")

    End Sub

    ''' <summary>
    ''' Adds a "DONT MIRROR" Mtext label below the given polyline in the OptionTitles layer.
    ''' Stores an extension dictionary with an XRecord referencing the polyline's ObjectId.
    ''' </summary>
    ''' <param name="pl">The polyline to associate the DONT MIRROR label with.</param>
    ''' <param name="db">Optional Database. Defaults to HostApplicationServices.WorkingDatabase.</param>
    Public Sub AddDontMirrorLabel(pl As Polyline, Optional db As Database = Nothing)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddDontMirrorLabel)} START")

        If db Is Nothing Then
            db = HostApplicationServices.WorkingDatabase
        End If

        ' The label layer is looked up in db and created there when the returned id is not valid,
        ' so the MText always gets a layer.
        Dim layerId As ObjectId = GetLayerId(db, GarbeRenDefaults.OptionTitleLayerName)

        'Add a layer if it doesn't exist
        If Not layerId.IsValid Then
            layerId = CreateLayer(GarbeRenDefaults.OptionTitleLayerName, GarbeRenDefaults.OptionTitleLayerColor.ColorIndex, "", False, db)
        End If

        Using trans As Transaction = db.TransactionManager.StartTransaction

            Dim btr As BlockTableRecord = trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            Dim mtxt As New Autodesk.AutoCAD.DatabaseServices.MText

            mtxt.LayerId = layerId

            ' Height is 5% of the polyline's extents width, e.g. a 240-unit wide polyline gives 12
            ' and a 600-unit one gives 30 before the cap below is applied.
            mtxt.TextHeight = (pl.GeometricExtents.MaxPoint.X - pl.GeometricExtents.MinPoint.X) * 0.05
            'Limit label height to 1 foot. (0.05 total width = 20'. 20'*0.05=1')
            If mtxt.TextHeight > ConverterUnitUtils.FromInchesToDrawingUnitsValue(12) Then
                mtxt.TextHeight = ConverterUnitUtils.FromInchesToDrawingUnitsValue(12)
            End If
            ' The insertion point is one text height right of the extents' minimum X and one text
            ' height below minimum Y; with TopLeft attachment the text hangs below the lower-left
            ' corner, e.g. minimum (100, 50) and height 12 give (112, 38).
            mtxt.Location = New Point3d(pl.GeometricExtents.MinPoint.X + mtxt.TextHeight, pl.GeometricExtents.MinPoint.Y - mtxt.TextHeight, 0)

            mtxt.Contents = "DONT MIRROR"
            'Note: It is important to add it to the database, before assigning extended data, else extended data will not work.
            mtxt.Annotative = AnnotativeStates.True
            mtxt.Attachment = AttachmentPoint.TopLeft

            btr.AppendEntity(mtxt)
            trans.AddNewlyCreatedDBObject(mtxt, True)

            mtxt.CreateExtensionDictionary()

            'this might be adding a second entry (first xrecord was adding automatically)
            Dim dbObjDict As DBDictionary = DirectCast(trans.GetObject(mtxt.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

            'Add the dict to the objects
            Dim dict As New DBDictionary
            dict.TreatElementsAsHard = True
            ' The child dictionary sits under PolyOptionTitleDictName in the MText's extension
            ' dictionary and is registered with the transaction before the Xrecord goes into it;
            ' DelPolyOptTitle expects this same key at both levels.
            dbObjDict.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, dict)
            trans.AddNewlyCreatedDBObject(dict, True)

            'Add in the net autocad xrecord (This seems to make the most sense)
            trans.GetObject(dict.ObjectId(), OpenMode.ForWrite)

            Dim record As New Xrecord
            ' The polyline is recorded as one soft-pointer typed value, so the label refers to the
            ' polyline without owning it; DelPolyOptTitle reads it back as element 0.
            Dim rb As New ResultBuffer(New TypedValue(CType(DxfCode.SoftPointerId, Integer), pl.ObjectId))
            record.Data = rb

            dict.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, record)
            trans.AddNewlyCreatedDBObject(record, True)
            ' Commit makes the label, both dictionaries and the Xrecord permanent together; an
            ' exception before it disposes the transaction and discards all of them.
            trans.Commit()

        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddDontMirrorLabel)} END")

    End Sub

    ''' <summary>
    ''' Erases the MText label whose nested Xrecord points at pl, reading the structure written by
    ''' AddDontMirrorLabel; every model-space object with an extension dictionary is a candidate,
    ''' and Exit For stops at the first match, so at most one label is erased per call even when
    ''' several point at the same polyline.
    ''' </summary>
    Public Sub DelPolyOptTitle(pl As Polyline, Optional db As Database = Nothing)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DelPolyOptTitle)} START")

        If db Is Nothing Then
            db = HostApplicationServices.WorkingDatabase
        End If

        Using trans As Transaction = db.TransactionManager.StartTransaction

            Dim btr As BlockTableRecord = DirectCast(trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
            ' The candidate list is built before the loop, so erasing a match never alters the
            ' collection being enumerated.
            Dim list = btr.Cast(Of Object).Select(Function(id) CType(id, ObjectId)).Where(Function(id) Not trans.GetObject(id, OpenMode.ForRead).ExtensionDictionary.IsNull).ToList
            For Each id As ObjectId In list

                Dim dbObj As DBObject = trans.GetObject(id, OpenMode.ForRead)
                Dim dbObjDict As DBDictionary = DirectCast(trans.GetObject(dbObj.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

                'Check to see if the label is associated to a block
                If dbObjDict.Contains(GarbeRenDefaults.PolyOptionTitleDictName) Then

                    Dim dicID As ObjectId = dbObjDict.GetAt(GarbeRenDefaults.PolyOptionTitleDictName)
                    Dim childDict As DBDictionary = DirectCast(trans.GetObject(dicID, OpenMode.ForRead), DBDictionary)
                    ' The same key name is looked up again inside the child dictionary to reach
                    ' the Xrecord.
                    Dim childID As ObjectId = childDict.GetAt(GarbeRenDefaults.PolyOptionTitleDictName)

                    Dim childXRecord As Xrecord = DirectCast(trans.GetObject(childID, OpenMode.ForRead), Xrecord)
                    ' Element 0 of the Xrecord data holds the soft-pointer ObjectId written by
                    ' AddDontMirrorLabel; its Object value is converted to ObjectId on assignment.
                    Dim objId As ObjectId = childXRecord.Data.AsArray.ElementAt(0).Value

                    If objId.Equals(pl.ObjectId) Then
                        ' Reopening for write upgrades the already open dbObj so Erase is allowed.
                        trans.GetObject(id, OpenMode.ForWrite)
                        dbObj.Erase()
                        Exit For
                    End If
                End If
            Next

            ' Commit also runs when no match is found, which leaves the drawing unchanged.
            trans.Commit()

        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DelPolyOptTitle)} END")

    End Sub


    ''' <summary>
    ''' Returns one LayoutModel per paper-space layout, in layout dictionary order, each tied to fm;
    ''' the Model layout is skipped through ModelType, and the read-only transaction is disposed
    ''' without committing.
    ''' </summary>
    Public Function GetDwgLayouts(db As Database, fm As FileModel) As List(Of LayoutModel)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDwgLayouts)} START")

        Dim layoutModelList As New List(Of LayoutModel)

        Using trans As Transaction = db.TransactionManager.StartTransaction

            Dim dict As DBDictionary = trans.GetObject(db.LayoutDictionaryId, OpenMode.ForRead)

            For Each dictEntry As DBDictionaryEntry In dict

                Dim layout As Layout = trans.GetObject(dictEntry.Value, OpenMode.ForRead)

                'Check if layout is paper space
                If layout.ModelType = False Then layoutModelList.Add(New LayoutModel(fm, layout.LayoutName))

            Next

        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDwgLayouts)} END")

        Return layoutModelList
    End Function

    ''' <summary>
    ''' Highlights or unhighlights each entity in ents according to Highlight; the entities are used
    ''' as passed, and nothing in them is opened through this transaction.
    ''' </summary>
    Public Sub HighlightEnts(ents As List(Of Entity), Optional Highlight As Boolean = True)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(HighlightEnts)} START")

        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

            For Each ent As Entity In ents
                If Highlight Then
                    ent.Highlight()
                Else
                    ent.Unhighlight()
                End If
            Next

        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(HighlightEnts)} END")

    End Sub

    Public Function GetPropListByEntity(ent As Entity, Optional db As Database = Nothing) As List(Of PropertyModel)
        LogService._logger.LogDebug($"{NameOf(DwgTools)}.{NameOf(GetPropListByEntity)}")
        Dim propertyList As New List(Of PropertyModel)

        'Set the database
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        ' General properties come first in the returned list, followed by block-reference
        ' properties, both read through one transaction on db that is disposed without a commit.
        Using tr As Transaction = db.TransactionManager.StartTransaction
            propertyList.AddRange(GetPropListByEntityTool.GetGeneralProperties(ent, db, tr))
            propertyList.AddRange(GetPropListByEntityTool.GetBlockReferenceProperties(ent, db, tr))
        End Using
        Return propertyList
    End Function

    ''' <summary>
    ''' Removes the DictName entry from ent's extension dictionary and, if that leaves the
    ''' dictionary empty, releases it from the entity; an entity without an extension dictionary is
    ''' left alone. On failure a message box is shown unless recordLogFile is True, in which case
    ''' the message is returned through errorMsg.
    ''' </summary>
    Public Sub RemoveExtDict(ent As Entity, DictName As String,
                             Optional db As Database = Nothing,
                             Optional ByRef errorMsg As String = "",
                             Optional recordLogFile As Boolean = False)
        ' Remove the extension dictionary

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RemoveExtDict)} START")

        'Set the working database,if it is different from the Current one
        Dim CurrentWorkingDatabase As Database = Nothing

        Try
            CurrentWorkingDatabase = SetWorkingDatabase(db)

            If Not ent.ExtensionDictionary.IsNull Then
                Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    LogService._logger.LogDebug($"{NameOf(RemoveExtDict)}", New Dictionary(Of String, String) From {
                                               {"Entity", ent.[GetType]().ToString()},
                                               {"DictName", DictName}
                        })
                    ' The fourth argument True forces the open even when the entity is on a locked
                    ' layer.
                    Dim xd As DBDictionary = trans.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite, False, True)

                    'Remove the specific extension dictionary
                    If xd.Contains(DictName) Then
                        xd.Remove(xd.GetAt(DictName))
                    End If

                    ' The count is checked even when DictName was absent, so an extension
                    ' dictionary that is already empty is released too.
                    If xd.Count() < 1 Then
                        ' Reopening ent for write upgrades it so ReleaseExtensionDictionary is
                        ' allowed; the release needs an empty dictionary, which the count check
                        ' guarantees.
                        trans.GetObject(ent.ObjectId, OpenMode.ForWrite)
                        ent.ReleaseExtensionDictionary()
                    End If

                    trans.Commit()

                End Using
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogError($"Error in {NameOf(RemoveExtDict)}", ex)
            If (Not (recordLogFile)) Then
                MsgBox(ex.Message)
            Else
                errorMsg = ex.Message
            End If
        Finally
            'Set the working database back to original
            CurrentWorkingDatabase = SetWorkingDatabase(CurrentWorkingDatabase)
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RemoveExtDict)} END")

    End Sub

    ''' <summary>
    ''' Without db the document is locked for the duration of the removal and its own database is
    ''' used; with db the removal runs without a document lock. Failures show a message box and are
    ''' logged.
    ''' </summary>
    Public Sub RemoveExtDict(doc As Document, obj As DBObject, DictName As String, Optional db As Database = Nothing)
        ' Remove the extension dictionary

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RemoveExtDict)} START")

        Try

            If db Is Nothing Then
                LogService._logger.LogDebug($"{NameOf(RemoveExtDict)}", New Dictionary(Of String, String) From {
                                           {"Entity", obj.[GetType]().ToString()},
                                           {"DictName", DictName}
                    })
                Using lock = doc.LockDocument
                    RemoveExtDict(doc.Database, obj, DictName)
                End Using
            Else
                RemoveExtDict(db, obj, DictName)
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
            LogService._logger.LogError($"Error in {NameOf(RemoveExtDict)}", ex)
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RemoveExtDict)} END")
    End Sub

    ''' <summary>
    ''' Worker for the Document overload: the transaction comes from obj.Database, and removing the
    ''' entry and releasing an emptied dictionary follow the same steps as the Entity overload.
    ''' </summary>
    Private Sub RemoveExtDict(db As Database, obj As DBObject, DictName As String)
        ' Remove the extension dictionary

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RemoveExtDict)} START")

        If Not obj.ExtensionDictionary.IsNull Then
            Using trans As Transaction = obj.Database.TransactionManager.StartTransaction()


                ' Forcing the open lets the dictionary be edited even when obj is on a locked
                ' layer.
                Dim xd As DBDictionary = trans.GetObject(obj.ExtensionDictionary, OpenMode.ForWrite, False, True)

                'Remove the specific extension dictionary
                If xd.Contains(DictName) Then
                    xd.Remove(xd.GetAt(DictName))
                End If

                ' Reopening obj for write before ReleaseExtensionDictionary upgrades the open
                ' object, and the release only happens once the dictionary holds no entries.
                If xd.Count() < 1 Then
                    trans.GetObject(obj.ObjectId, OpenMode.ForWrite)
                    obj.ReleaseExtensionDictionary()
                End If
                trans.Commit()

            End Using
        End If

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RemoveExtDict)} END")
    End Sub

    ''' <summary>
    ''' Scans the working database's block table in order and returns the id of the first record
    ''' whose name matches, or the default null ObjectId when none does.
    ''' </summary>
    Public Function GetBlockId(BlockName As String) As ObjectId
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetBlockId)} START")
        Dim id As New ObjectId

        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim blkTbl As BlockTable = trans.GetObject(HostApplicationServices.WorkingDatabase.BlockTableId, OpenMode.ForRead)
            For Each blkTblRecID As ObjectId In blkTbl
                Dim blkTblRec As BlockTableRecord = trans.GetObject(blkTblRecID, OpenMode.ForRead)
                ' String.Equals here is ordinal and case-sensitive, so a name that differs only in
                ' case is not found.
                If blkTblRec.Name.Equals(BlockName) Then
                    id = blkTblRecID
                    Exit For
                End If
            Next
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetBlockId)} END")
        Return id
    End Function


End Module
