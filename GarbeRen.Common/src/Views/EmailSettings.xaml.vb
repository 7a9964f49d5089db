' Collects outgoing mail settings in a dialog that is its own data context: the constructor seeds
' the bound properties and the password box, and the caller reads the properties back after
' DialogResult True. While the dialog is open, the password lives only in pbPassword and is copied
' to EmailPassword on OK, so cancelling leaves EmailPassword as it was passed in. The test command
' sends a real message using the values currently entered, independently of OK.
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Helpers
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Views
Public Class EmailSettings
    Public lspecFile As String

    ''' <summary>
    ''' Shows the first failed OK rule; the test-email check never writes to it.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EmailSettings))
    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ServerNameProperty As DependencyProperty = DependencyProperty.Register("ServerName", GetType(String), GetType(EmailSettings))
    Public Property ServerName() As String
        Get
            Return GetValue(ServerNameProperty)
        End Get
        Set(value As String)
            SetValue(ServerNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly PortProperty As DependencyProperty = DependencyProperty.Register("Port", GetType(String), GetType(EmailSettings))
    Public Property Port() As String
        Get
            Return GetValue(PortProperty)
        End Get
        Set(value As String)
            SetValue(PortProperty, value)
        End Set
    End Property

    Public Shared ReadOnly EmailAddressProperty As DependencyProperty = DependencyProperty.Register("EmailAddress", GetType(String), GetType(EmailSettings))
    Public Property EmailAddress() As String
        Get
            Return GetValue(EmailAddressProperty)
        End Get
        Set(value As String)
            SetValue(EmailAddressProperty, value)
        End Set
    End Property

    Public Shared ReadOnly EmailPasswordProperty As DependencyProperty = DependencyProperty.Register("EmailPassword", GetType(String), GetType(EmailSettings))
    Public Property EmailPassword() As String
        Get
            Return GetValue(EmailPasswordProperty)
        End Get
        Set(value As String)
            SetValue(EmailPasswordProperty, value)
        End Set
    End Property

    Public Shared ReadOnly UseSSLProperty As DependencyProperty = DependencyProperty.Register("UseSSL", GetType(Boolean), GetType(EmailSettings))
    Public Property UseSSL() As Boolean
        Get
            Return GetValue(UseSSLProperty)
        End Get
        Set(value As Boolean)
            SetValue(UseSSLProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TestEmailAddressProperty As DependencyProperty = DependencyProperty.Register("TestEmailAddress", GetType(String), GetType(EmailSettings))
    Public Property TestEmailAddress() As String
        Get
            Return GetValue(TestEmailAddressProperty)
        End Get
        Set(value As String)
            SetValue(TestEmailAddressProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Drops the bindings once the window has closed; the dependency properties keep their values
    ''' for the caller to read.
    ''' </summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        Me.DataContext = Nothing
    End Sub

    Public ReadOnly Property SendTestEmailCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf SendTestEmailCommand_Execute, AddressOf SendTestEmailCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Applies the same rules as OK plus a valid TestEmailAddress, but sets no message, so the
    ''' button simply stays disabled.
    ''' </summary>
    Private Function SendTestEmailCommand_CanExecute(obj As Object) As Boolean
        If String.IsNullOrEmpty(Me.ServerName) Then
            Return False
        End If
        If String.IsNullOrEmpty(Me.Port) Then
            Return False
        End If
        If Not Tools.ValidateEmailAddress(Me.EmailAddress) Then
            Return False
        End If
        ' Reads the password box rather than EmailPassword, which is updated only on OK.
        If String.IsNullOrEmpty(Me.pbPassword.Password) Then
            Return False
        End If
        If Not Tools.ValidateEmailAddress(Me.TestEmailAddress) Then
            Return False
        End If
        Return True
    End Function
    Private Sub SendTestEmailCommand_Execute(obj As Object)
        Try
            ' Port is passed on as the typed string, with no numeric check here; any exception
            ' from sending is shown in a message box and leaves the dialog open.
            Tools.SendMail(Me.EmailAddress, Me.TestEmailAddress, "Test Email From GarbeRen", "This is a test From GarbeRen", Nothing, Me.ServerName, Me.Port, Me.pbPassword.Password, Me.UseSSL)
            MessageBox.Show("Success, please check inbox for '" & Me.TestEmailAddress & "'.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Stops at the first failing rule so only one message shows; Port only has to be non-empty, so
    ''' "abc" passes here.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        If String.IsNullOrEmpty(Me.ServerName) Then
            Me.ErrorMessage = "Please enter host Server Name."
            Return False
        End If
        If String.IsNullOrEmpty(Me.Port) Then
            Me.ErrorMessage = "Please enter Port number."
            Return False
        End If
        If Not Tools.ValidateEmailAddress(Me.EmailAddress) Then
            Me.ErrorMessage = "Invliad email address."
            Return False
        End If
        If String.IsNullOrEmpty(Me.pbPassword.Password) Then
            Me.ErrorMessage = "Please enter email Password."
            Return False
        End If


        Me.ErrorMessage = ""
        Return True
    End Function
    Private Sub OkCommand_Execute(sel As OptSel)
        ' PasswordBox.Password cannot be bound, so the typed password reaches EmailPassword only
        ' at this point.
        Me.EmailPassword = Me.pbPassword.Password
        ' Setting DialogResult requires the window to have been opened with ShowDialog, and it
        ' tells the caller to read the new values.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Closes without setting DialogResult, so ShowDialog returns False and EmailPassword keeps the
    ''' value passed to the constructor.
    ''' </summary>
    Private Sub CancelCommand_Execute(sel As OptSel)
        Me.Close()
    End Sub

    Public Sub New(_ServerName As String, _Port As String, _EmailAddress As String, _Password As String, _UseSSL As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.ErrorMessage = ""
        Me.ServerName = _ServerName
        Me.Port = _Port
        Me.EmailAddress = _EmailAddress
        ' Stored here as well as in the box, so the original password comes back unchanged when
        ' the dialog is cancelled.
        Me.EmailPassword = _Password
        Me.UseSSL = _UseSSL

        Me.pbPassword.Password = _Password

        ' XAML bindings resolve against this window's own properties and commands until
        ' Window_Closed clears them.
        Me.DataContext = Me
    End Sub
End Class
End Namespace
