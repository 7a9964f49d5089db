' Builds AutoCAD rotated dimensions in model space from marker block references that mark walls
' and openings on the four sides of a plan, with corner wall markers counted on both sides they
' touch. GenerateAutoDims is the entry point and has two paths. The single-settings path uses
' HorzDims and VertDims with one dictionary of block references gathered up front. The per-group
' path uses HorzDimsByGroup and VertDimsByGroup, where each group brings its own layer, style,
' offset and spacing. On each side up to three rows are stacked outward from the outermost wall
' marker: opening chains first, then wall-to-wall segments, then one overall span. DimStyleID and
' DimLayerId are set in the constructor and overwritten per group, and each dimension takes
' whatever DimStyleID holds when it is created.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Logging

Public Class AutoDim

    ''' <summary>
    ''' Read for offsets, spacings, the default style and layer names, the grouping switch and the
    ''' group list; it is only assigned in the constructor.
    ''' </summary>
    Private ads As AutoDimSettings
    ''' <summary>
    ''' Style id passed to each RotatedDimension created here; the grouped path reassigns it for
    ''' every group, so after a grouped run it holds the last group's style.
    ''' </summary>
    Private DimStyleID As ObjectId
    ''' <summary>
    ''' Layer made current before dimensions are built; the grouped path reassigns it for every
    ''' group, like DimStyleID.
    ''' </summary>
    Private DimLayerId As ObjectId

    Private LayerOverall As String = ""
    Private LayerDivisions As String = ""
    Private LayerOpenings As String = ""

    ' Settings
    Private MinDim As Double = UnitUtils.ConverterUnitUtils.FromInchesToDrawingUnitsValue(1)

    ''' <summary>
    ''' Looks up the default style and layer by name in the working database once, when the object
    ''' is created, so that drawing must be the working database at construction; the grouped path
    ''' later replaces both ids.
    ''' </summary>
    Public Sub New(_ads As AutoDimSettings)

        ads = _ads

        DimStyleID = GetDimStyleId(HostApplicationServices.WorkingDatabase, ads.DimStyle.Name)
        DimLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, ads.AutoDimLayer.Name)

    End Sub

    ''' <summary>
    ''' Runs Front, Back, Left and Right in that order, puts back the saved current layer, and, when
    ''' DelBlocks is true, erases the marker blocks in model space. Each side opens and commits its
    ''' own transaction, so sides already dimensioned stay in the drawing if a later side throws.
    ''' </summary>
    Public Sub GenerateAutoDims(DelBlocks As Boolean)

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GenerateAutoDims)} START")

        ' Kept so the layer that was current before any dimension layer was made current can be
        ' restored at the end.
        Dim SaveCurrentLayerId = HostApplicationServices.WorkingDatabase.Clayer

        ' Twelve marker names: four straight wall markers, four corner wall markers and four
        ' opening markers. The same set is handed to PrepareBlockReferences and decides which
        ' blocks the deletion step erases.
        Dim AutoDimBlocks As HashSet(Of String) = New HashSet(Of String) From {
                GarbeRenDefaults.AutoDim_Wall_F,
                GarbeRenDefaults.AutoDim_Wall_B,
                GarbeRenDefaults.AutoDim_Wall_L,
                GarbeRenDefaults.AutoDim_Wall_R,
                GarbeRenDefaults.AutoDim_Wall_FL,
                GarbeRenDefaults.AutoDim_Wall_FR,
                GarbeRenDefaults.AutoDim_Wall_BL,
                GarbeRenDefaults.AutoDim_Wall_BR,
                GarbeRenDefaults.AutoDim_Opg_F,
                GarbeRenDefaults.AutoDim_Opg_B,
                GarbeRenDefaults.AutoDim_Opg_L,
                GarbeRenDefaults.AutoDim_Opg_R
            }

        ' In group mode the current layer is switched per group inside the ByGroup methods; in the
        ' other mode it is switched once below and serves all four sides.
        If (ads.UseGroupAutoDim) Then

            HorzDimsByGroup(AutoDimOrientation.Front)
            HorzDimsByGroup(AutoDimOrientation.Back)
            VertDimsByGroup(AutoDimOrientation.Left)
            VertDimsByGroup(AutoDimOrientation.Right)

        Else

            Try
                ' If this assignment throws, the method logs and returns before any dimension is
                ' created, before the restore below and before any marker is erased.
                HostApplicationServices.WorkingDatabase.Clayer = DimLayerId

            Catch ex As Exception
                'errore se layer non già esistente
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                Return
            End Try

            ' Gathered once and passed to all four side calls, keyed by marker name.
            Dim blockRefDict As Dictionary(Of String, List(Of BlockReference)) =
                                    DwgTools.PrepareBlockReferences(AutoDimBlocks)

            ' Horizontal rows for front and back, vertical rows for left and right; each call
            ' needs at least two wall markers on its side and otherwise adds nothing.
            HorzDims(AutoDimOrientation.Front, blockRefDict)
            HorzDims(AutoDimOrientation.Back, blockRefDict)
            VertDims(AutoDimOrientation.Left, blockRefDict)
            VertDims(AutoDimOrientation.Right, blockRefDict)

        End If

        ' Runs after both paths, putting back the layer saved at the start.
        HostApplicationServices.WorkingDatabase.Clayer = SaveCurrentLayerId

        'Loop e elimina blocchi!!!
        If (DelBlocks) Then

            ' Deletion runs in its own transaction after all dimensions were committed. The
            ' dimensions were built from the markers' Point3d positions, which are value copies,
            ' so erasing the markers leaves the dimensions as they are.
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim ms As BlockTableRecord =
                    tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)

                ' This scans model space, where dimensions are always written, whichever space is
                ' current.
                For Each objId As ObjectId In ms

                    ' TryCast gives Nothing for any entity that is not a block reference, and the
                    ' next check skips it.
                    Dim ent As Entity = TryCast(tr.GetObject(objId, OpenMode.ForRead), BlockReference)

                    'Ciclo su blocchi
                    If ent Is Nothing Then Continue For
                    Dim bref As BlockReference = CType(ent, BlockReference)

                    ' DynamicBlockTableRecord returns the dynamic definition for a dynamic
                    ' reference and the ordinary definition otherwise, so a dynamic marker whose
                    ' reference points at an anonymous record is still matched by its base name.
                    Dim br As BlockTableRecord =
                        TryCast(tr.GetObject(bref.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)

                    'controllo su dimension block
                    If br Is Nothing OrElse Not AutoDimBlocks.Contains(br.Name) Then
                        Continue For
                    End If

                    ' The reference was opened for read and is upgraded to write only when it is
                    ' going to be erased.
                    bref.UpgradeOpen()
                    bref.Erase()

                Next
                ' Without this commit the erasures would be discarded when the transaction is
                ' disposed.
                tr.Commit()
            End Using

        End If

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GenerateAutoDims)} END")
    End Sub

    ''' <summary>
    ''' Non-grouped front or back dimensions measured along X, with rows below the lowest front wall
    ''' marker or above the highest back wall marker. With fewer than two wall markers it returns
    ''' before opening a transaction.
    ''' </summary>
    Private Sub HorzDims(orient As AutoDimOrientation,
                         Optional blockRefsDict As Dictionary(Of String, List(Of BlockReference)) = Nothing)

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(HorzDims)} START")

        ' Offset is the gap between the outermost wall marker and the first row; spacing is the
        ' step between rows.
        Dim offset As Double = If(orient = AutoDimOrientation.Front, ads.FrontOffset.UserInputValue, ads.BackOffset.UserInputValue)
        Dim spacing As Double = If(orient = AutoDimOrientation.Front, ads.FrontSpacing.UserInputValue, ads.BackSpacing.UserInputValue)

        ' Negating both for Back lets the same subtractions move rows upward. Front offset 24 with
        ' lowest marker Y 10 gives LocY -14; back offset 24 with highest marker Y 30 gives 30 -
        ' (-24) = 54. A spacing of 12 then moves the next row to -26 or to 66.
        If orient = AutoDimOrientation.Back Then

            offset = -offset
            spacing = -spacing

        End If

        ' Openings are looked up even when there are too few walls; they are only used once two
        ' walls exist.
        Dim WallsBlockRefs As List(Of BlockReference) = GetWallDimBlocks(orient, blockRefsDict)
        Dim OpgsBlockRefs As List(Of BlockReference) = GetOpgDimBlocks(orient, blockRefsDict)

        'Controllo se non si hanno almeno 2 blocchi di parete
        If WallsBlockRefs.Count < 2 Then Exit Sub

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim acCurSpaceBlkTblRec As BlockTableRecord = DirectCast(
                tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase),
                             OpenMode.ForWrite), BlockTableRecord)

            ' Ordina sotto-dimensioni per Y e anche per X (importante la procedura CreateHorzDimensions funzioni)
            Dim orderedBlocksY As List(Of BlockReference) = WallsBlockRefs.OrderBy(Function(b) b.Position.Y).ToList

            '' Ricavo punto di inizio e fine
            ' Primo punto e' l'estremo delle dimensioni piu vicino alle opg o allo sfondo
            Dim LocY As Double = If(orient = AutoDimOrientation.Front, orderedBlocksY.First.Position.Y - offset,
                                                                       orderedBlocksY.Last.Position.Y - offset)
            ' Wall markers in X order: consecutive pairs give the wall segments and the first and
            ' last give the overall span.
            Dim orderedBlocksX As List(Of BlockReference) = WallsBlockRefs.OrderBy(Function(b) b.Position.X).ToList

            Dim FirstBlockPoint = orderedBlocksX.First.Position
            Dim LastBlockPoint = orderedBlocksX.Last.Position

            ' X of the overall dimension's line point, halfway between the leftmost and rightmost
            ' wall marker.
            Dim MidPoint As Double = (LastBlockPoint.X + FirstBlockPoint.X) / 2

            ' Opening row: consecutive wall pairs that each have openings between them are merged
            ' into one chain of wall, openings, wall, openings, wall, and every chain is
            ' dimensioned at the same LocY.
            If OpgsBlockRefs.Count > 0 Then

                Dim j As Integer = 0
                'Ordino per X le opening
                Dim orderedOpgsX As List(Of BlockReference) = OpgsBlockRefs.OrderBy(Function(b) b.Position.X).ToList

                ' Each pass builds one chain starting at wall index j and dimensions it; passes
                ' repeat until j reaches the last wall index.
                While True

                    'Prendo le opening tra le due pareti
                    Dim OpgsBetween As New List(Of BlockReference)
                    ' Extends the chain while the current pair has openings between it; the first
                    ' pair with none ends the chain and moves j past it. j stays at most Count - 2
                    ' inside this loop, so j + 1 is always a valid index.
                    While True

                        Dim WallBref_1 As BlockReference = orderedBlocksX(j)
                        Dim WallBref_2 As BlockReference = orderedBlocksX(j + 1)

                        Dim BetweenOpgs = orderedOpgsX.Where(
                        Function(o)
                            ' Strict comparisons, so an opening marker at exactly a wall marker's
                            ' X is not counted between that pair.
                            Return o.Position.X > WallBref_1.Position.X AndAlso o.Position.X < WallBref_2.Position.X
                        End Function).ToList

                        If BetweenOpgs.Count > 0 Then
                            ' The left wall is added only when a chain starts; later pairs reuse
                            ' the previous pair's right wall as their left one.
                            If OpgsBetween.Count < 1 Then OpgsBetween.Add(WallBref_1)

                            OpgsBetween.AddRange(BetweenOpgs)

                            OpgsBetween.Add(WallBref_2)

                            j += 1

                            ' Stops extending once the pair just used ended at the last wall
                            ' marker.
                            If j >= orderedBlocksX.Count - 1 Then Exit While

                        Else
                            j += 1
                            Exit While
                        End If

                    End While

                    'Calcolo set opening tra le pareti
                    Dim OpgsSequenceX = OpgsBetween.OrderBy(Function(b) b.Position.X).ToList
                    ' A pair without openings leaves the chain empty, and CreateHorzDimensions
                    ' then adds nothing. Example: walls at X 0, 100, 200 and one opening at 50
                    ' give the chain 0, 50, 100, dimensioned as 0-50 and 50-100; the pair 100-200
                    ' adds nothing here.
                    CreateHorzDimensions(acCurSpaceBlkTblRec, tr, OpgsSequenceX, 0, LocY)

                    ' Ends once j indexes the last wall marker, meaning every consecutive pair was
                    ' visited.
                    If j = orderedBlocksX.Count - 1 Then Exit While

                End While
                'Calcolo nuova offset per dimensione generale
                LocY -= spacing

            End If

            '' Aggiunge dimensione complessiva
            CreateHorzDimensions(acCurSpaceBlkTblRec, tr, orderedBlocksX, 0, LocY)

            ' With only two wall markers the wall row already shows the full span, so this extra
            ' row needs three or more markers and a span of at least MinDim. Walls at 0, 100, 200
            ' give the row 0-100 and 100-200, then one row further out for 0-200.
            If WallsBlockRefs.Count > 2 AndAlso Math.Abs(LastBlockPoint.X - FirstBlockPoint.X) >= MinDim Then

                '' Aggiunge dimensione opzionale pareti rimanenti
                ' Aggiorna offset dimensione complessiva
                LocY -= spacing

                ' Rotation 0 measures along X, and the dimension line passes through (MidPoint,
                ' LocY).
                AddRotatedDimension(acCurSpaceBlkTblRec, tr, 0, FirstBlockPoint, LastBlockPoint, MidPoint, LocY)
            End If

            tr.Commit()
        End Using

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(HorzDims)} END")
    End Sub

    ''' <summary>
    ''' Non-grouped left or right dimensions measured along Y, with the dimension lines at an X left
    ''' of the leftmost wall marker or right of the rightmost one. The chain logic mirrors HorzDims
    ''' with X and Y swapped.
    ''' </summary>
    Private Sub VertDims(orient As AutoDimOrientation,
                         Optional blockRefsDict As Dictionary(Of String, List(Of BlockReference)) = Nothing)

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(VertDims)} START")

        ' The Right values are negated right away, so LocX = max X - (-offset) lies right of the
        ' markers and each spacing step moves further right.
        Dim Offset As Double = If(orient = AutoDimOrientation.Left, ads.LeftOffset.UserInputValue,
                                                                    -ads.RightOffset.UserInputValue)
        Dim spacing As Double = If(orient = AutoDimOrientation.Left, ads.LeftSpacing.UserInputValue,
                                                                     -ads.RightSpacing.UserInputValue)
        ' A rotation of 90 degrees in radians makes each RotatedDimension measure the Y distance
        ' between its two points.
        Dim rot As Double = Math.PI / 2

        Dim WallsBlockRefs As List(Of BlockReference) = GetWallDimBlocks(orient, blockRefsDict)
        Dim OpgsBlockRefs As List(Of BlockReference) = GetOpgDimBlocks(orient, blockRefsDict)

        'Controllo blocchi parete
        If WallsBlockRefs.Count < 2 Then Return

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim acCurSpaceBlkTblRec As BlockTableRecord = DirectCast(tr.GetObject(
                                                                        SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite),
                                                                     BlockTableRecord)

            ' Ordina sotto-dimensioni per Y e anche per X (importante la procedura CreateVertDimensions funzioni)
            Dim orderedBlocksY As List(Of BlockReference) = WallsBlockRefs.OrderBy(Function(b) b.Position.X).ToList

            '' Ricavo punto di inizio e fine
            ' Primo punto e' l'estremo delle dimensioni piu vicino alle opg o allo sfondo
            Dim LocX As Double = If(orient = AutoDimOrientation.Left, orderedBlocksY.First.Position.X - Offset,
                                                                      orderedBlocksY.Last.Position.X - Offset)
            ' orderedBlocksY is sorted by X and only picks the leftmost or rightmost marker for
            ' LocX; this list, sorted by Y, drives the wall pairs, the opening chains and the
            ' overall span.
            Dim orderedBlocks As List(Of BlockReference) = WallsBlockRefs.OrderBy(Function(b) b.Position.Y).ToList

            '' Dati aux

            'Recupero primo e ultimo
            Dim FirstBlockPoint = orderedBlocks.First.Position
            Dim LastBlockPoint = orderedBlocks.Last.Position

            'Punto medio per dimensione completa
            Dim MidPoint As Double = (LastBlockPoint.Y + FirstBlockPoint.Y) / 2

            ' Same chain walk as in HorzDims, along Y. Openings come from the unsorted list, and
            ' each chain is sorted by Y before it is dimensioned, so the order of OpgsBlockRefs
            ' has no effect.
            If OpgsBlockRefs.Count > 0 Then

                '' Aggiunge sotto-misure sulle opg

                Dim j As Integer = 0

                While True

                    'Prendo le opening tra le due pareti
                    Dim OpgsBetween As New List(Of BlockReference)
                    While True

                        Dim WallBref_1 As BlockReference = orderedBlocks(j)
                        Dim WallBref_2 As BlockReference = orderedBlocks(j + 1)

                        Dim BetweenOpgs = OpgsBlockRefs.Where(
                        Function(o)
                            ' Strict comparisons, so an opening at exactly a wall marker's Y is
                            ' not between that pair.
                            Return o.Position.Y > WallBref_1.Position.Y AndAlso o.Position.Y < WallBref_2.Position.Y
                        End Function).ToList

                        If BetweenOpgs.Any Then

                            ' The lower wall is added only when a chain starts.
                            If Not OpgsBetween.Any Then OpgsBetween.Add(WallBref_1)

                            OpgsBetween.AddRange(BetweenOpgs)

                            OpgsBetween.Add(WallBref_2)

                            j += 1

                            ' j grows by one from 0, so this equality test catches the last pair
                            ' before j could pass it.
                            If j = orderedBlocks.Count - 1 Then Exit While

                        Else
                            j += 1
                            Exit While
                        End If

                    End While

                    'Calcolo set opening tra le pareti
                    Dim OpgsSequenceY = OpgsBetween.OrderBy(Function(b) b.Position.Y).ToList
                    ' An empty chain adds nothing, because CreateVertDimensions needs at least two
                    ' points.
                    CreateVertDimensions(acCurSpaceBlkTblRec, tr, OpgsSequenceY, rot, LocX)

                    If j = orderedBlocks.Count - 1 Then Exit While
                End While

                'Calcolo nuova offset per dimensione generale
                LocX -= spacing

            End If

            '' Aggiunge dimensione complessiva
            CreateVertDimensions(acCurSpaceBlkTblRec, tr, orderedBlocks, rot, LocX)

            ' Same three-or-more rule as horizontally, tested on the Y span.
            If WallsBlockRefs.Count > 2 AndAlso Math.Abs(LastBlockPoint.Y - FirstBlockPoint.Y) >= MinDim Then

                '' Aggiunge dimensione opzionale pareti rimanenti
                ' Aggiorna offset dimensione complessiva
                LocX -= spacing

                ' For a vertical dimension the line point is (LocX, MidPoint), the reverse of the
                ' horizontal call.
                AddRotatedDimension(acCurSpaceBlkTblRec, tr, rot, FirstBlockPoint, LastBlockPoint, LocX, MidPoint)

            End If

            tr.Commit()
        End Using

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(VertDims)} END")
    End Sub

    ''' <summary>
    ''' Adds one vertical dimension for each consecutive pair in list order, all with their line at
    ''' X xLoc, so the caller must pass the points sorted by Y. With MinDim 1, points at Y 0, 0.5
    ''' and 48 give only the 0.5-48 dimension.
    ''' </summary>
    Private Sub CreateVertDimensions(ms As BlockTableRecord, tr As Transaction,
                                     orderedBlocks As List(Of BlockReference),
                                     rot As Double,
                                     xLoc As Double)

        ' With fewer than two points there is no pair to dimension.
        If orderedBlocks.Count < 2 Then Exit Sub

        For i As Integer = 0 To orderedBlocks.Count - 2
            Dim FirstBlock As BlockReference = orderedBlocks(i)
            Dim SecondBlock As BlockReference = orderedBlocks(i + 1)

            ' Controlla che distanza piu di 1"
            If Math.Abs(SecondBlock.Position.Y - FirstBlock.Position.Y) < MinDim Then Continue For

            ' The line point sits halfway along the pair in Y, so the text is centred on its
            ' segment.
            Dim midPoint = (FirstBlock.Position.Y + SecondBlock.Position.Y) / 2

            AddRotatedDimension(ms, tr, rot, FirstBlock.Position, SecondBlock.Position, xLoc, midPoint)
        Next
    End Sub

    ''' <summary>
    ''' Horizontal counterpart of CreateVertDimensions: one dimension per consecutive pair, which
    ''' must be sorted by X, skipping pairs closer than MinDim in X, all with their line at Y yLoc.
    ''' </summary>
    Private Sub CreateHorzDimensions(ms As BlockTableRecord, tr As Transaction,
                                     orderedBlocks As List(Of BlockReference),
                                     rot As Double,
                                     yLoc As Double)

        If orderedBlocks.Count < 2 Then Exit Sub

        For i As Integer = 0 To orderedBlocks.Count - 2
            Dim FirstBlock As BlockReference = orderedBlocks(i)
            Dim SecondBlock As BlockReference = orderedBlocks(i + 1)

            ' Controlla che distanza piu di 1"
            If Math.Abs(SecondBlock.Position.X - FirstBlock.Position.X) < MinDim Then Continue For

            ' The line point sits halfway along the pair in X.
            Dim midPoint = (FirstBlock.Position.X + SecondBlock.Position.X) / 2

            AddRotatedDimension(ms, tr, rot, FirstBlock.Position, SecondBlock.Position, midPoint, yLoc)
        Next
    End Sub

    ''' <summary>
    ''' Creates one RotatedDimension from p1 to p2 measured along direction rot, with its dimension
    ''' line through (xLoc, yLoc), and adds it to ms inside tr.
    ''' </summary>
    Private Sub AddRotatedDimension(ms As BlockTableRecord, tr As Transaction, rot As Double,
                                p1 As Point3d, p2 As Point3d, xLoc As Double, yLoc As Double)


        ' Nothing is passed for the text, so no override text is set; the style is whatever
        ' DimStyleID holds at this call.
        Dim newRotDim As New RotatedDimension(rot, p1, p2, New Point3d(xLoc, yLoc, 0), Nothing, DimStyleID)

        ' AddNewlyCreatedDBObject registers the new entity with tr, so the caller's commit keeps
        ' it.
        ms.AppendEntity(newRotDim)
        tr.AddNewlyCreatedDBObject(newRotDim, True)
    End Sub

    ''' <summary>
    ''' Collects one side's wall markers: the straight marker plus that side's two corner markers. A
    ''' corner marker is therefore returned for both sides it touches, such as FL for Front and for
    ''' Left. An orientation matching no branch gives an empty list, and blockRefsDict goes to
    ''' GetBlockRefs as received, Nothing included.
    ''' </summary>
    Public Function GetWallDimBlocks(orient As AutoDimOrientation,
                                     Optional blockRefsDict As Dictionary(Of String, List(Of BlockReference)) = Nothing) As List(Of BlockReference)
        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GetWallDimBlocks)} START")

        Dim WallsBlockRefs As List(Of BlockReference) = New List(Of BlockReference)

        If orient = AutoDimOrientation.Front Then

            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_F, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next
            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_FL, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next
            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_FR, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next

        ElseIf orient = AutoDimOrientation.Back Then

            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_B, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next
            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_BL, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next
            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_BR, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next

        ElseIf orient = AutoDimOrientation.Left Then

            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_L, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next
            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_FL, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next
            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_BL, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next

        ElseIf orient = AutoDimOrientation.Right Then

            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_R, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next
            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_FR, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next
            For Each bref In GetBlockRefs(GarbeRenDefaults.AutoDim_Wall_BR, blockRefsDict)
                WallsBlockRefs.Add(bref)
            Next

        End If

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GetWallDimBlocks)} END")

        Return WallsBlockRefs
    End Function

    ''' <summary>
    ''' Openings use a single marker name per side and no corner markers; an orientation matching no
    ''' branch returns the empty list created below.
    ''' </summary>
    Public Function GetOpgDimBlocks(orient As AutoDimOrientation,
                                    Optional blockRefsDict As Dictionary(Of String, List(Of BlockReference)) = Nothing) As List(Of BlockReference)

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GetOpgDimBlocks)} START")

        Dim OpgsBlockRefs As New List(Of BlockReference)

        If orient = AutoDimOrientation.Front Then

            OpgsBlockRefs = GetBlockRefs(GarbeRenDefaults.AutoDim_Opg_F, blockRefsDict)

        ElseIf orient = AutoDimOrientation.Back Then

            OpgsBlockRefs = GetBlockRefs(GarbeRenDefaults.AutoDim_Opg_B, blockRefsDict)

        ElseIf orient = AutoDimOrientation.Left Then

            OpgsBlockRefs = GetBlockRefs(GarbeRenDefaults.AutoDim_Opg_L, blockRefsDict)

        ElseIf orient = AutoDimOrientation.Right Then

            OpgsBlockRefs = GetBlockRefs(GarbeRenDefaults.AutoDim_Opg_R, blockRefsDict)

        End If

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GetOpgDimBlocks)} END")

        Return OpgsBlockRefs
    End Function

    ''' <summary>
    ''' Grouped version of HorzDims. The side's wall and opening markers are split by KeyGroup, and
    ''' each wall group is dimensioned on its own, with layer, style, offset and spacing taken from
    ''' the group's GroupAutoDimension. Each dimension created is also passed to
    ''' SaveGroupToDimensionLine. All groups of the side share one transaction and one commit.
    ''' </summary>
    Private Sub HorzDimsByGroup(orient As AutoDimOrientation)

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(HorzDimsByGroup)} START")

        ' Reassigned from each group's settings before it is used.
        Dim offset As Double = 0
        Dim spacing As Double = 0

        ' Holds only markers that were matched to a group setting, so unmatched markers get no
        ' dimensions in this mode.
        Dim WallsBlockRefs As List(Of BlockReferenceGroup) = GetWallDimBlocksByGroup(orient)

        ' Lista di Blocks di ciascun gruppo
        Dim WallBlocksGroups = WallsBlockRefs.GroupBy(Function(s) s.KeyGroup)

        ' Openings are grouped the same way and paired with a wall group later through equal keys.
        Dim OpgsBlockRefs As List(Of BlockReferenceGroup) = GetOpgDimBlocksByGroup(orient)

        'Lista di Opg Blocks di ciascun gruppo
        Dim OpgBlocksGroups = OpgsBlockRefs.GroupBy(Function(s) s.KeyGroup)

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim acCurSpaceBlkTblRec As BlockTableRecord = DirectCast(
                tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase),
                             OpenMode.ForWrite), BlockTableRecord)

            'BlockReferenceGroup
            For Each BrecGroup In WallBlocksGroups

                Try
                    ' Layer and style are read from the group's first entry only. They overwrite
                    ' the class fields, so later groups and later calls see the new ids.
                    DimLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, BrecGroup.ToList()(0).SelGroupAutoDimension.SelLayer.Name)
                    DimStyleID = GetDimStyleId(HostApplicationServices.WorkingDatabase, BrecGroup.ToList()(0).SelGroupAutoDimension.SelStyle.Name)
                    ' Makes this group's layer current before its dimensions are built;
                    ' GenerateAutoDims restores the saved layer afterwards.
                    HostApplicationServices.WorkingDatabase.Clayer = DimLayerId
                Catch ex As Exception
                    'errore se layer non già esistente
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    ' Only this group is skipped. Dimensions of the other groups on this side are
                    ' still committed. GenerateAutoDims continues with the next side and restores
                    ' Clayer.
                    Continue For
                End Try

                'Lista di Selblock del gruppo BrecGroup
                Dim BrecGroupList As List(Of BlockReference) = BrecGroup.Select(Function(x) x.BlockReferenceObject).ToList

                'Impostazioni risp. front/back
                If orient = AutoDimOrientation.Front Then
                    ' Settings also come from the group's first entry.
                    offset = BrecGroup.ToList()(0).SelGroupAutoDimension.FrontOffset.UserInputValue
                    spacing = BrecGroup.ToList()(0).SelGroupAutoDimension.FrontSpacing.UserInputValue
                ElseIf orient = AutoDimOrientation.Back Then
                    offset = BrecGroup.ToList()(0).SelGroupAutoDimension.BackOffset.UserInputValue
                    spacing = BrecGroup.ToList()(0).SelGroupAutoDimension.BackSpacing.UserInputValue
                End If

                ' Same sign flip as in HorzDims, so back rows go above the highest marker and
                ' spacing moves them further up.
                If orient = AutoDimOrientation.Back Then
                    offset = -offset
                    spacing = -spacing
                End If

                'Controllo se non si hanno almeno 2 blocchi di parete'
                If BrecGroupList.Count > 1 Then

                    ' Ordina sotto-dimensioni per Y e anche per X (importante la procedura CreateHorzDimensions funzioni)
                    Dim orderedBlocksX As IEnumerable(Of BlockReference) = BrecGroupList.OrderBy(Function(brec) brec.Position.Y)

                    '' Ricavo punto di inizio e fine
                    ' Primo punto e' l'estremo delle dimensioni piu vicino alle opg o allo sfondo
                    Dim LocY As Double = 0.0
                    ' The list indexed here is ordered by Y: Front uses its lowest marker, Back
                    ' its highest.
                    If orient = AutoDimOrientation.Front Then

                        LocY = orderedBlocksX(0).Position.Y - offset

                    Else

                        LocY = orderedBlocksX(orderedBlocksX.Count - 1).Position.Y - offset

                    End If

                    ' Ordered by X; the first and last give the overall span.
                    Dim orderedBlocks As IEnumerable(Of BlockReference) = BrecGroupList.OrderBy(Function(brec) brec.Position.X)

                    '' Dati aux

                    Dim FirstBlockPoint As Point3d = orderedBlocks(0).Position
                    Dim LastBlockPoint As Point3d = orderedBlocks(orderedBlocks.Count - 1).Position

                    Dim MidPoint As Double = (LastBlockPoint.X + FirstBlockPoint.X) / 2

                    '' Aggiunge sotto-misure sulle opg

                    Dim OpgBlocksGroup As List(Of BlockReference) = New List(Of BlockReference)

                    ' Finds the opening group with the same key. Without one, OpgBlocksGroup stays
                    ' empty, the opening row is skipped and no spacing step is taken.
                    If OpgBlocksGroups.Where(Function(x) x.Key = BrecGroup.Key).FirstOrDefault IsNot Nothing Then

                        OpgBlocksGroup = OpgBlocksGroups.Where(Function(x) x.Key = BrecGroup.Key).FirstOrDefault.
                                                    Select(Function(x) x.BlockReferenceObject).ToList

                    End If

                    If OpgBlocksGroup.Count > 0 Then

                        ' orderedOpgsX holds this group's wall markers in X order; the walk pairs
                        ' consecutive walls and collects this group's openings between them.
                        Dim orderedOpgsX As IEnumerable(Of BlockReference) = BrecGroupList.OrderBy(Function(bref) bref.Position.X)

                        Dim j As Integer = 0
                        ' Same chain walk as in HorzDims: consecutive pairs with openings between
                        ' them merge into one chain, and the first pair without openings closes
                        ' it.
                        While True
                            ' Cerca opening e piu' vicine

                            Dim BetweenOpgs As List(Of BlockReference) = New List(Of BlockReference)
                            While True

                                Dim bref_1 As BlockReference = orderedOpgsX(j)
                                Dim bref_2 As BlockReference = orderedOpgsX(j + 1)

                                ' Strict comparisons, so openings exactly at a wall's X are left
                                ' out.
                                Dim TmpData = OpgBlocksGroup.Where(Function(OpgBref) OpgBref.Position.X > bref_1.Position.X AndAlso OpgBref.Position.X < bref_2.Position.X)

                                If TmpData.Count > 0 Then

                                    If BetweenOpgs.Count < 1 Then BetweenOpgs.Add(bref_1)

                                    For Each bref In TmpData
                                        BetweenOpgs.Add(bref)
                                    Next

                                    BetweenOpgs.Add(bref_2)

                                    j += 1

                                    ' j grows by one from 0, so the equality test ends the chain
                                    ' at the last pair.
                                    If j = orderedOpgsX.Count - 1 Then Exit While
                                Else

                                    j += 1

                                    Exit While

                                End If

                            End While

                            '' Aggiunge dimensione seguenti facce
                            If BetweenOpgs.Count > 1 Then

                                ' The chain is dimensioned here instead of in
                                ' CreateHorzDimensions, so that each dimension can also be tagged;
                                ' a chain under two points was skipped by the check above.
                                Dim seqOpgs = BetweenOpgs.OrderBy(Function(bref) bref.Position.X).ToList
                                For k As Integer = 0 To seqOpgs.Count - 2
                                    Dim FirstBlock As BlockReference = seqOpgs(k)
                                    Dim SecondBlock As BlockReference = seqOpgs(k + 1)

                                    ' Controlla che distanza piu di 1"
                                    If Math.Abs(SecondBlock.Position.X - FirstBlock.Position.X) < MinDim Then Continue For

                                    Dim dimMidPoint = (FirstBlock.Position.X + SecondBlock.Position.X) / 2

                                    'AddRotatedDimension
                                    Dim newDim As New RotatedDimension(0, FirstBlock.Position, SecondBlock.Position, New Point3d(dimMidPoint, LocY, 0), Nothing, DimStyleID)
                                    acCurSpaceBlkTblRec.AppendEntity(newDim)
                                    tr.AddNewlyCreatedDBObject(newDim, True)

                                    ' Tags the dimension with the group name and level name of the
                                    ' group's first entry.
                                    SaveGroupToDimensionLine(newDim, BrecGroup.ToList()(0).GroupName, BrecGroup.ToList()(0).LevelName)

                                Next

                            End If

                            ' Ends once j indexes the last wall marker of the group.
                            If j = orderedOpgsX.Count - 1 Then Exit While

                        End While

                        ' Aggiorna offset dimensione complessiva
                        LocY -= spacing

                    End If

                    '' Aggiunge dimensione complessiva
                    Dim OrderedXBlocksAuxList As List(Of BlockReference) = BrecGroupList.OrderBy(Function(p) p.Position.X).ToList
                    ' Wall-to-wall row at the current LocY, one dimension per consecutive pair in
                    ' X order, each tagged like the opening row.
                    For i As Integer = 0 To OrderedXBlocksAuxList.Count - 2
                        Dim FirstBlock As BlockReference = OrderedXBlocksAuxList(i)
                        Dim SecondBlock As BlockReference = OrderedXBlocksAuxList(i + 1)

                        ' Controlla che distanza piu di 1"
                        If Math.Abs(SecondBlock.Position.X - FirstBlock.Position.X) < MinDim Then Continue For

                        Dim dimMidPoint = (FirstBlock.Position.X + SecondBlock.Position.X) / 2

                        Dim newDim As New RotatedDimension(0, FirstBlock.Position, SecondBlock.Position, New Point3d(dimMidPoint, LocY, 0), Nothing, DimStyleID)

                        acCurSpaceBlkTblRec.AppendEntity(newDim)
                        tr.AddNewlyCreatedDBObject(newDim, True)

                        SaveGroupToDimensionLine(newDim, BrecGroup.ToList()(0).GroupName, BrecGroup.ToList()(0).LevelName)

                    Next

                    '' Aggiunge dimensione opzionale remainder
                    If BrecGroupList.Count > 2 AndAlso Math.Abs(LastBlockPoint.X - FirstBlockPoint.X) >= MinDim Then

                        ' Aggiorna offset dimensione complessiva
                        LocY -= spacing

                        ' Overall span, one spacing step beyond the wall row, centred at MidPoint.
                        Dim newDim As New RotatedDimension(0, FirstBlockPoint, LastBlockPoint, New Point3d(MidPoint, LocY, 0), Nothing, DimStyleID)
                        acCurSpaceBlkTblRec.AppendEntity(newDim)
                        tr.AddNewlyCreatedDBObject(newDim, True)

                        SaveGroupToDimensionLine(newDim, BrecGroup.ToList()(0).GroupName, BrecGroup.ToList()(0).LevelName)

                    End If

                End If

            Next

            tr.Commit()
        End Using

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(HorzDimsByGroup)} END")
    End Sub

    ''' <summary>
    ''' Grouped left and right counterpart of HorzDimsByGroup, measuring along Y at 90 degrees with
    ''' each dimension line at X = LocX. The Right values are negated, so rows go right of the
    ''' rightmost marker.
    ''' </summary>
    Private Sub VertDimsByGroup(orient As AutoDimOrientation)

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(VertDimsByGroup)} START")

        Dim offset As Double = 0
        Dim spacing As Double = 0
        ' Set to 90 degrees for every group before any dimension is built.
        Dim rot As Double

        Dim WallsBlockRefs As List(Of BlockReferenceGroup) = GetWallDimBlocksByGroup(orient)

        ' Lista di Blocks di ciascun gruppo
        Dim WallBlocksGroups = WallsBlockRefs.GroupBy(Function(s) s.KeyGroup)

        Dim OpgsBlockRefs As List(Of BlockReferenceGroup) = GetOpgDimBlocksByGroup(orient)

        'Lista di Opg Blocks di ciascun gruppo
        Dim OpgBlocksGroups = OpgsBlockRefs.GroupBy(Function(s) s.KeyGroup)

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim acCurSpaceBlkTblRec As BlockTableRecord = DirectCast(
                tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase),
                                OpenMode.ForWrite), BlockTableRecord)

            ' As in the horizontal case, each group's first entry supplies the layer, style,
            ' offset and spacing, and the class fields keep the last group's ids.
            For Each BrecGroup In WallBlocksGroups

                Try
                    DimLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, BrecGroup.ToList()(0).SelGroupAutoDimension.SelLayer.Name)
                    DimStyleID = GetDimStyleId(HostApplicationServices.WorkingDatabase, BrecGroup.ToList()(0).SelGroupAutoDimension.SelStyle.Name)
                    HostApplicationServices.WorkingDatabase.Clayer = DimLayerId
                Catch ex As Exception
                    'errore se layer non già esistente
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    ' Same as the horizontal case: only this group is skipped, and the other
                    ' groups on this side keep their dimensions.
                    Continue For
                End Try

                'Lista di Selblock del gruppo BrecGroup
                Dim BrecGroupList As List(Of BlockReference) = BrecGroup.Select(Function(x) x.BlockReferenceObject).ToList
                'Impostazioni risp. left/right
                If orient = AutoDimOrientation.Left Then
                    offset = BrecGroup.ToList()(0).SelGroupAutoDimension.LeftOffset.UserInputValue
                    spacing = BrecGroup.ToList()(0).SelGroupAutoDimension.LeftSpacing.UserInputValue
                ElseIf orient = AutoDimOrientation.Right Then
                    offset = BrecGroup.ToList()(0).SelGroupAutoDimension.RightOffset.UserInputValue
                    spacing = BrecGroup.ToList()(0).SelGroupAutoDimension.RightSpacing.UserInputValue
                End If

                'angolo rot dimensione ortogonale
                rot = Math.PI / 2

                ' Negation for Right makes LocX = max X + offset, and each spacing step moves
                ' further right.
                If orient = AutoDimOrientation.Right Then
                    offset = -offset
                    spacing = -spacing
                End If

                'Controllo se non si hanno almeno 2 blocchi di parete'
                If BrecGroupList.Count > 1 Then

                    ' Ordina sotto-dimensioni per X e anche per Y (importante la procedura funzioni)
                    Dim orderedBlocksY As IEnumerable(Of BlockReference) = BrecGroupList.OrderBy(Function(brec) brec.Position.X)

                    '' Ricavo punto di inizio e fine
                    ' Primo punto e' l'estremo delle dimensioni piu vicino alle opg o allo sfondo
                    Dim LocX As Double = 0.0
                    ' The list indexed here is ordered by X: Left uses its leftmost marker, Right
                    ' its rightmost.
                    If orient = AutoDimOrientation.Left Then

                        LocX = orderedBlocksY(0).Position.X - offset

                    Else

                        LocX = orderedBlocksY(orderedBlocksY.Count - 1).Position.X - offset

                    End If

                    ' Prende parete dal basso

                    Dim orderedBlocks As IEnumerable(Of BlockReference) = BrecGroupList.OrderBy(Function(brec) brec.Position.Y)

                    '' Dati aux

                    Dim FirstBlockPoint As Point3d = orderedBlocks(0).Position
                    ' Lowest and highest wall marker by Y bound the overall vertical span.
                    Dim LastBlockPoint As Point3d = orderedBlocks(orderedBlocks.Count - 1).Position
                    Dim MidPoint As Double = (LastBlockPoint.Y + FirstBlockPoint.Y) / 2

                    '' Aggiunge sotto-misure sulle opg

                    Dim OpgBlocksGroup As List(Of BlockReference) = New List(Of BlockReference)

                    ' Pairs the wall group with the opening group that has the same key; without
                    ' one there is no opening row and no spacing step.
                    If OpgBlocksGroups.Where(Function(x) x.Key = BrecGroup.Key).FirstOrDefault IsNot Nothing Then

                        OpgBlocksGroup = OpgBlocksGroups.Where(Function(x) x.Key = BrecGroup.Key).FirstOrDefault.
                                                    Select(Function(x) x.BlockReferenceObject).ToList
                    End If

                    If OpgBlocksGroup.Count > 0 Then

                        ' orderedOpgsY holds this group's wall markers in Y order, walked pairwise
                        ' to collect the openings between them.
                        Dim orderedOpgsY As IEnumerable(Of BlockReference) = BrecGroupList.OrderBy(Function(bref) bref.Position.Y)

                        Dim j As Integer = 0
                        While True
                            ' Cerca opening e piu' vicine

                            Dim BetweenOpgs As List(Of BlockReference) = New List(Of BlockReference)
                            While True

                                Dim bref_1 As BlockReference = orderedOpgsY(j)
                                Dim bref_2 As BlockReference = orderedOpgsY(j + 1)

                                ' Strict comparisons on Y, so an opening exactly at a wall marker
                                ' is not between that pair.
                                Dim TmpData As IEnumerable(Of BlockReference) = OpgBlocksGroup.Where(Function(OpgBref) OpgBref.Position.Y > bref_1.Position.Y AndAlso OpgBref.Position.Y < bref_2.Position.Y)

                                If TmpData.Count > 0 Then

                                    If BetweenOpgs.Count < 1 Then BetweenOpgs.Add(bref_1)

                                    For Each bref In TmpData
                                        BetweenOpgs.Add(bref)
                                    Next

                                    BetweenOpgs.Add(bref_2)

                                    j += 1

                                    ' j grows by one from 0, so equality ends the chain at the
                                    ' last pair.
                                    If j = orderedOpgsY.Count - 1 Then Exit While
                                Else

                                    j += 1

                                    Exit While

                                End If

                            End While

                            '' Aggiunge dimensione seguenti facce
                            If BetweenOpgs.Count > 1 Then

                                ' Chain points sorted by Y, so each consecutive pair is a gap
                                ' measured upward.
                                Dim seqOpgs = BetweenOpgs.OrderBy(Function(bref) bref.Position.Y).ToList
                                For k As Integer = 0 To seqOpgs.Count - 2
                                    Dim FirstBlock As BlockReference = seqOpgs(k)
                                    Dim SecondBlock As BlockReference = seqOpgs(k + 1)

                                    ' Controlla che distanza piu di 1"
                                    If Math.Abs(SecondBlock.Position.Y - FirstBlock.Position.Y) < MinDim Then Continue For

                                    Dim dimMidPoint = (FirstBlock.Position.Y + SecondBlock.Position.Y) / 2

                                    'AddRotatedDimension
                                    Dim newDim As New RotatedDimension(rot, FirstBlock.Position, SecondBlock.Position, New Point3d(LocX, dimMidPoint, 0), Nothing, DimStyleID)
                                    ' Added inside the shared transaction and tagged below, like
                                    ' the other rows.
                                    acCurSpaceBlkTblRec.AppendEntity(newDim)
                                    tr.AddNewlyCreatedDBObject(newDim, True)

                                    SaveGroupToDimensionLine(newDim, BrecGroup.ToList()(0).GroupName, BrecGroup.ToList()(0).LevelName)

                                Next

                            End If

                            If j = orderedOpgsY.Count - 1 Then Exit While

                        End While

                        ' Aggiorna offset dimensione complessiva
                        LocX -= spacing

                    End If

                    '' Aggiunge dimensione complessiva
                    Dim OrderedYBlocksAuxList As List(Of BlockReference) = BrecGroupList.OrderBy(Function(p) p.Position.Y).ToList
                    ' Wall-to-wall row at the current LocX, one dimension per consecutive pair in
                    ' Y order.
                    For i As Integer = 0 To OrderedYBlocksAuxList.Count - 2
                        Dim FirstBlock As BlockReference = OrderedYBlocksAuxList(i)
                        Dim SecondBlock As BlockReference = OrderedYBlocksAuxList(i + 1)

                        ' Controlla che distanza piu di 1"
                        If Math.Abs(SecondBlock.Position.Y - FirstBlock.Position.Y) < MinDim Then Continue For

                        ' Midpoint in Y of the pair, used as the line point's Y.
                        Dim dimMidPoint = (SecondBlock.Position.Y + FirstBlock.Position.Y) / 2

                        Dim newDim As New RotatedDimension(rot, FirstBlock.Position, SecondBlock.Position, New Point3d(LocX, dimMidPoint, 0), Nothing, DimStyleID)
                        acCurSpaceBlkTblRec.AppendEntity(newDim)
                        tr.AddNewlyCreatedDBObject(newDim, True)

                        SaveGroupToDimensionLine(newDim, BrecGroup.ToList()(0).GroupName, BrecGroup.ToList()(0).LevelName)

                    Next

                    '' Aggiunge dimensione opzionale remainder
                    If BrecGroupList.Count > 2 AndAlso Math.Abs(LastBlockPoint.Y - FirstBlockPoint.Y) >= MinDim Then

                        ' Aggiorna offset dimensione complessiva
                        LocX -= spacing

                        ' The line point (LocX, MidPoint) puts the overall dimension one spacing
                        ' step beyond the wall row, centred between the lowest and highest marker.
                        Dim newDim As New RotatedDimension(rot, FirstBlockPoint, LastBlockPoint, New Point3d(LocX, MidPoint, 0), Nothing, DimStyleID)
                        acCurSpaceBlkTblRec.AppendEntity(newDim)
                        tr.AddNewlyCreatedDBObject(newDim, True)

                        SaveGroupToDimensionLine(newDim, BrecGroup.ToList()(0).GroupName, BrecGroup.ToList()(0).LevelName)

                    End If

                End If

            Next

            tr.Commit()
        End Using

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(VertDimsByGroup)} END")
    End Sub

    ''' <summary>
    ''' Takes this side's wall markers without a prepared dictionary and pairs each with the
    ''' GroupAutoDimension that GetAutoDimBlock finds in ads.ListGroupAutoDimension; markers with no
    ''' match are dropped. Since corner markers are returned for two sides, each corner marker is
    ''' looked up once per side.
    ''' </summary>
    Public Function GetWallDimBlocksByGroup(orient As AutoDimOrientation) As List(Of BlockReferenceGroup)

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GetWallDimBlocksByGroup)} START")

        Dim WallsBlockRefs As List(Of BlockReference) = New List(Of BlockReference)

        WallsBlockRefs = GetWallDimBlocks(orient)

        Dim WallsBlockRefsGroups As List(Of BlockReferenceGroup) = New List(Of BlockReferenceGroup)

        For Each bref In WallsBlockRefs

            ' Nothing here means the marker belongs to no configured group.
            Dim newAutoDimension As GroupAutoDimension = GetAutoDimBlock(bref, ads.ListGroupAutoDimension)
            If newAutoDimension IsNot Nothing Then

                ' Each entry keeps the marker, its group, the level name and the full settings;
                ' the callers group the entries by KeyGroup.
                WallsBlockRefsGroups.Add(New BlockReferenceGroup(bref, newAutoDimension.SelGroup, newAutoDimension.SelLevel.Name, newAutoDimension))

            End If

        Next

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GetWallDimBlocksByGroup)} END")

        Return WallsBlockRefsGroups
    End Function

    ''' <summary>
    ''' Same pairing as GetWallDimBlocksByGroup, applied to the side's opening markers; openings
    ''' with no matching setting are dropped.
    ''' </summary>
    Public Function GetOpgDimBlocksByGroup(orient As AutoDimOrientation) As List(Of BlockReferenceGroup)

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GetOpgDimBlocksByGroup)} START")

        Dim OpgsBlockRefs As New List(Of BlockReference)

        OpgsBlockRefs = GetOpgDimBlocks(orient)

        Dim OpgBlockRefsGroups As List(Of BlockReferenceGroup) = New List(Of BlockReferenceGroup)

        For Each bref In OpgsBlockRefs

            ' The opening is matched against the same group list as the walls, so wall and opening
            ' entries can share a key.
            Dim newAutoDimension As GroupAutoDimension = GetAutoDimBlock(bref, ads.ListGroupAutoDimension)
            If newAutoDimension IsNot Nothing Then
                OpgBlockRefsGroups.Add(New BlockReferenceGroup(bref, newAutoDimension.SelGroup, newAutoDimension.SelLevel.Name, newAutoDimension))
            End If

        Next

        _logger.LogInformation($"{NameOf(AutoDim)}.{NameOf(GetOpgDimBlocksByGroup)} END")

        Return OpgBlockRefsGroups

    End Function
End Class
