' Walks the user through tabbed steps to set up a lot job from a chosen garberen.xml. On submit it
' copies the source folder into a new job folder and writes a garberen.job.<JobId>.xml file
' describing outputs, exports, options and project details. Every setting is a dependency property
' on the window, which is its own DataContext, so the XAML binds straight to them. The command
' CanExecute methods validate input, enable tiSubmit and keep related flags consistent.
' SelectionChanged fills the read-only summary when the last tab is shown, and
' SubmitCommand_Execute leaves the written file in the public fiJob field.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Models
Namespace Views
''' <summary>
''' Validation and navigation work directly on the named XAML elements tcNavigation (the step tabs),
''' tiSubmit (whose IsEnabled gates the final tab) and ucSelOpts (the option groups).
''' </summary>
Public Class SolveLot
    Inherits Window


    Public lspecFile As String
    ''' <summary>
    ''' Set to the written job file once SubmitCommand_Execute saves it, and reset to Nothing if
    ''' writing fails. It is never set when the job is cancelled after copy errors.
    ''' </summary>
    Public fiJob As FileInfo
    ''' <summary>
    ''' Replaced with a new GUID string at the start of each submission and embedded both in the job
    ''' file name and in its JobId attribute.
    ''' </summary>
    Public JobId As String = ""

    ''' <summary>
    ''' Holds the message of the first failed check in ReviewCommand_CanExecute, an empty string
    ''' when all pass, or the cloud-model authorization warning.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
        DependencyProperty.Register("ErrorMessage", GetType(String), GetType(SolveLot))
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Fixed by the constructor argument. It changes how the summary shows the email recipient and
    ''' stops SolveOnServerCommand_CanExecute from clearing SolveOnServer.
    ''' </summary>
    Public Shared ReadOnly IsDispatchProperty As DependencyProperty =
        DependencyProperty.Register("IsDispatch", GetType(Boolean), GetType(SolveLot))
    Public Property IsDispatch As Boolean
        Get
            Return GetValue(IsDispatchProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsDispatchProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Full path of the source garberen.xml. Its folder is the source project that gets copied, and
    ''' an empty value blocks the review step.
    ''' </summary>
    Public Shared ReadOnly GarbeRenFileProperty As DependencyProperty =
        DependencyProperty.Register("GarbeRenFile", GetType(String), GetType(SolveLot))
    Public Property GarbeRenFile As String
        Get
            Return GetValue(GarbeRenFileProperty)
        End Get
        Set(value As String)
            SetValue(GarbeRenFileProperty, value)
        End Set
    End Property

    Public Shared ReadOnly JobNameProperty As DependencyProperty =
       DependencyProperty.Register("JobName", GetType(String), GetType(SolveLot))
    Public Property JobName As String
        Get
            Return GetValue(JobNameProperty)
        End Get
        Set(value As String)
            SetValue(JobNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly JobNumberProperty As DependencyProperty =
       DependencyProperty.Register("JobNumber", GetType(String), GetType(SolveLot))
    Public Property JobNumber As String
        Get
            Return GetValue(JobNumberProperty)
        End Get
        Set(value As String)
            SetValue(JobNumberProperty, value)
        End Set
    End Property

    Public Shared ReadOnly JobLocationProperty As DependencyProperty =
       DependencyProperty.Register("JobLocation", GetType(String), GetType(SolveLot))
    Public Property JobLocation As String
        Get
            Return GetValue(JobLocationProperty)
        End Get
        Set(value As String)
            SetValue(JobLocationProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' While False, OutputLocation holds the "*Job Folder*" placeholder for display. At submission
    ''' that placeholder is replaced by the real job folder path.
    ''' </summary>
    Public Shared ReadOnly CustomOutputLocationProperty As DependencyProperty =
        DependencyProperty.Register("CustomOutputLocation", GetType(Boolean), GetType(SolveLot))
    Public Property CustomOutputLocation As Boolean
        Get
            Return GetValue(CustomOutputLocationProperty)
        End Get
        Set(value As Boolean)
            SetValue(CustomOutputLocationProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OutputLocationProperty As DependencyProperty =
        DependencyProperty.Register("OutputLocation", GetType(String), GetType(SolveLot))
    Public Property OutputLocation As String
        Get
            Return GetValue(OutputLocationProperty)
        End Get
        Set(value As String)
            SetValue(OutputLocationProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' While False, OutputName holds the "*Job Name*" placeholder. At submission it is replaced by
    ''' the final JobName, including any (n) suffix.
    ''' </summary>
    Public Shared ReadOnly CustomOutputNameProperty As DependencyProperty =
        DependencyProperty.Register("CustomOutputName", GetType(Boolean), GetType(SolveLot))
    Public Property CustomOutputName As Boolean
        Get
            Return GetValue(CustomOutputNameProperty)
        End Get
        Set(value As Boolean)
            SetValue(CustomOutputNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OutputNameProperty As DependencyProperty =
        DependencyProperty.Register("OutputName", GetType(String), GetType(SolveLot))
    Public Property OutputName As String
        Get
            Return GetValue(OutputNameProperty)
        End Get
        Set(value As String)
            SetValue(OutputNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OutputDWFProperty As DependencyProperty =
        DependencyProperty.Register("OutputDWF", GetType(Boolean), GetType(SolveLot))
    Public Property OutputDWF As Boolean
        Get
            Return GetValue(OutputDWFProperty)
        End Get
        Set(value As Boolean)
            SetValue(OutputDWFProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OutputDWFxProperty As DependencyProperty =
        DependencyProperty.Register("OutputDWFx", GetType(Boolean), GetType(SolveLot))
    Public Property OutputDWFx As Boolean
        Get
            Return GetValue(OutputDWFxProperty)
        End Get
        Set(value As Boolean)
            SetValue(OutputDWFxProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OutputPDFProperty As DependencyProperty =
        DependencyProperty.Register("OutputPDF", GetType(Boolean), GetType(SolveLot))
    Public Property OutputPDF As Boolean
        Get
            Return GetValue(OutputPDFProperty)
        End Get
        Set(value As Boolean)
            SetValue(OutputPDFProperty, value)
        End Set
    End Property
    '############################################################################################################
    '#   REVIT export files
    '############################################################################################################

    Public Shared NotifyEmailAddressProperty As DependencyProperty =
        DependencyProperty.Register("NotifyEmailAddress", GetType(String), GetType(SolveLot))
    Public Property NotifyEmailAddress As String
        Get
            Return GetValue(NotifyEmailAddressProperty)
        End Get
        Set(value As String)
            SetValue(NotifyEmailAddressProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Replaced by a new collection on each reload of the source file. It holds only files that
    ''' yielded at least one details category; when IsRevitProject is False, only its first entry is
    ''' written to the job file.
    ''' </summary>
    Public Shared ReadOnly ProjectDetailsFilesProperty As DependencyProperty =
     DependencyProperty.Register("ProjectDetailsFiles", GetType(ObservableCollection(Of ProjectDetailsFile)), GetType(SolveLot))
    Public Property ProjectDetailsFiles As ObservableCollection(Of ProjectDetailsFile)
        Get
            Return GetValue(ProjectDetailsFilesProperty)
        End Get
        Set(value As ObservableCollection(Of ProjectDetailsFile))
            SetValue(ProjectDetailsFilesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsRevitProjectProperty As DependencyProperty =
        DependencyProperty.Register("IsRevitProject", GetType(Boolean), GetType(SolveLot))
    Public Property IsRevitProject As Boolean
        Get
            Return GetValue(IsRevitProjectProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsRevitProjectProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExportFBXProperty As DependencyProperty =
        DependencyProperty.Register("ExportFBX", GetType(Boolean), GetType(SolveLot))
    Public Property ExportFBX As Boolean
        Get
            Return GetValue(ExportFBXProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExportFBXProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExportIFCProperty As DependencyProperty =
        DependencyProperty.Register("ExportIFC", GetType(Boolean), GetType(SolveLot))
    Public Property ExportIFC As Boolean
        Get
            Return GetValue(ExportIFCProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExportIFCProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExportXrayProperty As DependencyProperty =
        DependencyProperty.Register("ExportXray", GetType(Boolean), GetType(SolveLot))
    Public Property ExportXray As Boolean
        Get
            Return GetValue(ExportXrayProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExportXrayProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Written to the job file as the MirrorPlan attribute and shown as Yes or No in the summary.
    ''' </summary>
    Public Shared ReadOnly MirrorProperty As DependencyProperty =
        DependencyProperty.Register("Mirror", GetType(Boolean), GetType(SolveLot))
    Public Property Mirror As Boolean
        Get
            Return GetValue(MirrorProperty)
        End Get
        Set(value As Boolean)
            SetValue(MirrorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CollectDetailsProperty As DependencyProperty =
       DependencyProperty.Register("CollectDetails", GetType(Boolean), GetType(SolveLot))
    Public Property CollectDetails As Boolean
        Get
            Return GetValue(CollectDetailsProperty)
        End Get
        Set(value As Boolean)
            SetValue(CollectDetailsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Cleared by SolveOnServerCommand_CanExecute when the queue folder is unusable outside
    ''' dispatch mode. Both priority check commands are enabled only while it is True.
    ''' </summary>
    Public Shared ReadOnly SolveOnServerProperty As DependencyProperty =
        DependencyProperty.Register("SolveOnServer", GetType(Boolean), GetType(SolveLot))
    Public Property SolveOnServer As Boolean
        Get
            Return GetValue(SolveOnServerProperty)
        End Get
        Set(value As Boolean)
            SetValue(SolveOnServerProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Folder path whose existence is tested by several CanExecute methods. A missing or invalid
    ''' path disables server solving and the priority choices, and skips the cloud-model
    ''' authorization check.
    ''' </summary>
    Public Shared ReadOnly DispatchQueueProperty As DependencyProperty =
        DependencyProperty.Register("DispatchQueue", GetType(String), GetType(SolveLot))
    Public Property DispatchQueue() As String
        Get
            Return DirectCast(GetValue(DispatchQueueProperty), String)
        End Get

        Set(ByVal value As String)
            SetValue(DispatchQueueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the same ucSelOpts instance, assigned in the constructor, so the summary and bindings
    ''' can reach its OptGroups through a property.
    ''' </summary>
    Public Shared ReadOnly SelOptsControlProperty As DependencyProperty =
    DependencyProperty.Register("SelOptsControl", GetType(ucSelectOptions), GetType(SolveLot))
    Public Property SelOptsControl() As ucSelectOptions
        Get
            Return DirectCast(GetValue(SelOptsControlProperty), ucSelectOptions)
        End Get

        Set(ByVal value As ucSelectOptions)
            SetValue(SelOptsControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A filtered copy of ProjectDetailsFiles for the review tab, rebuilt each time the last tab is
    ''' shown.
    ''' </summary>
    Public Shared ReadOnly ProjectDetailsSummaryProperty As DependencyProperty =
    DependencyProperty.Register("ProjectDetailsSummary", GetType(ObservableCollection(Of ProjectDetailsFile)), GetType(SolveLot))
    Public Property ProjectDetailsSummary As ObservableCollection(Of ProjectDetailsFile)
        Get
            Return GetValue(ProjectDetailsSummaryProperty)
        End Get
        Set(value As ObservableCollection(Of ProjectDetailsFile))
            SetValue(ProjectDetailsSummaryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Options whose IsSelected is True, gathered when the last tab is shown. It is used only for
    ''' display; the job file takes its options from GetSelOpts.
    ''' </summary>
    Public Shared ReadOnly SelectedOptionsProperty As DependencyProperty =
    DependencyProperty.Register("SelectedOptions", GetType(ObservableCollection(Of OptSel)), GetType(SolveLot))
    Public Property SelectedOptions() As ObservableCollection(Of OptSel)
        Get
            Return DirectCast(GetValue(SelectedOptionsProperty), ObservableCollection(Of OptSel))
        End Get

        Set(ByVal value As ObservableCollection(Of OptSel))
            SetValue(SelectedOptionsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Kept in step with PriorityHigh and PriorityLow by the check commands: High or Low while that
    ''' box is set, Normal otherwise.
    ''' </summary>
    Public Shared JobPriorityProperty As DependencyProperty =
       DependencyProperty.Register("JobPriority", GetType(JobPriority), GetType(SolveLot))
    Public Property JobPriority() As JobPriority
        Get
            Return CType(GetValue(JobPriorityProperty), JobPriority)
        End Get

        Set(ByVal value As JobPriority)
            SetValue(JobPriorityProperty, value)
        End Set
    End Property
    Public Shared PriorityHighProperty As DependencyProperty =
       DependencyProperty.Register("PriorityHigh", GetType(Boolean), GetType(SolveLot))
    Public Property PriorityHigh() As Boolean
        Get
            Return CType(GetValue(PriorityHighProperty), Boolean)
        End Get

        Set(ByVal value As Boolean)
            SetValue(PriorityHighProperty, value)
        End Set
    End Property
    Public Shared PriorityLowProperty As DependencyProperty =
       DependencyProperty.Register("PriorityLow", GetType(Boolean), GetType(SolveLot))
    Public Property PriorityLow() As Boolean
        Get
            Return CType(GetValue(PriorityLowProperty), Boolean)
        End Get

        Set(ByVal value As Boolean)
            SetValue(PriorityLowProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CloudModelProperty As DependencyProperty =
        DependencyProperty.Register("CloudModel", GetType(Boolean), GetType(SolveLot))
    Public Property CloudModel As Boolean
        Get
            Return GetValue(CloudModelProperty)
        End Get
        Set(value As Boolean)
            SetValue(CloudModelProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Recomputed by SolveOnServerCommand_CanExecute for lots where IsRevitProject is True, and
    ''' forced to True whenever IsAuthorized is assigned True.
    ''' </summary>
    Public Shared ReadOnly IsCloudModelExportAvailableProperty As DependencyProperty =
        DependencyProperty.Register("IsCloudModelExportAvailable", GetType(Boolean), GetType(SolveLot))
    Public Property IsCloudModelExportAvailable As Boolean
        Get
            Return GetValue(IsCloudModelExportAvailableProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsCloudModelExportAvailableProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IsAuthorizedProperty As DependencyProperty =
       DependencyProperty.Register("IsAuthorized", GetType(Boolean), GetType(SolveLot))
    Public Property IsAuthorized As Boolean
        Get
            Return GetValue(IsAuthorizedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsAuthorizedProperty, value)
            ' Only assignments through this property run this line; a value pushed by data binding
            ' or SetValue skips it. Assigning False leaves IsCloudModelExportAvailable unchanged.
            If value Then Me.IsCloudModelExportAvailable = True
        End Set
    End Property

    ''' <summary>
    ''' Cancelling the dialog leaves the current file, options and details untouched. Any accepted
    ''' pick triggers a full reload.
    ''' </summary>
    Private Sub GarbeRenFile_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New Forms.OpenFileDialog
        ' The filter admits only files named exactly garberen.xml.
        ofd.Filter = "garberen.xml files (garberen.xml)|garberen.xml"

        If ofd.ShowDialog() = Forms.DialogResult.OK Then
            GarbeRenFile = ofd.FileName
            ucSelOpts.lspecFile = GarbeRenFile
            ReloadGarbeRenFile()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds everything derived from GarbeRenFile: the option tree in ucSelOpts and
    ''' ProjectDetailsFiles. ProjectDetailsFiles is replaced rather than cleared, so bindings
    ''' receive a new collection. Its source depends on IsRevitProject: the project-file list in the
    ''' XML, or an .apj file beside it.
    ''' </summary>
    Sub ReloadGarbeRenFile()
        ' The options control is reset, and its Loaded handler is invoked directly with null
        ' sender and arguments, after lspecFile points at the new file.
        ucSelOpts.InitialLoadComplete = False
        ucSelOpts.lspecFile = GarbeRenFile
        ucSelOpts.UserControl_Loaded(Nothing, Nothing)
        Me.ProjectDetailsFiles = New ObservableCollection(Of ProjectDetailsFile)
        If IsRevitProject Then

            ' Builds one ProjectDetailsFile per project file listed in the source XML. Files with
            ' no details categories are left out, so the collection can be shorter than the list.
            For Each rvtFile As RevitProjectFile In GarbeRenXml.GetRevitProjectFiles(GarbeRenFile)
                Dim pdf As New ProjectDetailsFile
                pdf.FileName = rvtFile.FileName
                pdf.ProjectDetails = New ObservableCollection(Of ProjectDetailsCategory)(GarbeRenXml.GetProjectDetails(GarbeRenFile, rvtFile.FileName))
                If pdf.ProjectDetails.Count > 0 Then
                    Me.ProjectDetailsFiles.Add(pdf)
                End If
            Next
        Else
            ' Non-Revit lots read details from the first *.apj file in the garberen folder.
            ' Directory.GetFiles does not guarantee an order, so when there are several .apj files
            ' the one used is not fixed. When there are none, the index throws and FiApj stays
            ' Nothing.
            Dim FiGarbeRen As New FileInfo(GarbeRenFile)
            Dim FiApj As FileInfo = Nothing

            Try
                FiApj = FiGarbeRen.Directory.GetFiles("*.apj")(0)
            Catch ex As Exception

            End Try
            If FiApj IsNot Nothing Then
                Dim pdf As New ProjectDetailsFile
                pdf.FileName = FiApj.Name
                ' The .apj file is read as XML with a Project root. Each Details element becomes a
                ' category, sorted by its Name attribute, and each child becomes an entry from its
                ' Name and Value attributes in document order. For example, Details named Site and
                ' Building give Building first. A missing root or attribute throws here, outside
                ' the Try.
                Dim xDoc = XDocument.Load(FiApj.FullName)
                For Each details As XElement In xDoc.Element("Project").Elements("Details").OrderBy(Function(xelem) xelem.Attribute("Name").Value)
                    Dim pdc As New ProjectDetailsCategory(details.Attribute("Name").Value)
                    For Each detail As XElement In details.Elements()
                        pdc.Entries.Add(New ProjectDetailsEntry(detail.Attribute("Name").Value, detail.Attribute("Value").Value))
                    Next
                    pdf.ProjectDetails.Add(pdc)
                Next
                If pdf.ProjectDetails.Count > 0 Then
                    Me.ProjectDetailsFiles.Add(pdf)
                End If
            End If

        End If
        ' Selects the first details tab whenever at least one file was loaded; with none, the tab
        ' control keeps its current index.
        If ProjectDetailsFiles.Count > 0 Then
            tcProjectDetails.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Seeds the folder picker with the current JobLocation and applies the same containment rule
    ''' as ReviewCommand_CanExecute, reporting a rejection right away. Picking the source folder
    ''' itself is rejected too, because the appended separator makes both strings equal. Before any
    ''' source file is chosen, every folder is accepted.
    ''' </summary>
    Private Sub JobLocation_Click(sender As Object, e As RoutedEventArgs)
        Dim fld As New System.Windows.Forms.FolderBrowserDialog
        fld.SelectedPath = JobLocation
        If fld.ShowDialog() = Forms.DialogResult.OK Then

            If Not String.IsNullOrEmpty(GarbeRenFile) Then
                Dim fiGarbeRen As New System.IO.FileInfo(GarbeRenFile)
                Dim diBase As System.IO.DirectoryInfo = fiGarbeRen.Directory
                ' The trailing separator keeps sibling names apart. With source folder
                ' C:\Lots\Lot1, the search string is c:\lots\lot1\, so a pick of C:\Lots\Lot10
                ' gives c:\lots\lot10\, which does not contain it, and is accepted.
                If (fld.SelectedPath.TrimEnd("\"c) & "\").ToLower.Contains(diBase.FullName.TrimEnd("\"c).ToLower & "\") Then
                    MessageBox.Show("Job folder cannot be inside Source Project folder.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else
                    JobLocation = fld.SelectedPath
                End If
            Else
                JobLocation = fld.SelectedPath
            End If

        End If
    End Sub

    ''' <summary>
    ''' Nothing is checked here. ReviewCommand_CanExecute later requires the folder to exist while
    ''' CustomOutputLocation is set.
    ''' </summary>
    Private Sub OutputLocation_Click(sender As Object, e As RoutedEventArgs)
        Dim fld As New System.Windows.Forms.FolderBrowserDialog
        fld.SelectedPath = OutputLocation
        If fld.ShowDialog() = Forms.DialogResult.OK Then
            OutputLocation = fld.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' The window keeps no mirror handling of its own; the click, with its sender and arguments,
    ''' goes to the options control.
    ''' </summary>
    Private Sub Mirror_Click(sender As Object, e As RoutedEventArgs)
        ucSelOpts.Mirror_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Fills the summary only when the last tab is selected and tiSubmit is enabled, so the review
    ''' reflects the settings at the moment it is shown. Changes to earlier tabs do nothing here.
    ''' GarbeRenFile must be set, which the checks that enable tiSubmit require.
    ''' </summary>
    Private Sub tcNavigation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If tiSubmit.IsEnabled AndAlso tcNavigation.SelectedIndex = tcNavigation.Items.Count - 1 Then
            tbJobName.Text = JobName
            tbJobNumber.Text = JobNumber
            Dim fiBaseInfo As New System.IO.FileInfo(GarbeRenFile)
            tbSourceFolder.Text = fiBaseInfo.DirectoryName
            ' Shows the job name as typed. SubmitCommand_Execute may trim it or append a (n)
            ' suffix, so the folder actually created can differ.
            tbJobFolder.Text = JobLocation & "\" & JobName
            Dim OutputFormat As String = ""
            ' Formats are joined in a fixed order with comma separators. For example, DWF and PDF
            ' checked without DWFx gives "DWF, PDF".
            If OutputDWF Then OutputFormat &= "DWF"
            If OutputDWFx Then
                If String.IsNullOrEmpty(OutputFormat) Then
                    OutputFormat &= "DWFx"
                Else
                    OutputFormat &= ", DWFx"
                End If
            End If
            If OutputPDF Then
                If String.IsNullOrEmpty(OutputFormat) Then
                    OutputFormat &= "PDF"
                Else
                    OutputFormat &= ", PDF"
                End If
            End If
            ' With no output format checked, folder and name are also shown as None, whatever the
            ' custom output settings hold.
            If String.IsNullOrEmpty(OutputFormat) Then
                tbOutputFormat.Text = "None"
                tbOutputFolder.Text = "None"
                tbOutputName.Text = "None"
            Else
                tbOutputFormat.Text = OutputFormat
                If CustomOutputLocation Then
                    tbOutputFolder.Text = OutputLocation
                Else
                    ' Matches the default applied at submission, where a non-custom OutputLocation
                    ' becomes the job folder.
                    tbOutputFolder.Text = JobLocation & "\" & JobName
                End If
                If CustomOutputName Then
                    tbOutputName.Text = OutputName
                Else
                    tbOutputName.Text = JobName
                End If
            End If
            Dim ExportFiles As String = ""
            ' Same joining as the formats, with ExportXray labelled Connect. For example,
            ' ExportIFC and CloudModel alone give "IFC, Cloud Model". When IsRevitProject is False
            ' these flags still show here, although submission clears FBX, Xray and CloudModel
            ' before writing.
            If ExportFBX Then ExportFiles &= "FBX"
            If ExportIFC Then
                If String.IsNullOrEmpty(ExportFiles) Then
                    ExportFiles &= "IFC"
                Else
                    ExportFiles &= ", IFC"
                End If
            End If
            If ExportXray Then
                If String.IsNullOrEmpty(ExportFiles) Then
                    ExportFiles &= "Connect"
                Else
                    ExportFiles &= ", Connect"
                End If
            End If
            If CloudModel Then
                If String.IsNullOrEmpty(ExportFiles) Then
                    ExportFiles &= "Cloud Model"
                Else
                    ExportFiles &= ", Cloud Model"
                End If
            End If

            If String.IsNullOrEmpty(ExportFiles) Then
                tbExportFiles.Text = "None"
            Else
                tbExportFiles.Text = ExportFiles
            End If

            If Mirror Then
                tbMirrorProject.Text = "Yes"
            Else
                tbMirrorProject.Text = "No"
            End If
            If PriorityHigh Then
                tbJobPriorityHigh.Text = "Yes"
            Else
                tbJobPriorityHigh.Text = "No"
            End If
            If CollectDetails Then
                tbCollectDetails.Text = "Yes"
            Else
                tbCollectDetails.Text = "No"
            End If
            ' In dispatch mode the recipient is shown as entered and tbSolveOnRemoteServer is not
            ' touched. Otherwise a recipient is shown only while SolveOnServer is set.
            If Me.IsDispatch Then
                If String.IsNullOrEmpty(NotifyEmailAddress) Then
                    tbEmailRecipient.Text = "None"
                Else
                    tbEmailRecipient.Text = NotifyEmailAddress
                End If
            Else
                If SolveOnServer Then
                    If String.IsNullOrEmpty(NotifyEmailAddress) Then
                        tbEmailRecipient.Text = "None"
                    Else
                        tbEmailRecipient.Text = NotifyEmailAddress
                    End If
                    tbSolveOnRemoteServer.Text = "Yes"
                Else
                    tbEmailRecipient.Text = "None"
                    tbSolveOnRemoteServer.Text = "No"
                End If
            End If

            ' Creates new category objects that hold only entries with non-empty values, then
            ' drops emptied categories and emptied files. For example, a category with A="1" and
            ' B="" keeps only A. ProjectDetailsFiles itself is not modified, though the kept entry
            ' objects are shared with it.
            ProjectDetailsSummary = New ObservableCollection(Of ProjectDetailsFile)
            For Each pdf As ProjectDetailsFile In ProjectDetailsFiles
                Dim pdcList As New List(Of ProjectDetailsCategory)
                For Each pdc As ProjectDetailsCategory In pdf.ProjectDetails
                    Dim pdeList As New List(Of ProjectDetailsEntry)
                    For Each pde As ProjectDetailsEntry In pdc.Entries
                        If Not String.IsNullOrEmpty(pde.Value) Then
                            pdeList.Add(pde)
                        End If
                    Next
                    If pdeList.Count > 0 Then
                        Dim newPdc As New ProjectDetailsCategory(pdc.Name)
                        newPdc.Entries = New ObservableCollection(Of ProjectDetailsEntry)(pdeList)
                        pdcList.Add(newPdc)
                    End If
                Next
                If pdcList.Count > 0 Then
                    ProjectDetailsSummary.Add(New ProjectDetailsFile(pdf.FileName, pdcList))
                End If
            Next

            ' Walks SelOptsControl.OptGroups, which is ucSelOpts, and keeps the options with
            ' IsSelected set, in group order.
            SelectedOptions = New ObservableCollection(Of OptSel)
            For Each og As OptGroup In SelOptsControl.OptGroups
                For Each os As OptSel In og.OptSels
                    If os.IsSelected Then
                        SelectedOptions.Add(os)
                    End If
                Next
            Next


        End If

    End Sub

    ''' <summary>
    ''' Runs after the bound check box has flipped CustomOutputLocation, so the branch sees the new
    ''' value. Unchecking restores the placeholder; checking seeds a default path to edit. For
    ''' example, JobLocation D:\Jobs with JobName Lot1 gives D:\Jobs\Lot1.
    ''' </summary>
    Private Sub CustomOutputLocation_Click(sender As Object, e As RoutedEventArgs)
        If CustomOutputLocation = False Then
            OutputLocation = "*Job Folder*"
        Else
            OutputLocation = JobLocation & "\" & JobName
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as CustomOutputLocation_Click: unchecking restores "*Job Name*", and checking
    ''' seeds the current JobName.
    ''' </summary>
    Private Sub CustomOutputName_Click(sender As Object, e As RoutedEventArgs)
        If CustomOutputName = False Then
            OutputName = "*Job Name*"
        Else
            OutputName = JobName
        End If
    End Sub


#Region "Next/Previous Commands"
    ''' <summary>
    ''' Each read of the property creates a new RelayCommand bound to the two methods below.
    ''' </summary>
    Public ReadOnly Property SubmitCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SubmitCommand_Execute,
                                    AddressOf SubmitCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Submission is offered only on the last tab; with four tabs, that is index 3.
    ''' </summary>
    Private Function SubmitCommand_CanExecute(obj As Object) As Boolean
        If tcNavigation.SelectedIndex + 1 = tcNavigation.Items.Count Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The job name is settled first, then the source folder is copied, and the job file is written
    ''' into the new folder only after a copy with no errors. The window closes at the end whatever
    ''' the outcome, except when listing the job location fails, which returns with the window still
    ''' open.
    ''' </summary>
    Private Sub SubmitCommand_Execute(obj As Object)

        JobId = Guid.NewGuid.ToString

        ' The wait cursor covers the name check, the copy and the job file write, and is released
        ' at End Using before Close.
        Using New WaitCursor
            Dim fiBase As New FileInfo(GarbeRenFile)
            Dim diBase As DirectoryInfo = fiBase.Directory
            Dim diCustomer As New DirectoryInfo(JobLocation)

            ' An empty name falls back to the source folder's name. The trimmed result is what the
            ' folder copy and the job file both use.
            If String.IsNullOrEmpty(JobName) Then
                JobName = diBase.Name
            End If
            JobName = Trim(JobName)
            Try
                'Check that job dir doesn't exist, if it does, add sequence number 
                Dim diExisting = From di In diCustomer.GetDirectories()
                            Where String.Equals(di.Name, JobName, StringComparison.OrdinalIgnoreCase)
                ' Existing folders are matched case-insensitively, and a clash is resolved by
                ' appending the first free number from (2) up. For example, with Lot1 and lot1(2)
                ' present the job becomes Lot1(3). The directory list is read again on each pass.
                If diExisting.Count > 0 Then
                    Dim Seq As Integer = 2
                    Dim LoopDone As Boolean = False

                    Do
                        Dim diExisting2 = From di In diCustomer.GetDirectories()
                                    Where String.Equals(di.Name, JobName & "(" & Seq & ")", StringComparison.OrdinalIgnoreCase)
                        If diExisting2.Count < 1 Then
                            JobName &= "(" & Seq & ")"
                            LoopDone = True
                        Else
                            Seq += 1
                        End If
                    Loop Until LoopDone = True
                End If


            Catch ex As Exception
                ' Listing the job location can fail, for instance if the folder has been removed
                ' since validation. The submission then stops with nothing copied.
                MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try

            Dim redo As Boolean = True
            ' The loop exists only to retry the copy. A failed copy whose dialog returns True
            ' deletes the partial folder and copies again; every other path sets redo to False.
            While redo

                'Copy lot to its job folder
                Dim Errors As New List(Of FailureMessage)
                Dim ExcludeOpts As List(Of OptSel) = Nothing
                ' When IsRevitProject is False, the copy receives an exclusion list: a fixed
                ' ALWAYS entry plus each group's GetSelOpts(False) result. Otherwise Nothing is
                ' passed.
                If Not IsRevitProject Then
                    ExcludeOpts = New List(Of OptSel)
                    ExcludeOpts.Add(New OptSel("ALWAYS", "", False))
                    For Each OptGroup As OptGroup In Me.ucSelOpts.OptGroups
                        ExcludeOpts.AddRange(OptGroup.GetSelOpts(False))
                    Next
                End If
                ' Errors is passed in and its count is checked afterwards. The excluded folder and
                ' file lists are read from the source garberen.xml.
                Tools.CopyJobFolder(diBase.FullName, diCustomer.FullName & "\" & JobName, GarbeRenXml.GetLotExcludeFolders(GarbeRenFile), Errors, GarbeRenXml.GetLotExcludeFilesAndFolders(GarbeRenFile), GarbeRenFile, IsRevitProject, ExcludeOpts)
                Dim deletejob As Boolean = True
                If Errors.Count > 0 Then
                    'Delete project folder, then retry or cancel
                    Dim CopyJobFolderErrors As New CopyJobFolderErrors(diBase, diCustomer, Errors)

                    ' The errors dialog chooses between retry (True) and cancel. The partly copied
                    ' job folder is deleted in both cases before the choice is acted on.
                    deletejob = CopyJobFolderErrors.ShowDialog()
                    Try
                        If Directory.Exists(diCustomer.FullName & "\" & JobName) Then
                            Directory.Delete(diCustomer.FullName & "\" & JobName, True)
                        End If
                    Catch ex As Exception
                        ' If the folder cannot be deleted, the job ends with DialogResult False.
                        ' The cancel message below still follows when cancel was chosen.
                        MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                        Me.DialogResult = False
                        redo = False
                    End Try

                    If Not deletejob Then
                        MessageBox.Show("Job folder has been deleted and job canceled.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                        Me.DialogResult = False
                        redo = False
                    End If
                Else

                    ' DialogResult is set to True only after the job file is written; if the write
                    ' below fails, a message is shown and fiJob is cleared. Setting DialogResult
                    ' requires the window to have been opened with ShowDialog.

                    'Write job file
                    Try
                        ' When IsRevitProject is False these three exports are cleared, and the
                        ' export attributes are not written below.
                        If Not IsRevitProject Then
                            ExportFBX = False
                            ExportXray = False
                            CloudModel = False
                        End If
                        Dim diJob As New DirectoryInfo(diCustomer.FullName & "\" & JobName)
                        ' The copied folder can carry job files from the source project. Removing
                        ' every garberen.job.* file leaves exactly one job file, named with this
                        ' submission's JobId.
                        For Each fiJobOld As FileInfo In diJob.GetFiles("garberen.job.*")
                            fiJobOld.Delete()
                        Next
                        ' The name embeds JobId, giving garberen.job.<guid>.xml, so each
                        ' submission writes a distinct file.
                        fiJob = New FileInfo(diJob.FullName & "\garberen.job." & JobId & ".xml")
                        If fiJob.Exists Then
                            fiJob.Delete()
                        End If
                        ' The placeholders are replaced here, so the job file holds a real folder
                        ' path and name whenever the custom options are off.
                        If Not Me.CustomOutputLocation Then
                            OutputLocation = diJob.FullName
                        End If
                        If Not Me.CustomOutputName Then
                            OutputName = JobName
                        End If
                        Dim xdoc As New XDocument
                        xdoc = New XDocument(
                            New XDeclaration("1.0", Nothing, Nothing))

                        ' Root attributes are, in order: identity fields, JobType Lot, the four
                        ' export flags (only when IsRevitProject is True), then MirrorPlan and
                        ' CollectDetails. XAttribute writes the Boolean values as true or false.
                        Dim xJob As XElement = New XElement("GarbeRenJob")
                        xJob.Add(New XAttribute("JobId", JobId))
                        xJob.Add(New XAttribute("JobName", Me.JobName))
                        xJob.Add(New XAttribute("JobNumber", Me.JobNumber))
                        xJob.Add(New XAttribute("JobType", JobType.Lot.ToString))
                        If IsRevitProject Then
                            xJob.Add(New XAttribute("ExportFBX", Me.ExportFBX))
                        End If
                        If IsRevitProject Then
                            xJob.Add(New XAttribute("ExportIFC", Me.ExportIFC))
                        End If
                        If IsRevitProject Then
                            xJob.Add(New XAttribute("ExportXray", Me.ExportXray))
                        End If
                        If IsRevitProject Then
                            xJob.Add(New XAttribute("CloudModel", Me.CloudModel))
                        End If
                        xJob.Add(New XAttribute("MirrorPlan", Me.Mirror))
                        xJob.Add(New XAttribute("CollectDetails", Me.CollectDetails))

                        ' Output holds Name, Location and one true/false element for each of the
                        ' three formats.
                        Dim xOutput As New XElement("Output")
                        xOutput.Add(New XElement("Name", Me.OutputName))
                        xOutput.Add(New XElement("Location", Me.OutputLocation))
                        xOutput.Add(New XElement("DWF", Me.OutputDWF))
                        xOutput.Add(New XElement("DWFx", Me.OutputDWFx))
                        xOutput.Add(New XElement("PDF", Me.OutputPDF))
                        xJob.Add(xOutput)

                        ' Each option from GetSelOpts(False) contributes its Code as one Option
                        ' element, in OptGroups order.
                        Dim xOptions As New XElement("Options")
                        For Each og As OptGroup In Me.ucSelOpts.OptGroups
                            For Each os In og.GetSelOpts(False)

                                xOptions.Add(New XElement("Option", os.Code))
                            Next
                        Next
                        xJob.Add(xOptions)

                        ' When IsRevitProject is True, Detail elements sit under one ProjectFile
                        ' element per file. Otherwise they sit directly under ProjectDetails and
                        ' come from the first file only. Entries with empty values are kept here,
                        ' unlike in the summary.
                        Dim xPdf As New XElement("ProjectDetails")
                        If IsRevitProject Then
                            For Each pdf As ProjectDetailsFile In Me.ProjectDetailsFiles
                                Dim xPdf1 As New XElement("ProjectFile")
                                xPdf1.Add(New XAttribute("FileName", pdf.FileName))
                                For Each pdc As ProjectDetailsCategory In pdf.ProjectDetails

                                    For Each pde As ProjectDetailsEntry In pdc.Entries
                                        Dim xPdf2 As New XElement("Detail")
                                        xPdf2.Add(New XAttribute("Category", pdc.Name))
                                        xPdf2.Add(New XAttribute("Name", pde.Name))
                                        Try
                                            ' A Nothing value makes the XAttribute constructor
                                            ' throw. The exception is swallowed, so that Detail is
                                            ' written without a Value attribute.
                                            xPdf2.Add(New XAttribute("Value", pde.Value))
                                        Catch ex As Exception

                                        End Try

                                        xPdf1.Add(xPdf2)
                                    Next
                                Next

                                xPdf.Add(xPdf1)
                            Next
                        Else
                            If Me.ProjectDetailsFiles.Count > 0 Then
                                Dim pdf As ProjectDetailsFile = ProjectDetailsFiles(0)
                                For Each pdc As ProjectDetailsCategory In pdf.ProjectDetails

                                    For Each pde As ProjectDetailsEntry In pdc.Entries
                                        Dim xPdf2 As New XElement("Detail")
                                        xPdf2.Add(New XAttribute("Category", pdc.Name))
                                        xPdf2.Add(New XAttribute("Name", pde.Name))
                                        Try
                                            xPdf2.Add(New XAttribute("Value", pde.Value))
                                        Catch ex As Exception

                                        End Try

                                        xPdf.Add(xPdf2)
                                    Next
                                Next
                            End If
                        End If
                        xJob.Add(xPdf)
                        xdoc.Add(xJob)
                        ' Save replaces any file at that path. DialogResult becomes True only
                        ' after Save returns.
                        xdoc.Save(fiJob.FullName)
                        Me.DialogResult = True

                    Catch ex As Exception
                        ' Any failure in the write block, including deleting old job files, clears
                        ' fiJob and leaves DialogResult without a True value.
                        fiJob = Nothing
                        MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                    redo = False

                End If
            End While

        End Using

        ' Reached after success, cancel or a failed write; only the early return on a name-check
        ' error skips it.
        Me.Close()
    End Sub
#End Region

#Region "SolveOnServer Command"
    ''' <summary>
    ''' Its CanExecute both reports whether the queue folder is usable and recomputes
    ''' IsCloudModelExportAvailable.
    ''' </summary>
    Public ReadOnly Property SolveOnServerCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SolveOnServerCommand_Execute,
                                    AddressOf SolveOnServerCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when DispatchQueue names an existing folder. For lots where IsRevitProject
    ''' is True, it then sets IsCloudModelExportAvailable when SolveOnServer or IsAuthorized holds,
    ''' and clears it otherwise. For example, SolveOnServer False with IsAuthorized True gives True.
    ''' A missing folder, or a path the DirectoryInfo constructor rejects, returns False and clears
    ''' SolveOnServer outside dispatch mode.
    ''' </summary>
    Private Function SolveOnServerCommand_CanExecute(obj As Object) As Boolean
        Try
            Dim diQueue As New DirectoryInfo(DispatchQueue)
            If diQueue.Exists Then
                If Me.IsRevitProject Then
                    If SolveOnServer Then
                        IsCloudModelExportAvailable = True
                    End If
                    If Not SolveOnServer Then
                        IsCloudModelExportAvailable = False
                        If IsAuthorized Then
                            IsCloudModelExportAvailable = True
                        End If
                    End If
                End If
                Return True
            End If
        Catch ex As Exception

        End Try
        If Not IsDispatch Then
            SolveOnServer = False

        End If
        Return False
    End Function

    Private Sub SolveOnServerCommand_Execute(obj As Object)

    End Sub
#End Region

#Region "Review Command"
    Public ReadOnly Property ReviewCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ReviewCommand_Execute,
                                    AddressOf ReviewCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Runs the checks in order and stops at the first failure, storing its message in
    ''' ErrorMessage. Most failures also disable tiSubmit, so the last tab cannot be reached. When
    ''' every check passes, tiSubmit is enabled even though the command itself returns False on the
    ''' last tab.
    ''' </summary>
    Private Function ReviewCommand_CanExecute(obj As Object) As Boolean
        If GarbeRenFile Is Nothing OrElse String.IsNullOrEmpty(GarbeRenFile) Then
            ErrorMessage = "Please specify Source File"
            tiSubmit.IsEnabled = False
            Return False
        End If

        If String.IsNullOrEmpty(JobLocation) Then
            ErrorMessage = "Please specify Job Location"
            tiSubmit.IsEnabled = False
            Return False
        End If
        Dim fiGarbeRen As New System.IO.FileInfo(GarbeRenFile)
        Dim diBase As DirectoryInfo = fiGarbeRen.Directory

        ' This is a case-insensitive substring test on the full paths, each ending in a separator.
        ' For example, with source file C:\Lots\Lot1\garberen.xml, a job location of
        ' C:\Lots\Lot1\Jobs is rejected.
        If (JobLocation.TrimEnd("\"c) & "\").ToLower.Contains(diBase.FullName.TrimEnd("\"c).ToLower & "\") Then
            ErrorMessage = "Job Location cannot be inside Source Project"
            tiSubmit.IsEnabled = False
            Return False
        End If
        If Not Directory.Exists(JobLocation) Then
            ErrorMessage = "Job Location does not exist"
            tiSubmit.IsEnabled = False
            Return False
        End If

        If String.IsNullOrEmpty(JobName) Then
            ErrorMessage = "Please specify Job Name"
            tiSubmit.IsEnabled = False
            Return False
        End If
        If Not Tools.IsValidName(JobName, False) Then
            ErrorMessage = "Invalid Job Name"
            tiSubmit.IsEnabled = False
            Return False
        End If

        ' These output checks return False without touching tiSubmit, which keeps whatever state
        ' an earlier evaluation left.
        If CustomOutputLocation Then
            If Not Directory.Exists(OutputLocation) Then
                ErrorMessage = "Output Location does not exist"
                Return False
            End If
        End If

        If CustomOutputName Then
            If String.IsNullOrEmpty(OutputName) Then
                ErrorMessage = "Please specify Output Name"
                Return False
            End If
            If Not Tools.IsValidName(OutputName, False) Then
                ErrorMessage = "Invalid Output Name"
                Return False
            End If
        End If

        ' An empty recipient is allowed; only a non-empty address is validated.
        If Not String.IsNullOrEmpty(NotifyEmailAddress) Then
            If Not Tools.ValidateEmailAddress(NotifyEmailAddress) Then
                ErrorMessage = "Invalid Email Recipient"
                tiSubmit.IsEnabled = False
                Return False
            End If
        End If

        ' Input is accepted from here on. The authorization check below can set a warning message
        ' but never blocks.
        ErrorMessage = ""
        If Directory.Exists(DispatchQueue) Then
            Dim di = New DirectoryInfo(DispatchQueue)
            ' Applies when solving on the server with CloudModel set. If no server in the queue
            ' folder is authorized, lots where IsRevitProject is True get a warning, while
            ' tiSubmit is still enabled and the result is unchanged.
            If SolveOnServer AndAlso CloudModel Then
                If Server.AreAnyServersAuthorized(di) = False Then
                    If Me.IsRevitProject Then
                        ErrorMessage = "GarbeRen Remote Requires Autodesk Doc’s Authorization"
                    End If

                End If
            End If
        End If

        tiSubmit.IsEnabled = True

        ' Review jumps to the last tab, so it is offered only from earlier tabs.
        If tcNavigation.SelectedIndex + 1 < tcNavigation.Items.Count Then
            Return True
        Else
            Return False
        End If


    End Function

    Private Sub ReviewCommand_Execute(obj As Object)
        tcNavigation.SelectedIndex = tcNavigation.Items.Count - 1
    End Sub

#End Region

#Region "Previous Command"
    Public ReadOnly Property PreviousCommand As ICommand
        Get
            Return New RelayCommand(AddressOf PreviousCommand_Execute,
                                    AddressOf PreviousCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Disabled on the first tab, index 0.
    ''' </summary>
    Private Function PreviousCommand_CanExecute(obj As Object) As Boolean
        If tcNavigation.SelectedIndex > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub PreviousCommand_Execute(obj As Object)

        tcNavigation.SelectedIndex -= 1
    End Sub
#End Region

#Region "Next Command"
    Public ReadOnly Property NextCommand As ICommand
        Get
            Return New RelayCommand(AddressOf NextCommand_Execute,
                                    AddressOf NextCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Blocks the step onto the last tab while tiSubmit is disabled. With four tabs, moving from
    ''' index 2 to index 3, the last, is refused until the review checks enable tiSubmit. From index
    ''' 3 there is no next tab.
    ''' </summary>
    Private Function NextCommand_CanExecute(obj As Object) As Boolean
        If Not tiSubmit.IsEnabled AndAlso tcNavigation.SelectedIndex + 1 = tcNavigation.Items.Count - 1 Then
            Return False
        End If

        If tcNavigation.SelectedIndex + 1 < tcNavigation.Items.Count Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub NextCommand_Execute(obj As Object)
        tcNavigation.SelectedIndex += 1
    End Sub
#End Region

#Region "CheckHigh Command"
    Public ReadOnly Property CheckHighCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CheckHighCommand_Execute,
                                    AddressOf CheckHighCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' diQueue is not used after construction, but its constructor throws for a null or empty
    ''' DispatchQueue. That exception is caught and disables the box even while SolveOnServer is
    ''' set. Whenever the box is disabled, PriorityHigh is cleared and JobPriority is reset to
    ''' Normal.
    ''' </summary>
    Private Function CheckHighCommand_CanExecute(obj As Object) As Boolean
        Try
            Dim diQueue As New DirectoryInfo(DispatchQueue)
            If SolveOnServer Then
                Return True
            End If
        Catch ex As Exception

        End Try
        PriorityHigh = False
        JobPriority = GarbeRen.Common.JobPriority.Normal
        Return False
    End Function

    ''' <summary>
    ''' The command parameter is cast to SolveLot, and the flags are read and written on that
    ''' object, not on Me. Setting high clears PriorityLow, so at most one priority box stays set;
    ''' clearing it returns JobPriority to Normal.
    ''' </summary>
    Private Sub CheckHighCommand_Execute(obj As Object)
        Dim thisSolveLot As SolveLot = obj
        If thisSolveLot.PriorityHigh Then
            thisSolveLot.JobPriority = GarbeRen.Common.JobPriority.High
            thisSolveLot.PriorityLow = False
        ElseIf Not thisSolveLot.PriorityHigh Then
            thisSolveLot.JobPriority = GarbeRen.Common.JobPriority.Normal
        End If

    End Sub
#End Region

#Region "CheckLow Command"
    Public ReadOnly Property CheckLowCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CheckLowCommand_Execute,
                                    AddressOf CheckLowCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Same rule as CheckHighCommand_CanExecute, clearing PriorityLow instead.
    ''' </summary>
    Private Function CheckLowCommand_CanExecute(obj As Object) As Boolean
        Try
            Dim diQueue As New DirectoryInfo(DispatchQueue)
            If SolveOnServer Then
                Return True
            End If
        Catch ex As Exception

        End Try
        PriorityLow = False
        JobPriority = GarbeRen.Common.JobPriority.Normal
        Return False
    End Function

    ''' <summary>
    ''' Counterpart of CheckHighCommand_Execute: a set low box clears PriorityHigh, and a cleared
    ''' one resets JobPriority to Normal.
    ''' </summary>
    Private Sub CheckLowCommand_Execute(obj As Object)
        Dim thisSolveLot As SolveLot = obj
        If thisSolveLot.PriorityLow Then
            thisSolveLot.JobPriority = GarbeRen.Common.JobPriority.Low
            thisSolveLot.PriorityHigh = False
        ElseIf Not thisSolveLot.PriorityLow Then
            thisSolveLot.JobPriority = GarbeRen.Common.JobPriority.Normal
        End If


    End Sub
#End Region

    ''' <summary>
    ''' Both flags stay fixed for the window's lifetime. IsRevitProject selects the options platform
    ''' and the details source used by ReloadGarbeRenFile, and IsDispatch changes how server solving
    ''' is handled.
    ''' </summary>
    Public Sub New(Optional _IsDispatch As Boolean = False, Optional _IsRevitProject As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ErrorMessage = ""
        IsDispatch = _IsDispatch
        IsRevitProject = _IsRevitProject

        JobName = ""
        JobNumber = ""
        JobLocation = ""
        ' These placeholders match the ones restored by the custom output click handlers. They are
        ' replaced when the job file is written if the custom options stay off.
        OutputName = "*Job Name*"
        OutputLocation = "*Job Folder*"
        OutputDWF = False
        OutputDWFx = False
        OutputPDF = False
        NotifyEmailAddress = ""

        ' Collections start empty and non-null, so bindings and the summary loops work before any
        ' source file is chosen.
        ProjectDetailsFiles = New ObservableCollection(Of ProjectDetailsFile)
        Me.SelOptsControl = Me.ucSelOpts
        ProjectDetailsSummary = New ObservableCollection(Of ProjectDetailsFile)
        SelectedOptions = New ObservableCollection(Of OptSel)
        If IsRevitProject Then
            Me.SelOptsControl.Platform = GarbeRenPlatform.Revit
        Else
            Me.SelOptsControl.Platform = GarbeRenPlatform.AutoCAD
        End If

        ' The window is its own DataContext, so XAML bindings resolve against these dependency
        ' properties and the command properties above.
        Me.DataContext = Me

    End Sub

End Class
End Namespace
