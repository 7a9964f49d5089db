' Lets the user drag a preview of one opening block to an insertion point and returns that point.
' DragMe hands the jig to the active editor's Drag, which repeatedly calls Sampler to read the
' cursor point into _point and WorldDraw to draw a temporary scaled block reference there.
' _AdimBlks must be set before dragging, because WorldDraw builds the reference from one of its
' opening blocks, chosen by the first true flag among front, back, left and right on
' psAutoDimBlocks.ucAutoDimBlocks.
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

Public Class AutoDimOpeningBlockJig
    Inherits DrawJig

    ''' <summary>
    ''' Latest point taken by Sampler; WorldDraw draws at it and DragMe returns it, and each new
    ''' sample is compared with it.
    ''' </summary>
    Public _point As Point3d
    ''' <summary>
    ''' Source of the opening blocks for the preview; WorldDraw dereferences it on every redraw.
    ''' </summary>
    Public _AdimBlks As AutoDimBlocks

    Public Sub New()

    End Sub


#Region "Methods"
    Public Function DragMe(ByRef o_pnt As Point3d) As PromptResult
        LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(AutoDimWallBlockJig), NameOf(DragMe)), Nothing)
        Dim doc = Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        ' Blocks until the user picks a point, cancels or presses Enter, with the editor calling
        ' Sampler and WorldDraw in turn meanwhile.
        Dim res As PromptResult = ed.Drag(Me)
        ' Copied whatever the status, so a cancelled drag still returns the last sampled point and
        ' callers must check the result.
        o_pnt = _point
        LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(AutoDimWallBlockJig), NameOf(DragMe)), Nothing)
        Return res
    End Function

    ' Sampler function that is called continuously 
    ' by the pointmonitoring loop. 
    Protected Overrides Function Sampler(prompts As JigPrompts) As SamplerStatus
        LogService._logger.LogInformation(String.Format("{0}.{1} START", NameOf(AutoDimWallBlockJig), NameOf(Sampler)), Nothing)
        Dim jppo As New JigPromptPointOptions()
        ' NullResponseAccepted lets Enter end the drag without picking a point.
        jppo.UserInputControls = (UserInputControls.Accept3dCoordinates Or UserInputControls.NullResponseAccepted)
        jppo.Message = "Specify insertion point:"
        Dim res As PromptPointResult = prompts.AcquirePoint(jppo)
        Dim pt As Point3d = res.Value
        ' Returning NoChange for an unmoved cursor spares the editor a redraw.
        If pt = Me._point Then
            ' No change from last loop...
            Return SamplerStatus.NoChange
        End If
        ' Otherwise assign our class-level point to the
        ' one we've just sampled, so we can use it in the 
        ' WorldDraw method 
        Me._point = pt
        ' A non-OK sample has already overwritten _point before Cancel is returned.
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
        ' One inch converted to drawing units, applied uniformly in X, Y and Z so the block keeps
        ' its proportions.
        Dim _BlockInsertionScale As Double = ConverterUnitUtils.FromInchesToDrawingUnitsValue(1)

        ' The flags are tested in fixed order, so if several are true the first wins, for example
        ' front over back.
        If psAutoDimBlocks.ucAutoDimBlocks.OpeningFront = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Opening_F)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningBack = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Opening_B)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningLeft = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Opening_L)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningRight = True Then
            MyBlock = New BlockReference(Me._point, Me._AdimBlks.Opening_R)
        Else
            ' No flag set: nothing is drawn.
            Return False
        End If

        MyBlock.ScaleFactors = New Scale3d(_BlockInsertionScale, _BlockInsertionScale, _BlockInsertionScale)
        draw.Geometry.Draw(MyBlock)
        ' The reference never joins a database, so it is disposed right after drawing and rebuilt
        ' on each redraw.
        MyBlock.Dispose()

        LogService._logger.LogInformation(String.Format("{0}.{1} END", NameOf(AutoDimWallBlockJig), NameOf(WorldDraw)), Nothing)
        Return True
    End Function
#End Region

End Class
