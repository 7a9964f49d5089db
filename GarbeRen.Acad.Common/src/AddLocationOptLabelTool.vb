' Draws a curved label between two points in model space: a circular arc that bows to one side of
' the straight start-to-end chord, and a rotated MText at the arc's apex that reads "Move If"
' followed by the condition's rule. ProcessLocationOptLabel runs the steps in order. It picks the
' bow side from where the start point sits within the option entity's extents and from the compass
' sector of the chord. It then derives the apex point, fits a CircularArc3d through the three
' points and turns it into an Arc entity. Both new entities get the same named extension
' subdictionary, and all database writes go through the caller's transaction and model space
' record.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.GarbeRenDefaults
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Logging

''' <summary>
''' Contains methods for adding a location opt label to the drawing.
''' </summary>
Friend Module AddLocationOptLabelTool
    ''' <summary>
    ''' Checks that both stored handles still resolve to valid ObjectIds in db. AndAlso skips the
    ''' destination lookup when the origin handle already fails.
    ''' </summary>
    Public Function IsValidHandles(cond As LocationOptCond, db As Database) As Boolean
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(IsValidHandles)}")
        Dim startId As ObjectId = DwgTools.GetObjectIdByHandle(cond.OriginHandle, db)
        Return startId.IsValid AndAlso DwgTools.GetObjectIdByHandle(cond.DestinationHandle, db).IsValid
    End Function

    ''' <summary>
    ''' StartPoint3d and EndPoint3d define the chord; opt is used only to choose the bow side, and
    ''' cond only for the label text. Each entity is appended and registered with tr before its
    ''' extension dictionary is created, because CreateExtensionDictionary needs an object that
    ''' already belongs to a database.
    ''' </summary>
    Public Sub ProcessLocationOptLabel(ByVal opt As LocationOpt,
                                       ByVal cond As LocationOptCond,
                                       ms As BlockTableRecord, tr As Transaction,
                                       LabelLayerId As ObjectId,
                                       ArcLinetypeL2R As ObjectId,
                                       ArcLinetypeR2L As ObjectId,
                                       ErrorsOnly As Boolean, db As Database,
                                       StartPoint3d As Point3d,
                                       EndPoint3d As Point3d)
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(ProcessLocationOptLabel)}")

        ' TmpLine is never added to the database; it only supplies the chord's angle and length,
        ' and it is disposed at the end.
        Dim TmpLine As New Line(StartPoint3d, EndPoint3d)
        Dim ArcDirection As Boolean
        Dim objTop As Boolean = False
        Dim objBottom As Boolean = False
        Dim objLeft As Boolean = False
        Dim objRight As Boolean = False
        ' Exactly one of objTop/objBottom and one of objLeft/objRight ends up True; the other two
        ' keep their False initial values.
        DetermineArcDirection(opt, StartPoint3d, objTop, objBottom, objLeft, objRight)
        ArcDirection = GetArcDirection(TmpLine, objTop, objBottom, objLeft, objRight)
        Dim PointOnArc3d As Point3d = GetPointOnArc(TmpLine, StartPoint3d, EndPoint3d, ArcDirection)

        ' Three distinct points fix a unique circle. The apex sits a quarter of the chord length
        ' off the midpoint, which is less than half the chord, so the fitted arc is shorter than a
        ' semicircle.
        Dim arc3d As New CircularArc3d(StartPoint3d, PointOnArc3d, EndPoint3d)
        Dim startAngle As Double
        Dim endAngle As Double
        GetArcAngles(arc3d, startAngle, endAngle)

        Dim arc As Arc = CreateArcEntity(arc3d, startAngle, endAngle, LabelLayerId, ArcDirection, ArcLinetypeL2R, ArcLinetypeR2L)
        ' ms must already be open for write in tr for AppendEntity to succeed.
        ms.AppendEntity(arc)
        tr.AddNewlyCreatedDBObject(arc, True)

        AddArcExtensionDictionary(tr, arc)

        Dim halfLine1 As New Line(StartPoint3d, PointOnArc3d)
        Dim mtext As MText = CreateLabelMText(cond, halfLine1, PointOnArc3d, arc, LabelLayerId, ErrorsOnly, db, TmpLine)
        ms.AppendEntity(mtext)
        tr.AddNewlyCreatedDBObject(mtext, True)

        AddMTextExtensionDictionary(tr, mtext)

        ' Only the two temporary lines are disposed here; the arc and the MText now belong to the
        ' transaction.
        halfLine1.Dispose()
        TmpLine.Dispose()
    End Sub

    ''' <summary>
    ''' Compares the start point's distance to the top and bottom edges of the entity's extents, and
    ''' likewise to the left and right edges, and sets the flag for the nearer edge. Ties fall to
    ''' Bottom and Left. Example: extents Y from 0 to 10 with start Y = 8 gives 2 &lt; 8, so Top is
    ''' set.
    ''' </summary>
    Private Sub DetermineArcDirection(opt As LocationOpt, StartPoint3d As Point3d, ByRef Top As Boolean, ByRef Bottom As Boolean, ByRef Left As Boolean, ByRef Right As Boolean)
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(DetermineArcDirection)}")
        If opt.Ent.GeometricExtents.MaxPoint.Y - StartPoint3d.Y <
                StartPoint3d.Y - opt.Ent.GeometricExtents.MinPoint.Y Then
            Top = True  'opt object is at the Top relative to line start point
        Else
            Bottom = True  'opt object is at the bottom relative to line start point
        End If
        If opt.Ent.GeometricExtents.MaxPoint.X - StartPoint3d.X <
                StartPoint3d.X - opt.Ent.GeometricExtents.MinPoint.X Then
            Right = True  'opt object is at the Right relative to line start point
        Else
            Left = True  'opt object is at the Left relative to line start point
        End If
    End Sub

    ''' <summary>
    ''' Line.Angle lies in [0, 2π), so lineAngle runs from 0 to 360 degrees and falls into exactly
    ''' one of four 90-degree sectors centred on 0, 90, 180 and 270. The result flips to False only
    ''' when the flag for that sector is set. Example: a chord pointing straight up (90°) is in the
    ''' Right sector, so the result is False only if Right was set.
    ''' </summary>
    Private Function GetArcDirection(TmpLine As Line, Top As Boolean, Bottom As Boolean, Left As Boolean, Right As Boolean) As Boolean
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(GetArcDirection)}")

        '  Determine Direction of Arc where True is Top to Bottom and False is Bottom to Top
        Dim lineAngle As Double = TmpLine.Angle * 180 / Math.PI
        Dim ArcDirection As Boolean = True
        If IsBottomAngle(lineAngle) Then
            If Bottom Then ArcDirection = False
        ElseIf IsRightAngle(lineAngle) Then
            If Right Then ArcDirection = False
        ElseIf IsTopAngle(lineAngle) Then
            If Top Then ArcDirection = False
        ElseIf IsLeftAngle(lineAngle) Then
            If Left Then ArcDirection = False
        End If
        Return ArcDirection
    End Function

    ''' <summary>
    ''' The boundaries are split so the four tests never overlap: 45 and 315 belong here, while 135
    ''' and 225 belong to IsTopAngle.
    ''' </summary>
    Private Function IsBottomAngle(ByVal ang As Double) As Boolean
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(IsBottomAngle)}")
        Return (ang <= 45 OrElse (ang >= 315 AndAlso ang <= 360))
    End Function
    Private Function IsRightAngle(ByVal ang As Double) As Boolean
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(IsRightAngle)}")
        Return (ang > 45 AndAlso ang < 135)
    End Function
    Private Function IsTopAngle(ByVal ang As Double) As Boolean
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(IsTopAngle)}")
        Return (ang >= 135 AndAlso ang <= 225)
    End Function
    Private Function IsLeftAngle(ByVal ang As Double) As Boolean
        LogService._logger.LogDebug($"{NameOf(DwgTools)}.{NameOf(IsLeftAngle)}")
        Return (ang > 225 AndAlso ang < 315)
    End Function

    ''' <summary>
    ''' Offsets the chord midpoint by a quarter of the chord length along the perpendicular (line
    ''' angle + 90°), and negates the offset when ArcDirection is False. Example: start (0,0) and
    ''' end (8,0) give angle 0 and offset 2, so hgt is 2 and wid is 0, and the apex is (4,2), or
    ''' (4,-2) when False. Z is always 0, whatever the Z of the input points.
    ''' </summary>
    Private Function GetPointOnArc(TmpLine As Line, StartPoint3d As Point3d, EndPoint3d As Point3d, ArcDirection As Boolean) As Point3d
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(GetPointOnArc)}")
        Dim lineAngle As Double = TmpLine.Angle * 180 / Math.PI + 90
        Dim lineLength As Double = TmpLine.Length / 4
        Dim hgt As Double = lineLength * Math.Sin(lineAngle * Math.PI / 180)     ' find a point lineLength away at an angle that is 90 degrees from the line
        Dim wid As Double = lineLength * Math.Cos(lineAngle * Math.PI / 180)
        Dim halfX As Double = (StartPoint3d.X + EndPoint3d.X) / 2
        Dim halfY As Double = (StartPoint3d.Y + EndPoint3d.Y) / 2

        ' add in the height and width to the midpoint of TmpLine (half way to the original point on the spline)

        If ArcDirection = False Then    'swap for drawing in the opposite direction
            hgt = -hgt
            wid = -wid
        End If
        Dim PointOnArc3d As New Point3d(halfX + wid, halfY + hgt, 0)   'PointOnArc3d is up or down from the polylines relative to its direction on screen.
        Return PointOnArc3d
    End Function

    ''' <summary>
    ''' Orders the two center-to-endpoint angles so that sweeping counterclockwise from StartAngle
    ''' to EndAngle, as an Arc entity does, covers the minor arc of at most 180 degrees. Example:
    ''' chord (0,0)-(8,0) with apex (4,2) has center (4,-3). The start angle is 143.13° and the end
    ''' angle 36.87°, so the difference is -106.26°, which is not beyond -180. The two are swapped
    ''' to run from 36.87° to 143.13°, which passes through the apex.
    ''' </summary>
    Private Sub GetArcAngles(arc3d As CircularArc3d, ByRef StartAngle As Double, ByRef EndAngle As Double)
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(GetArcAngles)}")

        Dim arc3dStartLine As Line = New Line(arc3d.Center, arc3d.StartPoint)
        Dim arc3dEndLine As Line = New Line(arc3d.Center, arc3d.EndPoint)
        Dim arc3dStartlineAngle As Double = arc3dStartLine.Angle * 180 / Math.PI
        Dim arc3dEndLineAngle As Double = arc3dEndLine.Angle * 180 / Math.PI
        Dim arc3dAngle As Double = arc3dEndLineAngle - arc3dStartlineAngle

        ' Degrees are used only to classify the difference; the returned values are the radian
        ' Line.Angle values that Arc expects.
        If arc3dAngle > 0 Then
            If arc3dAngle < 180 Then
                StartAngle = arc3dStartLine.Angle
                EndAngle = arc3dEndLine.Angle
            Else
                StartAngle = arc3dEndLine.Angle
                EndAngle = arc3dStartLine.Angle
            End If
        Else
            If Math.Abs(arc3dAngle) > 180 Then
                StartAngle = arc3dStartLine.Angle
                EndAngle = arc3dEndLine.Angle
            Else
                StartAngle = arc3dEndLine.Angle
                EndAngle = arc3dStartLine.Angle
            End If
        End If

        arc3dStartLine.Dispose()
        arc3dEndLine.Dispose()
    End Sub

    ''' <summary>
    ''' ArcDirection False takes ArcLinetypeL2R and True takes ArcLinetypeR2L. An invalid id, such
    ''' as ObjectId.Null, leaves the arc's linetype as constructed.
    ''' </summary>
    Private Function CreateArcEntity(arc3d As CircularArc3d, StartAngle As Double, EndAngle As Double, LabelLayerId As ObjectId, ArcDirection As Boolean,
                                     ArcLinetypeL2R As ObjectId, ArcLinetypeR2L As ObjectId) As Arc
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(CreateArcEntity)}")

        Dim arc As New Arc(arc3d.Center, arc3d.Radius, StartAngle, EndAngle)

        arc.LayerId = LabelLayerId
        If ArcDirection = False Then
            If ArcLinetypeL2R.IsValid Then
                arc.LinetypeId = ArcLinetypeL2R
            End If
        Else
            If ArcLinetypeR2L.IsValid Then
                arc.LinetypeId = ArcLinetypeR2L
            End If
        End If
        Return arc
    End Function

    Private Sub AddArcExtensionDictionary(tr As Transaction, arc As Arc)
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(AddArcExtensionDictionary)}")

        ' Attaches an empty subdictionary under LocationOptionLabelDictName, so the key itself is
        ' the only data written. The new subdictionary must be registered with tr after SetAt so
        ' that it is committed along with the arc.
        arc.CreateExtensionDictionary()
        Dim arcExtDict As DBDictionary = tr.GetObject(arc.ExtensionDictionary, OpenMode.ForWrite)
        Dim arcSubDict As New DBDictionary()
        arcExtDict.SetAt(GarbeRenDefaults.LocationOptionLabelDictName, arcSubDict)
        tr.AddNewlyCreatedDBObject(arcSubDict, True)
    End Sub

    Private Function CreateLabelMText(cond As LocationOptCond, halfLine1 As Line, PointOnArc3d As Point3d,
                                      arc As Arc, LabelLayerId As ObjectId, ErrorsOnly As Boolean, db As Database, TmpLine As Line) As MText
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(CreateLabelMText)}")

        Dim mtext As New MText
        mtext.LayerId = LabelLayerId
        ' The text style is looked up by the literal name "Standard".
        mtext.TextStyleId = DwgTools.GetTextStyleId("Standard", db)
        Dim SecondPoint As Point3d = New Point3d((halfLine1.StartPoint.X + halfLine1.EndPoint.X) / 2, (halfLine1.StartPoint.Y + halfLine1.EndPoint.Y) / 2, 0) 'Middle of the line is the second point
        ' Location is the apex, and Attachment is set to MiddleCenter below, so the label is
        ' centred on the arc's apex with its background mask over the arc.
        mtext.Location = PointOnArc3d

        ' These assignments overwrite shared DwgTools values rather than locals, so any code that
        ' reads them afterwards also sees the error color.
        If ErrorsOnly = True Then
            DwgTools.GeneralColorValue = DwgTools.ErrorColorValue
            DwgTools.RuleColorValue = DwgTools.ErrorColorValue
        End If
        ' The braces limit each DwgTools prefix to its own group: the general value applies to
        ' "Move If" and the rule value to cond.Rule.
        mtext.Contents = "{" & DwgTools.GeneralColorValue & "Move If} {" & DwgTools.RuleColorValue & cond.Rule & "}"

        '   Text properties
        mtext.Color = GarbeRenDefaults.OptionTitleLayerColor
        mtext.Annotative = AnnotativeStates.True
        mtext.Attachment = AttachmentPoint.MiddleCenter

        ' Height is 5% of the arc length, capped at 8 inches converted to drawing units. Example:
        ' an arc 40 units long gets height 2, unless 8 inches converts to less than that.
        Dim textHeight As Double = arc.Length * 0.05
        If textHeight > UnitUtils.ConverterUnitUtils.FromInchesToDrawingUnitsValue(8) Then textHeight = UnitUtils.ConverterUnitUtils.FromInchesToDrawingUnitsValue(8)
        mtext.TextHeight = textHeight
        mtext.BackgroundFill = True 'background mask
        mtext.UseBackgroundColor = True
        Dim tmpLineAngle As Double
        tmpLineAngle = TmpLine.Angle
        ' Assigning to an Integer rounds to whole degrees. Angles in (90, 270] get 180 added so
        ' the text never reads upside down. Example: 200° becomes 380°, the same direction as 20°,
        ' and a leftward chord at 180° becomes 360°, which is horizontal.
        Dim rotationInDeg As Integer = tmpLineAngle * 180 / Math.PI
        If rotationInDeg > 90 AndAlso rotationInDeg <= 270 Then
            rotationInDeg = rotationInDeg + 180
        End If
        'With the above mtext.Rotation = tmpLineAngle Below will be the equivilent
        tmpLineAngle = rotationInDeg * Math.PI / 180

        mtext.Rotation = tmpLineAngle

        Return mtext
    End Function

    ''' <summary>
    ''' Uses the same key as the arc, so the arc and its label carry the same marker entry.
    ''' </summary>
    Private Sub AddMTextExtensionDictionary(tr As Transaction, mtext As MText)
        LogService._logger.LogDebug($"{NameOf(AddLocationOptLabelTool)}.{NameOf(AddMTextExtensionDictionary)}")

        'Create FormOpt Entry in Xdata So That Form Out Can Easily Find MText That Needs To be Attached
        mtext.CreateExtensionDictionary()
        Dim mtextExtDict As DBDictionary = tr.GetObject(mtext.ExtensionDictionary, OpenMode.ForWrite)
        Dim mtextSubDict As New DBDictionary()
        mtextExtDict.SetAt(GarbeRenDefaults.LocationOptionLabelDictName, mtextSubDict)
        tr.AddNewlyCreatedDBObject(mtextSubDict, True)
    End Sub

End Module
