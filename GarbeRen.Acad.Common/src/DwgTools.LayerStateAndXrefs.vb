' Utilities that act on the working drawing's layers, entity visibility, external references and
' section objects, each in its own transaction and each logging START and END lines. FreezeXrefs
' and RestoreOldLayers work as a pair. FreezeXrefs moves every xref reference onto a given layer
' and stores the previous layer under GarbeRenDefaults.OldLayerDictName in the reference's
' extension dictionary. RestoreOldLayers reads that entry back, puts the entity on the stored
' layer and deletes the entry. The remaining routines stand alone, and GetLayerModel and GetLayer
' read layer records without changing them.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Aec.Arch
Imports Autodesk.Aec.ApplicationServices
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports System.ComponentModel
Imports GarbeRen.Logging
Imports GarbeRen.Acad.Common.Models

Partial Public Module DwgTools

    ''' <summary>
    ''' Turns on every layer that is off and thaws every frozen layer except the current one, then
    ''' regenerates the active document so the display matches the committed changes.
    ''' </summary>
    Sub ShowAllLayers()
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(ShowAllLayers)} START", Nothing)

        Using trx = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim oLayers As LayerTable = trx.GetObject(HostApplicationServices.WorkingDatabase.LayerTableId, OpenMode.ForWrite)
            For Each idLayer As ObjectId In oLayers
                Dim lay As LayerTableRecord = trx.GetObject(idLayer, OpenMode.ForRead)
                If lay.IsOff OrElse lay.IsFrozen Then
                    ' Opens the same record again for write in this transaction, so the setters
                    ' below are allowed on the record already held in lay.
                    trx.GetObject(idLayer, OpenMode.ForWrite)
                    lay.IsOff = False
                    ' The current layer cannot be frozen, so its freeze flag is left alone.
                    If HostApplicationServices.WorkingDatabase.Clayer <> lay.ObjectId Then
                        lay.IsFrozen = False
                    End If

                End If
            Next
            trx.Commit()
        End Using
        acApp.DocumentManager.MdiActiveDocument.Editor.Regen()

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(ShowAllLayers)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Makes every hidden entity in model space visible again. Visibility is changed only for
    ''' entities that are not erased, and only those are opened for write.
    ''' </summary>
    Sub UnIsolateObjects()

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(UnIsolateObjects)} START", Nothing)

        Using trx = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim mspace As BlockTableRecord = trx.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
            For Each id As ObjectId In mspace
                Dim ent As Entity = trx.GetObject(id, OpenMode.ForRead)
                If Not ent.Visible Then
                    If Not ent.IsErased Then
                        trx.GetObject(id, OpenMode.ForWrite)
                        ent.Visible = True
                    End If
                End If
            Next
            trx.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(UnIsolateObjects)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Reloads all external references of the working drawing, or unloads them when unload is True.
    ''' </summary>
    Public Sub LoadXrefs(Optional unload As Boolean = False)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(LoadXrefs)} START", Nothing)

        ' The ids are collected first and the load or unload runs after the read transaction has
        ' ended.
        Dim xrefIds As ObjectIdCollection = New ObjectIdCollection()

        Using trx As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim xg As XrefGraph = HostApplicationServices.WorkingDatabase.GetHostDwgXrefGraph(True)

            ' Starts at 1 because node 0 of the host xref graph is the host drawing. With no xrefs
            ' NumNodes is 1, so the loop does not run and an empty collection is passed on.
            For cnt As Integer = 1 To xg.NumNodes - 1
                Dim xrn As XrefGraphNode = xg.GetXrefNode(cnt)
                xrefIds.Add(xrn.BlockTableRecordId)
            Next
        End Using

        If unload Then
            Try
                HostApplicationServices.WorkingDatabase.UnloadXrefs(xrefIds)
            Catch oException As Runtime.Exception
                ' Status 72 and InvalidInput are ignored. Any other runtime error is logged as a
                ' warning and is not rethrown.
                If oException.ErrorStatus = CType(72, Runtime.ErrorStatus) OrElse oException.ErrorStatus = Runtime.ErrorStatus.InvalidInput Then
                    'Do nothing
                Else
                    LogService._logger.LogWarning($"Error Details: {oException.Message} | StackTrace: {oException.StackTrace}", Nothing)

                End If
            End Try
        Else
            Try
                HostApplicationServices.WorkingDatabase.ReloadXrefs(xrefIds)
            Catch oException As Runtime.Exception
                If oException.ErrorStatus = CType(72, Runtime.ErrorStatus) OrElse oException.ErrorStatus = Runtime.ErrorStatus.InvalidInput Then
                    'Do nothing
                Else
                    LogService._logger.LogWarning($"Error Details: {oException.Message} | StackTrace: {oException.StackTrace}", Nothing)

                End If
            End Try
        End If

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(LoadXrefs)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Moves each reference of each xref onto LayerId and records its previous layer so
    ''' RestoreOldLayers can undo the move. References are found through the xref block records, so
    ''' references in any space are included, not only model space.
    ''' </summary>
    Public Sub FreezeXrefs(LayerId As ObjectId)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FreezeXrefs)} START", Nothing)

        Using trx As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim xg As XrefGraph = HostApplicationServices.WorkingDatabase.GetHostDwgXrefGraph(True)

            For cnt As Integer = 1 To xg.NumNodes - 1
                Dim xrn As XrefGraphNode = xg.GetXrefNode(cnt)
                Dim XrefBlockRecord As BlockTableRecord = trx.GetObject(xrn.BlockTableRecordId, OpenMode.ForRead)
                Dim blockRefIds As ObjectIdCollection = XrefBlockRecord.GetBlockReferenceIds(True, True)
                ' An xref with no references is skipped.
                If Not blockRefIds Is Nothing Then
                    If blockRefIds.Count > 0 Then
                        For Each blockRefId As ObjectId In blockRefIds
                            Dim XrefIn As BlockReference = trx.GetObject(blockRefId, OpenMode.ForWrite)
                            ' Get the current layer to modify Xdata to put it back to

                            Dim LayerOld As ObjectId = XrefIn.LayerId
                            ' Set the new layer and put xdata = Original Layer Value
                            XrefIn.SetLayerId(LayerId, True)

                            ' Check if the xref has ExtensionDictionary
                            If XrefIn.ExtensionDictionary.IsNull Then
                                XrefIn.CreateExtensionDictionary()
                            End If
                            Dim XrefInXData As DBDictionary = trx.GetObject(XrefIn.ExtensionDictionary, OpenMode.ForWrite)

                            ' An entry from an earlier call is removed before the new one is
                            ' written, so there is at most one entry per reference. A second call
                            ' therefore stores the layer set by the first call. For example, if a
                            ' reference starts on A and is moved to X and then to Y, the stored
                            ' layer becomes X and A is lost.
                            If XrefInXData.Contains(GarbeRenDefaults.OldLayerDictName) Then XrefInXData.Remove(XrefInXData.GetAt(GarbeRenDefaults.OldLayerDictName))

                            ' The stored value is nested: a dictionary under OldLayerDictName
                            ' holds an Xrecord under the same key. RestoreOldLayers walks exactly
                            ' this layout.
                            Dim newXrefInXData As DBDictionary = New DBDictionary()
                            newXrefInXData.TreatElementsAsHard = True

                            XrefInXData.SetAt(GarbeRenDefaults.OldLayerDictName, newXrefInXData)
                            trx.AddNewlyCreatedDBObject(newXrefInXData, True)

                            trx.GetObject(newXrefInXData.ObjectId, OpenMode.ForWrite)

                            Dim oldLayerRecord As Xrecord = New Xrecord()
                            ' The old layer is kept as a single soft-pointer value, and
                            ' RestoreOldLayers reads it back as element 0.
                            Dim resbuf = New ResultBuffer(
                                            New TypedValue(DxfCode.SoftPointerId, LayerOld))

                            oldLayerRecord.Data = resbuf

                            newXrefInXData.SetAt(GarbeRenDefaults.OldLayerDictName, oldLayerRecord)
                            trx.AddNewlyCreatedDBObject(oldLayerRecord, True)

                        Next

                    End If
                End If
            Next

            trx.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FreezeXrefs)} END", Nothing)
    End Sub


    ''' <summary>
    ''' Undoes FreezeXrefs for entities directly in model space. Each entity with an
    ''' OldLayerDictName entry goes back to the layer stored in it, and the entry is then deleted,
    ''' so a second run finds nothing to restore.
    ''' </summary>
    Public Sub RestoreOldLayers()

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RestoreOldLayers)} START", Nothing)

        Using trx = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim currSpace As BlockTableRecord = trx.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
            ' The ids are copied into a list and filtered to valid ones before the loop, so
            ' changes to entities and dictionaries inside the loop do not affect the enumeration.
            Dim objIds = currSpace.Cast(Of Object).Select(Function(id) CType(id, ObjectId)).Where(
                                    Function(oid)
                                        Return oid.IsValid
                                    End Function).ToList

            For Each objId In objIds
                Dim obj As Entity = trx.GetObject(objId, OpenMode.ForRead)
                If obj.ExtensionDictionary.IsNull Then Continue For
                Dim obj_dict As DBDictionary = trx.GetObject(obj.ExtensionDictionary, OpenMode.ForRead)

                If obj_dict.Contains(GarbeRenDefaults.OldLayerDictName) Then
                    Dim obj_dict_layer_entry_oid As ObjectId = obj_dict.GetAt(GarbeRenDefaults.OldLayerDictName)
                    Dim obj_dict_layer_entry As DBDictionary = trx.GetObject(obj_dict_layer_entry_oid, OpenMode.ForRead)
                    Dim obj_dict_layer_entry_xrec_oid As ObjectId = obj_dict_layer_entry.GetAt(GarbeRenDefaults.OldLayerDictName)
                    Dim obj_dict_layer_entry_xrec As Xrecord = trx.GetObject(obj_dict_layer_entry_xrec_oid, OpenMode.ForRead)

                    ' Takes the first typed value of the Xrecord, which is the soft pointer to the
                    ' old layer written by FreezeXrefs.
                    Dim new_oid = CType(obj_dict_layer_entry_xrec.Data.AsArray().ElementAt(0).Value, ObjectId)

                    trx.GetObject(objId, OpenMode.ForWrite)
                    obj.SetLayerId(new_oid, True)

                    trx.GetObject(obj.ExtensionDictionary, OpenMode.ForWrite)
                    ' Removes the outer entry, so the nested dictionary and its Xrecord go with
                    ' it.
                    obj_dict.Remove(obj_dict_layer_entry_oid)
                End If

            Next

            trx.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RestoreOldLayers)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Negates the Z component of the normal of each Section2d in the current space, not only model
    ''' space. For example, (0, 0, 1) becomes (0, 0, -1), so running it twice gives back the
    ''' original normal.
    ''' </summary>
    Sub ResetSectionVectors()

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(ResetSectionVectors)} START", Nothing)

        Using trx As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim mspace As BlockTableRecord = trx.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, OpenMode.ForWrite)
            For Each id As ObjectId In mspace
                ' Every entity is opened for write. A runtime error on one entity is logged, and
                ' the loop goes on with the next one.
                Try
                    Dim item = TryCast(trx.GetObject(id, OpenMode.ForWrite), Entity)
                    If TypeOf item Is Autodesk.Aec.DatabaseServices.Section2d Then
                        Dim sect = TryCast(item, Autodesk.Aec.DatabaseServices.Section2d)
                        Dim vec As Vector3d = sect.Normal
                        Dim newVector = New Vector3d(vec.X, vec.Y, -vec.Z)
                        sect.Normal = newVector
                    End If
                Catch oEx As Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {oEx.Message} | StackTrace: {oEx.StackTrace}", Nothing)
                End Try
            Next

            trx.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(ResetSectionVectors)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Builds a LayerModel for the layer oid in db, with the display brush taken from the layer
    ''' colour's RGB value. If oid is invalid or a runtime error occurs, the default LayerModel is
    ''' returned.
    ''' </summary>
    Function GetLayerModel(db As Database, oid As ObjectId) As LayerModel

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayerModel)} START", Nothing)

        Dim model = New LayerModel
        Try
            If oid.IsValid Then
                Using trx = db.TransactionManager.StartTransaction
                    Dim oLayers As LayerTable = trx.GetObject(db.LayerTableId, OpenMode.ForRead)
                    Dim lay As LayerTableRecord = trx.GetObject(oid, OpenMode.ForRead)
                    Dim layType As LinetypeTableRecord = trx.GetObject(lay.LinetypeObjectId, OpenMode.ForRead)

                    Dim brush As New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(lay.Color.ColorValue.R,
                                                                    lay.Color.ColorValue.G,
                                                                    lay.Color.ColorValue.B))

                    model = New LayerModel(lay, lay.Name, layType.Name, lay.Color.ColorNameForDisplay, brush)
                End Using
            End If

        Catch oEx As Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {oEx.Message} | StackTrace: {oEx.StackTrace}", Nothing)
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayerModel)} END", Nothing)
        Return model
    End Function

    ''' <summary>
    ''' Returns the layer record for oid from the working database, or Nothing if oid is invalid. On
    ''' the valid path it returns before the END log line.
    ''' </summary>
    Function GetLayer(oid As ObjectId) As LayerTableRecord

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayer)} START", Nothing)

        If oid.IsValid Then
            Using trx = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim oLayers As LayerTable = trx.GetObject(HostApplicationServices.WorkingDatabase.LayerTableId, OpenMode.ForRead)
                Return trx.GetObject(oid, OpenMode.ForRead)
            End Using
        Else
            LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayer)} END", Nothing)
            Return Nothing
        End If

    End Function

End Module
