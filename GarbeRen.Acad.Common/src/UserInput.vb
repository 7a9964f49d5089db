' Prompts the user in the active AutoCAD document to pick, filter or draw entities, and returns
' the result as an entity, a list, an ObjectId or a handle string. Every function prompts through
' the active document's Editor. Most functions open picked objects in short transactions on
' HostApplicationServices.WorkingDatabase, so they assume the active document's database is the
' working one. Drawing functions build a rectangle or block reference in memory, append it to the
' current space, register it with the transaction and commit. Several selection functions repeat
' the prompt when a pick fails a name, closure or tag test, and stop on any non-OK status.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.HostApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Internal

Public Module UserInput

    ''' <summary>
    ''' Repeats the pick until a closed polyline with nonzero area is chosen. With exactMatch True,
    ''' only the Polyline class (lightweight polylines) passes the class filter. Any non-OK status,
    ''' such as Esc or an empty Enter, ends the loop, and the function returns Nothing. The drawing
    ''' window is focused first so that keystrokes go to the command line.
    ''' </summary>
    Public Function SelectClosedPolyline() As Polyline
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectClosedPolyline)} START")

        Dim doc = Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim objPolyline As Polyline = Nothing

        While True
            Dim entityOption = New PromptEntityOptions($"{vbLf}Select closed polyline:")
            entityOption.SetRejectMessage($"{vbLf}You must select a polyline.")
            entityOption.AddAllowedClass(GetType(Polyline), True)

            Dim entityResult As PromptEntityResult = ed.GetEntity(entityOption)

            If entityResult.Status = PromptStatus.OK Then

                Dim polyline As Polyline
                Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                    polyline = CType(trans.GetObject(entityResult.ObjectId, OpenMode.ForRead), Polyline)

                ' Area is coerced from Double, so a polyline that is closed but has zero area
                ' fails the test. The test and Exit While both run inside the Using, so leaving
                ' the loop disposes the transaction.
                If polyline.Closed And polyline.Area Then
                    objPolyline = polyline
                    Exit While
                Else
                    ' A rejected polyline shows a modal message, and the loop prompts again with
                    ' the same options.
                    MsgBox("Selected polyline is not closed.")
                End If
                End Using
            Else

                ' A cancel or empty response leaves objPolyline as Nothing.
                Exit While


            End If

        End While

        Utils.PostCommandPrompt()

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectClosedPolyline)} END")

        Return objPolyline

    End Function
    ''' <summary>
    ''' Draws a new rectangle on LayerId from two corners or, with the Edit keyword, lets the user
    ''' pick one existing closed polyline. The result is never Nothing. On a cancel, identical
    ''' corners or a rejected Edit pick, it is the fresh Polyline created here, which has no
    ''' vertices and is not in the database. Callers must therefore test for that case (for example
    ''' NumberOfVertices = 0) rather than for Nothing.
    ''' </summary>
    Public Function AddOrSelectClosedPolyline(LayerId As ObjectId) As Polyline
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(AddOrSelectClosedPolyline)} START")

        Dim doc = Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim objPolyline As New Polyline

        Dim firstCorner = New PromptPointOptions($"{vbLf}Specify first corner point or:")
        firstCorner.Keywords.Add("Edit")

        Dim firstPoint As PromptPointResult = ed.GetPoint(firstCorner)

        If firstPoint.Status = PromptStatus.OK Then

            ' GetCorner draws a rubber-band rectangle from the first point while the second corner
            ' is chosen.
            Dim opt1 = New PromptCornerOptions($"{vbLf}Specify second corner point:", firstPoint.Value)
            Dim secondPoint As PromptPointResult = ed.GetCorner(opt1)

            If secondPoint.Status = PromptStatus.OK Then
                ' Identical corners skip creation entirely, which leaves the empty polyline as the
                ' result.
                If firstPoint.Value <> secondPoint.Value Then

                    ' The corners are ordered around the rectangle from the two diagonal picks.
                    ' For example, first (0,0) and second (10,5) give (0,0), (10,0), (10,5),
                    ' (0,5). Z values are dropped, so the polyline lies at its default elevation.
                    Dim p0 = New Point2d(firstPoint.Value.X, firstPoint.Value.Y)
                    Dim p2 = New Point2d(secondPoint.Value.X, secondPoint.Value.Y)
                    Dim p1 = New Point2d(p2.X, p0.Y)
                    Dim p3 = New Point2d(p0.X, p2.Y)

                    ' Bulge 0 and widths 0 give straight, zero-width edges. Setting Closed
                    ' afterwards adds the edge from p3 back to p0.
                    objPolyline.AddVertexAt(0, p0, 0.0, 0.0, 0.0)
                    objPolyline.AddVertexAt(1, p1, 0.0, 0.0, 0.0)
                    objPolyline.AddVertexAt(2, p2, 0.0, 0.0, 0.0)
                    objPolyline.AddVertexAt(3, p3, 0.0, 0.0, 0.0)

                    objPolyline.Closed = True
                    objPolyline.LayerId = LayerId

                    ' The entity goes into whichever space is current, model space or a paper
                    ' space layout. AddNewlyCreatedDBObject must follow AppendEntity so the
                    ' transaction owns the new object. Without Commit, the append would be rolled
                    ' back when the Using ends.
                    Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                        Dim tableId As ObjectId = WorkingDatabase.CurrentSpaceId
                        Dim currentSpaceId = trans.GetObject(tableId, OpenMode.ForWrite)
                        Dim ms = (CType(currentSpaceId, BlockTableRecord))
                        ms.AppendEntity(objPolyline)
                        trans.AddNewlyCreatedDBObject(objPolyline, True)
                        trans.Commit()
                    End Using
                    ' Regen redraws the view so the new rectangle shows at once.
                    ed.Regen()
                End If

            End If

        ElseIf firstPoint.Status = PromptStatus.Keyword Then

            ' The Edit branch does not loop. It makes one pick, and a polyline that is not closed
            ' only produces a message.
            If firstPoint.StringResult = "Edit" Then
                Dim objOption1 = New PromptEntityOptions($"{vbLf}Select polyline:")
                objOption1.SetRejectMessage($"{vbLf}You must select a polyline.")
                objOption1.AddAllowedClass(GetType(Polyline), True)

                Dim objResults1 As PromptEntityResult = ed.GetEntity(objOption1)

                If objResults1.Status = PromptStatus.OK Then

                    Dim polyline As Polyline
                    Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction

                        polyline = CType(trans.GetObject(objResults1.ObjectId, OpenMode.ForRead), Polyline)

                    ' On success, objPolyline becomes the database polyline opened read-only, and
                    ' the fresh polyline created at the top is dropped.
                    If polyline.Closed And polyline.Area Then

                        objPolyline = polyline

                    Else

                        MsgBox("Selected polyline is not closed.")

                    End If
                    End Using

                End If



            End If

        End If

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(AddOrSelectClosedPolyline)} END")

        Return objPolyline

    End Function
    ''' <summary>
    ''' Reads the name of the block definition BlockId. It then either inserts a new reference to it
    ''' on LayerId or, through the Select keyword, has the user pick an existing reference with that
    ''' name. Returns the handle of the inserted or picked reference as a hex string. On a failure
    ''' or cancel it returns an empty string.
    ''' </summary>
    Public Function AddOrSelectBlock(BlockId As ObjectId, LayerId As ObjectId) As String
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(AddOrSelectBlock)} START")

        Dim BlockHandle As String = ""
        Dim BlockName As String = ""
        Dim doc = Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed = doc.Editor

        Try
            ' The name is needed before prompting, for the Select prompt text and its name check.
            ' If BlockId cannot be opened as a BlockTableRecord, execution lands in the Catch,
            ' which reports the error and returns the empty handle before any prompt.
            Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(AddOrSelectBlock)}", New Dictionary(Of String, String) From _
                    {
                    {"BlockId", BlockId.Handle.ToString},
                    {"LayerId", LayerId.Handle.ToString}
                    })

                Dim blockRecord As BlockTableRecord = CType(trans.GetObject(BlockId, OpenMode.ForRead), BlockTableRecord)

                BlockName = blockRecord.Name

            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
            GarbeRen.Logging.LogService._logger.LogError($"Error in {NameOf(AddOrSelectBlock)}", ex)
            Return BlockHandle
        End Try

        Dim firstPoint = New PromptPointOptions($"{vbLf}Specify insertion point or:")
        firstPoint.Keywords.Add("Select")

        Dim insertionPoint As PromptPointResult = ed.GetPoint(firstPoint)

        ' The uniform scale for a new reference is the value FromInchesToDrawingUnitsValue returns
        ' for 1. It is computed before the branch, so it also runs when the Select keyword is
        ' taken.
        Dim scale As Double = UnitUtils.ConverterUnitUtils.FromInchesToDrawingUnitsValue(1)

        If insertionPoint.Status = PromptStatus.OK Then

            Dim blkRef As New BlockReference(insertionPoint.Value, BlockId)
            blkRef.LayerId = LayerId

            blkRef.ScaleFactors = New Scale3d(scale, scale, scale)

            ' Uses the same current-space append as the rectangle path. The handle is read after
            ' Commit, when the reference already belongs to the database.
            Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                Dim tableId As ObjectId = WorkingDatabase.CurrentSpaceId
                Dim currentSpaceId = trans.GetObject(tableId, OpenMode.ForWrite)
                Dim ms = (CType(currentSpaceId, BlockTableRecord))

                ms.AppendEntity(blkRef)
                trans.AddNewlyCreatedDBObject(blkRef, True)

                trans.Commit()
                ed.Regen()
                BlockHandle = blkRef.Handle.ToString
            End Using

            ' SelectBlockRef Option
        ElseIf insertionPoint.Status = PromptStatus.Keyword Then

            If insertionPoint.StringResult = "Select" Then

                ' The class filter only guarantees a block reference. The name test in the loop
                ' enforces the specific block, and the same text serves as reject message and
                ' re-prompt notice.
                Dim objOption1 = New PromptEntityOptions($"{vbLf}Select '{BlockName}' block:")
                Dim rejectMsg As String = $"{vbLf}Only '{BlockName}' block's can be selected."
                objOption1.SetRejectMessage(rejectMsg)
                objOption1.AddAllowedClass(GetType(BlockReference), True)
                ' References on locked layers cannot be picked in this branch.
                objOption1.AllowObjectOnLockedLayer = False

                While True
                    Dim selectionResult As PromptEntityResult = ed.GetEntity(objOption1)

                    If selectionResult.Status = PromptStatus.OK Then

                        Dim blockReference As BlockReference
                        Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                            blockReference = CType(trans.GetObject(selectionResult.ObjectId, OpenMode.ForRead), BlockReference)

                        ' The name comparison is case-sensitive. A mismatch prints the reject
                        ' message and the loop prompts again. A cancel ends the loop with the
                        ' handle still empty.
                        If blockReference.Name.Equals(BlockName) Then
                            BlockHandle = blockReference.Handle.ToString
                            Exit While
                        Else
                            ed.WriteMessage(rejectMsg)
                        End If
                        End Using
                    Else

                        Exit While


                    End If
                End While

            End If

        End If

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(AddOrSelectBlock)} END")

        Return BlockHandle

    End Function

    ''' <summary>
    ''' Draws a rectangle on LayerId from two corner picks, with the same vertex order as
    ''' AddOrSelectClosedPolyline, but without the Edit keyword and without a Regen. On a cancel or
    ''' identical corners, it returns the fresh polyline, which has no vertices and is not in the
    ''' database, rather than Nothing.
    ''' </summary>
    Public Function AddClosedPolyline(LayerId As ObjectId) As Polyline
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(AddClosedPolyline)} START")

        Dim doc = Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim objPolyline As New Polyline

        Dim firstCorner = New PromptPointOptions($"{vbLf}Specify first corner point or:")

        Dim firstPoint As PromptPointResult = ed.GetPoint(firstCorner)

        If firstPoint.Status = PromptStatus.OK Then

            Dim opt1 = New PromptCornerOptions($"{vbLf}Specify second corner point:", firstPoint.Value)
            Dim secondPoint As PromptPointResult = ed.GetCorner(opt1)

            If secondPoint.Status = PromptStatus.OK Then
                If firstPoint.Value <> secondPoint.Value Then

                    Dim p0 = New Point2d(firstPoint.Value.X, firstPoint.Value.Y)
                    Dim p2 = New Point2d(secondPoint.Value.X, secondPoint.Value.Y)
                    Dim p1 = New Point2d(p2.X, p0.Y)
                    Dim p3 = New Point2d(p0.X, p2.Y)

                    objPolyline.AddVertexAt(0, p0, 0.0, 0.0, 0.0)
                    objPolyline.AddVertexAt(1, p1, 0.0, 0.0, 0.0)
                    objPolyline.AddVertexAt(2, p2, 0.0, 0.0, 0.0)
                    objPolyline.AddVertexAt(3, p3, 0.0, 0.0, 0.0)

                    objPolyline.Closed = True
                    objPolyline.LayerId = LayerId

                    Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                        Dim tableId As ObjectId = WorkingDatabase.CurrentSpaceId
                        Dim currentSpaceId = trans.GetObject(tableId, OpenMode.ForWrite)
                        Dim ms = (CType(currentSpaceId, BlockTableRecord))
                        ms.AppendEntity(objPolyline)
                        trans.AddNewlyCreatedDBObject(objPolyline, True)
                        trans.Commit()
                    End Using
                End If

            End If

        End If

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(AddClosedPolyline)} END")

        Return objPolyline
    End Function

    ''' <summary>
    ''' Add block reference.
    ''' </summary>
    ''' <param name="BlockId">The block id.</param>
    ''' <param name="LayerId">The layer id.</param>
    Public Function AddBlockRef(BlockId As ObjectId, LayerId As ObjectId) As String
        ' Inserts BlockId at the picked point on LayerId into the current space, using the
        ' constructor's default scale and rotation. Unlike AddOrSelectBlock, it applies no unit
        ' scale and does not regenerate. Returns the handle as a hex string, or an empty string
        ' when the point prompt is not OK.
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(AddBlockRef)} START")

        Dim ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim BlockId_Msg As String = ""

        Dim firstPoint = New PromptPointOptions($"{vbLf}Specify insertion point:")
        Dim insertionPoint As PromptPointResult = ed.GetPoint(firstPoint)

        If insertionPoint.Status = PromptStatus.OK Then

            Dim blkRef As New BlockReference(insertionPoint.Value, BlockId)
            blkRef.LayerId = LayerId

            Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                Dim tableId As ObjectId = WorkingDatabase.CurrentSpaceId
                Dim currentSpaceId = trans.GetObject(tableId, OpenMode.ForWrite)
                Dim ms = (CType(currentSpaceId, BlockTableRecord))

                ms.AppendEntity(blkRef)
                trans.AddNewlyCreatedDBObject(blkRef, True)

                trans.Commit()

                BlockId_Msg = blkRef.Handle.ToString

            End Using

        End If

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(AddBlockRef)} END")

        Return BlockId_Msg

    End Function

    ''' <summary>
    ''' Select block reference.
    ''' </summary>
    ''' <param name="BlockName">The block name.</param>
    Public Function SelectBlockRef(BlockName As String) As String
        ' Loops until the user picks a block reference whose Name equals BlockName
        ' (case-sensitive) and returns its handle. A wrong name prints the reject message and
        ' re-prompts. A cancel or any other non-OK status returns an empty string.
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectBlockRef)} START")

        Dim Ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim BlockId_Msg As String = ""

        Dim objOption1 = New PromptEntityOptions($"{vbLf}Select '{BlockName}' block:")
        Dim rejectMsg As String = $"{vbLf}Only '{BlockName}' block's can be selected."
        objOption1.SetRejectMessage(rejectMsg)
        objOption1.AddAllowedClass(GetType(BlockReference), True)

        While True
            Dim objResults1 As PromptEntityResult = Ed.GetEntity(objOption1)

            If objResults1.Status = PromptStatus.OK Then

                Dim BlkRef As BlockReference
                Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                    BlkRef = CType(trans.GetObject(objResults1.ObjectId, OpenMode.ForRead), BlockReference)

                If BlkRef.Name.Equals(BlockName) Then
                    BlockId_Msg = BlkRef.Handle.ToString
                    Exit While
                Else
                    Ed.WriteMessage(rejectMsg)
                End If
                End Using
            Else

                Exit While


            End If
        End While

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectBlockRef)} END")

        Return BlockId_Msg

    End Function

    ''' <summary>
    ''' Select Auto Dim block reference.
    ''' </summary>
    Function SelectAutoDimBlockRef() As ObjectId
        ' Loops until a block reference from the AutoDim family is picked and returns that
        ' reference's ObjectId. A cancel returns the value of New ObjectId, which is
        ' ObjectId.Null, so callers should test IsNull.
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectAutoDimBlockRef)} START")

        Dim Ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim BlockRef As New ObjectId

        Dim objOption1 = New PromptEntityOptions($"{vbLf}Select Auto Dim block:")
        Dim rejectMsg As String = $"{vbLf}Only Auto Dim block's can be selected."
        objOption1.SetRejectMessage(rejectMsg)
        objOption1.AddAllowedClass(GetType(BlockReference), True)

        While True
            Dim entityResult As PromptEntityResult = Ed.GetEntity(objOption1)

            If entityResult.Status = PromptStatus.OK Then

                Dim blockReference As BlockReference
                Dim blockTableRecord As BlockTableRecord

                Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                    blockReference = CType(trans.GetObject(entityResult.ObjectId, OpenMode.ForRead), BlockReference)

                    ' Dynamic references are resolved through DynamicBlockTableRecord. The tested
                    ' name is therefore that of the dynamic definition, not of the anonymous block
                    ' the reference may point to once its properties change.
                    If blockReference.IsDynamicBlock Then
                        blockTableRecord = CType(trans.GetObject(blockReference.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    Else
                        blockTableRecord = CType(trans.GetObject(blockReference.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    End If
                End Using

                ' The negated chain of inequalities is true when the name equals any of the twelve
                ' GarbeRenDefaults AutoDim names or the literal wall name. The OrElse adds the
                ' literal opening name. For example, tortetor-AutoDim-Opening passes through the
                ' OrElse alone, while any other name prints the reject message and re-prompts.
                If Not (blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Wall_F AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Wall_B AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Wall_L AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Wall_R AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Wall_FL AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Wall_FR AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Wall_BL AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Wall_BR AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Opg_F AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Opg_B AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Opg_L AndAlso
                    blockTableRecord.Name <> GarbeRenDefaults.AutoDim_Opg_R AndAlso
                    blockTableRecord.Name <> "tortetor-AutoDim-Wall") OrElse blockTableRecord.Name = "tortetor-AutoDim-Opening" Then
                    BlockRef = blockReference.ObjectId
                    Exit While
                Else
                    Ed.WriteMessage(rejectMsg)
                End If
            Else

                Exit While


            End If
        End While

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectAutoDimBlockRef)} END")

        Return BlockRef

    End Function

    ''' <summary>
    ''' Selecting entity by user.
    ''' </summary>
    ''' <returns>Return selected entity.</returns>
    Function SelectEntity(Optional msg As String = "Select object:", Optional ExcludeGarbeRenObjects As Boolean = True, Optional previewCommand As Boolean = False) As DatabaseServices.Entity
        ' Loops until an acceptable entity is picked. With ExcludeGarbeRenObjects, objects
        ' tagged in their extension dictionary and datum block references are skipped and the
        ' prompt repeats. With previewCommand, entities that ValidateSelBaseEntity rejects are
        ' skipped as well. Returns Nothing on cancel.
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectEntity)} START")

        ' Each pass builds fresh options and a new transaction. Every Continue While disposes that
        ' transaction and re-prompts with the same message.
        Dim Ed = Application.DocumentManager.MdiActiveDocument.Editor

        While True
            Dim SelectedObj As DatabaseServices.Entity = Nothing
            Dim SelectEntityOpt = New PromptEntityOptions($"{vbLf}{msg}")
            SelectEntityOpt.AllowObjectOnLockedLayer = False
            Dim selectedResult As PromptEntityResult = Ed.GetEntity(SelectEntityOpt)

            If selectedResult.Status = PromptStatus.OK Then

                Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction()
                    SelectedObj = CType(trans.GetObject(selectedResult.ObjectId, OpenMode.ForRead), DatabaseServices.Entity)

                    If ExcludeGarbeRenObjects Then

                        'Exclude option objects
                        Dim objExtensionDict As DBDictionary

                        'Added checks to make sure the object is not a Polyline option object
                        If Not SelectedObj.ExtensionDictionary.IsNull Then
                            objExtensionDict = CType(trans.GetObject(SelectedObj.ExtensionDictionary, OpenMode.ForRead), DBDictionary)


                            ' Any one of the four GarbeRen dictionary entries marks the object to
                            ' be skipped. Because each match re-prompts, the order of the tests
                            ' does not change the outcome.
                            If objExtensionDict.Contains(GarbeRenDefaults.ObjectOptionLabelDictName) Then
                                Continue While
                            ElseIf objExtensionDict.Contains(GarbeRenDefaults.PolyOptionLabelDictName) Then
                                Continue While
                            ElseIf objExtensionDict.Contains(GarbeRenDefaults.PolyOptionTitleDictName) Then
                                Continue While
                            ElseIf objExtensionDict.Contains(GarbeRenDefaults.PolyOptDictName) Then
                                Continue While
                            End If
                        End If


                        ' A datum block is recognised by the name of its referenced definition. An
                        ' exception in this check is logged as a warning, and the entity then goes
                        ' on to the preview test and is kept.
                        Try
                            'Exclude Datum Entities from SelectedObjs
                            If TypeOf SelectedObj Is BlockReference Then

                                Dim blockRef As BlockReference = CType(trans.GetObject(SelectedObj.Id, OpenMode.ForRead), BlockReference)

                                If blockRef IsNot Nothing AndAlso blockRef.Name = GarbeRenDefaults.DatumBlockName Then
                                    Continue While
                                End If

                            End If
                        Catch Ex As Exception
                            GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
                            'Ignore any exceptions and continue on
                        End Try

                    End If

                    ' The preview filter runs after the tag and datum filters. It also applies
                    ' when ExcludeGarbeRenObjects is False.
                    If previewCommand = True Then
                        If PreviewDrawingTool.ValidateSelBaseEntity(SelectedObj) = False Then
                            Continue While
                        End If
                    End If

                    Return SelectedObj

                End Using

            Else
                Return Nothing
            End If
        End While

    End Function

    ''' <summary>
    ''' Selecting entities by user.
    ''' </summary>
    ''' <returns>Return selected entities.</returns>
    Function SelectEntities(Optional ExcludeGarbeRenObjects As Boolean = True, Optional SelFilter As SelectionFilter = Nothing, Optional IncludePoly As Boolean = False, Optional isNewObject As Boolean = False) As List(Of DatabaseServices.Entity)
        ' Runs one GetSelection prompt with SelFilter, rejecting objects on locked layers. Returns
        ' the entities that pass the tag, datum and new-entity filters, all opened read-only in
        ' one shared transaction. A cancel or any other non-OK status yields an empty list, not
        ' Nothing. IncludePoly relaxes only the PolyOptDictName test.
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectEntities)} START")

        Dim Ed = Application.DocumentManager.MdiActiveDocument.Editor

        Dim EntColl As New List(Of DatabaseServices.Entity)
        Dim PrSelSet As SelectionSet
        Dim PrSelectionRes As PromptSelectionResult
        Dim PrSelOpt As New PromptSelectionOptions
        PrSelOpt.RejectObjectsOnLockedLayers = True

        PrSelectionRes = Ed.GetSelection(PrSelOpt, SelFilter)

        If PrSelectionRes.Status = PromptStatus.OK Then
            PrSelSet = PrSelectionRes.Value

            Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction

                For Each Item As SelectedObject In PrSelSet

                    Dim selectedObj = trans.GetObject(Item.ObjectId, OpenMode.ForRead)

                    If ExcludeGarbeRenObjects Then

                        'Exclude option objects
                        Dim objExtensionDict As DBDictionary

                        'Added checks to make sure the object is not a Polyline option object
                        If Not selectedObj.ExtensionDictionary.IsNull Then
                            objExtensionDict = CType(trans.GetObject(selectedObj.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

                            ' The first three tags always exclude the object while exclusion is
                            ' on. PolyOptDictName is tested last, under IncludePoly, so callers
                            ' can keep those polyline objects while still dropping labels and
                            ' titles.
                            If objExtensionDict.Contains(GarbeRenDefaults.ObjectOptionLabelDictName) Then
                                Continue For
                            ElseIf objExtensionDict.Contains(GarbeRenDefaults.PolyOptionLabelDictName) Then
                                Continue For
                            ElseIf objExtensionDict.Contains(GarbeRenDefaults.PolyOptionTitleDictName) Then
                                Continue For
                            Else
                                If IncludePoly = False And objExtensionDict.Contains(GarbeRenDefaults.PolyOptDictName) Then
                                    Continue For
                                End If
                            End If
                        End If


                        ' As in SelectEntity, an exception in the datum check is logged, and the
                        ' object stays in the candidate list.
                        Try
                            'Exclude Datum Entities from SelectedObjs
                            If TypeOf selectedObj Is BlockReference Then

                                Dim blockRef As BlockReference = CType(trans.GetObject(selectedObj.Id, OpenMode.ForRead), BlockReference)

                                If blockRef IsNot Nothing AndAlso blockRef.Name = GarbeRenDefaults.DatumBlockName Then
                                    Continue For
                                End If

                            End If
                        Catch Ex As Exception
                            GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
                            'Ignore any exceptions and continue on

                        End Try
                    End If

                    ' With isNewObject, ValidateSelNewEntity decides for each entity. A False
                    ' result drops only that entity, and the loop goes on to the next selected
                    ' object.
                    If isNewObject Then
                        Dim newEntity = trans.GetObject(selectedObj.ObjectId, OpenMode.ForRead)

                        If PreviewDrawingTool.ValidateSelNewEntity(CType(newEntity, Entity)) = False Then
                            Continue For
                        End If
                    End If

                    ' The object added is opened read-only in the shared transaction, which closes
                    ' when the Using ends after the last item.
                    EntColl.Add(trans.GetObject(selectedObj.ObjectId, OpenMode.ForRead))

                Next

            End Using
        End If


        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectEntities)} END")

        Return EntColl


    End Function


    ''' <summary>
    ''' Offers a single pick or, with the Multiple keyword, a full selection; both reject objects on
    ''' locked layers. A single pick gives a one-item list, and Multiple gives every selected entity
    ''' opened read-only. A cancelled pick or cancelled Multiple selection returns Nothing, so
    ''' callers must handle Nothing as well as a list.
    ''' </summary>
    Function SelEntityWithMultipleOption() As List(Of Entity)
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelEntityWithMultipleOption)} START")

        Dim Ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim SelectedObject As Entity = Nothing

        Dim SelectedObjColl As New List(Of Entity)
        Dim SelectEntityOpt = New PromptEntityOptions($"{vbLf}Select Object or:")
        SelectEntityOpt.Keywords.Add("Multiple")
        SelectEntityOpt.AllowObjectOnLockedLayer = False

        Dim objresult As PromptEntityResult = Ed.GetEntity(SelectEntityOpt)

        If objresult.Status = PromptStatus.OK Then

            Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction()
                SelectedObject = CType(trans.GetObject(objresult.ObjectId, OpenMode.ForRead), Entity)
                SelectedObjColl.Add(SelectedObject)
            End Using

        ElseIf objresult.Status = PromptStatus.Keyword Then

            If objresult.StringResult = "Multiple" Then

                Dim prSelOpt As New PromptSelectionOptions
                prSelOpt.RejectObjectsOnLockedLayers = True

                Dim PrSelectionRes As PromptSelectionResult = Ed.GetSelection(prSelOpt)

                If PrSelectionRes.Status = PromptStatus.OK Then
                    Dim PrSelSet As SelectionSet = PrSelectionRes.Value

                    Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction

                        For Each Item As SelectedObject In PrSelSet

                            SelectedObjColl.Add(trans.GetObject(Item.ObjectId, OpenMode.ForRead))

                        Next
                    End Using
                Else
                    Return Nothing
                End If

            End If

        Else
            Return Nothing

        End If

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelEntityWithMultipleOption)} END")

        Return SelectedObjColl


    End Function

    ''' <summary>
    ''' Runs an unfiltered GetSelection and keeps only AEC RoofSlab entities, opening each selected
    ''' object in its own transaction. Returns an untyped ArrayList. The list is empty on cancel or
    ''' when none of the selected objects is a roof slab.
    ''' </summary>
    Public Function SelectRoofSlabs() As ArrayList
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectRoofSlabs)} START")

        Dim doc = Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim colPolys As New ArrayList


        Dim selRes = ed.GetSelection
        Dim ps As SelectionSet

        If selRes.Status = PromptStatus.OK Then
            ps = selRes.Value
            For Each id As SelectedObject In ps
                If Not IsDBNull(id) Then
                    Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction()
                        Dim en As Entity = CType(trans.GetObject(id.ObjectId, OpenMode.ForRead), Entity)
                        If TypeOf en Is Autodesk.Aec.Arch.DatabaseServices.RoofSlab Then
                            colPolys.Add(en)
                        End If
                    End Using
                End If
            Next

        End If


        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectRoofSlabs)} END")

        Return colPolys

    End Function

    ''' <summary>
    ''' Reads the pickfirst set, the objects selected before the command ran, without prompting.
    ''' Returns Nothing when there is no preselection rather than an empty list, so callers must
    ''' handle Nothing.
    ''' </summary>
    Public Function GetSelectedObjectIds() As List(Of ObjectId)
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(GetSelectedObjectIds)} START")

        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor

        Dim ObjectIds As List(Of ObjectId) = Nothing

        Dim result As PromptSelectionResult = ed.SelectImplied

        If result.Value IsNot Nothing Then
            ObjectIds = result.Value.GetObjectIds.ToList
        End If

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(GetSelectedObjectIds)} END")

        Return ObjectIds

    End Function

    ''' <summary>
    ''' Lets the user select many lightweight polylines and returns them only if each one is closed
    ''' with nonzero area. A single failing polyline shows a message and discards the whole
    ''' selection by returning Nothing. A cancel returns an empty list, so Nothing and empty mean
    ''' different things to callers.
    ''' </summary>
    Public Function SelectMultiPolyline() As List(Of Polyline)
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectMultiPolyline)} START")

        Dim doc = Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed = Application.DocumentManager.MdiActiveDocument.Editor
        Dim objPolyline As New List(Of Polyline)
        Dim closedPolyline As Polyline = Nothing

        Dim prOption = New PromptSelectionOptions()
        prOption.MessageForAdding = "Select polyline(s):"
        Dim filterList(0) As TypedValue
        ' DXF group code 0 holds the entity type name, so the filter admits only LWPOLYLINE
        ' entities, which the .NET API exposes as Polyline.
        filterList.SetValue(New TypedValue(0, "LWPOLYLINE"), 0)
        Dim filter As New SelectionFilter(filterList)
        Dim prSelectionRes As PromptSelectionResult = ed.GetSelection(prOption, filter)

        If prSelectionRes.Status = PromptStatus.OK Then
            Dim IdArray As ObjectId() = prSelectionRes.Value.GetObjectIds
            For Each objId As ObjectId In IdArray

                Dim polyline As Polyline
                Using trans As Transaction = WorkingDatabase.TransactionManager.StartTransaction
                    polyline = CType(trans.GetObject(objId, OpenMode.ForRead), Polyline)

                ' Applies the same Closed and Area test as SelectClosedPolyline. Items are checked
                ' in selection-set order, and any polylines already accepted before a failing one
                ' are dropped along with it.
                If polyline.Closed And polyline.Area Then
                    closedPolyline = polyline
                    objPolyline.Add(closedPolyline)
                Else
                    MsgBox("Selected polyline is not closed.")
                    Return Nothing
                End If
                End Using

            Next

        Else
            Return objPolyline
        End If

        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectMultiPolyline)} END")

        Return objPolyline

    End Function
    ''' <summary>
    ''' Makes a single pick restricted to the Arc class and returns the arc's ObjectId without
    ''' opening it. On a non-OK status, Nothing converts to the structure's default, ObjectId.Null.
    ''' </summary>
    Public Function SelectArc() As ObjectId
        GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectArc)} START")

        Dim doc = Application.DocumentManager.MdiActiveDocument
        Dim ed = doc.Editor
        Dim selectedArc As ObjectId
        Dim Opt1 = New PromptEntityOptions("Select the path or label arc of selected poly option (s)")
        Opt1.SetRejectMessage("Selected object is not valid")
        Opt1.AddAllowedClass(GetType(Arc), True)
        Dim Results1 As PromptEntityResult = ed.GetEntity(Opt1)

        If Results1.Status = PromptStatus.OK Then
            selectedArc = Results1.ObjectId
        Else
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(UserInput)}.{NameOf(SelectArc)} END")
            Return Nothing
        End If

        Return selectedArc


    End Function
End Module
