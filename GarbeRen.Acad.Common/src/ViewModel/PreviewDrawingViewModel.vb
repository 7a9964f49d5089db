' Drives a step-by-step preview of solved PolyReview items in the AutoCAD drawing that is active
' when the view model is built, through WPF commands that delegate to the shared state and methods
' of PreviewDrawingTool. Each command's CanExecute first checks that a drawing is open, then pulls
' focus back to the preview drawing if another one is active while the palette is visible. Only
' after that does it test ListPolyReview. The constructor attaches close, cursor and
' document-activation handlers. ExitPreviewDrawing ends the undo group, hides the palette, clears
' the shared data and detaches every handler it can still reach.
Imports System.Windows
Imports Autodesk.AutoCAD.ApplicationServices
Imports Application = Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.EditorInput
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Constants
Imports GarbeRen.Logging
Imports GarbeRen.AutocadTools.Utilities

Imports System.Windows.Input
Imports GarbeRen.AutocadTools
Imports GarbeRen.Acad.Common.DataService
Imports Autodesk.AutoCAD.DatabaseServices

Namespace ViewModel

    ''' <summary>
    ''' Derives from DependencyObject so that DocumentName and Mode are dependency properties that
    ''' the palette's bindings can read and set.
    ''' </summary>
    Public Class PreviewDrawingViewModel
        Inherits DependencyObject

        Public Shared DocumentNameProperty As DependencyProperty = DependencyProperty.Register("DocumentName", GetType(String), GetType(PreviewDrawingViewModel))
        Public Shared ModeProperty As DependencyProperty = DependencyProperty.Register("Mode", GetType(Enums.PreviewMode), GetType(PreviewDrawingViewModel))

        ''' <summary>
        ''' Drawing that was active at construction; close and cursor handlers attach to it, and
        ''' focus is forced back to it while the preview runs.
        ''' </summary>
        Private ReadOnly acDocInPolyPreview As Document
        ''' <summary>
        ''' Other drawings that received a PointMonitor handler, kept so ExitPreviewDrawing can
        ''' detach exactly those, each one once.
        ''' </summary>
        Dim newlyActivatedDocs As New List(Of Document)
        Public lspecFile As String

        Public Property DocumentName As String
            Get
                Return GetValue(DocumentNameProperty)
            End Get

            Set(value As String)
                SetValue(DocumentNameProperty, value)
            End Set
        End Property

        Public Property Mode As Enums.PreviewMode
            Get
                Return GetValue(ModeProperty)
            End Get

            Set(value As Enums.PreviewMode)
                SetValue(ModeProperty, value)
            End Set
        End Property

        Private Sub ActiveDocument_BeginDocumentClose(sender As Object, e As DocumentBeginCloseEventArgs)
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(ActiveDocument_BeginDocumentClose)} START")
            ' Passes False so the check shows no message here; the close-specific message below is
            ' shown instead.
            If IsPreviewActive(False) Then
                MessageBox.Show("There is an active poly preview process running in the background. " & Environment.NewLine _
                                & "Please make sure to complete or end the process before closing the drawing to avoid data loss or issues.",
                        "Poly Option Test Solve", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ' Cancels the close, so the drawing and its open undo group stay alive until the
                ' preview is ended or cancelled.
                e.Veto()
            End If

            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(ActiveDocument_BeginDocumentClose)} END")
        End Sub

        ''' <summary>
        ''' The option selections go into shared PreviewDrawingTool state rather than this instance.
        ''' Both the name and the object of the active drawing are captured, so there must be an
        ''' active document when this runs.
        ''' </summary>
        Public Sub New(optSels As List(Of GarbeRen.Common.Models.OptSel))

            PreviewDrawingTool.PreviewListOptSel = optSels

            DocumentName = Application.DocumentManager.MdiActiveDocument.Name
            acDocInPolyPreview = Application.DocumentManager.MdiActiveDocument

            Dim ed = acDocInPolyPreview.Editor

            AddHandler acDocInPolyPreview.BeginDocumentClose, AddressOf Me.ActiveDocument_BeginDocumentClose
            AddHandler ed.PointMonitor, AddressOf Me.editor_PointMonitor


            ' Creation and activation share one handler, which reads MdiActiveDocument rather than
            ' the document carried by the event.
            AddHandler Application.DocumentManager.DocumentCreated, AddressOf Me.Document_DocumentActivated
            AddHandler Application.DocumentManager.DocumentActivated, AddressOf Me.Document_DocumentActivated

        End Sub
        Public ReadOnly Property NextPreviewCommand As ICommand
            Get
                ' Each read builds a fresh RelayCommand over the same Execute/CanExecute pair.
                Return New RelayCommand(AddressOf Me.NextPreviewCommand_Execute, AddressOf Me.NextPreviewCommand_CanExecute)
            End Get
        End Property
        Private Function NextPreviewCommand_CanExecute(ByVal obj As Object) As Boolean

            ' No active drawing means no drawing is open, so the preview is torn down from inside
            ' this CanExecute query and every command reports disabled.
            If Application.DocumentManager.MdiActiveDocument Is Nothing Then
                ExitPreviewDrawing()
                Return False
            End If

            ' True here means another drawing was active while the palette was visible; focus has
            ' already been pushed back to the preview drawing, and the command stays disabled for
            ' this query.
            If IsNotTheDocumentInPolyPreview(False) Then
                Return False
            End If

            ' Enabled while at least one solved review has not yet been previewed.
            Return GetNextPolyReview() IsNot Nothing
        End Function

        Public Sub NextPreviewCommand_Execute(ByVal obj As Object)
            Try

                GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(NextPreviewCommand_Execute)} START")


                ' Relies on CanExecute having found a review; a Nothing review is still handed to
                ' NextPreview, then fails on ListEntityMove, and that exception is only logged.
                Dim polyReview As PolyReview = GetNextPolyReview()

                PreviewDrawingTool.NextPreview(polyReview, Mode)
                ' Highlights the entities this review moves, so the user sees what the step
                ' changed.
                DwgTools.HighlightEnts(polyReview.ListEntityMove.ToList(), True)
            Catch ex As Exception
                GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Finally
                GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(NextPreviewCommand_Execute)} END")
            End Try



        End Sub

        Public ReadOnly Property PreviousPreviewCommand As ICommand
            Get
                Return New RelayCommand(AddressOf Me.PreviousPreviewCommand_Execute, AddressOf Me.PreviousPreviewCommand_CanExecute)
            End Get
        End Property

        Private Function PreviousPreviewCommand_CanExecute(ByVal obj As Object) As Boolean
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(PreviousPreviewCommand_CanExecute)} START")

            If Application.DocumentManager.MdiActiveDocument Is Nothing Then
                ExitPreviewDrawing()
                Return False
            End If

            If IsNotTheDocumentInPolyPreview(False) Then
                Return False
            End If

            ' Enabled once at least one solved review has been previewed, the mirror of the Next
            ' condition.
            Return GetPreviousPolyReview() IsNot Nothing
        End Function

        Public Sub PreviousPreviewCommand_Execute(ByVal obj As Object)
            Try

                GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(PreviousPreviewCommand_Execute)} START")

                Dim polyReview As PolyReview = GetPreviousPolyReview()
                ' Steps back to the most recently previewed solved review, as chosen by
                ' GetPreviousPolyReview.
                PreviewDrawingTool.PreviousPreview(polyReview, Mode)
                DwgTools.HighlightEnts(polyReview.ListEntityMove.ToList(), True)
            Catch ex As Exception
                GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Finally
                GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(PreviousPreviewCommand_Execute)} END")
            End Try

        End Sub

        Public ReadOnly Property EndPreviewCommand As ICommand
            Get
                Return New RelayCommand(AddressOf Me.EndPreviewCommand_Execute, AddressOf Me.EndPreviewCommand_CanExecute)
            End Get
        End Property

        Private Function EndPreviewCommand_CanExecute(ByVal obj As Object) As Boolean

            If Application.DocumentManager.MdiActiveDocument Is Nothing Then
                ExitPreviewDrawing()
                Return False
            End If

            If IsNotTheDocumentInPolyPreview(False) Then
                Return False
            End If

            ' Same condition as Next: finishing the preview makes sense only while unpreviewed
            ' solved reviews remain.
            Return GetNextPolyReview() IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns True only when the active drawing's name differs from DocumentName and the
        ''' palette is visible; in that case it also tries to reactivate acDocInPolyPreview. With
        ''' the palette hidden it returns False, even from another drawing.
        ''' </summary>
        Private Function IsNotTheDocumentInPolyPreview(Optional showMessage As Boolean = True) As Boolean
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(IsNotTheDocumentInPolyPreview)} START")

            ' The function-name variable holds the inverse of the result: True means no switch is
            ' needed, and it is negated on return.
            IsNotTheDocumentInPolyPreview = True
            ' Compares by name against the DocumentName property, not by Document object. Example:
            ' preview in A, B active, palette visible → variable False → switch to A → returns
            ' True.
            If Application.DocumentManager.MdiActiveDocument.Name <> DocumentName Then
                If IsPreviewActive(showMessage) Then

                    IsNotTheDocumentInPolyPreview = False

                End If

            End If
            If IsNotTheDocumentInPolyPreview = False Then
                Try
                    GarbeRen.Logging.LogService._logger.LogDebug($"{NameOf(IsNotTheDocumentInPolyPreview)}", New Dictionary(Of String, String) From {{"DocumentName", DocumentName}, {"ActiveDocumentName", Application.DocumentManager.MdiActiveDocument.Name}, {"acDocInPolyPreview Name", acDocInPolyPreview.Name}})

                    ' Assigning MdiActiveDocument activates the preview drawing again.
                    Application.DocumentManager.MdiActiveDocument = acDocInPolyPreview
                Catch ex As System.Exception
                    ' AutoCAD can refuse the switch with this message; that case is only logged,
                    ' while any other failure is also shown to the user.
                    If (ex.Message <> "eDocumentSwitchDisabled") Then
                        MsgBox(ex.Message)
                    End If
                    GarbeRen.Logging.LogService._logger.LogError($"Error in {NameOf(IsNotTheDocumentInPolyPreview)}", ex)

                End Try

            End If

            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(IsNotTheDocumentInPolyPreview)} END")
            Return Not IsNotTheDocumentInPolyPreview

        End Function
        Public Sub EndPreviewCommand_Execute(ByVal obj As Object)
            Try

                GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(EndPreviewCommand_Execute)} START")

                ' Applies every remaining solved review in list order. The loop ends only when
                ' NextPreview leaves the current review out of the unpreviewed set, and any
                ' exception stops it partway.
                Do While GetNextPolyReview() IsNot Nothing
                    ' Queried again rather than reused from the loop test, so each pass takes the
                    ' current first unpreviewed review.
                    Dim polySol = GetNextPolyReview()
                    PreviewDrawingTool.NextPreview(polySol, Mode)
                    DwgTools.HighlightEnts(polySol.ListEntityMove.ToList(), True)
                Loop
            Catch ex As Exception
                GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try


            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(EndPreviewCommand_Execute)} END")

        End Sub

        Public ReadOnly Property RestorePreviewCommand As ICommand
            Get
                Return New RelayCommand(AddressOf Me.RestorePreviewCommand_Execute, AddressOf Me.RestorePreviewCommand_CanExecute)
            End Get
        End Property
        Private Function RestorePreviewCommand_CanExecute(ByVal obj As Object) As Boolean

            If Application.DocumentManager.MdiActiveDocument Is Nothing Then
                ExitPreviewDrawing()
                Return False
            End If

            If IsNotTheDocumentInPolyPreview(False) Then
                Return False
            End If

            ' Enabled once at least one review has been previewed, so there is something to
            ' restore.
            Return GetPreviousPolyReview() IsNot Nothing
        End Function

        Public Sub RestorePreviewCommand_Execute(ByVal obj As Object)
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(RestorePreviewCommand_Execute)} START")

            PreviewDrawingTool.RestorePreview(Mode)

            ' Called without cancel, so only UNDO END is sent and the drawing keeps whatever
            ' RestorePreview left.
            ExitPreviewDrawing()
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(RestorePreviewCommand_Execute)} END")
        End Sub

        Public ReadOnly Property CancelPreviewCommand As ICommand
            Get
                Return New RelayCommand(AddressOf Me.CancelPreviewCommand_Execute, AddressOf Me.CancelPreviewCommand_CanExecute)
            End Get
        End Property

        Private Function CancelPreviewCommand_CanExecute(ByVal obj As Object) As Boolean

            If Application.DocumentManager.MdiActiveDocument Is Nothing Then
                ExitPreviewDrawing()
                Return False
            End If

            If IsNotTheDocumentInPolyPreview(False) Then
                Return False
            End If

            ' Enabled whenever any review exists, previewed or not and solved or not.
            If PreviewDrawingTool.ListPolyReview IsNot Nothing AndAlso PreviewDrawingTool.ListPolyReview.Count > 0 Then
                Return True
            End If

            Return False
        End Function

        Public Sub CancelPreviewCommand_Execute(ByVal obj As Object)
            Try
                GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(CancelPreviewCommand_Execute)} START")

                ' cancel=True rolls the drawing back with UNDO BACK before closing the undo group.
                ExitPreviewDrawing(True)

            Catch ex As Exception
                GarbeRen.Logging.LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Finally
                GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(CancelPreviewCommand_Execute)} END")
            End Try

        End Sub
        Public ReadOnly Property AddNewElementPreviewCommand As ICommand
            Get
                Return New RelayCommand(AddressOf Me.AddNewElementPreviewCommand_Execute, AddressOf Me.AddNewElementPreviewCommand_CanExecute)
            End Get
        End Property

        Private Function AddNewElementPreviewCommand_CanExecute(ByVal obj As Object) As Boolean


            If Application.DocumentManager.MdiActiveDocument Is Nothing Then
                ExitPreviewDrawing()
                Return False
            End If

            If IsNotTheDocumentInPolyPreview(False) Then
                Return False
            End If

            ' Enabled only after every solved review has been previewed, the exact inverse of the
            ' Next condition.
            Return GetNextPolyReview() Is Nothing

        End Function

        Public Sub AddNewElementPreviewCommand_Execute(ByVal obj As Object)
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(AddNewElementPreviewCommand_Execute)} START")

            PreviewDrawingTool.AddNewElementPreview()
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(AddNewElementPreviewCommand_Execute)} END")

        End Sub

        ''' <summary>
        ''' Runs on cursor movement in the preview drawing and is used to notice that the user
        ''' closed the palette.
        ''' </summary>
        Private Sub editor_PointMonitor(ByVal sender As Object, ByVal e As PointMonitorEventArgs)
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(editor_PointMonitor)} START")

            If PreviewDrawingTool.PaletteSetPreviewDrawing IsNot Nothing Then

                ' A hidden palette that is still anchored does not end the preview; only a hidden,
                ' unanchored one counts as closed.
                If PreviewDrawingTool.PaletteSetPreviewDrawing.Visible = False AndAlso PreviewDrawingTool.PaletteSetPreviewDrawing.Anchored = False Then

                    ' Exits with cancel, so the previewed changes are undone, and this handler is
                    ' detached as part of the exit.
                    ExitPreviewDrawing(True)
                End If

            End If

            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(editor_PointMonitor)} END")

        End Sub

        ''' <summary>
        ''' The preview counts as active exactly while the palette exists and is visible;
        ''' showMessage controls only the warning.
        ''' </summary>
        Private Function IsPreviewActive(Optional showMessage As Boolean = True) As Boolean
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(IsPreviewActive)} START")
            If PreviewDrawingTool.PaletteSetPreviewDrawing Is Nothing Then Return False
            Dim result As Boolean = PreviewDrawingTool.PaletteSetPreviewDrawing.Visible
            If result AndAlso showMessage Then
                MessageBox.Show("There is an active poly preview process running in the background. " & Environment.NewLine _
                                & "Switch back to the previous drawing to avoid data loss or issues.",
                                "Poly Option Test Solve", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If

            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(IsPreviewActive)} END")
            Return result
        End Function

        ''' <summary>
        ''' Detaches the handlers added in the constructor from acDocInPolyPreview, whichever
        ''' drawing is active.
        ''' </summary>
        Public Sub ExitPreviewDrawing(Optional cancel As Boolean = False)
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(ExitPreviewDrawing)} START")

            ' Undo commands go to whichever document is active through the application's COM
            ' object, and are skipped entirely when none is open.
            If Application.DocumentManager.MdiActiveDocument IsNot Nothing Then
                If (cancel) Then
                    ' UNDO BACK rolls back to the last undo mark before UNDO END closes the group,
                    ' discarding the previewed changes.
                    Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("UNDO BACK" & vbCr)
                End If
                Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("UNDO END" & vbCr)
            End If
            ' The palette is hidden and the shared review data cleared before handlers are
            ' detached, whatever the cancel flag.
            PreviewDrawingTool.HidePaletteSetPreviewDrawing()
            PreviewDrawingTool.ClearData()

            ' A preview drawing that was closed meanwhile has no editor left to detach from.
            If Application.DocumentManager.Cast(Of Document)().Contains(acDocInPolyPreview) Then
                ' Both handlers attached in the constructor to the preview drawing are removed
                ' here.
                RemoveHandler acDocInPolyPreview.BeginDocumentClose, AddressOf Me.ActiveDocument_BeginDocumentClose
                RemoveHandler acDocInPolyPreview.Editor.PointMonitor, AddressOf Me.editor_PointMonitor
            End If

            ' Detaches the shared handler from both collection events it was attached to in the
            ' constructor.
            RemoveHandler Application.DocumentManager.DocumentCreated, AddressOf Me.Document_DocumentActivated
            RemoveHandler Application.DocumentManager.DocumentActivated, AddressOf Me.Document_DocumentActivated
            ' Also detaches the PointMonitor handlers added to other drawings during the preview.
            RemoveHandler_newlyActivatedDocs()
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(ExitPreviewDrawing)} END")

        End Sub

        ''' <summary>
        ''' Skips null entries and drawings no longer in the DocumentManager, whose editors can no
        ''' longer be touched.
        ''' </summary>
        Private Sub RemoveHandler_newlyActivatedDocs()
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(RemoveHandler_newlyActivatedDocs)} START")

            If newlyActivatedDocs.Any() Then
                For Each doc In newlyActivatedDocs
                    If doc Is Nothing OrElse Not Application.DocumentManager.Cast(Of Document)().Contains(doc) Then
                        Continue For
                    End If
                    RemoveHandler doc.Editor.PointMonitor, AddressOf NewlyCreatedEditor_PointMonitor
                Next
            End If
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(RemoveHandler_newlyActivatedDocs)} END")

        End Sub

        ''' <summary>
        ''' Returns the first review in ListPolyReview order that is solved and not yet previewed.
        ''' Example: [A solved+previewed, B solved+previewed, C unsolved, D solved] gives D.
        ''' </summary>
        Public Function GetNextPolyReview() As PolyReview

            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(GetNextPolyReview)} START")
            Dim list As IEnumerable(Of PolyReview) = PreviewDrawingTool.ListPolyReview.Where(Function(p) p.RuleSolve AndAlso p.Previewed = False)

            If list.Count > 0 Then
                Return list.First()
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the last solved review already previewed. In the same example [A, B, C, D] it
        ''' gives B, so Previous walks backward from the latest step.
        ''' </summary>
        Public Function GetPreviousPolyReview() As PolyReview

            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(GetPreviousPolyReview)} START")
            Dim list As IEnumerable(Of PolyReview) = PreviewDrawingTool.ListPolyReview.Where(Function(p) p.RuleSolve AndAlso p.Previewed = True)

            If list.Count > 0 Then
                Return list.Last()
            End If

            Return Nothing
        End Function

        Private Sub Document_DocumentActivated(sender As Object, e As DocumentCollectionEventArgs)
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(Document_DocumentActivated)} START")

            ' The preview drawing is skipped because it already carries editor_PointMonitor.
            If Application.DocumentManager.MdiActiveDocument = acDocInPolyPreview Then
                Return
            End If

            Dim doc As Document = Application.DocumentManager.MdiActiveDocument

            ' Tracking the drawing keeps repeated activations from stacking duplicate handlers on
            ' the same editor.
            If Not newlyActivatedDocs.Contains(doc) Then
                AddHandler doc.Editor.PointMonitor, AddressOf Me.NewlyCreatedEditor_PointMonitor
                newlyActivatedDocs.Add(doc)
            End If

            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(Document_DocumentActivated)} END")

        End Sub

        ''' <summary>
        ''' Cursor movement in another drawing shows the warning message and pulls focus back to the
        ''' preview drawing while the palette is visible.
        ''' </summary>
        Private Sub NewlyCreatedEditor_PointMonitor(ByVal sender As Object, ByVal e As PointMonitorEventArgs)
            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(NewlyCreatedEditor_PointMonitor)} START")
            IsNotTheDocumentInPolyPreview()

            GarbeRen.Logging.LogService._logger.LogInformation($"{NameOf(PreviewDrawingViewModel)}.{NameOf(NewlyCreatedEditor_PointMonitor)} END")
        End Sub
    End Class
End Namespace
