' Creates and removes the annotation entities that label option conditions in a drawing. For a
' poly option, each condition gets a curved, splined leader from its origin block reference to its
' destination block reference, plus a rotated MText showing the rule. One title MText listing all
' the rules is placed below the polyline. Every label entity carries an extension-dictionary entry
' under a known key, and the title also stores a hard pointer back to its polyline.
' GetObjectIdOptionLabels finds entities by that key, and DeleteAllOptionLabels gathers the ids
' for every label key (and optionally titles) and erases them in one transaction, restoring the
' working database afterwards.
Imports System.Drawing
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common.GeometryTools
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils
Imports GarbeRen.Common
Imports GarbeRen.Logging
Imports Exception = Autodesk.AutoCAD.Runtime.Exception

Partial Public Module DwgTools

    ''' <summary>
    ''' Needs an open transaction and ms opened for write, since entities are appended to it. Each
    ''' condition is handled inside its own Try, so an AutoCAD runtime error on one condition is
    ''' logged and the loop moves on; other exception types escape the method.
    ''' </summary>
    Public Sub AddSplinePolyOptLabel(ByVal po As PolyOpt, ByVal ms As BlockTableRecord, ByVal tr As Transaction, ByVal LabelLayerId As ObjectId, ByVal TitleLayerId As ObjectId)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddSplinePolyOptLabel)} START", Nothing)
        Dim src As Polyline = po.Polyline

        'CONDITION LABEL INTERIOR OPTION POINTS
        For Each pc As PolyOptCond In po.Conditions
            Try
                ' Handles that no longer resolve skip the condition through NextCond, which sits
                ' after End Try so the loop simply continues.
                If Not GetObjectIdByHandle(pc.OriginHandle, Nothing).IsValid OrElse Not GetObjectIdByHandle(pc.DestinationHandle, Nothing).IsValid Then
                    GoTo NextCond
                End If
                Dim br1 As BlockReference = tr.GetObject(GetObjectIdByHandle(pc.OriginHandle, Nothing), OpenMode.ForRead)
                Dim br2 As BlockReference = tr.GetObject(GetObjectIdByHandle(pc.DestinationHandle, Nothing), OpenMode.ForRead)

                If Not br1.ObjectId.IsValid OrElse Not br2.ObjectId.IsValid Then GoTo NextCond
                Dim BrLoc1 As Point3d = br1.Position
                Dim BrLoc2 As Point3d = br2.Position
                ' Endpoints that coincide in XY would give a zero-length secant and no arc, so the
                ' condition is skipped; Z is ignored since the arc's middle point is built at Z 0.
                If BrLoc1.X = BrLoc2.X AndAlso BrLoc1.Y = BrLoc2.Y Then GoTo NextCond

                ' Get the secant line between a chord and the new center
                Dim CurrentSecantline As New Line(BrLoc1, BrLoc2)


                ' Get the new center for the circular arc
                Dim ArcBending As Boolean = True
                Dim VerticalOpposite As Boolean = False
                Dim HorizontalOpposite As Boolean = False
                Dim VerticalClosest As Boolean = False
                Dim HorizontalClosest As Boolean = False

                ' The edge of the polyline's extents that BrLoc1 is nearer to sets the flags.
                ' Nearer the top (MaxY) sets VerticalOpposite, otherwise VerticalClosest. Nearer
                ' the right (MaxX) sets HorizontalClosest, otherwise HorizontalOpposite.
                If po.Polyline.GeometricExtents.MaxPoint.Y - BrLoc1.Y < BrLoc1.Y - po.Polyline.GeometricExtents.MinPoint.Y Then
                    VerticalOpposite = True
                Else
                    VerticalClosest = True
                End If

                If po.Polyline.GeometricExtents.MaxPoint.X - BrLoc1.X < BrLoc1.X - po.Polyline.GeometricExtents.MinPoint.X Then
                    HorizontalClosest = True
                Else
                    HorizontalOpposite = True
                End If

                ' Line.Angle is in radians from 0 to 2π, so the degree value falls in [0, 360).
                ' The four branches split it into quarters around 90, 180, 270 and 0, and in each
                ' quarter one flag reverses the bend.
                Dim currentAngle As Double = CurrentSecantline.Angle * 180 / Math.PI
                If (currentAngle > 45 AndAlso currentAngle < 135) Then
                    If HorizontalClosest Then ArcBending = False
                ElseIf (currentAngle >= 135 AndAlso currentAngle <= 225) Then
                    If VerticalOpposite Then ArcBending = False
                ElseIf (currentAngle > 225 AndAlso currentAngle < 315) Then
                    If HorizontalOpposite Then ArcBending = False
                Else
                    If VerticalClosest Then ArcBending = False
                End If

                ' Get the point to which the rotation will be applied,
                ' perpendicular to the current secant line
                currentAngle = currentAngle + 90 ' rotated 90 degrees
                ' The arc's third point sits a quarter of the chord length off the chord's
                ' midpoint, perpendicular to it. Example: BrLoc1 (0,0) and BrLoc2 (0,40) give
                ' angle 90, perpendicular 180, offset (-10,0) and point (-10,20); when ArcBending
                ' is False the sign flips to (10,20).
                Dim secantLineLength As Double = CurrentSecantline.Length / 4
                Dim sinYValue As Double = secantLineLength * Math.Sin(currentAngle * Math.PI / 180)
                Dim sinXValue As Double = secantLineLength * Math.Cos(currentAngle * Math.PI / 180)
                Dim midPointX As Double = (BrLoc1.X + BrLoc2.X) / 2
                Dim midPointY As Double = (BrLoc1.Y + BrLoc2.Y) / 2

                If Not ArcBending Then
                    sinYValue = -sinYValue
                    sinXValue = -sinXValue
                End If

                ' This is the arc's middle point, not its center; the three-point CircularArc3d
                ' constructor derives the real center and radius from it.
                Dim newCenter As New Point3d(midPointX + sinXValue, midPointY + sinYValue, 0)

                ' Get the start and end angle for the arc
                Dim newArc3d As New CircularArc3d(BrLoc1, newCenter, BrLoc2)
                Dim startVector As Line = New Line(newArc3d.Center, BrLoc1)
                Dim endVector As Line = New Line(newArc3d.Center, BrLoc2)
                Dim startAngleD As Double = startVector.Angle * 180 / Math.PI
                Dim endAngleD As Double = endVector.Angle * 180 / Math.PI

                Dim startAngleR As Double
                Dim endAngleR As Double

                ' Get the direction to draw the circular arc
                Dim Dir As Double = endAngleD - startAngleD
                If Dir > 0 Then ' positive so no change
                    If Dir < 180 Then
                        startAngleR = startVector.Angle
                        endAngleR = endVector.Angle
                    Else
                        startAngleR = endVector.Angle
                        endAngleR = startVector.Angle
                    End If
                ElseIf Dir < 0 Then ' negative
                    If Math.Abs(Dir) > 180 Then
                        startAngleR = startVector.Angle
                        endAngleR = endVector.Angle
                    Else
                        startAngleR = endVector.Angle
                        endAngleR = startVector.Angle
                    End If
                End If

                ' Create the leader
                Dim ldrChord As New Line(BrLoc1, newCenter)
                ' This Arc is never added to the database; it only supplies the length used to
                ' size the text and is disposed at the end.
                Dim NewArc As New Arc(newArc3d.Center, newArc3d.Radius, startAngleR, endAngleR)
                Dim ldr As New Leader
                ' The leader passes through the same three points as the arc and, being splined,
                ' curves through them; an AutoCAD leader draws its arrowhead at its first vertex,
                ' here the destination block.
                ldr.AppendVertex(BrLoc2)
                ldr.AppendVertex(newCenter)
                ldr.AppendVertex(BrLoc1)
                ldr.HasArrowHead = True
                ldr.IsSplined = True
                ms.AppendEntity(ldr)
                tr.AddNewlyCreatedDBObject(ldr, True)
                ' The empty sub-dictionary under PolyOptionLabelDictName is the marker
                ' GetObjectIdOptionLabels searches for, so DeleteAllOptionLabels can later find
                ' and erase this leader.
                ldr.CreateExtensionDictionary()
                Dim ldrExtnsnDict As DBDictionary = tr.GetObject(ldr.ExtensionDictionary, OpenMode.ForWrite)
                Dim ldrSubDict As New DBDictionary
                ldrExtnsnDict.SetAt(GarbeRenDefaults.PolyOptionLabelDictName, ldrSubDict)
                tr.AddNewlyCreatedDBObject(ldrSubDict, True)

                ' Create the mtext
                Dim str As String = pc.Rule
                Dim mt As New MText
                mt.LayerId = LabelLayerId
                mt.TextStyleId = GetTextStyleId("Standard", Nothing)
                Dim midP As New Point3d((ldrChord.StartPoint.X + ldrChord.EndPoint.X) / 2, (ldrChord.StartPoint.Y + ldrChord.EndPoint.Y) / 2, 0)
                mt.Location = newCenter
                If po.Stretch = False Then
                    ' The MText inline codes \C0 and \C3 set the color of each braced run; the
                    ' first words depend on whether the option stretches or moves.
                    mt.Contents = "{\C0;Move If} {\C3;" & pc.Rule & "}"
                Else
                    mt.Contents = "{\C0;Stretch If} {\C3;" & pc.Rule & "}"
                End If
                mt.Color = GarbeRenDefaults.OptionTitleLayerColor
                mt.Annotative = AnnotativeStates.True
                mt.Attachment = AttachmentPoint.MiddleCenter
                ' Text height is 5% of the arc length, capped at 8 inches in drawing units: an arc
                ' 100 units long gives 5 unless the cap is smaller.
                Dim setHeight As Double = NewArc.Length * 0.05
                If setHeight > FromInchesToDrawingUnitsValue(8) Then setHeight = FromInchesToDrawingUnitsValue(8)
                mt.TextHeight = setHeight
                mt.BackgroundFill = True
                mt.UseBackgroundColor = True
                Dim angleText As Double = ldrChord.Angle
                ' Rotation follows the chord from BrLoc1 to the arc's middle point, rounded to
                ' whole degrees. Angles in (90, 270] are turned 180 so the text does not read
                ' upside down; for example, 120 becomes 300.
                Dim angleTextDeg As Integer = CInt(ldrChord.Angle * 180 / Math.PI)
                If angleTextDeg > 90 AndAlso angleTextDeg <= 270 Then
                    angleTextDeg += 180
                End If
                angleText = angleTextDeg * Math.PI / 180
                mt.Rotation = angleText
                ms.AppendEntity(mt)
                tr.AddNewlyCreatedDBObject(mt, True)
                ' The MText gets the same marker dictionary as the leader, so both are found and
                ' deleted together.
                mt.CreateExtensionDictionary()
                ldrExtnsnDict = tr.GetObject(mt.ExtensionDictionary, OpenMode.ForWrite)
                ldrSubDict = New DBDictionary
                ldrExtnsnDict.SetAt(GarbeRenDefaults.PolyOptionLabelDictName, ldrSubDict)
                tr.AddNewlyCreatedDBObject(ldrSubDict, True)
                ' These temporary entities were never added to the database, so they are disposed
                ' here rather than by the transaction.
                CurrentSecantline.Dispose()
                startVector.Dispose()
                endVector.Dispose()
                ldrChord.Dispose()
                NewArc.Dispose()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            End Try
NextCond:
        Next
        'TITLE
        Dim cts As String = ""
        ' The title lists every condition's rule, one per line, including conditions skipped
        ' above.
        For Each pc As PolyOptCond In po.Conditions
            If Not String.IsNullOrEmpty(cts) Then cts += vbNewLine
            cts += pc.Rule
        Next
        Dim cpt As New MText
        cpt.LayerId = TitleLayerId
        ' Title height is 5% of the polyline's width, capped at 12 inches. The top-left anchor is
        ' offset one text height right of and below the extents' lower-left corner, so the title
        ' hangs under the polyline.
        cpt.TextHeight = (src.GeometricExtents.MaxPoint.X - src.GeometricExtents.MinPoint.X) * 0.05
        If cpt.TextHeight > FromInchesToDrawingUnitsValue(12) Then cpt.TextHeight = FromInchesToDrawingUnitsValue(12)
        cpt.Location = New Point3d(src.GeometricExtents.MinPoint.X + cpt.TextHeight, src.GeometricExtents.MinPoint.Y - cpt.TextHeight, 0)
        cpt.Contents = cts
        cpt.Annotative = AnnotativeStates.True
        cpt.Attachment = AttachmentPoint.TopLeft
        ms.AppendEntity(cpt)
        tr.AddNewlyCreatedDBObject(cpt, True)
        cpt.CreateExtensionDictionary()
        Dim ep As DBDictionary = tr.GetObject(cpt.ExtensionDictionary, OpenMode.ForWrite)
        Dim cptDict As New DBDictionary()
        ' TreatElementsAsHard makes the dictionary hard-own its entries. Its Xrecord, stored under
        ' the same key as the dictionary itself, holds a hard pointer to the source polyline so
        ' the title stays linked to it.
        cptDict.TreatElementsAsHard = True
        ep.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, cptDict)
        tr.AddNewlyCreatedDBObject(cptDict, True)
        Dim tmpDict As DBDictionary = tr.GetObject(cptDict.ObjectId, OpenMode.ForWrite)
        Dim xr As New Xrecord
        Dim rb As New ResultBuffer(New TypedValue(CInt(DxfCode.HardPointerId), src.ObjectId))
        xr.Data = rb
        cptDict.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, xr)
        tr.AddNewlyCreatedDBObject(xr, True)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddSplinePolyOptLabel)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Runs the five label builders in a fixed order, passing the same ids, flag and database to
    ''' each.
    ''' </summary>
    Public Sub AddAllOptionLabels(ByVal ObjIds As List(Of ObjectId), Optional ByVal ErrorsOnly As Boolean = False, Optional ByVal db As Database = Nothing)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllOptionLabels)} START", Nothing)
        AddAllObjectOptLabels(ObjIds, ErrorsOnly, db)
        AddAllLocationOptLabels(ObjIds, ErrorsOnly, db)
        AddAllPropertyOptLabels(ObjIds, ErrorsOnly, db)
        AddAllTextOptLabels(ObjIds, ErrorsOnly, db)
        AddAllPolyOptLabels(ObjIds, ErrorsOnly, db)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllOptionLabels)} END", Nothing)
    End Sub

    Public Sub DeleteAllOptionLabels(Optional ByVal btr As BlockTableRecord = Nothing, Optional ByVal DelTitles As Boolean = True, Optional ByVal db As Database = Nothing)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteAllOptionLabels)} START", Nothing)
        Dim labelIds As New List(Of ObjectId)
        Dim prevDb As Database = Nothing
        Try
            ' Each GetObjectIdOptionLabels call switches the working database and opens its own
            ' transaction; the erase below uses a separate one. Titles are gathered only when
            ' DelTitles is True.
            Dim dictNames As String() = {GarbeRenDefaults.ObjectOptionLabelDictName, GarbeRenDefaults.LocationOptionLabelDictName, GarbeRenDefaults.PropertyOptionLabelDictName, GarbeRenDefaults.TextOptionLabelDictName, GarbeRenDefaults.PolyOptionLabelDictName}
            labelIds.AddRange(dictNames.SelectMany(Function(dictName) GetObjectIdOptionLabels(dictName, btr, db)))
            If DelTitles Then labelIds.AddRange(GetObjectIdOptionLabels(GarbeRenDefaults.PolyOptionTitleDictName, btr, db))
            ' The previous working database is kept so Finally can restore it even if erasing
            ' fails.
            prevDb = SetWorkingDatabase(db)
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                For Each labelId As ObjectId In labelIds
                    ' Labels are opened for write, so their layers must not be locked. An
                    ' exception here skips Commit, and disposing the uncommitted transaction rolls
                    ' back every erase made so far.
                    Dim ent As Entity = tr.GetObject(labelId, OpenMode.ForWrite, False, False)
                    ent.Erase()
                Next
                tr.Commit()
            End Using
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        Finally
            prevDb = SetWorkingDatabase(prevDb)
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteAllOptionLabels)} END", Nothing)
    End Sub

    Public Function GetObjectIdOptionLabels(ByVal dictName As String, Optional ByVal btr As BlockTableRecord = Nothing, Optional ByVal db As Database = Nothing) As List(Of ObjectId)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetObjectIdOptionLabels)} START", Nothing)
        Dim labelIds As New List(Of ObjectId)
        ' The active document's current long transaction (as during an in-place reference edit) is
        ' looked up only when db is Nothing; for any other database longTransId stays Null.
        Dim longTransId As ObjectId = If(db Is Nothing, Core.Application.LongTransactionManager.CurrentLongTransactionFor(Core.Application.DocumentManager.MdiActiveDocument), ObjectId.Null)
        Dim prevDb As Database = Nothing
        Try
            prevDb = SetWorkingDatabase(db)
            LockOptionLabelLayers(False, HostApplicationServices.WorkingDatabase)
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim longTrans As LongTransaction = If(Not longTransId.IsNull, tr.GetObject(longTransId, OpenMode.ForRead), Nothing)
                ' Without a btr, the model space of the working database is searched.
                If btr Is Nothing Then btr = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
                ' Entities without an extension dictionary cannot carry a label marker, so they
                ' are dropped up front.
                Dim candidateIds As List(Of ObjectId) = btr.Cast(Of Object)().Select(Function(id) CType(id, ObjectId)).Where(Function(id) Not tr.GetObject(id, OpenMode.ForRead).ExtensionDictionary.IsNull).ToList()
                For Each candidateId As ObjectId In candidateIds
                    ' During a long transaction only objects in its work set count, so labels
                    ' outside the reference being edited are ignored.
                    If longTrans IsNot Nothing AndAlso Not longTrans.WorkSetHas(candidateId, False) Then Continue For
                    Dim ent As Entity = tr.GetObject(candidateId, OpenMode.ForRead, False, False)
                    Dim extDict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                    ' A match needs the key to be present with a non-null object id stored under
                    ' it.
                    If extDict.Contains(dictName) AndAlso Not extDict.GetAt(dictName).IsNull Then labelIds.Add(candidateId)
                Next
                tr.Commit()
            End Using
        Catch ex As Exception
            ' On failure the list still holds the ids collected before the error and is returned
            ' as is.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        Finally
            prevDb = SetWorkingDatabase(prevDb)
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetObjectIdOptionLabels)} END", Nothing)
        Return labelIds
    End Function

End Module
