' Reads property-option definitions stored on drawing entities and returns them as PropertyOpt
' objects with their conditions. GetAllPropertyOpts switches the working database and opens a
' transaction on it. It then walks a block table record and reads, for each entity, a named
' sub-dictionary of its extension dictionary holding one Xrecord per condition. Each Xrecord's
' values become a PropertyOptCond: rule text, property name, value, and flags that choose how the
' value is read. The caller's working database is restored in the Finally block whatever happens.
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Enums
Imports GarbeRen.Data.Models
Imports GarbeRen.Data.Models.Dwg
Imports GarbeRen.Data.Models.Enums
Imports GarbeRen.Common
Imports GarbeRen.Common.Extensions
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Models.Enums
Imports GarbeRen.Logging


Partial Public Module DwgTools

#Region "Properties"

    ''' <summary>
    ''' Returns one PropertyOpt per entity that has at least one kept condition. If btr is Nothing,
    ''' model space of the working database is scanned. If db is Nothing, the active document's
    ''' database is used and entities are filtered by its long transaction. With ErrorsOnly, only
    ''' conditions whose rule fails validation are kept. An AutoCAD runtime exception stops the scan
    ''' and logs a warning, and the entities collected so far are still returned.
    ''' </summary>
    Function GetAllPropertyOpts(Optional btr As BlockTableRecord = Nothing,
                                Optional ErrorsOnly As Boolean = False,
                                Optional db As Database = Nothing) As List(Of PropertyOpt)
        Dim sBaseMsg As String = $"{NameOf(DwgTools)}.{NameOf(GetAllPropertyOpts)} START"
        LogService._logger.LogInformation(sBaseMsg, Nothing)
        Dim sDefXML As String = ""
        ' The default XML is only needed for rule validation, so it is loaded only when ErrorsOnly
        ' is set.
        If ErrorsOnly = True Then
            sDefXML = GarbeRenDefaults.GetGarbeRenXML
        End If

        Dim CurLT As ObjectId = ObjectId.Null
        ' Long-transaction filtering applies only when no database is passed, because it is looked
        ' up for the active document. With a caller-supplied db, CurLT stays Null and every entity
        ' is examined.
        If db Is Nothing Then
            CurLT = Application.LongTransactionManager.CurrentLongTransactionFor(
                Application.DocumentManager.MdiActiveDocument)
        End If
        Dim db0 As Database = Nothing
        Dim result As New List(Of PropertyOpt)
        Try
            'by doing this we won't get the "Changes not permitted during LongTransaction"
            db0 = SetWorkingDatabase(db)

            ' The transaction is started on whatever SetWorkingDatabase just made current, so
            ' every GetObject below reads from db when one was given. db0 holds the value
            ' returned, which is handed back in Finally.
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

                Dim trLT As LongTransaction = Nothing
                ' A Null id means there is no current long transaction, and then no work-set
                ' filtering happens.
                If Not CurLT.IsNull Then
                    trLT = tr.GetObject(CurLT, OpenMode.ForRead)
                End If

                If btr Is Nothing Then
                    ' The default block is resolved inside the transaction so that it comes from
                    ' the database just made current.
                    btr = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
                End If

                For Each entId As ObjectId In btr

                    If trLT IsNot Nothing Then
                        ' While a long transaction is active, only objects in its work set are
                        ' read. Others are skipped, which avoids touching objects the long
                        ' transaction does not own.
                        If Not trLT.WorkSetHas(entId, False) Then Continue For
                    End If

                    Dim ent As Entity = tr.GetObject(entId, OpenMode.ForRead)
                    ' Erased entities are skipped so that options on them are not reported.
                    If ent.IsErased Then Continue For

                    'read the XRecord from this Entity
                    Dim PODictExID As ObjectId = ent.ExtensionDictionary
                    ' An entity without an extension dictionary cannot carry property options.
                    If PODictExID.IsNull Then Continue For
                    Dim PODict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)

                    With PODict
                        ' Entities whose extension dictionary lacks the property-option entry are
                        ' skipped before any PropertyOpt is built.
                        If Not CBool(.Contains(GarbeRenDefaults.PropertyOptDictName)) Then Continue For
                    End With

                    Dim ErrorsPresent As Boolean = False
                    ' Conditions are added through Conds further down. po is kept at the end only
                    ' if po.Conditions then holds any.
                    Dim po As New PropertyOpt(ent)
                    Dim Conds As New ObservableCollection(Of PropertyOptCond)
                    po.Conditions = Conds

                    Dim PODictXRecID As ObjectId = PODict.GetAt(CStr(GarbeRenDefaults.PropertyOptDictName))
                    ' The named entry is itself a dictionary whose entries are the per-condition
                    ' Xrecords, so its Count is the number of conditions.
                    Dim PODictXRec As DBDictionary = tr.GetObject(PODictXRecID, OpenMode.ForRead)

                    Dim ConditionCount As Integer = PODictXRec.Count
                    ' An empty condition dictionary yields nothing for this entity.
                    If ConditionCount < 1 Then Continue For

                    ' Condition keys are the condition Xrecord name followed by a 1-based index,
                    ' so a Count of 3 reads the suffixes 1, 2 and 3. The loop expects the entries
                    ' to be numbered 1 through Count with no gaps.
                    For I As Integer = 1 To ConditionCount
                        Dim poc As New PropertyOptCond(po, "")
                        ErrorsPresent = False

                        Dim PODictXRecCondOID As ObjectId =
                            PODictXRec.GetAt(CStr(GarbeRenDefaults.PropertyOptConditionXrecName & I))
                        Dim PODictXRecCond As Xrecord = tr.GetObject(PODictXRecCondOID, OpenMode.ForRead)

                        ' Xrecord layout: index 0 is the rule text and index 1 is the property
                        ' name. Index 2 holds the value, whose type depends on the flags at
                        ' indexes 5 and 6. Indexes 3 and 4 are the dynamic-block and attribute
                        ' flags.
                        poc.Rule = CStr(PODictXRecCond.Data.AsArray.ElementAt(0).Value)
                        poc.SelProperty = New PropertyModel(CStr(PODictXRecCond.Data.AsArray().ElementAt(1).Value), "", False, False)

                        If ErrorsOnly Then
                            'Check for Errors in the Rule

                            Dim RuleToCheck As New OptRule(sDefXML, poc.Rule)
                            ' ValidRule returns the offending RulePart when the rule does not
                            ' validate against the defaults XML, and Nothing when it does.
                            Dim Err As RulePart = RuleToCheck.ValidRule(sDefXML)
                            If Not Err Is Nothing Then
                                ErrorsPresent = True
                            End If
                        End If

                        'CustomProperty
                        'This can be several things; A LayerName (propname = Layer, Value = LayerName)
                        '                            a DynamicBlockTable (a propname with a name that exists in the Dynamic Block Table
                        '                            an AttributeTagName (Attributes do not have an Attribute table per se, but we
                        '                            stored them as an index 4

                        If PODictXRecCond.Data.AsArray.Count > 5 AndAlso
                            CBool(PODictXRecCond.Data.AsArray.ElementAt(5).Value) = True Then
                            'this is an ObjectId
                            poc.SelProperty.IsObjectId = True
                            ' Reached only when the Xrecord has at least 6 values and index 5 is
                            ' True. Index 2 then holds an ObjectId of a table record or style, and
                            ' its Name is shown as OptValue. The same id and Name are also stored
                            ' as an ObjectIdModel.
                            Try
                                Dim objId As ObjectId = CType(PODictXRecCond.Data.AsArray.ElementAt(2).Value, ObjectId)
                                ' The referenced object is opened read-only in the same
                                ' transaction. If its type matches none of the branches below,
                                ' OptValue and OptValueAsObjectIdModel are left as the constructor
                                ' set them.
                                Dim CustProp As DBObject = tr.GetObject(objId, OpenMode.ForRead)
                                'several possible types to get the name...
                                If TypeOf CustProp Is BlockTableRecord Then
                                    ' Every branch follows the same pattern and differs only in
                                    ' the cast. A new record or style type is supported by adding
                                    ' another branch like this.
                                    Dim [ctype] As BlockTableRecord = CType(CustProp, BlockTableRecord)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is LinetypeTableRecord Then
                                    Dim [ctype] As LinetypeTableRecord = CType(CustProp, LinetypeTableRecord)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is LayerTableRecord Then
                                    Dim [ctype] As LayerTableRecord = CType(CustProp, LayerTableRecord)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Arch.DatabaseServices.WallStyle Then
                                    ' The style branches rely on the AutoCAD Architecture and
                                    ' Structure managed libraries being loaded, since their types
                                    ' are checked here.
                                    Dim [ctype] As Autodesk.Aec.Arch.DatabaseServices.WallStyle =
                                        CType(CustProp, Autodesk.Aec.Arch.DatabaseServices.WallStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Arch.DatabaseServices.WindowStyle Then
                                    Dim [ctype] As Autodesk.Aec.Arch.DatabaseServices.WindowStyle =
                                        CType(CustProp, Autodesk.Aec.Arch.DatabaseServices.WindowStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Arch.DatabaseServices.DoorStyle Then
                                    Dim [ctype] As Autodesk.Aec.Arch.DatabaseServices.DoorStyle =
                                        CType(CustProp, Autodesk.Aec.Arch.DatabaseServices.DoorStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Arch.DatabaseServices.WindowAssemblyStyle Then
                                    Dim [ctype] As Autodesk.Aec.Arch.DatabaseServices.WindowAssemblyStyle =
                                        CType(CustProp, Autodesk.Aec.Arch.DatabaseServices.WindowAssemblyStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Structural.DatabaseServices.MemberStyle Then
                                    Dim [ctype] As Autodesk.Aec.Structural.DatabaseServices.MemberStyle =
                                        CType(CustProp, Autodesk.Aec.Structural.DatabaseServices.MemberStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Arch.DatabaseServices.SlabStyle Then
                                    Dim [ctype] As Autodesk.Aec.Arch.DatabaseServices.SlabStyle =
                                        CType(CustProp, Autodesk.Aec.Arch.DatabaseServices.SlabStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Arch.DatabaseServices.RoofSlabStyle Then
                                    Dim [ctype] As Autodesk.Aec.Arch.DatabaseServices.RoofSlabStyle =
                                        CType(CustProp, Autodesk.Aec.Arch.DatabaseServices.RoofSlabStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition Then
                                    Dim [ctype] As Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition =
                                        CType(CustProp, Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Arch.DatabaseServices.StairStyle Then
                                    Dim [ctype] As Autodesk.Aec.Arch.DatabaseServices.StairStyle =
                                        CType(CustProp, Autodesk.Aec.Arch.DatabaseServices.StairStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Arch.DatabaseServices.RailingStyle Then
                                    Dim [ctype] As Autodesk.Aec.Arch.DatabaseServices.RailingStyle =
                                        CType(CustProp, Autodesk.Aec.Arch.DatabaseServices.RailingStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.DatabaseServices.Section2dStyle Then
                                    Dim [ctype] As Autodesk.Aec.DatabaseServices.Section2dStyle =
                                        CType(CustProp, Autodesk.Aec.DatabaseServices.Section2dStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.Arch.DatabaseServices.SpaceStyle Then
                                    Dim [ctype] As Autodesk.Aec.Arch.DatabaseServices.SpaceStyle =
                                        CType(CustProp, Autodesk.Aec.Arch.DatabaseServices.SpaceStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                ElseIf TypeOf CustProp Is Autodesk.Aec.DatabaseServices.MassElementStyle Then
                                    Dim [ctype] As Autodesk.Aec.DatabaseServices.MassElementStyle =
                                        CType(CustProp, Autodesk.Aec.DatabaseServices.MassElementStyle)
                                    poc.OptValue = [ctype].Name
                                    poc.OptValueAsObjectIdModel = New ObjectIdModel(objId, [ctype].Name)
                                End If
                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                ' A failure opening or reading the referenced object only logs a
                                ' warning. The condition is still kept (subject to ErrorsOnly),
                                ' with IsObjectId set but no value filled in.
                                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                            End Try

                        ElseIf PODictXRecCond.Data.AsArray.Count > 6 AndAlso
                            CBool(PODictXRecCond.Data.AsArray.ElementAt(6).Value) = True Then
                            'this is a Color
                            poc.SelProperty.IsColor = True
                            ' Reached only when index 5 is absent or False and there are at least
                            ' 7 values with index 6 True. Index 2 is then an ACI index converted
                            ' to Short, so a stored 1 becomes ACI color 1. Its display name fills
                            ' OptValue and the Color object is kept as well.
                            Dim SelColor As Color = Color.FromColorIndex(ColorMethod.ByAci,
                                                                         CShort(PODictXRecCond.Data.AsArray.ElementAt(2).
                                                                                 Value))
                            poc.OptValue = SelColor.ColorNameForDisplay
                            poc.OptValueAsColor = SelColor
                        Else
                            'this is either a dynamic part or an AttributeTag

                            poc.OptValue = CStr(PODictXRecCond.Data.AsArray.ElementAt(2).Value)
                            ' Index 2 is read as plain text here. The dynamic-block and attribute
                            ' flags are read only if the Xrecord is long enough. A record with
                            ' only 3 values therefore loads with both flags left at their
                            ' PropertyModel defaults.
                            If PODictXRecCond.Data.AsArray.Count > 3 Then
                                poc.SelProperty.IsDynamicBlockProperty =
                                    CBool(PODictXRecCond.Data.AsArray.ElementAt(3).Value)
                                If PODictXRecCond.Data.AsArray.Count > 4 Then
                                    poc.SelProperty.IsAttribute =
                                        CBool(PODictXRecCond.Data.AsArray.ElementAt(4).Value)
                                End If
                            End If
                        End If

                        ' ErrorsPresent is reset for each condition, so with ErrorsOnly only the
                        ' conditions whose own rule fails are kept.
                        If Not ErrorsOnly OrElse (ErrorsOnly AndAlso ErrorsPresent = True) Then
                            ' Without ErrorsOnly every condition is kept.
                            Conds.Add(poc)
                        End If
                    Next

                    ' Entities with no kept conditions are left out, so with ErrorsOnly the result
                    ' lists only entities that have at least one failing rule.
                    If po.Conditions.Count > 0 Then
                        result.Add(po)
                    End If
                Next
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught here. Other exceptions still run the
            ' Finally block and then propagate to the caller.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        Finally
            ' Restoring in Finally puts the caller's working database back even when the scan
            ' stopped on an exception.
            db0 = SetWorkingDatabase(db0)
        End Try
        sBaseMsg = $"{NameOf(DwgTools)}.{NameOf(GetAllPropertyOpts)} END"
        LogService._logger.LogInformation(sBaseMsg, Nothing)
        ' The list may be empty, but it is never Nothing.
        Return result
    End Function


#End Region

End Module
