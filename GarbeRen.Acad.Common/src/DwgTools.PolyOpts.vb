' Reads and writes per-polyline option data kept in an extension dictionary under
' GarbeRenDefaults.PolyOptDictName. That data is one common Xrecord holding the stretch and copy
' flags, plus numbered condition Xrecords that each hold a rule string and, optionally, soft
' pointers to an origin and a destination object. SavePolyOpt replaces the whole dictionary on
' every save and numbers conditions from 1. GetPolyOpt and GetAllPolyOpts read them back by
' looping 1 To Count - 1, which relies on the common record being the only other entry. Both
' readers share GetCommonDataForPolyOpt to fill Stretch and IsCopy, and the scan and the save
' switch the working database through SetWorkingDatabase and switch back in a Finally block.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices

Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Partial Public Module DwgTools

#Region "PolyOpt"

    ''' <summary>
    ''' Scans a block table record, by default model space of the working database, and returns one
    ''' PolyOpt for each polyline that carries poly-opt data and ends up with at least one
    ''' condition. With ErrorsOnly set, a condition is kept only when OptRule.ValidRule returns an
    ''' object, so a polyline whose conditions are all dropped is left out. Any AutoCAD exception
    ''' stops the scan, and the PolyOpts gathered so far are returned.
    ''' </summary>
    Public Function GetAllPolyOpts(Optional btr As BlockTableRecord = Nothing,
            Optional ErrorsOnly As Boolean = False,
                                   Optional db As Database = Nothing) _
            As List(Of PolyOpt)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllPolyOpts)} START")

        ' The defaults XML is fetched once and reused for every rule check; it stays empty when
        ' ErrorsOnly is False because no rule check happens then.
        Dim strLSXML = ""
        If ErrorsOnly Then
            strLSXML = GarbeRenDefaults.GetGarbeRenXML()
        End If

        Dim oLt As New ObjectId

        ' A long transaction is looked up only for the active document, and only when no database
        ' is passed; when a database is given, oLt stays null and every entity is scanned.
        If db Is Nothing Then
            oLt = Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager _
                       .CurrentLongTransactionFor(Autodesk.AutoCAD.ApplicationServices.Core.Application _
                       .DocumentManager.MdiActiveDocument)
        End If

        Dim oCopyDB As Database = Nothing
        Dim lstPolyOpts As New List(Of PolyOpt)
        Try
            'Get all polyOpts
            oCopyDB = SetWorkingDatabase(db)
            ' The transaction is started on the working database after the switch, so it targets
            ' db when one was given; it is never committed because it only reads.
            Using oTr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim acLT As LongTransaction = Nothing
                ' When a long transaction is active, entries outside its work set are skipped
                ' below, which limits the scan to the objects in that work set.
                If Not oLt.IsNull Then acLT = oTr.GetObject(oLt, OpenMode.ForRead)

                If btr Is Nothing Then
                    btr = oTr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
                End If
                For Each elementId As ObjectId In btr
                    If Not acLT Is Nothing Then
                        If Not acLT.WorkSetHas(elementId, False) Then Continue For
                    End If

                    ' The class is tested on the ObjectId before opening, so non-polyline entities
                    ' are never opened.
                    If elementId.ObjectClass.IsDerivedFrom(RXObject.GetClass(GetType(Polyline))) Then
                        ' Get the Polyline object.
                        Dim acPoly As Polyline = oTr.GetObject(elementId, OpenMode.ForRead)
                        ' Check to see if Polyline has an extension dictionary.
                        If Not acPoly.ExtensionDictionary.IsNull Then
                            ' Get extension dictionary.
                            Dim acExtDict As DBDictionary = oTr.GetObject(acPoly.ExtensionDictionary, OpenMode.ForRead)
                            ' Check to see if Polyline has poly-opt data.
                            If acExtDict.Contains(GarbeRenDefaults.PolyOptDictName) Then
                                ' bIsValid is reset for each condition below and only matters when
                                ' ErrorsOnly is set.
                                Dim bIsValid = False
                                Dim oPolyOpt = New PolyOpt
                                oPolyOpt.Polyline = acPoly
                                oPolyOpt.Area = acPoly.Area
                                ' Id holds the string form of the ObjectId, not the handle, and
                                ' Category holds the runtime type name, e.g. Polyline.
                                oPolyOpt.Element = New ElementModel With {
                                    .Id = acPoly.ObjectId.ToString,
                                    .Category = acPoly.GetType().Name
                                }
                                Dim lstConds As New ObservableCollection(Of PolyOptCond)
                                oPolyOpt.Conditions = lstConds
                                Dim oPolyOptId As ObjectId = acExtDict.GetAt(GarbeRenDefaults.PolyOptDictName)
                                Dim acPolyOptDict As DBDictionary =
                                            oTr.GetObject(oPolyOptId, OpenMode.ForRead)
                                ' Entry names run from 1 to Count - 1 because the dictionary also
                                ' holds the common Xrecord; e.g. a dictionary with 3 entries
                                ' yields conditions 1 and 2.
                                For oPolyOptionCount = 1 To (acPolyOptDict.Count - 1)
                                    Dim oPolyOptCondition = New PolyOptCond(oPolyOpt, "")

                                    Dim oConditionXrecId As ObjectId =
                                    acPolyOptDict.GetAt(GarbeRenDefaults.PolyOptConditionXrecName & oPolyOptionCount)
                                    Dim oConditionXrec As Xrecord =
                                        oTr.GetObject(oConditionXrecId, OpenMode.ForRead)

                                    ' The first value of every condition record is the rule text;
                                    ' SavePolyOpt always writes it in that position.
                                    oPolyOptCondition.Rule = oConditionXrec.Data.AsArray.ElementAt(0).Value
                                    If ErrorsOnly Then
                                        Dim oOptRule As New OptRule(strLSXML, oPolyOptCondition.Rule)
                                        Dim oInvalidRule = oOptRule.ValidRule(strLSXML)
                                        bIsValid = False
                                        If Not oInvalidRule Is Nothing Then bIsValid = True
                                    End If
                                    ' Without ErrorsOnly every condition is kept; with it, only
                                    ' those whose ValidRule result was not Nothing.
                                    If Not ErrorsOnly OrElse (ErrorsOnly AndAlso bIsValid) Then
                                        lstConds.Add(oPolyOptCondition)
                                        ' Records written with only the rule text have one value,
                                        ' so origin and destination are read only when at least
                                        ' three values exist.
                                        If Not oConditionXrec.Data.AsArray.Count < 3 Then
                                            ' Origin and destination are resolved in separate Try
                                            ' blocks so that a failure on one is logged and the
                                            ' other is still read; a null or erased id leaves that
                                            ' handle unset.
                                            Try
                                                Dim oOriginId As ObjectId = oConditionXrec.Data.AsArray.ElementAt(1).Value
                                                If Not oOriginId.IsNull AndAlso Not oOriginId.IsErased Then
                                                    Dim oOrigin As DBObject =
                                                oTr.GetObject(oOriginId, OpenMode.ForRead)
                                                    oPolyOptCondition.OriginHandle = oOrigin.Handle.ToString
                                                End If
                                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                LogService._logger.LogWarning(
                                                    $"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                            End Try
                                            Try
                                                Dim oDestId As ObjectId = oConditionXrec.Data.AsArray.ElementAt(2).Value
                                                If Not oDestId.IsNull AndAlso Not oDestId.IsErased Then
                                                    Dim oDest As DBObject =
                                                oTr.GetObject(oDestId, OpenMode.ForRead)
                                                    oPolyOptCondition.DestinationHandle = oDest.Handle.ToString
                                                End If
                                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                LogService._logger.LogWarning(
                                                $"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                            End Try
                                        End If
                                    End If
                                Next

                                ' PolyOpts with no conditions left, including those whose
                                ' conditions were all filtered out, are not returned, and their
                                ' flags are never read.
                                If oPolyOpt.Conditions.Count > 0 Then
                                    ''Get stretch/copy
                                    GetCommonDataForPolyOpt(oTr, oPolyOpt, acPolyOptDict)

                                    lstPolyOpts.Add(oPolyOpt)
                                End If
                            End If
                        End If
                    End If
                Next
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning(
                $"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        Finally
            ' Runs even after an exception, handing back what the first SetWorkingDatabase call
            ' returned.
            oCopyDB = SetWorkingDatabase(oCopyDB)
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllPolyOpts)} END")
        Return lstPolyOpts
    End Function

    ''' <summary>
    ''' Fills Stretch from the first value of the common Xrecord and IsCopy from the second. IsCopy
    ''' is set only when the record holds exactly two values, so a one-value record leaves it as the
    ''' PolyOpt already had it. Exceptions are not caught here and surface in the caller's handler.
    ''' </summary>
    Private Sub GetCommonDataForPolyOpt(tr As Transaction, po As PolyOpt, fod As DBDictionary)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetCommonDataForPolyOpt)} START")

        Dim oCommonId As ObjectId =
                    fod.GetAt(GarbeRenDefaults.PolyOptCommonXrecName)
        Dim oCommonXrec As Xrecord =
                        tr.GetObject(oCommonId, OpenMode.ForRead)
        Dim oTypedValue0 As TypedValue = oCommonXrec.Data.AsArray().ElementAt(0)
        If oCommonXrec.Data.AsArray.Count = 2 Then
            Dim oTypedValue1 As TypedValue = oCommonXrec.Data.AsArray().ElementAt(1)
            po.IsCopy = CBool(oTypedValue1.Value) 'Copy 
        End If
        po.Stretch = CBool(oTypedValue0.Value) 'Stretch

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetCommonDataForPolyOpt)} END")

    End Sub

    ''' <summary>
    ''' Reads the poly-opt data of a single polyline in db, which defaults to the working database.
    ''' Unlike GetAllPolyOpts, it keeps every condition without rule checks and reads the flags even
    ''' when no condition exists. Polyline and Area are always set, and the partly filled PolyOpt is
    ''' still returned when no data is found or an AutoCAD exception occurs.
    ''' </summary>
    Public Function GetPolyOpt(pl As Polyline, Optional db As Database = Nothing) As PolyOpt
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetPolyOpt)} START")

        Dim po As New PolyOpt
        po.Polyline = pl
        po.Area = pl.Area

        Try
            If db Is Nothing Then db = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase

            Using acTrans As Transaction = db.TransactionManager.StartTransaction
                ' The passed polyline is used as is rather than reopened in acTrans; only its
                ' dictionaries are opened through the transaction.
                Dim acPoly As Polyline = pl

                ' Check to see if Polyline has an extension dictionary.
                If Not acPoly.ExtensionDictionary.IsNull Then
                    ' Get extension dictionary.
                    Dim acExtDict As DBDictionary =
                                        acTrans.GetObject(acPoly.ExtensionDictionary, OpenMode.ForRead)

                    ' Check to see if Polyline has poly-opt data.
                    If acExtDict.Contains(GarbeRenDefaults.PolyOptDictName) Then
                        Dim lstConds As New ObservableCollection(Of PolyOptCond)
                        ' Conditions is assigned only when poly-opt data exists; otherwise it
                        ' keeps whatever a new PolyOpt holds.
                        po.Conditions = lstConds
                        Dim oPolyOptId As ObjectId = acExtDict.GetAt(GarbeRenDefaults.PolyOptDictName)
                        Dim acPolyOptDict As DBDictionary =
                                        acTrans.GetObject(oPolyOptId, OpenMode.ForRead)
                        ' Same numbering rule as GetAllPolyOpts: entries 1 to Count - 1, with the
                        ' common Xrecord as the remaining entry.
                        For oPolyOptionCount = 1 To (acPolyOptDict.Count - 1)
                            Dim oPolyOptCondition = New PolyOptCond(po, "")

                            Dim oConditionXrecId As ObjectId =
                                acPolyOptDict.GetAt(GarbeRenDefaults.PolyOptConditionXrecName & oPolyOptionCount)
                            Dim oConditionXrec As Xrecord =
                                acTrans.GetObject(oConditionXrecId, OpenMode.ForRead)

                            oPolyOptCondition.Rule = oConditionXrec.Data.AsArray.ElementAt(0).Value
                            lstConds.Add(oPolyOptCondition)
                            ' Only three-value records carry object links, and each link is
                            ' resolved in its own Try so one bad id does not lose the other.
                            If Not oConditionXrec.Data.AsArray.Count < 3 Then
                                Try
                                    Dim oOriginId As ObjectId = oConditionXrec.Data.AsArray.ElementAt(1).Value
                                    If Not oOriginId.IsNull AndAlso Not oOriginId.IsErased Then
                                        Dim oOrigin As DBObject = acTrans.GetObject(oOriginId, OpenMode.ForRead)
                                        oPolyOptCondition.OriginHandle = oOrigin.Handle.ToString
                                    End If
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    LogService._logger.LogWarning(
                                        $"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                End Try
                                Try
                                    Dim oDestId As ObjectId = oConditionXrec.Data.AsArray.ElementAt(2).Value
                                    If Not oDestId.IsNull AndAlso Not oDestId.IsErased Then
                                        Dim oDest As DBObject = acTrans.GetObject(oDestId, OpenMode.ForRead)
                                        oPolyOptCondition.DestinationHandle = oDest.Handle.ToString
                                    End If
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    LogService._logger.LogWarning(
                                        $"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                End Try
                            End If
                        Next

                        ''Get stretch/copy
                        GetCommonDataForPolyOpt(acTrans, po, acPolyOptDict)

                    End If
                End If
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning(
                $"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetPolyOpt)} END")
        Return po

    End Function

    ''' <summary>
    ''' Writes po into pl's extension dictionary, replacing any previous poly-opt data, and returns
    ''' True after committing. On an AutoCAD exception it returns False and the uncommitted
    ''' transaction is discarded. The message goes to a message box, or into errorMsg when
    ''' recordLogFile is True.
    ''' </summary>
    Public Function SavePolyOpt(pl As Polyline, po As PolyOpt, Optional db As Database = Nothing,
                                Optional ByRef errorMsg As String = "", Optional recordLogFile As Boolean = False) _
        As Boolean

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SavePolyOpt)} START")

        Dim oCopyDB As Database = Nothing
        Try
            LogService._logger.LogDebug($"{NameOf(SavePolyOpt)}",
                                        New Dictionary(Of String, String) From {
                                        {NameOf(po.Polyline), pl.Handle.ToString},
                                        {NameOf(po.Stretch), po.Stretch.ToString},
                                        {NameOf(po.IsCopy), po.IsCopy.ToString}})
            ' Switches to db if one is given; the returned database is passed back in the Finally
            ' block.
            oCopyDB = SetWorkingDatabase(db)
            Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim acPoly As Polyline = pl
                ' Check to see if Polyline has an extension dictionary.
                If acPoly.ExtensionDictionary.IsNull Then
                    ' Create extension dictionary.
                    acTrans.GetObject(acPoly.ObjectId, OpenMode.ForWrite)
                    acPoly.CreateExtensionDictionary()
                End If

                ' Get extension dictionary.
                Dim acExtDict As DBDictionary =
                                acTrans.GetObject(acPoly.ExtensionDictionary, OpenMode.ForWrite)

                ' Check to see if Polyline has poly-opt data.
                If acExtDict.Contains(GarbeRenDefaults.PolyOptDictName) Then
                    ' The old dictionary is detached and erased, so every save rewrites all flags
                    ' and conditions from po instead of merging with stored data.
                    Dim oOldPolyOptId As ObjectId = acExtDict.GetAt(GarbeRenDefaults.PolyOptDictName)
                    acExtDict.Remove(oOldPolyOptId)
                    acTrans.GetObject(oOldPolyOptId, OpenMode.ForWrite).Erase()
                End If

                Dim oPolyOptDict As New DBDictionary
                With oPolyOptDict
                    ' Hard ownership of the entries ties the lifetime of the Xrecords to this
                    ' dictionary.
                    .TreatElementsAsHard = True
                End With
                acExtDict.SetAt(GarbeRenDefaults.PolyOptDictName,
                                oPolyOptDict)
                ' The new dictionary is registered with the transaction after SetAt gives it an
                ' owner, so the transaction manages and commits it.
                acTrans.AddNewlyCreatedDBObject(oPolyOptDict, True)

                acTrans.GetObject(oPolyOptDict.ObjectId, OpenMode.ForWrite)

                ' Create XRecord with 2 values: stretch flag, copy flag
                Dim oPolyOptCommonXrec As New Xrecord
                ' Order matters: GetCommonDataForPolyOpt reads Stretch at index 0 and IsCopy at
                ' index 1.
                oPolyOptCommonXrec.Data = New ResultBuffer(New TypedValue(DxfCode.Bool, po.Stretch), New TypedValue(DxfCode.Bool, po.IsCopy))

                ' Add XRecord to Dictionary
                oPolyOptDict.SetAt(GarbeRenDefaults.PolyOptCommonXrecName, oPolyOptCommonXrec)
                acTrans.AddNewlyCreatedDBObject(oPolyOptCommonXrec, True)
                ' Conditions are numbered from 1 to match the readers' loop; e.g. two conditions
                ' give entries 1 and 2 plus the common record, for a Count of 3.
                Dim counter = 1
                For Each oPolyOptCondition In po.Conditions
                    Dim oPolyOptXrecBuffer As New ResultBuffer
                    Dim oPolyOptInitial As New Xrecord
                    ' When either handle does not resolve to a valid ObjectId, only the rule is
                    ' stored, so neither link is kept even if the other handle resolves. The
                    ' readers then skip links because fewer than three values exist.
                    If Not GetObjectIdByHandle(oPolyOptCondition.OriginHandle, HostApplicationServices.WorkingDatabase).IsValid OrElse Not GetObjectIdByHandle(oPolyOptCondition.DestinationHandle, HostApplicationServices.WorkingDatabase).IsValid Then
                        oPolyOptXrecBuffer = New ResultBuffer(New TypedValue(DxfCode.Text, oPolyOptCondition.Rule))
                    Else
                        ' Links are stored as soft pointers, which reference the origin and
                        ' destination objects without owning them.
                        oPolyOptXrecBuffer = New ResultBuffer(New TypedValue(DxfCode.Text, oPolyOptCondition.Rule),
                                                              New TypedValue(DxfCode.SoftPointerId, GetObjectIdByHandle(oPolyOptCondition.OriginHandle, HostApplicationServices.WorkingDatabase)),
                                                              New TypedValue(DxfCode.SoftPointerId, GetObjectIdByHandle(oPolyOptCondition.DestinationHandle, HostApplicationServices.WorkingDatabase)))
                    End If

                    oPolyOptInitial.Data = oPolyOptXrecBuffer
                    oPolyOptDict.SetAt(GarbeRenDefaults.PolyOptConditionXrecName & counter, oPolyOptInitial)
                    acTrans.AddNewlyCreatedDBObject(oPolyOptInitial, True)
                    counter += 1
                Next

                ' Returning inside Using still disposes the transaction after Commit, and the
                ' Finally block still restores the working database.
                acTrans.Commit()
                Return True

            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogError($"Error in {NameOf(SavePolyOpt)}", ex)
            ' recordLogFile selects how the error is reported: False shows a message box, and True
            ' hands the text back through errorMsg.
            If Not recordLogFile Then
                MsgBox(ex.Message)
            Else
                errorMsg = ex.Message
            End If
            Return False
        Finally
            oCopyDB = SetWorkingDatabase(oCopyDB)
        End Try
    End Function

#End Region

End Module
