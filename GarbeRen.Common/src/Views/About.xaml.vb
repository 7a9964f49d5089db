' Shows license and version details for a product in a WPF window and lets the user activate or
' deactivate that license. The constructor stores the LicenseValidator and settings path, then
' calls RefreshAll, which validates the license, asks the QLM license object for the latest
' version, parses license counts from an XML string and copies the results into dependency
' properties. The XAML binds to those properties once DataContext is set to the window itself. The
' activate and deactivate commands are enabled in turn by IsValid, and each ends with RefreshAll
' so the bound values match the new license state. Hyperlink handlers open their target URI
' through the shell.
Imports QlmLicenseLib
Imports System.Windows
Imports GarbeRen.Common.QLM
Imports GarbeRen.Common.Helpers
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Xml.Linq

Namespace Views
Public Class About
    Inherits System.Windows.Window


#Region "Data Bound Properties"
    ' ----------------------------------------------------------------------------- 
    '    Data Bound Properties 
    ' ----------------------------------------------------------------------------- 

    Private lv As LicenseValidator
    ''' <summary>
    ''' Filled alongside LatestVersion in RefreshAll; it is not exposed as a bindable property.
    ''' </summary>
    Private LatestVersionNotes As String = ""
    ''' <summary>
    ''' Kept only so ActivateCommand_Execute can pass it to LicenseTools.IsValid.
    ''' </summary>
    Private settingsFile As String = ""

    ''' <summary>
    ''' Each registration gives no metadata, so each property starts at its type's default (False, 0
    ''' or Nothing) until RefreshAll or the constructor sets it.
    ''' </summary>
    Public Shared ReadOnly RequireValidationProperty As DependencyProperty = DependencyProperty.Register("RequireValidation", GetType(Boolean), GetType(About))
    Public Shared ReadOnly IsValidProperty As DependencyProperty = DependencyProperty.Register("IsValid", GetType(Boolean), GetType(About))

    Public Shared ReadOnly ProductTitleProperty As DependencyProperty = DependencyProperty.Register("ProductTitle", GetType(String), GetType(About))
    Public Shared ReadOnly InfoMessageProperty As DependencyProperty = DependencyProperty.Register("InfoMessage", GetType(String), GetType(About))
    Public Shared ReadOnly ActivationKeyProperty As DependencyProperty = DependencyProperty.Register("ActivationKey", GetType(String), GetType(About))
    Public Shared ReadOnly NumLicensesProperty As DependencyProperty = DependencyProperty.Register("NumLicenses", GetType(Integer), GetType(About))
    Public Shared ReadOnly ActivationCountProperty As DependencyProperty = DependencyProperty.Register("ActivationCount", GetType(Integer), GetType(About))
    Public Shared ReadOnly AvailableLicensesProperty As DependencyProperty = DependencyProperty.Register("AvailableLicenses", GetType(Integer), GetType(About))

    Public Shared ReadOnly CurrentVersionProperty As DependencyProperty = DependencyProperty.Register("CurrentVersion", GetType(String), GetType(About))
    Public Shared ReadOnly LatestVersionProperty As DependencyProperty = DependencyProperty.Register("LatestVersion", GetType(String), GetType(About))

    Public Shared ReadOnly DownloadURLProperty As DependencyProperty = DependencyProperty.Register("DownloadURL", GetType(String), GetType(About))
    Public Shared ReadOnly ReleaseNotesURLProperty As DependencyProperty = DependencyProperty.Register("ReleaseNotesURL", GetType(String), GetType(About))
    Public Shared ReadOnly MarketplaceURLProperty As DependencyProperty = DependencyProperty.Register("MarketplaceURL", GetType(String), GetType(About))

    Public Shared ReadOnly IsFloatingProperty As DependencyProperty = DependencyProperty.Register("IsFloating", GetType(Boolean), GetType(About))
    Public Shared ReadOnly IsServerProperty As DependencyProperty = DependencyProperty.Register("IsServer", GetType(Boolean), GetType(About))
    Public Shared ReadOnly IsTrialProperty As DependencyProperty = DependencyProperty.Register("IsTrial", GetType(Boolean), GetType(About))

    Public Property RequireValidation As Boolean
        Get
            Return CBool(GetValue(RequireValidationProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(RequireValidationProperty, value)
        End Set
    End Property

    Public Property IsValid As Boolean
        Get
            Return CBool(GetValue(IsValidProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsValidProperty, value)
        End Set
    End Property


    Public Property ProductTitle As String
        Get
            Return CStr(GetValue(ProductTitleProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ProductTitleProperty, value)
        End Set
    End Property

    Public Property InfoMessage As String
        Get
            Return CStr(GetValue(InfoMessageProperty))
        End Get
        Set(ByVal value As String)
            SetValue(InfoMessageProperty, value)
        End Set
    End Property

    Public Property ActivationKey As String
        Get
            Return CStr(GetValue(ActivationKeyProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ActivationKeyProperty, value)
        End Set
    End Property

    Public Property NumLicenses As Integer
        Get
            Return CInt(GetValue(NumLicensesProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(NumLicensesProperty, value)
        End Set
    End Property

    Public Property ActivationCount As Integer
        Get
            Return CInt(GetValue(ActivationCountProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(ActivationCountProperty, value)
        End Set
    End Property

    Public Property AvailableLicenses As Integer
        Get
            Return CInt(GetValue(AvailableLicensesProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(AvailableLicensesProperty, value)
        End Set
    End Property

    Public Property CurrentVersion As String
        Get
            Return CStr(GetValue(CurrentVersionProperty))
        End Get
        Set(ByVal value As String)
            SetValue(CurrentVersionProperty, value)
        End Set
    End Property

    Public Property LatestVersion As String
        Get
            Return CStr(GetValue(LatestVersionProperty))
        End Get
        Set(ByVal value As String)
            SetValue(LatestVersionProperty, value)
        End Set
    End Property

    Public Property DownloadURL As String
        Get
            Return CStr(GetValue(DownloadURLProperty))
        End Get
        Set(ByVal value As String)
            SetValue(DownloadURLProperty, value)
        End Set
    End Property

    Public Property ReleaseNotesURL As String
        Get
            Return CStr(GetValue(ReleaseNotesURLProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ReleaseNotesURLProperty, value)
        End Set
    End Property

    Public Property MarketplaceURL As String
        Get
            Return CStr(GetValue(MarketplaceURLProperty))
        End Get
        Set(ByVal value As String)
            SetValue(MarketplaceURLProperty, value)
        End Set
    End Property

    Public Property IsFloating As Boolean
        Get
            Return CBool(GetValue(IsFloatingProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsFloatingProperty, value)
        End Set
    End Property

    Public Property IsServer As Boolean
        Get
            Return CBool(GetValue(IsServerProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsServerProperty, value)
        End Set
    End Property

    Public Property IsTrial As Boolean
        Get
            Return CBool(GetValue(IsTrialProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsTrialProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds every bound license and version value from lv. It is called from the constructor
    ''' and again after each activate or deactivate attempt, so lv must already be assigned.
    ''' </summary>
    Private Sub RefreshAll()
        Try
            ' Reset first so that a refresh that finds the license invalid, or stops early, does
            ' not leave an earlier True in place. It only becomes True further down, when the
            ' license is valid and of the trial model.
            Me.IsTrial = False

            ' InfoMessage is passed as a property. If the parameter is ByRef, VB copies the value
            ' in and writes the result back to the property after the call, so the validator's
            ' message reaches the binding.
            Me.IsValid = lv.ValidateLicenseAtStartup(ELicenseBinding.LB_LICENSE, False, Me.InfoMessage)


            Dim qlm As QlmLicense = lv.QlmLicenseObject
            ' The product ID and major and minor version of the license object select what to look
            ' up. DownloadURL and LatestVersionNotes are passed so the call can fill them
            ' alongside the returned version string.
            Me.LatestVersion = qlm.GetLatestVersion("", qlm.ProductID, qlm.MajorVersion, qlm.MinorVersion, Me.DownloadURL, Me.LatestVersionNotes, "")


            ' Get more license details 
            Dim licenseInfoXML As String = ""
            ' licenseInfoXML starts empty and is expected to be filled by this call. If it stays
            ' empty, XDocument.Parse below throws and the counts fall back to zero.
            Dim licInfo As ILicenseInfo = lv.QlmLicenseObject.GetLicenseInfo("", lv.ActivationKey, False, licenseInfoXML, "")

            Try
                Dim x As XDocument = XDocument.Parse(licenseInfoXML)
                ' Element values are strings converted implicitly to Integer. For example, if the
                ' XML has no Table element, Element returns Nothing and .Value throws, so all
                ' three counts become 0.
                Me.NumLicenses = x.Root.Element("Table").Element("NumLicenses").Value
                Me.AvailableLicenses = x.Root.Element("Table").Element("AvailableLicenses").Value
                Me.ActivationCount = x.Root.Element("Table").Element("ActivationCount").Value
            Catch ex As Exception
                ' All three are reset together, even if one of them was already assigned before a
                ' later element failed. This keeps the counts from mixing real and default values.
                Me.NumLicenses = 0
                Me.AvailableLicenses = 0
                Me.ActivationCount = 0
            End Try

            ' ProductTitle is also used as the caption of every message box in this window, so it
            ' has no value until this line runs.
            Me.ProductTitle = Me.lv.QlmLicenseObject.ProductName
            Me.ActivationKey = Me.lv.ActivationKey
            Me.IsFloating = LicenseTools.IsFloating(Me.lv)
            Me.IsServer = LicenseTools.IsServer(Me.lv)
            If Me.IsValid Then
                ' ServerLicenseInfo is read only for a valid license. An invalid one never reaches
                ' the trial check.
                If lv.ServerLicenseInfo.LicenseModel = ELicenseModel.LM_TRIAL Then
                    Me.IsTrial = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DownloadURL_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Try
            Dim psi As System.Diagnostics.ProcessStartInfo
            ' AbsoluteUri turns the hyperlink's NavigateUri into a full string. UseShellExecute
            ' lets the operating system choose the default handler for the scheme instead of
            ' treating it as an executable path.
            psi = New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri)
            psi.UseShellExecute = True
            System.Diagnostics.Process.Start(psi)
            ' Marked handled only after the process starts, so a failed start goes straight to the
            ' message below.
            e.Handled = True
        Catch ex As Exception
            ' Unlike the other link handlers, this one shows a fixed informational text rather
            ' than the exception message.
            MessageBox.Show("Unable to locate latest version of " & Me.ProductTitle & ".", Me.ProductTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    Private Sub ReleaseNotes_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Try
            Dim psi As System.Diagnostics.ProcessStartInfo
            psi = New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri)
            psi.UseShellExecute = True
            System.Diagnostics.Process.Start(psi)
            e.Handled = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.ProductTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PurchaseLicense_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Try
            Dim psi As System.Diagnostics.ProcessStartInfo
            psi = New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri)
            psi.UseShellExecute = True
            System.Diagnostics.Process.Start(psi)
            e.Handled = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.ProductTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Like the other link handlers, a failure to start the handler is shown as a message.
    ''' </summary>
    Private Sub EmailSupport(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Try
            Dim psi As System.Diagnostics.ProcessStartInfo
            psi = New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri)
            psi.UseShellExecute = True
            System.Diagnostics.Process.Start(psi)
            e.Handled = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.ProductTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region


    ' ----------------------------------------------------------------------------- 
    '    Activate Command 
    ' ----------------------------------------------------------------------------- 
    Public ReadOnly Property ActivateCommand As ICommand
        Get
            ' A new RelayCommand is created on every read, pairing execute and can-execute for
            ' activation.
            Return New RelayCommand(AddressOf ActivateCommand_Execute, AddressOf ActivateCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Activation is offered only while the license is not valid, the opposite of
    ''' DeactivateCommand_CanExecute. In practice exactly one of the two commands is enabled at a
    ''' time.
    ''' </summary>
    Private Function ActivateCommand_CanExecute(ByVal obj As Object) As Boolean
        If IsValid Then

            Return False
        Else
            Return True
        End If
    End Function

    Private Sub ActivateCommand_Execute(ByVal obj As Object)
        ' The returned result is ignored here. RefreshAll then validates again and updates IsValid
        ' and the other bound values.
        GarbeRen.Common.QLM.LicenseTools.IsValid(lv, Me.settingsFile, IntPtr.Zero, True)
        RefreshAll()
    End Sub

    ' ----------------------------------------------------------------------------- 
    '    Deactivate Command 
    ' ----------------------------------------------------------------------------- 
    Public ReadOnly Property DeactivateCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DeactivateCommand_Execute, AddressOf DeactivateCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Enabled only for a valid license, because only a valid one has an activation to release.
    ''' </summary>
    Private Function DeactivateCommand_CanExecute(ByVal obj As Object) As Boolean
        If IsValid Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub DeactivateCommand_Execute(ByVal obj As Object)
        Dim question As String = "Woud you like to deactivate " & Me.ActivationKey & " for this computer (" & Environment.MachineName & ") ?"
        ' Nothing happens unless the user answers Yes, and RefreshAll runs only on that path.
        If MessageBoxResult.Yes = MessageBox.Show(question, Me.ProductTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) Then
            Try
                ' Both calls share one Try, so the stored keys are deleted only when Deactivate
                ' did not throw. RefreshAll still runs after an error so the window shows whatever
                ' state remains.
                GarbeRen.Common.QLM.LicenseTools.Deactivate(lv)
                lv.DeleteKeys()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.ProductTitle, MessageBoxButton.OK, MessageBoxImage.Error)

            End Try
            RefreshAll()
        End If
    End Sub

    ''' <summary>
    ''' _requireValidation defaults to True when omitted. The release notes link comes from the
    ''' caller, while the marketplace link is fixed below.
    ''' </summary>
    Public Sub New(ByVal _lv As LicenseValidator, ByVal _currentVersion As String, ByVal _settingsFile As String, ByVal _releaseNotesURL As String, Optional ByVal _requireValidation As Boolean = True)

        ' This call is required by the designer. 
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call. 
        Me.Title = "Manage License"
        ' Assigned before RefreshAll, which dereferences lv throughout.
        lv = _lv
        Me.CurrentVersion = _currentVersion
        Me.settingsFile = _settingsFile
        Me.RequireValidation = _requireValidation
        Me.ReleaseNotesURL = _releaseNotesURL
        Me.MarketplaceURL = "https://help.example/marketplace/"


        ' Bound values are filled before the window is shown. Any failure inside RefreshAll leaves
        ' the later properties at their defaults.
        RefreshAll()

        ' The window is its own binding source, so the XAML binds directly to the dependency
        ' properties and commands declared in this class.
        Me.DataContext = Me

    End Sub


End Class
End Namespace
