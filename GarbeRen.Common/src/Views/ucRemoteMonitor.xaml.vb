' A WPF user control that lists the dispatch note files in a queue folder, grouped by state, and
' lets the user hold, resume, retry, archive or delete the selected ones. Dependency properties
' hold one collection per state, and the XAML binds to them because the constructor makes the
' control its own DataContext. RefreshAll rebuilds every collection from the DispatchTools
' helpers, reading the folder named by DispatchQueue; it runs on Loaded, on the refresh button and
' at the end of every command, so the grids follow each file move or delete. Each command takes
' the DataGrid as its parameter and acts on that grid's selected DispatchNote rows by moving their
' files between the queue root and its "On Hold" and "Archived" subfolders, or by deleting them.
' The property registration has no change callback, so after DispatchQueue changes the lists stay
' stale until RefreshAll runs again.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Common.Helpers

Namespace Views
    ''' <summary>
    ''' Interaction logic for ucRemoteMonitor.xaml
    ''' </summary>
    Public Class ucRemoteMonitor

#Region " Dependency Properties "

        ''' <summary>
        ''' Root folder of the dispatch queue. It is registered without metadata, so it starts as
        ''' Nothing; the constructor sets it to an empty string, and RefreshAll treats both as
        ''' meaning there is nothing to show.
        ''' </summary>
        Public Shared ReadOnly DispatchQueueProperty As DependencyProperty = _
            DependencyProperty.Register(
            "DispatchQueue",
            GetType(String),
            GetType(ucRemoteMonitor))

        Public Property DispatchQueue As String
            Get
                ' GetValue returns Object, which is converted implicitly to the property type; the
                ' same applies to every getter below.
                Return GetValue(DispatchQueueProperty)
            End Get
            Set(value As String)
                SetValue(DispatchQueueProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The job lists are replaced with new collections, not cleared, so a binding to one of
        ''' these properties picks up the new instance through the dependency property's change
        ''' notification.
        ''' </summary>
        Public Shared ReadOnly PendingJobsProperty As DependencyProperty = _
            DependencyProperty.Register(
            "PendingJobs",
            GetType(ObservableCollection(Of Models.DispatchNote)),
            GetType(ucRemoteMonitor))

        Public Property PendingJobs As ObservableCollection(Of Models.DispatchNote)
            Get
                Return GetValue(PendingJobsProperty)
            End Get
            Set(value As ObservableCollection(Of Models.DispatchNote))
                SetValue(PendingJobsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Neither the constructor nor anything before the first RefreshAll assigns this list, so
        ''' it is Nothing until the control loads.
        ''' </summary>
        Public Shared ReadOnly OnHoldJobsProperty As DependencyProperty = _
            DependencyProperty.Register(
            "OnHoldJobs",
            GetType(ObservableCollection(Of Models.DispatchNote)),
            GetType(ucRemoteMonitor))

        Public Property OnHoldJobs As ObservableCollection(Of Models.DispatchNote)
            Get
                Return GetValue(OnHoldJobsProperty)
            End Get
            Set(value As ObservableCollection(Of Models.DispatchNote))
                SetValue(OnHoldJobsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly InProcessJobsProperty As DependencyProperty = _
            DependencyProperty.Register(
            "InProcessJobs",
            GetType(ObservableCollection(Of Models.DispatchNote)),
            GetType(ucRemoteMonitor))

        Public Property InProcessJobs As ObservableCollection(Of Models.DispatchNote)
            Get
                Return GetValue(InProcessJobsProperty)
            End Get
            Set(value As ObservableCollection(Of Models.DispatchNote))
                SetValue(InProcessJobsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly CompleteJobsProperty As DependencyProperty = _
            DependencyProperty.Register(
            "CompleteJobs",
            GetType(ObservableCollection(Of Models.DispatchNote)),
            GetType(ucRemoteMonitor))

        Public Property CompleteJobs As ObservableCollection(Of Models.DispatchNote)
            Get
                Return GetValue(CompleteJobsProperty)
            End Get
            Set(value As ObservableCollection(Of Models.DispatchNote))
                SetValue(CompleteJobsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly FailedJobsProperty As DependencyProperty = _
            DependencyProperty.Register(
            "FailedJobs",
            GetType(ObservableCollection(Of Models.DispatchNote)),
            GetType(ucRemoteMonitor))

        Public Property FailedJobs As ObservableCollection(Of Models.DispatchNote)
            Get
                Return GetValue(FailedJobsProperty)
            End Get
            Set(value As ObservableCollection(Of Models.DispatchNote))
                SetValue(FailedJobsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds a single DispatchNote rather than a list; the only code that reads or writes it is
        ''' its own accessors.
        ''' </summary>
        Public Shared ReadOnly SelFailedJobProperty As DependencyProperty = _
            DependencyProperty.Register(
            "SelFailedJob",
            GetType(Models.DispatchNote),
            GetType(ucRemoteMonitor))

        Public Property SelFailedJob() As Models.DispatchNote
            Get
                Return GetValue(SelFailedJobProperty)
            End Get
            Set(ByVal Value As Models.DispatchNote)
                SetValue(SelFailedJobProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Like OnHoldJobs, this list is first assigned in RefreshAll.
        ''' </summary>
        Public Shared ReadOnly ArchivedJobsProperty As DependencyProperty = _
            DependencyProperty.Register(
            "ArchivedJobs",
            GetType(ObservableCollection(Of Models.DispatchNote)),
            GetType(ucRemoteMonitor))

        Public Property ArchivedJobs As ObservableCollection(Of Models.DispatchNote)
            Get
                Return GetValue(ArchivedJobsProperty)
            End Get
            Set(value As ObservableCollection(Of Models.DispatchNote))
                SetValue(ArchivedJobsProperty, value)
            End Set
        End Property

#End Region

#Region " Loaded Event "

        ''' <summary>
        ''' This is the first population of the lists, so DispatchQueue must already be set, for
        ''' example through a binding, by the time the control is loaded.
        ''' </summary>
        Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
            RefreshAll()
        End Sub

#End Region

#Region " Refresh "

        Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
            RefreshAll()
        End Sub

        ''' <summary>
        ''' All six lists are emptied before anything is read. On an empty path, a missing folder or
        ''' a failure, the grids then show nothing instead of the previous contents.
        ''' </summary>
        Public Sub RefreshAll()
            'reset
            PendingJobs = New ObservableCollection(Of Models.DispatchNote)
            OnHoldJobs = New ObservableCollection(Of Models.DispatchNote)
            InProcessJobs = New ObservableCollection(Of Models.DispatchNote)
            CompleteJobs = New ObservableCollection(Of Models.DispatchNote)
            FailedJobs = New ObservableCollection(Of Models.DispatchNote)
            ArchivedJobs = New ObservableCollection(Of Models.DispatchNote)
            ' An empty or unset DispatchQueue returns here with all six lists empty and shows no
            ' message.
            If String.IsNullOrEmpty(DispatchQueue) Then Exit Sub
            'repopulate
            Dim di As DirectoryInfo
            ' The DirectoryInfo constructor throws on a malformed path. That failure, and a folder
            ' that does not exist, both end the refresh without any message.
            Try
                di = New DirectoryInfo(DispatchQueue)
                If Not di.Exists Then Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
            ' A single Try guards all six reads. If one helper throws, the lists filled before it
            ' keep their new data and the rest stay empty from the reset. For example, a failure
            ' in GetCompleteJobs leaves Pending, On Hold and In Process filled, while Complete,
            ' Failed and Archived stay empty, and then the warning appears.
            Try
                PendingJobs = New ObservableCollection(Of Models.DispatchNote)(DispatchTools.GetPendingJobs(di))
                OnHoldJobs = New ObservableCollection(Of Models.DispatchNote)(DispatchTools.GetOnHoldJobs(di))
                InProcessJobs = New ObservableCollection(Of Models.DispatchNote)(DispatchTools.GetInProcessJobs(di))
                CompleteJobs = New ObservableCollection(Of Models.DispatchNote)(DispatchTools.GetCompleteJobs(di))
                FailedJobs = New ObservableCollection(Of Models.DispatchNote)(DispatchTools.GetFailedJobs(di))
                ArchivedJobs = New ObservableCollection(Of Models.DispatchNote)(DispatchTools.GetArchivedJobs(di))
            Catch ex As Exception
                MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
        End Sub

#End Region

#Region " View Job Summary Command "

        ''' <summary>
        ''' Each read returns a new RelayCommand. Its handlers are typed to DataGrid, so the XAML
        ''' must pass the grid itself as the CommandParameter; the same holds for every command
        ''' below.
        ''' </summary>
        Public ReadOnly Property ViewJobSummaryCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ViewJobSummaryCommand_Execute, AddressOf ViewJobSummaryCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' True only for exactly one selected row whose job type is Lot. Two selected rows, or one
        ''' row of any other type, gives False.
        ''' </summary>
        Private Function ViewJobSummaryCommand_CanExecute(dg As DataGrid) As Boolean
            If dg IsNot Nothing AndAlso dg.SelectedItems.Count = 1 Then
                ' With exactly one row selected, SelectedItem is that row, and it is treated as a
                ' DispatchNote.
                Dim dn As Models.DispatchNote = dg.SelectedItem
                If dn.JobType = JobType.Lot Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Runs only after CanExecute has confirmed a single Lot row, so dn is not Nothing here.
        ''' </summary>
        Private Sub ViewJobSummaryCommand_Execute(dg As DataGrid)
            Dim dn As Models.DispatchNote = dg.SelectedItem
            Dim frmLotJobSummary As New LotJobSummary(dn)
            ' ShowDialog blocks until the summary window closes, and only then are the lists
            ' reread.
            frmLotJobSummary.ShowDialog()
            RefreshAll()
        End Sub

#End Region

#Region " Place Jobs On Hold Command "

        Public ReadOnly Property PlaceJobsOnHoldCommand As ICommand
            Get
                Return New RelayCommand(AddressOf PlaceJobsOnHoldCommand_Execute, AddressOf PlaceJobsOnHoldCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Any non-empty selection enables the command; the same rule is used for resume, retry,
        ''' archive and delete.
        ''' </summary>
        Private Function PlaceJobsOnHoldCommand_CanExecute(dg As DataGrid) As Boolean
            If dg IsNot Nothing AndAlso dg.SelectedItems.Count > 0 Then Return True
            Return False
        End Function

        Private Sub PlaceJobsOnHoldCommand_Execute(dg As DataGrid)
            Try
                ' The prompt shows how many rows are selected. Answering No skips the moves but
                ' still refreshes at the end.
                If MessageBox.Show("Place (" & dg.SelectedItems.Count & ") selected jobs on hold?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    ' The "On Hold" subfolder of the queue root is created the first time it is
                    ' needed. A file keeps its name, so a queue root Q and a file a.xml give Q\On
                    ' Hold\a.xml.
                    Dim di As New DirectoryInfo(DispatchQueue & "\" & "On Hold")
                    If Not di.Exists Then di.Create()
                    ' The grid's selection does not change while files move, because the bound
                    ' lists are only replaced by RefreshAll after the loop.
                    For Each dn As Models.DispatchNote In dg.SelectedItems
                        Try
                            ' Each move has its own Try, so one failed file, for example because
                            ' its name already exists in the target folder, shows a warning and
                            ' the loop goes on with the rest.
                            dn.DispatchNoteFile.MoveTo(di.FullName & "\" & dn.DispatchNoteFile.Name)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
                        End Try
                    Next
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
            ' The refresh runs whether the user confirmed, declined or hit an error, so the grids
            ' always match the folders afterwards.
            RefreshAll()

        End Sub

#End Region

#Region " Resume Jobs Command "

        Public ReadOnly Property ResumeJobsCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ResumeJobsCommand_Execute, AddressOf ResumeJobsCommand_CanExecute)
            End Get
        End Property

        Private Function ResumeJobsCommand_CanExecute(dg As DataGrid) As Boolean
            If dg IsNot Nothing AndAlso dg.SelectedItems.Count > 0 Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Each selected file goes back to the queue root under the same name, whatever subfolder
        ''' it was in before.
        ''' </summary>
        Private Sub ResumeJobsCommand_Execute(dg As DataGrid)
            Try
                If MessageBox.Show("Resume (" & dg.SelectedItems.Count & ") selected jobs?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    For Each dn As Models.DispatchNote In dg.SelectedItems
                        Try
                            ' The path is built from DispatchQueue plus a backslash, so a
                            ' DispatchQueue that already ends in a backslash gives a doubled
                            ' separator here.
                            dn.DispatchNoteFile.MoveTo(DispatchQueue & "\" & dn.DispatchNoteFile.Name)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
                        End Try
                    Next
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
            RefreshAll()
        End Sub

#End Region

#Region " Retry Jobs Command "

        Public ReadOnly Property RetryJobsCommand As ICommand
            Get
                Return New RelayCommand(AddressOf RetryJobsCommand_Execute, AddressOf RetryJobsCommand_CanExecute)
            End Get
        End Property

        Private Function RetryJobsCommand_CanExecute(dg As DataGrid) As Boolean
            If dg IsNot Nothing AndAlso dg.SelectedItems.Count > 0 Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Retry runs the same moves as Resume, back to the queue root. Only the prompt text
        ''' differs.
        ''' </summary>
        Private Sub RetryJobsCommand_Execute(dg As DataGrid)
            Try
                If MessageBox.Show("Retry (" & dg.SelectedItems.Count & ") selected jobs?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    For Each dn As Models.DispatchNote In dg.SelectedItems
                        Try
                            dn.DispatchNoteFile.MoveTo(DispatchQueue & "\" & dn.DispatchNoteFile.Name)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
                        End Try
                    Next
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
            RefreshAll()
        End Sub

#End Region

#Region " Archive Jobs Command "

        Public ReadOnly Property ArchiveJobsCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ArchiveJobsCommand_Execute, AddressOf ArchiveJobsCommand_CanExecute)
            End Get
        End Property

        Private Function ArchiveJobsCommand_CanExecute(dg As DataGrid) As Boolean
            If dg IsNot Nothing AndAlso dg.SelectedItems.Count > 0 Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Archiving moves files into an "Archived" subfolder of the queue root; RefreshAll then
        ''' reads that folder through GetArchivedJobs.
        ''' </summary>
        Private Sub ArchiveJobsCommand_Execute(dg As DataGrid)
            Try
                If MessageBox.Show("Archive (" & dg.SelectedItems.Count & ") selected Dispatch Note file(s)?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    Dim di As New DirectoryInfo(DispatchQueue & "\" & "Archived")
                    If Not di.Exists Then di.Create()
                    For Each dn As Models.DispatchNote In dg.SelectedItems
                        Try
                            dn.DispatchNoteFile.MoveTo(di.FullName & "\" & dn.DispatchNoteFile.Name)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
                        End Try
                    Next
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
            RefreshAll()
        End Sub

#End Region

#Region " Delete Jobs Command "

        Public ReadOnly Property DeleteJobsCommand As ICommand
            Get
                Return New RelayCommand(AddressOf DeleteJobsCommand_Execute, AddressOf DeleteJobsCommand_CanExecute)
            End Get
        End Property

        Private Function DeleteJobsCommand_CanExecute(dg As DataGrid) As Boolean
            If dg IsNot Nothing AndAlso dg.SelectedItems.Count > 0 Then Return True
            Return False
        End Function

        Private Sub DeleteJobsCommand_Execute(dg As DataGrid)
            Try
                ' Deleting needs two Yes answers in a row; a No at either prompt skips the deletes
                ' and only refreshes.
                If MessageBox.Show("Permanently delete (" & dg.SelectedItems.Count & ") Dispatch Note file(s)?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    If MessageBox.Show("Are you sure? This cannot be undone!", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        For Each dn As Models.DispatchNote In dg.SelectedItems
                            Try
                                ' The file is removed by its full path. File.Delete does not throw
                                ' when the file is already gone, so a stale row fails silently
                                ' rather than with a warning.
                                System.IO.File.Delete(dn.DispatchNoteFile.FullName)
                            Catch ex As Exception
                                MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
                            End Try
                        Next
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
            RefreshAll()
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Sets up the designer content first, then the initial property values that the bindings
        ''' see before the control loads.
        ''' </summary>
        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            DispatchQueue = ""
            ' Four of the six lists start empty here. OnHoldJobs and ArchivedJobs are first
            ' assigned when RefreshAll runs on Loaded.
            PendingJobs = New ObservableCollection(Of Models.DispatchNote)
            InProcessJobs = New ObservableCollection(Of Models.DispatchNote)
            CompleteJobs = New ObservableCollection(Of Models.DispatchNote)
            FailedJobs = New ObservableCollection(Of Models.DispatchNote)

            ' Making the control its own DataContext lets the XAML bind directly to these
            ' properties and commands without naming a source.
            DataContext = Me
        End Sub

#End Region

    End Class
End Namespace
