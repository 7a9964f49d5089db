Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports GarbeRen.Dispatch.Views
Imports Xunit

''' <summary>
''' The dispatch window's own rules that need no shown window. WPF can't run here, so the window is
''' made without its constructor (which builds the controls) and its members are called on it.
''' </summary>
Public Class DispatchWindowTests

    Private ReadOnly window As DispatchWindow = CType(FormatterServices.GetUninitializedObject(GetType(DispatchWindow)), DispatchWindow)

    <Fact>
    Public Sub Company_IsTheDnsDomainLowercased_ElseNoneOffADomain()
        Dim retrieveCompany = GetType(DispatchWindow).GetMethod("RetrieveCompany", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim saved = Environment.GetEnvironmentVariable("USERDNSDOMAIN")
        Try
            ' No Active Directory here: the lookup fails quietly and the DNS domain of the logon is used.
            Environment.SetEnvironmentVariable("USERDNSDOMAIN", " Contoso.COM ")
            Assert.Equal("contoso.com", retrieveCompany.Invoke(window, Nothing))

            ' Off a domain the NetBIOS domain is the machine's own name, which names no company.
            Environment.SetEnvironmentVariable("USERDNSDOMAIN", Nothing)
            Assert.Null(retrieveCompany.Invoke(window, Nothing))
        Finally
            Environment.SetEnvironmentVariable("USERDNSDOMAIN", saved)
        End Try
    End Sub

    <Fact>
    Public Sub Commands_NewLotJobNeedsBothFolders_EachOpenFolderItsOwn()
        Dim settings As Object = GetType(DispatchWindow).Assembly.GetType("GarbeRen.Dispatch.My.MySettings").GetProperty("Default").GetValue(Nothing)
        Dim root = Path.Combine(Path.GetTempPath(), "garberen-dispatch-tests", Guid.NewGuid().ToString("N"))
        Dim queue = Directory.CreateDirectory(Path.Combine(root, "Queue")).FullName
        Dim jobs = Path.Combine(root, "Jobs")
        settings.DispatchQueueFolder = queue
        settings.DefaultJobLocation = jobs

        Assert.False(window.NewLotJobCommand.CanExecute(Nothing))
        Assert.True(window.OpenDispatchQueueFolderCommand.CanExecute(Nothing))
        Assert.False(window.OpenLotJobsFolderCommand.CanExecute(Nothing))

        Directory.CreateDirectory(jobs)
        Assert.True(window.NewLotJobCommand.CanExecute(Nothing))
        Assert.True(window.OpenLotJobsFolderCommand.CanExecute(Nothing))

        Directory.Delete(queue)
        Assert.False(window.NewLotJobCommand.CanExecute(Nothing))
        Assert.False(window.OpenDispatchQueueFolderCommand.CanExecute(Nothing))
    End Sub

End Class
