' Copies in-place option data (object, property and text options) from one picked source entity
' onto destination entities that the user picks one by one. SelectSourceEntityAndOptions reads the
' three options through ByRef arguments, SetMatchOptions copies the found ones into the
' MatchInPlaceOptions view and turns on its flags, and MatchOptionsToDestinationEntities later
' reads those flags. Labels are added for every option found on the source, and
' DeleteUnmatchedOptionLabels removes the label sets for categories whose flag is off. Property
' and text options are copied only between entities of the same runtime type, and block references
' need extra compatibility checks.
Imports GarbeRen.Common
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports Autodesk.AutoCAD.EditorInput
Imports GarbeRen.Logging

Public Class TortetorMatchInPlaceOptionsCommand

    ''' <summary>
    ''' The three ByRef options are outputs, and each pass of the loop overwrites them. The caller
    ''' gets the source entity with at least one non-Nothing option, or Nothing if the user cancels.
    ''' </summary>
    Public Function SelectSourceEntityAndOptions(ed As Autodesk.AutoCAD.EditorInput.Editor, ByRef mObjectOpt As ObjectOpt, ByRef mPropertyOpt As PropertyOpt, ByRef mTextOpt As TextOpt) As Entity
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(SelectSourceEntityAndOptions)}", Nothing)

        Dim entSrc As Entity = Nothing

        ' The loop re-prompts until the picked entity carries some option, so picking a bare
        ' entity only prints a message and asks again.
        Do
            entSrc = UserInput.SelectEntity("Select source object:", True, False)
            ' A cancelled or empty pick ends the command here, with the ByRef options left as the
            ' last pass set them.
            If IsEntityInvalid(entSrc) Then
                Return Nothing
            End If

            RetrieveOptions(entSrc, mObjectOpt, mPropertyOpt, mTextOpt)
            If AreAllOptionsNothing(mObjectOpt, mPropertyOpt, mTextOpt) Then
                ed.WriteMessage(vbCrLf & "In-Place option not found. Please select another object." + vbCrLf)
            Else
                AddOptionLabels(mObjectOpt, mPropertyOpt, mTextOpt)
                Exit Do
            End If
        Loop

        Return entSrc
    End Function

    Private Function IsEntityInvalid(ent As Entity) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(IsEntityInvalid)}", Nothing)

        ' A null ObjectId counts as invalid too, so an entity that is not in a database is
        ' rejected like a cancelled pick.
        Return ent Is Nothing OrElse ent.ObjectId.IsNull
    End Function
    Private Sub RetrieveOptions(ent As Entity, ByRef mObjectOpt As ObjectOpt, ByRef mPropertyOpt As PropertyOpt, ByRef mTextOpt As TextOpt)
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(RetrieveOptions)}", Nothing)

        ' A Nothing result means the entity has no option of that kind, and the later null checks
        ' depend on that.
        mObjectOpt = DwgTools.GetObjectOpt(ent, Nothing)
        mPropertyOpt = DwgTools.GetPropertyOpt(ent, Nothing)
        mTextOpt = DwgTools.GetTextOpt(ent, Nothing)
    End Sub

    Private Function AreAllOptionsNothing(mObjectOpt As ObjectOpt, mPropertyOpt As PropertyOpt, mTextOpt As TextOpt) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(AreAllOptionsNothing)}", Nothing)

        ' True only when all three are missing, because a single present option is enough to use
        ' the entity as a source.
        Return mObjectOpt Is Nothing AndAlso mPropertyOpt Is Nothing AndAlso mTextOpt Is Nothing
    End Function
    Private Sub AddOptionLabels(mObjectOpt As ObjectOpt, mPropertyOpt As PropertyOpt, mTextOpt As TextOpt)
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(AddOptionLabels)}", Nothing)

        ' Labels are added only for the categories the source actually carries.
        If mObjectOpt IsNot Nothing Then DwgTools.AddObjectOptLabel(mObjectOpt)
        If mPropertyOpt IsNot Nothing Then DwgTools.AddPropertyOptLabel(mPropertyOpt)
        If mTextOpt IsNot Nothing Then DwgTools.AddTextOptLabel(mTextOpt)
    End Sub

    ''' <summary>
    ''' Flags are only switched on, never off, so a flag that was already True stays True even when
    ''' the matching option is Nothing.
    ''' </summary>
    Public Sub SetMatchOptions(v As Views.MatchInPlaceOptions, mObjectOpt As ObjectOpt, mPropertyOpt As PropertyOpt, mTextOpt As TextOpt)
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(SetMatchOptions)}", Nothing)

        If mObjectOpt IsNot Nothing Then
            v.ObjectOpt = mObjectOpt
            v.MatchObjectOpt = True
        End If
        If mPropertyOpt IsNot Nothing Then
            v.PropertyOpt = mPropertyOpt
            v.MatchPropertyOpt = True
        End If
        If mTextOpt IsNot Nothing Then
            v.TextOpt = mTextOpt
            v.MatchTextOpt = True
        End If
    End Sub

    Public Sub DeleteUnmatchedOptionLabels(v As Views.MatchInPlaceOptions)
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(DeleteUnmatchedOptionLabels)}", Nothing)

        ' Each unchecked category has its whole label dictionary removed by name, which clears
        ' labels that AddOptionLabels added for options the user chose not to match.
        If Not v.MatchObjectOpt Then DwgTools.DeleteOptionLabels(CStr(GarbeRen.Acad.Common.GarbeRenDefaults.ObjectOptionLabelDictName), Nothing, Nothing)
        If Not v.MatchPropertyOpt Then DwgTools.DeleteOptionLabels(CStr(GarbeRen.Acad.Common.GarbeRenDefaults.PropertyOptionLabelDictName), Nothing, Nothing)
        If Not v.MatchTextOpt Then DwgTools.DeleteOptionLabels(CStr(GarbeRen.Acad.Common.GarbeRenDefaults.TextOptionLabelDictName), Nothing, Nothing)
    End Sub

    Public Sub MatchOptionsToDestinationEntities(v As Views.MatchInPlaceOptions, entSrc As Entity, mObjectOpt As ObjectOpt, mPropertyOpt As PropertyOpt, mTextOpt As TextOpt)
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(MatchOptionsToDestinationEntities)}", Nothing)

        ' The loop runs until the user cancels a pick, and each accepted pick gets all enabled
        ' categories applied in object, property, text order.
        Do
            Dim entDest = UserInput.SelectEntity("Select destination object:", True, False)
            If entDest Is Nothing OrElse entDest.ObjectId.IsNull Then Exit Sub
            ' Picking the source again is skipped by comparing handles, and the prompt repeats
            ' without changing anything.
            If entDest.ObjectId.Handle = entSrc.ObjectId.Handle Then Continue Do

            ' MatchObjectOpt
            HandleObjectOpt(v, entDest, mObjectOpt)

            'MatchPropertyOpt
            HandlePropertyOpt(v, entDest, mPropertyOpt)

            ' MatchTextOpt
            HandleTextOpt(v, entDest, mTextOpt)
        Loop
    End Sub

    Private Sub HandleObjectOpt(v As Views.MatchInPlaceOptions, entDest As Entity, mObjectOpt As ObjectOpt)
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(HandleObjectOpt)}", Nothing)

        If v.MatchObjectOpt Then MatchObjectOpt(entDest, mObjectOpt)
    End Sub

    Private Sub HandlePropertyOpt(v As Views.MatchInPlaceOptions, entDest As Entity, mPropertyOpt As PropertyOpt)
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(HandlePropertyOpt)}", Nothing)

        ' The exact type check runs before CanMatchPropertyOpt, so when the source is a
        ' BlockReference the destination is one too, and the casts there can succeed.
        If v.MatchPropertyOpt AndAlso (mPropertyOpt.Ent.GetType() Is entDest.GetType()) Then
            If CanMatchPropertyOpt(mPropertyOpt, entDest) Then MatchPropertyOpt(entDest, mPropertyOpt)
        End If
    End Sub

    Private Sub HandleTextOpt(v As Views.MatchInPlaceOptions, entDest As Entity, mTextOpt As TextOpt)
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(HandleTextOpt)}", Nothing)

        ' Text options go only to entities whose runtime type is exactly the source's, so a
        ' subclass instance does not match.
        If v.MatchTextOpt AndAlso (mTextOpt.Ent.GetType() Is entDest.GetType()) Then MatchTextOpt(entDest, mTextOpt)
    End Sub

    ''' <summary>
    ''' Saves the source's object option onto the destination, then reads it back from the
    ''' destination to build the label, so the label shows what was actually stored.
    ''' </summary>
    Private Sub MatchObjectOpt(entDest As Entity, mObjectOpt As ObjectOpt)

        Try
            LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(MatchObjectOpt)}", New Dictionary(Of String, String) From {
                {"entDest", entDest.ObjectId.Handle.ToString()},
                {"mObjectOpt.EntityHandle", If(mObjectOpt Is Nothing, "Nothing", mObjectOpt.Ent.Handle.ToString())}
            })

            DwgTools.SaveObjectOpt(entDest, mObjectOpt, Nothing, "", False)
            DwgTools.AddObjectOptLabel(DwgTools.GetObjectOpt(entDest, Nothing))
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
            LogService._logger.LogError($"Error in {NameOf(TortetorMatchInPlaceOptionsCommand)}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same save, re-read and label sequence as MatchObjectOpt, applied to property
    ''' options.
    ''' </summary>
    Private Sub MatchPropertyOpt(entDest As Entity, mPropertyOpt As PropertyOpt)

        Try
            LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(MatchPropertyOpt)}", New Dictionary(Of String, String) From {
                {"entDest", entDest.ObjectId.Handle.ToString()},
                {"mPropertyOpt.EntityHandle", If(mPropertyOpt Is Nothing, "Nothing", mPropertyOpt.Ent.Handle.ToString())}
            })

            DwgTools.SavePropertyOpt(entDest, mPropertyOpt, Nothing, "", False)
            DwgTools.AddPropertyOptLabel(DwgTools.GetPropertyOpt(entDest, Nothing))
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
            LogService._logger.LogError($"Error in {NameOf(TortetorMatchInPlaceOptionsCommand)}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same save, re-read and label sequence, applied to text options.
    ''' </summary>
    Private Sub MatchTextOpt(entDest As Entity, mTextOpt As TextOpt)
        Try
            LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(MatchTextOpt)}", New Dictionary(Of String, String) From {
                {"entDest", entDest.ObjectId.Handle.ToString()},
                {"mTextOpt.EntityHandle", If(mTextOpt Is Nothing, "Nothing", mTextOpt.Ent.Handle.ToString())}
            })

            DwgTools.SaveTextOpt(entDest, mTextOpt, Nothing, "", False)
            DwgTools.AddTextOptLabel(DwgTools.GetTextOpt(entDest, Nothing))
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
            LogService._logger.LogError($"Error in {NameOf(TortetorMatchInPlaceOptionsCommand)}", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Entities that are not blocks are always accepted. Block references must pass the
    ''' dynamic-block check and then the attribute check, and the transaction only reads, so Return
    ''' inside Using just disposes it.
    ''' </summary>
    Private Function CanMatchPropertyOpt(mPropertyOpt As PropertyOpt, entDest As Entity) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(CanMatchPropertyOpt)}", Nothing)

        If TypeOf mPropertyOpt.Ent Is BlockReference Then
            Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim bref = CType(tr.GetObject(mPropertyOpt.Ent.ObjectId, OpenMode.ForRead), BlockReference)
                Dim brefTmp = CType(tr.GetObject(entDest.ObjectId, OpenMode.ForRead), BlockReference)

                ' checking dynamic blocks
                If Not IsDynamicBlockCompatible(tr, bref, brefTmp) Then Return False

                ' checking attribute collection
                If Not IsAttributeCollectionCompatible(tr, bref, brefTmp) Then Return False
            End Using

        End If

        Return True
    End Function

    ''' <summary>
    ''' Example: two dynamic blocks whose dynamic definitions are both named "Door" pass. A dynamic
    ''' block against a static one fails in either direction, and two static blocks pass without a
    ''' name check.
    ''' </summary>
    Private Function IsDynamicBlockCompatible(tr As Transaction, bref As BlockReference, brefTmp As BlockReference) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(IsDynamicBlockCompatible)}", Nothing)
        If bref.IsDynamicBlock Then
            If brefTmp.IsDynamicBlock Then
                ' DynamicBlockTableRecord is used because a dynamic reference's own
                ' BlockTableRecord can be an anonymous copy, whose name differs from instance to
                ' instance.
                Dim brdsc = CType(tr.GetObject(bref.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                Dim brdtc = CType(tr.GetObject(brefTmp.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                If Not brdsc.Name = brdtc.Name Then Return False
            Else
                Return False
            End If
        ElseIf brefTmp.IsDynamicBlock Then
            Return False
        End If
        Return True
    End Function

    Private Function IsAttributeCollectionCompatible(tr As Transaction, bref As BlockReference, brefTmp As BlockReference) As Boolean
        LogService._logger.LogDebug($"{NameOf(TortetorMatchInPlaceOptionsCommand)}.{NameOf(IsAttributeCollectionCompatible)}", Nothing)
        ' Example: if both blocks have attributes, their definition names must match. If only one
        ' has attributes the check fails, and if neither has any it passes with no name check.
        If bref.AttributeCollection.Count > 0 Then
            If brefTmp.AttributeCollection.Count > 0 Then
                Dim btr As BlockTableRecord
                Dim brtr As BlockTableRecord
                ' Only the destination's dynamic flag is tested, which is enough because
                ' IsDynamicBlockCompatible has already required both blocks to share dynamic
                ' status.
                If brefTmp.IsDynamicBlock Then
                    btr = CType(tr.GetObject(bref.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    brtr = CType(tr.GetObject(brefTmp.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                Else
                    btr = CType(tr.GetObject(bref.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    brtr = CType(tr.GetObject(brefTmp.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                End If
                If Not btr.Name = brtr.Name Then Return False
            Else
                Return False
            End If
        ElseIf brefTmp.AttributeCollection.Count > 0 Then
            Return False
        End If
        Return True
    End Function
End Class
