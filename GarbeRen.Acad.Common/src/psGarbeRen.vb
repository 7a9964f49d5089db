' Builds and shows one AutoCAD palette set with three tabs for editing options, option packages
' and option sets. The palette and its controls live in module fields, so only the first call
' creates them. Later calls refresh every tab instead.
Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Logging

Public Module psGarbeRen

    Public ps As PaletteSet = Nothing

    Public ucEditOpts As ucEditOptions = Nothing
    Public ucOptPackages As ucOptionPackages = Nothing
    Public ucOptSets As ucOptionSets = Nothing

    Public Sub OpenPalette()

        Dim l As String = GetType(psGarbeRen).Name
        LogService._logger.LogInformation($"{l}.{NameOf(OpenPalette)} START")


        If ps = Nothing Then

            ucEditOpts = New ucEditOptions()
            ucOptPackages = New ucOptionPackages()
            ucOptSets = New ucOptionSets()

            ' The fixed GUID lets AutoCAD recognise this palette set across sessions, so its
            ' layout can be restored.
            ps = New PaletteSet(GarbeRenDefaults.OptionsPaletteName, "tortetorEditOptions", New Guid("29BD48DA-552F-4027-A045-9151A06DD993"))
            ps.AddVisual("Options", ucEditOpts)
            ps.AddVisual("Option Packages", ucOptPackages)
            ps.AddVisual("Option Sets", ucOptSets)
        Else
            ' Unlike the auto-dim palette, the size is not reset when the palette is reopened.
            RefreshAll()
        End If

        ps.Visible = True

        LogService._logger.LogInformation($"{l}.{NameOf(OpenPalette)} END")

    End Sub

    Public Sub RefreshAll()

        Dim l As String = GetType(psGarbeRen).Name
        LogService._logger.LogInformation($"{l}.{NameOf(RefreshAll)} START")

        ' Renaming from the defaults keeps the title in step with the configured palette name.
        If ps IsNot Nothing Then ps.Name = GarbeRenDefaults.OptionsPaletteName
        ' Null-conditional calls skip any control that has not been created yet.
        ucEditOpts?.RefreshAll()
        ucOptPackages?.RefreshAll()
        ucOptSets?.RefreshAll()

        LogService._logger.LogInformation($"{l}.{NameOf(RefreshAll)} END")

    End Sub

End Module
