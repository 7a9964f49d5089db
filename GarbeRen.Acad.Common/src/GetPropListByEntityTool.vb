' Builds lists of PropertyModel entries that describe an AutoCAD entity for display and editing.
' GetGeneralProperties reads the entity's component-model properties, keeps those in chosen
' categories, and passes each non-null value to ProcessProperty. ProcessProperty turns colours,
' strings and plain values into text, and hands ObjectId values to ProcessObjectIdProperty. That
' function opens the referenced object and, for blocks, linetypes, layers and the listed AEC style
' types, records the current choice plus the choices found in the drawing.
' GetBlockReferenceProperties adds editable dynamic block parameters and attribute values. All
' lookups go through the caller's transaction, so both public functions must run while it is open.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.Structural.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Logging
Imports GarbeRen.Logging.LogService
Imports Entity = Autodesk.AutoCAD.DatabaseServices.Entity

''' <summary>
''' Declares no fields of its own; every function works only on its arguments and the imported
''' logger, so calls do not affect one another.
''' </summary>
Public Module GetPropListByEntityTool
    ''' <summary>
    ''' Returns one model per relevant, readable property, sorted by Name. A property that yields
    ''' Nothing, throws while being read, or has an ObjectId type the lookup does not handle is left
    ''' out.
    ''' </summary>
    Public Function GetGeneralProperties(ent As Entity, db As Database, tr As Transaction) As List(Of PropertyModel)
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(GetGeneralProperties)}")

        Dim propModels As New List(Of PropertyModel)
        Dim t As Type = ent.GetType()
        ' GetProperties is given the runtime type, so properties declared on derived AEC classes
        ' are listed along with those of Entity. Each descriptor carries the Category that
        ' IsRelevantProperty tests.
        For Each prop As PropertyDescriptor In TypeDescriptor.GetProperties(t)
            If IsRelevantProperty(ent, prop) Then
                ' The Try covers both the getter and the whole ProcessProperty chain. A failing
                ' tr.GetObject on a referenced id therefore also ends up here. Only that property
                ' is dropped: the warning is logged and the loop moves on to the next descriptor.
                Try
                    Dim value = prop.GetValue(ent)
                    ' A property whose value is Nothing produces no entry at all. It does not
                    ' produce an empty one.
                    If Not value Is Nothing Then
                        propModels.AddRange(ProcessProperty(prop, value, ent, db, tr))
                    End If
                Catch ex As Exception
                    _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            End If
        Next
        ' OrderBy is stable, so two models with the same Name keep their enumeration order.
        Return propModels.OrderBy(Function(pm) pm.Name).ToList()
    End Function

    ''' <summary>
    ''' Filters descriptors by their Category text, using exact, case-sensitive string matches.
    ''' </summary>
    Private Function IsRelevantProperty(ent As Entity, prop As PropertyDescriptor) As Boolean
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(IsRelevantProperty)}")

        ' The first operand is a De Morgan form of "category is General, Dimensions, Location or
        ' Misc". The second operand also admits Geometry, but only for structural Member entities.
        ' For example, a Wall property in Geometry returns False, while the same category on a
        ' Member returns True.
        Return Not (prop.Category <> "General" AndAlso prop.Category <> "Dimensions" AndAlso prop.Category <> "Location" AndAlso prop.Category <> "Misc") OrElse (TypeOf ent Is Member AndAlso prop.Category = "Geometry")
    End Function

    ''' <summary>
    ''' Returns a list of zero or one model, so the caller can AddRange whatever comes back. Both
    ''' flag arguments are always False here.
    ''' </summary>
    Private Function ProcessProperty(prop As PropertyDescriptor, valueObj As Object, ent As Entity, db As Database, tr As Transaction) As List(Of PropertyModel)
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessProperty)}")

        Dim pms As List(Of PropertyModel) = New List(Of PropertyModel)
        ' The branches compare PropertyType exactly with Is. A property declared as Object that
        ' happens to hold an ObjectId or Color therefore falls to the final branch and is shown
        ' through ToString.
        If prop.PropertyType Is GetType(ObjectId) Then
            pms.AddRange(ProcessObjectIdProperty(prop, valueObj, db, tr))
        ElseIf prop.PropertyType Is GetType(Color) Then
            ' The colour is shown by its display name, and IsColor marks the model so it can be
            ' told apart from ordinary text.
            Dim clr As Color = CType(valueObj, Color)
            Dim clrPropMod As PropertyModel = New PropertyModel(prop.Name, clr.ColorNameForDisplay, False, False)
            clrPropMod.IsColor = True
            pms.Add(clrPropMod)
        ElseIf prop.PropertyType Is GetType(String) Then
            ' A string property is kept only if it is named PatternName, or if it is writable and
            ' not named Layer or Linetype. For example, a read-only PatternName is kept, while a
            ' writable Layer string and any other read-only string are dropped.
            If prop.Name = "PatternName" OrElse (Not prop.IsReadOnly AndAlso prop.Name <> "Layer" AndAlso prop.Name <> "Linetype") Then
                pms.Add(New PropertyModel(prop.Name, valueObj.ToString(), False, False))
            End If
        Else
            ' Every value that is not an ObjectId, Color or String, such as numbers, enums and
            ' points, is shown through its ToString text.
            Dim valStr As String = valueObj.ToString()
            If prop.Name = "Rotation" Then
                ' Rotation arrives in radians and is shown in degrees, rounded to two places. For
                ' example, "1.5707963" becomes 90 and "0.5" becomes 28.65. The Double result is
                ' converted back to a String when it is assigned.
                valStr = Math.Round(Convert.ToDouble(valStr) * 180 / Math.PI, 2)
            End If
            pms.Add(New PropertyModel(prop.Name, valStr, False, False))
        End If
        Return pms
    End Function

    ''' <summary>
    ''' Returns at most one model for an ObjectId-typed property. It holds the referenced object's
    ''' name and the list of alternatives, or is empty when the referenced object's type is not
    ''' handled below.
    ''' </summary>
    Private Function ProcessObjectIdProperty(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction) As List(Of PropertyModel)
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessObjectIdProperty)}")

        Dim propModels = New List(Of PropertyModel)
        ' valueObj is an Object and is converted to ObjectId for the call. Any exception from
        ' opening it propagates to the Try in GetGeneralProperties, which drops the property.
        Dim valueDbObj = tr.GetObject(valueObj, OpenMode.ForRead)
        Dim propModel As PropertyModel = Nothing

        ' Select Case True runs the first case whose condition is True, so the order of cases
        ' decides which handler wins if an object could match more than one.
        Select Case True
            ' A BlockTableRecord is resolved only when the property is named BlockTableRecord.
            ' Other ObjectId properties pointing at block records reach Case Else and are omitted.
            Case prop.Name = "BlockTableRecord" AndAlso TypeOf valueDbObj Is BlockTableRecord
                propModel = ProcessBlockTableRecord(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is LinetypeTableRecord
                propModel = ProcessLinetypeTableRecord(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is LayerTableRecord
                propModel = ProcessLayerTableRecord(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is WallStyle
                propModel = ProcessWallStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is WindowStyle
                propModel = ProcessWindowStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is DoorStyle
                propModel = ProcessDoorStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is WindowAssemblyStyle
                propModel = ProcessWindowAssemblyStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is MemberStyle
                propModel = ProcessMemberStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is SlabStyle
                propModel = ProcessSlabStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is RoofSlabStyle
                propModel = ProcessRoofSlabStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is MultiViewBlockDefinition
                propModel = ProcessMultiViewBlockDefinition(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is StairStyle
                propModel = ProcessStairStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is RailingStyle
                propModel = ProcessRailingStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is Section2dStyle
                propModel = ProcessSection2dStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is SpaceStyle
                propModel = ProcessSpaceStyle(prop, valueObj, db, tr, valueDbObj)
            Case TypeOf valueDbObj Is MassElementStyle
                propModel = ProcessMassElementStyle(prop, valueObj, db, tr, valueDbObj)
            ' Unhandled target types return the empty list, so the property does not appear at
            ' all, not even as a raw id.
            Case Else
                Return propModels
        End Select

        ' Every non-Else case assigns propModel, so it is never Nothing at this point.
        propModel.IsObjectId = True
        ' Each handler fills AllowedObjectIdModels in drawing order. This replaces the collection
        ' with a new one sorted by Name, so anything bound to the old instance does not see the
        ' new one.
        propModel.AllowedObjectIdModels = New ObservableCollection(Of ObjectIdModel)(propModel.AllowedObjectIdModels.OrderBy(Function(oim) oim.Name).ToList())
        propModels.Add(propModel)
        Return propModels
    End Function

    ''' <summary>
    ''' Sets the current block as the value and collects every non-anonymous block record in the
    ''' block table as an allowed choice.
    ''' </summary>
    Private Function ProcessBlockTableRecord(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessBlockTableRecord)}")

        Dim btr = CType(valueDbObj, BlockTableRecord)
        Dim propModel = New PropertyModel(prop.Name, btr.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, btr.Name)
        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        For Each oid As ObjectId In bt
            Dim btr_ As BlockTableRecord = CType(tr.GetObject(oid, OpenMode.ForRead), BlockTableRecord)
            ' Anonymous records are skipped. If the current value is itself anonymous, it is held
            ' in ValueAsObjectIdModel but does not appear among the allowed choices.
            If btr_.IsAnonymous Then Continue For
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, btr_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Offers every record in the linetype table, unfiltered, and names the current linetype as the
    ''' value.
    ''' </summary>
    Private Function ProcessLinetypeTableRecord(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessLinetypeTableRecord)}")

        Dim propModel = New PropertyModel(prop.Name, CType(valueDbObj, LinetypeTableRecord).Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, CType(valueDbObj, LinetypeTableRecord).Name)
        Dim lt As LinetypeTable = tr.GetObject(db.LinetypeTableId, OpenMode.ForRead)
        For Each oid As ObjectId In lt
            Dim ltr As LinetypeTableRecord = CType(tr.GetObject(oid, OpenMode.ForRead), LinetypeTableRecord)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, ltr.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Offers every layer in the layer table, unfiltered. Frozen, locked or off layers are included
    ''' alike.
    ''' </summary>
    Private Function ProcessLayerTableRecord(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessLayerTableRecord)}")

        Dim propModel = New PropertyModel(prop.Name, CType(valueDbObj, LayerTableRecord).Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, CType(valueDbObj, LayerTableRecord).Name)
        Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
        For Each oid As ObjectId In lt
            Dim ltr As LayerTableRecord = CType(tr.GetObject(oid, OpenMode.ForRead), LayerTableRecord)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, ltr.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Style handlers from here on share one pattern. They name the current style, then open each
    ''' record id from the matching AEC style dictionary and add its name.
    ''' </summary>
    Private Function ProcessWallStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessWallStyle)}")

        Dim obj = CType(valueDbObj, WallStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        ' The dictionary wrapper is built from db, while the records are opened through tr. A
        ' record that is not a WallStyle makes the cast throw, which drops the whole property
        ' upstream.
        Dim wsDict As New DictionaryWallStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ As WallStyle = CType(tr.GetObject(oid, OpenMode.ForRead), WallStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists every window style in the drawing's window style dictionary as an allowed choice.
    ''' </summary>
    Private Function ProcessWindowStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessWindowStyle)}")

        Dim obj = CType(valueDbObj, WindowStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionaryWindowStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), WindowStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists every door style record, opened read-only through the caller's transaction.
    ''' </summary>
    Private Function ProcessDoorStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessDoorStyle)}")

        Dim obj = CType(valueDbObj, DoorStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionaryDoorStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), DoorStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists window assembly styles. WindowStyle is tested earlier in the Select, so that case wins
    ''' for any object matching both.
    ''' </summary>
    Private Function ProcessWindowAssemblyStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessWindowAssemblyStyle)}")

        Dim obj = CType(valueDbObj, WindowAssemblyStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionaryWindowAssemblyStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), WindowAssemblyStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Handles the style of structural members, the same entity type for which IsRelevantProperty
    ''' also admits Geometry properties.
    ''' </summary>
    Private Function ProcessMemberStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessMemberStyle)}")

        Dim obj = CType(valueDbObj, MemberStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionaryMemberStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), MemberStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists slab styles. RoofSlabStyle has its own case after this one, so roof slab styles go
    ''' there only if they are not also SlabStyle objects.
    ''' </summary>
    Private Function ProcessSlabStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessSlabStyle)}")

        Dim obj = CType(valueDbObj, SlabStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionarySlabStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), SlabStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists every roof slab style from its dictionary in drawing order; the caller sorts the list
    ''' afterwards.
    ''' </summary>
    Private Function ProcessRoofSlabStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessRoofSlabStyle)}")

        Dim obj = CType(valueDbObj, RoofSlabStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionaryRoofSlabStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), RoofSlabStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists multi-view block definitions, which are kept in their own AEC dictionary rather than
    ''' in the block table.
    ''' </summary>
    Private Function ProcessMultiViewBlockDefinition(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessMultiViewBlockDefinition)}")

        Dim obj = CType(valueDbObj, MultiViewBlockDefinition)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionaryMultiViewBlockDefinition(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), MultiViewBlockDefinition)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists every stair style record by name.
    ''' </summary>
    Private Function ProcessStairStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessStairStyle)}")

        Dim obj = CType(valueDbObj, StairStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionaryStairStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), StairStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists every railing style record by name.
    ''' </summary>
    Private Function ProcessRailingStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessRailingStyle)}")

        Dim obj = CType(valueDbObj, RailingStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionaryRailingStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), RailingStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists every 2D section style record by name.
    ''' </summary>
    Private Function ProcessSection2dStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessSection2dStyle)}")

        Dim obj = CType(valueDbObj, Section2dStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionarySection2dStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), Section2dStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists every space style record by name.
    ''' </summary>
    Private Function ProcessSpaceStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessSpaceStyle)}")

        Dim obj = CType(valueDbObj, SpaceStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionarySpaceStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), SpaceStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Lists every mass element style record by name; this is the last type the Select handles.
    ''' </summary>
    Private Function ProcessMassElementStyle(prop As PropertyDescriptor, valueObj As Object, db As Database, tr As Transaction, valueDbObj As DBObject) As PropertyModel
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessMassElementStyle)}")

        Dim obj = CType(valueDbObj, MassElementStyle)
        Dim propModel = New PropertyModel(prop.Name, obj.Name, False, False)
        propModel.ValueAsObjectIdModel = New ObjectIdModel(valueObj, obj.Name)
        Dim wsDict = New DictionaryMassElementStyle(db)
        For Each oid As ObjectId In wsDict.Records
            Dim obj_ = CType(tr.GetObject(oid, OpenMode.ForRead), MassElementStyle)
            propModel.AllowedObjectIdModels.Add(New ObjectIdModel(oid, obj_.Name))
        Next
        Return propModel
    End Function

    ''' <summary>
    ''' Returns the dynamic block parameters and attribute values of a block reference, sorted by
    ''' Name. Any other entity type gets an empty list.
    ''' </summary>
    Public Function GetBlockReferenceProperties(ent As Entity, db As Database, tr As Transaction) As List(Of PropertyModel)
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(GetBlockReferenceProperties)}")

        Dim propModels = New List(Of PropertyModel)
        If Not TypeOf ent Is BlockReference Then
            Return propModels
        End If

        ' The reference is reopened read-only by its ObjectId through tr, so the collections read
        ' below come from the transaction's copy of the object.
        Dim blockRef = CType(tr.GetObject(ent.ObjectId, OpenMode.ForRead), BlockReference)
        ProcessDynamicBlockProperties(blockRef, propModels)
        ProcessAttributeReferences(blockRef, tr, propModels)
        ' The final sort makes the result independent of the order of the two calls above. A
        ' dynamic parameter and an attribute that share a name both stay in the list.
        Return propModels.OrderBy(Function(pm) pm.Name).ToList()
    End Function

    ''' <summary>
    ''' Appends a model with the third flag set to True for each writable dynamic parameter whose
    ''' type code is supported. Its allowed values are copied alongside it.
    ''' </summary>
    Private Sub ProcessDynamicBlockProperties(blockRef As BlockReference, models As List(Of PropertyModel))
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessDynamicBlockProperties)}")

        ' Non-dynamic references add nothing.
        If Not blockRef.IsDynamicBlock Then Return

        Dim propCol = blockRef.DynamicBlockReferencePropertyCollection
        For Each p As DynamicBlockReferenceProperty In propCol
            ' Read-only parameters and parameters with unsupported type codes are skipped before
            ' their Value is read.
            If p.ReadOnly OrElse Not IsSupportedPropertyType(p.PropertyTypeCode) Then Continue For

            Dim propModel = New PropertyModel(p.PropertyName, p.Value.ToString(), True, False)
            ' Each allowed value is converted to String as it is enumerated. An empty
            ' allowed-values array leaves AllowedValues empty, which the model then holds as-is.
            For Each v As String In p.GetAllowedValues()
                propModel.AllowedValues.Add(v)
            Next
            models.Add(propModel)
        Next
    End Sub

    ''' <summary>
    ''' Accepts exactly the codes 1, 2, 3 and 5. For example, 0, 4 and anything above 5 return
    ''' False.
    ''' </summary>
    Private Function IsSupportedPropertyType(propertyTypeCode As Integer) As Boolean
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(IsSupportedPropertyType)}")

        Select Case propertyTypeCode
            Case 1, 2, 3, 5
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Appends one model per attribute reference, with the fourth flag set to True. The tag is used
    ''' as the name and the text string as the value.
    ''' </summary>
    Private Sub ProcessAttributeReferences(blockRef As BlockReference, tr As Transaction, models As List(Of PropertyModel))
        _logger.LogDebug($"{NameOf(GetPropListByEntityTool)}.{NameOf(ProcessAttributeReferences)}")

        ' Returns early when there are no attribute references; the loop would add nothing in that
        ' case either.
        If blockRef.AttributeCollection.Count = 0 Then Return

        For Each oid As ObjectId In blockRef.AttributeCollection
            Dim attrRef As AttributeReference = CType(tr.GetObject(oid, OpenMode.ForRead), AttributeReference)
            ' Tags are not checked for duplicates, so two attributes with the same tag yield two
            ' models with the same Name.
            models.Add(New PropertyModel(attrRef.Tag, attrRef.TextString, False, True))
        Next
    End Sub
End Module
