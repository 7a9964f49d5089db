' Finds model-space polylines carrying a marker entry in their extension dictionary, and draws
' multileader "option labels" that point at one or more entities. The public label entry points
' read project settings, find or create the label layer, open model space for write in one
' transaction and hand grouped ObjectOpt lists to AddObjectOptLabels. AddInPlaceOptLabel works
' inside the caller's transaction: it picks a shared text vertex from entity extents and a
' placement chosen by dictName, then appends one annotative MLeader with a leader line per entity.
' GroupInPlaceOptionLabels tests whether two entities are close enough to share a label. Methods
' that accept a db swap the working database and restore it in Finally.
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.Constrained
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.FileIO
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows
Imports FM = Autodesk.AutoCAD.Filters.Fluent.FilterMan
Imports FMM = Autodesk.AutoCAD.Filters.Fluent.MatchProperties
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils
Imports GarbeRen.Common
Imports GarbeRen.Common.Models

Partial Public Module DwgTools


#Region "POLYLINES"
	
	''' <summary>
	''' When db is Nothing, the active document's current long transaction limits results to its
	''' work set; when db is given, LongTransactionID stays null and every model-space polyline is
	''' checked.
	''' </summary>
	Public Function GetDontMirrorPolylines(Optional ByVal db As Database = Nothing) As List(Of Polyline)
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDontMirrorPolylines)} START")
		Dim LongTransactionID As ObjectId = New ObjectId
		If db Is Nothing Then LongTransactionID = Application.LongTransactionManager.CurrentLongTransactionFor(Application.DocumentManager.MdiActiveDocument)
		Dim cdb As Database = Nothing
		Dim retval = New List(Of Polyline)
		Try
			' SetWorkingDatabase returns a database that is handed back to it in Finally, so the
			' earlier working database returns even after an error.
			cdb = SetWorkingDatabase(db)

			Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
				Dim lt As LongTransaction = Nothing
				If Not LongTransactionID.IsNull Then lt = tr.GetObject(LongTransactionID, OpenMode.ForRead)
				Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
				For Each oid As ObjectId In ms
					' While a long transaction is active, entities outside its work set are
					' skipped.
					If lt IsNot Nothing Then If Not lt.WorkSetHas(oid, False) Then Continue For
					' The class test runs on the ObjectId, so non-polyline entities are never
					' opened; IsDerivedFrom also accepts subclasses.
					If Not oid.ObjectClass.IsDerivedFrom(RXObject.GetClass(GetType(Polyline))) Then Continue For
					Dim PL As Polyline = tr.GetObject(oid, OpenMode.ForRead)
					' Only a polyline with an extension dictionary can hold the marker entry.
					If PL.ExtensionDictionary.IsNull Then Continue For
					Dim xDic As DBDictionary = tr.GetObject(PL.ExtensionDictionary, OpenMode.ForRead)
					' Only the presence of the key matters; the entry's contents are not read.
					If xDic.Contains(GarbeRenDefaults.DontMirrorDictName) Then
						retval.Add(PL)
					End If
				Next
			End Using
		Catch ex As Autodesk.AutoCAD.Runtime.Exception
			' Only AutoCAD runtime exceptions are caught; the polylines gathered before the error
			' are still returned, and other exception types propagate.
			GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
		Finally
			cdb = SetWorkingDatabase(cdb)
		End Try
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDontMirrorPolylines)} END")
		Return retval
	End Function

#End Region

#Region "OBJECT OPTION LABELS"

	''' <summary>
	''' Compares bounding-box centres in the XY plane against GroupLabelsMaxObjectDistance, a
	''' setting in feet converted to drawing units. Example: centres (0,0) and (3,4) are 5 apart, so
	''' a threshold of 5 gives False because the test is strictly less-than. GeometricExtents is not
	''' guarded here, so an entity without extents throws to the caller.
	''' </summary>
	Public Function GroupInPlaceOptionLabels(ps As ProjectSettings, ent1 As Entity, ent2 As Entity) As Boolean
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GroupInPlaceOptionLabels)} START")
		Dim ent1Extents = ent1.GeometricExtents
		Dim ent2Extents = ent2.GeometricExtents
		Dim ent1Width = ent1Extents.MaxPoint.X - ent1Extents.MinPoint.X
		Dim ent1Height = ent1Extents.MaxPoint.Y - ent1Extents.MinPoint.Y
		' Z is forced to 0 so that differences in elevation do not count toward the distance.
		Dim ent1Center = New Point3d(ent1Extents.MinPoint.X + ent1Width / 2, ent1Extents.MinPoint.Y + ent1Height / 2, 0)
		Dim ent2Width = ent2Extents.MaxPoint.X - ent2Extents.MinPoint.X
		Dim ent2Height = ent2Extents.MaxPoint.Y - ent2Extents.MinPoint.Y
		Dim ent2Center = New Point3d(ent2Extents.MinPoint.X + ent2Width / 2, ent2Extents.MinPoint.Y + ent2Height / 2, 0)
		If ent1Center.DistanceTo(ent2Center) < ConverterUnitUtils.FromFeetToDrawingUnitsValue(ps.GroupLabelsMaxObjectDistance) Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Uses the caller's transaction, with ms already open for write; it neither commits nor
	''' switches the working database. Fixed sizes are given in inches and converted to drawing
	''' units.
	''' </summary>
	Private Sub AddInPlaceOptLabel(ms As BlockTableRecord, tr As Transaction, LabelLayerId As ObjectId, ents As List(Of Entity), lblText As String, dictName As String, ps As ProjectSettings, Optional ByVal db As Database = Nothing)
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveLocationOpt)} START")
		If db Is Nothing Then db = HostApplicationServices.WorkingDatabase
		Dim txtHgt = ConverterUnitUtils.FromInchesToDrawingUnitsValue(4)
		Dim ldrLen = ConverterUnitUtils.FromInchesToDrawingUnitsValue(30)
		Dim vecLen = ConverterUnitUtils.FromInchesToDrawingUnitsValue(20)
		Dim arrowSz = ConverterUnitUtils.FromInchesToDrawingUnitsValue(6)
		Dim landingGap = ConverterUnitUtils.FromInchesToDrawingUnitsValue(4)
		Dim doglegLen = 0
		' Counts lines split on the MText paragraph code \P. For one line TextHeight stays 0; with
		' text height h, two lines give 1.68h and three give 3.3h, which lifts the vertex clear of
		' the stacked text.
		Dim txtLines = lblText.Split({"\P"}, StringSplitOptions.None).Count
		Dim TextHeight As Double
		If txtLines > 1 Then
			If txtLines = 2 Then
				TextHeight = txtLines * (txtHgt * 0.84)
			Else
				TextHeight = txtLines * (txtHgt * 1.1)
			End If
		End If
		Dim offsetX As Double = 0
		Dim offsetY As Double = 0
		Dim vecDir As Double = 0
		' Object labels go up and left, property labels up and right, and text labels down and
		' right; vecDir is the sign of the X dogleg. Any other dictName leaves every offset and
		' vecDir at 0.
		If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then
			offsetX = -ldrLen
			offsetY = ldrLen + TextHeight
			vecDir = -1
		ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then
			offsetX = ldrLen
			offsetY = ldrLen + TextHeight
			vecDir = 1
		ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then
			offsetX = ldrLen
			offsetY = -vecLen
			vecDir = 1
		End If

		Dim ldrVertPt As Point3d
		' For a single entity the anchor is the centre of its extents, or the text position for a
		' rotated dimension. An entity whose extents diagonal exceeds CenterLabelMaxObjectExtents
		' feet is anchored at the corner that matches the placement.
		If ents.Count = 1 Then
			Dim ent = ents(0)
			Dim entExtents As New Extents3d
			Try
				entExtents = ent.GeometricExtents
			Catch ex As Autodesk.AutoCAD.Runtime.Exception
				GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
				' An entity without extents produces no label, and nothing has been added to the
				' drawing yet.
				Exit Sub
			End Try
			Dim entWidth = entExtents.MaxPoint.X - entExtents.MinPoint.X
			Dim entHeight = entExtents.MaxPoint.Y - entExtents.MinPoint.Y
			Dim entCenter = New Point3d(entExtents.MinPoint.X + entWidth / 2, entExtents.MinPoint.Y + entHeight / 2, 0)
			If TypeOf ent Is RotatedDimension Then
				Dim aDimension = DirectCast(ent, RotatedDimension)
				entCenter = aDimension.TextPosition
			Else
				If entExtents.MinPoint.DistanceTo(entExtents.MaxPoint) > ConverterUnitUtils.FromFeetToDrawingUnitsValue(ps.CenterLabelMaxObjectExtents) Then
					If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then
						entCenter = New Point3d(entExtents.MinPoint.X, entExtents.MaxPoint.Y, 0)
					ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then
						entCenter = entExtents.MaxPoint
					ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then
						entCenter = New Point3d(entExtents.MaxPoint.X, entExtents.MinPoint.Y, 0)
					End If
				End If
			End If
			' The horizontal offset is doubled only in the single-entity case. Example: an object
			' label with centre (100,50) gets the vertex (100−2·ldrLen, 50+ldrLen+TextHeight).
			ldrVertPt = New Point3d(entCenter.X + (offsetX * 2), entCenter.Y + offsetY, 0)
		Else
			' For several entities the union bounding box is built, seeded from the first entity,
			' which the loop then visits again with no effect. The vertex sits at the union's
			' placement corner plus the offset, which is not doubled.
			Dim exts = ents.Item(0).GeometricExtents
			Dim minX As Double = exts.MinPoint.X
			Dim minY As Double = exts.MinPoint.Y
			Dim maxX As Double = exts.MaxPoint.X
			Dim maxY As Double = exts.MaxPoint.Y
			For Each ent In ents
				Dim exts_2 = ent.GeometricExtents
				If exts_2.MinPoint.X < minX Then minX = exts_2.MinPoint.X
				If exts_2.MinPoint.Y < minY Then minY = exts_2.MinPoint.Y
				If exts_2.MaxPoint.X > maxX Then maxX = exts_2.MaxPoint.X
				If exts_2.MaxPoint.Y > maxY Then maxY = exts_2.MaxPoint.Y
			Next
			If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then
				ldrVertPt = New Point3d(minX + offsetX, maxY + offsetY, 0)
			ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then
				ldrVertPt = New Point3d(maxX + offsetX, maxY + offsetY, 0)
			ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then
				ldrVertPt = New Point3d(maxX + offsetX, minY + offsetY, 0)
			End If
		End If

		Dim ldr As New MLeader
		ldr.SetDatabaseDefaults()
		' The "Standard" multileader style is looked up in db, which defaults to the working
		' database.
		ldr.MLeaderStyle = GetMleaderStyleId("Standard", db)
		ldr.LeaderLineType = LeaderType.StraightLeader
		ldr.ContentType = ContentType.MTextContent
		ldr.LayerId = LabelLayerId
		Dim MT As New MText
		MT.SetDatabaseDefaults()
		MT.Contents = lblText
		MT.Location = ldrVertPt
		MT.TextHeight = txtHgt
		ldr.MText = MT

		' Each entity gets its own leader, from an anchor found by the same centre, dimension-text
		' or corner rule used above to the shared vertex, so one label can point at many entities.
		For Each ent In ents
			Dim exts_3 = ent.GeometricExtents
			Dim width = exts_3.MaxPoint.X - exts_3.MinPoint.X
			Dim height = exts_3.MaxPoint.Y - exts_3.MinPoint.Y
			Dim ec = New Point3d(exts_3.MinPoint.X + width / 2, exts_3.MinPoint.Y + height / 2, 0)
			If TypeOf ent Is RotatedDimension Then
				Dim aDimension = DirectCast(ent, RotatedDimension)
				ec = aDimension.TextPosition
			Else
				If exts_3.MinPoint.DistanceTo(exts_3.MaxPoint) > ConverterUnitUtils.FromFeetToDrawingUnitsValue(ps.CenterLabelMaxObjectExtents) Then
					If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then
						ec = New Point3d(exts_3.MinPoint.X, exts_3.MaxPoint.Y, 0)
					ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then
						ec = exts_3.MaxPoint
					ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then
						ec = New Point3d(exts_3.MaxPoint.X, exts_3.MinPoint.Y, 0)
					End If
				End If
			End If
			Dim lndx = ldr.AddLeader()
			Dim lln = ldr.AddLeaderLine(lndx)
			ldr.AddFirstVertex(lln, ec)
			ldr.AddLastVertex(lln, ldrVertPt)
			' The dogleg points along +X or −X according to vecDir, matching the side the text
			' sits on.
			ldr.SetDogleg(lndx, Vector3d.XAxis.MultiplyBy(vecDir))
		Next

		' The leader must be appended and registered with the transaction before its extension
		' dictionary can be created.
		ms.AppendEntity(CType(ldr, Autodesk.AutoCAD.DatabaseServices.Entity))
		tr.AddNewlyCreatedDBObject(ldr, True)

		If ldr.ExtensionDictionary.IsNull Then
			ldr.CreateExtensionDictionary()
		End If
		Dim TextStyleDictionary As DBDictionary = tr.GetObject(ldr.ExtensionDictionary, OpenMode.ForWrite)
		' An empty sub-dictionary stored under dictName tags the leader with its label kind, such
		' as object, property or text.
		Dim dbxDic = New DBDictionary
		TextStyleDictionary.SetAt(dictName, dbxDic)
		tr.AddNewlyCreatedDBObject(dbxDic, True)

		' The annotative flags, scale and sizes are set after the leader is in the database; Scale
		' 1.0 leaves the sizing to the annotation scale.
		ldr.MText.Annotative = AnnotativeStates.True
		ldr.Annotative = AnnotativeStates.True

		ldr.Scale = 1.0
		ldr.ArrowSize = arrowSz
		ldr.TextHeight = txtHgt
		ldr.LandingGap = landingGap
		ldr.DoglegLength = doglegLen
		ldr.EnableLanding = False
		' Object labels sit to the left of their targets, so their text is right-aligned toward
		' the leaders; the other two kinds are left-aligned.
		If dictName = GarbeRenDefaults.ObjectOptionLabelDictName Then
			ldr.TextAlignmentType = TextAlignmentType.RightAlignment
		ElseIf dictName = GarbeRenDefaults.PropertyOptionLabelDictName Then
			ldr.TextAlignmentType = TextAlignmentType.LeftAlignment
		ElseIf dictName = GarbeRenDefaults.TextOptionLabelDictName Then
			ldr.TextAlignmentType = TextAlignmentType.LeftAlignment
		End If
		' The same top-middle attachment is used for both leader directions, so the text attaches
		' the same way whatever side a leader comes from.
		ldr.SetTextAttachmentType(TextAttachmentType.AttachmentMiddleOfTop, LeaderDirectionType.LeftLeader)
		ldr.SetTextAttachmentType(TextAttachmentType.AttachmentMiddleOfTop, LeaderDirectionType.RightLeader)
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveLocationOpt)} END")
	End Sub

	''' <summary>
	''' A null ObjIds labels every option that GetAllObjectOpts returns; otherwise only options
	''' whose entity id is in the list are labelled. Options that FindDuplicate matches are merged,
	''' so a single leader serves all their entities.
	''' </summary>
	Public Sub AddAllObjectOptLabels(ByVal ObjIds As List(Of ObjectId), Optional ByVal ErrorsOnly As Boolean = False, Optional ByVal db As Database = Nothing)
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllObjectOptLabels)} START")
		Dim cdb As Database = Nothing
		Try
			cdb = SetWorkingDatabase(db)
			' A Nothing result from GetGarbeRenXML is replaced by an empty string before the
			' settings are read.
			Dim ProjSettings = GarbeRenXml.GetProjectSettings(If(GarbeRenDefaults.GetGarbeRenXML(), ""))
			Dim LabelLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
			' The normal label layer is found or created even when ErrorsOnly then switches to the
			' error layer.
			If Not LabelLayerId.IsValid Then LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False, HostApplicationServices.WorkingDatabase)
			If ErrorsOnly Then
				LabelLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.ErrorOptLabelLayerName)
				If Not LabelLayerId.IsValid Then LabelLayerId = CreateLayer(GarbeRenDefaults.ErrorOptLabelLayerName, GarbeRenDefaults.ErrorOptLabelLayerColor.ColorIndex, "", False, HostApplicationServices.WorkingDatabase)
			End If
			Dim ObjectOpts As New List(Of ObjectOpt)
			For Each opt In GetAllObjectOpts(Nothing, ErrorsOnly, db)
				Dim optEnt = opt.Ent
				If ObjIds Is Nothing OrElse ObjIds.Where(Function(w) w = optEnt.ObjectId).Count > 0 Then
					' A fresh ObjectOpt is built from the entity, and that entity is added to the
					' Ents of whichever group it ends up in.
					Dim oo = GetObjectOpt(optEnt, HostApplicationServices.WorkingDatabase)
					Dim dup = oo.FindDuplicate(ObjectOpts, True, ProjSettings)
					If dup Is Nothing Then
						oo.Ents.Add(optEnt)
						ObjectOpts.Add(oo)
					Else
						dup.Ents.Add(optEnt)
					End If
				End If
			Next
			Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
				Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
				' All labels are written in one transaction, so a runtime error before Commit
				' discards every label from this call.
				AddObjectOptLabels(ObjectOpts, ms, tr, LabelLayerId, ProjSettings, ErrorsOnly, HostApplicationServices.WorkingDatabase)
				SetDefaultAutoCAD_Colors()
				tr.Commit()
			End Using
		Catch ex As Autodesk.AutoCAD.Runtime.Exception
			GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
		Finally
			cdb = SetWorkingDatabase(cdb)
		End Try
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllObjectOptLabels)} END")
	End Sub

	''' <summary>
	''' Works on the current working database with no try/catch, so errors reach the caller. An
	''' empty Ents list is filled with opt.Ent, which changes the caller's object and ensures at
	''' least one leader target.
	''' </summary>
	Public Sub AddObjectOptLabel(ByVal opt As ObjectOpt)
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddObjectOptLabel)} START")
		Dim ProjSettings = GarbeRenXml.GetProjectSettings(If(GarbeRenDefaults.GetGarbeRenXML(), ""))
		If opt.Ents.Count < 1 Then opt.Ents.Add(opt.Ent)
		Dim LabelLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
		If Not LabelLayerId.IsValid Then LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False, Nothing)
		Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
			Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
			Dim ObjectOpts As New List(Of ObjectOpt)
			ObjectOpts.Add(opt)
			AddObjectOptLabels(ObjectOpts, ms, tr, LabelLayerId, ProjSettings, False, Nothing)
			tr.Commit()
		End Using
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddObjectOptLabel)} END")
	End Sub

	''' <summary>
	''' Existing object-option labels are removed before the new transaction starts, and new labels
	''' are then drawn for exactly the given options. The layer, the deletion and the new labels all
	''' use db, which defaults to the working database.
	''' </summary>
	Public Sub RefreshObjectOptLabels(ByVal ObjOpts As List(Of ObjectOpt), Optional ByVal db As Database = Nothing)
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshObjectOptLabels)} START")
		If db Is Nothing Then db = HostApplicationServices.WorkingDatabase
		Dim ProjSettings = GarbeRenXml.GetProjectSettings(If(GarbeRenDefaults.GetGarbeRenXML(), ""))
		Dim LabelLayerId = GetLayerId(db, GarbeRenDefaults.OptionLabelLayerName)
		If Not LabelLayerId.IsValid Then LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False, db)
		DeleteOptionLabels(GarbeRenDefaults.ObjectOptionLabelDictName, Nothing, db)
		Using tr As Transaction = db.TransactionManager.StartTransaction
			Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
			AddObjectOptLabels(ObjOpts, ms, tr, LabelLayerId, ProjSettings, False, db)
			tr.Commit()
		End Using
		GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshObjectOptLabels)} END")
	End Sub
#End Region

End Module
