' Registers three AutoCAD commands that work with the current AEC project's sheets. One opens the
' quick-sheets palette; two publish a set of sheets, chosen either in a selection dialog or read
' from a saved DSD file. Both publish commands follow the same path. They collect the sheets, read
' each drawing in a side database to confirm its file and layout exist, and write a timestamped
' text report and stop if any check fails. They then show the publish dialog, which either queues
' the job for a server as an XML dispatch note in a configured folder or publishes locally through
' a temporary DSD path. Each command body sits in an outer Try, so an unhandled exception is
' logged as critical instead of escaping into AutoCAD.
Imports System.IO
Imports System.Reflection
Imports System.Windows

Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.PlottingServices

Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.SSM.Views
Imports GarbeRen.Acad.SSM.Models
Imports GarbeRen.Common
Imports GarbeRen.Logging

Public Class Commands

    ''' <summary>
    ''' CommandFlags.Session runs the handler in the application context rather than in one
    ''' document's context, so it can open palettes and modal windows without a document lock.
    ''' </summary>
    <CommandMethod("tortetorQuickSheets", CommandFlags.Session)>
    Sub tortetorQuickSheets()
        Try
            LogService._logger.LogEvent("Utilities - Quick Sheets", Nothing)

            Dim aecProjectMgr As Autodesk.Aec.Project.ProjectBaseManager = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
            ' Without an open project this command returns silently; the publish command shows a
            ' warning in the same case.
            If Not aecProjectMgr.HasCurrentProject Then
                Exit Sub
            End If

            psQuickSheets.OpenPalette()
        Catch ex As System.Exception
            ' Logs the failure with this method's name, so palette errors are recorded instead of
            ' propagating into the AutoCAD command loop.
            MyPlugin.thisApp.LogCriticalException(String.Format("Unhandled exception in {0}", System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Publishes the sheets the user picks in the selection dialog; any failed check cancels the
    ''' whole job, so nothing is published unless every picked sheet passes.
    ''' </summary>
    <CommandMethod("tortetorPublishSelected", CommandFlags.Session)>
    Sub tortetorPublishSelected()
        Try
            LogService._logger.LogEvent("Publish - Select Sheets", Nothing)

            Dim aecProjectMgr As Autodesk.Aec.Project.ProjectBaseManager = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
            If Not aecProjectMgr.HasCurrentProject Then
                MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If

            'select sheets
            Dim ssDlg As SelectSheets = New SelectSheets()
            ' ShowModalWindow returns a nullable Boolean; only an explicit True goes on, while
            ' cancel or close ends the command with nothing done.
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(ssDlg) Then

                Try
                    ' The project file is read once here because its folder serves as both the
                    ' report location and the default publish location, and its name serves as the
                    ' default output name.
                    Dim aecProjectFile As FileInfo = New FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                    Dim selectedSheets As List(Of Models.SheetModel) = ssDlg.Sheets.GetSelectedSheets

                    'validate select sheets and add to DSD list
                    Dim sheetReportInfo As List(Of String) = New List(Of String)() 'used to write to error report file
                    ' The meter is stopped in the Finally below, so it is cleared even when
                    ' reading a drawing throws.
                    Dim pm As ProgressMeter = New ProgressMeter()
                    pm.Start("Validating " & selectedSheets.Count & " sheets")
                    pm.SetLimit(selectedSheets.Count)
                    Dim dsdEntries As New Autodesk.AutoCAD.PlottingServices.DsdEntryCollection
                    Try
                    For Each sheet As Models.SheetModel In selectedSheets
                        pm.MeterProgress()

                        'missing dwg
                        If System.IO.File.Exists(sheet.FilePath) = False Then
                            sheetReportInfo.Add("Sheet: " & sheet.SheetName)
                            sheetReportInfo.Add("ERROR: '" & sheet.FilePath & "' not found.")
                            sheetReportInfo.Add("") 'add a blank line
                            Continue For
                        End If

                        'missing layout
                        Using dwgDb As Database = New Database(False, True)
                            ' OpenForReadAndAllShare lets the file be read while another session
                            ' has it open.
                            dwgDb.ReadDwgFile(sheet.FilePath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                            Using tr = dwgDb.TransactionManager.StartTransaction()
                                Dim layoutDict As DBDictionary = CType(tr.GetObject(dwgDb.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                                ' Layouts are keyed by name in this dictionary, so a layout that
                                ' was renamed or deleted shows up as a missing key.
                                If layoutDict.Contains(sheet.LayoutName) = False Then
                                    sheetReportInfo.Add("Sheet: " & sheet.SheetName)
                                    sheetReportInfo.Add("ERROR: '" & sheet.LayoutName & "' layout not found.")
                                    sheetReportInfo.Add("") 'add a blank line
                                End If
                            End Using
                        End Using

                        ' Entries are built for every sheet whose file exists; if any check
                        ' failed, the report branch below exits before this collection is used.
                        Dim dsdEntry As Autodesk.AutoCAD.PlottingServices.DsdEntry = New Autodesk.AutoCAD.PlottingServices.DsdEntry
                        dsdEntry.DwgName = sheet.FilePath
                        dsdEntry.Layout = sheet.LayoutName
                        ' The DSD title is the layout name, not the sheet name; Nps and
                        ' NpsSourceDwg stay empty, so no named page setup is set on the entry.
                        dsdEntry.Title = sheet.LayoutName
                        dsdEntry.Nps = ""
                        dsdEntry.NpsSourceDwg = ""
                        dsdEntries.Add(dsdEntry)
                    Next
                    Finally
                        pm.Stop()
                    End Try

                    'write errors to report file
                    If sheetReportInfo.Count > 0 Then
                        ' The time format uses hyphens instead of slashes and colons, which
                        ' Windows file names cannot hold; the month is unpadded, and day, 24-hour
                        ' hour, minute and second are two digits, so names are unique per second.
                        Dim reportFilePath As String = aecProjectFile.DirectoryName & "\GarbeRen Plot Error Log " & System.DateTime.Now.ToString("M-dd-yy HH-mm-ss") & ".txt"
                        ' An existing report with the same name is not overwritten, but the prompt
                        ' below still opens that path.
                        If System.IO.File.Exists(reportFilePath) = False Then
                            Using sw As System.IO.StreamWriter = System.IO.File.CreateText(reportFilePath)
                                sw.WriteLine("User = " + Environment.UserName)
                                sw.WriteLine("Date = " + DateTime.Now.ToString("M-dd-yy HH-mm-ss"))
                                sw.WriteLine()
                                For Each line As String In sheetReportInfo
                                    sw.WriteLine(line)
                                Next
                            End Using
                        End If

                        If MessageBox.Show("Plot errors found, operation will be canceled. Would you like to view the report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Error) = MessageBoxResult.Yes Then
                            ' UseShellExecute opens the text file in the user's associated
                            ' program; it is set explicitly because it defaults to False on .NET
                            ' Core and later.
                            Process.Start(New ProcessStartInfo(reportFilePath) With {.UseShellExecute = True})
                        End If
                        Exit Sub
                    End If

                    'show output options dialog
                    Dim pcDlg As Views.PublishDialog = New Views.PublishDialog(selectedSheets)
                    pcDlg.PublishLocation = aecProjectFile.DirectoryName
                    pcDlg.PublishName = Path.GetFileNameWithoutExtension(aecProjectFile.Name)
                    pcDlg.NotifyEmailAddress = GarbeRen.Acad.Common.GarbeRenDefaults.GetAcadSetting(GarbeRen.Acad.Common.GarbeRenDefaults.ServerSectionName, GarbeRen.Acad.Common.GarbeRenDefaults.DefaultNotifyEmailAddressSettingName)
                    If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(pcDlg) Then

                        'determine DSD plot type from OutputOptions dialog
                        Dim fileExtension As String = ""
                        Dim shType As SheetType
                        If pcDlg.OutputDWF Then
                            shType = SheetType.MultiDwf
                            fileExtension = ".dwf"
                        ElseIf pcDlg.OutputDWFx Then
                            shType = SheetType.MultiDwfx
                            fileExtension = ".dwfx"
                        ElseIf pcDlg.OutputPDF Then
                            shType = SheetType.MultiPdf
                            fileExtension = ".pdf"
                        End If

                        ' Server publishing does no plotting here; it only writes an XML note into
                        ' the queue folder, and the user is told the job was sent.
                        If pcDlg.PublishOnServer = True Then

                            'create dispatch queue if needed
                            Dim GarbeRenDispatchQueueFolder As String = GarbeRen.Acad.Common.GarbeRenDefaults.GetAcadSetting(GarbeRen.Acad.Common.GarbeRenDefaults.ServerSectionName, GarbeRen.Acad.Common.GarbeRenDefaults.DispatchQueueFolderSettingName)
                            ' DirectoryInfo.Create makes every missing folder in the path, so a
                            ' queue folder set several levels deep is created in one call.
                            Dim dispatchFolder As DirectoryInfo = New DirectoryInfo(GarbeRenDispatchQueueFolder)
                            If dispatchFolder.Exists = False Then dispatchFolder.Create()

                            ' A new GUID per job keeps note file names distinct, so submissions
                            ' from different users do not overwrite each other in practice.
                            Dim jobId As String = Guid.NewGuid().ToString()
                            Dim dispatchNoteXml = New XDocument()
                            ' The declaration sets version 1.0 only; encoding and standalone are
                            ' left unset.
                            dispatchNoteXml = New XDocument(New XDeclaration("1.0", Nothing, Nothing))
                            Dim dispatchNote As XElement = New XElement("GarbeRenDispatchNote")
                            dispatchNote.Add(New XAttribute("Source", "GarbeRen"))
                            dispatchNote.Add(New XAttribute("JobId", jobId))
                            dispatchNote.Add(New XAttribute("JobName", pcDlg.PublishName))
                            dispatchNote.Add(New XAttribute("JobType", GarbeRen.Common.JobType.PublishAcad.ToString()))
                            dispatchNote.Add(New XAttribute("NotifyEmailAddress", pcDlg.NotifyEmailAddress))

                            Dim outputNode As XElement = New XElement("Output")
                            outputNode.Add(New XElement("Name", pcDlg.PublishName))
                            outputNode.Add(New XElement("Location", pcDlg.PublishLocation))
                            ' Each format flag is written as lower-case true or false, so the note
                            ' carries all three choices rather than a single type.
                            outputNode.Add(New XElement("DWF", pcDlg.OutputDWF))
                            outputNode.Add(New XElement("DWFx", pcDlg.OutputDWFx))
                            outputNode.Add(New XElement("PDF", pcDlg.OutputPDF))

                            'sheets
                            Dim sheetsXML As XElement = New XElement("Sheets")
                            ' Sheets are taken from the dialog's Sheets list, each described by
                            ' title, layout and drawing path so the receiver can locate the
                            ' drawings itself.
                            For Each sheet As Models.SheetModel In pcDlg.Sheets
                                Dim sheetXml As XElement = New XElement("Sheet")
                                sheetXml.Add(New XAttribute("Title", sheet.SheetName))
                                sheetXml.Add(New XAttribute("Layout", sheet.LayoutName))
                                sheetXml.Add(New XAttribute("DwgName", sheet.FilePath))
                                sheetsXML.Add(sheetXml)
                            Next
                            outputNode.Add(sheetsXML)
                            dispatchNote.Add(outputNode)
                            ' A shared helper adds details drawn from the current project file to
                            ' the note.
                            PublishTools.AddProjectDetailsToDispatchNote(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path, dispatchNote)
                            dispatchNoteXml.Add(dispatchNote)

                            ' The file name follows the pattern garberen.dispatch.note.<jobId>.xml
                            ' in the queue folder.
                            dispatchNoteXml.Save(GarbeRenDispatchQueueFolder & "\" & "garberen.dispatch.note." & jobId & ".xml")
                            MessageBox.Show("Publish job sent to server.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                        Else
                            'generate default PDF filename incrementing if needed
                            Dim defaultOutput As String = pcDlg.PublishLocation & "\" & pcDlg.PublishName & fileExtension
                            GarbeRen.Common.Tools.IncrementFileName(defaultOutput)

                            'path to temporary DSD
                            Dim tempDsd As String = Path.GetTempPath() & Guid.NewGuid().ToString() & ".dsd"

                            'publish
                            LogService._logger.LogDebug($"{MethodBase.GetCurrentMethod().Name}", New Dictionary(Of String, String) From {{"dsdFile", tempDsd}, {"dsdColl.count", dsdEntries.Count}, {"OutputFile", defaultOutput}, {"shType", shType.ToString}})
                            ' The collection published is the one built during validation, so a
                            ' sheet reaches output only after its file and layout were checked.
                            Common.SolveTools.Publish(tempDsd, dsdEntries, defaultOutput, shType, DateTime.MinValue)

                            'delete temp dsd
                            Try
                                ' A leftover temp file does not fail the command; the error is
                                ' only logged as a warning.
                                File.Delete(tempDsd)
                            Catch ex As System.Exception
                                LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace), Nothing)
                            End Try
                        End If


                    End If


                Catch ex As System.Exception
                    ' Errors after the selection dialog are shown to the user and logged; the
                    ' outer catch only logs them as critical.
                    MessageBox.Show("Publish attempt failed: " & ex.Message & vbCrLf, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                    LogService._logger.LogError($"Error in {MethodBase.GetCurrentMethod().Name}", ex)
                End Try


            End If

        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException(String.Format("Unhandled exception in {0}", System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        End Try
    End Sub


    ''' <summary>
    ''' Publishes the sheets listed in an existing DSD file. It works without an open project,
    ''' which, if present, supplies only the starting folder and the dispatch note's project
    ''' details.
    ''' </summary>
    <CommandMethod("tortetorPublishDSD", CommandFlags.Session)>
    Sub tortetorPublishDSD()
        Try
            LogService._logger.LogEvent("Publish - Select DSD", Nothing)

            Dim openDSD As New System.Windows.Forms.OpenFileDialog()
            openDSD.Title = "Load List of Sheets"
            openDSD.Filter = "Drawing Set Descriptions (*.dsd)|*.dsd"

            Dim aecProjectMgr As Autodesk.Aec.Project.ProjectBaseManager = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
            If aecProjectMgr.HasCurrentProject Then
                Dim aecProjectFileInfo As FileInfo = New FileInfo(aecProjectMgr.CurrentProjectFileName.Path)
                openDSD.InitialDirectory = aecProjectFileInfo.DirectoryName
            End If

            ' Uses the WinForms DialogResult, reached as Forms.DialogResult through the imported
            ' System.Windows namespace.
            If openDSD.ShowDialog() = Forms.DialogResult.OK Then
                Dim dsdFileInfo As FileInfo = New FileInfo(openDSD.FileName)

                ' Every entry is checked before deciding, so all problems in the DSD are reported
                ' at once rather than stopping at the first.
                Dim sheets As List(Of Models.SheetModel) = New List(Of Models.SheetModel)
                Dim sheetErrors As List(Of String) = New List(Of String)

                ' This DsdData is disposed when validation ends; the local publish branch reads
                ' the file again into a new instance.
                Using dsdData As DsdData = New DsdData()
                    dsdData.ReadDsd(openDSD.FileName)
                    Dim dsdEntries As DsdEntryCollection = dsdData.GetDsdEntryCollection()

                    Dim pm As ProgressMeter = New ProgressMeter()
                    pm.Start("Validating " & dsdEntries.Count & " sheets")
                    pm.SetLimit(dsdEntries.Count)

                    Try
                    ' The DSD title becomes the sheet name here, while the selected-sheet command
                    ' writes the layout name as the title.
                    For Each dsdEntry As DsdEntry In dsdData.GetDsdEntryCollection
                        pm.MeterProgress()

                        Dim sheet As Models.SheetModel = New Models.SheetModel()
                        sheet.FilePath = dsdEntry.DwgName
                        sheet.LayoutName = dsdEntry.Layout
                        sheet.SheetName = dsdEntry.Title
                        sheets.Add(sheet)

                        ' Unlike the selected-sheet command, every entry is added to the list
                        ' before its checks, so the dialog gets the full DSD; any error still
                        ' cancels below.
                        If System.IO.File.Exists(sheet.FilePath) Then
                            Using dwgDb As Database = New Database(False, True)
                                dwgDb.ReadDwgFile(sheet.FilePath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                                Using tr = dwgDb.TransactionManager.StartTransaction()
                                    Dim layoutDict As DBDictionary = CType(tr.GetObject(dwgDb.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                                    If layoutDict.Contains(sheet.LayoutName) = False Then
                                        sheetErrors.Add("Sheet: " & sheet.SheetName)
                                        sheetErrors.Add("ERROR: '" & sheet.LayoutName & "' layout not found.")
                                        sheetErrors.Add("") 'add a blank line
                                    End If
                                End Using
                            End Using
                        Else
                            sheetErrors.Add("Sheet: " & sheet.SheetName)
                            sheetErrors.Add("ERROR: '" & sheet.FilePath & "' not found.")
                            sheetErrors.Add("") 'add a blank line
                        End If
                    Next
                    Finally
                        pm.Stop()
                    End Try
                End Using

                If sheetErrors.Count > 0 Then
                    ' The report goes beside the DSD file, since no project may be open.
                    Dim reportFilePath As String = dsdFileInfo.DirectoryName & "\GarbeRen Plot Error Log " & System.DateTime.Now.ToString("M-dd-yy HH-mm-ss") & ".txt"
                    If System.IO.File.Exists(reportFilePath) = False Then
                        Using sw As System.IO.StreamWriter = System.IO.File.CreateText(reportFilePath)
                            sw.WriteLine("User = " + Environment.UserName)
                            sw.WriteLine("Date = " + DateTime.Now.ToString("M-dd-yy HH-mm-ss"))
                            sw.WriteLine()
                            For Each line As String In sheetErrors
                                sw.WriteLine(line)
                            Next
                        End Using
                    End If

                    If MessageBox.Show("Plot errors found, operation will be canceled. Would you like to view the report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Error) = MessageBoxResult.Yes Then
                        Process.Start(New ProcessStartInfo(reportFilePath) With {.UseShellExecute = True})
                    End If
                    Exit Sub
                End If

                ' Unlike the selected-sheet command, no notify address is seeded before the dialog
                ' opens.
                Dim pcDlg As Views.PublishDialog = New Views.PublishDialog(sheets)
                pcDlg.PublishLocation = dsdFileInfo.DirectoryName
                pcDlg.PublishName = Path.GetFileNameWithoutExtension(dsdFileInfo.Name)
                If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(pcDlg) Then
                    'determine DSD plot type from OutputOptions dialog
                    Dim fileExtension As String = ""
                    Dim shType As SheetType
                    If pcDlg.OutputDWF Then
                        shType = SheetType.MultiDwf
                        fileExtension = ".dwf"
                    ElseIf pcDlg.OutputDWFx Then
                        shType = SheetType.MultiDwfx
                        fileExtension = ".dwfx"
                    ElseIf pcDlg.OutputPDF Then
                        shType = SheetType.MultiPdf
                        fileExtension = ".pdf"
                    End If

                    If pcDlg.PublishOnServer = True Then

                        'create dispatch queue if needed
                        Dim GarbeRenDispatchQueueFolder As String = GarbeRen.Acad.Common.GarbeRenDefaults.GetAcadSetting(GarbeRen.Acad.Common.GarbeRenDefaults.ServerSectionName, GarbeRen.Acad.Common.GarbeRenDefaults.DispatchQueueFolderSettingName)
                        Dim dispatchFolder As DirectoryInfo = New DirectoryInfo(GarbeRenDispatchQueueFolder)
                        If dispatchFolder.Exists = False Then dispatchFolder.Create()

                        Dim jobId As String = Guid.NewGuid().ToString()
                        Dim dispatchNoteXml = New XDocument()
                        dispatchNoteXml = New XDocument(New XDeclaration("1.0", Nothing, Nothing))
                        Dim dispatchNote As XElement = New XElement("GarbeRenDispatchNote")
                        dispatchNote.Add(New XAttribute("Source", "GarbeRen"))
                        dispatchNote.Add(New XAttribute("JobId", jobId))
                        dispatchNote.Add(New XAttribute("JobName", pcDlg.PublishName))
                        dispatchNote.Add(New XAttribute("JobType", GarbeRen.Common.JobType.PublishAcad.ToString()))
                        dispatchNote.Add(New XAttribute("NotifyEmailAddress", pcDlg.NotifyEmailAddress))

                        Dim outputNode As XElement = New XElement("Output")
                        outputNode.Add(New XElement("Name", pcDlg.PublishName))
                        outputNode.Add(New XElement("Location", pcDlg.PublishLocation))
                        outputNode.Add(New XElement("DWF", pcDlg.OutputDWF))
                        outputNode.Add(New XElement("DWFx", pcDlg.OutputDWFx))
                        outputNode.Add(New XElement("PDF", pcDlg.OutputPDF))
                        ' Instead of a Sheets list, the note points to the original DSD by full
                        ' path, so the receiver must be able to reach that path.
                        outputNode.Add(New XElement("DSD", dsdFileInfo.FullName))

                        dispatchNote.Add(outputNode)
                        ' Project details are optional here, because this command runs without an
                        ' open project.
                        If aecProjectMgr.HasCurrentProject Then
                            PublishTools.AddProjectDetailsToDispatchNote(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path, dispatchNote)
                        End If
                        dispatchNoteXml.Add(dispatchNote)

                        dispatchNoteXml.Save(GarbeRenDispatchQueueFolder & "\" & "garberen.dispatch.note." & jobId & ".xml")
                        MessageBox.Show("Publish job sent to server.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                    Else
                        'generate default PDF filename incrementing if needed
                        Dim defaultOutput As String = pcDlg.PublishLocation & "\" & pcDlg.PublishName & fileExtension
                        GarbeRen.Common.Tools.IncrementFileName(defaultOutput)

                        'path to temporary DSD
                        Dim tempDsd As String = Path.GetTempPath() & Guid.NewGuid().ToString() & ".dsd"

                        'Load DSD
                        Dim dsdData As Autodesk.AutoCAD.PlottingServices.DsdData = New Autodesk.AutoCAD.PlottingServices.DsdData()
                        dsdData.ReadDsd(openDSD.FileName)
                        Dim dsdColl As Autodesk.AutoCAD.PlottingServices.DsdEntryCollection = dsdData.GetDsdEntryCollection
                        dsdData.Dispose()

                        'publish
                        Common.SolveTools.Publish(tempDsd, dsdColl, defaultOutput, shType, DateTime.MinValue)

                        'delete temp dsd
                        Try
                            File.Delete(tempDsd)
                        Catch ex As System.Exception
                            LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace), Nothing)
                        End Try
                    End If


                End If

            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException(String.Format("Unhandled exception in {0}", System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        End Try
    End Sub

End Class
