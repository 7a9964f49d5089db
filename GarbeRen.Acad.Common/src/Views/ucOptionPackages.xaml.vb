' Code-behind for a WPF panel that shows the option package groups and packages read from the
' garberen.xml beside the current project file, and lets the user add, edit, copy and delete them.
' Every action first writes through EditOptionTools against the path in lspecFile, then calls
' RefreshAll, which rebuilds OptPackageGroups from the file and re-evaluates the selections.
' Because the collection is replaced rather than changed in place, bindings update through the
' dependency property. The control binds to itself, so the XAML reaches the collection and the
' command properties directly.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Imports Microsoft.Extensions.Logging
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports Acap = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace Views
''' <summary>
''' Panel that lists option package groups and their packages from the project's garberen.xml. It is
''' its own DataContext and exposes the add, edit, copy, delete and reload commands.
''' </summary>
Public Class ucOptionPackages

    ''' <summary>
    ''' Registered without metadata. The view changes only when a whole new collection is assigned,
    ''' which RefreshAll does on every reload.
    ''' </summary>
    Public Shared ReadOnly OptPackageGroupsProperty As DependencyProperty =
        DependencyProperty.Register("OptPackageGroups",
                                GetType(ObservableCollection(Of OptPackageGroup)),
                                GetType(ucOptionPackages))

    Public Property OptPackageGroups As ObservableCollection(Of OptPackageGroup)
        Get
            Return GetValue(OptPackageGroupsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptPackageGroup))
            SetValue(OptPackageGroupsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing until RefreshAll finds a current project. It keeps its last value if the
    ''' project is later closed.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Reloads each time the control is loaded, in addition to the load done in the constructor.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        RefreshAll()
    End Sub
    Public Sub RefreshAll()
        ' Each method logs START and END, taking the method name from reflection at run time.
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)
        ' The list is cleared first, so with no project or no garberen.xml the panel shows nothing
        ' and AddOptPackageCommand is disabled.
        OptPackageGroups = New ObservableCollection(Of OptPackageGroup)

        If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            Dim currentProjDir = New FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            ' The settings file is garberen.xml in the folder of the current project file. This
            ' path is passed to every add, edit, copy and delete call.
            lspecFile = currentProjDir.DirectoryName & "\garberen.xml"
            If File.Exists(lspecFile) Then
                Dim xDocGarbeRen = System.Xml.Linq.XDocument.Load(lspecFile)
                ' The groups come from the file path, not from the document loaded on the line
                ' above.
                OptPackageGroups = GarbeRenXml.GetOptPackageGroups(lspecFile, False)

                ' Passes a Nothing sender so selection evaluation runs over the freshly loaded
                ' groups, as it does after a check box change.
                tvOptionPackages_Checked(Nothing, Nothing)
            End If
        End If
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub
    Public Sub tvOptionPackages_Checked(sender As Object, e As RoutedEventArgs)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)

        ' Hands the sender and the whole group collection to EvalSelections, which is also used
        ' with a Nothing sender after a reload.
        EvalSelections.EvalOptionPackages(sender, OptPackageGroups)

        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub
    Private Sub tvOptionPackages_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)

        ' SelectedItem can be a group, a package or Nothing. EditPackage acts only on the first
        ' two but refreshes in every case.
        Dim selOptPackage = DirectCast(sender, TreeView).SelectedItem
        EditPackage(selOptPackage)

        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub
    Private Sub EditPackage(obj As Object)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)
        If TypeOf obj Is OptPackageGroup Then
            Dim optPackageGroup As OptPackageGroup = obj
            ' The returned object is not used. The panel shows the edited data by reading the file
            ' again in RefreshAll.
            Dim newOptPackageGroup = EditOptionTools.EditOptPackageGroup(optPackageGroup, lspecFile)
        ElseIf TypeOf obj Is OptPackage Then
            Dim optPackage As OptPackage = obj
            Dim newOptPackage = EditOptionTools.EditOptPackage(optPackage, lspecFile)
        End If
        RefreshAll()
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub
    Private Sub DelPackage(obj As Object)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)
        If TypeOf obj Is OptPackageGroup Then
            Dim optPackageGroup As OptPackageGroup = obj
            EditOptionTools.DelOptPackageGroup(optPackageGroup, lspecFile)
            ' Unlike EditPackage, a refresh happens only when obj is a group or a package.
            RefreshAll()
        ElseIf TypeOf obj Is OptPackage Then
            Dim optPackage As OptPackage = obj
            EditOptionTools.DelOptPackage(optPackage, lspecFile)
            RefreshAll()
        End If
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub
    '----- ADD commands -------------------------------
    Public ReadOnly Property AddOptPackageGroupCommand As ICommand
        Get
            ' Each read of the property builds a new RelayCommand around the same handlers.
            Return New RelayCommand(AddressOf AddOptPackageGroupCommand_Execute, AddressOf AddOptPackageGroupCommand_CanExecute)
        End Get
    End Property

    Private Function AddOptPackageGroupCommand_CanExecute(obj As Object) As Boolean

        Return True
    End Function

    Private Sub AddOptPackageGroupCommand_Execute(obj As Object)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)
        ' Refreshing first makes lspecFile point at the current project's file before the add
        ' writes to it.
        RefreshAll()
        If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            EditOptionTools.AddOptPackageGroup(lspecFile)
        End If
        RefreshAll()
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub

    Public ReadOnly Property AddOptPackageCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddOptPackageCommand_Execute, AddressOf AddOptPackageCommand_CanExecute)
        End Get
    End Property

    Private Function AddOptPackageCommand_CanExecute(obj As Object) As Boolean
        ' Packages need a parent group, so adding is allowed only when at least one group was
        ' loaded.
        If OptPackageGroups.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub AddOptPackageCommand_Execute(obj As Object)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)
        Dim optPackageGroup As OptPackageGroup = Nothing
        If TypeOf obj Is OptPackageGroup Then
            optPackageGroup = obj
        ElseIf TypeOf obj Is OptPackage Then
            ' When a package is selected, the new package goes into that package's own group.
            optPackageGroup = DirectCast(obj, OptPackage).OptPackageGroup
        End If
        ' If obj is neither a group nor a package, optPackageGroup is still Nothing when it is
        ' passed on.
        EditOptionTools.AddOptPackage(optPackageGroup, lspecFile)
        RefreshAll()
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub

    '----- EDIT commands -------------------------------
    Public ReadOnly Property EditPackageCommand As ICommand
        Get
            Return New RelayCommand(AddressOf EditPackageCommand_Execute, AddressOf EditPackageCommand_CanExecute)
        End Get
    End Property

    Private Function EditPackageCommand_CanExecute(obj As Object) As Boolean
        ' Edit, copy and delete share this rule: enabled only when the command parameter is a
        ' group or a package.
        If TypeOf obj Is OptPackageGroup Then
            Return True
        ElseIf TypeOf obj Is OptPackage Then
            Return True
        Else
            Return False
        End If
    End Function


    Private Sub EditPackageCommand_Execute(obj As Object)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)
        EditPackage(obj)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub

    '----- COPY commands -------------------------------
    Public ReadOnly Property CopyPackageCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CopyPackageCommand_Execute, AddressOf CopyPackageCommand_CanExecute)
        End Get
    End Property

    Private Function CopyPackageCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptPackageGroup Then
            Return True
        ElseIf TypeOf obj Is OptPackage Then
            Return True
        Else
            Return False
        End If
    End Function


    Private Sub CopyPackageCommand_Execute(obj As Object)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)
        If TypeOf obj Is OptPackageGroup Then
            ' obj is passed without a cast. The TypeOf checks choose which copy method receives
            ' it.
            EditOptionTools.CopyOptPackageGroup(obj, lspecFile)
        ElseIf TypeOf obj Is OptPackage Then
            EditOptionTools.CopyOptPackage(obj, lspecFile)
        End If
        RefreshAll()
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub

    '----- DELETE commands -------------------------------
    Public ReadOnly Property DeletePackageCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DeletePackageCommand_Execute, AddressOf DeletePackageCommand_CanExecute)
        End Get
    End Property

    Private Function DeletePackageCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptPackageGroup Then
            Return True
        ElseIf TypeOf obj Is OptPackage Then
            Return True
        Else
            Return False
        End If
    End Function


    Private Sub DeletePackageCommand_Execute(obj As Object)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)
        DelPackage(obj)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub

    '----- RELOAD commands -------------------------------

    Public ReadOnly Property ReloadCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ReloadCommand_Execute, AddressOf ReloadCommand_CanExecute)
        End Get
    End Property

    Private Function ReloadCommand_CanExecute(obj As Object) As Boolean

        Return True
    End Function

    Private Sub ReloadCommand_Execute(obj As Object)
        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} START", Nothing)
        RefreshAll()
        Try
            ' Also reloads the panels held by psGarbeRen. A failure there is only logged as a
            ' warning, so this panel's own reload, already done, still stands.
            psGarbeRen.ucEditOpts.RefreshAll()
            psGarbeRen.ucOptSets.RefreshAll()
        Catch ex As Exception
            _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
        End Try

        _logger.LogInformation($"{TypeName(Me)}.{System.Reflection.MethodBase.GetCurrentMethod().Name} END", Nothing)
    End Sub



    '--------------------------------------------------------------------------------------------------------------


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim thisAcadvers = Acap.Version
        ' Checks major and minor version. For example, 23.0 and 22.5 keep the default background,
        ' while 23.1 and 24.0 get the custom one.
        If thisAcadvers.Major >= 24 OrElse (thisAcadvers.Major >= 23 AndAlso thisAcadvers.Minor >= 1) Then
            Dim bc As BrushConverter = New BrushConverter()
            ' BrushConverter turns the hex colour string into a brush for the control background.
            Me.Background = bc.ConvertFrom("#3B4453")
        End If
        ' Loading before DataContext is set means the first binding pass already sees the filled
        ' collection and the command properties.
        RefreshAll()
        Me.DataContext = Me
    End Sub
End Class
End Namespace
