' Stores a list of conditions on an AutoCAD entity and reads it back. SavePropertyOpt writes them
' under the entity's extension dictionary, in a sub-dictionary named by
' GarbeRenDefaults.PropertyOptDictName, as one Xrecord per condition keyed by
' GarbeRenDefaults.PropertyOptConditionXrecName plus a 1-based sequence number. GetPropertyOpt
' walks those keys from 1 up to the sub-dictionary's count and rebuilds PropertyOptCond objects.
' Each Xrecord holds the rule and the property name, then the value, then four flags: dynamic
' block property, attribute, object id and color. The value's group code depends on the flags: 340
' for an object id, 62 for a color index, 1 for text.
Imports System.Collections.ObjectModel

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.Geometry
Imports Autodesk.Aec.Interop.DatabaseServices
Imports Autodesk.Aec.Interop.ObjectDBX
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.Aec.Structural.DatabaseServices

Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UserControls
Imports GarbeRen.Logging

Partial Public Module DwgTools

#Region "Set Properties"

    ''' <summary>
    ''' Get Property Options stored in the entity
    ''' </summary>
    Public Function GetPropertyOpt(ByVal ent As Entity, Optional ByVal db As Database = Nothing) As PropertyOpt

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetPropertyOpt)} START", Nothing)

        ' The result is tied to the entity. Conditions is replaced with a fresh collection only
        ' when the sub-dictionary is found.
        Dim returnPropertyOpt As New PropertyOpt(ent)
        ' The transaction runs on this database, so the entity's extension dictionary id must
        ' belong to it.
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        ' Only AutoCAD runtime exceptions are caught here. Others, such as a failed conversion of
        ' a stored value, reach the caller.
        Try
            ' The transaction is never committed. Disposing it aborts it, which discards nothing
            ' because every object is opened only for reading.
            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim oid As ObjectId = ent.ExtensionDictionary
                ' An entity without an extension dictionary yields no conditions, so the function
                ' returns Nothing.
                If Not oid.IsNull Then
                    Dim entDict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                    If entDict.Contains(GarbeRenDefaults.PropertyOptDictName) Then
                        Dim propOptConds As New ObservableCollection(Of PropertyOptCond)
                        returnPropertyOpt.Conditions = propOptConds
                        Dim oid2 As ObjectId = entDict.GetAt(GarbeRenDefaults.PropertyOptDictName)
                        Dim propOptCondsDict As DBDictionary = tr.GetObject(oid2, OpenMode.ForRead)
                        Dim propOptCondsDictCount As Integer = propOptCondsDict.Count
                        ' Keys are rebuilt from the count rather than enumerated. For example,
                        ' three entries are read as the prefix plus 1, 2 and 3. A missing key
                        ' makes GetAt throw, the outer catch ends the loop, and any conditions
                        ' already added are kept.
                        For condSeq As Integer = 1 To propOptCondsDictCount
                            Dim propOptCond As New PropertyOptCond(returnPropertyOpt, "")
                            Dim oid3 As ObjectId = propOptCondsDict.GetAt(GarbeRenDefaults.PropertyOptConditionXrecName & condSeq)
                            Dim xrec As Xrecord = tr.GetObject(oid3, OpenMode.ForRead)
                            ' Positions 0 and 1 always hold the rule and the property name. The
                            ' stored values are Objects and are converted implicitly on
                            ' assignment.
                            propOptCond.Rule = xrec.Data.AsArray.ElementAt(0).Value
                            propOptCond.SelProperty = New PropertyModel(xrec.Data.AsArray.ElementAt(1).Value, "", False, False)
                            ' The object-id flag at position 5 is tested before the color flag at
                            ' position 6, matching the order SavePropertyOpt uses. AndAlso keeps
                            ' ElementAt from reading past the end of shorter records, which fall
                            ' through to the text branch.
                            If xrec.Data.AsArray.Count > 5 AndAlso xrec.Data.AsArray.ElementAt(5).Value Then
                                ' check if dynamic value is an objectId
                                propOptCond.SelProperty.IsObjectId = True
                                ' This inner catch keeps one unresolvable id from ending the whole
                                ' loop. For example, a condition saved with ObjectId.Null makes
                                ' GetObject throw, a warning is logged, and the condition is still
                                ' added without OptValue or OptValueAsObjectIdModel.
                                Try
                                    ' get the OptValue
                                    Dim objId As ObjectId = xrec.Data.AsArray.ElementAt(2).Value
                                    Dim dbObj As DBObject = tr.GetObject(objId, OpenMode.ForRead)
                                    ' Each branch takes the record's or style's Name as the
                                    ' display value and pairs it with the id. An object of any
                                    ' type not listed leaves both values unset.
                                    If TypeOf (dbObj) Is BlockTableRecord Then
                                        ' get the OptValueAsObjectIdModel
                                        Dim blockRecord As BlockTableRecord = dbObj
                                        propOptCond.OptValue = blockRecord.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, blockRecord.Name)
                                    ElseIf TypeOf (dbObj) Is LinetypeTableRecord Then
                                        Dim lineTypeRecord As LinetypeTableRecord = dbObj
                                        propOptCond.OptValue = lineTypeRecord.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, lineTypeRecord.Name)
                                    ElseIf TypeOf (dbObj) Is LayerTableRecord Then
                                        Dim layerRecord As LayerTableRecord = dbObj
                                        propOptCond.OptValue = layerRecord.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, layerRecord.Name)
                                    ElseIf TypeOf (dbObj) Is WallStyle Then
                                        Dim wallStyleObj As WallStyle = dbObj
                                        propOptCond.OptValue = wallStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, wallStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is WindowStyle Then
                                        Dim windowStyleObj As WindowStyle = dbObj
                                        propOptCond.OptValue = windowStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, windowStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is DoorStyle Then
                                        Dim doorStyleObj As DoorStyle = dbObj
                                        propOptCond.OptValue = doorStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, doorStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is WindowAssemblyStyle Then
                                        Dim windowAssemblyStyleObj As WindowAssemblyStyle = dbObj
                                        propOptCond.OptValue = windowAssemblyStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, windowAssemblyStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is MemberStyle Then
                                        Dim memberStyleObj As MemberStyle = dbObj
                                        propOptCond.OptValue = memberStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, memberStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is SlabStyle Then
                                        Dim slabStyleObj As SlabStyle = dbObj
                                        propOptCond.OptValue = slabStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, slabStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is RoofSlabStyle Then
                                        Dim roofSlabStyleObj As RoofSlabStyle = dbObj
                                        propOptCond.OptValue = roofSlabStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, roofSlabStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is MultiViewBlockDefinition Then
                                        Dim multiViewBlockDefinitionObj As MultiViewBlockDefinition = dbObj
                                        propOptCond.OptValue = multiViewBlockDefinitionObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, multiViewBlockDefinitionObj.Name)
                                    ElseIf TypeOf (dbObj) Is StairStyle Then
                                        Dim stairStyleObj As StairStyle = dbObj
                                        propOptCond.OptValue = stairStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, stairStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is RailingStyle Then
                                        Dim railingStyleObj As RailingStyle = dbObj
                                        propOptCond.OptValue = railingStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, railingStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is Section2dStyle Then
                                        Dim section2dStyleObj As Section2dStyle = dbObj
                                        propOptCond.OptValue = section2dStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, section2dStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is SpaceStyle Then
                                        Dim spaceStyleObj As SpaceStyle = dbObj
                                        propOptCond.OptValue = spaceStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, spaceStyleObj.Name)
                                    ElseIf TypeOf (dbObj) Is MassElementStyle Then
                                        Dim massElementStyleObj As MassElementStyle = dbObj
                                        propOptCond.OptValue = massElementStyleObj.Name
                                        propOptCond.OptValueAsObjectIdModel =
                                        New ObjectIdModel(objId, massElementStyleObj.Name)
                                    End If
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    ' Only the warning is logged, and execution continues with
                                    ' adding the condition.
                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                                End Try
                            ElseIf xrec.Data.AsArray.Count > 6 AndAlso xrec.Data.AsArray.ElementAt(6).Value Then
                                propOptCond.SelProperty.IsColor = True
                                ' The stored short is read as an AutoCAD Color Index. The
                                ' resulting Color supplies both the display text and the color
                                ' object used when saving again.
                                Dim acColor As Color = Color.FromColorIndex(ColorMethod.ByAci, xrec.Data.AsArray.ElementAt(2).Value)
                                propOptCond.OptValue = acColor.ColorNameForDisplay
                                propOptCond.OptValueAsColor = acColor
                            Else
                                ' Text branch: position 2 is the plain string value. The
                                ' dynamic-block and attribute flags are restored only here,
                                ' although SavePropertyOpt writes them in all three layouts.
                                propOptCond.OptValue = xrec.Data.AsArray.ElementAt(2).Value
                                If xrec.Data.AsArray.Count > 3 Then
                                    ' The guards on count let records with three or four values
                                    ' load, leaving the missing flags at their defaults.
                                    propOptCond.SelProperty.IsDynamicBlockProperty = xrec.Data.AsArray.ElementAt(3).Value
                                    If xrec.Data.AsArray.Count > 4 Then
                                        propOptCond.SelProperty.IsAttribute = xrec.Data.AsArray.ElementAt(4).Value
                                    End If
                                End If
                            End If
                            ' Every condition whose key was found is added, including ones whose
                            ' value could not be resolved.
                            propOptConds.Add(propOptCond)
                        Next
                    End If
                End If
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' When this catch is reached, conditions collected before the failure are still in the
            ' collection and count toward the result.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetPropertyOpt)} END", Nothing)

        ' Nothing means "no stored options", so callers must test for Nothing rather than an empty
        ' list.
        If returnPropertyOpt.Conditions.Count > 0 Then Return returnPropertyOpt

        Return Nothing

    End Function

    ''' <summary>
    ''' Save Property Options in entity
    ''' </summary>
    Public Sub SavePropertyOpt(ByVal ent As Entity,
                               ByVal po As PropertyOpt,
                               Optional ByVal db As Database = Nothing,
                               Optional ByRef errorMsg As String = "",
                               Optional ByVal recordLogFile As Boolean = False)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SavePropertyOpt)} START", Nothing)

        ' Holds the working database that was active before the call, so it can be restored in
        ' Finally.
        Dim oldDb As Database = Nothing

        Try

            ' The value returned here is handed back to SetWorkingDatabase in Finally, so the
            ' previous working database is restored even after an error.
            oldDb = SetWorkingDatabase(db)

            ' Everything below uses the working database in place after the switch, not the db
            ' parameter directly.
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                ' The entity is opened for write through the transaction before its extension
                ' dictionary is created.
                If ent.ExtensionDictionary.IsNull Then
                    tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                    ent.CreateExtensionDictionary()
                End If
                Dim propOptDict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)
                ' The existing sub-dictionary is detached and erased so the new one starts empty.
                ' This makes every save renumber keys from 1, which the count-based loop in
                ' GetPropertyOpt depends on, and drops records of conditions that were removed.
                If propOptDict.Contains(GarbeRenDefaults.PropertyOptDictName) Then
                    Dim oldPropertyOptDictId As ObjectId = propOptDict.GetAt(GarbeRenDefaults.PropertyOptDictName)
                    propOptDict.Remove(oldPropertyOptDictId)
                    tr.GetObject(oldPropertyOptDictId, OpenMode.ForWrite).Erase()
                End If
                Dim optCondDict As New DBDictionary()
                ' Hard ownership makes the dictionary's Xrecords count as owned by it, not merely
                ' referenced, when objects are cloned or purged.
                optCondDict.TreatElementsAsHard = True
                ' SetAt gives the new dictionary an owner in the database. This has to happen
                ' before AddNewlyCreatedDBObject registers it with the transaction.
                propOptDict.SetAt(GarbeRenDefaults.PropertyOptDictName, optCondDict)
                tr.AddNewlyCreatedDBObject(optCondDict, True)
                tr.GetObject(optCondDict.ObjectId, OpenMode.ForWrite)
                ' Condition Seq
                Dim seq As Integer = 1
                ' seq increments once per condition, so N conditions produce the keys prefix 1
                ' through prefix N with no gaps. For example, the third condition is stored under
                ' the prefix followed by "3".
                For Each optCond As PropertyOptCond In po.Conditions
                    ' SelProperty must not be Nothing. It is read here for logging and again when
                    ' building the record, outside the AutoCAD exception type caught below.
                    LogService._logger.LogDebug($"{NameOf(SavePropertyOpt)}",
                                                  New Dictionary(Of String, String) From {
                                                  {"Rule", optCond.Rule},
                                                  {"SelProperty", optCond.SelProperty.Name},
                                                  {"OptValue", optCond.OptValue},
                                                  {"IsDynamicBlockProperty", optCond.SelProperty.IsDynamicBlockProperty.ToString},
                                                  {"IsAttribute", optCond.SelProperty.IsAttribute.ToString},
                                                  {"IsObjectId", optCond.SelProperty.IsObjectId.ToString}
                                                  })
                    ' Every branch writes exactly seven values, so GetPropertyOpt finds the flags
                    ' at positions 3 to 6 whatever the value type is.
                    Dim optCondRb As New ResultBuffer()
                    Dim optCondXrec As New Xrecord
                    ' The object-id flag wins over the color flag, the same precedence
                    ' GetPropertyOpt applies when reading.
                    If optCond.SelProperty.IsObjectId Then
                        ' A null object id is written when OptValueAsObjectIdModel is not set.
                        optCondRb = New ResultBuffer(New TypedValue(1, optCond.Rule),
                                                         New TypedValue(1, optCond.SelProperty.Name),
                                                         New TypedValue(340, If(optCond.OptValueAsObjectIdModel Is Nothing, ObjectId.Null, optCond.OptValueAsObjectIdModel.ObjectId)),
                                                         New TypedValue(290, optCond.SelProperty.IsDynamicBlockProperty),
                                                         New TypedValue(290, optCond.SelProperty.IsAttribute),
                                                         New TypedValue(290, optCond.SelProperty.IsObjectId),
                                                         New TypedValue(290, optCond.SelProperty.IsColor))
                    ElseIf optCond.SelProperty.IsColor Then
                        ' OptValueAsColor must be set in this branch. Only its ColorIndex is
                        ' stored, and GetPropertyOpt rebuilds the color from that index alone.
                        optCondRb = New ResultBuffer(New TypedValue(1, optCond.Rule),
                                                         New TypedValue(1, optCond.SelProperty.Name),
                                                         New TypedValue(62, optCond.OptValueAsColor.ColorIndex),
                                                         New TypedValue(290, optCond.SelProperty.IsDynamicBlockProperty),
                                                         New TypedValue(290, optCond.SelProperty.IsAttribute),
                                                         New TypedValue(290, optCond.SelProperty.IsObjectId),
                                                         New TypedValue(290, optCond.SelProperty.IsColor))
                    Else
                        ' OptValue is stored as group-1 text and read back as-is.
                        optCondRb = New ResultBuffer(New TypedValue(1, optCond.Rule),
                                                         New TypedValue(1, optCond.SelProperty.Name),
                                                         New TypedValue(1, optCond.OptValue),
                                                         New TypedValue(290, optCond.SelProperty.IsDynamicBlockProperty),
                                                         New TypedValue(290, optCond.SelProperty.IsAttribute),
                                                         New TypedValue(290, optCond.SelProperty.IsObjectId),
                                                         New TypedValue(290, optCond.SelProperty.IsColor))
                    End If
                    optCondXrec.Data = optCondRb
                    ' The Xrecord is added to the dictionary first, then registered with the
                    ' transaction on the next line. This is the same owner-then-register order
                    ' used for the dictionary.
                    optCondDict.SetAt(GarbeRenDefaults.PropertyOptConditionXrecName & seq, optCondXrec)
                    tr.AddNewlyCreatedDBObject(optCondXrec, True)
                    seq += 1
                Next
                ' The commit comes only after all records are written. If an exception is thrown
                ' earlier, the transaction is disposed uncommitted, and the erase of the old
                ' sub-dictionary is rolled back along with the new records.
                tr.Commit()
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogError($"Error in {NameOf(SavePropertyOpt)}", ex)
            ' In log-file mode the message goes back through the ByRef errorMsg instead of
            ' interrupting the user with a message box. errorMsg is set only on failure.
            If Not recordLogFile Then
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            Else
                errorMsg = ex.Message
            End If
        Finally
            ' Runs on success and on failure alike. Exceptions other than AutoCAD runtime
            ' exceptions still pass through this block on their way to the caller.
            oldDb = SetWorkingDatabase(oldDb)
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SavePropertyOpt)} END", Nothing)

    End Sub

#End Region

End Module
