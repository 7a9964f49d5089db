' Applies conditional drawing "options" against the list of option selections; each option entity
' carries conditions whose rules are evaluated by OptionRule.SolveRule against OptSels. The
' outcome decides whether the entity is moved, has its text rewritten, is stretched, is cleared
' together with its contents, or is handed to a property solver. Each routine gathers its option
' objects through DwgTools and skips entities that are already erased. It then opens a short
' transaction per entity, or per matching condition, and commits it before moving on. Before each
' change, GetKeywordFromUser receives the showProgression flag and a numbered step label.
' SolveTruePolyOpts requires its copy pass to run before its move pass.
Imports System.Globalization
Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports AcCore = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Partial Public Module SolveTools

    ''' <summary>
    ''' For every location option, the first condition whose rule holds picks an origin and a
    ''' destination block, and the entity is displaced by the planar vector between their insertion
    ''' points. For example, an origin at (10,5,3) and a destination at (30,0,7) give a displacement
    ''' of (20,-5,0). When no condition holds, the entity is erased only if its Delete flag is set.
    ''' </summary>
    Private Sub SolveLocationOpts(OptSels As List(Of OptSel),
                                  Optional btr As BlockTableRecord = Nothing,
                                  Optional ByRef showProgression As Boolean = False,
                                  Optional ByVal titleBoxMessage As String = "")
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveLocationOpts)} START", Nothing)
        Dim locationOpts As List(Of LocationOpt) = DwgTools.GetAllLocationOpt(btr, False, Nothing)
        For Each lOpt As LocationOpt In locationOpts
            ' An earlier option or step may already have erased this entity, and opening an erased
            ' object in a transaction fails, so it is skipped.
            If lOpt.Ent.IsErased Then
                Continue For
            End If
            Dim TrueLocationCond As LocationOptCond
            TrueLocationCond = Nothing
            ' Conditions are tried in list order and the search stops at the first true rule, so
            ' an earlier condition takes priority over later ones.
            For Each locOptCond In lOpt.Conditions
                Dim RuleIsTrue As Boolean = OptionRule.SolveRule(OptSels, locOptCond.Rule)
                If RuleIsTrue = True Then
                    TrueLocationCond = locOptCond
                    Exit For
                End If
            Next

            ' One transaction per option keeps each move or erase independent; it is committed
            ' even when nothing was changed.
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim ent1 As Entity
                ent1 = tr.GetObject(lOpt.Ent.ObjectId, OpenMode.ForRead)
                If TrueLocationCond IsNot Nothing Then
                    GetKeywordFromUser(showProgression, "7.Solve Location Options")
                    Dim OriginID = DwgTools.GetObjectIdByHandle(TrueLocationCond.OriginHandle, Nothing)
                    Dim DestId = DwgTools.GetObjectIdByHandle(TrueLocationCond.DestinationHandle, Nothing)
                    ' Both handles must resolve to valid ids; otherwise no move happens and the
                    ' entity stays where it is.
                    If OriginID.IsValid = True AndAlso DestId.IsValid = True Then
                        Dim br1 As BlockReference
                        Dim br2 As BlockReference
                        br1 = tr.GetObject(OriginID, OpenMode.ForRead)
                        br2 = tr.GetObject(DestId, OpenMode.ForRead)
                        '''''''''' OPTIONS TRANSFORMATIONS ''''''''
                        Dim p1 As New Point3d(br1.Position().X, br1.Position().Y, 0)
                        Dim p2 As Point3d
                        Dim vector As Vector3d = Nothing
                        p2 = New Point3d(br2.Position().X, br2.Position().Y, 0)
                        vector = p1.GetVectorTo(p2)
                        ' Requesting the object for write in the same transaction upgrades ent1's
                        ' open mode so TransformBy can modify it; proxy entities are left
                        ' untouched.
                        If ent1.IsErased = False AndAlso ent1.IsAProxy = False Then
                            tr.GetObject(ent1.ObjectId, OpenMode.ForWrite)
                            ent1.TransformBy(Matrix3d.Displacement(vector))
                        End If
                    Else
                        ' Failure feedback (zoom plus modal message) appears only in progression
                        ' mode; otherwise the option is silently left as is.
                        If showProgression = True Then
                            Dim la As New List(Of ObjectId)
                            la.Add(ent1.ObjectId())
                            DwgTools.ZoomObjects(New ObjectIdCollection(la.ToArray))
                            Dim messageWindow As New Views.CustomMessageBox(titleBoxMessage, "Location Option failed with OriginID/DestId Not valid.")
                            AcCore.ShowModalWindow(messageWindow)
                        End If
                    End If
                Else 'remove the entity when not matching with the values of the options (on false)
                    If lOpt.Delete Then
                        tr.GetObject(ent1.ObjectId, OpenMode.ForWrite)
                        ent1.Erase()
                    End If
                End If
                tr.Commit()
            End Using
        Next


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveLocationOpts)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Unlike the location pass, every condition whose rule holds is applied, each in its own
    ''' transaction, so edits compound. With text "A", a first true condition with prefix "X" and a
    ''' second with suffix "Y" produce "XA" and then "XAY".
    ''' </summary>
    Private Sub SolveTextOpts(OptSels As List(Of OptSel),
                              Optional btr As BlockTableRecord = Nothing,
                              Optional ByRef showProgression As Boolean = False)


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveTextOpts)} START", Nothing)
        Dim textOpts As List(Of TextOpt) = DwgTools.GetAllTextOpts(btr, False, Nothing)
        For Each tOpt As TextOpt In textOpts
            If tOpt.Ent.IsErased Then
                Continue For
            End If
            For Each toptCond In tOpt.Conditions
                Dim RuleIsTrue As Boolean = OptionRule.SolveRule(OptSels, toptCond.Rule)
                If RuleIsTrue = True Then
                    GetKeywordFromUser(showProgression, "8.Solve Text Options")
                    Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                        ' Entity types other than DBText, MText and MLeader fall through all
                        ' branches unchanged, but the transaction is still committed.
                        Dim entT As Entity = TryCast(tr.GetObject(tOpt.Ent.ObjectId, OpenMode.ForWrite), Entity)
                        If TypeOf entT Is DBText Then
                            Dim t2 As DBText = CType(entT, DBText)
                            ' The result is prefix, then either the condition's Text (ReplaceText)
                            ' or the current string, then suffix; a null or empty prefix or suffix
                            ' adds nothing.
                            Dim newText = ""
                            If Not String.IsNullOrEmpty(toptCond.Prefix) Then newText &= toptCond.Prefix
                            If toptCond.ReplaceText = True Then
                                newText &= toptCond.Text
                            Else
                                newText &= t2.TextString
                            End If
                            If Not String.IsNullOrEmpty(toptCond.Suffix) Then newText &= toptCond.Suffix
                            t2.TextString = newText
                        ElseIf TypeOf entT Is MText Then
                            Dim tM As MText = CType(entT, MText)
                            Dim newText = ""
                            If Not String.IsNullOrEmpty(toptCond.Prefix) Then newText &= toptCond.Prefix
                            If toptCond.ReplaceText = True Then
                                newText &= toptCond.Text
                            Else
                                ' MText Contents carries inline formatting codes, and these are
                                ' kept around the added prefix and suffix.
                                newText &= tM.Contents
                            End If
                            If Not String.IsNullOrEmpty(toptCond.Suffix) Then newText &= toptCond.Suffix
                            tM.Contents = newText
                        ElseIf TypeOf entT Is MLeader Then
                            Dim ldT As MLeader = CType(entT, MLeader)
                            Dim tM As MText = ldT.MText
                            Dim newText = ""
                            If Not String.IsNullOrEmpty(toptCond.Prefix) Then newText &= toptCond.Prefix
                            If toptCond.ReplaceText = True Then
                                newText &= toptCond.Text
                            Else
                                newText &= tM.Contents
                            End If
                            If Not String.IsNullOrEmpty(toptCond.Suffix) Then newText &= toptCond.Suffix
                            tM.Contents = newText
                            ' The edited MText is assigned back to the leader so the leader's
                            ' content reflects the new string.
                            ldT.MText = tM
                        End If
                        tr.Commit()
                    End Using
                End If
            Next
        Next

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveTextOpts)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Hands each non-erased property option to SolvePropertyOptsTool.SolvePropertyOptConditions,
    ''' passing the caller's log file by reference so the tool can record into it.
    ''' </summary>
    Public Sub SolvePropertyOpts(ByVal OptSels As List(Of OptSel),
                                   ByRef slf As SolveLogFile,
                                   Optional ByVal btr As BlockTableRecord = Nothing,
                                   Optional ByRef showProgression As Boolean = False,
                                   Optional ByVal titleBoxMessage As String = "")
        LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SolvePropertyOpts)}", Nothing)
        Dim PropertyOpts As List(Of PropertyOpt) = DwgTools.GetAllPropertyOpts(btr, False, Nothing)
        Dim allPropertyOpts = From po As PropertyOpt In PropertyOpts
                              Select po
        ' ToList materialises the identity query, so the loop runs over a fixed snapshot of the
        ' options gathered above.
        For Each pOpt In allPropertyOpts.ToList()
            If pOpt.Ent.IsErased Then
                Continue For
            End If
            SolvePropertyOptsTool.SolvePropertyOptConditions(pOpt, OptSels, slf, showProgression, titleBoxMessage)
        Next
    End Sub

    ''' <summary>
    ''' Stretch-flagged poly options are processed in ascending area order. When a condition holds,
    ''' an AutoCAD STRETCH command is built with a crossing polygon taken from the polyline's
    ''' vertices and then sent to the active document. When no condition holds, the polyline is
    ''' erased, with no Delete flag to prevent it.
    ''' </summary>
    Private Sub SolveStretchOpts(OptSels As List(Of OptSel),
                                 Optional ByRef showProgression As Boolean = False,
                                 Optional ByVal titleBoxMessage As String = "")
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveStretchOpts)} START", Nothing)
        ' Options are collected with Nothing in place of a block record, since this routine takes
        ' no btr parameter.
        Dim polyOpts As List(Of PolyOpt) = DwgTools.GetAllPolyOpts(Nothing, False, Nothing)
        Dim stretchOpt = From plOpt As PolyOpt In polyOpts
                         Where plOpt.Stretch = True
                         Order By plOpt.Area

        For Each pl As PolyOpt In stretchOpt.ToList()
            If pl.Polyline.IsErased Then
                Continue For
            End If
            Dim trCondition = False
            Dim plOptCondT As PolyOptCond
            plOptCondT = Nothing
            For Each plOptCon In pl.Conditions
                Dim RuleIsTrue As Boolean = OptionRule.SolveRule(OptSels, plOptCon.Rule)
                If RuleIsTrue = True Then
                    trCondition = True
                    plOptCondT = plOptCon
                    Exit For
                End If
            Next

            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim ent1 As Polyline
                ent1 = tr.GetObject(pl.Polyline.ObjectId, OpenMode.ForRead)
                If trCondition = True AndAlso plOptCondT IsNot Nothing Then
                    GetKeywordFromUser(showProgression, "4.Solve Stretch Options")
                    Dim OriginID = DwgTools.GetObjectIdByHandle(plOptCondT.OriginHandle, Nothing)
                    Dim DestId = DwgTools.GetObjectIdByHandle(plOptCondT.DestinationHandle, Nothing)
                    If OriginID.IsValid = True AndAlso DestId.IsValid = True Then
                        Dim br1 As BlockReference
                        Dim br2 As BlockReference
                        br1 = tr.GetObject(OriginID, OpenMode.ForRead)
                        br2 = tr.GetObject(DestId, OpenMode.ForRead)
                        '''''''''' OPTIONS TRANSFORMATIONS ''''''''
                        Dim cmd As String = "stretch cp "
                        ' Each vertex becomes an "x,y " pair of the crossing polygon; bulges are
                        ' not read, so arc segments are reduced to their end vertices.
                        For i = 0 To ent1.NumberOfVertices - 1
                            Dim v = ent1.GetPoint2dAt(i)
                            ' InvariantCulture keeps a period as the decimal mark, so the comma
                            ' stays unambiguous as the X,Y separator.
                            cmd = cmd & v.X.ToString(CultureInfo.InvariantCulture) & "," & v.Y.ToString(CultureInfo.InvariantCulture) & " "
                        Next
                        ' The extra blanks act as Enter in command input, ending polygon and
                        ' object selection before the base point and second point. A 10x10 square
                        ' at the origin, moved from (5,5) to (8,5), yields "stretch cp 0,0 10,0
                        ' 10,10 0,10   5,5 8,5 ".
                        cmd = cmd & "  " & br1.Position.X.ToString(CultureInfo.InvariantCulture) & "," & br1.Position.Y.ToString(CultureInfo.InvariantCulture) & " " & br2.Position.X.ToString(CultureInfo.InvariantCulture) & "," & br2.Position.Y.ToString(CultureInfo.InvariantCulture) & " "
                        EraseEntity(ent1)
                        AcApp.AcadApplication.ActiveDocument.SendCommand(cmd)
                    Else
                        If showProgression = True Then
                            Dim la As New List(Of ObjectId)
                            la.Add(pl.Polyline.ObjectId())
                            DwgTools.ZoomObjects(New ObjectIdCollection(la.ToArray))
                            Dim messageWindow As New Views.CustomMessageBox(titleBoxMessage, "Poly Option failed with OriginID/DestId Not valid.")
                            AcCore.ShowModalWindow(messageWindow)
                        End If
                    End If
                Else 'remove the entity when not matching with the values of the options
                    ' Re-requesting for write upgrades the open mode of ent1, which was opened for
                    ' read above.
                    tr.GetObject(ent1.ObjectId, OpenMode.ForWrite)
                    ent1.Erase()
                End If
                tr.Commit()
            End Using
        Next


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveStretchOpts)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Non-stretch poly options whose conditions all fail are cleared: every non-erased entity
    ''' returned as inside the polyline is erased, and then the polyline itself. Larger outlines are
    ''' handled first.
    ''' </summary>
    Private Sub SolveFalsePolyOpts(OptSels As List(Of OptSel),
                                   Optional btr As BlockTableRecord = Nothing,
                                   Optional ByRef showProgression As Boolean = False)


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveFalsePolyOpts)} START", Nothing)
        Dim polyOpts As List(Of PolyOpt) = DwgTools.GetAllPolyOpts(btr, False, Nothing)
        Dim falsePolyOpts = polyOpts?.Where(Function(po) Not po.Stretch)?.OrderByDescending(Function(po) po.Area)?.ToList()
        ' An empty or null result returns early, so the END log line is not written in that case.
        If falsePolyOpts Is Nothing OrElse falsePolyOpts.Count = 0 Then
            Return
        End If
        For Each pl As PolyOpt In falsePolyOpts
            If pl.Polyline?.IsErased Then
                Continue For
            End If
            ' Any stops at the first true rule; an option with no conditions yields False and is
            ' therefore cleared.
            Dim trCondition = pl.Conditions.Any(Function(cond) OptionRule.SolveRule(OptSels, cond.Rule))
            If trCondition = False Then
                GetKeywordFromUser(showProgression, "3.Solve False Poly Options")
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    Dim ent1 As Polyline
                    ent1 = tr.GetObject(pl.Polyline.ObjectId, OpenMode.ForRead)
                    ' The IsErased filter drops contents already removed by a larger outline
                    ' processed earlier, so they are not erased a second time.
                    Dim e = From ent As Entity In DwgTools.GetAllInsidePline(ent1, btr, Nothing)
                            Where Not ent.IsErased
                    For Each ent1_ As Entity In e
                        Dim obj = tr.GetObject(ent1_.ObjectId, OpenMode.ForWrite)
                        obj.Erase()
                    Next
                    ' The polyline was opened for read, so it must be upgraded before Erase.
                    ent1.UpgradeOpen()
                    ent1.Erase()
                    tr.Commit()
                End Using
            End If
        Next


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveFalsePolyOpts)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Resolves true poly options in two passes over the same block record: copied polylines first,
    ''' then moved polylines, so that a copied polyline that also needs moving is moved after it
    ''' exists.
    ''' </summary>
    Private Sub SolveTruePolyOpts(OptSels As List(Of OptSel),
                                  Optional btr As BlockTableRecord = Nothing,
                                  Optional ByRef showProgression As Boolean = False,
                                  Optional ByVal titleBoxMessage As String = "")


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveTruePolyOpts)} START", Nothing)
        Dim polyOpts As List(Of PolyOpt) = DwgTools.GetAllPolyOpts(btr, False, Nothing)
        '-----------------------------------------------------------------------------------------------------
        '  firt check for copied PolyLines would solve the problem when the copied PolyLine need to be moved
        '-----------------------------------------------------------------------------------------------------
        SolveCopiedPolyOpts(btr, polyOpts, OptSels, showProgression, titleBoxMessage)
        '-----------------------------------------------------------------------------------------------------
        '  check for Moved Polylines
        '-----------------------------------------------------------------------------------------------------
        polyOpts = DwgTools.GetAllPolyOpts(btr, False, Nothing)
        ' The list is re-read before this call, so the move pass works on the drawing as the copy
        ' pass left it rather than on the earlier snapshot.
        SolveMovedPolyOpts(btr, polyOpts, OptSels, showProgression, titleBoxMessage)
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveTruePolyOpts)} END", Nothing)
    End Sub

End Module
