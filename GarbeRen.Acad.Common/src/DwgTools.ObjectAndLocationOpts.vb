' Reads and writes per-entity option data stored under named sub-dictionaries in the extension
' dictionaries of an AutoCAD drawing. An object option is one xrecord whose typed values are, in
' order, rule text, else-if rule text, else-if layer id (or empty text) and a release-anchor flag.
' SaveObjectOpt replaces that whole sub-dictionary, and GetObjectOpt reads the values back by
' position. GetAllLocationOpt walks the entities of a block, reads numbered condition xrecords
' plus a common xrecord holding a delete flag, and can keep only conditions whose rule fails
' validation. The save and the scan call SetWorkingDatabase with the target database and pass its
' returned value back in Finally.
Imports GarbeRen.Acad.Common.Models
Imports System.Data.SqlClient
Imports GarbeRen.Common.Models
Imports System.Windows
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Collections.ObjectModel
Imports GarbeRen.Logging

Partial Public Module DwgTools
#Region "Object Options"

    ''' <summary>
    ''' Returns the Object Opt record for a specific entity object.  If no rule exists for the provided object, null will be returned. 
    ''' </summary>
    ''' <param name="ent">Entity to retrieve Object Opt for.</param>
    ''' <param name="db">Database.  If null, current database will be used.</param>
    ''' <returns>ObjectOpt Model (Nothing if no rule for object).</returns>
    Public Function GetObjectOpt(ent As Entity, Optional db As Database = Nothing) As ObjectOpt
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetObjectOpt)} START")
        ' A missing database falls back to the working database, which is also used to resolve the
        ' else-if layer.
        If db Is Nothing Then
            db = HostApplicationServices.WorkingDatabase
        End If

        ' The transaction is only read from and never committed, so it rolls back on disposal.
        Using tr As Transaction = db.TransactionManager.StartTransaction

            ' An entity without an extension dictionary has a null id and yields Nothing.
            Dim ext_id As ObjectId = ent.ExtensionDictionary
            If Not ext_id.IsNull Then
                Dim ext_dict As DBDictionary = _
                    tr.GetObject(ent.ExtensionDictionary,
                                 OpenMode.ForRead)

                If ext_dict.Contains(GarbeRenDefaults.ObjectOptDictName) Then

                    Dim result As New ObjectOpt
                    result.Ent = ent
                    Dim olo_dict_id As ObjectId = ext_dict.GetAt(GarbeRenDefaults.ObjectOptDictName)
                    Dim olo_dict As DBDictionary = tr.GetObject(olo_dict_id, OpenMode.ForRead)
                    Dim olo_xrec_id As ObjectId = olo_dict.GetAt(GarbeRenDefaults.ObjectOptXrecName)
                    Dim olo_xrec As Xrecord = tr.GetObject(olo_xrec_id, OpenMode.ForRead)
                    ' Slot 0 is always the rule text; a record holding only that slot leaves the
                    ' else-if fields at their defaults.
                    result.Rule = olo_xrec.Data.AsArray(0).Value

                    ' Once there is more than one value, slots 1 and 2 are both read, so a record
                    ' must then hold at least three values; SaveObjectOpt always writes four.
                    If olo_xrec.Data.AsArray().Count > 1 Then
                        result.ElseIfRule = olo_xrec.Data.AsArray(1).Value
                        ' The layer slot holds an ObjectId only when a valid layer was saved;
                        ' otherwise it holds empty text, and the type test leaves ElseIfLayer
                        ' unset.
                        If TypeOf (olo_xrec.Data.AsArray(2).Value) Is ObjectId Then
                            result.ElseIfLayer = GetLayerModel(db, olo_xrec.Data.AsArray(2).Value)
                        End If

                        ' Slot 3 is the release-anchor boolean.
                        If olo_xrec.Data.AsArray().Count > 3 Then
                            result.ReleaseAnchor = olo_xrec.Data.AsArray(3).Value
                        End If
                    End If
                    Return result
                End If
            End If
        End Using
        ' The END entry is written only when no option is found, because a found option returns
        ' from inside the Using block.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetObjectOpt)} END")
        Return Nothing
    End Function

    ''' <summary>
    ''' Save an Object Option for a specific entity. If an Object Option already exists, it will be overwritten. 
    ''' </summary>
    ''' <param name="ent">Entity to set Object Option (Else If) Layer for.</param>
    ''' <param name="oo">ObjectOpt Model</param>
    ''' <param name="db">Database.  If null, current database will be used.</param>
    Public Sub SaveObjectOpt(ent As Entity, oo As ObjectOpt, Optional db As Database = Nothing, Optional ByRef errorMsg As String = "", Optional recordLogFile As Boolean = False)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveObjectOpt)} START")
        Dim db_to_restore As Database = Nothing
        Try
            ' The log entry reads ElseIfLayer.Name, so ElseIfLayer must be set; a null reference
            ' here is not an AutoCAD exception and is not caught below.
            LogService._logger.LogDebug($"{NameOf(SaveObjectOpt)}", New Dictionary(Of String, String) From {
                    {"Entity", ent.ObjectId.ToString()},
                    {"Rule", oo.Rule},
                    {"ElseIfRule", oo.ElseIfRule},
                    {"ElseIfLayer", oo.ElseIfLayer.Name},
                    {"ReleaseAnchor", oo.ReleaseAnchor.ToString()}
                })
            ' From here on, HostApplicationServices.WorkingDatabase refers to the target database,
            ' and every lookup below uses it.
            db_to_restore = SetWorkingDatabase(db)

            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                If ent.ExtensionDictionary.IsNull Then
                    ' The entity is opened for write in this transaction before an extension
                    ' dictionary is created on it.
                    tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                    ent.CreateExtensionDictionary()
                End If

                Dim ext_dict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)

                ' remove the dictionary if it already exists
                If ext_dict.Contains(GarbeRenDefaults.ObjectOptDictName) Then
                    ' The old sub-dictionary is detached and erased so the new one can take the
                    ' same key, which makes saving a full replacement rather than a merge.
                    Dim oldObjectOptDictId As ObjectId = ext_dict.GetAt(GarbeRenDefaults.ObjectOptDictName)
                    ext_dict.Remove(oldObjectOptDictId)
                    tr.GetObject(oldObjectOptDictId, OpenMode.ForWrite).Erase()
                End If

                ' create the new object option
                Dim oo_dict As New DBDictionary
                ' Entries are hard-owned by the new dictionary.
                oo_dict.TreatElementsAsHard = True
                ext_dict.SetAt(GarbeRenDefaults.ObjectOptDictName, oo_dict)
                ' The dictionary gets its id from SetAt and must then be registered with the
                ' transaction so it is committed with it.
                tr.AddNewlyCreatedDBObject(oo_dict, True)

                tr.GetObject(oo_dict.ObjectId, OpenMode.ForWrite)
                Dim oo_xrec As New Xrecord()
                ' Group code 1 stores text. Rule and ElseIfRule are trimmed, so both must be
                ' non-null. With an empty ElseIfRule the record becomes [rule, "", "", False].
                Dim xrec_data As New ResultBuffer(New TypedValue(1, oo.Rule.Trim()))
                xrec_data.Add(New TypedValue(1, oo.ElseIfRule.Trim()))
                ' The test uses the untrimmed ElseIfRule, so a whitespace-only value is stored as
                ' empty text but still takes the Else branch and writes its layer and flag.
                If oo.ElseIfRule = String.Empty Then
                    xrec_data.Add(New TypedValue(1, String.Empty))
                    ' Group code 290 stores a boolean; without an else-if rule the release anchor
                    ' is always saved as False.
                    xrec_data.Add(New TypedValue(290, False))
                Else

                    ' The layer is resolved by name in the target database. An unknown name stores
                    ' empty text instead of an id, which GetObjectOpt then skips.
                    If (oo.ElseIfRule <> String.Empty) AndAlso GetLayerId(HostApplicationServices.WorkingDatabase, oo.ElseIfLayer.Name).IsValid Then
                        ' Group code 340 stores the layer as an object reference.
                        xrec_data.Add(New TypedValue(340, GetLayerId(HostApplicationServices.WorkingDatabase, oo.ElseIfLayer.Name)))
                    Else
                        xrec_data.Add(New TypedValue(1, String.Empty))
                    End If
                    xrec_data.Add(New TypedValue(290, oo.ReleaseAnchor))
                End If
                oo_xrec.Data = xrec_data

                ' The single xrecord sits under a fixed name, which GetObjectOpt looks up.
                oo_dict.SetAt(GarbeRenDefaults.ObjectOptXrecName, oo_xrec)
                tr.AddNewlyCreatedDBObject(oo_xrec, True)

                ' Without Commit, the new dictionary, the xrecord and the erase of the old one are
                ' all discarded.
                tr.Commit()
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' recordLogFile chooses between showing a message box and returning the message
            ' through errorMsg; other exception types propagate after Finally runs.
            If Not recordLogFile Then
                MsgBox(ex.Message)
            Else
                errorMsg = ex.Message
            End If
            LogService._logger.LogError($"Error in {NameOf(SaveObjectOpt)}", ex)
        Finally
            ' The value from the first SetWorkingDatabase call is passed back, even after a
            ' failure.
            db_to_restore = SetWorkingDatabase(db_to_restore)
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveObjectOpt)} END")
    End Sub

#End Region
#Region "Location Options"
    ''' <summary>
    ''' Get all Location Options in the provided model/paper space block.
    ''' </summary>
    ''' <param name="btr">Model/Paper space block to search</param>
    ''' <returns>List(Of LocationOpt) of rules in provided block.</returns>
    Public Function GetAllLocationOpt(Optional btr As BlockTableRecord = Nothing, Optional ErrorsOnly As Boolean = False, Optional db As Database = Nothing) As List(Of LocationOpt)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllLocationOpt)} START")
        ' The project rule XML is only needed for validation, so it is loaded only in ErrorsOnly
        ' mode.
        Dim projectRulesXml As String = ""
        If ErrorsOnly Then
            projectRulesXml = GarbeRenDefaults.GetGarbeRenXML()
        End If

        Dim ltm_id As New ObjectId
        ' Without an explicit database, the active document's current long transaction is looked
        ' up; with one, ltm_id stays null and no entity is filtered out.
        If db Is Nothing Then
            ltm_id = Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager.CurrentLongTransactionFor(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument)
        End If

        Dim db_to_restore As Database = Nothing
        Dim result As New List(Of LocationOpt)
        Try
            db_to_restore = SetWorkingDatabase(db)

            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim lt As LongTransaction = Nothing
                If Not ltm_id.IsNull Then
                    lt = tr.GetObject(ltm_id, OpenMode.ForRead)
                End If

                ' With no block given, the scan covers model space of the working database.
                If btr Is Nothing Then
                    btr = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
                End If

                For Each id As ObjectId In btr
                    ' While a long transaction is active, entities outside its work set are
                    ' skipped.
                    If lt IsNot Nothing AndAlso Not lt.WorkSetHas(id, False) Then
                        Continue For
                    End If

                    Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                    Dim ext_id As ObjectId = ent.ExtensionDictionary
                    If Not ext_id.IsNull Then
                        Dim ext_dict As DBDictionary = _
                        tr.GetObject(ent.ExtensionDictionary,
                                     OpenMode.ForRead)

                        If ext_dict.Contains(GarbeRenDefaults.LocationOptDictName) Then
                            Dim hasError As Boolean = False
                            Dim locOpt As New LocationOpt()
                            locOpt.Ent = ent
                            Dim lco_col As New ObservableCollection(Of LocationOptCond)
                            locOpt.Conditions = lco_col

                            Dim lco_dict_id As ObjectId = _
                            ext_dict.GetAt(GarbeRenDefaults.LocationOptDictName)
                            Dim lco_dict As DBDictionary = tr.GetObject(lco_dict_id, OpenMode.ForRead)

                            ' Conditions are keyed by name plus 1..Count-1, leaving one entry for
                            ' the common xrecord. For example, a dictionary with the common record
                            ' and three conditions has Count 4, so suffixes 1, 2 and 3 are read.
                            For i = 1 To lco_dict.Count - 1
                                Dim lco As New LocationOptCond(locOpt, "")
                                ' The flag is reset so each condition is judged on its own rule.
                                hasError = False
                                Dim lco_xrec_id As ObjectId = lco_dict.GetAt(GarbeRenDefaults.LocationOptConditionXrecName & i)
                                Dim lco_xrec As Xrecord = tr.GetObject(lco_xrec_id, OpenMode.ForRead)
                                ' An xrecord without data is skipped and adds no condition.
                                If lco_xrec.Data Is Nothing OrElse lco_xrec.Data.AsArray.Length = 0 Then Continue For
                                lco.Rule = lco_xrec.Data.AsArray(0).Value

                                If ErrorsOnly Then
                                    ' A non-null RulePart from ValidRule marks this condition as
                                    ' failing.
                                    Dim optRule As New OptRule(projectRulesXml, lco.Rule)
                                    Dim rulePart As RulePart = optRule.ValidRule(projectRulesXml)
                                    If rulePart IsNot Nothing Then
                                        hasError = True
                                    End If
                                End If

                                Try
                                    ' Slot 1 references the origin object. If opening it raises an
                                    ' AutoCAD exception, a warning is logged, OriginHandle stays
                                    ' unset and the condition is still kept.
                                    Dim loc_id As ObjectId = lco_xrec.Data.AsArray(1).Value
                                    Dim loc_dbo As DBObject = tr.GetObject(loc_id, OpenMode.ForRead)
                                    lco.OriginHandle = loc_dbo.Handle.ToString()
                                Catch e As Autodesk.AutoCAD.Runtime.Exception
                                    LogService._logger.LogWarning($"Error Details: {e.Message} | StackTrace: {e.StackTrace}")
                                End Try

                                Try
                                    ' Slot 2 references the destination object and is handled the
                                    ' same way as the origin.
                                    Dim des_id As ObjectId = lco_xrec.Data.AsArray(2).Value
                                    Dim des_dbo As DBObject = tr.GetObject(des_id, OpenMode.ForRead)
                                    lco.DestinationHandle = des_dbo.Handle.ToString()
                                Catch e As Autodesk.AutoCAD.Runtime.Exception
                                    LogService._logger.LogWarning($"Error Details: {e.Message} | StackTrace: {e.StackTrace}")
                                End Try

                                ' In ErrorsOnly mode only conditions flagged above are collected;
                                ' otherwise every condition read is kept.
                                If Not ErrorsOnly Then
                                    lco_col.Add(lco)
                                Else
                                    If ErrorsOnly Then
                                        If hasError Then
                                            lco_col.Add(lco)
                                        End If
                                    End If
                                End If
                            Next

                            ' Entities left with no conditions, because all were filtered out or
                            ' empty, are omitted. Slot 0 of the common xrecord supplies the delete
                            ' flag.
                            If locOpt.Conditions.Count > 0 Then
                                Dim lco_common_xrec_id As ObjectId = lco_dict.GetAt(GarbeRenDefaults.LocationOptCommonXrecName)
                                Dim lco_common_xrec As Xrecord = tr.GetObject(lco_common_xrec_id, OpenMode.ForRead)
                                Dim delFlag As TypedValue = lco_common_xrec.Data.AsArray(0)
                                locOpt.Delete = delFlag.Value
                                result.Add(locOpt)
                            End If
                        End If
                    End If
                Next

            End Using

        Catch e As Autodesk.AutoCAD.Runtime.Exception
            ' An AutoCAD exception anywhere in the scan ends it, and the options gathered so far
            ' are still returned.
            LogService._logger.LogWarning($"Error Details: {e.Message} | StackTrace: {e.StackTrace}")
        Finally
            ' The working database is put back using the value saved from the first call.
            db_to_restore = SetWorkingDatabase(db_to_restore)
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllLocationOpt)} END")
        ' The list is empty, never Nothing, when no options are found.
        Return result
    End Function
#End Region

End Module
