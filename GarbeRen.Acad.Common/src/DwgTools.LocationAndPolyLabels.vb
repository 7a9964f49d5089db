' Draws option labels into model space for two kinds of options: location options, whose
' conditions link an origin block reference to a destination block reference, and polyline
' options. The batch methods switch the working database, make sure the label and title layers
' exist, look up the two arc linetypes, then open one transaction on model space and pass each
' selected option to the per-option adder. The refresh methods first delete existing labels and
' then redraw a single option. The per-option adders loop over conditions, skip any whose handles
' do not resolve, and leave the drawing to the tool classes.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.Filters
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Logging

Partial Public Module DwgTools

#Region "Add Location Optional Label(s)"

    ''' <summary>
    ''' When ObjIds is Nothing every location option is labelled, otherwise only those whose entity
    ''' ObjectId appears in the list. ErrorsOnly sends the labels to the error layer and passes the
    ''' flag on to the option query and the label drawing.
    ''' </summary>
    Public Sub AddAllLocationOptLabels(ByVal ObjIds As List(Of ObjectId), Optional ByVal ErrorsOnly As Boolean = False, Optional ByVal db As Database = Nothing)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllLocationOptLabels)} START")

        Using New WaitCursor()

            Dim db_ As Database = Nothing
            Try

                ' The returned database is kept in db_ so the Finally block can switch back to it
                ' even after an AutoCAD exception.
                db_ = SetWorkingDatabase(db) ' MODEL space layers no DXF ok

                ' Layer Standards
                Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
                ' An invalid id means the layer was not found, so it is created with the default
                ' colour index.
                If Not LabelLayerId.IsValid Then
                    LabelLayerId = DwgTools.CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, , , HostApplicationServices.WorkingDatabase)
                End If
                ' The standard label layer is still ensured above, but in error mode its id is
                ' replaced by the error layer's id, so every label from this run lands on the
                ' error layer.
                If ErrorsOnly = True Then
                    LabelLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.ErrorOptLabelLayerName)
                    If Not LabelLayerId.IsValid Then
                        LabelLayerId = DwgTools.CreateLayer(GarbeRenDefaults.ErrorOptLabelLayerName, GarbeRenDefaults.ErrorOptLabelLayerColor.ColorIndex, , , HostApplicationServices.WorkingDatabase)
                    End If
                End If

                ' Linetypes
                Dim ArcLinetypeL2R As ObjectId = GetLineTypeId(GarbeRenDefaults.PolyOptArcLinetypeL2R, HostApplicationServices.WorkingDatabase)
                Dim ArcLinetypeR2L As ObjectId = GetLineTypeId(GarbeRenDefaults.PolyOptArcLinetypeR2L, HostApplicationServices.WorkingDatabase)

                ' Add Optional Labels
                Dim allLocationOpts As List(Of LocationOpt) = GetAllLocationOpt(, ErrorsOnly, db)
                ' One transaction covers all options and is committed once at the end; if an
                ' exception escapes the loop, the transaction is disposed without Commit and none
                ' of this run's labels are kept.
                Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
                    For Each opt In allLocationOpts
                        ' An empty but non-Nothing list matches nothing, so no labels are added;
                        ' Nothing is the only way to select every option.
                        If ObjIds Is Nothing OrElse ObjIds.Where(Function(x) x = opt.Ent.ObjectId).Count > 0 Then ' only add those on the list
                            AddLocationOptLabel(opt, ms, tr, LabelLayerId, ArcLinetypeL2R, ArcLinetypeR2L, ErrorsOnly, HostApplicationServices.WorkingDatabase)
                            ' Runs once for each labelled option, after all of that option's
                            ' condition labels have been added.
                            SetDefaultAutoCAD_Colors()
                        End If
                    Next
                    tr.Commit()
                End Using

            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Finally
                ' Runs whether or not the body threw, so a caller-supplied database never stays
                ' the working database.
                db_ = SetWorkingDatabase(db_) ' recover working database
            End Try

        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllLocationOptLabels)} END")

    End Sub

    ''' <summary>
    ''' Unlike the batch method, this does not change the working database, falls back to the active
    ''' document's database, and always uses the normal label layer, never the error layer.
    ''' </summary>
    Public Sub RefreshLocationOptLabel(ByVal opt As LocationOpt, Optional ByVal db As Database = Nothing)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshLocationOptLabel)} START")

        If db Is Nothing Then db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

        ' Layer Standards
        Dim LabelLayerId As ObjectId = GetLayerId(db, GarbeRenDefaults.OptionLabelLayerName)
        If Not LabelLayerId.IsValid Then
            LabelLayerId = DwgTools.CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, , , db)
        End If

        ' Linetypes
        Dim ArcLinetypeL2R As ObjectId = GetLineTypeId(GarbeRenDefaults.PolyOptArcLinetypeL2R, db)
        Dim ArcLinetypeR2L As ObjectId = GetLineTypeId(GarbeRenDefaults.PolyOptArcLinetypeR2L, db)

        ' Runs before the transaction opens, so the old labels are gone before the redraw and the
        ' option is not labelled twice.
        DeleteOptionLabels(GarbeRenDefaults.LocationOptionLabelDictName, , db)

        Using tr = db.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            ' The try sits inside the transaction so Commit is still reached if drawing the label
            ' throws an AutoCAD exception.
            Try
                AddLocationOptLabel(opt, ms, tr, LabelLayerId, ArcLinetypeL2R, ArcLinetypeR2L, , db)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
            tr.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshLocationOptLabel)} END")

    End Sub

    ''' <summary>
    ''' Draws one label per condition whose origin and destination block references both resolve and
    ''' sit at different XY positions. For each condition it checks the handles, opens both
    ''' references for read, compares their insertion points and passes both points to the tool for
    ''' drawing. Each condition has its own try, so one failing condition is logged and the rest are
    ''' still drawn.
    ''' </summary>
    Public Sub AddLocationOptLabel(ByVal opt As LocationOpt, ByVal ms As BlockTableRecord, ByVal tr As Transaction, ByVal LabelLayerId As ObjectId, ByVal ArcLinetypeL2R As ObjectId, ByVal ArcLinetypeR2L As ObjectId, Optional ByVal ErrorsOnly As Boolean = False, Optional ByVal db As Database = Nothing)
        LogService._logger.LogDebug($"{NameOf(DwgTools)}.{NameOf(AddLocationOptLabel)}")
        ' The fallback here is the working database, not the active document's database as in
        ' RefreshLocationOptLabel.
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase ' MODEL space layers no DXF ok
        For Each OptCond In opt.Conditions
            Try
                ' Unresolvable handles are filtered here, before GetObject, so a deleted origin or
                ' destination skips the condition quietly instead of logging an exception.
                If AddLocationOptLabelTool.IsValidHandles(OptCond, db) = True Then
                    Dim Origin As Autodesk.AutoCAD.DatabaseServices.BlockReference = tr.GetObject(GetObjectIdByHandle(OptCond.OriginHandle, db), OpenMode.ForRead)
                    Dim Dest As Autodesk.AutoCAD.DatabaseServices.BlockReference = tr.GetObject(GetObjectIdByHandle(OptCond.DestinationHandle, db), OpenMode.ForRead)
                    If Origin.ObjectId.IsValid = True AndAlso Dest.ObjectId.IsValid = True Then
                        Dim OriginPt As Point3d = Origin.Position
                        Dim TargetPt As Point3d = Dest.Position
                        ' Only X and Y are compared, so origin (10,5,0) and destination (10,5,3)
                        ' count as the same spot and no label is drawn; Z alone never triggers a
                        ' label.
                        If OriginPt.X <> TargetPt.X OrElse OriginPt.Y <> TargetPt.Y Then
                            ' Process
                            AddLocationOptLabelTool.ProcessLocationOptLabel(opt, OptCond, ms, tr, LabelLayerId, ArcLinetypeL2R, ArcLinetypeR2L, ErrorsOnly, db, OriginPt, TargetPt)
                        End If
                    End If
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
        Next
    End Sub

#End Region

#Region "Add Polyline Optional Label(s)"

    ''' <summary>
    ''' Same flow as AddAllLocationOptLabels, plus a title layer and "don't mirror" labels. ObjIds
    ''' filters on each polyline's ObjectId, and Nothing selects all polylines.
    ''' </summary>
    Public Sub AddAllPolyOptLabels(ByVal ObjIds As List(Of ObjectId), Optional ByVal ErrorsOnly As Boolean = False, Optional ByVal db As Database = Nothing)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllPolyOptLabels)} START")

        Using New WaitCursor()

            Dim db_ As Database = Nothing
            Try

                db_ = SetWorkingDatabase(db) ' MODEL space layers no DXF ok

                ' Layer Standards
                Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
                If Not LabelLayerId.IsValid Then
                    LabelLayerId = DwgTools.CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, , , HostApplicationServices.WorkingDatabase)
                End If
                ' Titles get their own layer, created with its default colour if it is missing.
                Dim TitleLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionTitleLayerName)
                If Not TitleLayerId.IsValid Then
                    TitleLayerId = DwgTools.CreateLayer(GarbeRenDefaults.OptionTitleLayerName, GarbeRenDefaults.OptionTitleLayerColor.ColorIndex, , , HostApplicationServices.WorkingDatabase)
                End If
                If ErrorsOnly = True Then
                    LabelLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.ErrorOptLabelLayerName)
                    If Not LabelLayerId.IsValid Then
                        LabelLayerId = DwgTools.CreateLayer(GarbeRenDefaults.ErrorOptLabelLayerName, GarbeRenDefaults.ErrorOptLabelLayerColor.ColorIndex, , , HostApplicationServices.WorkingDatabase)
                    End If
                    ' In error mode, titles share the error layer with the labels.
                    TitleLayerId = LabelLayerId
                End If

                ' Linetypes
                Dim ArcLinetypeL2R As ObjectId = GetLineTypeId(GarbeRenDefaults.PolyOptArcLinetypeL2R, HostApplicationServices.WorkingDatabase)
                Dim ArcLinetypeR2L As ObjectId = GetLineTypeId(GarbeRenDefaults.PolyOptArcLinetypeR2L, HostApplicationServices.WorkingDatabase)

                ' Add Don't Mirror Label(s)
                Dim allPolyOpts As List(Of PolyOpt) = GetAllPolyOpts(, ErrorsOnly, db)
                ' "Don't mirror" labels are drawn only in normal mode. Each AddDontMirrorLabel
                ' call gets only the database and none of the shared transaction, so these labels
                ' do not depend on the transaction below committing.
                If ErrorsOnly = False Then
                    ' Get All Don't Mirror Polylines
                    Dim allDontMirrorPlines As List(Of Polyline) = GetDontMirrorPolylines(db)
                    For Each plineDM In allDontMirrorPlines
                        If ObjIds Is Nothing OrElse ObjIds.Where(Function(x) x = plineDM.ObjectId).Count > 0 Then ' only add those on the list
                            AddDontMirrorLabel(plineDM, HostApplicationServices.WorkingDatabase)
                        End If
                    Next
                End If

                ' Add PolyOpt(s)
                Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
                    For Each po In allPolyOpts
                        ' The same filter as for the "don't mirror" polylines: membership of the
                        ' option's polyline ObjectId in ObjIds.
                        If ObjIds Is Nothing OrElse ObjIds.Where(Function(x) x = po.Polyline.ObjectId).Count > 0 Then ' only add those on the list
                            AddPolyOptLabel(po, ms, tr, LabelLayerId, TitleLayerId, ArcLinetypeL2R, ArcLinetypeR2L, ErrorsOnly, HostApplicationServices.WorkingDatabase)
                            SetDefaultAutoCAD_Colors()
                        End If
                    Next
                    tr.Commit()
                End Using

            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Finally
                ' Restores the previous working database in every case, as in the location
                ' variant.
                db_ = SetWorkingDatabase(db_) ' recover working database
            End Try

        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllPolyOptLabels)} END")

    End Sub

    ''' <summary>
    ''' Deletes the existing polyline option labels and this polyline's title, then redraws the
    ''' option on the normal label and title layers in a new transaction on the given or active
    ''' document database.
    ''' </summary>
    Public Sub RefreshPolyOptLabel(ByVal po As PolyOpt, Optional rg As Boolean = False, Optional ByVal db As Database = Nothing)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshPolyOptLabel)} START")

        If db Is Nothing Then db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

        ' Layer Standards
        Dim LabelLayerId As ObjectId = GetLayerId(db, GarbeRenDefaults.OptionLabelLayerName)
        If Not LabelLayerId.IsValid Then
            LabelLayerId = DwgTools.CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, , , db)
        End If
        Dim TitleLayerId As ObjectId = GetLayerId(db, GarbeRenDefaults.OptionTitleLayerName)
        If Not TitleLayerId.IsValid Then
            TitleLayerId = DwgTools.CreateLayer(GarbeRenDefaults.OptionTitleLayerName, GarbeRenDefaults.OptionTitleLayerColor.ColorIndex, , , db)
        End If

        ' Linetypes
        Dim ArcLinetypeL2R As ObjectId = GetLineTypeId(GarbeRenDefaults.PolyOptArcLinetypeL2R, db)
        Dim ArcLinetypeR2L As ObjectId = GetLineTypeId(GarbeRenDefaults.PolyOptArcLinetypeR2L, db)

        ' Removes the labels recorded under the polyline option dictionary name before any redraw.
        DeleteOptionLabels(GarbeRenDefaults.PolyOptionLabelDictName, , db)
        ' Only this polyline's title is removed, since the title is rebuilt by AddPolyOptLabel
        ' below.
        DelPolyOptTitle(po.Polyline, db)

        Using tr = db.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            ' Keeps a label failure from skipping Commit, so whatever was drawn before the
            ' exception is saved.
            Try
                AddPolyOptLabel(po, ms, tr, LabelLayerId, TitleLayerId, ArcLinetypeL2R, ArcLinetypeR2L, , db)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
            tr.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshPolyOptLabel)} END")

    End Sub

    ''' <summary>
    ''' Adds a label for each condition whose two handles resolve, then always adds the option's
    ''' title and title dictionary, even when no condition was drawn. dictTitleLabels starts as
    ''' Nothing and is passed to the condition-label, title and title-dictionary calls in that
    ''' order.
    ''' </summary>
    Public Sub AddPolyOptLabel(ByVal po As PolyOpt, ByVal ms As BlockTableRecord, ByVal tr As Transaction, ByVal LabelLayerId As ObjectId, ByVal TitleLayerId As ObjectId, ByVal ArcLinetypeL2R As ObjectId, ByVal ArcLinetypeR2L As ObjectId, Optional ByVal ErrorsOnly As Boolean = False, Optional ByVal db As Database = Nothing)

        LogService._logger.LogDebug($"{NameOf(DwgTools)}.{NameOf(AddPolyOptLabel)}")

        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase ' MODEL space layers no DXF ok
        Dim pline As Polyline = po.Polyline
        Dim dictTitleLabels As DBDictionary = Nothing

        For Each OptCond In po.Conditions
            Try
                ' Unlike the location variant, this only checks that both handles resolve. No
                ' block references are opened and no positions are compared in this method.
                If GetObjectIdByHandle(OptCond.OriginHandle, db).IsValid = True AndAlso GetObjectIdByHandle(OptCond.DestinationHandle, db).IsValid = True Then
                    AddPolyOptLabelTool.AddConditionLabel(OptCond, po, ms, tr, LabelLayerId, ArcLinetypeL2R, ArcLinetypeR2L, ErrorsOnly, db, dictTitleLabels)
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
        Next

        ' Add PolyOpt Label
        AddPolyOptLabelTool.AddPolyOptTitle(po, ms, tr, TitleLayerId, pline, dictTitleLabels)
        ' Runs after the title has been added, on the same dictTitleLabels variable that the
        ' condition and title calls received.
        AddPolyOptLabelTool.AddPolyOptTitleDictionary(pline, tr, dictTitleLabels)

    End Sub

#End Region

End Module
