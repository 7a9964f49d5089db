' Shows the solve history of the current project, loaded from SolveHistory.xml in the project
' file's folder, and lets the user jump to an entity in a source or solved drawing. RefreshAll
' parses each run, with its option sets, error messages and per-drawing logs, into SolveLog
' objects and publishes them through the SolveLogs dependency property. The grid selection handler
' copies the selected rows into SelSolveLogs and gives SelSolveLog a default SelSolveLogFile. The
' find commands read the chain SelSolveLog, SelSolveLogFile, SelErrorMessage, SelEntity and hand
' that entity and a drawing path to FindObject. FindObject activates or opens the drawing, then
' selects and zooms to the entity.
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.Runtime
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml
Imports System.Xml.Serialization
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Enums
Imports GarbeRen.Logging
Imports System.Windows.Input
Imports Autodesk.AutoCAD.Windows
Imports System.Collections.ObjectModel

Namespace Views
''' <summary>
''' Code-behind that is its own DataContext, so XAML bindings and commands resolve against the
''' properties and command members declared here.
''' </summary>
Public Class SolveHistory
    ''' <summary>
    ''' Delegates to RefreshAll so the manual refresh and any other caller share one reload path.
    ''' </summary>
    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(Refresh_Click)} START")

        RefreshAll()

        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(Refresh_Click)} END")
    End Sub

    Sub RefreshAll()
        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(RefreshAll)} START")

        ' Resets the list first, so a missing project, a missing file or a parse failure leaves an
        ' empty grid rather than entries from an earlier project.
        SolveLogs = New ObservableCollection(Of SolveLog)

        Dim dpm = ProjectBaseServices.Service.ProjectManager

        If dpm.HasCurrentProject Then

            Dim proj = dpm.OpenProject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, dpm.CurrentProjectFileName.Path)

            'Get path of garberen.xml
            Dim projInfo As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim configPath As String = projInfo.DirectoryName & "\garberen.xml"
            ' The history file is expected beside the project file, as the project file's
            ' directory plus "\SolveHistory.xml".
            Dim solveHistoryPath As String = projInfo.DirectoryName & "\SolveHistory.xml"

            LogService._logger.LogDebug($"{NameOf(RefreshAll)}", New Dictionary(Of String, String) From {
                {"SolveHistoryPath", solveHistoryPath},
                {"ProjectPath", projInfo.FullName}
                })

            ' A missing history file is not an error: the method returns silently with the empty
            ' list, and the END log line is skipped.
            If Not IO.File.Exists(solveHistoryPath) Then Exit Sub

            ' Runs are gathered in a temporary list and published only after the whole file
            ' parses, so an error part way through never shows a half-filled grid.
            Dim solveLogs_temp As New List(Of SolveLog)

            'Open xml file, deserilize into collection, return
            Try
                Dim doc As XDocument

                doc = XDocument.Load(solveHistoryPath)

                ' Each child of the root element is one solve run. User, StartTime, FinishTime,
                ' SolveTime and Mirror are required: a missing one throws on .Value, and the outer
                ' Catch abandons the whole load.
                For Each solveLogElement In doc.Root.Elements
                    Dim solveLog As New SolveLog

                    solveLog.User = solveLogElement.Attribute("User").Value
                    solveLog.StartTime = solveLogElement.Attribute("StartTime").Value
                    solveLog.FinishTime = solveLogElement.Attribute("FinishTime").Value
                    ' Parsed with the invariant culture so the stored "12.3456" reads the same on
                    ' a machine that uses a decimal comma, then rounded to 12.35 for display.
                    solveLog.SolveTime = Math.Round(Convert.ToDouble(solveLogElement.Attribute("SolveTime").Value, CultureInfo.InvariantCulture), 2)
                    solveLog.Mirror = solveLogElement.Attribute("Mirror").Value

                    Try
                        ' OptSet is optional; runs without it keep the default OptionSet instead
                        ' of failing the load.
                        If solveLogElement.Attribute("OptSet") IsNot Nothing Then
                            solveLog.OptionSet = solveLogElement.Attribute("OptSet").Value
                        End If
                    Catch ex As Exception
                        LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    End Try

                    Dim optSels = solveLogElement.Element("OptSels")
                    ' Only the element text is kept for each selected option; the other two
                    ' constructor arguments are fixed at "" and False. The OptSels element itself
                    ' must exist, because iterating Nothing throws.
                    For Each optSelElement In optSels.Elements
                        solveLog.SelectedOptions.Add(New GarbeRen.Common.Models.OptSel(optSelElement.Value, "", False))
                    Next

                    'Read errormessages
                    Dim errorMessages = solveLogElement.Element("ErrorMessages")
                    For Each errorElement In errorMessages.Elements
                        ' Passes the Description, Message and StackTrace elements themselves, not
                        ' their Value strings; an absent child passes Nothing.
                        Dim errorMessage As New Common.Models.ErrorMessageModel(errorElement.Element("Description"), errorElement.Element("Message"), errorElement.Element("StackTrace"))
                        solveLog.ErrorMessages.Add(errorMessage)
                    Next

                    'Read solve log files
                    Dim solveLogFiles = solveLogElement.Element("SolveLogFiles")

                    For Each solveLogFileElement In solveLogFiles.Elements
                        Dim slf As New SolveLogFile
                        ' Unlike the time attributes below, these are not dereferenced with
                        ' .Value, so an absent path attribute does not throw here.
                        slf.SourceFilePath = solveLogFileElement.Attribute("SourceFilePath")
                        slf.SolvedFilePath = solveLogFileElement.Attribute("SolvedFilePath")

                        slf.StartTime = solveLogFileElement.Attribute("StartTime").Value
                        slf.FinishTime = solveLogFileElement.Attribute("FinishTime").Value

                        ' Same invariant parsing and two-decimal rounding as the run-level
                        ' SolveTime.
                        slf.SolveTime = Math.Round(Convert.ToDouble(solveLogFileElement.Attribute("SolveTime").Value, CultureInfo.InvariantCulture), 2)

                        'Each error message
                        Dim errorMessages2 = solveLogFileElement.Element("ErrorMessages")
                        For Each errorElement In errorMessages2.Elements
                            Dim errorMessage As New Common.Models.ErrorMessageModel(errorElement.Element("Description"), errorElement.Element("Message"), errorElement.Element("StackTrace"))

                            ' Per-drawing errors also carry an Entities list, each with a
                            ' hexadecimal Handle and a Type; FindObject later resolves that
                            ' handle. Run-level errors above read no entities.
                            Dim ents = errorElement.Element("Entities")
                            For Each entElement In ents.Elements
                                Dim entModel As New EntityModel
                                entModel.Handle = entElement.Attribute("Handle").Value
                                entModel.Type = entElement.Attribute("Type").Value
                                errorMessage.Entities.Add(entModel)
                            Next

                            slf.ErrorMessages.Add(errorMessage)
                        Next

                        solveLog.SolveLogFiles.Add(slf)

                    Next

                    solveLogs_temp.Add(solveLog)

                Next

                ' Ordered by StartTime descending, so the run with the greatest StartTime value is
                ' the top row.
                SolveLogs = New ObservableCollection(Of SolveLog)(solveLogs_temp.OrderByDescending(Function(slTmp) slTmp.StartTime))

            Catch ex As Exception
                ' Any malformed element lands here. The user is told to delete the file, and
                ' SolveLogs stays the empty collection set at the start.
                MessageBox.Show("Error reading SolveHistory.xml file. You may need to delete the file." + vbCrLf + vbCrLf + ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                LogService._logger.LogError($"Error in {NameOf(RefreshAll)}", ex)
            End Try
        Else
            ' Without a current project no history is read, and the list stays empty.
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If

        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(RefreshAll)} END")

    End Sub

    Private Sub dgSolveLogs_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs)
        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(dgSolveLogs_SelectedCellsChanged)} START")


        ' A fresh collection is assigned on every selection change instead of clearing the old
        ' one, so the dependency property sees a new value each time.
        SelSolveLogs = New ObservableCollection(Of SolveLog)
        For Each itm In dgSolveLogs.SelectedItems
            SelSolveLogs.Add(itm)
        Next


        'Set selected solvelogfile

        If SelSolveLog IsNot Nothing AndAlso SelSolveLog.SelSolveLogFile Is Nothing AndAlso SelSolveLog.SolveLogFiles.Count > 0 Then
            ' Defaults the detail view to the run's first drawing log when none is chosen yet. The
            ' guards skip runs with no selection or no drawing logs.
            SelSolveLog.SelSolveLogFile = SelSolveLog.SolveLogFiles(0)
        End If


        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(dgSolveLogs_SelectedCellsChanged)} END")
    End Sub

    Private Sub PurgeSolveLogs()

    End Sub

    ''' <summary>
    ''' Resolves FilePath through the current project, makes that drawing the active document, then
    ''' selects and zooms to the entity whose hex handle is in SelEnt.
    ''' </summary>
    Private Sub FindObject(SelEnt As EntityModel, FilePath As String)
        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(FindObject)} START")

        Dim dpm = ProjectBaseServices.Service.ProjectManager
        If Not dpm.HasCurrentProject Then
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        Else
            Dim proj = dpm.OpenProject(OpenMode.ForRead, dpm.CurrentProjectFileName.Path)

            ' A path the project does not know returns Nothing and ends the lookup with a message.
            Dim projFile = proj.GetFile(FilePath)

            If projFile Is Nothing Then
                MessageBox.Show($"Unable to locate '{FilePath}'.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            'If the drawing is open already, we'll need to convert the document to type doc otherwise it is returned as 'object
            Dim fdocs = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Cast(Of Object)().Select(Function(docTmp) CType(docTmp, Autodesk.AutoCAD.ApplicationServices.Document)).Where(Function(docTmp) docTmp.Name.ToLower = projFile.DrawingFullPath.ToLower)

            'Check if the document is already open
            If fdocs.Count > 0 Then
                ' Document names are compared in lower case, so a drawing already open under
                ' different casing is reused. Otherwise the drawing is opened with forReadOnly
                ' False and made active.
                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = fdocs(0)
            Else
                'Open the drawing document
                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(projFile.DrawingFullPath, False)
            End If

            Try
                LogService._logger.LogDebug($"{NameOf(FindObject)}", New Dictionary(Of String, String) From {
                {"Handle", SelEnt.Handle}
                })

                'Select the object in autocad
                Dim selIds_temp As New List(Of ObjectId)
                ' The handle text is read as hexadecimal, so "1A3F" becomes 6719. It is looked up
                ' with createIfNotFound False in the working database, which must belong to the
                ' drawing just activated. An unknown or badly formed handle throws and shows
                ' "Unable to locate object."
                selIds_temp.Add(HostApplicationServices.WorkingDatabase.GetObjectId(False, New Handle(Int64.Parse(SelEnt.Handle, Globalization.NumberStyles.AllowHexSpecifier)), 0))
                ' Selection and zoom use the same single id, so the highlighted entity is the one
                ' brought into view.
                Utils.SelectObjects(selIds_temp.ToArray)
                DwgTools.ZoomObjects(New ObjectIdCollection(selIds_temp.ToArray))

            Catch ex As Exception
                MessageBox.Show("Unable to locate object.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                LogService._logger.LogError($"Error in {NameOf(FindObject)}", ex)
            End Try

            LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(FindObject)} END")
        End If
    End Sub

    ''' <summary>
    ''' Each read returns a new RelayCommand bound to this instance's handlers.
    ''' </summary>
    Public ReadOnly Property PurgeSolveLogsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf PurgeSolveLogsCommand_Execute, AddressOf PurgeSolveLogsCommand_CanExecute)
        End Get
    End Property

    Private Function PurgeSolveLogsCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub PurgeSolveLogsCommand_Execute(obj As Object)
        MsgBox("hello")
    End Sub

    Public ReadOnly Property FindObjectInSourceCommand As ICommand
        Get
            ' Finds the entity in the drawing the run started from, as recorded in SourceFilePath.
            Return New RelayCommand(AddressOf FindObjectInSourceCommand_Execute, AddressOf FindObjectInSourceCommand_CanExecute)
        End Get
    End Property

    Private Function FindObjectInSourceCommand_CanExecute(obj As Object) As Boolean
        Try
            ' Any Nothing along the selection chain raises a NullReferenceException, caught below,
            ' so the command is enabled only when a run, drawing log, error message and entity are
            ' all selected. The warning is logged on every CanExecute query made while the chain
            ' is incomplete.
            If SelSolveLog.SelSolveLogFile.SelErrorMessage.SelEntity Is Nothing Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Return False
        End Try
    End Function

    Private Sub FindObjectInSourceCommand_Execute(obj As Object)
        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(FindObjectInSourceCommand_Execute)} START")

        ' Uses the selected entity's handle against the source drawing.
        FindObject(SelSolveLog.SelSolveLogFile.SelErrorMessage.SelEntity, SelSolveLog.SelSolveLogFile.SourceFilePath)

        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(FindObjectInSourceCommand_Execute)} END")
    End Sub

    Public ReadOnly Property FindObjectInSolvedCommand As ICommand
        Get
            ' Same as the source command, but targets the drawing written by the solve.
            Return New RelayCommand(AddressOf FindObjectInSolvedCommand_Execute, AddressOf FindObjectInSolvedCommand_CanExecute)
        End Get
    End Property

    Private Function FindObjectInSolvedCommand_CanExecute(obj As Object) As Boolean

        Try
            ' Same selection-chain check as the source command, returning False on any break.
            If SelSolveLog.SelSolveLogFile.SelErrorMessage.SelEntity Is Nothing Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Return False
        End Try

    End Function

    Private Sub FindObjectInSolvedCommand_Execute(obj As Object)
        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(FindObjectInSolvedCommand_Execute)} START")

        ' Reuses the same handle against SolvedFilePath, on the expectation that the entity keeps
        ' its handle in the solved drawing.
        FindObject(SelSolveLog.SelSolveLogFile.SelErrorMessage.SelEntity, SelSolveLog.SelSolveLogFile.SolvedFilePath)

        LogService._logger.LogInformation($"{NameOf(SolveHistory)}.{NameOf(FindObjectInSolvedCommand_Execute)} END")
    End Sub


    ''' <summary>
    ''' Both collections are created before any binding reads them, and DataContext is set last so
    ''' the bindings see them already filled in.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        SolveLogs = New ObservableCollection(Of SolveLog)
        SelSolveLogs = New ObservableCollection(Of SolveLog)

        DataContext = Me

    End Sub

    ''' <summary>
    ''' Registered without metadata, so the default is Nothing until the constructor or RefreshAll
    ''' assigns a collection.
    ''' </summary>
    Public Shared ReadOnly SolveLogsProperty As DependencyProperty = DependencyProperty.Register("SolveLogs",
                                                                                                GetType(ObservableCollection(Of SolveLog)),
                                                                                                GetType(SolveHistory))

    Public Property SolveLogs As ObservableCollection(Of SolveLog)
        Get
            Return CType(GetValue(SolveLogsProperty), ObservableCollection(Of SolveLog))
        End Get
        Set(value As ObservableCollection(Of SolveLog))
            SetValue(SolveLogsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The code here only reads this run; the selection handler and both find commands depend on
    ''' it.
    ''' </summary>
    Public Shared ReadOnly SelSolveLogProperty As DependencyProperty = DependencyProperty.Register("SelSolveLog",
                                                                                                GetType(SolveLog),
                                                                                                GetType(SolveHistory))

    Public Property SelSolveLog As SolveLog
        Get
            Return CType(GetValue(SelSolveLogProperty), SolveLog)
        End Get
        Set(value As SolveLog)
            SetValue(SelSolveLogProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Holds every selected row, rebuilt from dgSolveLogs.SelectedItems on each selection change.
    ''' </summary>
    Public Shared ReadOnly SelSolveLogsProperty As DependencyProperty = DependencyProperty.Register("SelSolveLogs",
                                                                                                GetType(ObservableCollection(Of SolveLog)),
                                                                                                GetType(SolveHistory))

    Public Property SelSolveLogs As ObservableCollection(Of SolveLog)
        Get
            Return CType(GetValue(SelSolveLogsProperty), ObservableCollection(Of SolveLog))
        End Get
        Set(value As ObservableCollection(Of SolveLog))
            SetValue(SelSolveLogsProperty, value)
        End Set
    End Property

End Class
End Namespace
