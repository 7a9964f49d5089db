Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Enums
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Acad.Common.ViewModel
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Module-level state shared by the preview commands and the palette, so only one preview session
''' exists at a time. ListPolyReview, PreviewListOptSel and BackupLayerForEntityNotMove must all
''' come from the same session.
''' </summary>
Public Module PreviewDrawingTool

    ''' <summary>
    ''' Read by GetRuleSolve in NextPreview, PreviousPreview and PromptUserToSelectDestPoly. It must
    ''' be set before PrepareData runs in PreviewAll mode, and left unchanged until every moved
    ''' review is undone.
    ''' </summary>
    Public PreviewListOptSel As List(Of OptSel)
    Public PaletteSetPreviewDrawing As PaletteSet = Nothing
    Public VisualPreviewDrawing As UcPreviewDrawing = Nothing
    ''' <summary>
    ''' Layers are locked only on the first NextPreview of a session. Only ClearData sets this back
    ''' to True.
    ''' </summary>
    Public PreviewFirstTime As Boolean = True
    Public ListPolyReview As List(Of PolyReview)
    ''' <summary>
    ''' Maps each greyed entity to the layer it had before greying. Filled by
    ''' SetGrayLayerForEntityNotMove and read by RestoreLayerForEntityNotMove.
    ''' </summary>
    Public BackupLayerForEntityNotMove As Dictionary(Of Entity, ObjectId)
    Public PreviewDrawingFullPath As String

    ''' <summary>
    ''' Prepare data for preview drawing palette
    ''' </summary>
    ''' <param name="listPolylineSelected"></param>
    ''' <param name="optSels"></param>
    ''' <returns></returns>
    Public Function PrepareData(listPolylineSelected As List(Of Polyline), optSels As List(Of OptSel), mode As PreviewMode) As Boolean

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(PrepareData)} START", Nothing)

        ' Initialize list to store the preview data structures
        ListPolyReview = New List(Of PolyReview)

        ' Retrieve all polyline options in the drawing
        Dim allPolyOpts As List(Of PolyOpt) = DwgTools.GetAllPolyOpts(Nothing, False, Nothing)

        ' Filter the polyline options for those intended to be stretched, ordered by area
        Dim listPolyOptStretch As List(Of PolyOpt) = allPolyOpts.Where(Function(po) po.Stretch).OrderBy(Function(po) po.Area).ToList()

        ' Filter the polyline options for those intended to be copied, ordered by area
        Dim listPolyOptCopy As List(Of PolyOpt) = allPolyOpts.Where(Function(po) po.IsCopy).OrderBy(Function(po) po.Area).ToList()

        ' Filter the polyline options that are neither intended to be stretched nor copied, ordered by area
        Dim listPolyOptStatic As List(Of PolyOpt) = allPolyOpts.Where(Function(po) Not po.IsCopy AndAlso Not po.Stretch).OrderBy(Function(po) po.Area).ToList()

        ' Combine all filtered polyline options into one list in the desired order
        Dim listPolyOpt As New List(Of PolyOpt)()
        ' Order matters because later reviews consult the ones added earlier (the ListPolyReview
        ' checks below and in CollectEntityMoveAndNotMove). Stretch outlines are classified before
        ' copy outlines, which come before static ones, and within each group the smallest area
        ' comes first.
        listPolyOpt.AddRange(listPolyOptStretch)
        listPolyOpt.AddRange(listPolyOptCopy)
        listPolyOpt.AddRange(listPolyOptStatic)

        ' The question about invalid handles is asked at most once per call. After Yes, later
        ' invalid handles pass without asking.
        Dim isPrompted As Boolean = False

        ' Loop through each polyline option to analyze entities and prepare the preview data
        For Each polyOpt As PolyOpt In listPolyOpt

            ' Create a new structure to hold the preview details for the current polyline option
            Dim previewRefs As New PolyReview(polyOpt.Polyline, polyOpt)

            ' Check if the polyline is among the selected polylines or if we are previewing all
            If mode = PreviewMode.PreviewAll OrElse (mode = PreviewMode.PreviewPartial AndAlso BelongToPolylineSelected(polyOpt, listPolylineSelected)) Then
                Dim entities As List(Of Entity) = DwgTools.GetAllInsidePline(polyOpt.Polyline, Nothing, Nothing)
                ' Nothing when no condition solves. In partial mode the first condition is
                ' returned without solving.
                Dim ruleSolve As PolyOptCond = GetRuleSolve(polyOpt, optSels, mode)
                Dim isRuleSolve = ruleSolve IsNot Nothing
                ' In partial mode every selected outline counts as solved, whatever the rule
                ' result.
                If mode = PreviewMode.PreviewPartial Then
                    isRuleSolve = True
                End If
                ' Collect entities that will move and those that will not based on the polyline's rule-solving conditions
                CollectEntityMoveAndNotMove(previewRefs, entities, optSels, isRuleSolve, mode)
                ' Set after classification, so reviews added later see this one as solved when
                ' they check ListPolyReview.
                previewRefs.RuleSolve = isRuleSolve
                previewRefs.IsCopy = polyOpt.IsCopy
                ' Add the prepared preview data for the current polyline option to the list
                ListPolyReview.Add(previewRefs)
                ' Handles are checked only when an actual condition was found. A partial-mode
                ' outline with no conditions skips the check.
                If Not isPrompted AndAlso isRuleSolve AndAlso ruleSolve IsNot Nothing Then
                    Dim originId = DwgTools.GetObjectIdByHandle(ruleSolve.OriginHandle, Nothing)
                    Dim destId = DwgTools.GetObjectIdByHandle(ruleSolve.DestinationHandle, Nothing)
                    If (Not originId.IsValid OrElse Not destId.IsValid) AndAlso MessageBox.Show("There are Poly options with invalid OriginID or DestID, Would you like to proceed?", "Poly Preview", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                        isPrompted = True
                    ElseIf Not originId.IsValid OrElse Not destId.IsValid Then
                        ' ListPolyReview keeps the reviews added so far when this returns False.
                        Return False
                    End If
                End If
            Else
                ' For polylines that are not among the selected ones, we just collect the entities without rule solving
                For Each entity In DwgTools.GetAllInsidePline(polyOpt.Polyline, Nothing, Nothing)
                    ' An entity already owned by an earlier solved review, as its outline or as a
                    ' moving entity, is not also listed as not moving, so it is not greyed. Only
                    ' reviews added before this one are checked.
                    If Not ListPolyReview.Any(Function(x) x.RuleSolve AndAlso (x.Polyline = entity OrElse x.ListEntityMove.Any(Function(y) y = entity))) Then
                        previewRefs.ListEntityNotMove.Add(entity)
                    End If
                Next
                previewRefs.RuleSolve = False
                ' Add the preview data for non-selected polylines to the list
                ListPolyReview.Add(previewRefs)
            End If
        Next

        ' Prompt the user to select a destination polyline if needed for further processing
        ' This is invoked when any solved polyline option has multiple conditions
        If ListPolyReview.Any(Function(x) x.PolyOption.Conditions.Count > 1 AndAlso x.RuleSolve) Then
            ' Runs only when some solved review still has more than one condition to choose from.
            Call PromptUserToSelectDestPoly(mode)
        End If


        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(PrepareData)} END", Nothing)

        Return True
    End Function

    ''' <summary>
    ''' Prompt the user to select a destination polyline if needed for further processing
    ''' </summary>
    ''' <param name="mode">The <see cref="PreviewMode"/> enumeration that indicates the current preview mode.</param>
    ''' <remarks>
    ''' This method is called when the <see cref="PrepareData"/> method encounters a situation where the user needs to select a destination polyline for further processing.
    ''' </remarks>
    Private Sub PromptUserToSelectDestPoly(mode As PreviewMode)

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(PromptUserToSelectDestPoly)} START", Nothing)

        ' A picked label that cannot be read skips only that choice. Any other exception ends the
        ' loop for all remaining options. It is only logged, and the options already narrowed
        ' keep their new conditions.
        Try
            ' Retrieve the list of PolyOpt objects that have more than one condition and are ready for rule solving
            Dim listPolyOpt As List(Of PolyOpt) = ListPolyReview.Where(Function(x) x.PolyOption.Conditions.Count > 1 AndAlso x.RuleSolve).Select(Function(y) y.PolyOption).ToList()

            ' Loop through each PolyOpt object to process its conditions
            For Each polyOpt As PolyOpt In listPolyOpt
                ' Initialize a collection to hold conditions that satisfy the current rule solve criteria
                Dim listCond As New ObservableCollection(Of PolyOptCond)
                ' In partial mode every condition stays a candidate. Otherwise a condition is kept
                ' only if its rule solves against PreviewListOptSel, not against the selections
                ' passed to PrepareData.
                For Each cond As PolyOptCond In polyOpt.Conditions
                    If mode = PreviewMode.PreviewPartial Then
                        listCond.Add(cond)
                    Else
                        If OptionRule.SolveRule(PreviewListOptSel, cond.Rule) Then
                            listCond.Add(cond)
                        End If
                    End If
                Next
                ' If there are any conditions that satisfy the criteria, update the PolyOpt's conditions
                If listCond.Count > 0 Then
                    ' If no condition matches, the original conditions are left untouched.
                    polyOpt.Conditions.Clear()
                    polyOpt.Conditions = listCond
                End If

                ' If more than one condition satisfies the criteria, prompt the user to select a destination polyline
                If listCond.Count > 1 Then
                    ' Refresh the polyline option labels to ensure they are up-to-date before user selection
                    DwgTools.RefreshPolyOptLabel(polyOpt, False, Nothing)

                    ' Focus on the AutoCAD document window to get the user's attention
                    Dim cadDoc As Document = Application.DocumentManager.MdiActiveDocument
                    ' Focus moves to the drawing so the selection prompt gets the user's input
                    ' instead of the palette.
                    cadDoc.Window.Focus()

                    ' Prompt the user to select the label of the destination option
                    ' User selection input
                    Dim userSelPolyId As ObjectId = UserInput.SelectArc()

                    ' If nothing is selected, continue with the next option
                    If userSelPolyId.IsNull Then
                        ' With nothing picked, all matching conditions remain. Later lookups then
                        ' take the first one in collection order.
                        Continue For
                    End If

                    ' Defaults
                    Dim defRule As String = ""
                    Dim defOriginHandle As String = ""
                    Dim defDestinationHandle As String = ""

                    ' Read the option stored on the selected label
                    Try
                    Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                        ' The picked label must carry the label dictionary and condition xrecord.
                        ' If either is missing, GetAt throws and the catch below skips only this
                        ' choice.
                        Dim selObj As DBObject = tr.GetObject(userSelPolyId, OpenMode.ForRead)
                        Dim dictExt As DBDictionary = tr.GetObject(selObj.ExtensionDictionary, OpenMode.ForRead)
                        Dim labelDictId As ObjectId = dictExt.GetAt(GarbeRenDefaults.PolyOptionLabelDictName)
                        Dim labelDict As DBDictionary = tr.GetObject(labelDictId, OpenMode.ForRead)
                        Dim xrecId As ObjectId = labelDict.GetAt(GarbeRenDefaults.PolyOptConditionXrecName)
                        Dim xrec As Xrecord = tr.GetObject(xrecId, OpenMode.ForRead)

                        ' The first value is the rule string
                        defRule = xrec.Data.AsArray.ElementAt(0).Value

                        ' The second and third values are the origin and destination objects
                        If Not xrec.Data.AsArray.Count < 3 Then
                            ' Values 1 and 2 hold ObjectIds. They are turned into handle strings
                            ' because conditions store their markers as handles.
                            Dim originObjId As ObjectId = xrec.Data.AsArray.ElementAt(1).Value
                            Dim originObj As DBObject = tr.GetObject(originObjId, OpenMode.ForRead)
                            defOriginHandle = originObj.Handle.ToString()
                            Dim destObjId As ObjectId = xrec.Data.AsArray.ElementAt(2).Value
                            Dim destObj As DBObject = tr.GetObject(destObjId, OpenMode.ForRead)
                            defDestinationHandle = destObj.Handle.ToString()
                        End If
                    End Using
                    Catch ex As Exception
                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                    End Try

                    ' Find the first option that matches the selected option from the user input
                    Dim firstOption = polyOpt.Conditions.Where(Function(x) x.Rule = defRule AndAlso x.OriginHandle = defOriginHandle AndAlso x.DestinationHandle = defDestinationHandle).FirstOrDefault()

                    ' Delete the poly option label
                    DwgTools.DeleteOptionLabels(CStr(GarbeRenDefaults.PolyOptionLabelDictName), Nothing, Nothing)

                    ' If there is default rule found then set it as solved
                    If firstOption IsNot Nothing Then
                        ' Narrowing to one condition makes every later GetRuleSolve call return
                        ' the user's choice.
                        polyOpt.Conditions.Clear()
                        polyOpt.Conditions.Add(firstOption)
                    End If
                End If
            Next

        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)

        End Try

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(PromptUserToSelectDestPoly)} END", Nothing)

    End Sub

    ''' <summary>
    ''' Collects entities that will be moved and those that will not be moved
    ''' This is used for expanding and shrinking the polyline.
    ''' </summary>
    ''' <param name="polyReview">The <see cref="PolyReview"/> object to store the results.</param>
    ''' <param name="entities">The list of <see cref="Entity"/> objects to process.</param>
    ''' <param name="optSels">The list of <see cref="OptSel"/> objects that contain the selected options.</param>
    ''' <param name="ruleSolve">Whether a rule has been solved for the polyline.</param>
    ''' <param name="mode">The <see cref="PreviewMode"/> enumeration that indicates the current preview mode.</param>
    ''' <remarks>
    ''' This method is called from the <see cref="PrepareData"/> method.
    ''' </remarks>
    Private Sub CollectEntityMoveAndNotMove(ByRef polyReview As PolyReview, entities As List(Of Entity), optSels As List(Of OptSel), ruleSolve As Boolean, mode As PreviewMode)

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(CollectEntityMoveAndNotMove)} START", Nothing)

        ' An entity whose classification throws is kept fixed, and the remaining entities are
        ' still classified.
        Try

            If ruleSolve Then
                ' This transaction only reads and is never committed. Disposing it discards it
                ' without changing the drawing.
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    For Each entity As Entity In entities
                        Try
                        ' Stays Nothing when the entity carries no object option data, and such an
                        ' entity is free to move.
                        Dim po As ObjectOpt = Nothing

                        ' Check a few conditions before proceeding with retrieving objectoption.
                        If entity.IsErased OrElse
                           entity.IsAProxy OrElse
                           DwgTools.IsAnchored(entity) OrElse
                           DwgTools.IsOptionDatum(tr, entity) OrElse
                           IsPolyLine(tr, entity) Then
                            ' Erased, proxy, anchored and datum entities stay in place. So do
                            ' other rule outlines, so that an outline never moves its neighbour.
                            polyReview.ListEntityNotMove.Add(entity)
                            Continue For
                        End If

                        ' If entity has no object options, then entity can be moved
                        If Not entity.ExtensionDictionary.IsNull Then

                            ' Try getting the object options
                            Dim dictOO As DBDictionary = tr.GetObject(entity.ExtensionDictionary, OpenMode.ForRead)

                            If dictOO.Contains(GarbeRenDefaults.ObjectOptDictName) Then

                                po = New ObjectOpt

                                ' Get rules
                                Dim rootId As ObjectId = dictOO.GetAt(GarbeRenDefaults.ObjectOptDictName)
                                Dim rootDict As DBDictionary = tr.GetObject(rootId, OpenMode.ForRead)
                                Dim xrecId As ObjectId = rootDict.GetAt(GarbeRenDefaults.ObjectOptXrecName)
                                Dim xrec As Xrecord = tr.GetObject(xrecId, OpenMode.ForRead)

                                ' Get the first value which is rule string
                                po.Rule = xrec.Data.AsArray.ElementAt(0).Value
                                ' The second value, when stored, is the else-if rule
                                If xrec.Data.AsArray.Count > 1 Then po.ElseIfRule = xrec.Data.AsArray.ElementAt(1).Value

                            End If

                        End If

                        ' If mode is preview partial, entities with object options are not moved
                        If po IsNot Nothing AndAlso mode = PreviewMode.PreviewPartial Then
                            ' In partial mode, entities with object options never move.
                            polyReview.ListEntityNotMove.Add(entity)
                            Continue For
                        End If

                        ' An entity with an object option moves only if its rule solves or,
                        ' failing that, its else-if rule solves.
                        If po IsNot Nothing AndAlso Not OptionRule.SolveRule(optSels, po.Rule) Then
                            If Not OptionRule.SolveRule(optSels, po.ElseIfRule) OrElse String.IsNullOrEmpty(po.ElseIfRule) Then
                                polyReview.ListEntityNotMove.Add(entity)
                                Continue For
                            End If
                        End If

                        ' An entity that an earlier review already fixed stays fixed here too. The
                        ' comparison is by Id, so separate Entity instances of the same object
                        ' match.
                        If ListPolyReview.Any(Function(x) x.ListEntityNotMove.Any(Function(e) e.Id = entity.Id)) Then
                            polyReview.ListEntityNotMove.Add(entity)
                        Else
                            polyReview.ListEntityMove.Add(entity)
                        End If
                        Catch ex As Exception
                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                            polyReview.ListEntityNotMove.Add(entity)
                        End Try

                    Next

                End Using

            Else
                ' In an unsolved outline nothing moves.
                For Each entity In entities
                    polyReview.ListEntityNotMove.Add(entity)
                Next
            End If

        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(CollectEntityMoveAndNotMove)} END", Nothing)

    End Sub

    ''' <summary>
    ''' True for a closed polyline whose area rounds to a nonzero whole number and that has at least
    ''' one condition. An area of 0.4 rounds to 0, so such a polyline is not counted. Any failure
    ''' returns False.
    ''' </summary>
    Private Function IsPolyLine(tr As Transaction, ent As Entity) As Boolean

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(IsPolyLine)} START", Nothing)
        Try
            Dim dbObj = tr.GetObject(ent.ObjectId, OpenMode.ForRead)
            If TypeOf dbObj Is Polyline Then
                Dim poly = DirectCast(dbObj, Polyline)
                Dim pOpt = DwgTools.GetPolyOpt(poly, Nothing)
                If poly.Closed And CLng(poly.Area) And pOpt.Conditions.Count > 0 Then
                    Return True
                End If
            End If
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            Return False
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Solve rule and get the first rule that is met
    ''' </summary>
    ''' <param name="polyOpt">The <see cref="PolyOpt"/> object to process.</param>
    ''' <param name="optSels">The list of <see cref="OptSel"/> objects that contain the selected options.</param>
    ''' <param name="mode">The preview mode.</param>
    ''' <returns>
    ''' The <see cref="PolyOptCond"/> object that has been solved.
    ''' </returns>
    Private Function GetRuleSolve(polyOpt As PolyOpt, optSels As List(Of OptSel), mode As String) As PolyOptCond

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(GetRuleSolve)} START", Nothing)

        ' Conditions are tried in collection order and the first one that solves wins. The order
        ' of Conditions therefore decides between overlapping rules.
        Dim ruleSolve As PolyOptCond = Nothing

        ' Resolving the rule here means that when the entity can be moved, only one rule is fit (first fit rule, basically)
        For Each poc As PolyOptCond In polyOpt.Conditions

            ' If preview partial, then select the first condition
            If mode = 2 Then
                Return poc
            End If

            ' If preview all, then find the solved rule
            If OptionRule.SolveRule(optSels, poc.Rule) Then

                ' Found the solved rule, then return solved rule
                ruleSolve = poc
                Exit For
            End If
        Next

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(GetRuleSolve)} END", Nothing)

        Return ruleSolve

    End Function

    ''' <summary>
    ''' Check if the polyline belongs to the list of polyline selected
    ''' </summary>
    ''' <param name="polyOpt">The <see cref="PolyOpt"/> object to process.</param>
    ''' <param name="listPolylineSelected">The list of selected polylines.</param>
    ''' <returns>
    ''' True if the polyline belongs to the list of selected polylines, otherwise False.
    ''' </returns>
    Private Function BelongToPolylineSelected(polyOpt As PolyOpt, listPolylineSelected As List(Of Polyline)) As Boolean

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(BelongToPolylineSelected)} START", Nothing)

        Try
            ' Matched by ObjectId, so a different Entity instance of the same polyline still
            ' counts as selected.
            Dim isBelongListPolylineSelected = listPolylineSelected.Any(Function(p) p.Id = polyOpt.Polyline.Id)
            If isBelongListPolylineSelected Then
                Return True
            End If
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Move to the next preview
    ''' </summary>
    ''' <param name="polyReview">The <see cref="PolyReview"/> object to process.</param>
    ''' <param name="mode">The preview mode.</param>
    ''' <remarks>
    ''' This method is called when the user clicks on the "Next" button in the preview drawing palette.
    ''' </remarks>
    Public Sub NextPreview(ByRef polyReview As PolyReview, mode As String)
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(NextPreview)} START", Nothing)

        Try
            ' The palette is modeless, so the document has to be locked before the drawing can be
            ' changed from here.
            Using lock As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument()

                ' Lock the layers on first preview
                If PreviewFirstTime = True Then
                    ' Layers are locked once per session, before the first move.
                    DwgTools.LockLayers(Nothing, False, Nothing)
                End If

                ' Refresh the polyline option labels to ensure they are up-to-date before user selection
                DwgTools.RefreshPolyOptLabel(polyReview.PolyOption, False, Nothing)

                ' Get the rule solve
                Dim ruleSolve = GetRuleSolve(polyReview.PolyOption, PreviewListOptSel, mode)

                ' Get the origin and destination object IDs based on their handles
                Dim originId = If(ruleSolve Is Nothing, ObjectId.Null, DwgTools.GetObjectIdByHandle(ruleSolve.OriginHandle, Nothing))
                Dim destId = If(ruleSolve Is Nothing, ObjectId.Null, DwgTools.GetObjectIdByHandle(ruleSolve.DestinationHandle, Nothing))

                ' Proceed if both object IDs are valid
                If originId.IsValid AndAlso destId.IsValid Then
                    Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

                        ' Open the origin and destination block references
                        Dim origin As BlockReference = tr.GetObject(originId, OpenMode.ForRead)
                        Dim dest As BlockReference = tr.GetObject(destId, OpenMode.ForRead)

                        ' Create a point based on the origin block reference's position
                        Dim originPoint As New Point3d(origin.Position.X, origin.Position.Y, 0)

                        ' Create a vector pointing from the origin point to the destination block reference's position
                        Dim vectorToDest As New Vector3d()
                        vectorToDest = originPoint.GetVectorTo(New Point3d(dest.Position.X, dest.Position.Y, 0))

                        ' Initialize a list for entities unable to be transformed
                        Dim entitiesNotMove As New List(Of Entity)

                        ' Iterate through entities to be moved
                        For Each ent As Entity In polyReview.ListEntityMove

                            ' Skip if the entity is marked as erased
                            If ent.IsErased Then Continue For

                            ' Define bounding box points for the entity
                            Dim minPt2d As New Point2d(ent.GeometricExtents.MinPoint.X, ent.GeometricExtents.MinPoint.Y)
                            Dim maxPt2d As New Point2d(ent.GeometricExtents.MaxPoint.X, ent.GeometricExtents.MaxPoint.Y)

                            ' Open the entity for write access
                            tr.GetObject(ent.ObjectId, OpenMode.ForWrite)

                            ' Check if the entity and polyline boundaries interact
                            If DwgTools.InsidePline(minPt2d, polyReview.Polyline) AndAlso DwgTools.InsidePline(maxPt2d, polyReview.Polyline) Then
                                ' If the entity is inside the polyline, move it
                                ent.TransformBy(Matrix3d.Displacement(vectorToDest))
                            Else
                                ' If the entity is not within the polyline, add it to the list of entities not moved
                                entitiesNotMove.Add(ent)
                            End If

                        Next
                        ' Removal happens after the loop because changing a list during For Each
                        ' over it throws. Removed entities are also skipped by PreviousPreview,
                        ' which only moves what stays in ListEntityMove.
                        For Each ent As Entity In entitiesNotMove
                            polyReview.ListEntityMove.Remove(ent)
                        Next

                        ' Set the 'Previewed' flag to indicate that this review has been processed
                        polyReview.Previewed = True

                        ' Commit the transaction to apply the changes
                        tr.Commit()

                        ' Refresh AutoCAD to show the updated drawing
                        HostApplicationServices.WorkingDatabase.TransactionManager.QueueForGraphicsFlush()
                    End Using
                Else
                    ' Even if there's no valid transformation, mark the polyline as previewed to maintain consistency in the preview sequence
                    polyReview.Previewed = True
                End If

                ' Cleared even when the markers are invalid, so later calls do not lock layers
                ' again.
                PreviewFirstTime = False

            End Using

        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)

        End Try

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(NextPreview)} END", Nothing)

    End Sub

    ''' <summary>
    ''' Move to the previous preview
    ''' </summary>
    ''' <param name="polyReview">The <see cref="PolyReview"/> object to process.</param>
    ''' <param name="mode">The preview mode.</param>
    ''' <remarks>
    ''' This method is called when the user clicks on the "Previous" button in the preview drawing palette.
    ''' </remarks>
    Public Sub PreviousPreview(ByRef polyReview As PolyReview, mode As String)

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(PreviousPreview)} START", Nothing)

        Try
            Using lock As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument()
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

                    ' Refresh the polyline option labels to ensure they are up-to-date before user selection
                    DwgTools.RefreshPolyOptLabel(polyReview.PolyOption, False, Nothing)

                    For Each ent As Entity In polyReview.ListEntityMove
                        If ent.IsErased Then Continue For
                        ' The rule is solved again on the way back. PreviewListOptSel and the
                        ' conditions must match what NextPreview used, or the markers and vector
                        ' differ and entities do not return to where they were.
                        Dim ruleSolve As PolyOptCond = GetRuleSolve(polyReview.PolyOption, PreviewListOptSel, mode)
                        Dim dest As BlockReference = tr.GetObject(DwgTools.GetObjectIdByHandle(ruleSolve.DestinationHandle, Nothing), OpenMode.ForRead)
                        Dim origin As BlockReference = tr.GetObject(DwgTools.GetObjectIdByHandle(ruleSolve.OriginHandle, Nothing), OpenMode.ForRead)

                        ' Create a point based on the destination block reference's position
                        Dim originPoint As New Point3d(dest.Position.X, dest.Position.Y, 0)

                        ' Create a vector pointing from the destination point back to the origin block reference's position
                        Dim vectorToDest As New Vector3d()
                        ' This is the reverse of NextPreview, from destination to origin. With the
                        ' markers above it is (-30,-20,0).
                        vectorToDest = originPoint.GetVectorTo(New Point3d(origin.Position.X, origin.Position.Y, 0))

                        ' Open the entity for write access and move it back
                        tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                        ent.TransformBy(Matrix3d.Displacement(vectorToDest))

                    Next

                    ' Cleared so RestorePreview does not undo this review a second time.
                    polyReview.Previewed = False
                    tr.Commit()
                    HostApplicationServices.WorkingDatabase.TransactionManager.QueueForGraphicsFlush()
                End Using
            End Using

        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            ' A failed undo also clears the flag, so RestorePreview will not retry this review.
            polyReview.Previewed = False

        End Try

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(PreviousPreview)} END", Nothing)

    End Sub

    ''' <summary>
    ''' Restores the preview to the original state.
    ''' </summary>
    ''' <param name="mode">The preview mode.</param>
    Public Sub RestorePreview(mode As String)

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(RestorePreview)} START", Nothing)

        Try

            Try
                Dim listPreviewed As List(Of PolyReview) = ListPolyReview.Where(Function(p) p.RuleSolve AndAlso p.Previewed).ToList()
                ' Reversed so the most recently previewed outline is undone first, in the opposite
                ' order of the forward moves.
                listPreviewed.Reverse()

                For Each polyReview In listPreviewed
                    PreviousPreview(polyReview, mode)
                Next
                ' Layers are restored after every move has been undone. This needs
                ' SetGrayLayerForEntityNotMove to have run in this session.
                RestoreLayerForEntityNotMove()
                ' Only the review list is reset here. BackupLayerForEntityNotMove keeps its
                ' entries until the palette is opened again.
                ListPolyReview = New List(Of PolyReview)

            Catch ex As Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            End Try


        Finally

        End Try

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(RestorePreview)} END", Nothing)

    End Sub

    ''' <summary>
    ''' Allow the user to see how the additional elements that they add can be extended without changing the original poly rules.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AddNewElementPreview()
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(AddNewElementPreview)} START", Nothing)
        Try
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            doc.Window.Focus()
            '1 - Prompt users to choose the linework
            Dim selNewEnts As List(Of Entity) = UserInput.SelectEntities(True, Nothing, False, True)
            ' Cancelling either selection ends quietly and adds nothing.
            If selNewEnts Is Nothing OrElse selNewEnts.Count < 1 Then Exit Sub
            '2- Prompt users to choose the object to associate with the previous selection
            Dim selBaseEnt As Entity = UserInput.SelectEntity("Select the object to associate with the previous selection", True, True)
            If selBaseEnt Is Nothing Then Exit Sub
            '3- Update the new entities to the list
            UpdateNewEntityToPoly(selNewEnts, selBaseEnt)
            '4- Display a message to inform users that the update has been successful
            MessageBox.Show("The new object (s) have been added successfully.", "Poly Option Test Solve", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(AddNewElementPreview)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Find that belongs to polyDest and add them to the list of polyDest.
    ''' </summary>
    ''' <param name="selNewEnts"></param>
    ''' <param name="selBaseEnt"></param>
    Private Sub UpdateNewEntityToPoly(selNewEnts As List(Of Entity), selBaseEnt As Entity)
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(UpdateNewEntityToPoly)} START", Nothing)
        Try
            ' Matched by instance equality, not Id. New entities go into every review whose moving
            ' list holds the base object. Duplicates are not filtered here, and
            ' ValidateSelNewEntity covers that check.
            Dim filteredList = From p In ListPolyReview
                               Where p.ListEntityMove.Any(Function(e) e = selBaseEnt)
            For Each poly In filteredList
                For Each selNewEnt As Entity In selNewEnts
                    poly.ListEntityMove.Add(selNewEnt)
                Next
            Next
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(UpdateNewEntityToPoly)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Validates the selected object in the list of polyLines
    ''' </summary>
    ''' <param name="selBaseEnt">The <see cref="Entity"/> object that was selected by the user.</param>
    Public Function ValidateSelBaseEntity(selBaseEnt As Entity) As Boolean
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(ValidateSelBaseEntity)} START", Nothing)

        Try
            Dim polys = From p In ListPolyReview
                        Where p.ListEntityMove.Any(Function(e) e = selBaseEnt)

            ' The query is never Nothing. Count runs it, and zero means the base object moves in
            ' no review.
            If polys Is Nothing OrElse polys.Count = 0 Then
                MessageBox.Show("The selected item is not valid", "Poly Option Test Solve", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
            Return True
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validates the selected entities are not overlapped with the existing entities in the PolyOpt List
    ''' </summary>
    ''' <param name="selNewEnt">The <see cref="Entity"/> that was selected by the user.</param>

    Public Function ValidateSelNewEntity(selNewEnt As Entity) As Boolean
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(ValidateSelNewEntity)} START", Nothing)
        ' Rejects an entity that already moves in any review.
        If ListPolyReview.Any(Function(p) p.ListEntityMove.Any(Function(e) e = selNewEnt)) Then
            Return False
        End If
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(ValidateSelNewEntity)} END", Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Open palette test solve poly option
    ''' </summary>
    ''' <param name="vm"></param>
    Public Sub OpenPaletteTestSolvePolyOption(vm As PreviewDrawingViewModel)

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(OpenPaletteTestSolvePolyOption)} START", Nothing)

        ' Each call builds a new palette and view.
        VisualPreviewDrawing = New UcPreviewDrawing(vm)
        ' A fixed Guid lets AutoCAD keep this palette's position and size between sessions.
        PaletteSetPreviewDrawing = New PaletteSet("Test Solve Poly Option", New Guid("54360642-A307-4B51-A46D-1FC3E14140CD"))

        PaletteSetPreviewDrawing.AddVisual("Test Solve Poly Option", VisualPreviewDrawing)

        ' Set docking to left
        PaletteSetPreviewDrawing.Dock = DockSides.Left

        ' Enable docking
        PaletteSetPreviewDrawing.DockEnabled = DockSides.Left

        ' Set override default size & make visible
        PaletteSetPreviewDrawing.Size = New System.Drawing.Size(243, 756)

        ' Make sure it is visible
        PaletteSetPreviewDrawing.Visible = True

        'Set Grey layer for entities which are not affected on reviewing poly
        SetGrayLayerForEntityNotMove()

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(OpenPaletteTestSolvePolyOption)} END", Nothing)

    End Sub
    Private Sub SetGrayLayerForEntityNotMove()

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(SetGrayLayerForEntityNotMove)} START", Nothing)
        Try
            ' A new backup replaces the old one on every call. Any earlier greyed layers must be
            ' restored before this runs again.
            BackupLayerForEntityNotMove = New Dictionary(Of Entity, ObjectId)

            Using DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument

                ' Retrieve the ObjectId of the specified layer in the drawing database.
                Dim layerID As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.TestPreviewPolyLayerName)
                ' Create a new layer if the layer does not exist and set it to the specified layer ID.
                If Not layerID.IsValid Then layerID = DwgTools.CreateLayer(GarbeRenDefaults.TestPreviewPolyLayerName, GarbeRenDefaults.TestPreviewPolyLayerColor.ColorIndex, "", False, Nothing)

                ' Filter the review items to include only those whose rule is not solved.
                For Each ent In ListPolyReview.Where(Function(x) Not x.RuleSolve).ToList
                    ' Only outlines whose rule did not solve are greyed, along with their
                    ' contents.
                    For Each entityNotMove In ent.ListEntityNotMove
                        Try
                            ' Skip this entity if it belongs to a solved review item.
                            If ListPolyReview.Any(Function(p) p.RuleSolve AndAlso (p.Polyline = entityNotMove OrElse p.ListEntityMove.Any(Function(y) y = entityNotMove))) Then
                                Continue For
                            End If
                            ' Start a transaction and open the entity for writing.
                            Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                                ' One transaction per entity, so one failure does not undo the
                                ' others. The original layer is stored before it is replaced.
                                Dim ent1 As Entity = tr.GetObject(entityNotMove.ObjectId, OpenMode.ForWrite)
                                ' Keys must be unique. An entity listed under two unsolved
                                ' outlines throws here on its second visit; the catch logs this
                                ' and its first backup is kept.
                                BackupLayerForEntityNotMove.Add(ent1, ent1.LayerId)
                                ent1.LayerId = layerID
                                tr.Commit()
                                HostApplicationServices.WorkingDatabase.TransactionManager.QueueForGraphicsFlush()
                            End Using
                        Catch ex As Exception
                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                        End Try
                    Next
                    Try
                        ' Start a transaction to modify the layer of the polyline associated with the review item.
                        Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                            ' The unsolved outline itself is greyed as well. A duplicate key here
                            ' is caught the same way.
                            Dim ent1 As Entity = tr.GetObject(ent.Polyline.ObjectId, OpenMode.ForWrite)
                            BackupLayerForEntityNotMove.Add(ent1, ent1.LayerId)
                            ent1.LayerId = layerID
                            tr.Commit()
                            HostApplicationServices.WorkingDatabase.TransactionManager.QueueForGraphicsFlush()
                        End Using
                    Catch ex As Exception
                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                    End Try
                Next
            End Using
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(SetGrayLayerForEntityNotMove)} END", Nothing)
    End Sub
    Private Sub RestoreLayerForEntityNotMove()

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(RestoreLayerForEntityNotMove)} START", Nothing)
        Try
            Using DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument
                ' If the backup was never created, this loop throws into the outer catch and no
                ' layer changes.
                For Each entity In BackupLayerForEntityNotMove
                    Try
                        Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                            ' Reopened by ObjectId, so the stored Entity only serves as the key.
                            Dim ent1 As Entity = tr.GetObject(entity.Key.ObjectId, OpenMode.ForWrite)
                            ent1.LayerId = entity.Value
                            tr.Commit()
                            HostApplicationServices.WorkingDatabase.TransactionManager.QueueForGraphicsFlush()
                        End Using
                    Catch ex As Exception
                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                    End Try
                Next
            End Using
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try
        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(RestoreLayerForEntityNotMove)} END", Nothing)

    End Sub

    Public Sub ClearData()

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(ClearData)} START", Nothing)

        PreviewListOptSel = Nothing
        PreviewDrawingFullPath = ""
        PreviewFirstTime = True
        ' VisualPreviewDrawing must already exist, because it is dereferenced here.
        VisualPreviewDrawing.DataContext = Nothing
        ' Only the reference is dropped. The palette is not hidden here, and ListPolyReview and
        ' the layer backup are not cleared.
        PaletteSetPreviewDrawing = Nothing

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(ClearData)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Check whether other commands can be executed while the preview drawing palette is open
    ''' </summary>
    Public Sub IsOtherCommandExecutable(isAlwaysUnavailable As Boolean, ByRef isAvailable As Boolean)

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(IsOtherCommandExecutable)} START", Nothing)

        ' The default is available. It changes only while the palette is visible.
        isAvailable = True

        ' If palette is not visible or nothing is loaded, then returns immediately
        If PaletteSetPreviewDrawing Is Nothing OrElse
           PaletteSetPreviewDrawing.Visible = False Then
            Return
        End If

        ' Check if palette is currently showing for modification
        If Not isAlwaysUnavailable Then

            ' With no view model, commands stay available.
            Dim vm = TryCast(VisualPreviewDrawing.DataContext, PreviewDrawingViewModel)

            ' Check if document is the same
            If vm IsNot Nothing AndAlso vm.DocumentName <> Application.DocumentManager.MdiActiveDocument.Name Then
                isAvailable = False
            End If

        Else
            ' A caller asking for always-unavailable is blocked whenever the palette is visible.
            isAvailable = False
        End If


        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(IsOtherCommandExecutable)} END", Nothing)

    End Sub

    ''' <summary>
    ''' Hide the palette set preview drawing if it is visible
    ''' </summary>
    Public Sub HidePaletteSetPreviewDrawing()

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(HidePaletteSetPreviewDrawing)} START", Nothing)

        ' Does nothing if the palette was never opened or was cleared by ClearData.
        If PaletteSetPreviewDrawing IsNot Nothing Then
            PaletteSetPreviewDrawing.Visible = False
        End If

        LogService._logger.LogInformation($"{NameOf(PreviewDrawingTool)}.{NameOf(HidePaletteSetPreviewDrawing)} END", Nothing)

    End Sub


End Module
