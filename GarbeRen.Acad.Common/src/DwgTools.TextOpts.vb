' Stores "text option" conditions in each entity's extension dictionary and reads them back. They
' live in a sub-dictionary named TextOptDictName that holds one Xrecord per condition, keyed
' TextOptConditionXrecName plus a 1-based index. SaveTextOpt replaces that sub-dictionary and
' writes five typed values per condition: rule, prefix, text, suffix and the replace flag.
' GetTextOpt and GetAllTextOpts read the values back by the same positions and key numbering, so
' all three must change together. SaveTextOpt and GetAllTextOpts switch the working database with
' SetWorkingDatabase and hand the previous one back in Finally.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices.Core

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports AcRx = Autodesk.AutoCAD.Runtime
Imports System.Linq
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports System.Reflection
Imports GarbeRen.Logging
Imports GarbeRen.Acad.Common.AcApp

Partial Public Module DwgTools

    ''' <summary>
    ''' Scans a block table record, model space by default, and returns one TextOpt per entity that
    ''' keeps at least one condition. With ErrorsOnly it keeps only conditions whose rule yields a
    ''' RulePart from ValidRule.
    ''' </summary>
    Public Function GetAllTextOpts(Optional btr As BlockTableRecord = Nothing,
                                   Optional ErrorsOnly As Boolean = False,
                                   Optional db As Database = Nothing) As List(Of TextOpt)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllTextOpts)} START")

        Dim _garbeRenXML As String = ""
        ' The XML is loaded only when rules must be checked; otherwise it stays empty and is never
        ' used.
        If ErrorsOnly Then _garbeRenXML = GarbeRenDefaults.GetGarbeRenXML
        Dim existingId As ObjectId = Nothing

        ' The long transaction is looked up only when no database is passed, because it belongs to
        ' the active document. With an explicit database existingId stays null, so no work-set
        ' filter applies.
        If db Is Nothing Then
            existingId = Application.LongTransactionManager.CurrentLongTransactionFor(Application.DocumentManager.MdiActiveDocument)
        End If
        Dim orgDb As Database = Nothing

        Dim output As New List(Of TextOpt)

        Try

            orgDb = SetWorkingDatabase(db)

            ' The transaction is never committed, so disposing it aborts it; nothing here writes
            ' to the drawing.
            Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim currentLayerAsLongTransaction As LongTransaction = Nothing

                If Not existingId.IsNull Then
                    currentLayerAsLongTransaction = tr.GetObject(existingId, OpenMode.ForRead)
                End If

                If btr Is Nothing Then btr = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase),
                                                          OpenMode.ForRead)


                For Each id In btr

                    If Not currentLayerAsLongTransaction Is Nothing Then
                        ' Entities outside the work set of the active long transaction are
                        ' skipped.
                        If Not currentLayerAsLongTransaction.WorkSetHas(id, False) Then
                            Continue For
                        End If
                    End If

                    Dim acEnt As Entity = tr.GetObject(id, OpenMode.ForRead)
                    ' Erased entities are skipped, so deleted objects contribute no conditions.
                    If acEnt.IsErased Then Continue For

                    If Not acEnt.ExtensionDictionary.IsNull Then
                        Dim extDict As DBDictionary = tr.GetObject(acEnt.ExtensionDictionary, OpenMode.ForRead)
                        If extDict.Contains(TextOptDictName) Then
                            Dim benable As Boolean = False
                            Dim opt As New TextOpt(acEnt)
                            opt.Conditions = New ObservableCollection(Of TextOptCond)

                            Dim textOptDictId As ObjectId = extDict.GetAt(TextOptDictName)
                            Dim textOptDict As DBDictionary = tr.GetObject(textOptDictId, OpenMode.ForRead)
                            ' Keys are read as 1..Count, matching the numbering in SaveTextOpt; a
                            ' dictionary of 3 entries reads suffixes 1, 2 and 3. A gap in the
                            ' numbering makes GetAt throw, and the outer Catch then ends the whole
                            ' scan.
                            For i As Integer = 1 To textOptDict.Count
                                Dim tOpt As New TextOptCond(opt, "")
                                Dim dictVrsn As ObjectId = textOptDict.GetAt(TextOptConditionXrecName & i)
                                Dim Vrsn As Xrecord = tr.GetObject(dictVrsn, OpenMode.ForRead)
                                ' Positions 0 to 4 follow the order of the ResultBuffer built in
                                ' SaveTextOpt; position 4 is the Bool flag.
                                tOpt.Rule = Vrsn.Data.AsArray.ElementAt(0).Value
                                tOpt.Prefix = Vrsn.Data.AsArray.ElementAt(1).Value
                                tOpt.Text = Vrsn.Data.AsArray.ElementAt(2).Value
                                tOpt.Suffix = Vrsn.Data.AsArray.ElementAt(3).Value
                                tOpt.ReplaceText = Vrsn.Data.AsArray.ElementAt(4).Value

                                If ErrorsOnly Then
                                    ' Each condition is checked on its own, so benable holds the
                                    ' result for the current condition only.
                                    Dim fakeRule As New OptRule(_garbeRenXML, tOpt.Rule)
                                    Dim validRule As RulePart = fakeRule.ValidRule(_garbeRenXML)
                                    benable = validRule IsNot Nothing
                                End If

                                If (ErrorsOnly = False) OrElse ((ErrorsOnly) AndAlso benable) Then
                                    opt.Conditions.Add(tOpt)
                                End If

                            Next
                            ' An entity that has the dictionary but no condition left after
                            ' filtering is omitted.
                            If opt.Conditions.Count > 0 Then
                                output.Add(opt)
                            End If

                        End If
                    End If
                Next
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught; the list gathered so far is still
            ' returned. Any other exception propagates after Finally has restored the working
            ' database.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        Finally
            orgDb = SetWorkingDatabase(orgDb)
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllTextOpts)} END")
        Return output
    End Function
    ''' <summary>
    ''' Reads the conditions of one entity without switching the working database, using a
    ''' transaction from db or, if none is given, from the current working database. Returns Nothing
    ''' when no condition was read.
    ''' </summary>
    Public Function GetTextOpt(ent As Entity,
                                Optional db As Database = Nothing) As TextOpt

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetTextOpt)} START")

        Dim opt As New TextOpt(ent)

        Try
            If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

            ' Read-only use; the transaction is left uncommitted.
            Using tr As Transaction = db.TransactionManager.StartTransaction

                If Not ent.ExtensionDictionary.IsNull Then
                    Dim extDict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                    If extDict.Contains(TextOptDictName) Then
                        opt.Conditions = New ObservableCollection(Of TextOptCond)

                        Dim textOptDictId As ObjectId = extDict.GetAt(TextOptDictName)
                        Dim textOptDict As DBDictionary = tr.GetObject(textOptDictId, OpenMode.ForRead)
                        ' Same 1-based key numbering as in SaveTextOpt and GetAllTextOpts.
                        For i As Integer = 1 To textOptDict.Count
                            Dim tOpt As New TextOptCond(opt, "")
                            Dim dictVrsn As ObjectId = textOptDict.GetAt(TextOptConditionXrecName & i)
                            Dim Vrsn As Xrecord = tr.GetObject(dictVrsn, OpenMode.ForRead)
                            tOpt.Rule = Vrsn.Data.AsArray.ElementAt(0).Value
                            tOpt.Prefix = Vrsn.Data.AsArray.ElementAt(1).Value
                            tOpt.Text = Vrsn.Data.AsArray.ElementAt(2).Value
                            tOpt.Suffix = Vrsn.Data.AsArray.ElementAt(3).Value
                            tOpt.ReplaceText = Vrsn.Data.AsArray.ElementAt(4).Value

                            opt.Conditions.Add(tOpt)


                        Next
                    End If
                End If
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' If reading fails partway, the conditions already added are kept and still returned.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try

        If opt.Conditions.Count > 0 Then
            Return opt
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Replaces every stored condition of ent with opt.Conditions. On an AutoCAD error the message
    ''' goes to a message box, or into errorMsg when recordLogFile is True.
    ''' </summary>
    Public Sub SaveTextOpt(ent As Entity, opt As TextOpt, Optional db As Database = Nothing,
                            Optional ByRef errorMsg As String = "", Optional recordLogFile As Boolean = False)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveTextOpt)} START")
        Dim orgDb As Database = Nothing
        Try

            orgDb = SetWorkingDatabase(db)

            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

                ' Creating an extension dictionary needs write access, so the entity is opened for
                ' write first.
                If ent.ExtensionDictionary.IsNull Then
                    tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                    ent.CreateExtensionDictionary()
                End If

                Dim extDict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)
                ' The old sub-dictionary is detached and erased rather than merged, so deleted
                ' conditions do not linger and numbering restarts at 1.
                If extDict.Contains(TextOptDictName) Then
                    'If we already have some TEXTOPT associated with the object - remove it
                    Dim oldTextOptDictId As ObjectId = extDict.GetAt(TextOptDictName)
                    extDict.Remove(oldTextOptDictId)
                    tr.GetObject(oldTextOptDictId, OpenMode.ForWrite).Erase()
                End If


                'Add new TEXTOPT
                '  in extension dictionary of the object:
                Dim textOptDict As DBDictionary = New DBDictionary
                ' Makes the new dictionary hold its Xrecords through hard references.
                textOptDict.TreatElementsAsHard = True
                extDict.SetAt(TextOptDictName, textOptDict)
                ' The dictionary must be added to the transaction before its ObjectId is valid;
                ' the next line relies on it.
                tr.AddNewlyCreatedDBObject(textOptDict, True)
                tr.GetObject(textOptDict.ObjectId, OpenMode.ForWrite) '! Change to forWrite

                ' Starts at 1 to match the 1..Count loop used by the readers.
                Dim verCnt = 1
                For Each opti In opt.Conditions
                    LogService._logger.LogDebug($"{ NameOf(SaveTextOpt)}", New Dictionary(Of String, String) From {{NameOf(opti.Rule), opti.Rule},
                                                                                                                    {NameOf(opti.Prefix), opti.Prefix},
                                                                                                                    {NameOf(opti.Text), opti.Text},
                                                                                                                    {NameOf(opti.Suffix), opti.Suffix},
                                                                                                                    {NameOf(opti.ReplaceText), opti.ReplaceText.ToString}})
                    Dim Data As New ResultBuffer() 'appDataRB
                    Dim VersionData As New Xrecord
                    ' This order fixes the positions the readers expect: four DxfCode.Text
                    ' strings, then the DxfCode.Bool flag.
                    Data = New ResultBuffer(New TypedValue(DxfCode.Text, opti.Rule),
                                                    New TypedValue(DxfCode.Text, opti.Prefix),
                                                    New TypedValue(DxfCode.Text, opti.Text),
                                                    New TypedValue(DxfCode.Text, opti.Suffix),
                                                    New TypedValue(DxfCode.Bool, opti.ReplaceText)
                                        )

                    VersionData.Data = Data
                    ' The third condition, for example, is stored under TextOptConditionXrecName &
                    ' 3.
                    textOptDict.SetAt(TextOptConditionXrecName & verCnt, VersionData)
                    tr.AddNewlyCreatedDBObject(VersionData, True)
                    verCnt += 1

                Next
                ' Commit happens only after every condition is written. An exception before this
                ' point aborts the transaction, including the removal of the old dictionary, so
                ' the previous conditions stay in place.
                tr.Commit()
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogError($"Error in {NameOf(SaveTextOpt)}", ex)
            If recordLogFile = False Then
                MsgBox(ex.Message)
            Else
                ' errorMsg is ByRef, so the caller receives the message instead of a dialog.
                errorMsg = ex.Message
            End If

        Finally
            ' Restores the working database that was active before the call, even after an error.
            orgDb = SetWorkingDatabase(orgDb)
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveTextOpt)} END")
    End Sub

End Module
