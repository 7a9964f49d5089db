' Reads and writes a set of location options for an entity, stored in that entity's extension
' dictionary. SaveLocationOpt replaces a named sub-dictionary with one common Xrecord holding the
' Delete flag and one numbered Xrecord per condition. Each condition Xrecord holds the rule text
' plus soft pointers to an origin and a destination object. GetLocationOpt walks the same layout
' back into a LocationOpt whose conditions carry handle strings. Both methods rely on the names in
' GarbeRenDefaults, and the numbering from 1 in SaveLocationOpt is what the reader's loop bounds
' expect.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Imports Microsoft.Extensions.Configuration
Imports System.Collections.ObjectModel
Imports System.Data.Common

Imports GarbeRen.Acad.Common.Enums
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Utilities
Imports GarbeRen.Logging

Partial Public Module DwgTools
    ''' <summary>
    ''' Returns a LocationOpt with only Ent set when the entity has no extension dictionary or no
    ''' options dictionary. Any exception is logged, and the partly filled object is still returned.
    ''' </summary>
    Public Function GetLocationOpt(ent As Entity, Optional db As Database = Nothing) As LocationOpt
        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLocationOpt)} START")
        Dim locOpt As New LocationOpt
        locOpt.Ent = ent
        Try
            If db Is Nothing Then db = HostApplicationServices.WorkingDatabase
            ' The transaction is only read from and is disposed without Commit.
            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim extDicId As ObjectId = ent.ExtensionDictionary
                If Not extDicId.IsNull Then
                    Dim extDc As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                    If extDc.Contains(GarbeRenDefaults.LocationOptDictName) Then
                        Dim conditions As New ObservableCollection(Of LocationOptCond)

                        ' Conditions is attached before it is filled, so a failure partway through
                        ' leaves the conditions read up to that point.
                        locOpt.Conditions = conditions
                        Dim locationOptDictId As ObjectId = extDc.GetAt(GarbeRenDefaults.LocationOptDictName)
                        Dim locationOptDict As DBDictionary = tr.GetObject(locationOptDictId, OpenMode.ForRead)
                        ' The options dictionary holds the common Xrecord plus one Xrecord per
                        ' condition, so Count - 1 is the condition count. For example, three
                        ' conditions give Count 4, and j runs 1 to 3, matching the names
                        ' SaveLocationOpt writes from 1.
                        For j As Integer = 1 To locationOptDict.Count - 1
                            Dim cond As New LocationOptCond(locOpt)
                            Dim condXrecId As ObjectId = locationOptDict.GetAt(GarbeRenDefaults.LocationOptConditionXrecName & j)
                            Dim condXrec As Xrecord = tr.GetObject(condXrecId, OpenMode.ForRead)
                            ' SaveLocationOpt writes an empty buffer when a handle was invalid.
                            ' Such entries are skipped here, so the list can be shorter than the
                            ' stored count.
                            If condXrec.Data Is Nothing OrElse condXrec.Data.AsArray.Length = 0 Then Continue For
                            cond.Rule = condXrec.Data.AsArray.ElementAt(0).Value
                            ' Origin and destination are read separately. If one lookup fails, its
                            ' handle stays unset, but the condition is still added.
                            Try
                                Dim originId As ObjectId = condXrec.Data.AsArray.ElementAt(1).Value
                                Dim originObj As DBObject = tr.GetObject(originId, OpenMode.ForRead)
                                cond.OriginHandle = originObj.Handle.ToString
                            Catch ex As Exception
                                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                            End Try
                            Try
                                Dim destId As ObjectId = condXrec.Data.AsArray.ElementAt(2).Value
                                Dim destObj As DBObject = tr.GetObject(destId, OpenMode.ForRead)
                                cond.DestinationHandle = destObj.Handle.ToString
                            Catch ex As Exception
                                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                            End Try

                            conditions.Add(cond)
                        Next
                        ' The Delete flag is the first value of the common Xrecord and is read
                        ' after all conditions.
                        Dim delXrecId As ObjectId = locationOptDict.GetAt(GarbeRenDefaults.LocationOptCommonXrecName)
                        Dim delXrec As Xrecord = tr.GetObject(delXrecId, OpenMode.ForRead)
                        Dim dataBuffer As TypedValue = delXrec.Data.AsArray.ElementAt(0)
                        locOpt.Delete = dataBuffer.Value
                    End If
                End If
            End Using
        Catch ex As Exception
            _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLocationOpt)} END")
        Return locOpt
    End Function

    ''' <summary>
    ''' Returns True only after the transaction commits. Only AutoCAD runtime exceptions are caught:
    ''' they are shown in a message box, or passed back in errorMsg when recordLogFile is True.
    ''' </summary>
    Public Function SaveLocationOpt(ent As Entity, opt As LocationOpt, Optional db As Database = Nothing,
                         Optional ByRef errorMsg As String = "", Optional recordLogFile As Boolean = False) As Boolean
        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveLocationOpt)} START")
        Dim result As Boolean
        Dim cDb As Database = Nothing
        Try
            ' opt.Conditions must not be Nothing, since its Count is read here.
            _logger.LogDebug($"{NameOf(SaveLocationOpt)}",
                             New Dictionary(Of String, String) From {
                                {"Entity", ent.Handle.ToString},
                                {"Delete", opt.Delete.ToString},
                                {"Conditions", opt.Conditions.Count.ToString}})
            ' The value returned here is kept in cDb and passed back in Finally, so the working
            ' database is reset whether the save succeeds or fails.
            cDb = SetWorkingDatabase(db)

            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                If ent.ExtensionDictionary.IsNull Then
                    ' The entity must be open for write before CreateExtensionDictionary can
                    ' change it.
                    tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                    ent.CreateExtensionDictionary()
                End If
                Dim extDc As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)
                ' Any earlier options dictionary is removed and erased, so each save replaces the
                ' whole set rather than merging with it.
                If extDc.Contains(GarbeRenDefaults.LocationOptDictName) Then
                    Dim oldLocationOptDictId As ObjectId = extDc.GetAt(GarbeRenDefaults.LocationOptDictName)
                    extDc.Remove(oldLocationOptDictId)
                    tr.GetObject(oldLocationOptDictId, OpenMode.ForWrite).Erase()
                End If
                Dim mDic As New DBDictionary
                mDic.TreatElementsAsHard = True
                extDc.SetAt(GarbeRenDefaults.LocationOptDictName, mDic)
                tr.AddNewlyCreatedDBObject(mDic, True)
                tr.GetObject(mDic.ObjectId, OpenMode.ForWrite)

                Dim commonData As New Xrecord
                Dim commonBuf As New ResultBuffer(New TypedValue(DxfCode.Bool, opt.Delete))
                commonData.Data = commonBuf
                mDic.SetAt(GarbeRenDefaults.LocationOptCommonXrecName, commonData)
                tr.AddNewlyCreatedDBObject(commonData, True)
                Dim i As Integer = 1
                For Each cond In opt.Conditions
                    Dim data As New ResultBuffer
                    Dim namData As New Xrecord
                    ' Both handles must resolve to valid ids in the working database. Otherwise
                    ' the Xrecord is still written, but with an empty buffer, which GetLocationOpt
                    ' skips.
                    If GetObjectIdByHandle(cond.OriginHandle, HostApplicationServices.WorkingDatabase).IsValid AndAlso
                        GetObjectIdByHandle(cond.DestinationHandle, HostApplicationServices.WorkingDatabase).IsValid Then
                        data = New ResultBuffer(
                        New TypedValue(DxfCode.Text, cond.Rule),
                        New TypedValue(DxfCode.SoftPointerId, GetObjectIdByHandle(cond.OriginHandle, HostApplicationServices.WorkingDatabase)),
                        New TypedValue(DxfCode.SoftPointerId, GetObjectIdByHandle(cond.DestinationHandle, HostApplicationServices.WorkingDatabase)))
                    End If
                    namData.Data = data
                    mDic.SetAt(GarbeRenDefaults.LocationOptConditionXrecName & i, namData)
                    tr.AddNewlyCreatedDBObject(namData, True)
                    ' The counter advances for every condition, including empty ones, so the names
                    ' run from 1 to N without gaps.
                    i = i + 1
                Next
                tr.Commit()
                result = True
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogError($"Error in {NameOf(SaveLocationOpt)}", ex)
            If recordLogFile = False Then
                MsgBox(ex.Message)
            Else
                errorMsg = ex.Message
            End If
            result = False
        Finally
            ' Restores the database saved in cDb, and this also runs when a non-runtime exception
            ' leaves the method.
            cDb = SetWorkingDatabase(cDb)
        End Try
        Return result
    End Function

End Module
