' Zooms the active drawing to chosen objects, mirrors all of model space by sending a MIRROR
' command, handles anchors and style checks on AEC objects, and tests whether points and entities
' lie inside a polyline. ZoomPolyOpt gathers ids of marked polylines plus one PolyOpt's polyline
' and its condition blocks, then hands them to ZoomObjects, which joins their extents into one
' view. InsidePline sums signed angles from GetAngle, which combines DotProduct,
' CrossProductLength and ATan2. GetAllInsidePline uses InsidePline on each entity's bounding-box
' corners.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Partial Public Module DwgTools

    ''' <summary>
    ''' Builds one id list and zooms to it: every model-space object whose extension dictionary
    ''' holds the poly-option entry, then this PolyOpt's polyline, then the origin and destination
    ''' blocks of each of its conditions.
    ''' </summary>
    Public Sub ZoomPolyOpt(po As PolyOpt)
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        'zoom to the polyline and all the related dont rotate blocks at each end of the polyline
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim idCol As New ObjectIdCollection

        'zoom all the polyopts in the file
        Using lm As Transaction = db.TransactionManager.StartTransaction
            Dim mSpace As BlockTableRecord = lm.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
            ' Keeps only objects that have an extension dictionary, so that opening the dictionary
            ' in the loop below never gets a null id.
            Dim polyList As List(Of ObjectId) = (From id As ObjectId In mSpace Select id).Where(Function(e) Not lm.GetObject(e, OpenMode.ForRead).ExtensionDictionary.IsNull).ToList
            'filter out the polyopts
            For Each polyId As ObjectId In polyList
                Dim ent As DBObject = lm.GetObject(polyId, OpenMode.ForRead)
                Dim edic As DBDictionary = lm.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                Try
                    ' A failed lookup raises an AutoCAD exception. The Catch logs it, so that
                    ' object is left out and the loop goes on with the next id.
                    If Not edic.GetAt(GarbeRenDefaults.PolyOptionLabelDictName).IsNull Then
                        idCol.Add(ent.Id)
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                End Try
            Next
            'add the current polyopt
            idCol.Add(po.Polyline.Id)
            ' Origin and destination are looked up in separate Try blocks. A failure on one is
            ' logged and drops only that block, and the other is still added.
            For Each cn As PolyOptCond In po.Conditions
                Try
                    Dim originBlk As BlockReference = lm.GetObject(GetObjectIdByHandle(cn.OriginHandle, Nothing), OpenMode.ForRead)
                    idCol.Add(originBlk.Id)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                End Try
                Try
                    Dim destBlk As BlockReference = lm.GetObject(GetObjectIdByHandle(cn.DestinationHandle, Nothing), OpenMode.ForRead)
                    idCol.Add(destBlk.Id)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                End Try
            Next

        End Using

        ' The ids are only read here. ZoomObjects opens its own transaction to read their extents.
        ZoomObjects(idCol)
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} END", Nothing)
    End Sub


    ''' <summary>
    ''' do an extents zoom on a the list of object ids
    ''' </summary>
    ''' <param name="idCol"></param>
    Public Sub ZoomObjects(idCol As ObjectIdCollection)
        ' Needs at least one id, since idCol(0) is read without a count check. Each id must open
        ' as an Entity with valid geometric extents.
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        ' A new view record is filled in and set on the editor. It is never added to the view
        ' table.
        Dim view As New ViewTableRecord

        Using lm As Transaction = db.TransactionManager.StartTransaction

            'get total extents
            Dim wcs2dcs As Matrix3d =
                          Matrix3d.PlaneToWorld(view.ViewDirection)
            wcs2dcs = Matrix3d.Displacement(
               view.Target - Point3d.Origin) * wcs2dcs
            wcs2dcs = Matrix3d.Rotation(-view.ViewTwist,
                  view.ViewDirection,
                  view.Target) * wcs2dcs
            ' The matrix is built from the direction, target and twist of the new record itself,
            ' not of the editor's current view. It is then inverted, so it maps world points into
            ' that view's display coordinates.
            wcs2dcs = wcs2dcs.Inverse

            Dim ent As Entity = lm.GetObject(idCol(0), OpenMode.ForRead)
            Dim ext As Extents3d = ent.GeometricExtents

            For i As Integer = 1 To idCol.Count - 1
                ent = lm.GetObject(idCol(i), OpenMode.ForRead)
                Dim entExt As Extents3d = ent.GeometricExtents
                ext.AddExtents(entExt)
            Next
            ' Mapping the combined extents into display coordinates makes the width, height and
            ' centre below match the view plane.
            ext.TransformBy(wcs2dcs)
            'zoom to the polyline
            view.Width = (ext.MaxPoint.X - ext.MinPoint.X) * 1.5
            view.Height = (ext.MaxPoint.Y - ext.MinPoint.Y) * 1.5
            view.CenterPoint = New Point2d((ext.MaxPoint.X + ext.MinPoint.X) / 2.0, (ext.MaxPoint.Y + ext.MinPoint.Y) / 2.0)
        End Using
        ed.SetCurrentView(view)
        ed.Regen()
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} END", Nothing)
    End Sub

    ''' <summary>
    ''' mirrors every entity in the modelspace except for entities that are inside dont mirror polylines
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="IgnoreRotate"></param>
    Public Sub MirrorAll(path As String, Optional IgnoreRotate As Boolean = False)
        ' When IgnoreRotate is False, the mirror axis is chosen by the project's rotated-plan
        ' setting read from path. Each dont-mirror polyline becomes a window-polygon removal in
        ' the selection, and that polyline is erased.
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        'mirrors every entity in the modelspace except for entoties that are inside dont mirror polylines
        Dim proj As ProjectSettings = GarbeRenXml.GetProjectSettings(path)
        Dim rotate As Boolean = False
        If Not IgnoreRotate Then rotate = proj.IsRotatedPlan
        'get the don mirror polys
        Dim dontMirrorPlines As List(Of Polyline) = GetDontMirrorPolylines(Nothing)
        If dontMirrorPlines.Count > 0 Then
            'make a window around the negative polylines
            Dim cmdstr As String = "mirror ALL r "
            For Each pline As Polyline In dontMirrorPlines
                cmdstr &= "wp "
                For i As Integer = 0 To pline.NumberOfVertices - 1
                    ' Coordinates use the invariant culture so the decimal mark is always a point.
                    ' A comma is already used between X and Y.
                    cmdstr &= pline.GetPoint2dAt(i).X.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & pline.GetPoint2dAt(i).Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & " "
                Next
                ' The blank ends the polygon's vertex input. The later leading space in the mirror
                ' string ends the selection.
                cmdstr &= " "
                'erase the dontmirror polyline
                SolveTools.EraseEntity(pline)
            Next
            'mirror it
            If Not rotate Then
                ' The axis from 0,0 to 0,100 is the Y axis, so X coordinates flip. The rotated
                ' case below uses the X axis instead. The final "y" answers MIRROR's erase-source
                ' prompt, so only the mirrored copies remain.
                Application.AcadApplication.ActiveDocument.SendCommand(cmdstr & " 0,0 0,100 y ")
            Else
                Application.AcadApplication.ActiveDocument.SendCommand(cmdstr & " 0,0 100,0 y ")

            End If
        Else
            'mirror it
            If Not rotate Then
                ' The double space ends the selection right after ALL, since no areas are removed.
                Application.AcadApplication.ActiveDocument.SendCommand("mirror ALL  0,0 0,100 y ")
            Else
                Application.AcadApplication.ActiveDocument.SendCommand("mirror ALL  0,0 100,0 y ")
            End If
        End If
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} END", Nothing)
    End Sub
    ''' <summary>
    ''' Returns True when the object's AnchorId differs from a default ObjectId. Only Door, Window,
    ''' WindowAssembly and MultiViewBlockReference are checked. Every other type returns False,
    ''' including types that ReleaseAnchor handles, such as Wall.
    ''' </summary>
    Public Function IsAnchored(ent As Entity) As Boolean
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        'check if the object is anchored
        If TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Door Then
            Dim dr As Autodesk.Aec.Arch.DatabaseServices.Door = ent
            If dr.AnchorId = New ObjectId Then
                Return False
            Else
                Return True
            End If
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Window Then
            Dim win As Autodesk.Aec.Arch.DatabaseServices.Window = ent
            If win.AnchorId = New ObjectId Then
                Return False
            Else
                Return True
            End If
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.WindowAssembly Then
            Dim winAss As Autodesk.Aec.Arch.DatabaseServices.WindowAssembly = ent
            If winAss.AnchorId = New ObjectId Then
                Return False
            Else
                Return True
            End If
        ElseIf TypeOf ent Is Autodesk.Aec.DatabaseServices.MultiViewBlockReference Then
            Dim mvb As Autodesk.Aec.DatabaseServices.MultiViewBlockReference = ent
            If mvb.AnchorId = New ObjectId Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Calls ReleaseAnchor on the same thirteen AEC types that IsStyleEntity accepts. Any other
    ''' entity is left unchanged without error.
    ''' </summary>
    Public Sub ReleaseAnchor(ent As Entity)
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        'check if the object is anchored
        If TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Door Then
            Dim dr As Autodesk.Aec.Arch.DatabaseServices.Door = ent
            dr.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Wall Then
            Dim wl As Autodesk.Aec.Arch.DatabaseServices.Wall = ent
            wl.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Window Then
            Dim win As Autodesk.Aec.Arch.DatabaseServices.Window = ent
            win.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.WindowAssembly Then
            Dim winAss As Autodesk.Aec.Arch.DatabaseServices.WindowAssembly = ent
            winAss.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.Structural.DatabaseServices.Member Then
            Dim sm As Autodesk.Aec.Structural.DatabaseServices.Member = ent
            sm.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Slab Then
            Dim sb As Autodesk.Aec.Arch.DatabaseServices.Slab = ent
            sb.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.RoofSlab Then
            Dim rs As Autodesk.Aec.Arch.DatabaseServices.RoofSlab = ent
            rs.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.DatabaseServices.MultiViewBlockReference Then
            Dim mvb As Autodesk.Aec.DatabaseServices.MultiViewBlockReference = ent
            mvb.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Stair Then
            Dim stair As Autodesk.Aec.Arch.DatabaseServices.Stair = ent
            stair.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Railing Then
            Dim railing As Autodesk.Aec.Arch.DatabaseServices.Railing = ent
            railing.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.DatabaseServices.Section2d Then
            Dim sect As Autodesk.Aec.DatabaseServices.Section2d = ent
            sect.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Space Then
            Dim sp As Autodesk.Aec.Arch.DatabaseServices.Space = ent
            sp.ReleaseAnchor()
        ElseIf TypeOf ent Is Autodesk.Aec.DatabaseServices.MassElement Then
            Dim me2 As Autodesk.Aec.DatabaseServices.MassElement = ent
            me2.ReleaseAnchor()
        End If

        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} END", Nothing)
    End Sub

    ''' <summary>
    ''' must list what entities we are going to change the style on
    ''' </summary>
    ''' <param name="ent"></param>
    ''' <returns></returns>
    Public Function IsStyleEntity(ent As Entity) As Boolean
        ' The type list matches ReleaseAnchor's list one for one, so a type added to one list
        ' likely belongs in the other.
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        'must list what entities we are going to change the style on
        If TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Door _
        OrElse TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Wall _
        OrElse TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Window _
        OrElse TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.WindowAssembly _
        OrElse TypeOf ent Is Autodesk.Aec.Structural.DatabaseServices.Member _
        OrElse TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Slab _
        OrElse TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.RoofSlab _
        OrElse TypeOf ent Is Autodesk.Aec.DatabaseServices.MultiViewBlockReference _
        OrElse TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Stair _
        OrElse TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Railing _
        OrElse TypeOf ent Is Autodesk.Aec.DatabaseServices.Section2d _
        OrElse TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Space _
        OrElse TypeOf ent Is Autodesk.Aec.DatabaseServices.MassElement Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Winding-angle test. For each edge, including the closing edge from the last vertex back to
    ''' vertex 0, it adds the signed angle the edge subtends at chkPoint. Inside, the sum is about
    ''' ±2π; outside, it is about 0. Only vertex positions are used, so bulged segments count as
    ''' straight chords.
    ''' </summary>
    Public Function InsidePline(chkPoint As Point2d, pl As Polyline) As Boolean
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        Dim Angle As Single = 0.0
        'For each vertice build a triangle to chkPoint and get the angle
        For i As Integer = 0 To pl.NumberOfVertices - 1

            Dim pt1 As Point2d
            Dim pt2 As Point2d
            If i = pl.NumberOfVertices - 1 Then
                pt1 = pl.GetPoint2dAt(i)
                pt2 = pl.GetPoint2dAt(0)
            Else
                pt1 = pl.GetPoint2dAt(i)
                pt2 = pl.GetPoint2dAt(i + 1)
            End If

            ' Example: for the unit square (0,0),(1,0),(1,1),(0,1) and chkPoint (0.5,0.5), each
            ' edge gives +π/2, so the sum is 2π and the result is True.
            Dim ang As Single = GetAngle(pt1.X, pt1.Y, chkPoint.X, chkPoint.Y, pt2.X, pt2.Y)
            Angle += ang
        Next
        Dim bResult As Boolean = False
        Dim tol As Single = 0.1
        ' The Abs on the lower bound lets a clockwise sum near -2π pass as well. Single precision
        ' is the reason for the 0.1 tolerance.
        If Math.Abs(Angle) > (2 * Math.PI - tol) AndAlso Angle < (2 * Math.PI + tol) Then
            bResult = True
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Returns entities in btr, which defaults to model space of db (or of the working database),
    ''' whose bounding-box minimum and maximum corners both lie inside pl. pl must belong to the
    ''' same database for the self-skip to work.
    ''' </summary>
    Public Function GetAllInsidePline(pl As Polyline, Optional btr As BlockTableRecord = Nothing, Optional db As Database = Nothing) As List(Of Entity)
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        Dim entList As New List(Of Entity)
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase
        Using lm As Transaction = db.TransactionManager.StartTransaction
            If btr Is Nothing Then btr = TryCast(lm.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead), BlockTableRecord)
            ' Returning here leaves the Using block, which disposes the transaction without
            ' Commit. Only reads have happened, so nothing is lost.
            If btr Is Nothing Then Return entList
            'get the bounds of the polyline
            Dim plExt As Extents3d = pl.GeometricExtents
            For Each entid As ObjectId In btr
                'do not compare the polyline to itself
                If pl.ObjectId = entid Then Continue For
                Dim ent As Entity = TryCast(lm.GetObject(entid, OpenMode.ForRead), Entity)
                If ent Is Nothing OrElse ent.IsErased Then Continue For
                Try
                    ' Entities without bounds are skipped rather than counted as inside.
                    If Not ent.Bounds.HasValue Then Continue For
                    Dim extents As Extents3d = ent.Bounds.Value

                    'look for the ent that corresponds to the same point
                    If plExt.MaxPoint.X < extents.MinPoint.X OrElse plExt.MinPoint.X > extents.MaxPoint.X Then Continue For
                    If plExt.MaxPoint.Y < extents.MinPoint.Y OrElse plExt.MinPoint.Y > extents.MaxPoint.Y Then Continue For
                    'both the min and max point of the bounds of the entity must be inside the poly
                    Dim minPt As New Point2d(extents.MinPoint.X, extents.MinPoint.Y)
                    Dim maxPt As New Point2d(extents.MaxPoint.X, extents.MaxPoint.Y)
                    ' Only two diagonal corners of the box are tested. The other two corners are
                    ' not checked.
                    If InsidePline(minPt, pl) AndAlso InsidePline(maxPt, pl) Then
                        entList.Add(ent)
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' Degenerate geometry is skipped without logging. Other AutoCAD errors are
                    ' logged, and that entity is left out.
                    If ex.ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus.DegenerateGeometry Then
                        'DoNothing
                    Else
                        _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                    End If
                End Try
            Next
            lm.Commit()
        End Using
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} END", Nothing)
        Return entList
    End Function

    ''' <summary>
    ''' Returns BA·BC with B as the vertex. A positive value means the angle at B is acute, a
    ''' negative one obtuse. GetAngle uses it as the cosine-side input.
    ''' </summary>
    Private Function DotProduct(Ax As Single, Ay As Single, Bx As Single, By As Single, Cx As Single, Cy As Single) As Single
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        'get the vectors BA and BC
        Dim BAx As Single = Ax - Bx
        Dim BAy As Single = Ay - By
        Dim BCx As Single = Cx - Bx
        Dim BCy As Single = Cy - By
        DotProduct = BAx * BCx + BAy * BCy
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} END", Nothing)
    End Function

    ''' <summary>
    ''' Returns the Z component of BA×BC. It is positive when C lies counterclockwise from A as seen
    ''' from B. For example, A=(1,0), B=(0,0), C=(0,1) gives 1.
    ''' </summary>
    Public Function CrossProductLength(Ax As Single, Ay As Single, Bx As Single, By As Single, Cx As Single, Cy As Single) As Single
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        'get the vectors BA and BC
        Dim BAx As Single = Ax - Bx
        Dim BAy As Single = Ay - By
        Dim BCx As Single = Cx - Bx
        Dim BCy As Single = Cy - By
        CrossProductLength = BAx * BCy - BAy * BCx
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} END", Nothing)
    End Function

    ''' <summary>
    ''' A hand-built two-argument arctangent that returns a value in (-π, π]. Example: opp=1, adj=-1
    ''' gives |atan(-1)|=π/4, then π−π/4=3π/4, and the sign stays positive.
    ''' </summary>
    Public Function ATan2(opp As Single, adj As Single) As Single
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        Dim angle As Single
        'get the basic angle
        If Math.Abs(adj) < 0.0001 Then
            angle = Math.PI / 2
        Else
            angle = Math.Abs(Math.Atan(opp / adj))
        End If
        'see if we are in quadrant 2 or 3
        If adj < 0 Then angle = Math.PI - angle
        'see if we are in quadrant 3 or 4
        If opp < 0 Then angle = -angle
        ATan2 = angle
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} END", Nothing)
    End Function

    ''' <summary>
    ''' Signed angle at B from BA to BC. The cross product gives the sine side and the dot product
    ''' the cosine side. For A=(1,0), B=(0,0), C=(0,1): dot 0 and cross 1 give π/2.
    ''' </summary>
    Public Function GetAngle(Ax As Single, Ay As Single, Bx As Single, By As Single, Cx As Single, Cy As Single) As Single
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} START", Nothing)
        'get the dot product and cross product of the angle ABC
        Dim dotProd As Single = DotProduct(Ax, Ay, Bx, By, Cx, Cy)
        Dim crossProd As Single = CrossProductLength(Ax, Ay, Bx, By, Cx, Cy)
        GetAngle = ATan2(crossProd, dotProd)
        _logger.LogInformation($"{GetType(DwgTools).Name}.{System.Reflection.MethodBase.GetCurrentMethod.Name} END", Nothing)
    End Function

End Module
