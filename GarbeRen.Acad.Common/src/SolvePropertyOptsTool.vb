' Applies conditional values to the properties of one drawing entity. SolvePropertyOptConditions
' checks each condition's rule against the option selections. For each match with a non-empty
' value, it opens the entity for write in a transaction of its own. It then sends the work to a
' dynamic block parameter setter, an attribute text setter, or a reflection-based setter over the
' entity's type hierarchy, and commits. Values starting with "@" are offsets added to the current
' value; any other value replaces it. Failures end up in the log file's ErrorMessages, or as
' warnings from the typed setters, and some can zoom to the entity and show a modal box.
Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models

Module SolvePropertyOptsTool

    ''' <summary>
    ''' Conditions are handled in list order and each match commits on its own, so when two matching
    ''' conditions target the same property, the later one's value is the one left on the entity.
    ''' slf is only ever appended to, through its ErrorMessages collection.
    ''' </summary>
    Public Sub SolvePropertyOptConditions(ByVal po As PropertyOpt, ByVal OptSels As List(Of OptSel), ByRef slf As SolveLogFile, ByVal showProgression As Boolean, ByVal titleBoxMessage As String)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SolvePropertyOptConditions)}", Nothing)

        For Each poc As PropertyOptCond In po.Conditions
            If OptionRule.SolveRule(OptSels, poc.Rule) = True Then

                ' This runs for every condition whose rule holds, before the empty-value check, so
                ' it is reached even when that condition then sets nothing.
                SolveTools.GetKeywordFromUser(showProgression, "9.Solve Property Options")

                If String.IsNullOrEmpty(poc.OptValue) = False Then
                    SolvePropertyOptTransaction(po, poc, slf, showProgression, titleBoxMessage)
                End If
            End If

        Next

    End Sub

    Private Sub SolvePropertyOptTransaction(ByVal po As PropertyOpt, ByVal poc As PropertyOptCond, ByRef slf As SolveLogFile, ByVal showProgression As Boolean, ByVal titleBoxMessage As String)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SolvePropertyOptTransaction)}", Nothing)

        ' Dispose without Commit aborts an AutoCAD transaction. An exception that escapes the
        ' setters below therefore discards any change made for this condition, while conditions
        ' already committed stay applied.
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            ' The entity is opened for write here, and every setter below changes this same object
            ' in place.
            Dim ent As Entity = CType(tr.GetObject(po.Ent.ObjectId, OpenMode.ForWrite), Entity)

            ' Log Message
            GarbeRen.Logging.LogService._logger.LogDebug("SolvePropertyOpts", New Dictionary(Of String, String) From {
                                                            {"Entity", ent.ObjectId.ToString},
                                                            {"Property", poc.SelProperty.Name},
                                                            {"Value", poc.OptValue}
                                                            })

            ' The dynamic block flag is tested first, so a property flagged as both dynamic and
            ' attribute is only handled as a dynamic block parameter.
            If poc.SelProperty.IsDynamicBlockProperty Then
                SolveDynamicBlockProperty(ent, poc, slf)
            ElseIf poc.SelProperty.IsAttribute Then
                SolveAttributeProperty(ent, poc, tr)
            Else
                SolveGeneralProperty(ent, poc, slf, showProgression, titleBoxMessage)
            End If

            tr.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Anything that is not a dynamic block reference is ignored without any error. The loop does
    ''' not stop at the first name match, so every parameter with that name receives the value.
    ''' </summary>
    Private Sub SolveDynamicBlockProperty(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByRef slf As SolveLogFile)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SolveDynamicBlockProperty)}", Nothing)

        If Not TypeOf ent Is BlockReference Then Exit Sub
        Dim blkRef As BlockReference = CType(ent, BlockReference)
        If blkRef.IsDynamicBlock Then
            Dim propCol As DynamicBlockReferencePropertyCollection = blkRef.DynamicBlockReferencePropertyCollection
            For Each prop As DynamicBlockReferenceProperty In propCol
                If prop.PropertyName = poc.SelProperty.Name Then
                    Try
                        ' "@" makes the value a delta. For a current value of 10.0, "@2.5" gives
                        ' 12.5, while "2.5" gives 2.5.
                        Dim isRelativeValue As Boolean = poc.OptValue.StartsWith("@")

                        ' Only type codes 1, 2, 3 and 5 are written, and parameters with any other
                        ' code are left unchanged.
                        Select Case prop.PropertyTypeCode
                            Case 1
                                prop.Value = SolveRelativeDouble(prop.Value, poc.OptValue, isRelativeValue)

                            Case 2
                                prop.Value = SolveRelativeInt32(prop.Value, poc.OptValue, isRelativeValue)

                            Case 3
                                prop.Value = SolveRelativeInt16(prop.Value, poc.OptValue, isRelativeValue)

                            Case 5 ' name of entity as a string
                                prop.Value = poc.OptValue

                        End Select
                    Catch ex As Exception When TypeOf ex Is Autodesk.AutoCAD.Runtime.Exception OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                        ' The filter catches AutoCAD errors, text that does not parse, and numbers
                        ' that do not fit the target type. These are recorded in slf no matter
                        ' what showProgression is, and no message box is shown. Any other
                        ' exception type escapes and aborts the transaction.
                        Dim errorMsg As New ErrorMessageModel("Property Option failed to set Dynamic Block Property '" & prop.PropertyName & "' to '" & poc.OptValue & "'.", ex.Message, ex.StackTrace)
                        errorMsg.Entities.Add(New EntityModel(ent))
                        slf.ErrorMessages.Add(errorMsg)
                        GarbeRen.Logging.LogService._logger.LogError("Error in SolvePropertyOpts", ex)
                    End Try
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Every attribute whose Tag equals the selected property name gets the text verbatim; "@" has
    ''' no meaning here. Nothing is caught, so a failure aborts the whole transaction.
    ''' </summary>
    Private Sub SolveAttributeProperty(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByVal tr As Transaction)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SolveAttributeProperty)}", Nothing)

        If Not TypeOf ent Is BlockReference Then Exit Sub

        ' This reopens the entity already opened for write in the same transaction, only to read
        ' its attribute ids.
        Dim blkRef As BlockReference = CType(tr.GetObject(ent.ObjectId, OpenMode.ForRead), BlockReference)
        If blkRef.AttributeCollection.Count > 0 Then
            For Each id As ObjectId In blkRef.AttributeCollection
                Dim attributeReference As AttributeReference = CType(tr.GetObject(id, OpenMode.ForWrite), AttributeReference)
                If attributeReference.Tag = poc.SelProperty.Name Then
                    attributeReference.TextString = poc.OptValue
                End If
            Next
        End If

    End Sub

    Private Function SolveRelativeDouble(ByVal currentValue As Double, ByVal optValue As String, ByVal isRelative As Boolean) As Double

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SolveRelativeDouble)}", Nothing)

        If isRelative Then
            Return currentValue + Convert.ToDouble(optValue.Substring(1))
        Else
            Return Convert.ToDouble(optValue)
        End If

    End Function

    ''' <summary>
    ''' Same scheme as SolveRelativeDouble. For example, "@-3" applied to 7 returns 4, and "-3"
    ''' returns -3.
    ''' </summary>
    Private Function SolveRelativeInt32(ByVal currentValue As Int32, ByVal optValue As String, ByVal isRelative As Boolean) As Int32

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SolveRelativeInt32)}", Nothing)

        If isRelative Then
            Return currentValue + Convert.ToInt32(optValue.Substring(1))
        Else
            Return Convert.ToInt32(optValue)
        End If

    End Function

    ''' <summary>
    ''' Convert.ToInt16 throws OverflowException for text outside the Int16 range. The caller's
    ''' exception filter records it as a failed parameter.
    ''' </summary>
    Private Function SolveRelativeInt16(ByVal currentValue As Int16, ByVal optValue As String, ByVal isRelative As Boolean) As Int16

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SolveRelativeInt16)}", Nothing)

        If isRelative Then
            Return currentValue + Convert.ToInt16(optValue.Substring(1))
        Else
            Return Convert.ToInt16(optValue)
        End If

    End Function

    ''' <summary>
    ''' Walks from System.Object down to the entity's own type and keeps, at each level, only the
    ''' property names not already present one level up. A name is therefore normally visited once,
    ''' at the level that introduces it. Read-only properties are skipped, except on a Hatch or for
    ''' a property named PatternName. On a Hatch, other read-only properties also pass and are only
    ''' filtered later by type and name.
    ''' </summary>
    Private Sub SolveGeneralProperty(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByRef slf As SolveLogFile, ByVal showProgression As Boolean, ByVal titleBoxMessage As String)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SolveGeneralProperty)}", Nothing)

        Dim typeHierarchy As List(Of Type) = GetTypeHierarchy(ent)
        Dim prevProps As PropertyDescriptorCollection = Nothing

        For Each btype As Type In typeHierarchy
            Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(btype).Sort()
            ' The previous level's collection is saved before prevProps is overwritten, so the
            ' comparison is against the parent type and not the current one.
            Dim prevTemp As PropertyDescriptorCollection = prevProps
            prevProps = props
            Dim uniqueProperties As PropertyDescriptorCollection = GetUniqueProperties(props, prevTemp) ' Find Entity specific properties

            For Each prop As PropertyDescriptor In uniqueProperties
                If prop.IsReadOnly AndAlso TypeOf ent IsNot Hatch AndAlso prop.Name <> "PatternName" Then
                    Continue For
                ElseIf IsSupportedPropertyType(prop, ent) Then
                    ProcessProperty(ent, poc, slf, showProgression, titleBoxMessage, prop)
                End If
            Next
        Next

    End Sub

    Private Function GetTypeHierarchy(ByVal ent As Entity) As List(Of Type)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(GetTypeHierarchy)}", Nothing)

        Dim btypes As New List(Of Type)
        Dim btype As Type = ent.GetType

        ' Climbs BaseType until Nothing. After Reverse, the list for a Hatch starts with Object
        ' and ends with Hatch.
        Do
            btypes.Add(btype)
            btype = btype.BaseType
        Loop While btype IsNot Nothing

        btypes.Reverse()

        Return btypes

    End Function

    ''' <summary>
    ''' Matching is by name only, and case-sensitive (ignoreCase False). When baseProps is Nothing,
    ''' as at the first level, every property is returned.
    ''' </summary>
    Private Function GetUniqueProperties(ByVal allprops As PropertyDescriptorCollection, ByVal baseProps As PropertyDescriptorCollection) As PropertyDescriptorCollection

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(GetUniqueProperties)}", Nothing)

        Dim news As New List(Of PropertyDescriptor)

        For Each pd As PropertyDescriptor In allprops
            If baseProps Is Nothing OrElse baseProps.Find(pd.Name, False) Is Nothing Then
                news.Add(pd)
            End If
        Next

        Return New PropertyDescriptorCollection(news.ToArray())

    End Function

    ''' <summary>
    ''' Color and ObjectId are set directly in SetGeneralPropertyValue, and Double, Point2d, Point3d
    ''' and String in SetComplexPropertyValue. A Hatch's PatternName is admitted whatever its type,
    ''' because SetHatchPattern handles it.
    ''' </summary>
    Private Function IsSupportedPropertyType(ByVal prop As PropertyDescriptor, ByVal ent As Entity) As Boolean

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(IsSupportedPropertyType)}", Nothing)

        Return prop.PropertyType Is GetType(Double) OrElse
           prop.PropertyType Is GetType(Point2d) OrElse
           prop.PropertyType Is GetType(Point3d) OrElse
           prop.PropertyType Is GetType(ObjectId) OrElse
           prop.PropertyType Is GetType(String) OrElse
           prop.PropertyType Is GetType(Color) OrElse
           (TypeOf ent Is Hatch AndAlso
            prop.Name = "PatternName")

    End Function

    Private Sub ProcessProperty(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByRef slf As SolveLogFile, ByVal showProgression As Boolean, ByVal titleBoxMessage As String, ByVal prop As PropertyDescriptor)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(ProcessProperty)}", Nothing)

        ' PatternName on a Hatch is set through Hatch.SetHatchPattern rather than the descriptor,
        ' which keeps the hatch's existing PatternType.
        If poc.SelProperty.Name = "PatternName" AndAlso TypeOf ent Is Hatch AndAlso prop.Name = "PatternName" Then
            SetHatchPattern(ent, poc, slf, showProgression, titleBoxMessage)
        ElseIf prop.Name = poc.SelProperty.Name Then ' We have the property name.
            SetGeneralPropertyValue(ent, poc, slf, showProgression, titleBoxMessage, prop)
        End If

    End Sub

    Private Sub SetHatchPattern(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByRef slf As SolveLogFile, ByVal showProgression As Boolean, ByVal titleBoxMessage As String)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SetHatchPattern)}", Nothing)

        Try
            Dim hatch As Hatch = CType(ent, Hatch)
            hatch.SetHatchPattern(hatch.PatternType, poc.OptValue)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            GarbeRen.Logging.LogService._logger.LogError("Error in SolvePropertyOpts", ex)
            Dim errorMsg As New ErrorMessageModel("Property Option failed to set hatch pattern '" & poc.OptValue & "'.", ex.Message, ex.StackTrace)
            errorMsg.Entities.Add(New EntityModel(ent))
            slf.ErrorMessages.Add(errorMsg)
            If showProgression = True Then
                Dim ids As New List(Of ObjectId)
                ids.Add(ent.ObjectId)
                DwgTools.ZoomObjects(New ObjectIdCollection(ids.ToArray))
                Dim cmb As New Views.CustomMessageBox(titleBoxMessage, "Property Option failed with value property: '" & poc.OptValue & "'.")
                Application.ShowModalWindow(cmb)
            End If
        End Try

    End Sub

    Private Sub SetGeneralPropertyValue(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByRef slf As SolveLogFile, ByVal showProgression As Boolean, ByVal titleBoxMessage As String, ByVal prop As PropertyDescriptor)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SetGeneralPropertyValue)}", Nothing)

        Dim valueObj As Object = Nothing
        Try
            ' A property whose current value is Nothing is left unchanged. Exceptions from parsing
            ' or from the descriptor calls land in the catch below.
            valueObj = prop.GetValue(ent)
            If valueObj IsNot Nothing Then
                If prop.PropertyType Is GetType(ObjectId) Then
                    prop.SetValue(ent, poc.OptValueAsObjectIdModel.ObjectId)
                ElseIf prop.PropertyType Is GetType(Color) Then
                    prop.SetValue(ent, poc.OptValueAsColor)
                Else
                    SetComplexPropertyValue(ent, poc, prop, valueObj)
                End If
            End If
        Catch ex As Exception
            HandleGeneralPropertyException(ent, poc, slf, showProgression, titleBoxMessage, ex)
        End Try

    End Sub

    Private Sub SetComplexPropertyValue(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByVal prop As PropertyDescriptor, ByVal valueObj As Object)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SetComplexPropertyValue)}", Nothing)

        ' The Length check keeps Substring from failing on an empty value, which the caller's
        ' non-empty check already excludes.
        Dim isRelativeValue As Boolean = poc.OptValue.Length > 0 AndAlso poc.OptValue.Substring(0, 1) = "@"
        If prop.PropertyType Is GetType(Double) Then
            SetDoublePropertyValue(ent, poc, prop, valueObj, isRelativeValue)
        ElseIf prop.PropertyType Is GetType(Point2d) Then
            SetPoint2dPropertyValue(ent, poc, prop, valueObj, isRelativeValue)
        ElseIf prop.PropertyType Is GetType(Point3d) Then
            SetPoint3dPropertyValue(ent, poc, prop, valueObj, isRelativeValue)
        ElseIf prop.PropertyType Is GetType(String) Then
            SetStringPropertyValue(ent, poc, prop)
        End If

    End Sub

    Private Sub SetDoublePropertyValue(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByVal prop As PropertyDescriptor, ByVal valueObj As Object, ByVal isRelative As Boolean)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SetDoublePropertyValue)}", Nothing)

        Try
            Dim currentValue As Double = CDbl(valueObj)
            Dim newValue As Double = currentValue

            If isRelative Then
                Dim deltaValue As Double
                If prop.Name = "Rotation" Then
                    poc.OptValue = CStr(Convert.ToDouble(poc.OptValue.Substring(1)) * Math.PI / 180.0)
                    deltaValue = Convert.ToDouble(poc.OptValue)
                Else
                    deltaValue = Convert.ToDouble(poc.OptValue.Substring(1))
                End If
                newValue = currentValue + deltaValue
            Else
                If prop.Name = "Rotation" Then
                    poc.OptValue = CStr(Convert.ToDouble(poc.OptValue) * Math.PI / 180.0)
                End If
                newValue = Convert.ToDouble(poc.OptValue)
            End If
            prop.SetValue(ent, newValue)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try

    End Sub

    Private Sub SetPoint2dPropertyValue(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByVal prop As PropertyDescriptor, ByVal valueObj As Object, ByVal isRelative As Boolean)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SetPoint2dPropertyValue)}", Nothing)

        Try
            Dim currentValue As Point2d = CType(valueObj, Point2d)
            Dim newValue As Point2d = currentValue

            ' Accepts "(x,y)" or "x,y", optionally after "@". "@(1,-2)" on (5,5) yields (6,3). The
            ' text is split on commas, so the numbers themselves cannot contain a comma. Fewer
            ' than two parts throws IndexOutOfRangeException, which SetGeneralPropertyValue's
            ' catch receives.
            If isRelative Then
                Dim optValueParts As String = poc.OptValue.Substring(1)
                optValueParts = optValueParts.Trim("("c, ")"c)
                Dim values As String() = optValueParts.Split(","c)
                newValue = New Point2d(currentValue.X + Double.Parse(values(0)), currentValue.Y + Double.Parse(values(1)))
            Else
                Dim trimmedOptValue As String = poc.OptValue.Trim("("c, ")"c)
                Dim values As String() = trimmedOptValue.Split(","c)
                newValue = New Point2d(CType(values(0), Double), CType(values(1), Double))
            End If
            prop.SetValue(ent, newValue)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try

    End Sub

    Private Sub SetPoint3dPropertyValue(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByVal prop As PropertyDescriptor, ByVal valueObj As Object, ByVal isRelative As Boolean)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SetPoint3dPropertyValue)}", Nothing)

        Try
            Dim currentValue As Point3d = CType(valueObj, Point3d)
            Dim newValue As Point3d = currentValue

            ' Same format as the 2D case but with three parts. "@(0,0,10)" raises Z by 10, and
            ' "(1,2,3)" replaces the point.
            If isRelative Then
                Dim optValueParts As String = poc.OptValue.Substring(1)
                optValueParts = optValueParts.Trim("("c, ")"c)
                Dim values As String() = optValueParts.Split(","c)
                newValue = New Point3d(currentValue.X + Double.Parse(values(0)), currentValue.Y + Double.Parse(values(1)), currentValue.Z + Double.Parse(values(2)))
            Else
                Dim trimmedOptValue As String = poc.OptValue.Trim("("c, ")"c)
                Dim values As String() = trimmedOptValue.Split(","c)
                newValue = New Point3d(CType(values(0), Double), CType(values(1), Double), CType(values(2), Double))
            End If

            ' AndAlso binds tighter than OrElse, so this reads as a Member with StartPoint or a
            ' Member with EndPoint. Those endpoints are changed through Member.Set, passing the
            ' other endpoint unchanged, instead of through the descriptor.
            If TypeOf ent Is Autodesk.Aec.Structural.DatabaseServices.Member AndAlso prop.Name = "StartPoint" OrElse TypeOf ent Is Autodesk.Aec.Structural.DatabaseServices.Member AndAlso prop.Name = "EndPoint" Then
                Dim member As Autodesk.Aec.Structural.DatabaseServices.Member = CType(ent, Autodesk.Aec.Structural.DatabaseServices.Member)
                If prop.Name = "StartPoint" Then
                    member.Set(newValue, member.EndPoint)
                Else
                    member.Set(member.StartPoint, newValue)
                End If
            Else
                prop.SetValue(ent, newValue)
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' The string is stored verbatim, and a leading "@" is kept as text.
    ''' </summary>
    Private Sub SetStringPropertyValue(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByVal prop As PropertyDescriptor)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(SetStringPropertyValue)}", Nothing)

        Try
            Dim convertedValue As String = poc.OptValue
            prop.SetValue(ent, convertedValue)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' An inner AutoCAD error with NotApplicable status is dropped with nothing logged or recorded.
    ''' Otherwise, with showProgression the entity is zoomed and a modal box is shown without adding
    ''' to slf. Without it, the error goes into slf. In both of those cases the error is also
    ''' logged.
    ''' </summary>
    Private Sub HandleGeneralPropertyException(ByVal ent As Entity, ByVal poc As PropertyOptCond, ByRef slf As SolveLogFile, ByVal showProgression As Boolean, ByVal titleBoxMessage As String, ByVal ex As Exception)

        GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(SolvePropertyOptsTool)}.{NameOf(HandleGeneralPropertyException)}", Nothing)

        If TypeOf ex.InnerException Is Autodesk.AutoCAD.Runtime.Exception AndAlso TryCast(ex.InnerException, Autodesk.AutoCAD.Runtime.Exception).ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus.NotApplicable Then Exit Sub ' Probably trying to set a property on a non-writable object
        If showProgression = True Then
            Dim ids As New List(Of ObjectId)
            ids.Add(ent.ObjectId)
            DwgTools.ZoomObjects(New ObjectIdCollection(ids.ToArray))
            Dim cmb As New Views.CustomMessageBox(titleBoxMessage, "Property Option failed with value property: '" & poc.OptValue & "'.")
            Application.ShowModalWindow(cmb)
        Else
            Dim errorMsg As New ErrorMessageModel("Property Option failed with value property:'" & poc.OptValue & "'.", ex.Message, ex.StackTrace)
            errorMsg.Entities.Add(New EntityModel(ent))
            slf.ErrorMessages.Add(errorMsg)
        End If

        GarbeRen.Logging.LogService._logger.LogError("Error in SolvePropertyOpts", ex)

    End Sub

End Module
