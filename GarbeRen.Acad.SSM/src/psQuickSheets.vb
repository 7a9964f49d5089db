' Keeps a single shared palette set and its two views as module-level state. OpenPalette builds
' the palette and both controls on its first call; later calls refresh and reuse them, and either
' way the palette is shown. MyPlugin reads ps to hide the palette when the project navigator
' closes.
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common

Module psQuickSheets

    Public ps As Autodesk.AutoCAD.Windows.PaletteSet = Nothing
    Public ucQuickSheets As Views.ucQuickSheets = Nothing
    Public ucQuickDrawings As Views.ucQuickDrawings = Nothing

    ''' <summary>
    ''' Opens and loads the palette
    ''' </summary>
    Public Sub OpenPalette()
        Logging.LogService._logger.LogInformation($"{NameOf(psQuickSheets)}.{NameOf(OpenPalette)} START")

        If ps = Nothing Then 'palette has't been loaded yet
            ucQuickSheets = New Views.ucQuickSheets
            ucQuickDrawings = New Views.ucQuickDrawings
            ' The fixed Guid gives the palette set a stable identity across loads.
            ps = New Autodesk.AutoCAD.Windows.PaletteSet(GarbeRenDefaults.QuickSheetsPaletteName, "tortetorQuickSheets", New Guid("E8E8D945-ADA2-4E38-A2B1-84AF00956969"))
            ps.AddVisual("Quick Sheets", ucQuickSheets)
            ps.AddVisual("Quick Drawings", ucQuickDrawings)
        Else
            ' The palette already exists, so its name and both views are refreshed instead of
            ' being rebuilt.
            RefreshAll()
        End If
        ps.Visible = True
        Logging.LogService._logger.LogInformation($"{NameOf(psQuickSheets)}.{NameOf(OpenPalette)} END")
    End Sub

    Public Sub RefreshAll()
        Logging.LogService._logger.LogInformation($"{NameOf(psQuickSheets)}.{NameOf(RefreshAll)} START")
        ' Each step is guarded because RefreshAll may run before OpenPalette has created anything.
        ' The name is reapplied from the defaults so that changes to the defaults show up.
        If ps IsNot Nothing Then ps.Name = GarbeRenDefaults.QuickSheetsPaletteName
        If ucQuickSheets IsNot Nothing Then ucQuickSheets.RefreshAll(False)
        If ucQuickDrawings IsNot Nothing Then ucQuickDrawings.RefreshAll(False)
        Logging.LogService._logger.LogInformation($"{NameOf(psQuickSheets)}.{NameOf(RefreshAll)} END")
    End Sub

End Module
