' Builds AutoCAD block definitions for datum and auto-dimension markers in the working drawing,
' finds their model-space references, and does small layer lookups. CreateBlockId adds an empty
' block table record, picks a drawing routine by comparing the requested name with the
' GarbeRenDefaults names, and appends the returned entities in the same transaction.
' PrepareBlockReferences gathers model-space references for many names in one pass, and its
' dictionary can be passed to GetBlockRefs so that later lookups skip the database.
' DeleteOptionDatums erases references of the datum block, and the layer helpers resolve a layer
' by name or switch its off and frozen flags together.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Logging

Partial Public Module DwgTools

#Region "Option Datums"

    ''' <summary>
    ''' Returns the ObjectId that BlockTable.Add assigns to the new record. The record, its geometry
    ''' and its registration with the transaction all commit together, so if any step throws,
    ''' disposing the transaction leaves no partial block.
    ''' </summary>
    Public Function CreateBlockId(ByVal BlockName As String) As ObjectId
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "DwgTools", "CreateBlockId"), Nothing)

        Dim objid As ObjectId
        ' The name is set before Add because the block table files records under their name when
        ' they are added.
        Dim blkrb As New BlockTableRecord()
        blkrb.Name = BlockName

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim blkTbl As BlockTable = tr.GetObject(HostApplicationServices.WorkingDatabase.BlockTableId, OpenMode.ForWrite)
            objid = blkTbl.Add(blkrb)
            ' Registering the new record with the transaction makes it commit or roll back with
            ' everything else. This call only works once the record has an owner, so it must
            ' follow Add.
            tr.AddNewlyCreatedDBObject(blkrb, True)

            Dim DrawnObjects As DBObjectCollection = New DBObjectCollection()

            ' Each AutoDim name maps to four flags in the order Front, Back, Left, Right. For
            ' example, AutoDim_Wall_FL passes True, False, True, False, which draws the wall
            ' symbol with an "F" below it and an "L" to its left.
            If BlockName = GarbeRenDefaults.DatumBlockName Then
                'draw OptionDatumBlock
                DrawnObjects = DrawOptionDatum()
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_F Then
                DrawnObjects = DrawAutoDim_Wall(True, False, False, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_B Then
                DrawnObjects = DrawAutoDim_Wall(False, True, False, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_L Then
                DrawnObjects = DrawAutoDim_Wall(False, False, True, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_R Then
                DrawnObjects = DrawAutoDim_Wall(False, False, False, True)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_FL Then
                DrawnObjects = DrawAutoDim_Wall(True, False, True, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_FR Then
                DrawnObjects = DrawAutoDim_Wall(True, False, False, True)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_BL Then
                DrawnObjects = DrawAutoDim_Wall(False, True, True, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Wall_BR Then
                DrawnObjects = DrawAutoDim_Wall(False, True, False, True)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Opg_F Then
                DrawnObjects = DrawAutoDim_Opening(True, False, False, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Opg_B Then
                DrawnObjects = DrawAutoDim_Opening(False, True, False, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Opg_L Then
                DrawnObjects = DrawAutoDim_Opening(False, False, True, False)
            ElseIf BlockName = GarbeRenDefaults.AutoDim_Opg_R Then
                DrawnObjects = DrawAutoDim_Opening(False, False, False, True)
            Else
                'unrecognised blocks are drawn with block's name
                Dim mt As MText = New MText()
                mt.Contents = BlockName
                mt.TextHeight = 6
                DrawnObjects.Add(mt)
            End If

            ' The entities become owned by the record only after it sits in the block table. Each
            ' one also has to be registered with the transaction, or it would not be committed
            ' with the record.
            For Each e As Entity In DrawnObjects
                blkrb.AppendEntity(e)
                tr.AddNewlyCreatedDBObject(e, True)
            Next

            ' Without Commit, disposing the transaction would abort it and discard the record
            ' along with its entities.
            tr.Commit()
        End Using

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "DwgTools", "CreateBlockId"), Nothing)

        Return objid
    End Function

    ''' <summary>
    ''' Draws a circle of radius 4 at the origin with a plus-shaped cross whose arms run from -4 to
    ''' 4, so each arm ends exactly on the circle. Unlike the two AutoDim routines, it does not set
    ''' LayerId on these entities.
    ''' </summary>
    Private Function DrawOptionDatum() As DBObjectCollection
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "DwgTools", "DrawOptionDatum"), Nothing)

        'OptionDatumBlock is always drawn on these layer
        SetActiveLayer("0")

        Dim DrawnObjects As DBObjectCollection = New DBObjectCollection()

        Dim symbolDatum As Circle = New Circle(New Point3d(0, 0, 0), New Vector3d(0, 0, 1), 4.0)
        Dim Line1 As Line = New Line(New Point3d(-4, 0, 0), New Point3d(4, 0, 0))
        Dim Line2 As Line = New Line(New Point3d(0, -4, 0), New Point3d(0, 4, 0))

        DrawnObjects.Add(symbolDatum)
        DrawnObjects.Add(Line1)
        DrawnObjects.Add(Line2)

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "DwgTools", "DrawOptionDatum"), Nothing)

        Return DrawnObjects
    End Function

    Private Function DrawAutoDim_Wall(ByVal Front As Boolean, ByVal Back As Boolean, ByVal Left As Boolean, ByVal Right As Boolean) As DBObjectCollection
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "DwgTools", "DrawAutoDim_Wall"), Nothing)

        'AutoDim_Wall is always drawn on these layer
        Dim layerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, "0")
        Dim DrawnObjects As DBObjectCollection = New DBObjectCollection()

        Dim Diameter As Double = 9.0
        ' The third Circle argument is a radius, so the circle below has radius 9. With cos 45° ≈
        ' 0.7071, CrossLength ≈ 6.364, and the point (6.364, 6.364) lies sqrt(2)·6.364 ≈ 9 from
        ' the origin. As a result, the diagonal X ends exactly on the circle.
        Dim CrossLength As Double = Math.Cos(Math.PI / 180 * 45) * Diameter

        Dim symbolDatum As Circle = New Circle(New Point3d(0, 0, 0), New Vector3d(0, 0, 1), Diameter)
        symbolDatum.LayerId = layerId
        Dim Line1 As Line = New Line(New Point3d(-CrossLength, -CrossLength, 0), New Point3d(CrossLength, CrossLength, 0))
        Line1.LayerId = layerId
        Dim Line2 As Line = New Line(New Point3d(-CrossLength, CrossLength, 0), New Point3d(CrossLength, -CrossLength, 0))
        Line2.LayerId = layerId

        DrawnObjects.Add(symbolDatum)
        DrawnObjects.Add(Line1)
        DrawnObjects.Add(Line2)

        Dim txtstyleId As ObjectId = GetTextStyleId("Standard", Nothing)

        ' The flags are independent, so any mix of zero to four labels can be added. Each label is
        ' 9 units high and placed outside the radius-9 circle. The top of "F" sits at y = -12, 3
        ' units below the circle. The bottom of "B" sits at y = 9, on top of the circle. The right
        ' edge of "L" is at x = -12, and the left edge of "R" is at x = 10.3125.
        If Front Then
            Dim db_t As DBText = New DBText()
            db_t.TextString = "F"
            db_t.Height = 9
            ' Because the justification is not left-baseline, AlignmentPoint, not Position,
            ' anchors the text. That is why only AlignmentPoint is set in each branch.
            db_t.Justify = AttachmentPoint.TopCenter
            db_t.AlignmentPoint = New Point3d(0, -12, 0)
            db_t.TextStyleId = txtstyleId
            db_t.LayerId = layerId
            DrawnObjects.Add(db_t)
        End If

        If Back Then
            Dim db_t As DBText = New DBText()
            db_t.TextString = "B"
            db_t.Height = 9
            db_t.Justify = AttachmentPoint.BottomCenter
            db_t.AlignmentPoint = New Point3d(0, 9, 0)
            db_t.TextStyleId = txtstyleId
            db_t.LayerId = layerId
            DrawnObjects.Add(db_t)
        End If

        If Left Then
            Dim db_t As DBText = New DBText()
            db_t.TextString = "L"
            db_t.Height = 9
            db_t.Justify = AttachmentPoint.MiddleRight
            db_t.AlignmentPoint = New Point3d(-12, 0, 0)
            db_t.TextStyleId = txtstyleId
            db_t.LayerId = layerId
            DrawnObjects.Add(db_t)
        End If

        If Right Then
            Dim db_t As DBText = New DBText()
            db_t.TextString = "R"
            db_t.Height = 9
            db_t.Justify = AttachmentPoint.MiddleLeft
            db_t.AlignmentPoint = New Point3d(10.3125, 0, 0)
            db_t.TextStyleId = txtstyleId
            db_t.LayerId = layerId
            DrawnObjects.Add(db_t)
        End If

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "DwgTools", "DrawAutoDim_Wall"), Nothing)
        Return DrawnObjects
    End Function

    Private Function DrawAutoDim_Opening(ByVal Front As Boolean, ByVal Back As Boolean, ByVal Left As Boolean, ByVal Right As Boolean) As DBObjectCollection
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "DwgTools", "DrawAutoDim_Opening"), Nothing)

        'AutoDim_Opening is always drawn on these layer
        Dim layerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, "0")
        Dim DrawnObjects As DBObjectCollection = New DBObjectCollection()

        Dim Diameter As Double = 9.0
        Dim CrossLength As Double = Math.Cos(Math.PI / 180 * 45) * Diameter

        ' Four vertices with zero bulge and zero width, plus Closed, form an 8 by 8 square centred
        ' on the origin. The cross lines that follow run to ±7, so they reach 3 units past each
        ' side of the square.
        Dim symbolDatum As Polyline = New Polyline()
        symbolDatum.AddVertexAt(0, New Point2d(-4, -4), 0, 0, 0)
        symbolDatum.AddVertexAt(1, New Point2d(4, -4), 0, 0, 0)
        symbolDatum.AddVertexAt(2, New Point2d(4, 4), 0, 0, 0)
        symbolDatum.AddVertexAt(3, New Point2d(-4, 4), 0, 0, 0)
        symbolDatum.Closed = True
        symbolDatum.LayerId = layerId
        Dim Line1 As Line = New Line(New Point3d(0, -7, 0), New Point3d(0, 7, 0))
        Line1.LayerId = layerId
        Dim Line2 As Line = New Line(New Point3d(-7, 0, 0), New Point3d(7, 0, 0))
        Line2.LayerId = layerId

        DrawnObjects.Add(symbolDatum)
        DrawnObjects.Add(Line1)
        DrawnObjects.Add(Line2)

        Dim txtstyleId As ObjectId = GetTextStyleId("Standard", Nothing)

        ' The labels are placed about the same way as in the wall symbol, shifted inward to fit
        ' the smaller square. "F" hangs from y = -10, "B" sits on y = 7, "L" ends at x = -10, and
        ' "R" starts at x = 8.3125.
        If Front Then
            Dim db_t As DBText = New DBText()
            db_t.TextString = "F"
            db_t.Height = 9
            db_t.Justify = AttachmentPoint.TopCenter
            db_t.AlignmentPoint = New Point3d(0, -10, 0)
            db_t.TextStyleId = txtstyleId
            db_t.LayerId = layerId
            DrawnObjects.Add(db_t)
        End If

        If Back Then
            Dim db_t As DBText = New DBText()
            db_t.TextString = "B"
            db_t.Height = 9
            db_t.Justify = AttachmentPoint.BottomCenter
            db_t.AlignmentPoint = New Point3d(0, 7, 0)
            db_t.TextStyleId = txtstyleId
            db_t.LayerId = layerId
            DrawnObjects.Add(db_t)
        End If

        If Left Then
            Dim db_t As DBText = New DBText()
            db_t.TextString = "L"
            db_t.Height = 9
            db_t.Justify = AttachmentPoint.MiddleRight
            db_t.AlignmentPoint = New Point3d(-10, 0, 0)
            db_t.TextStyleId = txtstyleId
            db_t.LayerId = layerId
            DrawnObjects.Add(db_t)
        End If

        If Right Then
            Dim db_t As DBText = New DBText()
            db_t.TextString = "R"
            db_t.Height = 9
            db_t.Justify = AttachmentPoint.MiddleLeft
            db_t.AlignmentPoint = New Point3d(8.3125, 0, 0)
            db_t.TextStyleId = txtstyleId
            db_t.LayerId = layerId
            DrawnObjects.Add(db_t)
        End If

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "DwgTools", "DrawAutoDim_Opening"), Nothing)
        Return DrawnObjects
    End Function

    ''' <summary>
    ''' On a cache hit, this returns the list object stored in the dictionary, so changes the caller
    ''' makes to that list also show up in the cache. A name that is missing from the dictionary
    ''' falls through to a database query. If GetBlockId gives a null id, the result is an empty
    ''' list.
    ''' </summary>
    Public Function GetBlockRefs(ByVal BlockName As String, Optional blockRefsDict As Dictionary(Of String, List(Of BlockReference)) = Nothing) As List(Of BlockReference)
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "DwgTools", "GetBlockRefs"), Nothing)

        Dim ManualBlockRefs As List(Of BlockReference) = New List(Of BlockReference)

        ' Check if the block references are already stored in the blockRefsDict
        If blockRefsDict IsNot Nothing AndAlso blockRefsDict.ContainsKey(BlockName) Then
            Return blockRefsDict(BlockName)
        End If

        Dim BlockId As ObjectId = GetBlockId(BlockName)

        If BlockId.IsNull Then Return ManualBlockRefs

        ' Nothing is written, so the transaction is never committed and is simply aborted when
        ' disposed.
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)

            Dim bt As BlockTableRecord = tr.GetObject(BlockId, OpenMode.ForRead)
            ' The arguments are directOnly and forceValidity: only references placed directly are
            ' returned, not references reached through nesting in other blocks, and the ids are
            ' validated first.
            Dim brIds As ObjectIdCollection = bt.GetBlockReferenceIds(True, True)

            If brIds IsNot Nothing AndAlso brIds.Count > 0 Then
                For Each brId As ObjectId In brIds
                    Dim br As BlockReference = tr.GetObject(brId, OpenMode.ForRead)
                    ' Keeping only references owned by model space leaves out references in
                    ' layouts or inside other block definitions.
                    If br.OwnerId = ms.Id Then
                        ManualBlockRefs.Add(br)
                    End If
                Next
            End If

        End Using

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "DwgTools", "GetBlockRefs"), Nothing)
        Return ManualBlockRefs
    End Function

    ''' <summary>
    ''' Resolves every requested name in a single transaction. A name gets no key if its id is null,
    ''' if the id is not a block table record, or if it has no model-space references. GetBlockRefs
    ''' therefore queries the database again for those names. An empty set returns an empty
    ''' dictionary.
    ''' </summary>
    Public Function PrepareBlockReferences(ByVal blockNames As HashSet(Of String)) As Dictionary(Of String, List(Of BlockReference))
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "DwgTools", "PrepareBlockReferences"), Nothing)

        Dim blockRefsDict As Dictionary(Of String, List(Of BlockReference)) = New Dictionary(Of String, List(Of BlockReference))()

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)

            For Each _blockName As String In blockNames

                Dim blkId As ObjectId = GetBlockId(_blockName)

                If blkId.IsNull Then
                    Continue For
                End If

                Dim blkRec As BlockTableRecord = TryCast(tr.GetObject(blkId, OpenMode.ForRead), BlockTableRecord)

                If blkRec Is Nothing Then
                    Continue For
                End If

                Dim brIds As ObjectIdCollection = blkRec.GetBlockReferenceIds(True, True)

                If brIds IsNot Nothing AndAlso brIds.Count > 0 Then
                    Dim blockRefs As List(Of BlockReference) = New List(Of BlockReference)()

                    For Each brId As ObjectId In brIds
                        ' TryCast skips ids that do not open as BlockReference, so the loop does
                        ' not throw on them.
                        Dim blkRef As BlockReference = TryCast(tr.GetObject(brId, OpenMode.ForRead), BlockReference)
                        If blkRef IsNot Nothing AndAlso blkRef.OwnerId = ms.Id Then
                            blockRefs.Add(blkRef)
                        End If
                    Next

                    ' Storing only non-empty lists keeps a key's presence meaningful: a key means
                    ' at least one model-space reference was found.
                    If blockRefs.Count > 0 Then
                        blockRefsDict(_blockName) = blockRefs
                    End If
                End If
            Next

        End Using

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "DwgTools", "PrepareBlockReferences"), Nothing)

        Return blockRefsDict
    End Function

    ''' <summary>
    ''' Erases every direct reference of the datum block, in any space, since there is no
    ''' model-space filter here. The block definition itself stays in the block table, so a later
    ''' CreateBlockId call with the same name does not remove it first. If the block is absent, the
    ''' method exits before starting a transaction.
    ''' </summary>
    Public Sub DeleteOptionDatums()
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "DwgTools", "DeleteOptionDatums"), Nothing)

        Dim blkId As ObjectId = GetBlockId(GarbeRenDefaults.DatumBlockName)

        If blkId.IsNull Then Exit Sub

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim bt As BlockTableRecord = tr.GetObject(blkId, OpenMode.ForRead)
            Dim brIds As ObjectIdCollection = bt.GetBlockReferenceIds(True, True)
            If brIds IsNot Nothing AndAlso brIds.Count > 0 Then
                For Each brId As ObjectId In brIds
                    ' Each reference has to be opened ForWrite before Erase. The erasures take
                    ' effect only when the Commit below runs.
                    Dim br As BlockReference = tr.GetObject(brId, OpenMode.ForWrite)
                    br.Erase()
                Next
            End If
            tr.Commit()
        End Using

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "DwgTools", "DeleteOptionDatums"), Nothing)
    End Sub

#End Region

#Region "Layer"
    ''' <summary>
    ''' Scans every layer record and compares names with String.Equals, which is ordinal and
    ''' case-sensitive. For example, "0" matches only a layer named exactly "0". If nothing matches,
    ''' the default ObjectId comes back, and its IsNull is True. The read-only transaction is never
    ''' committed.
    ''' </summary>
    Public Function GetLayerId(ByVal db As Database, ByVal LayerName As String) As ObjectId
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "DwgTools", "GetLayerId"), Nothing)

        Dim retId As ObjectId

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim lyrTbl As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            For Each lyId As ObjectId In lyrTbl
                Dim pLayerTblRcd As LayerTableRecord
                pLayerTblRcd = tr.GetObject(lyId, OpenMode.ForRead)
                If pLayerTblRcd.Name.Equals(LayerName) Then
                    retId = lyId
                    Exit For
                End If
            Next
        End Using

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "DwgTools", "GetLayerId"), Nothing)
        Return retId
    End Function

    ''' <summary>
    ''' The same flag drives both IsOff and IsFrozen, so passing True turns the layer off and
    ''' freezes it, while False undoes both. The oid must refer to a layer table record, since the
    ''' opened object is assigned to a LayerTableRecord variable.
    ''' </summary>
    Public Sub TurnLayerOff(ByVal oid As ObjectId, ByVal IsOff As Boolean)
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "DwgTools", "TurnLayerOff"), Nothing)

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim lyr As LayerTableRecord = tr.GetObject(oid, OpenMode.ForWrite)
            lyr.IsOff = IsOff
            lyr.IsFrozen = IsOff
            tr.Commit()
        End Using

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "DwgTools", "TurnLayerOff"), Nothing)
    End Sub


#End Region

End Module
