' Creates and shows one AutoCAD palette set that hosts the auto-dim-blocks user control, keeping
' both in module fields so later calls reuse them. The first call builds the control and palette;
' later calls reopen it at the default size, refresh it and update the control's group level
' settings.
Imports System.Drawing
Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Logging

Public Module psAutoDimBlocks

    Public ps As PaletteSet = Nothing
    Public ucAutoDimBlocks As ucAutoDimBlocks = Nothing
    ''' <summary>
    ''' Width and height in pixels, applied on every open, so a resized palette snaps back to this
    ''' size.
    ''' </summary>
    Public DefaultSize As New Size(407, 593)
    Public Sub OpenPalette()

        Dim l As String = GetType(psAutoDimBlocks).Name

        LogService._logger.LogInformation($"{l}.{NameOf(OpenPalette)} START")


        If ps = Nothing Then

            ucAutoDimBlocks = New ucAutoDimBlocks()

            ' A fixed GUID lets AutoCAD recognise this palette set across sessions.
            ps = New PaletteSet(GarbeRenDefaults.AutoDimBlocksPaletteName, "tortetorAutoDimBlocks", New Guid("41B0B6BB-55E0-4B8E-9181-3DF4FBD58225"))

            ps.Size = DefaultSize

            ps.AddVisual("Auto Dim Blocks", ucAutoDimBlocks)
        Else
            ps.Visible = True
            ps.Size = DefaultSize
            RefreshAll()

            ucAutoDimBlocks?.SetDataGroupLevelWithinGroupDimension()
        End If

        ps.Visible = True

        LogService._logger.LogInformation($"{l}.{NameOf(OpenPalette)} END")

    End Sub

    Public Sub RefreshAll()

        Dim l As String = GetType(psAutoDimBlocks).Name
        LogService._logger.LogInformation($"{l}.{NameOf(RefreshAll)} START")

        ' Re-reading the configured name picks up any change made since creation.
        If ps IsNot Nothing Then ps.Name = GarbeRenDefaults.AutoDimBlocksPaletteName

        ucAutoDimBlocks?.RefreshAll()

        LogService._logger.LogInformation($"{l}.{NameOf(RefreshAll)} END")

    End Sub

End Module
