' Stores auto-dimension settings and solve-block markers in the drawing database, and reads the
' markers back. Auto-dim settings live in a dictionary under the named objects dictionary, and
' each save that writes them removes and rebuilds it. One Xrecord holds the two use flags, and one
' or more Xrecords hold layer and dimension style pointers, eight lengths converted to inches and,
' in group mode, the group and level names. A block counts as a solve block when a named entry
' exists in its extension dictionary: GetSolveBlocks reads that entry and SaveSolveBlocks adds or
' removes it. Both save methods lock the document, use one transaction and log AutoCAD runtime
' exceptions instead of raising them.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Aec.ApplicationServices
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.Geometry
Imports Autodesk.Aec.Project
Imports Autodesk.Aec.PropertyData
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports GarbeRen.Logging
Imports GarbeRen.Acad.Common.UnitUtils


Partial Public Module DwgTools

    ' Save AutoDim Settings
    Public Sub SaveAutoDimSettings(ads As Models.AutoDimSettings)
        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveAutoDimSettings)} START", Nothing)

        ' The lock is held across the whole transaction, so the old settings are removed and the
        ' new ones written as one change to the document.
        Using ads.Document.LockDocument()
            ' Only Autodesk.AutoCAD.Runtime.Exception is caught here, so other exception types
            ' leave the method.
            Try
                Using tr As Transaction = ads.Document.Database.TransactionManager.StartTransaction
                    ' The named objects dictionary is opened for write up front because both
                    ' branches may remove or replace its settings entry.
                    Dim nod As DBDictionary = TryCast(tr.GetObject(ads.Document.Database.NamedObjectsDictionaryId, OpenMode.ForWrite), DBDictionary)

                    If ads.UseGroupAutoDim Then
                        ' checkList is True only when there is at least one group row.
                        Dim checkList = ads.ListGroupAutoDimension IsNot Nothing AndAlso ads.ListGroupAutoDimension.Count > 0

                        ' This branch runs when the list is null or empty, which clears the stored
                        ' settings, or when at least one row has every selection made. A non-empty
                        ' list where no row is complete, for example two rows both with an empty
                        ' SelGroup, skips the branch, so the stored settings stay as they were.
                        If (Not checkList OrElse ads.ListGroupAutoDimension.Any(Function(x) x.SelGroup IsNot Nothing AndAlso x.SelGroup <> "" AndAlso x.SelLayer IsNot Nothing AndAlso x.SelLevel IsNot Nothing AndAlso x.SelStyle IsNot Nothing)) Then
                            ' The old dictionary is dropped before rebuilding so that rows removed
                            ' since the last save do not survive as stale numbered Xrecords.
                            If nod.Contains(AutoDimSettingsDictName) Then nod.Remove(nod.GetAt(AutoDimSettingsDictName))

                            ' With no rows, only the removal is committed, which leaves no group
                            ' settings stored.
                            If ads.ListGroupAutoDimension Is Nothing OrElse ads.ListGroupAutoDimension.Count = 0 Then
                                tr.Commit()
                                Return
                            End If

                            ' TreatElementsAsHard is set so that this dictionary treats its
                            ' Xrecords as hard-owned entries.
                            Dim asDict As New DBDictionary With {.TreatElementsAsHard = True}
                            ' SetAt attaches the new dictionary to its owner, and the transaction
                            ' then takes it over, so it commits or rolls back with everything
                            ' else.
                            nod.SetAt(AutoDimSettingsDictName, asDict)
                            tr.AddNewlyCreatedDBObject(asDict, True)
                            tr.GetObject(asDict.ObjectId, OpenMode.ForWrite)

                            Dim gaXrec As New Xrecord
                            ' Both flags are written even though UseGroupAutoDim is True in this
                            ' branch, so the flag record has the same layout in either mode.
                            Dim rbG_UseGroup As New ResultBuffer(New TypedValue(DxfCode.Bool, ads.UseAutoDims),
                                                                 New TypedValue(DxfCode.Bool, ads.UseGroupAutoDim))

                            gaXrec.Data = rbG_UseGroup
                            asDict.SetAt(AutoDimSettingUseGroupXrecName, gaXrec)
                            tr.AddNewlyCreatedDBObject(gaXrec, True)
                            ' Keys are numbered from 1 over complete rows only, so an incomplete
                            ' row leaves no gap in the numbering.
                            Dim index As Integer = 1
                            ' Uses the same completeness test as the branch condition, so
                            ' incomplete rows are dropped without notice.
                            For Each gad In ads.ListGroupAutoDimension.
                                    Where(Function(x) x.SelGroup IsNot Nothing AndAlso x.SelGroup <> "" AndAlso x.SelLayer IsNot Nothing AndAlso
                                                      x.SelLevel IsNot Nothing AndAlso x.SelStyle IsNot Nothing).
                                    ToList

                                ' Layer and dimension style are resolved by name in this drawing
                                ' and stored as hard pointers instead of names.
                                Dim autoDimLayer As ObjectId = GetLayerId(ads.Document.Database, gad.SelLayer.Name)
                                Dim autoDimStyle As ObjectId = GetDimStyleId(ads.Document.Database, gad.SelStyle.Name)

                                Dim asXrec As New Xrecord
                                Dim rbG_AD As New ResultBuffer()
                                ' The order of values is the record format: layer, style, front,
                                ' back, left and right offsets, then front, back, left and right
                                ' spacings. Code reading the record must use the same positions.
                                rbG_AD.Add(New TypedValue(DxfCode.HardPointerId, autoDimLayer))
                                rbG_AD.Add(New TypedValue(DxfCode.HardPointerId, autoDimStyle))
                                ' Each length is converted from its own display unit, using the
                                ' project unit, into inches, so the stored reals do not depend on
                                ' the current display unit.
                                rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(gad.FrontOffset.UserInputValue,
                                                                                             GetProjectUnit(ads.Document), gad.FrontOffset.UnitType)))
                                rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(gad.BackOffset.UserInputValue,
                                                                                             GetProjectUnit(ads.Document), gad.BackOffset.UnitType)))
                                rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(gad.LeftOffset.UserInputValue,
                                                                                             GetProjectUnit(ads.Document), gad.LeftOffset.UnitType)))
                                rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(gad.RightOffset.UserInputValue,
                                                                                             GetProjectUnit(ads.Document), gad.RightOffset.UnitType)))
                                rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(gad.FrontSpacing.UserInputValue,
                                                                                             GetProjectUnit(ads.Document), gad.FrontSpacing.UnitType)))
                                rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(gad.BackSpacing.UserInputValue,
                                                                                             GetProjectUnit(ads.Document), gad.BackSpacing.UnitType)))
                                rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(gad.LeftSpacing.UserInputValue,
                                                                                             GetProjectUnit(ads.Document), gad.LeftSpacing.UnitType)))
                                rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(gad.RightSpacing.UserInputValue,
                                                                                             GetProjectUnit(ads.Document), gad.RightSpacing.UnitType)))

                                ' Group records add the group name and the level name after the
                                ' reals, giving twelve values against ten in the single-setting
                                ' record.
                                rbG_AD.Add(New TypedValue(DxfCode.Text, gad.SelGroup))

                                rbG_AD.Add(New TypedValue(DxfCode.Text, gad.SelLevel.Name))

                                asXrec.Data = rbG_AD

                                ' A key is the base name plus the index, so the third complete row
                                ' is stored under AutoDimSettingsXrecName & 3.
                                asDict.SetAt(AutoDimSettingsXrecName & index, asXrec)
                                tr.AddNewlyCreatedDBObject(asXrec, True)
                                index += 1
                            Next
                        End If
                    Else
                        ' In single mode, any stored settings, including group ones, are removed
                        ' before it is decided whether new ones get written.
                        If nod.Contains(AutoDimSettingsDictName) Then nod.Remove(nod.GetAt(AutoDimSettingsDictName))

                        ' Without both a named layer and a named dimension style, only the removal
                        ' is committed, so no settings remain stored.
                        If ads.AutoDimLayer Is Nothing OrElse String.IsNullOrEmpty(ads.AutoDimLayer.Name) OrElse ads.DimStyle Is Nothing OrElse String.IsNullOrEmpty(ads.DimStyle.Name) Then
                            tr.Commit()
                            Return
                        End If

                        Dim asDict As New DBDictionary With {.TreatElementsAsHard = True}
                        nod.SetAt(AutoDimSettingsDictName, asDict)
                        tr.AddNewlyCreatedDBObject(asDict, True)
                        tr.GetObject(asDict.ObjectId, OpenMode.ForWrite)

                        Dim gaXrec As New Xrecord
                        ' Here UseGroupAutoDim is False, and the same two-flag layout as in group
                        ' mode is kept.
                        Dim rbG_UseGroup As New ResultBuffer(New TypedValue(DxfCode.Bool, ads.UseAutoDims),
                                                             New TypedValue(DxfCode.Bool, ads.UseGroupAutoDim))

                        gaXrec.Data = rbG_UseGroup
                        asDict.SetAt(AutoDimSettingUseGroupXrecName, gaXrec)
                        tr.AddNewlyCreatedDBObject(gaXrec, True)

                        ' Single mode takes layer, style and the eight lengths from the settings
                        ' object itself instead of from group rows.
                        Dim autoDimLayer As ObjectId = GetLayerId(ads.Document.Database, ads.AutoDimLayer.Name)
                        Dim autoDimStyle As ObjectId = GetDimStyleId(ads.Document.Database, ads.DimStyle.Name)

                        Dim asXrec As New Xrecord
                        Dim rbG_AD As New ResultBuffer()
                        rbG_AD.Add(New TypedValue(DxfCode.HardPointerId, autoDimLayer))
                        rbG_AD.Add(New TypedValue(DxfCode.HardPointerId, autoDimStyle))
                        rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(ads.FrontOffset.UserInputValue,
                                                                                     GetProjectUnit(ads.Document), ads.FrontOffset.UnitType)))
                        rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(ads.BackOffset.UserInputValue,
                                                                                     GetProjectUnit(ads.Document), ads.BackOffset.UnitType)))
                        rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(ads.LeftOffset.UserInputValue,
                                                                                     GetProjectUnit(ads.Document), ads.LeftOffset.UnitType)))
                        rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(ads.RightOffset.UserInputValue,
                                                                                     GetProjectUnit(ads.Document), ads.RightOffset.UnitType)))
                        rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(ads.FrontSpacing.UserInputValue,
                                                                                     GetProjectUnit(ads.Document), ads.FrontSpacing.UnitType)))
                        rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(ads.BackSpacing.UserInputValue,
                                                                                     GetProjectUnit(ads.Document), ads.BackSpacing.UnitType)))
                        rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(ads.LeftSpacing.UserInputValue,
                                                                                     GetProjectUnit(ads.Document), ads.LeftSpacing.UnitType)))
                        rbG_AD.Add(New TypedValue(DxfCode.Real, FromDisplayToInchesValue(ads.RightSpacing.UserInputValue,
                                                                                     GetProjectUnit(ads.Document), ads.RightSpacing.UnitType)))

                        asXrec.Data = rbG_AD

                        ' Single mode uses the unnumbered key, while group mode appends an index
                        ' to the same base name.
                        asDict.SetAt(AutoDimSettingsXrecName, asXrec)
                        tr.AddNewlyCreatedDBObject(asXrec, True)
                    End If

                    ' Commit is also reached when group mode had rows but none was complete, and
                    ' in that case nothing was changed.
                    tr.Commit()

                End Using
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' The exception is logged and swallowed. The transaction is disposed without
                ' commit, so this save's changes are rolled back and the caller is not told.
                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            End Try
        End Using



        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveAutoDimSettings)} END", Nothing)
    End Sub


    ' Get Solve Blocks
    Public Function GetSolveBlocks(doc As Document, Optional ForEdit As Boolean = False) As List(Of Models.SolveBlock)
        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetSolveBlocks)} START", Nothing)

        ' When ForEdit is True, returns every ordinary block definition. Otherwise returns only
        ' those carrying the solve-block marker, sorted by block name.
        Dim db As Database = doc.Database
        Dim solveBlocksTemp As New List(Of Models.SolveBlock)
        Dim btDwg As BlockTable

        ' The transaction only reads and is never committed, so disposing it just ends it.
        Using tr As Transaction = db.TransactionManager.StartTransaction
            btDwg = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)

            For Each objId As ObjectId In btDwg
                Dim btr As BlockTableRecord = DirectCast(tr.GetObject(objId, OpenMode.ForRead), BlockTableRecord)
                ' Layout blocks, anonymous blocks and dynamic blocks are skipped, so they can
                ' never be listed or marked.
                If btr.IsLayout OrElse btr.IsAnonymous OrElse btr.IsDynamicBlock Then
                    Continue For
                End If
                ' Each block starts as not a solve block and is flagged only if the marker is
                ' found.
                Dim sb As New Models.SolveBlock(btr, False)

                ' A block with no extension dictionary cannot carry the marker.
                If Not btr.ExtensionDictionary.IsNull Then
                    Dim objLot As DBDictionary = DirectCast(tr.GetObject(btr.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                    ' Only the presence of the key is tested; the entry's contents are not read.
                    If objLot.Contains(SolveBlockDictName) Then
                        sb.IsSolveBlock = True
                    End If
                End If

                ' ForEdit includes unmarked blocks with their flag False, so an editor can switch
                ' them on.
                If sb.IsSolveBlock OrElse ForEdit Then
                    solveBlocksTemp.Add(sb)
                End If

            Next
            solveBlocksTemp = solveBlocksTemp.OrderBy(Function(sb) sb.BlockTableRecord.Name).ToList()
        End Using

        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetSolveBlocks)} END", Nothing)
        ' SaveSolveBlocks later reopens each block through the ObjectId of the BlockTableRecord
        ' held here, inside its own transaction.
        Return solveBlocksTemp
    End Function

    Public Sub SaveSolveBlocks(sbs As Models.SolveBlockSettings)
        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveSolveBlocks)} START", Nothing)

        ' Locking is needed because block records and their extension dictionaries are modified.
        Using sbs.Document.LockDocument()
            Try
                Dim db As Database = sbs.Document.Database
                Dim btDwg As BlockTable
                Using tr As Transaction = db.TransactionManager.StartTransaction
                    btDwg = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                    For Each sb In sbs.SolveBlocks
                        ' Each block is reopened by ObjectId in this transaction, since the held
                        ' record came from an earlier one.
                        Dim btr As BlockTableRecord = DirectCast(tr.GetObject(sb.BlockTableRecord.ObjectId, OpenMode.ForRead), BlockTableRecord)
                        ' An unmarked block without an extension dictionary has nothing to add or
                        ' remove, so it is left alone and no empty dictionary is created.
                        If btr.ExtensionDictionary.IsNull AndAlso Not sb.IsSolveBlock Then
                            Continue For
                        End If

                        ' Opening the same id for write within this transaction upgrades btr,
                        ' which creating an extension dictionary requires.
                        tr.GetObject(btr.ObjectId, OpenMode.ForWrite)

                        ' This point is reached without a dictionary only for blocks being marked.
                        If btr.ExtensionDictionary.IsNull Then
                            btr.CreateExtensionDictionary()
                        End If
                        Dim lotObj As DBDictionary = CType(tr.GetObject(btr.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

                        ' The marker is always removed and then re-added only if needed, so after
                        ' the save each block's marker matches IsSolveBlock. An extension
                        ' dictionary emptied this way is kept.
                        If lotObj.Contains(SolveBlockDictName) Then
                            lotObj.Remove(lotObj.GetAt(SolveBlockDictName))
                        End If

                        If sb.IsSolveBlock Then
                            ' The marker is an empty dictionary; its presence under
                            ' SolveBlockDictName is all that GetSolveBlocks checks.
                            Dim solveBlockObj As New DBDictionary
                            lotObj.SetAt(SolveBlockDictName, solveBlockObj)
                            tr.AddNewlyCreatedDBObject(solveBlockObj, True)
                        End If

                    Next

                    ' A single commit updates all blocks together. On a runtime exception, none of
                    ' them changes.
                    tr.Commit()

                End Using

            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' The error is logged and not rethrown, and the uncommitted transaction discards
                ' every marker change made in this call.
                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            End Try
        End Using

        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveSolveBlocks)} END", Nothing)
    End Sub


End Module
