' Builds AutoCAD annotations for a PolyOpt and tags each one with extension-dictionary data. For
' each condition, AddConditionLabel draws an arc between the positions of the origin and
' destination block references. The arc bulges to a side chosen from the chord's angle and from
' where the start point sits within the polyline's extents. A coloured MText rule label is placed
' at the arc's apex. AddPolyOptTitle writes every condition rule under the polyline's lower-left
' corner. The caller then passes the returned dictionary to AddPolyOptTitleDictionary. All
' entities are appended to the given block table record inside the caller's open transaction.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils
Imports GarbeRen.Logging

Module AddPolyOptLabelTool

    ''' <summary>
    ''' Draws one condition's arc, stores the condition xrecord under the arc, then adds the MText
    ''' label. md comes back as the MText's extension dictionary, because AddMTextForCondition
    ''' overwrites the arc's dictionary assigned at 42.
    ''' </summary>
    Public Sub AddConditionLabel(poc As PolyOptCond, po As PolyOpt, ms As BlockTableRecord, tr As Transaction,
                    LabelLayerId As ObjectId, ArcLinetypeL2R As ObjectId, ArcLinetypeR2L As ObjectId, ErrorsOnly As Boolean, db As Database, ByRef md As DBDictionary)

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(AddConditionLabel)}", Nothing)

        Dim bkOrigin As BlockReference = tr.GetObject(DwgTools.GetObjectIdByHandle(poc.OriginHandle, db), OpenMode.ForRead)
        Dim bkDest As BlockReference = tr.GetObject(DwgTools.GetObjectIdByHandle(poc.DestinationHandle, db), OpenMode.ForRead)

        ' Skips the condition when either block's object id is not valid.
        If Not bkOrigin.ObjectId.IsValid OrElse Not bkDest.ObjectId.IsValid Then Exit Sub

        Dim StartPoint3d As Point3d = bkOrigin.Position
        Dim EndPoint3d As Point3d = bkDest.Position

        ' Only X and Y are compared, so blocks at the same plan position but different Z are also
        ' skipped; a zero-length chord cannot define an arc.
        If StartPoint3d.X = EndPoint3d.X AndAlso StartPoint3d.Y = EndPoint3d.Y Then
            ' Handle the case where the points are identical (skip this condition).                    
            Exit Sub
        End If

        ' TmpLine is never added to the database; it only supplies the chord's angle and length
        ' and is disposed at the end.
        Dim TmpLine As Line = New Line(StartPoint3d, EndPoint3d)

        Dim ArcDir As Boolean
        Dim PointOnArc3d As Point3d
        Dim halfLine1 As Line
        Dim arc As Arc

        CalculateArcDirectionAndPoints(po, StartPoint3d, EndPoint3d, TmpLine, ArcDir, PointOnArc3d, halfLine1, arc,
                                       LabelLayerId, ArcLinetypeL2R, ArcLinetypeR2L)

        ms.AppendEntity(arc)
        tr.AddNewlyCreatedDBObject(arc, True)

        ' The arc's label sub-dictionary holds an xrecord with the rule and the two block ids,
        ' linking the arc back to its condition.
        arc.CreateExtensionDictionary()
        md = tr.GetObject(arc.ExtensionDictionary, OpenMode.ForWrite)
        Dim ld As New DBDictionary
        md.SetAt(GarbeRenDefaults.PolyOptionLabelDictName, ld)
        tr.AddNewlyCreatedDBObject(ld, True)

        AddConditionXRecord(poc, ld, tr)

        AddMTextForCondition(poc, po, TmpLine, PointOnArc3d, ms, tr, LabelLayerId, ErrorsOnly, arc, md)

        ' Both temporary lines are disposed here because they were never handed to the database.
        halfLine1.Dispose()
        TmpLine.Dispose()
    End Sub


#Region "Arc Dirction"
    ''' <summary>
    ''' Determines the start and End Points of the Arc and from that Limits if it is clockwise or Anti-Clockwise
    ''' </summary>
    Private Sub CalculateArcDirectionAndPoints(po As PolyOpt, StartPoint3d As Point3d, EndPoint3d As Point3d,
                                               TmpLine As Line, ByRef ArcDir As Boolean, ByRef PointOnArc3d As Point3d,
                                               ByRef halfLine1 As Line, ByRef arc As Arc, LabelLayerId As ObjectId, ArcLinetypeL2R As ObjectId, ArcLinetypeR2L As ObjectId)

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(CalculateArcDirectionAndPoints)}", Nothing)

        ArcDir = True
        Dim Top As Boolean, Bottom As Boolean, Left As Boolean, Right As Boolean

        DeterminePositionFlags(po, StartPoint3d, Top, Bottom, Left, Right)

        ' Line.Angle is in radians from +X in the XY plane, so ang runs from 0 up to under 360
        ' degrees.
        Dim ang As Double = TmpLine.Angle * 180 / Math.PI

        ArcDir = GetArcDirection(ang, Top, Bottom, Left, Right)

        Dim hyp As Double, adj As Double, opp As Double, MidX As Double, MidY As Double

        ' ang is passed ByRef and comes back increased by 90; it is not read again here.
        CalculateArcMidpointAndOffsets(TmpLine, ang, ArcDir, StartPoint3d, EndPoint3d, hyp, adj, opp, MidX, MidY)

        ' Three-point arc through start, apex and end. Example: (0,0) to (8,0) with ArcDir True
        ' gives apex (4,2), centre (4,-3), radius 5; with False the apex is (4,-2).
        PointOnArc3d = New Point3d(MidX + adj, MidY + opp, 0)
        Dim arc3d As New CircularArc3d(StartPoint3d, PointOnArc3d, EndPoint3d)

        halfLine1 = New Line(StartPoint3d, PointOnArc3d)

        Dim StartAngle As Double, EndAngle As Double
        ' An Arc entity sweeps counterclockwise from StartAngle to EndAngle, so the two angles
        ' must be ordered to keep the apex on the drawn side.
        CalculateArcAngles(arc3d, StartPoint3d, EndPoint3d, StartAngle, EndAngle)

        arc = New Arc(arc3d.Center, arc3d.Radius, StartAngle, EndAngle)
        arc.LayerId = LabelLayerId

        SetArcLinetype(arc, ArcDir, ArcLinetypeL2R, ArcLinetypeR2L)

    End Sub

    ''' <summary>
    ''' Determine the position flags relative to the start point of the line
    ''' </summary>
    Private Sub DeterminePositionFlags(po As PolyOpt, StartPoint3d As Point3d,
                                       ByRef Top As Boolean, ByRef Bottom As Boolean, ByRef Left As Boolean, ByRef Right As Boolean)

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(DeterminePositionFlags)}", Nothing)

        Top = False
        Bottom = False
        Left = False
        Right = False

        ' Determine distance to Top vs Bottom
        If po.Polyline.GeometricExtents.MaxPoint.Y - StartPoint3d.Y < StartPoint3d.Y - po.Polyline.GeometricExtents.MinPoint.Y Then
            Top = True
        Else
            Bottom = True
        End If

        ' Determine Distance to Left vs Right
        If po.Polyline.GeometricExtents.MaxPoint.X - StartPoint3d.X < StartPoint3d.X - po.Polyline.GeometricExtents.MinPoint.X Then
            Right = True
        Else
            Left = True
        End If

    End Sub

    ''' <summary>
    ''' Determines if the arc direction should be direction 1 or 2
    ''' </summary>
    Private Function GetArcDirection(ang As Double, Top As Boolean, Bottom As Boolean, Left As Boolean, Right As Boolean) As Boolean

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(GetArcDirection)}", Nothing)

        ' ArcDir becomes False only when the flag matching the chord's angle bucket is set, which
        ' moves the bulge to the other side. Example: a 0° chord from a start nearer the bottom
        ' edge falls in the bottom bucket, so the bulge goes toward -Y.
        Dim ArcDir As Boolean = True

        If IsBottomAngle(ang) Then
            If Bottom Then ArcDir = False
        ElseIf IsRightAngle(ang) Then
            If Right Then ArcDir = False
        ElseIf IsTopAngle(ang) Then
            If Top Then ArcDir = False
        ElseIf IsLeftAngle(ang) Then
            If Left Then ArcDir = False
        End If

        GetArcDirection = ArcDir

    End Function

    Private Function IsBottomAngle(ang As Double) As Boolean

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(IsBottomAngle)}", Nothing)
        ' Together with the three other tests, every angle from 0 to 360 lands in exactly one
        ' bucket; 45 and 315 belong here, while 135 and 225 belong to the top bucket.
        Return (ang <= 45 OrElse ang >= 315 AndAlso ang <= 360)

    End Function

    Private Function IsRightAngle(ang As Double) As Boolean

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(IsRightAngle)}", Nothing)
        Return ang > 45 AndAlso ang < 135

    End Function

    Private Function IsTopAngle(ang As Double) As Boolean

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(IsTopAngle)}", Nothing)
        Return ang >= 135 AndAlso ang <= 225

    End Function

    Private Function IsLeftAngle(ang As Double) As Boolean

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(IsLeftAngle)}", Nothing)
        Return ang > 225 AndAlso ang < 315

    End Function

    ''' <summary>
    ''' Calculates the Arc Midpoint, Hyp, Adj and Opp
    ''' </summary>
    Private Sub CalculateArcMidpointAndOffsets(TmpLine As Line, ByRef ang As Double, ArcDir As Boolean,
                                               StartPoint3d As Point3d, EndPoint3d As Point3d,
                                               ByRef hyp As Double, ByRef adj As Double, ByRef opp As Double,
                                               ByRef MidX As Double, ByRef MidY As Double)

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(CalculateArcMidpointAndOffsets)}", Nothing)

        ' Adding 90 turns the chord direction into its left-hand perpendicular, so (adj, opp) is
        ' an offset of length hyp normal to the chord.
        ang += 90

        ' Length of hypotenuse
        hyp = TmpLine.Length / 4

        ' Length Of opposite side
        opp = hyp * Math.Sin(ang * Math.PI / 180)

        '' Length of adjacent side
        adj = hyp * Math.Cos(ang * Math.PI / 180)


        ' Find coordinates of line midpoint
        MidX = (StartPoint3d.X + EndPoint3d.X) / 2
        MidY = (StartPoint3d.Y + EndPoint3d.Y) / 2

        ' Negating both components moves the apex to the chord's right-hand side.
        If Not ArcDir Then
            opp *= -1
            adj *= -1
        End If

    End Sub

#Region "Determine the start and End Angles Direction Of The Arc"

    Private Sub CalculateArcAngles(arc3d As CircularArc3d, StartPoint3d As Point3d, EndPoint3d As Point3d,
                                   ByRef StartAngle As Double, ByRef EndAngle As Double)

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(CalculateArcAngles)}", Nothing)

        Dim l2center As New Line(arc3d.Center, StartPoint3d)
        Dim l2center2 As New Line(arc3d.Center, EndPoint3d)


        Dim tmpangRad1 As Double = l2center.Angle
        Dim tmpang1 As Double = tmpangRad1 * 180 / Math.PI
        Dim tmpangRad2 As Double = l2center2.Angle
        Dim tmpang2 As Double = tmpangRad2 * 180 / Math.PI

        Dim diff As Double = tmpang2 - tmpang1

        ' Picks the order whose counterclockwise sweep is under 180 degrees. Example: with centre
        ' (4,-3), start is 143.13° and end is 36.87°, giving diff -106.26, so the angles are
        ' swapped. The arc then runs from 36.87° to 143.13° through (4,2), which means the Arc's
        ' StartPoint can be either block.
        If diff > 0 Then
            If diff < 180 Then
                StartAngle = l2center.Angle
                EndAngle = l2center2.Angle
            Else
                StartAngle = l2center2.Angle
                EndAngle = l2center.Angle
            End If
        Else
            If Math.Abs(diff) > 180 Then
                StartAngle = l2center.Angle
                EndAngle = l2center2.Angle
            Else
                StartAngle = l2center2.Angle
                EndAngle = l2center.Angle
            End If
        End If

        l2center.Dispose()
        l2center2.Dispose()
    End Sub

#End Region

    Private Sub SetArcLinetype(arc As Arc, ArcDir As Boolean, ArcLinetypeL2R As ObjectId, ArcLinetypeR2L As ObjectId)

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(SetArcLinetype)}", Nothing)

        ' Set the Appropriate Arc Linetype
        If Not ArcDir Then
            ' ArcDir False takes the L2R linetype and True takes R2L; an invalid id leaves the
            ' arc's linetype as it is.
            If ArcLinetypeL2R.IsValid Then arc.LinetypeId = ArcLinetypeL2R
        Else
            If ArcLinetypeR2L.IsValid Then arc.LinetypeId = ArcLinetypeR2L
        End If

    End Sub


    Private Sub AddConditionXRecord(ByVal poc As PolyOptCond, ByVal ld As DBDictionary, ByVal tr As Transaction)

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(AddConditionXRecord)}", Nothing)

        Dim xrec As New Xrecord
        Dim rb As ResultBuffer
        ' Handles are resolved against the working database, not the db passed to
        ' AddConditionLabel. The xrecord holds either the rule alone or the rule followed by the
        ' origin and destination soft pointers.
        If DwgTools.GetObjectIdByHandle(poc.OriginHandle, HostApplicationServices.WorkingDatabase).IsValid AndAlso DwgTools.GetObjectIdByHandle(poc.DestinationHandle, HostApplicationServices.WorkingDatabase).IsValid Then
            rb = New ResultBuffer(
            New TypedValue(DxfCode.Text, poc.Rule),
            New TypedValue(DxfCode.SoftPointerId, DwgTools.GetObjectIdByHandle(poc.OriginHandle, HostApplicationServices.WorkingDatabase)),
            New TypedValue(DxfCode.SoftPointerId, DwgTools.GetObjectIdByHandle(poc.DestinationHandle, HostApplicationServices.WorkingDatabase)))
        Else
            rb = New ResultBuffer(New TypedValue(DxfCode.Text, poc.Rule))
        End If
        xrec.Data = rb

        ' SetAt gives the xrecord its owner in the database before the transaction is told about
        ' it.
        ld.SetAt(GarbeRenDefaults.PolyOptConditionXrecName, xrec)
        tr.AddNewlyCreatedDBObject(xrec, True)

    End Sub

    Private Sub AddMTextForCondition(poc As PolyOptCond, po As PolyOpt, TmpLine As Line, PointOnArc3d As Point3d, ms As BlockTableRecord, tr As Transaction, LabelLayerId As ObjectId, ErrorsOnly As Boolean, arc As Arc, ByRef md As DBDictionary)
        '' ** Add MText

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf(AddMTextForCondition)}", Nothing)

        Dim sRule As String = poc.Rule

        Dim MT As New MText()
        MT.LayerId = LabelLayerId

        '' use default style
        MT.TextStyleId = DwgTools.GetTextStyleId("Standard", arc.Database)
        ' With the MiddleCenter attachment set below, the text is centred on the arc's apex.
        MT.Location = PointOnArc3d

        ' These assignments change shared DwgTools values, so the error colour also reaches later
        ' labels that read them. Only the Move prefix and the rule take it; the Stretch and Copy
        ' prefixes keep their own colours.
        If ErrorsOnly Then
            DwgTools.GeneralColorValue = DwgTools.ErrorColorValue
            DwgTools.RuleColorValue = DwgTools.ErrorColorValue
        End If

        ' Stretch wins over IsCopy. Each part sits in its own {} group, so its colour code applies
        ' only to that part, for example "Move If" followed by the rule.
        If po.Stretch Then
            MT.Contents =
                $"{{{DwgTools.PreSuffixColorValue}Stretch If}} {{{DwgTools.RuleColorValue}{poc.Rule}}}"
        ElseIf po.IsCopy Then
            MT.Contents =
                $"{{{DwgTools.IsCopyColorValue}Copy If}} {{{DwgTools.RuleColorValue}{poc.Rule}}}"
        Else
            MT.Contents =
                $"{{{DwgTools.GeneralColorValue}Move If}} {{{DwgTools.RuleColorValue}{poc.Rule}}}"
        End If

        MT.Color = GarbeRenDefaults.OptionTitleLayerColor

        MT.Annotative = AnnotativeStates.True

        '' ** To set justification
        MT.Attachment = AttachmentPoint.MiddleCenter

        ' *** Set length of text
        Dim ArcTextHeight As Double = arc.Length * 0.05

        If ArcTextHeight > ConverterUnitUtils.FromInchesToDrawingUnitsValue(8) Then
            ArcTextHeight = ConverterUnitUtils.FromInchesToDrawingUnitsValue(8)
        End If


        MT.TextHeight = ArcTextHeight

        ' *** Set BackGround
        MT.BackgroundFill = True
        MT.UseBackgroundColor = True

        '' *** Set the angle;
        Dim ang_valparam As Double = TmpLine.Angle
        ' The angle is rounded to whole degrees, and chords from 91 to 270 degrees are turned 180
        ' so the text does not read upside down. Example: 200° becomes 380°, the same as 20°.
        Dim ang_val1 As Integer = CType(TmpLine.Angle * 180 / Math.PI, Integer)
        If ang_val1 > 90 AndAlso ang_val1 <= 270 Then
            ' Value is greater than 90 and at most 270.  Change Direction of base line;
            ang_val1 += 180
        End If
        Dim ang_valfin As Double = ang_val1 * Math.PI / 180
        MT.Rotation = ang_valfin

        ' *** Add Item
        ms.AppendEntity(MT)
        tr.AddNewlyCreatedDBObject(MT, True)

        ' > add xrecord
        MT.CreateExtensionDictionary()
        md = tr.GetObject(MT.ExtensionDictionary, OpenMode.ForWrite)
        Dim ld As New DBDictionary
        md.SetAt(GarbeRenDefaults.PolyOptionLabelDictName, ld)
        tr.AddNewlyCreatedDBObject(ld, True)

    End Sub

#End Region

#Region "Title part"

    ''' <summary>
    ''' Joins every condition's rule one per line; a PolyOpt with no conditions gives empty
    ''' contents.
    ''' </summary>
    Public Sub AddPolyOptTitle(po As PolyOpt, ms As BlockTableRecord, tr As Transaction, TitleLayerId As ObjectId, pl As Polyline, ByRef md As DBDictionary)

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf (AddPolyOptTitle)}", Nothing)

        Dim sTitle As String = ""
        For Each pocondTitle As PolyOptCond In po.Conditions
            If Not String.IsNullOrEmpty(sTitle) Then
                sTitle &= vbCrLf
            End If
            sTitle &= pocondTitle.Rule
        Next

        Dim MT As New MText()
        MT.LayerId = TitleLayerId

        ' Example: an extents width of 40 gives height 2 (capped at the 12-inch value) and
        ' location (minX+2, minY-2). With TopLeft attachment, the text hangs below the polyline's
        ' lower-left corner.
        MT.TextHeight = (pl.GeometricExtents.MaxPoint.X - pl.GeometricExtents.MinPoint.X) * 0.05
        If MT.TextHeight > ConverterUnitUtils.FromInchesToDrawingUnitsValue(12) Then
            MT.TextHeight = ConverterUnitUtils.FromInchesToDrawingUnitsValue(12)
        End If

        MT.Location = New Point3d(pl.GeometricExtents.MinPoint.X + MT.TextHeight,
                                      pl.GeometricExtents.MinPoint.Y - MT.TextHeight, 0)
        MT.Contents = sTitle

        ' *** Annotative
        MT.Annotative = AnnotativeStates.True

        ' *** Align Label
        MT.Attachment = AttachmentPoint.TopLeft

        ms.AppendEntity(MT)
        tr.AddNewlyCreatedDBObject(MT, True)

        ' md is returned open for write, which AddPolyOptTitleDictionary needs for SetAt.
        MT.CreateExtensionDictionary()
        md = tr.GetObject(MT.ExtensionDictionary, OpenMode.ForWrite)

    End Sub

    ''' <summary>
    ''' Call after AddPolyOptTitle, passing its md. Adds a hard-element dictionary holding an
    ''' xrecord with the polyline's id as a soft pointer; the dictionary and the xrecord use the
    ''' same key name.
    ''' </summary>
    Public Sub AddPolyOptTitleDictionary(pl As Polyline, tr As Transaction, md As DBDictionary)

        LogService._logger.LogDebug($"{ NameOf(AddPolyOptLabelTool)}.{NameOf (AddPolyOptTitleDictionary)}", Nothing)

        Dim ld As New DBDictionary
        ld.TreatElementsAsHard = True
        md.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, ld)
        tr.AddNewlyCreatedDBObject(ld, True)
        Dim ld2 = tr.GetObject(ld.ObjectId, OpenMode.ForWrite)

        Dim xrec As New Xrecord
        Dim rb As New ResultBuffer(
            New TypedValue(DxfCode.SoftPointerId, pl.ObjectId)
        )

        xrec.Data = rb

        ld.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, xrec)
        tr.AddNewlyCreatedDBObject(xrec, True)

    End Sub

#End Region

End Module
