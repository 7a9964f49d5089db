' Runs a batch find-and-replace over option rule strings, both in the project's selected drawing
' files and in the settings sections of the file passed as lspecfile. ProcessSelectedFiles walks
' the selected files. It sends each one to ProcessOpenedFile, which locks, edits and saves a
' drawing already open in the editor, or to ProcessClosedFile, which reads the file into a side
' database and saves it back. ProcessGarbeRenSettings applies the same replacement to four
' settings sections, each read through GarbeRenXml and written back only when a rule actually
' changed. Every step appends to one shared ReportMessages list, which HandleLockedFiles extends
' and WriteReportFile turns into a text report. Matching is a lowercase substring replace on
' space-padded text, so PrepareFindReplaceValues has to pad FindWhat and ReplaceWith before the
' processing methods read them.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports Application = System.Windows.Forms.Application

''' <summary>
''' Holds no state of its own: the view, project, progress meter and the ReportMessages and
''' lockedFiles lists are passed in by the caller and shared across these calls.
''' </summary>
Public Module BatchFindAndReplaceOptionRuleTool
    ''' <summary>
    ''' Selects, in the view's file list, the project file whose absolute path equals the active
    ''' document's name, compared case-insensitively. The absolute path is PalettesLocation followed
    ''' by FilePath with every ".\" removed. For example, "C:\P\" and ".\Sheets\A.dwg" give
    ''' "C:\P\Sheets\A.dwg". The selection key is Category &amp; "\" &amp; Name. Only the first
    ''' match is selected, and if none matches nothing is selected.
    ''' </summary>
    Public Sub SelectActiveFile(v As Views.BatchFindReplaceOptRule, lspecfile As String, prj As Project)

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(SelectActiveFile)}", Nothing)

        ' select the file opened
        Dim projectFiles As New ObservableCollection(Of FileModel)(ProjectTools.GetProjectFilesFlat(lspecfile, prj, True, True, Nothing, True, True))
        For Each projectFile As FileModel In projectFiles
            Dim palfile As String = prj.Configuration.PalettesLocation & Replace(projectFile.FilePath, ".\", "")
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name.ToLower = palfile.ToLower Then
                v.ProjectFiles.SelFiles(New List(Of String) From {projectFile.Category & "\" & projectFile.Name})
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pads both values with one space on each side so they match only whole space-delimited tokens
    ''' in the padded rule text. For example, "a" becomes " a ", which is found in " a b " but not
    ''' in " ab c ". Each call pads again, so this must run exactly once per operation.
    ''' </summary>
    Public Sub PrepareFindReplaceValues(v As Views.BatchFindReplaceOptRule)

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(PrepareFindReplaceValues)}", Nothing)

        ' add spaces before and after
        v.FindWhat = " " & v.FindWhat & " "
        v.ReplaceWith = " " & v.ReplaceWith & " "
    End Sub

    ''' <summary>
    ''' For each selected file, this checks for cancellation, advances the progress meter, writes a
    ''' header to the report, and then edits the file either as an open document or as a closed file
    ''' on disk.
    ''' </summary>
    Public Sub ProcessSelectedFiles(v As Views.BatchFindReplaceOptRule, prj As Project, lspecfile As String, ReportMessages As List(Of String), lockedFiles As List(Of String), filter As MyMessageFilter, pm As ProgressMeter, _findWhats As List(Of String))

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(ProcessSelectedFiles)}", Nothing)

        ' Lowercased once here because the rule text is lowercased before replacing; as a result,
        ' the replacement text always lands in the rules in lowercase.
        Dim findWhat = v.FindWhat.ToLower
        Dim replaceWith = v.ReplaceWith.ToLower
        Dim isMultipleFind = v.IsMultipleFind

        For Each file As FileModel In v.ProjectFiles.GetSelectedFiles

            ' Cancellation is checked only between files, so a file already being processed always
            ' finishes. Answering Yes stops the meter, detaches the message filter and leaves the
            ' remaining files untouched. Answering No clears the flag and carries on with this
            ' file.
            If filter.bCanceled Then
                If System.Windows.MessageBox.Show("Stop Replacing?", "Cancel Replace", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    pm.Stop()
                    Application.RemoveMessageFilter(filter)
                    Return
                Else
                    filter.bCanceled = False
                End If
            End If

            pm.MeterProgress()

            Dim fileFullPath = file.FilePath
            ' Each file gets a blank line, a heading and its path, so the replacement lines that
            ' follow in the report can be traced to it.
            ReportMessages.Add("")
            ReportMessages.Add("**Project File**")
            ReportMessages.Add(file.FilePath)

            ' check if file is open
            Dim doc As Document = Nothing
            ' A document counts as this file only if its path matches case-insensitively and the
            ' project recognises its database. Otherwise doc stays Nothing.
            For Each docOpen As Document In Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
                If docOpen.Name.ToLower = fileFullPath.ToLower AndAlso prj.FileBelongToProject(docOpen.Database) Then
                    file.IsOpened = True
                    doc = docOpen
                    Exit For
                End If
            Next

            If file.IsOpened Then
                ProcessOpenedFile(file, doc, lspecfile, ReportMessages, findWhat, replaceWith, isMultipleFind, v, _findWhats)
            Else
                ProcessClosedFile(file, fileFullPath, lspecfile, ReportMessages, findWhat, replaceWith, isMultipleFind, lockedFiles, v, _findWhats)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Edits a drawing that is already open. The document is made active and locked, the
    ''' replacement runs once or once per multi-find term, and the drawing is saved in place under
    ''' its own name, keeping its security parameters. A failed save is logged and reported, but the
    ''' edits remain in the open drawing.
    ''' </summary>
    Private Sub ProcessOpenedFile(file As FileModel, doc As Document, lspecfile As String, ReportMessages As List(Of String), findWhat As String, replaceWith As String, isMultipleFind As Boolean, v As Views.BatchFindReplaceOptRule, _findWhats As List(Of String))

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(ProcessOpenedFile)}", Nothing)

        ' The save below reads MdiActiveDocument instead of doc, so this switch must come first,
        ' or a different drawing would be saved.
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = doc
        Using lockDoc As DocumentLock = doc.LockDocument()
            If Not isMultipleFind Then
                DwgTools.FindAndReplaceOptionRule(findWhat, replaceWith, file, doc, lspecfile, ReportMessages, Nothing)
            Else
                ' In multi-find mode, each term from _findWhats is padded and lowercased here,
                ' while the single replaceWith from the view is used for every term. For example,
                ' the terms "A" and "B" become " a " and " b ", and both are replaced with the
                ' same text.
                For Each findWhatter In _findWhats
                    ' Reassigning the loop variable changes only the local copy; the strings in
                    ' _findWhats are not modified.
                    findWhatter = " " & findWhatter & " "
                    findWhatter = findWhatter.ToLower
                    DwgTools.FindAndReplaceOptionRule(findWhatter, replaceWith, file, doc, lspecfile, ReportMessages, Nothing)
                Next
            End If

            Try
                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.SaveAs(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name, True, DwgVersion.AC1027, Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.SecurityParameters)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                ReportMessages.Add("Unable to save file, changes above were not saved: " & ex.Message)
            End Try

        End Using
    End Sub

    ''' <summary>
    ''' Edits a drawing that is not open. A locked or read-only file is only recorded, with every
    ''' ".\" removed, for the later report. Otherwise the file is read into a document-less
    ''' database, edited through the same DwgTools call with doc set to Nothing, and saved back over
    ''' its own path. The Using block disposes the database even if the replacement throws.
    ''' </summary>
    Private Sub ProcessClosedFile(file As FileModel, filePath As String, lspecfile As String, ReportMessages As List(Of String), findWhat As String, replaceWith As String, isMultipleFind As Boolean, lockedFiles As List(Of String), v As Views.BatchFindReplaceOptRule, _findWhats As List(Of String))

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(ProcessClosedFile)}", Nothing)

        If DwgTools.IsFileLockedOrReadonly(New FileInfo(filePath)) Then
            lockedFiles.Add(Replace(file.FilePath, ".\", ""))
        Else
            DwgTools.EnsureActiveDocument()
            ' In the AutoCAD API, Database(False, True) builds an empty database that is not tied
            ' to any editor document, so the file can be read into it without opening it on
            ' screen.
            Using tempDb As New Database(False, True)
                ' Opened with read-and-write sharing. No codepage conversion is allowed and no
                ' password is supplied.
                tempDb.ReadDwgFile(filePath, FileOpenMode.OpenForReadAndWriteShare, False, Nothing)

                If Not isMultipleFind Then
                    DwgTools.FindAndReplaceOptionRule(findWhat, replaceWith, file, Nothing, lspecfile, ReportMessages, tempDb)
                Else
                    For Each findWhatter In _findWhats
                        findWhatter = " " & findWhatter & " "
                        findWhatter = findWhatter.ToLower
                        DwgTools.FindAndReplaceOptionRule(findWhatter, replaceWith, file, Nothing, lspecfile, ReportMessages, tempDb)
                    Next
                End If

                Try
                    ' Saving over the path that was just read is possible because the database was
                    ' opened with write sharing. Only AutoCAD runtime exceptions are caught and
                    ' reported here.
                    tempDb.SaveAs(filePath, DwgVersion.AC1027)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                    ReportMessages.Add("Unable to save file, changes above were not saved: " & ex.Message)
                End Try
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Applies the replacement to the settings sections in a fixed order: file options, solve
    ''' routines, lot jobs, then option links. In multi-find mode all four run once per term, so
    ''' each section heading appears in the report once per term.
    ''' </summary>
    Public Sub ProcessGarbeRenSettings(v As Views.BatchFindReplaceOptRule, apjFile As IO.FileInfo, lspecfile As String, ReportMessages As List(Of String), _findWhats As List(Of String))

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(ProcessGarbeRenSettings)}", Nothing)

        ReportMessages.Add("")
        ReportMessages.Add("**Options Settings**")

        Dim findWhat = v.FindWhat.ToLower
        Dim replaceWith = v.ReplaceWith.ToLower

        If Not v.IsMultipleFind Then
            FindAndReplaceRuleFileOptions(apjFile, lspecfile, findWhat, replaceWith, ReportMessages)
            FindAndReplaceRuleSolveRoutines(lspecfile, findWhat, replaceWith, ReportMessages)
            FindAndReplaceRuleLotJob(lspecfile, findWhat, replaceWith, ReportMessages)
            FindAndReplaceRuleOptionLinks(lspecfile, findWhat, replaceWith, ReportMessages)
        Else
            For Each findWhatter In _findWhats
                findWhatter = " " & findWhatter & " "
                findWhatter = findWhatter.ToLower
                FindAndReplaceRuleFileOptions(apjFile, lspecfile, findWhatter, replaceWith, ReportMessages)
                FindAndReplaceRuleSolveRoutines(lspecfile, findWhatter, replaceWith, ReportMessages)
                FindAndReplaceRuleLotJob(lspecfile, findWhatter, replaceWith, ReportMessages)
                FindAndReplaceRuleOptionLinks(lspecfile, findWhatter, replaceWith, ReportMessages)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends nothing when the list is empty. Otherwise it writes a heading, then each locked file
    ''' as a "- " entry preceded by a blank line.
    ''' </summary>
    Public Sub HandleLockedFiles(lockedFiles As List(Of String), ReportMessages As List(Of String))

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(HandleLockedFiles)}", Nothing)

        If lockedFiles.Count > 0 Then
            ReportMessages.Add("")
            ReportMessages.Add("Unable to lock file(s) for editing:")
            For Each file In lockedFiles
                ReportMessages.Add("")
                ReportMessages.Add("- " & file)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the collected messages to a new text file in the GARBEREN.LOGS folder next to the
    ''' project file, logs a summary, and offers to open the report. Only AutoCAD runtime exceptions
    ''' are caught, shown and logged; other exceptions, such as file I/O errors, reach the caller.
    ''' </summary>
    Public Sub WriteReportFile(mgr As Object, prj As Project, v As Views.BatchFindReplaceOptRule, ReportMessages As List(Of String))

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(WriteReportFile)}", Nothing)

        Try
            Dim lspecfile As String
            ' mgr is declared as Object, so CurrentProjectFileName.Path is resolved by late
            ' binding at run time. A missing member fails only when this line runs.
            Dim apjFile As New FileInfo(mgr.CurrentProjectFileName.Path)

            ' The report is written under the project's GARBEREN.LOGS folder, so the category is
            ' added first if it is missing.
            If Not prj.CategoryExists("GARBEREN.LOGS") Then
                prj.AddCategory("GARBEREN.LOGS")
            End If
            ' The time stamp has seconds and uses hyphens, because Windows file names can't
            ' contain colons or slashes. For example: "3-05-24 14-07-09". FindWhat and ReplaceWith
            ' become part of the file name, each character a file name can't hold turned into "_".
            lspecfile = apjFile.DirectoryName() & "\GARBEREN.LOGS\Find and Replace Report (Find " & String.Join("_", v.FindWhat.Split(Path.GetInvalidFileNameChars())) & ", Replace " & String.Join("_", v.ReplaceWith.Split(Path.GetInvalidFileNameChars())) & ") " & DateTime.Now.ToString("M-dd-yy HH-mm-ss") & ".txt"

            ' If a report with the same name already exists (same find and replace values within
            ' the same second), nothing is written and the existing file is what gets offered for
            ' viewing.
            If Not File.Exists(lspecfile) Then
                Using sw As StreamWriter = File.CreateText(lspecfile)
                    sw.WriteLine("User = " & System.Environment.UserName)
                    sw.WriteLine("Date = " & DateTime.Now.ToString("M-dd-yy HH-mm-ss"))
                    sw.WriteLine()
                    sw.WriteLine("Find what = " & v.FindWhat)
                    sw.WriteLine("Replace with = " & v.ReplaceWith)
                    ' Messages are written in the order they were collected, after the header
                    ' lines for the user, the time and the search values.
                    For Each message In ReportMessages
                        sw.WriteLine(message)
                    Next
                End Using
            End If

            LogService._logger.LogDebug($"{"BatchFindAndReplaceOptionRule"}", New Dictionary(Of String, String) From {
                {"FindReplaceReport", lspecfile},
                {NameOf(ReportMessages), ReportMessages.Count.ToString},
                {NameOf(v.FindWhat), v.FindWhat},
                {NameOf(v.ReplaceWith), v.ReplaceWith}
            })

            If System.Windows.MessageBox.Show("Find and Replace complete. Would you like to view the report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' UseShellExecute lets Windows open the .txt file with its default associated
                ' program.
                Process.Start(New ProcessStartInfo(lspecfile) With {.UseShellExecute = True})
            End If

        Catch e As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(e.Message)
            LogService._logger.LogError($"Error in {"BatchFindAndReplaceOptionRule"}", e)
        End Try

    End Sub

    ''' <summary>
    ''' For each file option, the lowercased rule is padded with spaces, the search text is
    ''' replaced, and the trimmed forms are compared to detect a change. A changed rule is rebuilt
    ''' through OptRule and reported as Old/New with the file's path. For example, "Garage2 AND
    ''' Deck" with " garage2 " replaced by " garage3 " becomes " garage3 and deck ", so it counts as
    ''' changed. With recordLogFile False, the default, a failed write is shown in a message box;
    ''' with True, it is added to the report.
    ''' </summary>
    Private Sub FindAndReplaceRuleFileOptions(ByVal apjFile As System.IO.FileInfo, ByVal lspecfile As String, ByVal findWhat As String, ByVal replaceWith As String, ByRef ReportMessages As List(Of String), Optional ByVal recordLogFile As Boolean = False)

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(FindAndReplaceRuleFileOptions)}", Nothing)

        ReportMessages.Add("")
        ReportMessages.Add("File Options Settings:")

        Dim fileOpts As List(Of FileOpt) = GarbeRenXml.GetFileOpts(lspecfile)
        For Each fileOpt As FileOpt In fileOpts
            Dim notSame As Boolean = False

            Dim old As String = fileOpt.Rule
            ' The padding lets a token at the very start or end of a rule match the space-padded
            ' search term.
            Dim replaced As String = " " + fileOpt.Rule.ToLower() + " "
            replaced = replaced.Replace(findWhat, replaceWith)
            ' Comparing trimmed lowercase text means only a real substitution counts as a change,
            ' not differences in case or padding.
            If Trim(fileOpt.Rule.ToLower) <> Trim(replaced.ToLower()) Then
                notSame = True
                fileOpt.Rule = New OptRule(lspecfile, replaced).GetRuleString()
                ReportMessages.Add(String.Format("({2}) : Old = {0}    New = {1}", old, fileOpt.Rule, fileOpt.FileModel.FilePath))
            End If

            ' Conditions are handled the same way and share the option's notSame flag, so a single
            ' EditFileOpt call writes the option together with all of its changed conditions.
            For Each fileOptCond As FileOptCond In fileOpt.Conditions
                replaced = " " + fileOptCond.Rule.ToLower + " "
                replaced = replaced.Replace(findWhat, replaceWith)
                If Trim(fileOptCond.Rule.ToLower) <> Trim(replaced.ToLower()) Then
                    old = fileOptCond.Rule
                    notSame = True
                    fileOptCond.Rule = New OptRule(lspecfile, replaced).GetRuleString()
                    ReportMessages.Add(String.Format("({2}) : Old = {0}    New = {1}", old, fileOptCond.Rule, fileOpt.FileModel.FilePath))
                End If
            Next

            ' The settings file is written only when this option or one of its conditions changed.
            ' Unchanged options cause no write.
            If notSame Then
                Dim msgReported As String = ""
                Try
                    LogService._logger.LogDebug($"{NameOf(FindAndReplaceRuleFileOptions)}", New Dictionary(Of String, String) From {
                        {"lspecfile", lspecfile},
                        {NameOf(apjFile), apjFile.FullName},
                        {"fileOpt", fileOpt.Rule}
                    })
                    GarbeRenXml.EditFileOpt(lspecfile, apjFile.FullName, fileOpt)
                Catch e As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogError($"Error in {NameOf(FindAndReplaceRuleFileOptions)}", e)
                    If Not recordLogFile Then
                        MsgBox(e.Message())
                    Else
                        msgReported = e.Message()
                    End If
                End Try

                ' msgReported is non-empty only when the write failed and recordLogFile is True.
                If Not String.IsNullOrEmpty(msgReported) Then
                    ReportMessages.Add(msgReported)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same scheme as the file options, applied to each option link, which has no conditions. Each
    ''' changed link is written through EditOptionLink, with the modified link object passed in both
    ''' argument positions.
    ''' </summary>
    Private Sub FindAndReplaceRuleOptionLinks(ByVal lspecfile As String, ByVal findWhat As String, ByVal replaceWith As String, ByRef ReportMessages As List(Of String), Optional ByVal recordLogFile As Boolean = False)

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(FindAndReplaceRuleOptionLinks)}", Nothing)

        ReportMessages.Add("")
        ReportMessages.Add("Option Links Settings:")

        Dim optionLinks As List(Of OptionLink) = GarbeRenXml.GetOptionLinks(lspecfile)
        For Each optionLink As OptionLink In optionLinks
            Dim notSame As Boolean = False

            Dim old As String = optionLink.Rule

            Dim replaced = " " + optionLink.Rule.ToLower() + " "
            replaced = replaced.Replace(findWhat, replaceWith)

            If Trim(optionLink.Rule.ToLower) <> Trim(replaced.ToLower) Then
                notSame = True
                optionLink.Rule = New OptRule(lspecfile, replaced).GetRuleString()
                ReportMessages.Add(String.Format("({2}) : Old = {0}    New = {1}", old, optionLink.Rule, optionLink.FilePath))
            End If

            If notSame Then
                Dim msgReported As String = ""
                Try
                    LogService._logger.LogDebug($"{NameOf(FindAndReplaceRuleOptionLinks)}", New Dictionary(Of String, String) From {
                        {"lspecfile", lspecfile},
                        {"optionLink", optionLink.Rule}
                    })
                    GarbeRenXml.EditOptionLink(lspecfile, optionLink, optionLink)
                Catch e As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogError($"Error in {NameOf(FindAndReplaceRuleOptionLinks)}", e)
                    If Not recordLogFile Then
                        MsgBox(e.Message())
                    Else
                        msgReported = e.Message()
                    End If
                End Try

                If Not String.IsNullOrEmpty(msgReported) Then
                    ReportMessages.Add(msgReported)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike the other sections, this one tolerates a Nothing list. It uses a single notSame flag
    ''' for all sheets, so SaveLotSheets writes the whole list once if any sheet's rule changed, and
    ''' not at all if none did.
    ''' </summary>
    Private Sub FindAndReplaceRuleLotJob(ByVal lspecfile As String, ByVal findWhat As String, ByVal replaceWith As String, ByRef ReportMessages As List(Of String), Optional ByVal recordLogFile As Boolean = False)

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(FindAndReplaceRuleLotJob)}", Nothing)

        ReportMessages.Add("")
        ReportMessages.Add("Lot Job Settings:")

        Dim lotSheets As List(Of LotSheet) = GarbeRenXml.GetLotSheets(lspecfile)
        If lotSheets IsNot Nothing Then
            Dim notSame As Boolean = False
            ' An index loop is used so that each sheet's Rule is updated on the element inside the
            ' list that is saved afterwards.
            For i As Integer = 0 To lotSheets.Count - 1
                Dim old As String = lotSheets(i).Rule

                Dim replaced = " " + lotSheets(i).Rule.ToLower() + " "
                replaced = replaced.Replace(findWhat, replaceWith)

                If Trim(lotSheets(i).Rule.ToLower) <> Trim(replaced.ToLower) Then
                    notSame = True
                    lotSheets(i).Rule = New OptRule(lspecfile, replaced).GetRuleString()
                    ReportMessages.Add(String.Format("({2}) : Old = {0}    New = {1}", old, lotSheets(i).Rule, lotSheets(i).FileModel.FilePath))
                End If
            Next

            If notSame Then
                Dim msgReported As String = ""
                Try
                    LogService._logger.LogDebug($"{NameOf(FindAndReplaceRuleLotJob)}", New Dictionary(Of String, String) From {
                        {"lspecfile", lspecfile},
                        {NameOf(lotSheets), lotSheets.Count.ToString}
                    })
                    GarbeRenXml.SaveLotSheets(lspecfile, lotSheets)
                Catch e As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogError($"Error in {NameOf(FindAndReplaceRuleLotJob)}", e)
                    If Not recordLogFile Then
                        MsgBox(e.Message())
                    Else
                        msgReported = e.Message()
                    End If
                End Try

                If Not String.IsNullOrEmpty(msgReported) Then
                    ReportMessages.Add(msgReported)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same scheme for solve routines. The report line identifies a routine by its trigger, action
    ''' and action string instead of a file path, and each changed routine is written through
    ''' EditSolveRoutine, keyed by its GUID.
    ''' </summary>
    Private Sub FindAndReplaceRuleSolveRoutines(ByVal lspecfile As String, ByVal findWhat As String, ByVal replaceWith As String, ByRef ReportMessages As List(Of String), Optional ByVal recordLogFile As Boolean = False)

        LogService._logger.LogDebug($"{NameOf(BatchFindAndReplaceOptionRuleTool)}.{NameOf(FindAndReplaceRuleSolveRoutines)}", Nothing)

        ReportMessages.Add("")
        ReportMessages.Add("Solve Routines Settings:")
        Dim solveRoutines As List(Of AcadSolveRoutine) = GarbeRenXml.GetSolveRoutines(lspecfile)

        For Each solveRoutine In solveRoutines
            Dim notSame As Boolean = False
            Dim old As String = solveRoutine.Rule

            Dim replaced = " " + solveRoutine.Rule.ToLower() + " "
            replaced = replaced.Replace(findWhat, replaceWith)

            If Trim(solveRoutine.Rule.ToLower) <> Trim(replaced.ToLower()) Then
                notSame = True
                solveRoutine.Rule = New OptRule(lspecfile, replaced).GetRuleString()
                ReportMessages.Add(String.Format("({2}/{3}/{4}) : Old = {0}    New = {1}", old, solveRoutine.Rule, solveRoutine.Trigger.ToString, solveRoutine.Action.ToString, solveRoutine.ActionString))
            End If

            If notSame Then
                Dim msgReported As String = ""
                Try
                    LogService._logger.LogDebug($"{NameOf(FindAndReplaceRuleSolveRoutines)}", New Dictionary(Of String, String) From {
                        {"lspecfile", lspecfile},
                        {"solveRoutine", solveRoutine.Rule},
                        {"GUID", solveRoutine.GUID}
                    })
                    GarbeRenXml.EditSolveRoutine(lspecfile, solveRoutine, solveRoutine.GUID)
                Catch e As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogError($"Error in {NameOf(FindAndReplaceRuleSolveRoutines)}", e)
                    If Not recordLogFile Then
                        MsgBox(e.Message())
                    Else
                        msgReported = e.Message()
                    End If
                End Try

            End If
        Next
    End Sub
End Module
