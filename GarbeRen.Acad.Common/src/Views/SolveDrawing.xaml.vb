' Runs a modal WPF options dialog whose own dependency properties (progress display, mirroring,
' preview, the Xrefs folder tree and the embedded selection-options control) are the binding
' source for its XAML, because the constructor makes the window its own DataContext. When a
' project is open, the constructor derives a settings-file path from the project folder and hands
' the same path to the options control. Buttons bind to RelayCommand properties. OK sets
' DialogResult to True before closing, and Cancel only closes. The check, uncheck, expand and
' collapse commands branch on the parameter's runtime type, acting on either an OptSetGroup or a
' FolderModel.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging

Namespace Views
Public Class SolveDrawing
    Inherits Window

    Public Sub New()
        InitializeComponent()
        ' Xrefs gets a fresh FolderModel before DataContext is assigned, so bindings never see the
        ' property's default of Nothing.
        Xrefs = New FolderModel()

        ' Without a current project, lspecFile stays Nothing and ucSelOpts.lspecFile is never
        ' assigned here.
        If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            Dim projFileInfo As System.IO.FileInfo = New System.IO.FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            ' The settings file is expected in the same folder as the project file: a project at
            ' X\Site.apj gives X\garberen.xml.
            lspecFile = projFileInfo.DirectoryName & "\garberen.xml"
            ' The options control is given the same path string, so both hold one settings
            ' location.
            ucSelOpts.lspecFile = lspecFile
        End If

        ' The control named in the XAML is republished through a dependency property so bindings
        ' can reach it by path. Platform is set on it afterwards.
        SelOptsControl = ucSelOpts
        SelOptsControl.Platform = GarbeRenPlatform.AutoCAD

        ' This comes last, after Xrefs and SelOptsControl are set, so the first binding pass finds
        ' them populated.
        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' This is Nothing whenever no project was open at construction.
    ''' </summary>
    Public lspecFile As String

    ''' <summary>
    ''' These are registered without metadata, so each defaults to its type's default: False for the
    ''' Boolean ones and Nothing for Xrefs and SelOptsControl.
    ''' </summary>
    Public Shared ReadOnly ShowProgressionProperty As DependencyProperty = DependencyProperty.Register("ShowProgression", GetType(Boolean), GetType(SolveDrawing))
    Public Shared ReadOnly MirrorProperty As DependencyProperty = DependencyProperty.Register("Mirror", GetType(Boolean), GetType(SolveDrawing))
    Public Shared ReadOnly XrefsProperty As DependencyProperty = DependencyProperty.Register("Xrefs", GetType(FolderModel), GetType(SolveDrawing))
    Public Shared ReadOnly SelOptsControlProperty As DependencyProperty = DependencyProperty.Register("SelOptsControl", GetType(ucSelectOptions), GetType(SolveDrawing))
    Public Shared ReadOnly IsPreviewProperty As DependencyProperty = DependencyProperty.Register("IsPreview", GetType(Boolean), GetType(SolveDrawing))

    Public Property ShowProgression As Boolean
        Get
            ' GetValue returns Object. The getters rely on implicit conversion to the declared
            ' type.
            Return GetValue(ShowProgressionProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowProgressionProperty, value)
        End Set
    End Property

    Public Property Mirror As Boolean
        Get
            Return GetValue(MirrorProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(MirrorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' With no access modifier, this property is Public, like the others.
    ''' </summary>
    Property Xrefs As FolderModel
        Get
            Return GetValue(XrefsProperty)
        End Get
        Set(ByVal value As FolderModel)
            SetValue(XrefsProperty, value)
        End Set
    End Property

    Public Property SelOptsControl As ucSelectOptions
        Get
            Return GetValue(SelOptsControlProperty)
        End Get
        Set(ByVal value As ucSelectOptions)
            SetValue(SelOptsControlProperty, value)
        End Set
    End Property

    Public Property IsPreview As Boolean
        Get
            Return GetValue(IsPreviewProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsPreviewProperty, value)
        End Set
    End Property


#Region "Button Commands"
    ''' <summary>
    ''' Each read builds a new RelayCommand. CanExecute is constant True, so the bound button is
    ''' always enabled.
    ''' </summary>
    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The PolyOpt parameter is not used. Setting DialogResult works only when the window was
    ''' opened with ShowDialog; otherwise WPF throws InvalidOperationException.
    ''' </summary>
    Private Sub OkCommand_Execute(ByVal po As PolyOpt)
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Closing a modal dialog without setting DialogResult makes ShowDialog return False, the same
    ''' as pressing Cancel.
    ''' </summary>
    Private Sub CancelCommand_Execute(ByVal po As PolyOpt)
        Me.Close()
    End Sub

    Public ReadOnly Property FolderClickCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf FolderClickCommand_Execute, AddressOf FolderClickCommand_CanExecute)
        End Get
    End Property

    Private Function FolderClickCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Every file in the folder is set to match the folder's own IsSelected state. For example, a
    ''' folder that was just ticked ticks all its files. A Nothing parameter raises
    ''' NullReferenceException at fm.IsSelected.
    ''' </summary>
    Private Sub FolderClickCommand_Execute(ByVal fm As FolderModel)
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(FolderClickCommand_Execute)} START")
        If fm.IsSelected Then
            fm.SelAllFiles(True)
        Else
            fm.SelAllFiles(False)
        End If
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(FolderClickCommand_Execute)} END")
    End Sub

    Public ReadOnly Property CheckAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
        End Get
    End Property

    Private Function CheckAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub CheckAllCommand_Execute(ByVal obj As Object)
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(CheckAllCommand_Execute)} START")
        ' OptSetGroup is tested first, and FolderModel second. Any other parameter, including
        ' Nothing, only produces the two log lines.
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = CType(obj, OptSetGroup)
            osg.SelAllSets(True)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = CType(obj, FolderModel)
            fm.SelAllFiles(True)
        End If
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(CheckAllCommand_Execute)} END")
    End Sub

    Public ReadOnly Property UncheckAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
        End Get
    End Property

    Private Function UncheckAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This mirrors CheckAllCommand_Execute with False, clearing every set or file of the given
    ''' group or folder.
    ''' </summary>
    Private Sub UncheckAllCommand_Execute(ByVal obj As Object)
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(UncheckAllCommand_Execute)} START")
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = CType(obj, OptSetGroup)
            osg.SelAllSets(False)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = CType(obj, FolderModel)
            fm.SelAllFiles(False)
        End If
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(UncheckAllCommand_Execute)} END")
    End Sub

    Public ReadOnly Property ExpandAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ExpandAllCommand_Execute, AddressOf ExpandAllCommand_CanExecute)
        End Get
    End Property

    Private Function ExpandAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Expansion uses the same type dispatch, passing True to ExpandAllSets or ExpandAllFiles.
    ''' </summary>
    Private Sub ExpandAllCommand_Execute(ByVal obj As Object)
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(ExpandAllCommand_Execute)} START")
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = CType(obj, OptSetGroup)
            osg.ExpandAllSets(True)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = CType(obj, FolderModel)
            fm.ExpandAllFiles(True)
        End If
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(ExpandAllCommand_Execute)} END")
    End Sub

    Public ReadOnly Property CollapseAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CollapseAllCommand_Execute, AddressOf CollapseAllCommand_CanExecute)
        End Get
    End Property

    Private Function CollapseAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Collapse reuses the expand methods with False instead of calling separate collapse methods.
    ''' </summary>
    Private Sub CollapseAllCommand_Execute(ByVal obj As Object)
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(CollapseAllCommand_Execute)} START")
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = CType(obj, OptSetGroup)
            osg.ExpandAllSets(False)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fm As FolderModel = CType(obj, FolderModel)
            fm.ExpandAllFiles(False)
        End If
        LogService._logger.LogInformation($"{NameOf(SolveDrawing)}.{NameOf(CollapseAllCommand_Execute)} END")
    End Sub

#End Region


End Class
End Namespace
