Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.Logging

Partial Public Module SolveTools

    ''' <summary>
    ''' One metrics entry per solve stage; the keys are fixed here, so any stage looked up under
    ''' another name must be added to this list.
    ''' </summary>
    Private ExecutionMetrics As New Dictionary(Of String, ExecutionMetrics) From {
    {"PreSolve", New ExecutionMetrics()},
    {"MainSolve", New ExecutionMetrics()},
    {"PostSolve", New ExecutionMetrics()},
    {"PreSolve_OpenDrawing", New ExecutionMetrics()},
    {"PostSolve_SaveDrawing", New ExecutionMetrics()}
}

    ''' <summary>
    ''' Creates and returns an empty DataTable initialized with 
    ''' columns mirroring the properties of AutoCAD LayerTableRecord.
    ''' 
    ''' Technical Notes:
    ''' - Encapsulates the schema definition for layer data
    ''' - Provides type-safe column definitions for layer attributes
    ''' - Acts as a template for storing and manipulating layer information
    ''' </summary>
    ''' <returns>A pre-configured DataTable for storing layer data</returns>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303")>
    Public Function GetEmptyLayerDataTable() As DataTable

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(GetEmptyLayerDataTable)} START")
        ' The column names below are the keys that SaveLayerData and both restore methods read
        ' and write, so renaming one means changing all of them together. "Name" has no type
        ' given and so holds a String.
        Dim ldt As DataTable = New DataTable()
        ldt.Columns.Add("Name")
        ldt.Columns.Add("Off", GetType(Boolean))
        ldt.Columns.Add("Locked", GetType(Boolean))
        ldt.Columns.Add("Frozen", GetType(Boolean))
        ' The Color object itself is stored, not an index, so true colours and colour-book
        ' colours survive a save and restore.
        ldt.Columns.Add("Color", GetType(Autodesk.AutoCAD.Colors.Color))
        ldt.Columns.Add("LineType", GetType(String))
        ldt.Columns.Add("Plot", GetType(Boolean))
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(GetEmptyLayerDataTable)} END")
        Return ldt
    End Function

    ''' <summary>
    ''' Captures comprehensive information about all layers in the current AutoCAD drawing
    ''' 
    ''' Detailed Workflow:
    ''' 1. Iterate through each layer in the drawing's layer table
    ''' 2. Extract key layer properties using the provided transaction
    ''' 3. Store layer information in a structured DataTable
    ''' 4. Handle linetype resolution for each layer
    ''' </summary>
    ''' <param name="tr">Active transaction for database access</param>
    ''' <param name="db">Database containing the layer information</param>
    ''' <param name="LayerDataTable">DataTable to populate with layer details</param>
    ''' <remarks>
    ''' Key Captured Properties:
    ''' - Layer Name
    ''' - Visibility State (Off)
    ''' - Lock Status
    ''' - Freeze State
    ''' - Color
    ''' - Linetype
    ''' - Plot Setting
    ''' Typical Usage:
    ''' Called before layer modifications to capture existing layer state
    ''' </remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303")>
    Public Sub SaveLayerData(ByVal tr As Transaction, ByVal db As Database, ByRef LayerDataTable As DataTable)

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SaveLayerData)} START")

        ' Open the Layer, Linetype tables for read 
        Dim layer_tbl As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
        Dim lnt_tbl As LinetypeTable = tr.GetObject(db.LinetypeTableId, OpenMode.ForRead)

        ' Rows are appended and the table is never cleared here, so calling this twice on one
        ' table gives duplicate names, and the restore methods use the first matching row.
        Dim layer_obid As ObjectId
        For Each layer_obid In layer_tbl
            Dim layer_tr As LayerTableRecord = tr.GetObject(layer_obid, OpenMode.ForRead)
            ' Every layer is captured, including xref-dependent ones named "xref|layer".
            Dim layer_dr As DataRow = LayerDataTable.Rows.Add()
            layer_dr("Name") = layer_tr.Name
            layer_dr("Off") = layer_tr.IsOff
            layer_dr("Locked") = layer_tr.IsLocked
            layer_dr("Frozen") = layer_tr.IsFrozen
            layer_dr("Color") = layer_tr.Color
            layer_dr("Plot") = layer_tr.IsPlottable

            ' Get the layers linetype's name 
            Dim LNT_Tr As LinetypeTableRecord =
            tr.GetObject(layer_tr.LinetypeObjectId,
                         OpenMode.ForRead)
            ' The linetype is stored by name because ObjectIds do not carry over to another
            ' database. The restore methods look it up again by that name.
            layer_dr("LineType") = LNT_Tr.Name
        Next
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SaveLayerData)} END")
    End Sub

    ''' <summary>
    ''' Comprehensively restores layer settings from a stored DataTable to the current drawing
    ''' 
    ''' Advanced Features:
    ''' 1. Handles solved layer identification and matching
    ''' 2. Restores layer properties with intelligent matching
    ''' 3. Manages layer visibility, lock, freeze state
    ''' 4. Supports partial and full layer restoration
    ''' </summary>
    ''' <param name="lspecfile">Path to the project specification file</param>
    ''' <param name="ldt">DataTable containing previously saved layer data</param>
    ''' <param name="ost">Optional optional set for contextual layer restoration</param>
    ''' <remarks>
    ''' Matching Strategies:
    ''' - Exact layer name match
    ''' - Solved layer name match
    ''' - Optional set-based name transformation
    ''' Restoration Logic:
    ''' - Prioritizes exact layer name matches
    ''' - Falls back to solved layer name matching
    ''' - Sets linetypes dynamically
    ''' </remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303")>
    Public Sub RestoreAllLayerData(ByVal lspecfile As String, ByVal ldt As DataTable, Optional ByVal ost As OptSet = Nothing)


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(RestoreAllLayerData)} START")
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lspecfile)

        ' The transaction below runs on WorkingDatabase but reads the active document's
        ' tables, so the active document's database must be the working database.
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim LayerTable As LayerTable = tr.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
            Dim lintTable As LinetypeTable = tr.GetObject(HostApplicationServices.WorkingDatabase.LinetypeTableId, OpenMode.ForRead)
            ' The layer table is opened for write, but no layers are added or removed. Only
            ' existing records are changed.
            For Each LayerTableRecordId As ObjectId In LayerTable

                Dim LayerTableRecord As LayerTableRecord = tr.GetObject(LayerTableRecordId, OpenMode.ForRead)
                ' With ost set to an option set with Code "A", solvedname is "-A|". A layer
                ' "Plan-A|Walls" then maps to lyrname "Plan|Walls", its base layer.
                Dim solvedname As String = ""
                If ost Is Nothing Then
                    solvedname = GarbeRen.Common.GarbeRenDefaults.SolvedExtension & "|" 'permanent architectural layer used for solutions
                Else
                    solvedname = "-" & ost.Code & "|" 'optset replaces architectural solved layers set in project settings
                End If
                Dim lyrname As String = LayerTableRecord.Name
                ' Layers that do not contain solvedname keep their own name and can still
                ' match a row by exact name.
                If LayerTableRecord.Name.IndexOf(solvedname) >= 0 Then
                    lyrname = LayerTableRecord.Name.Replace(solvedname, "|") ' replace runs of solution layers to permanent base layer
                End If
                For Each dr As DataRow In ldt.Rows
                    ' Names are compared case-insensitively, either as the mapped base name or
                    ' as the exact name. The first matching row wins because of the Exit For
                    ' below.
                    If dr("Name").ToString().ToLower().Equals(lyrname.ToLower()) OrElse dr("Name").ToString().ToLower().Equals(LayerTableRecord.Name.ToLower()) Then
                        ' Within the same transaction, this upgrades the record already held
                        ' in LayerTableRecord to write mode, which the setters below require.
                        tr.GetObject(LayerTableRecordId, OpenMode.ForWrite)
                        LayerTableRecord.IsOff = CBool(dr("Off"))
                        LayerTableRecord.IsLocked = CBool(dr("Locked"))
                        ' AutoCAD refuses to freeze the current layer, so the current layer's
                        ' Frozen value from the table is skipped.
                        If Not HostApplicationServices.WorkingDatabase.Clayer.Handle = LayerTableRecord.ObjectId.Handle Then
                            LayerTableRecord.IsFrozen = CBool(dr("Frozen"))
                        End If
                        LayerTableRecord.Color = CType(dr("Color"), Autodesk.AutoCAD.Colors.Color)
                        LayerTableRecord.IsPlottable = CBool(dr("Plot"))

                        Dim lnt As String = CStr(dr("LineType"))
                        lintTable = tr.GetObject(doc.Database.LinetypeTableId, OpenMode.ForRead)
                        ' The linetype match is exact and case-sensitive. If no linetype of
                        ' that name is loaded, the layer keeps its current linetype.
                        For Each RecID As ObjectId In lintTable
                            Dim lTR As LinetypeTableRecord = tr.GetObject(RecID, OpenMode.ForRead)
                            If lTR.Name = lnt Then
                                LayerTableRecord.LinetypeObjectId = lTR.ObjectId
                                Exit For
                            End If
                        Next
                        ' Stop at the first matching row, so later duplicate rows for the same
                        ' layer are ignored.
                        Exit For
                    End If
                Next
            Next
            tr.Commit()
        End Using
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(RestoreAllLayerData)} END")

    End Sub

    ''' <summary>
    ''' Selectively restores layer settings in a more constrained manner
    ''' 
    ''' Key Differences from RestoreAllLayerData:
    ''' - More conservative layer restoration approach
    ''' - Focuses on maintaining current layer state
    ''' - Minimal modifications to existing layer settings
    ''' </summary>
    ''' <param name="lspecfile">Path to the project specification file</param>
    ''' <param name="ldt">DataTable with stored layer information</param>
    ''' <param name="ost">Optional optional set for contextual layer restoration</param>
    ''' <remarks>
    ''' Restoration Strategy:
    ''' - Conservative approach to layer modifications
    ''' - Only updates layers that can be precisely matched
    ''' - Preserves existing layer configurations as much as possible
    ''' Performance Characteristics:
    ''' More targeted than full layer restoration
    ''' Reduces unintended layer property changes
    ''' </remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303")>
    Public Sub RestoreLayerData(ByVal lspecfile As String, ByVal ldt As DataTable, Optional ByVal ost As OptSet = Nothing)


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(RestoreLayerData)} START")
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lspecfile)

        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim LayerTable As LayerTable = tr.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
            Dim lintTable As LinetypeTable = tr.GetObject(HostApplicationServices.WorkingDatabase.LinetypeTableId, OpenMode.ForRead)
            For Each LayerTableRecordId As ObjectId In LayerTable

                Dim LayerTableRecord As LayerTableRecord = tr.GetObject(LayerTableRecordId, OpenMode.ForRead)
                Dim solvedname As String = ""
                If ost Is Nothing Then
                    solvedname = GarbeRen.Common.GarbeRenDefaults.SolvedExtension & "|" 'permanent architectural layer used for solutions
                Else
                    solvedname = "-" & ost.Code & "|" 'optset replaces architectural solved layers set in project settings
                End If
                ' Only layers whose names contain solvedname are changed. All other layers are
                ' left exactly as they are.
                If LayerTableRecord.Name.IndexOf(solvedname) >= 0 OrElse solvedname.Length < 1 Then

                    ' This maps the layer to its base layer name, for example "Plan-A|Walls"
                    ' to "Plan|Walls".
                    Dim lyrname As String = LayerTableRecord.Name.Replace(solvedname, "|") ' replace runs of solution layers to permanent base layer
                    ' This maps the layer to the permanent solved-layer name, so a table
                    ' captured from a drawing with solved layers still matches an option-set
                    ' layer. With ost Nothing, snam is the name unchanged.
                    Dim snam As String = LayerTableRecord.Name.Replace(solvedname, GarbeRen.Common.GarbeRenDefaults.SolvedExtension & "|")
                    For Each dr As DataRow In ldt.Rows
                        ' There are three ways to match: the base name, the solved name or the
                        ' exact name, all compared case-insensitively. The first row that
                        ' matches wins.
                        If dr("Name").ToString().ToLower().Equals(lyrname.ToLower()) OrElse dr("Name").ToString().ToLower().Equals(snam.ToLower()) OrElse dr("Name").ToString().ToLower().Equals(LayerTableRecord.Name.ToLower()) Then
                            tr.GetObject(LayerTableRecordId, OpenMode.ForWrite)
                            LayerTableRecord.IsOff = CBool(dr("Off"))
                            LayerTableRecord.IsLocked = CBool(dr("Locked"))
                            ' As in RestoreAllLayerData, the current layer's Frozen value
                            ' is skipped, since AutoCAD refuses to freeze the current layer.
                            If Not HostApplicationServices.WorkingDatabase.Clayer.Handle = LayerTableRecord.ObjectId.Handle Then
                                LayerTableRecord.IsFrozen = CBool(dr("Frozen"))
                            End If
                            LayerTableRecord.Color = CType(dr("Color"), Autodesk.AutoCAD.Colors.Color)
                            LayerTableRecord.IsPlottable = CBool(dr("Plot"))

                            Dim lnt As String = CStr(dr("LineType"))
                            lintTable = tr.GetObject(doc.Database.LinetypeTableId, OpenMode.ForRead)
                            For Each RecID As ObjectId In lintTable
                                Dim lTR As LinetypeTableRecord = tr.GetObject(RecID, OpenMode.ForRead)
                                If lTR.Name = lnt Then
                                    LayerTableRecord.LinetypeObjectId = lTR.ObjectId
                                    Exit For
                                End If
                            Next
                            ' Ends the row search after the first match for this layer.
                            Exit For
                        End If
                    Next
                End If
            Next
            tr.Commit()
        End Using
        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(RestoreLayerData)} END")

    End Sub
    ''' <summary>
    ''' Exports and mirrors an Autodesk Architectural Desktop (ADT) drawing within a Lot Specification context
    ''' 
    ''' Detailed Processing Workflow:
    ''' 1. Opens the source drawing file corresponding to the specific Autodesk Architectural Desktop
    ''' 2. Mirrors the entire drawing to create a solution file by inverting or flipping the design
    ''' 3. Prepares the drawing for further modifications (typically lot-specific adjustments like room renaming and stair rise updates)
    ''' 4. Saves the mirrored drawing as a solution file
    ''' </summary>
    ''' <param name="lspecfile">Path to the project's .lspec file containing project configuration</param>
    ''' <param name="pf">Autodesk ProjectFile representing the specific drawing to be mirrored</param>
    ''' <param name="IgnoreRotate">Boolean flag controlling whether rotation is applied during the mirroring process</param>
    ''' <remarks>
    ''' Typical use cases:
    ''' - Architectural design adaptation
    ''' - Rapid drawing configuration management
    ''' - Maintaining consistent design templates across multiple projects
    '''
    ''' Note: This is a core operation in standardizing architectural drawings for specific lot configurations in a Lot Specification workflow
    ''' </remarks>
    Public Sub MirrorDrawing(ByVal lspecfile As String, ByVal pf As Autodesk.Aec.Project.ProjectFile, ByVal IgnoreRotate As Boolean)


        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(MirrorDrawing)} START")
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lspecfile)


        ' this is a raw adt with all its faults...
        'open the drawing associated with this ADT unit!      
        Dim aDoc As Document = Application.DocumentManager.Open(pf.DrawingFullPath, False)
        ' Making the opened drawing active means every later MdiActiveDocument call, including
        ' inside MirrorAll, works on this drawing.
        Application.DocumentManager.MdiActiveDocument = aDoc
        ' Changes made outside a command context need a document lock. The lock must be
        ' released before CloseAndDiscard.
        Using lockDoc = Application.DocumentManager.MdiActiveDocument.LockDocument()
            'mirror this drawing so that we get the basis for a solution file!
            DwgTools.MirrorAll(lspecfile, IgnoreRotate)
            '...baseline drawing is ready for work!  (rename rooms, update stair rise, etc.

            '...save as solution file name
            Application.DocumentManager.MdiActiveDocument.Editor.Regen()
            ' Zooming through the COM application object means the saved view shows the whole
            ' mirrored plan.
            Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ZoomExtents()
            'Note: will not zoom to extents unless xcoords was also called....
            Try
                ' This saves under the document's own name in the current DWG format,
                ' overwriting the drawing that was opened.
                Application.DocumentManager.MdiActiveDocument.Database.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, DwgVersion.Current, Application.DocumentManager.MdiActiveDocument.Database.SecurityParameters)
            Catch eInvalid As Autodesk.AutoCAD.Runtime.Exception
                ' A failed save is logged and passed on to the caller. The discard below is then
                ' skipped, so the mirrored drawing stays open.
                LogService._logger.LogWarning($"Error Details: {eInvalid.Message} | StackTrace: {eInvalid.StackTrace}")
                Throw
            End Try
        End Using
        ' The save above has already written the file, so discarding here only closes the
        ' document without a second prompt or save.
        Application.DocumentManager.MdiActiveDocument.CloseAndDiscard()

        LogService._logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(MirrorDrawing)} END")
    End Sub

End Module
