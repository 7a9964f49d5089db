Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Logging

''' <summary>
''' Holds one shared palette set and its hosted server control as module state, created lazily by
''' OpenPalette and reused on later calls. StartServer opens the palette and then runs the control's
''' start handler as if clicked, and RefreshAll renames the palette from the defaults and refreshes
''' the control.
''' </summary>
Public Module psServer

    Public ps As PaletteSet = Nothing
    Public ucServer As ucServer = Nothing
    Public TortetorRemoteMonitorRunning As Boolean = False
    Sub OpenPalette()

        Dim l As String = GetType(psServer).Name
        LogService._logger.LogInformation($"{l}.{NameOf(OpenPalette)} START")

        ' The control is created once; reopening refreshes the existing instance.
        If ps = Nothing Then

            ucServer = New ucServer

            ' The fixed GUID gives the palette set a stable identity, so AutoCAD can keep its
            ' docking and size between sessions.
            ps = New PaletteSet(GarbeRenDefaults.ServerPaletteName, "tortetorServer", New Guid("A6F0A697-9D7E-43FC-9339-FB83E0718793"))
            ps.AddVisual("Remote", ucServer)
        Else
            RefreshAll()

        End If

        ' Runs on both paths, so a hidden palette is shown again on reopen.
        ps.Visible = True

        LogService._logger.LogInformation($"{l}.{NameOf(OpenPalette)} END")
    End Sub

    Sub StartServer()

        Dim l As String = GetType(psServer).Name
        LogService._logger.LogInformation($"{l}.{NameOf(StartServer)} START")

        ' Opening first ensures ucServer exists before its click handler is invoked with no sender
        ' or event arguments.
        OpenPalette()

        ucServer.Start_Click(Nothing, Nothing)

        LogService._logger.LogInformation($"{l}.{NameOf(StartServer)} END")

    End Sub

    Sub RefreshAll()

        Dim l As String = GetType(psServer).Name
        LogService._logger.LogInformation($"{l}.{NameOf(RefreshAll)} START")
        ' The name is read from the defaults again on each refresh, so a changed default shows on
        ' the existing palette.
        If ps IsNot Nothing Then ps.Name = GarbeRenDefaults.ServerPaletteName
        ' Does nothing for the control if OpenPalette has not run yet.
        ucServer?.RefreshAll()

        LogService._logger.LogInformation($"{l}.{NameOf(RefreshAll)} END")
    End Sub

End Module
