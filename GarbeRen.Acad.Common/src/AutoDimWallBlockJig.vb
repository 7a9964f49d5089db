' Lets the user drag a preview of one wall block to an insertion point and returns that point.
' DragMe passes the jig to the active editor's Drag, which calls Sampler to store the cursor point
' in _point and WorldDraw to draw a temporary scaled block reference there. _AdimBlks must be set
' first, because WorldDraw takes one of its eight wall blocks, chosen from the front, back, left
' and right flags on psAutoDimBlocks.ucAutoDimBlocks. Corner combinations are tested before single
' sides, so one block is drawn even when several flags are true.
Imports System.Linq
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.GraphicsInterface
Imports GarbeRen.Logging
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils

Public Class AutoDimWallBlockJig
    Inherits DrawJig

    ''' <summary>
    ''' Latest sampled point, shared by Sampler, WorldDraw and DragMe.
    ''' </summary>
    Public _point As Point3d
    ''' <summary>
    ''' Supplies the wall blocks; it is dereferenced on each redraw, so it must be assigned before
    ''' DragMe.
    ''' </summary>
    Public _AdimBlks As AutoDimBlocks

    Public Sub New()

    End Sub


#Region "Methods"
    Public Function DragMe(ByRef o_pnt As Point3d) As PromptResult
        LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(AutoDimWallBlockJig), NameOf(DragMe)), Nothing)
        Dim doc = Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        ' Runs the sample-and-draw loop until a point is picked, the user cancels or Enter is
        ' pressed.
        Dim res As PromptResult = ed.Drag(Me)
        ' Returned even when the drag did not end with OK, so callers should check the result
        ' status.
        o_pnt = _point
        LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(AutoDimWallBlockJig), NameOf(DragMe)), Nothing)
        Return res
    End Function

    ' Sampler function that is called continuously 
    ' by the pointmonitoring loop. 
    Protected Overrides Function Sampler(prompts As JigPrompts) As SamplerStatus
        LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(AutoDimWallBlockJig), NameOf(Sampler)), Nothing)
        Dim jppo As New JigPromptPointOptions()
        jppo.UserInputControls = (UserInputControls.Accept3dCoordinates Or UserInputControls.NullResponseAccepted)
        jppo.Message = "Specify insertion point:"
        Dim res As PromptPointResult = prompts.AcquirePoint(jppo)
        Dim pt As Point3d = res.Value
        ' An unchanged point yields NoChange so the editor skips redrawing.
        If pt = Me._point Then
            ' No change from last loop...
            Return SamplerStatus.NoChange
        End If
        ' Otherwise assign our class-level point to the
        ' one we've just sampled, so we can use it in the 
        ' WorldDraw method 
        Me._point = pt
        ' On a non-OK sample _point has already been replaced before Cancel is returned.
        If res.Status = PromptStatus.OK Then
            Return SamplerStatus.OK
        End If
        LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(AutoDimWallBlockJig), NameOf(Sampler)), Nothing)
        Return SamplerStatus.Cancel
    End Function

    ' Here we draw the objects for dragging.
    Protected Overrides Function WorldDraw(draw As WorldDraw) As Boolean
        LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(AutoDimWallBlockJig), NameOf(WorldDraw)), Nothing)
        Dim MyBlock As BlockReference
        ' Scale of one inch in drawing units, used on all three axes.
        Dim _BlockInsertionScale As Double = ConverterUnitUtils.FromInchesToDrawingUnitsValue(1)

        ' Corner pairs come first and front beats back, left beats right: with front, left and
        ' right all true Wall_FL wins; with only back and right true the first three tests fail
        ' and Wall_BR is drawn.
        If psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Wall_FL)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Wall_FR)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Wall_BL)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Wall_BR)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Wall_F)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Wall_B)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Wall_L)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Wall_R)
        Else
            ' With every flag false nothing is drawn.
            Return False
        End If

        MyBlock.ScaleFactors = New Scale3d(_BlockInsertionScale, _BlockInsertionScale, _BlockInsertionScale)
        draw.Geometry.Draw(MyBlock)
        ' The reference is temporary and never added to a database, so it is disposed after
        ' drawing and rebuilt next time.
        MyBlock.Dispose()

        LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(AutoDimWallBlockJig), NameOf(WorldDraw)), Nothing)
        Return True
    End Function
#End Region

End Class
