' Tags dimension entities with a group name and a level name, then reads those tags back to list
' and filter the dimensions. Each tag is a two-item Xrecord inside a named sub-dictionary of the
' entity's extension dictionary, with the group name first and the level name second.
' SaveGroupToDimensionLine writes the pair. GetListGroupLevelDim and SetVisibleRotateDim scan
' model-space rotated dimensions and join each pair as "group-level", so the names the first
' returns can be passed to the second. GetAutoDimBlock reads a pair from a different
' sub-dictionary and matches it against a collection the caller passes in.
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Logging
Imports AcRx = Autodesk.AutoCAD.Runtime

Partial Public Module DwgTools
#Region "Group to dimension Line"

    ''' <summary>
    ''' Replaces any earlier tag on the entity with a new Xrecord holding groupName and levelName.
    ''' If AutoCAD throws, the error is logged as a warning and the transaction is disposed without
    ''' a commit, so nothing is stored.
    ''' </summary>
    Sub SaveGroupToDimensionLine(ent As Entity, groupName As String, levelName As String)

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveGroupToDimensionLine)} START", Nothing)

        Try
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                ' An extension dictionary is created only when the entity has none yet. Before
                ' that, the entity is requested for write in this transaction.
                If ent.ExtensionDictionary.IsNull Then
                    tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                    ent.CreateExtensionDictionary()
                End If
                Dim extensionDict = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)
                Dim dbDict = CType(extensionDict, DBDictionary)
                ' Removing the old sub-dictionary first means each entity carries at most one
                ' group/level pair.
                If dbDict.Contains(GarbeRenDefaults.GroupDimLineDictName) Then
                    ' Verwijder grouplevel dictionary as 
                    dbDict.Remove(dbDict.GetAt(GarbeRenDefaults.GroupDimLineDictName))
                End If

                Dim curElevDict As New DBDictionary
                ' Makes the dictionary's references to its entries hard rather than soft.
                curElevDict.TreatElementsAsHard = True

                ' SetAt gives the new dictionary its owner before it is added to the transaction.
                ' The ObjectId used on the next lines only exists after these two steps.
                dbDict.SetAt(GarbeRenDefaults.GroupDimLineDictName, curElevDict)
                tr.AddNewlyCreatedDBObject(curElevDict, True)
                tr.GetObject(curElevDict.ObjectId, OpenMode.ForWrite)

                Dim xrec = New Xrecord()
                ' The order of the values matters. All readers take index 0 as the group and index
                ' 1 as the level.
                Dim buffer As New ResultBuffer(New TypedValue(CType(DxfCode.Text, Int16), groupName))
                buffer.Add(New TypedValue(CType(DxfCode.Text, Int16), levelName))
                xrec.Data = buffer
                curElevDict.SetAt(GarbeRenDefaults.GroupDimLineXrecName, xrec)
                tr.AddNewlyCreatedDBObject(xrec, True)
                ' Without Commit, disposing the transaction would roll back the new dictionary and
                ' Xrecord.
                tr.Commit()
            End Using

        Catch ex As AcRx.Exception
            GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveGroupToDimensionLine)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Returns the first item in listGroupAutoDimension whose SelGroup and SelLevel.Name equal the
    ''' pair stored on the entity. It returns Nothing when the entity has no extension dictionary or
    ''' no such entry. This method has no Try, so an AutoCAD exception, for example from a missing
    ''' Xrecord entry, reaches the caller.
    ''' </summary>
    Function GetAutoDimBlock(ent As Entity, listGroupAutoDimension As ObservableCollection(Of Models.GroupAutoDimension)) As Models.GroupAutoDimension
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAutoDimBlock)} START", Nothing)
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            If Not ent.ExtensionDictionary.IsNull Then
                Dim extensionDict = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                If extensionDict.Contains(GarbeRenDefaults.AutoDimBlockDictName) Then
                    Dim AutoDimDictIoId As ObjectId = extensionDict.GetAt(GarbeRenDefaults.AutoDimBlockDictName)
                    Dim AutoDimDict As DBDictionary = CType(tr.GetObject(AutoDimDictIoId, OpenMode.ForRead), DBDictionary)

                    ' The Xrecord entry is assumed to exist whenever its sub-dictionary does.
                    Dim AutoDimXRecObjId As ObjectId = AutoDimDict.GetAt(GarbeRenDefaults.AutoDimBlockXrecName)
                    Dim XrecAutoDim As Xrecord = CType(tr.GetObject(AutoDimXRecObjId, OpenMode.ForRead), Xrecord)

                    Dim groupName = XrecAutoDim.Data.AsArray(0).Value
                    Dim levelName = XrecAutoDim.Data.AsArray(1).Value


                    ' For example, a stored pair ("A", "L1") matches the earliest item in
                    ' collection order with SelGroup "A" and SelLevel.Name "L1". Returning here
                    ' skips the END log line, so that line is only written on the Nothing path.
                    Return listGroupAutoDimension.Where(Function(x) x.SelGroup = groupName AndAlso x.SelLevel.Name = levelName).FirstOrDefault()

                End If

            End If

        End Using
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAutoDimBlock)} END", Nothing)
        ' The transaction is only read from and never committed, so nothing in the drawing
        ' changes.
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the distinct "group-level" keys of tagged rotated dimensions in model space, in the
    ''' order each key first appears. For example, two dimensions tagged ("A", "L1") and one tagged
    ''' ("B", "L2") give "A-L1" and "B-L2". Two pairs that join to the same text, such as ("A-B",
    ''' "C") and ("A", "B-C"), become one entry. After an AutoCAD exception, the keys gathered so
    ''' far are still returned.
    ''' </summary>
    Function GetListGroupLevelDim() As ObservableCollection(Of Models.GroupLevelDim)
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetListGroupLevelDim)} START", Nothing)
        Dim listGroupLevelDim As New ObservableCollection(Of Models.GroupLevelDim)
        Try
            Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database

            Using tr As Transaction = db.TransactionManager.StartTransaction()
                ' Open the Block table for read
                Dim blockTable As BlockTable = tr.GetObject(db.BlockTableId,
                                                           OpenMode.ForRead)
                ' Open the Block table record Model space for read
                Dim blockTableRecord As BlockTableRecord =
                    tr.GetObject(blockTable(BlockTableRecord.ModelSpace),
                                 OpenMode.ForRead)
                ' Only model space is scanned, and only RotatedDimension objects are considered.
                ' Other entity types and other layouts are ignored.
                For Each objectId In blockTableRecord
                    Dim ent As Entity = tr.GetObject(objectId, OpenMode.ForRead)
                    If TypeOf ent Is RotatedDimension Then
                        Dim dimEnt = TryCast(ent, RotatedDimension)
                        If Not ent.ExtensionDictionary.IsNull Then
                            Dim extensionDict = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                            If extensionDict.Contains(GarbeRenDefaults.GroupDimLineDictName) Then

                                Dim curElevIoId As ObjectId = extensionDict.GetAt(GarbeRenDefaults.GroupDimLineDictName)
                                Dim curElevEntContainerDict As DBDictionary = CType(tr.GetObject(curElevIoId, OpenMode.ForRead), DBDictionary)
                                Dim xRecObjId As ObjectId = curElevEntContainerDict.GetAt(GarbeRenDefaults.GroupDimLineXrecName)
                                Dim xRec As Xrecord = CType(tr.GetObject(xRecObjId, OpenMode.ForRead), Xrecord)

                                Dim groupName = xRec.Data.AsArray(0).Value
                                Dim levelName = xRec.Data.AsArray(1).Value

                                ' A linear search keeps each key in the list only once.
                                If listGroupLevelDim.Any(Function(x) x.Name = (groupName & "-" & levelName)) = False Then
                                    listGroupLevelDim.Add(New Models.GroupLevelDim(groupName & "-" & levelName))
                                End If

                            End If

                        End If
                    End If
                Next
            End Using

        Catch ex As AcRx.Exception
            GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetListGroupLevelDim)} END", Nothing)
        Return listGroupLevelDim
    End Function

    ''' <summary>
    ''' Shows every model-space rotated dimension whose joined "group-level" key equals
    ''' groupNameAndLevelName when onOff is 1, and hides it for any other value. Dimensions that
    ''' don't match are left as they are.
    ''' </summary>
    Sub SetVisibleRotateDim(groupNameAndLevelName As String, onOff As Integer)
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetVisibleRotateDim)} START", Nothing)
        Try
            Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database

            Using tr As Transaction = db.TransactionManager.StartTransaction()
                ' Open the Block table for read
                Dim blockTable As BlockTable = tr.GetObject(db.BlockTableId,
                                                           OpenMode.ForRead)
                ' Open the Block table record Model space for read
                Dim blockTableRecord As BlockTableRecord =
                    tr.GetObject(blockTable(BlockTableRecord.ModelSpace),
                                 OpenMode.ForRead)
                For Each objectId In blockTableRecord
                    Dim ent As Entity = tr.GetObject(objectId, OpenMode.ForRead)
                    If TypeOf ent Is RotatedDimension Then
                        Dim dimEnt = TryCast(ent, RotatedDimension)
                        If Not ent.ExtensionDictionary.IsNull Then
                            Dim extensionDict = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                            If extensionDict.Contains(GarbeRenDefaults.GroupDimLineDictName) Then

                                Dim curElevIoId As ObjectId = extensionDict.GetAt(GarbeRenDefaults.GroupDimLineDictName)
                                Dim curElevEntContainerDict As DBDictionary = CType(tr.GetObject(curElevIoId, OpenMode.ForRead), DBDictionary)
                                Dim xRecObjId As ObjectId = curElevEntContainerDict.GetAt(GarbeRenDefaults.GroupDimLineXrecName)
                                Dim xRec As Xrecord = CType(tr.GetObject(xRecObjId, OpenMode.ForRead), Xrecord)

                                Dim groupName = xRec.Data.AsArray(0).Value
                                Dim levelName = xRec.Data.AsArray(1).Value

                                ' Logs every tagged dimension that is checked, not only the ones
                                ' that match.
                                GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SetVisibleRotateDim)}", New Dictionary(Of String, String) From {{"groupName", groupName}, {"levelName", levelName}, {"groupNameAndLevelName", groupNameAndLevelName}, {"onOff", onOff.ToString()}})

                                If (groupName & "-" & levelName) = groupNameAndLevelName Then
                                    ' Reopening the entity for write upgrades it within this
                                    ' transaction, which allows the Visible assignment below.
                                    ' False skips erased objects, and True forces the open even
                                    ' when the entity is on a locked layer.
                                    tr.GetObject(ent.ObjectId, OpenMode.ForWrite, False, True)
                                    If onOff = 1 Then
                                        dimEnt.Visible = True
                                    Else
                                        dimEnt.Visible = False
                                    End If
                                End If

                            End If

                        End If
                    End If
                Next

                ' A single commit applies all the visibility changes together. If an exception
                ' escapes the loop, none of them are kept.
                tr.Commit()
            End Using
        Catch ex As AcRx.Exception
            ' The message is shown to the user before the full exception is logged as an error.
            MsgBox(ex.Message)
            GarbeRen.Logging.LogService._logger.LogError($"Error in {NameOf(SetVisibleRotateDim)}", ex)
        End Try
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetVisibleRotateDim)} END", Nothing)
    End Sub

#End Region

End Module
