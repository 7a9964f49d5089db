Imports Autodesk.AutoCAD.EditorInput
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common.Models

Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Windows.Threading
Imports GarbeRen.Acad.Common.Views

Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Logging

Partial Public Module SolveTools

#Region "[Acad] Solve Options"


    ''' <summary>
    ''' Solving moved PolyOpts.
    ''' </summary>
    ''' <param name="btr"></param>
    ''' <param name="pos"></param>
    ''' <param name="OptSels"></param>
    Private Sub SolveMovedPolyOpts(btr As BlockTableRecord, pos As List(Of PolyOpt), OptSels As List(Of OptSel), Optional ByRef showProgression As Boolean = False, Optional titleBoxMessage As String = "")

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveMovedPolyOpts)} START", Nothing)
        ' Smaller boundaries are solved first. Entities erased or moved by one polyline are then
        ' no longer found by the next.
        For Each po In pos.Where(Function(p) Not p.Stretch AndAlso Not p.IsCopy).OrderBy(Function(p) p.Area).ToList
            'Ensure that prev move does not remove poly3d.
            If po.Polyline.IsErased Then Continue For

            'PO can be of 4 types:
            'True, false, stretch or copy
            Dim KeepCond = po.Conditions.FirstOrDefault(Function(pc) GarbeRen.Common.OptionRule.SolveRule(OptSels, pc.Rule))
            Dim hasCondTrueOpt As Boolean = KeepCond IsNot Nothing

            GetKeywordFromUser(showProgression, "6.Solve True Poly Options")

            Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim pl = CType(tr.GetObject(po.Polyline.ObjectId, OpenMode.ForRead), Polyline)

                ' Only the first true condition is applied. With no true condition, everything
                ' inside the boundary is erased.
                If hasCondTrueOpt AndAlso KeepCond IsNot Nothing Then
                    SolveTruePolyOpt(btr, tr, KeepCond, pl, , Nothing, showProgression, titleBoxMessage)
                Else
                    For Each item In GetAllInsidePline(pl, btr, Nothing)
                        If item.IsErased Then Continue For
                        ' Erase requires the entity to be open for write in the active
                        ' transaction.
                        tr.GetObject(item.ObjectId, OpenMode.ForWrite)
                        item.Erase()
                    Next
                End If

                'now erase the pline
                tr.GetObject(pl.ObjectId, OpenMode.ForWrite)
                pl.Erase()
                tr.Commit()
            End Using
        Next

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveMovedPolyOpts)} END", Nothing)
    End Sub
    ''' <summary>
    ''' Solving copied PolyOpts.
    ''' </summary>
    ''' <param name="btr"></param>
    ''' <param name="pos"></param>
    ''' <param name="OptSels"></param>
    Private Sub SolveCopiedPolyOpts(btr As BlockTableRecord, pos As List(Of PolyOpt), OptSels As List(Of OptSel), Optional ByRef showProgression As Boolean = False, Optional titleBoxMessage As String = "")

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveCopiedPolyOpts)} START", Nothing)
        Dim polyLines = pos.Where(Function(po) Not po.Stretch AndAlso po.IsCopy).OrderBy(Function(po) po.Area).ToList
        ' With no copy polylines there is nothing to prepare, so no transaction is opened.
        If polyLines Is Nothing OrElse polyLines.Count = 0 Then Return
        ' Maps an original datum's ObjectId string to the handles of its clones. Copy mode of
        ' SolvingTruePolyOpt fills it.
        Dim optDatumList As New Dictionary(Of String, ArrayList)

        'on 27_46_18, adds optiondatums to optionList
        Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim optdt = "GARBEREN_SOURCEOBJECT"
            For Each po In polyLines
                Try
                    Dim pl = CType(tr.GetObject(po.Polyline.ObjectId, OpenMode.ForRead), Polyline)
                    ' Datums store their own handle so their clones can be traced back to them
                    ' after deep cloning. Other entities lose any GARBEREN_SOURCEOBJECT entry.
                    For Each ent In GetAllInsidePline(pl, btr, Nothing)
                        If IsOptionDatum(tr, ent) Then
                            SaveSourceEntityHandle(ent, ent.Handle)
                        Else
                            Call RemoveExtDict(ent, optdt, Nothing, "", False)
                        End If
                    Next
                Catch ex As Exception
                    ' A failure on one polyline is only logged. The remaining polylines are still
                    ' prepared and the transaction still commits.
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                End Try
            Next
            tr.Commit()
        End Using
        For Each po In polyLines
            ' Copy conditions are applied once per condition, and each one produces its own set of
            ' clones.
            If po.Polyline?.IsErased = True Then Continue For
            Dim addCopiedEntityInsideOptionOrPoly As Boolean = False
            For Each copyCond In po.Conditions.Where(Function(pc) GarbeRen.Common.OptionRule.SolveRule(OptSels, pc.Rule))
                addCopiedEntityInsideOptionOrPoly = True

                GetKeywordFromUser(showProgression, "5.Solve Copy Options")

                'Start Copy Options
                Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    Dim pl = CType(tr.GetObject(po.Polyline.ObjectId, OpenMode.ForRead), Polyline)
                    SolveTruePolyOpt(btr, tr, copyCond, pl, po.IsCopy, optDatumList, showProgression, titleBoxMessage)
                    tr.Commit()
                End Using
            Next
            ' After every copy condition of this polyline has been applied, everything still
            ' inside the boundary except the PolyOpt's own datums is erased, and then the boundary
            ' itself.
            If addCopiedEntityInsideOptionOrPoly Then
                Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    Dim pl = CType(tr.GetObject(po.Polyline.ObjectId, OpenMode.ForRead), Polyline)
                    'Get the new copy entities and add them to polyopt.
                    Dim copyEnts = GetAllInsidePline(pl, btr, Nothing).Where(Function(ent) Not po.Datums.Any(Function(phd) phd.ID = ent.ObjectId))
                    For Each ent In copyEnts
                        Dim entity = tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                        entity.Erase()
                    Next
                    ' pl was opened ForRead, so it must be upgraded before Erase.
                    pl.UpgradeOpen()
                    pl.Erase()
                    tr.Commit()
                End Using
            End If
        Next

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveCopiedPolyOpts)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Solving a PolyOption by SET TRUE method on both origin and destination objects.
    ''' </summary>
    ''' <param name="btr"></param>
    ''' <param name="tr"></param>
    ''' <param name="KeepCond"></param>
    ''' <param name="pl"></param>
    ''' <param name="isCopy"></param>
    ''' <param name="destOptDatumList"></param>
    Private Sub SolveTruePolyOpt(btr As BlockTableRecord, tr As Transaction, KeepCond As PolyOptCond, pl As Polyline, Optional isCopy As Boolean = False, Optional ByRef destOptDatumList As Dictionary(Of String, ArrayList) = Nothing, Optional ByRef showProgression As Boolean = False, Optional titleBoxMessage As String = "")

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveTruePolyOpt)} START", Nothing)

        Dim newOriginID As ObjectId = DwgTools.GetObjectIdByHandle(KeepCond.OriginHandle, Nothing)
        Dim newDestID As ObjectId = DwgTools.GetObjectIdByHandle(KeepCond.DestinationHandle, Nothing)

        ' When an earlier copy already cloned this destination datum, the contents go to each
        ' recorded clone instead of the original destination. If the key exists but its list is
        ' still empty, nothing is moved or copied for this condition.
        If destOptDatumList IsNot Nothing AndAlso destOptDatumList.ContainsKey(newDestID.ToString) Then
            Dim copiedEntHandle As String
            For Each copiedEntHandle In destOptDatumList(newDestID.ToString)
                ' newDestID is reused to hold each clone's ID in turn.
                newDestID = GetObjectIdByHandle(copiedEntHandle, Nothing)
                SolvingTruePolyOpt(newOriginID, newDestID, tr, pl, btr, isCopy, destOptDatumList, showProgression, titleBoxMessage)
            Next
        Else
            SolvingTruePolyOpt(newOriginID, newDestID, tr, pl, btr, isCopy, destOptDatumList, showProgression, titleBoxMessage)
        End If

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveTruePolyOpt)} END", Nothing)
    End Sub

    Private Sub SolvingTruePolyOpt(OriginID As ObjectId, DestID As ObjectId, tr As Transaction, pl As Polyline, btr As BlockTableRecord, isCopy As Boolean, destOptDatumList As Dictionary(Of String, ArrayList), Optional ByRef showProgression As Boolean = False, Optional titleBoxMessage As String = "")
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolvingTruePolyOpt)} START", Nothing)
        ' Both IDs must resolve to live objects before they are read as BlockReferences.
        If OriginID.IsErased = False AndAlso OriginID.IsValid AndAlso DestID.IsErased = False AndAlso DestID.IsValid Then
            'Set both Origen and Destination To TRUE

            Dim originBlkRef = CType(tr.GetObject(OriginID, OpenMode.ForRead), BlockReference)
            Dim destBlkRef = CType(tr.GetObject(DestID, OpenMode.ForRead), BlockReference)

            ' Z is dropped on both points, so the displacement is planar. For example, origin
            ' (10,5,3) and destination (40,25,0) give vec (30,20,0).
            Dim originPt = New Point3d(originBlkRef.Position.X, originBlkRef.Position.Y, 0)
            'Calculate vector between origin and destination
            Dim vec As New Vector3d()
            vec = originPt.GetVectorTo(New Point3d(destBlkRef.Position.X, destBlkRef.Position.Y, 0))

            Dim copyEnts As New ObjectIdCollection

            For Each e In GetAllInsidePline(pl, btr, Nothing)
                If e.IsErased OrElse e.IsAProxy Then Continue For
                If Not isCopy Then
                    ' Anchored entities stay where they are during a move.
                    If IsAnchored(e) Then Continue For
                    'All about getting this entity with no possible error ever.
                    tr.GetObject(e.ObjectId, OpenMode.ForWrite)

                    e.TransformBy(Matrix3d.Displacement(vec))
                Else
                    'Pre-scan of copied ent Datum.
                    If IsOptionDatum(tr, e) Then
                        'Get SourceEntityHandle
                        Dim SourceEntHandle = GetSourceEntityHandle(e)
                        Dim SourceEntID As ObjectId = HostApplicationServices.WorkingDatabase.GetObjectId(False, SourceEntHandle, 0)
                        If destOptDatumList.ContainsKey(SourceEntID.ToString) = False Then
                            destOptDatumList.Add(SourceEntID.ToString, New ArrayList)
                        End If
                    Else
                        'try to save SourceEntityHandle
                        If GetSourceEntityHandle(e).ToString = "0" Then SaveSourceEntityHandle(e, e.Handle)
                    End If
                    'For the copied entities, their ObjectID would correspond to their Original (at this point).
                    copyEnts.Add(e.ObjectId)
                End If
            Next

            If isCopy Then
                'This is a copy operation

                'On copy mode, the record being solved owns the clones (model space when btr is Nothing).
                Dim blockTableRecId As ObjectId = If(btr Is Nothing, SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), btr.ObjectId)
                Dim idMap As New IdMapping()
                ' Clones are owned by the btr being solved, or by model space when no btr is
                ' given, as GetAllInsidePline searches. idMap links each original ID to its
                ' clone's ID.
                HostApplicationServices.WorkingDatabase.DeepCloneObjects(copyEnts, blockTableRecId, idMap, False)

                'Now All the copied entities are also inserted in current btr However
                'the value of their SourceEntityHandle would reffer to a handle in WorkingDatabase.GetObjectId(False, ch, 0)
                '(which is the origin copied ent).
                'So if there are any nested copied PolyOpt, the solving would be aborted.

                For Each [of] As ObjectId In copyEnts
                    Dim idPair = idMap([of])
                    Dim pEnt = CType(tr.GetObject(idPair.Value, OpenMode.ForWrite), Entity)

                    If IsOptionDatum(tr, pEnt) Then

                        'Get its SourceEntityHandle
                        Dim SourceEntHandle = GetSourceEntityHandle(pEnt)
                        ' The clone carries the source handle saved on the original, so this
                        ' resolves to the original datum. The clone's own handle is then filed
                        ' under that original's key.
                        Dim SourceEntID As ObjectId = HostApplicationServices.WorkingDatabase.GetObjectId(False, SourceEntHandle, 0)
                        'we need now to replace this Handle by its clone's Handle value.
                        If destOptDatumList.ContainsKey(SourceEntID.ToString) Then
                            destOptDatumList(SourceEntID.ToString).Add(pEnt.Handle.ToString)
                        End If
                    End If
                    ' Only the clones are displaced in copy mode. The originals stay inside the
                    ' source boundary.
                    pEnt.TransformBy(Matrix3d.Displacement(vec))
                Next
            End If
        Else
            ' When the origin or destination cannot be resolved, the option is skipped. A message
            ' is shown only in progression mode; otherwise nothing is reported here.
            If showProgression Then
                Dim idSet As New List(Of ObjectId)
                idSet.Add(pl.ObjectId)
                DwgTools.ZoomObjects(New ObjectIdCollection(idSet.ToArray))
                Dim failBox As New CustomMessageBox(titleBoxMessage, $"Poly Option failed with OriginID/DestId Not valid.")
                Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(failBox)
            End If
        End If
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolvingTruePolyOpt)} END", Nothing)
    End Sub
    ''' <summary>
    ''' Solving all polyoption inside all setPos
    ''' </summary>
    ''' <param name="OptSels"></param>
    ''' <param name="slf"></param>
    Private Sub SolveBlockTableRecords(OptSels As List(Of OptSel), slf As SolveLogFile, Optional ByRef showProgression As Boolean = False, Optional titleBoxMessage As String = "")
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveBlockTableRecords)} START", Nothing)
        Try

            'All Solve Operations will be encapsulated in a single transaction.
            'This will ensure that in case of crash, no data will be lost.
            Dim solveBlocks As List(Of SolveBlock)
            solveBlocks = DwgTools.GetSolveBlocks(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument, False)

            ' The inner transactions of the solve steps nest in this one. If any step throws, this
            ' transaction is disposed without Commit and all changes for every block are rolled
            ' back.
            Using trSet = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                'Solve polyOptions Here
                For Each sb In solveBlocks
                    'Solve Objects by O,P,D,L options.
                    'OptSels is used to define the thick of SpecLayer's objects Position.

                    GetKeywordFromUser(showProgression, "10.Solve Block Table Records")

                    Dim btr = CType(trSet.GetObject(sb.BlockTableRecord.ObjectId, OpenMode.ForWrite), BlockTableRecord)

                    'First: removing all option labels.
                    Call DwgTools.DeleteAllOptionLabels(btr, True, Nothing)
                    SolveObjectOpts(OptSels, btr, showProgression)

                    'Second: solving Line options -> Pline
                    SolveFalsePolyOpts(OptSels, btr, showProgression)
                    SolveTruePolyOpts(OptSels, btr, showProgression, titleBoxMessage)
                    'LocationOptions are solved After TruePolyOption which has priority.
                    SolveLocationOpts(OptSels, btr, showProgression, titleBoxMessage)

                    'Solving Text Options Position
                    SolveTextOpts(OptSels, btr, showProgression)

                    'Solve PolyOpt Property Options.
                    Call SolvePropertyOpts(OptSels, slf, btr, showProgression, titleBoxMessage)
                Next

                trSet.Commit()

            End Using

        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            ' The exception is rethrown after logging, so callers see the failed solve.
            Throw
        End Try


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveBlockTableRecords)} END", Nothing)

    End Sub

#End Region

End Module
