' Helpers on the active AutoCAD drawing: set the visual style and a standard view direction,
' switch the current layer, make sure a document is open, count tiled viewports and test whether a
' drawing file can be opened exclusively. They also manage marker lines: CreateRoofLines draws an
' Xline where each pair of roof slab planes meets and tags it with an empty dictionary under a
' fixed name in its extension dictionary. GetRoofLines and GetEntities find entities by that kind
' of tag, and DeleteRoofLines and DeleteEntities erase the returned list. Each routine opens and
' ends its own transaction, so results handed between them are used only by ObjectId. Every
' routine logs START and END, and most log failures instead of throwing.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Logging

Partial Public Module DwgTools


#Region "Graphics"

    ''' <summary>
    ''' Sets visual style in viewport
    ''' </summary>
    ''' <param name="visualStyleName"></param>
    Public Sub SetVisualStyle(ByVal visualStyleName As String)

        ' Failures are caught and only logged, so the caller gets no signal. This includes a style
        ' name missing from the visual style dictionary, because GetAt throws.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetVisualStyle)} START")

        '' Get the current document and database, and start a transaction
        Dim acDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acEd As Editor = acDoc.Editor

        Try

            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()

                '' Open the Viewport table for read
                Dim acVportTbl As ViewportTable
                acVportTbl = TryCast(acTrans.GetObject(acCurDb.ViewportTableId, OpenMode.ForRead), ViewportTable)

                '' Open the active viewport
                Dim acVportTblRec As ViewportTableRecord
                ' The record named "*Active" is the active tiled viewport. It is opened for write
                ' because its VisualStyleId is changed below.
                acVportTblRec = TryCast(acTrans.GetObject(acVportTbl("*Active"), OpenMode.ForWrite), ViewportTableRecord)

                '' Open the visual style dictionary
                Dim acVisStyleDict As DBDictionary
                acVisStyleDict = TryCast(acTrans.GetObject(acCurDb.VisualStyleDictionaryId, OpenMode.ForRead), DBDictionary)

                '' Set visual style in active viewport and show in modeler
                acVportTblRec.VisualStyleId = acVisStyleDict.GetAt(visualStyleName)

                acTrans.Commit()
            End Using

            ' Runs after the commit so the editor reloads the committed viewport record into the
            ' displayed tiled viewports. Without it the new style would not appear on screen.
            acEd.UpdateTiledViewportsFromDatabase()

        Catch ex As Exception

            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")

        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetVisualStyle)} END")

    End Sub

    ''' <summary>
    ''' Sets view in viewport
    ''' </summary>
    ''' <param name="vDir"></param>
    Public Sub SetView(ByVal vDir As ViewDirection)

        ' Works in two stages. First it picks a view direction from the enum. Then it zooms to the
        ' drawing extents as seen along that direction. If there are no valid extents, the view is
        ' left unchanged.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetView)} START")

        ''Set Default values
        ''Get the current document and database, and start a transaction
        Dim acDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acEd As Editor = acDoc.Editor

        '' View related variables
        Dim acUCSDir As New Vector3d
        Dim acWorldDir As New Vector3d
        ' Each vector points from the target toward the eye, so Front looks from -Y and SeIso from
        ' (1,-1,1). All ten enum members are handled, and the UCS and world vectors are always
        ' equal.
        Select Case vDir
            Case ViewDirection.Top
                acUCSDir = Vector3d.ZAxis
                acWorldDir = Vector3d.ZAxis
            Case ViewDirection.Bottom
                acUCSDir = Vector3d.ZAxis.Negate()
                acWorldDir = Vector3d.ZAxis.Negate()
            Case ViewDirection.Front
                acUCSDir = Vector3d.YAxis.Negate()
                acWorldDir = Vector3d.YAxis.Negate()
            Case ViewDirection.Back
                acUCSDir = Vector3d.YAxis
                acWorldDir = Vector3d.YAxis
            Case ViewDirection.Left
                acUCSDir = Vector3d.XAxis.Negate()
                acWorldDir = Vector3d.XAxis.Negate()
            Case ViewDirection.Right
                acUCSDir = Vector3d.XAxis
                acWorldDir = Vector3d.XAxis
            Case ViewDirection.SeIso
                acUCSDir = New Vector3d(1, -1, 1)
                acWorldDir = New Vector3d(1, -1, 1)
            Case ViewDirection.SwIso
                acUCSDir = New Vector3d(-1, -1, 1)
                acWorldDir = New Vector3d(-1, -1, 1)
            Case ViewDirection.NeIso
                acUCSDir = New Vector3d(1, 1, 1)
                acWorldDir = New Vector3d(1, 1, 1)
            Case ViewDirection.NwIso
                acUCSDir = New Vector3d(-1, 1, 1)
                acWorldDir = New Vector3d(-1, 1, 1)
        End Select

        ' Recomputes the database extents from the current geometry so that stale header values do
        ' not drive the zoom.
        acCurDb.UpdateExt(True)
        Dim acExtents3d As New Extents3d()
        Try
            ' Stays False when the extents are empty. An empty drawing has minimum coordinates
            ' above the maximum, so no branch accepts it and the view is not touched.
            Dim hasextents As Boolean = False
            ' TileMode True means the Model tab is current, so model extents are used. Only X and
            ' Y are compared, so a flat drawing with zero Z depth still qualifies.
            If acCurDb.TileMode = True Then
                If acCurDb.Extmin.X < acCurDb.Extmax.X AndAlso acCurDb.Extmin.Y < acCurDb.Extmax.Y Then
                    acExtents3d = New Extents3d(acCurDb.Extmin, acCurDb.Extmax)
                    hasextents = True
                End If
            Else
                ' In a layout, CVPORT 1 means paper space itself is active, so the paper extents
                ' Pextmin and Pextmax are used. Any other value means a model viewport inside the
                ' layout is active, so model extents are used.
                If Core.Application.GetSystemVariable("CVPORT") = 1 Then
                    If acCurDb.Pextmin.X < acCurDb.Pextmax.X AndAlso acCurDb.Pextmin.Y < acCurDb.Pextmax.Y Then
                        acExtents3d = New Extents3d(acCurDb.Pextmin, acCurDb.Pextmax)
                        hasextents = True
                    End If
                Else
                    If acCurDb.Extmin.X < acCurDb.Extmax.X AndAlso acCurDb.Extmin.Y < acCurDb.Extmax.Y Then
                        acExtents3d = New Extents3d(acCurDb.Extmin, acCurDb.Extmax)
                        hasextents = True
                    End If
                End If
            End If

            If hasextents = True Then
                Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
                    '' Get the current view
                    Using view As ViewTableRecord = acEd.GetCurrentView()

                        ' Builds a matrix from the view plane to world. The plane has the new
                        ' direction as its normal, is moved to the current target and is rotated
                        ' by minus the current twist about the current view direction. Its inverse
                        ' maps the world extents into that plane, so X and Y become screen width
                        ' and height.
                        Dim acUCS2Wrld As Matrix3d = Matrix3d.PlaneToWorld(acUCSDir)
                        acUCS2Wrld = acUCS2Wrld.PreMultiplyBy(Matrix3d.Displacement(view.Target - Point3d.Origin))
                        acUCS2Wrld = acUCS2Wrld.PreMultiplyBy(Matrix3d.Rotation(-view.ViewTwist, view.ViewDirection, view.Target))

                        Dim acWrld2UCS As Matrix3d
                        acWrld2UCS = acUCS2Wrld.Inverse()
                        ' From here the extents are in view-plane coordinates. Only their X and Y
                        ' spans are used below.
                        acExtents3d.TransformBy(acWrld2UCS)

                        '' Set the direction of the view
                        view.ViewDirection = acWorldDir

                        '' Set the new view height, width and center point.
                        view.Width = (acExtents3d.MaxPoint.X - acExtents3d.MinPoint.X) * 1.25
                        ' The height, like the width, is the span times 1.25, which leaves a
                        ' margin. For transformed extents X 0..100 and Y 0..40, the width becomes
                        ' 125 and the height 50.
                        view.Height = (acExtents3d.MaxPoint.Y - acExtents3d.MinPoint.Y) * 1.25
                        ' The center is the midpoint of the transformed box. In the example above
                        ' it is (50, 20).
                        view.CenterPoint = New Point2d(((acExtents3d.MaxPoint.X + acExtents3d.MinPoint.X) / 2.0), (acExtents3d.MaxPoint.Y + acExtents3d.MinPoint.Y) / 2.0)

                        '' Set the current view
                        acEd.SetCurrentView(view)

                        acTrans.Commit()
                    End Using
                End Using
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught here. Any other exception propagates to
            ' the caller, and the END entry is not logged.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetView)} END")

    End Sub

    ''' <summary>
    ''' Sets active layer.
    ''' </summary>
    ''' <param name="LayerName"></param>
    ''' <returns></returns>
    Public Function SetActiveLayer(ByVal LayerName As String) As Boolean

        ' Returns True only when a layer with exactly this name was found and assigning it as the
        ' current layer did not throw.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetActiveLayer)} START")

        Dim isLayerSet As Boolean = False

        Dim oLayerTable As LayerTable
        Dim oLayerTableRecord As LayerTableRecord
        Dim oLayerTableRecordId As ObjectId = Nothing

        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

            oLayerTable = trans.GetObject(HostApplicationServices.WorkingDatabase.LayerTableId, OpenMode.ForRead)

            ' Every layer record is visited, and the loop does not stop at the first match.
            For Each oLayerTableRecordId In oLayerTable
                oLayerTableRecord = trans.GetObject(oLayerTableRecordId, OpenMode.ForRead)
                If oLayerTableRecord.Name = LayerName Then
                    Try
                        ' If this assignment throws, the error is logged and isLayerSet stays
                        ' False.
                        HostApplicationServices.WorkingDatabase.Clayer = oLayerTableRecordId
                        isLayerSet = True
                    Catch ex As Exception
                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    End Try
                End If
            Next

            trans.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetActiveLayer)} END")

        ' Returns False when no layer name matches.
        Return isLayerSet
    End Function

    ''' <summary>
    ''' Create new drawing, if no drawing is open.
    ''' </summary>
    Public Sub EnsureActiveDocument()

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(EnsureActiveDocument)} START")

        Dim docMgr = Core.Application.DocumentManager
        Dim doc As Document = docMgr.MdiActiveDocument

        ' When no document is active, a new one is added through the document manager and made
        ' active. When a document is already active, nothing changes.
        If doc Is Nothing Then
            doc = docMgr.Add("")
            docMgr.MdiActiveDocument = doc
        End If

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(EnsureActiveDocument)} END")

    End Sub

    ''' <summary>
    ''' Add Extension Dictionary and points to Roof Lines mannually created between section line and the selecte roof
    ''' </summary>
    '''<param name="SelectedRoofs"></param>
    Public Sub CreateRoofLines(ByVal SelectedRoofs As ArrayList)

        ' Pairs every slab with each later slab, so three roofs give the pairs (0,1), (0,2) and
        ' (1,2), which is at most three lines. Items must be RoofSlab objects, and the conversion
        ' happens outside the Try.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(CreateRoofLines)} START")

        For i As Integer = 0 To SelectedRoofs.Count - 1

            Dim ExtensionDict As DBDictionary
            Dim ExtensionDict2 As DBDictionary


            Dim oRoofSlab1 As Autodesk.Aec.Arch.DatabaseServices.RoofSlab
            oRoofSlab1 = SelectedRoofs(i)

            For j As Integer = i + 1 To SelectedRoofs.Count - 1

                Dim oRoofSlab2 As Autodesk.Aec.Arch.DatabaseServices.RoofSlab
                oRoofSlab2 = SelectedRoofs(j)

                ' The same slab listed twice would produce a self-intersection, so that pair is
                ' skipped.
                If (oRoofSlab1.ObjectId = oRoofSlab2.ObjectId) Then
                    Continue For
                End If

                ' Returns Nothing when the two exterior planes are parallel, and then the pair
                ' produces no line.
                Dim NewLine As Line3d = oRoofSlab1.ExteriorPlane.IntersectWith(oRoofSlab2.ExteriorPlane)

                If NewLine Is Nothing Then
                    Continue For
                End If

                Try
                    Dim line3DsectionScheme As Point3d = NewLine.PointOnLine
                    ' The second point lies two units along the intersection direction. It only
                    ' fixes the Xline's direction, because an Xline is infinite.
                    Dim line3DsectionSchemeEnd As New Point3d(line3DsectionScheme.X + NewLine.Direction.X * 2, line3DsectionScheme.Y + NewLine.Direction.Y * 2, line3DsectionScheme.Z + NewLine.Direction.Z * 2)

                    Dim line3DsectionRev As New Xline()
                    line3DsectionRev.BasePoint = line3DsectionScheme
                    line3DsectionRev.SecondPoint = line3DsectionSchemeEnd

                    ' Color index 2 is set, and then both points are flattened to Z = 0, so the
                    ' Xline is the plan projection of the intersection.
                    line3DsectionRev.ColorIndex = 2
                    line3DsectionRev.BasePoint = New Point3d(line3DsectionRev.BasePoint.X, line3DsectionRev.BasePoint.Y, 0)
                    line3DsectionRev.SecondPoint = New Point3d(line3DsectionRev.SecondPoint.X, line3DsectionRev.SecondPoint.Y, 0)

                    Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    ' The line is appended to whichever space is current. GetRoofLines scans only
                    ' model space, so lines created while a layout is current are not found there.
                    Dim bt As BlockTableRecord = trans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, OpenMode.ForWrite)
                    bt.AppendEntity(line3DsectionRev)
                    trans.AddNewlyCreatedDBObject(line3DsectionRev, True)

                    ' This runs after AppendEntity and AddNewlyCreatedDBObject because an
                    ' extension dictionary can only be created on an entity that is already in the
                    ' database.
                    line3DsectionRev.CreateExtensionDictionary()
                    ExtensionDict = trans.GetObject(line3DsectionRev.ExtensionDictionary, OpenMode.ForWrite)

                    Dim RoofTile As New DBDictionary
                    ' The empty dictionary stored under RoofLineDictName is the marker that
                    ' GetRoofLines tests for. It carries no data of its own.
                    ExtensionDict.SetAt(GarbeRenDefaults.RoofLineDictName, RoofTile)
                    trans.AddNewlyCreatedDBObject(RoofTile, True)

                    trans.Commit()
                    End Using

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' A failure for one pair is logged and the loop continues. Because the
                    ' transaction was not committed, that pair's Xline is rolled back.
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try

            Next
        Next

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(CreateRoofLines)} END")

    End Sub

    ''' <summary>
    ''' Get lines marking roof's start and end, created by CreateRoofLines 
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRoofLines() As List(Of Entity)

        ' Scans model space only and returns entities that have an extension dictionary containing
        ' the RoofLineDictName entry.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetRoofLines)} START")

        Dim RoofLines As New List(Of Entity)

        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim blkRec As BlockTableRecord = trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
            For Each oId As ObjectId In blkRec

                Dim oEnt As Entity = trans.GetObject(oId, OpenMode.ForRead)

                ' Erased entities are skipped. Entities without an extension dictionary cannot
                ' carry the marker.
                If oEnt.IsErased Then
                    Continue For
                End If

                If oEnt.ExtensionDictionary.IsNull Then
                    Continue For
                End If

                Dim xDict As DBDictionary = trans.GetObject(oEnt.ExtensionDictionary, OpenMode.ForRead)
                If xDict.Contains(GarbeRenDefaults.RoofLineDictName) Then
                    RoofLines.Add(oEnt)
                End If
            Next
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetRoofLines)} END")

        ' The entities were opened in a transaction that has now ended. DeleteRoofLines uses only
        ' their ObjectId and reopens them.
        Return RoofLines
    End Function

    ''' <summary>
    ''' Delete Enities (Lines) generated by CreateRoofLines
    ''' </summary>
    '''<param name="RoofLines">List of Roof Lines to delete</param>
    Public Sub DeleteRoofLines(ByVal RoofLines As List(Of Entity))

        ' Each entity is reopened for write by ObjectId in a new transaction and erased. The
        ' erases take effect only on commit, so an exception part way through leaves every entity
        ' in place.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteRoofLines)} START")

        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim blkRec As BlockTableRecord = trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
            For Each oEnt As Entity In RoofLines
                Dim oEntW As Entity = trans.GetObject(oEnt.ObjectId, OpenMode.ForWrite)
                oEntW.Erase()
            Next
            trans.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteRoofLines)} END")

    End Sub

    ''' <summary>
    ''' Get entities in model space whose extension dictionary contains the given entry
    ''' </summary>
    ''' <param name="DictName"></param>
    ''' <returns></returns>
    Public Function GetEntities(ByVal DictName As String) As List(Of Entity)

        ' A generalized form of GetRoofLines in which the dictionary entry name is supplied.
        ' Passing RoofLineDictName returns the same entities.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetEntities)} START")

        Dim oEntities As New List(Of Entity)

        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim blkRec As BlockTableRecord = trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
            For Each oId As ObjectId In blkRec

                Dim oEnt As Entity = trans.GetObject(oId, OpenMode.ForRead)

                If oEnt.IsErased Then
                    Continue For
                End If

                If oEnt.ExtensionDictionary.IsNull Then
                    Continue For
                End If

                Dim xDict As DBDictionary = trans.GetObject(oEnt.ExtensionDictionary, OpenMode.ForRead)
                If xDict.Contains(DictName) Then
                    oEntities.Add(oEnt)
                End If
            Next
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetEntities)} END")

        Return oEntities
    End Function

    ''' <summary>
    ''' Delete the given entities
    ''' </summary>
    '''<param name="Entities">List of entities to delete</param>
    Public Sub DeleteEntities(ByVal Entities As List(Of Entity))

        ' Same erase-by-ObjectId pattern as DeleteRoofLines, applied to any entity list. Either
        ' all entities are erased on commit or none are.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteEntities)} START")

        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim blkRec As BlockTableRecord = trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
            For Each oEnt As Entity In Entities
                Dim oEntW As Entity = trans.GetObject(oEnt.ObjectId, OpenMode.ForWrite)
                oEntW.Erase()
            Next
            trans.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteEntities)} END")

    End Sub

    ''' <summary>
    ''' Get Number of Viewports in the current Model Tab
    ''' </summary>
    ''' <returns></returns>
    Public Function GetNumberOfCurViewports() As Integer

        ' Counts the viewport records named "*Active", one for each tiled viewport in the model
        ' tab configuration. A model tab split into three viewports gives 3.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetNumberOfCurViewports)} START")

        Dim Count As Integer = 0
        Dim acDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acEd As Editor = acDoc.Editor

        Dim acViewportTable As ViewportTable
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            acViewportTable = TryCast(acTrans.GetObject(acCurDb.ViewportTableId, OpenMode.ForRead), ViewportTable)
            For Each acObjId As ObjectId In acViewportTable
                Dim acViewportTableRecord As ViewportTableRecord
                acViewportTableRecord = CType(acTrans.GetObject(acObjId, OpenMode.ForRead), ViewportTableRecord)
                If acViewportTableRecord.Name = "*Active" Then
                    Count = Count + 1
                End If
            Next
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetNumberOfCurViewports)} END")

        Return Count
    End Function

    '''<summary>
    ''' This routine takes in a FileInfo object and returns false if the file can be opened
    ''' with write permissions and read access and exists and no IO 
    ''' errors occur (such as being in use by another process).  Success
    ''' means that the file exists, it is not read only, and it can be opened 
    ''' with read and write permissions and the file stream is closed immediately 
    ''' before returning.
    ''' </summary>
    ''' <param name="fi">File info object</param>
    ''' <returns>False on success</returns>
    Public Function IsDrawingLockedOrReadonly(ByVal fi As FileInfo) As Boolean

        ' Tries to open the file for read and write with FileShare.None, which fails if another
        ' process holds it open. IOException, including a missing file, or
        ' UnauthorizedAccessException, such as a read-only file, returns True. Any other exception
        ' is logged and the method returns False.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(IsDrawingLockedOrReadonly)} START")

        'https://stackoverflow.com/questions/876473/is-there-a-way-to-check-if-a-file-is-in-use/3922467#3922467
        
        Dim stream As FileStream = Nothing
        Try
            stream = fi.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            If TypeOf ex Is IOException OrElse
                TypeOf ex Is UnauthorizedAccessException Then
                Return True
            End If
        Finally
            ' The probe stream is closed on every path, so a successful check does not leave the
            ' file locked.
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(IsDrawingLockedOrReadonly)} END")

        '' File is not locked or read only
        Return False

    End Function

    ''' <summary>
    '''  Standard orthographic and isometric view directions
    ''' </summary>
    Enum ViewDirection
        ''' <summary>
        ''' Members are numbered 0 to 9 in declaration order. SetView maps each one to its own view
        ''' direction vector.
        ''' </summary>
        Top
        Bottom
        Left
        Right
        Front
        Back
        NwIso
        SwIso
        NeIso
        SeIso
    End Enum

#End Region


End Module
