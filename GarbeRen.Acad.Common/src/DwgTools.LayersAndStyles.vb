' Reads and changes layers, linetypes, dimension styles, text styles and multileader styles in an
' AutoCAD drawing database, and turns hexadecimal handle strings into ObjectIds. Each routine
' opens its own transaction on the database it is given, most of them falling back to the working
' database, and writes START and END log entries. Name lookups scan a symbol table with
' case-sensitive String.Equals and return ObjectId.Null when nothing matches. CreateLayer resolves
' its linetype through GetLineTypeId, GetLayerTableRecordByHandle resolves its id through
' GetObjectIdByHandle, and LockOptionLabelLayers builds a name list that LockLayers then applies.
Imports System.Windows
Imports System.Windows.Media
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Microsoft.Extensions.Configuration
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Logging
Imports System.Windows.Forms
Partial Public Module DwgTools

#Region "Public Subs/Functions"
#Region "Layers"
    ''' <summary>
    ''' Erases a layer only when nothing in the working database references it; a referenced layer
    ''' is silently left in place.
    ''' </summary>
    Public Sub DeleteLayer(oid As ObjectId)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteLayer)} START")

        'check to see if there is anything on the layer
        Dim oIdColl As New ObjectIdCollection
        oIdColl.Add(oid)
        ' Purge removes from the collection every id that is still referenced, so a count above
        ' zero afterwards means the layer is unused and can be erased. This always uses the
        ' working database, so oid must belong to it.
        HostApplicationServices.WorkingDatabase.Purge(oIdColl)
        If oIdColl.Count > 0 Then
            Using transMan = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim dbObj = transMan.GetObject(oid, OpenMode.ForWrite)
                Try
                    dbObj.Erase()
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
                ' Commits even when Erase failed and the failure was only logged.
                transMan.Commit()
            End Using
        End If

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(DeleteLayer)} END")

    End Sub
    ''' <summary>
    ''' Builds the record in memory first, then adds it to the layer table. CShort raises an
    ''' OverflowException for a colour outside the Int16 range before anything is added. No
    ''' existing-name check is made here, so duplicate names are left to LayerTable.Add.
    ''' </summary>
    Public Function CreateLayer(LayerName As String, LayerColor As Integer, _
                            Optional LineTypeName As String = "", Optional IsPlottable As Boolean = False, Optional db As Database = Nothing) As ObjectId

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(CreateLayer)} START")

        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        Dim newLayer As New LayerTableRecord()
        newLayer.Name = LayerName
        newLayer.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByAci, CShort(LayerColor))
        newLayer.IsPlottable = IsPlottable

        Using transMan = db.TransactionManager.StartTransaction
            ' LineTypeName must not be Nothing; an empty string means the new record keeps its
            ' default linetype.
            If Not LineTypeName.Equals(String.Empty) Then
                ' Runs a nested read transaction on the same database; an unknown name yields
                ' ObjectId.Null, and a failed assignment is only logged.
                Dim lineTypeId = GetLineTypeId(LineTypeName, db)
                Try
                    newLayer.LinetypeObjectId = lineTypeId
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try
            End If
            Dim layerTbl = CType(transMan.GetObject(db.LayerTableId, OpenMode.ForWrite), LayerTable)
            CreateLayer = layerTbl.Add(newLayer)
            ' Must follow Add so the transaction takes ownership of the new record and it is
            ' committed with the table change.
            transMan.AddNewlyCreatedDBObject(newLayer, True)
            transMan.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(CreateLayer)} END")

    End Function
    ''' <summary>
    ''' Returns the first linetype whose name matches exactly, for example "DASHED" does not match
    ''' "Dashed". When nothing matches, the return value is never assigned and stays ObjectId.Null.
    ''' The transaction is never committed because it only reads.
    ''' </summary>
    Public Function GetLineTypeId(LineTypeName As String, Optional db As Database = Nothing) As ObjectId

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLineTypeId)} START")

        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        Using trans = db.TransactionManager.StartTransaction
            Dim lineTypeTbl = CType(trans.GetObject(db.LinetypeTableId, OpenMode.ForRead), LinetypeTable)
            For Each oid As ObjectId In lineTypeTbl
                Dim rec = CType(trans.GetObject(oid, OpenMode.ForRead), LinetypeTableRecord)
                If rec.Name.Equals(LineTypeName) Then
                    GetLineTypeId = oid
                    Exit For
                End If
            Next
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLineTypeId)} END")

    End Function
#End Region
#Region "DimStyles"

    ''' <summary>
    ''' Has the same lookup rules as GetLineTypeId, but db is required and has no working-database
    ''' fallback.
    ''' </summary>
    Public Function GetDimStyleId(db As Database, DimStyleName As String) As ObjectId

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDimStyleId)} START")

        Using trans = db.TransactionManager.StartTransaction
            Dim dimStyleTbl = CType(trans.GetObject(db.DimStyleTableId, OpenMode.ForRead), DimStyleTable)
            For Each oid As ObjectId In dimStyleTbl
                Dim rec = CType(trans.GetObject(oid, OpenMode.ForRead), DimStyleTableRecord)
                If rec.Name.Equals(DimStyleName) Then
                    GetDimStyleId = oid
                    Exit For
                End If
            Next
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDimStyleId)} END")

    End Function
    ''' <summary>
    ''' Copies only the name of each dimension style into a DimStyleModel and returns the list
    ''' sorted by name.
    ''' </summary>
    Public Function GetDimStyles(db As Database, _
                                 Optional IncludeDependent As Boolean = True _
                                ) As List(Of DimStyleModel)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDimStyles)} START")

        Dim dimStyles As New List(Of DimStyleModel)

        Using trans = db.TransactionManager.StartTransaction
            Dim dimTbl = CType(trans.GetObject(db.DimStyleTableId, OpenMode.ForRead), DimStyleTable)
            For Each oid As ObjectId In dimTbl
                Dim rec = CType(trans.GetObject(oid, OpenMode.ForRead), DimStyleTableRecord)
                ' IsDependent marks records that come from an external reference; these are
                ' skipped only when IncludeDependent is False.
                If Not IncludeDependent AndAlso rec.IsDependent Then
                    'do nohting
                Else
                    Dim dm As New DimStyleModel
                    dm.Name = rec.Name
                    dimStyles.Add(dm)
                End If
            Next
        End Using

        Dim lst = (From ds In dimStyles Order By ds.Name Select ds).ToList

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDimStyles)} END")

        Return lst

    End Function
    ''' <summary>
    ''' Returns Nothing for an invalid id, and leaves before the END log entry. oid must refer to a
    ''' DimStyleTableRecord, or the CType raises an InvalidCastException.
    ''' </summary>
    Public Function GetDimStyleModel(db As Database, oid As ObjectId) As DimStyleModel

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDimStyleModel)} START")

        If Not oid.IsValid Then Return Nothing

        Dim dimStyle As DimStyleModel = Nothing

        Using trans = db.TransactionManager.StartTransaction
            Dim dimTbl = CType(trans.GetObject(db.DimStyleTableId, OpenMode.ForRead), DimStyleTable)
            Dim rec = CType(trans.GetObject(oid, OpenMode.ForRead), DimStyleTableRecord)

            dimStyle = New DimStyleModel
            dimStyle.Name = rec.Name

        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetDimStyleModel)} END")

        Return dimStyle

    End Function
#End Region
#Region "TextStyles"

    ''' <summary>
    ''' Uses the same exact-name scan over the text style table; it returns ObjectId.Null when
    ''' nothing matches.
    ''' </summary>
    Public Function GetTextStyleId(TextStyleName As String, Optional db As Database = Nothing) As ObjectId

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetTextStyleId)} START")

        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        Using trans = db.TransactionManager.StartTransaction
            Dim textStyleTbl = CType(trans.GetObject(db.TextStyleTableId, OpenMode.ForRead), TextStyleTable)
            For Each oid As ObjectId In textStyleTbl
                Dim rec = CType(trans.GetObject(oid, OpenMode.ForRead), TextStyleTableRecord)
                If rec.Name.Equals(TextStyleName) Then
                    GetTextStyleId = oid
                    Exit For
                End If
            Next
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetTextStyleId)} END")

    End Function
#End Region
#Region "MLeaderStyle"

    ''' <summary>
    ''' Multileader styles live in a dictionary keyed by name rather than in a symbol table, so a
    ''' direct Contains/GetAt replaces the scan.
    ''' </summary>
    Public Function GetMleaderStyleId(MleaderStyleName As String, Optional db As Database = Nothing) As ObjectId

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetMleaderStyleId)} START")

        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        Using trans = db.TransactionManager.StartTransaction
            Dim dict As DBDictionary = CType(trans.GetObject(db.MLeaderStyleDictionaryId, OpenMode.ForRead), DBDictionary)
            If dict.Contains(MleaderStyleName) Then
                ' Returning inside Using disposes the transaction, but it skips the END log entry;
                ' when the name is absent, the function falls through and returns ObjectId.Null.
                Return dict.GetAt(MleaderStyleName)
            End If
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetMleaderStyleId)} END")

    End Function
#End Region
#Region "General"
    ''' <summary>
    ''' Handle is hexadecimal text; for example, "1F" becomes 31. Text that is not hexadecimal
    ''' raises an uncaught FormatException before any database access.
    ''' </summary>
    Public Function GetObjectIdByHandle(Handle As String, Optional db As Database = Nothing) As ObjectId

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetObjectIdByHandle)} START")

        Dim res = Convert.ToInt64(Handle, 16) 'Convert hexadecimal string value to a Int64
        Dim stringHandle = New Autodesk.AutoCAD.DatabaseServices.Handle(res)

        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        Try
            ' False means no id is created for an unused handle, so an unknown handle raises an
            ' exception instead.
            GetObjectIdByHandle = db.GetObjectId(False, stringHandle, 0)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' An unknown handle is an expected outcome and leaves the result as ObjectId.Null
            ' without logging; other errors are logged and also return ObjectId.Null.
            If ex.ErrorStatus = ErrorStatus.UnknownHandle Then
                'this is ok
            Else
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End If
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetObjectIdByHandle)} END")

    End Function
#End Region
#Region "Layer"
    Public Function GetLayerTableRecordByHandle(handle As String, db As Database) As LayerTableRecord

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayerTableRecordByHandle)} START")

        ' Pre-assigns a blank, non-database record, so callers get this placeholder instead of
        ' Nothing when the lookup fails.
        GetLayerTableRecordByHandle = New LayerTableRecord

        Try

            Using trans = db.TransactionManager.StartTransaction
                ' An unknown handle yields ObjectId.Null from GetObjectIdByHandle, which makes
                ' GetObject throw; that exception is caught below. A handle that names a non-layer
                ' object raises an InvalidCastException, which the Autodesk-only Catch does not
                ' handle.
                GetLayerTableRecordByHandle = CType(trans.GetObject(GetObjectIdByHandle(handle, db), OpenMode.ForRead), LayerTableRecord)
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")

        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayerTableRecordByHandle)} END")

    End Function
    ''' <summary>
    ''' Parses hexadecimal text into a Handle without touching any database; for example, "2A" gives
    ''' handle 42.
    ''' </summary>
    Public Function GetHandle(Handle As String) As Handle

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveLocationOpt)} START")

        Dim handleVal As Long = Convert.ToInt64(Handle, 16)
        Dim stringHandle = New Autodesk.AutoCAD.DatabaseServices.Handle(handleVal)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveLocationOpt)} END")
        Return stringHandle

    End Function
    ''' <summary>
    ''' Builds one LayerModel per included layer and returns them sorted by name.
    ''' </summary>
    Public Function GetLayers(db As Database, Optional IncludeDependent As Boolean = True) As List(Of LayerModel)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayers)} START")

        Dim layers As New List(Of LayerModel)

        Using trans = db.TransactionManager.StartTransaction
            Dim layTbl = CType(trans.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            For Each oid As ObjectId In layTbl
                Dim rec = CType(trans.GetObject(oid, OpenMode.ForRead), LayerTableRecord)
                If Not IncludeDependent AndAlso rec.IsDependent Then
                    'do nohting
                Else
                    ' Opens each layer's linetype record so the model can carry the linetype name
                    ' instead of its id.
                    Dim ltt = CType(trans.GetObject(rec.LinetypeObjectId, OpenMode.ForRead), LinetypeTableRecord)
                    ' The brush uses the RGB value that AutoCAD reports for the layer colour, so
                    ' an index colour such as ACI 1 becomes the brush colour 255,0,0.
                    Dim l As New LayerModel(rec,
                                            rec.Name,
                                            ltt.Name,
                                            rec.Color.ColorNameForDisplay,
                                            New SolidColorBrush(System.Windows.Media.Color.FromRgb(rec.Color.ColorValue.R, rec.Color.ColorValue.G, rec.Color.ColorValue.B)))

                    layers.Add(l)
                End If
            Next
        End Using

        Dim lst = (From lay In layers Order By lay.Name Select lay).ToList

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayers)} END")

        Return lst

    End Function
    ''' <summary>
    ''' Sets the lock state to lck on the named layers, or on every layer when lays is Nothing. An
    ''' empty list matches no layer, so it changes nothing.
    ''' </summary>
    Public Sub LockLayers(Optional lays As List(Of LayerModel) = Nothing,
                           Optional lck As Boolean = True,
                           Optional db As Database = Nothing)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(LockLayers)} START")

        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        Using trans = db.TransactionManager.StartTransaction
            Dim layTbl = CType(trans.GetObject(db.LayerTableId, OpenMode.ForWrite), LayerTable)
            For Each oid As ObjectId In layTbl
                Dim lt = CType(trans.GetObject(oid, OpenMode.ForRead), LayerTableRecord)
                ' Layers that already have the requested state are skipped, so only real changes
                ' upgrade a record to write mode.
                If lt.IsLocked = lck Then Continue For

                If lays IsNot Nothing Then
                    Dim fnd As Boolean = False
                    ' Matches on layer name only; the other LayerModel fields are ignored. For
                    ' example, lays containing "A" with lck True locks an unlocked "A" and leaves
                    ' "B" untouched.
                    For Each l In lays
                        If lt.Name = l.Name Then
                            fnd = True
                            Exit For
                        End If
                    Next
                    If Not fnd Then Continue For
                End If

                ' Upgrades the already-open record to write mode in the same transaction, so that
                ' lt can be modified on the next line.
                trans.GetObject(oid, OpenMode.ForWrite)
                lt.IsLocked = lck
                lt.IsOff = lt.IsOff

            Next
            trans.Commit()
        End Using

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(LockLayers)} END")

    End Sub
    ''' <summary>
    ''' When locking, only the option label layer is affected. When unlocking, the option title
    ''' layer is released as well.
    ''' </summary>
    Public Sub LockOptionLabelLayers(Optional lck As Boolean = True, Optional db As Database = Nothing)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(LockOptionLabelLayers)} START")

        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        Dim lblOid = GetLayerId(db, GarbeRenDefaults.OptionLabelLayerName)
        Dim titleOid = GetLayerId(db, GarbeRenDefaults.OptionTitleLayerName)

        Dim lays As New List(Of LayerModel)
        ' A layer that GetLayerId does not find is left out. If both are missing, the list stays
        ' empty, not Nothing, so LockLayers changes nothing instead of affecting all layers.
        If lblOid.IsValid Then
            lays.Add(GetLayerModel(db, lblOid))
        End If
        If Not lck AndAlso titleOid.IsValid Then
            lays.Add(GetLayerModel(db, titleOid))
        End If
        LockLayers(lays, lck, db)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(LockOptionLabelLayers)} END")

    End Sub
#End Region

#End Region

End Module
