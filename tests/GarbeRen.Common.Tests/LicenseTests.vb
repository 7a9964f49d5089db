Imports System.IO
Imports GarbeRen.Common.QLM
Imports Xunit

''' <summary>
''' The licence tools over the QLM stand-in, which never finds or activates a licence.
''' </summary>
Public Class LicenseTests

    <Fact>
    Public Sub LicenseTools_RefuseWithoutALicence()
        Dim settings = Path.Combine(TestFiles.NewDir(), "GarbeRen Dispatch 1.0.lw.xml")
        Dim lv As New LicenseValidator(settings)

        Assert.False(LicenseTools.IsValid(lv, settings, IntPtr.Zero, False))
        Assert.False(LicenseTools.IsServer(lv))
        Assert.False(LicenseTools.IsBP2LSA(lv))
        Assert.False(LicenseTools.IsFloating(lv))
        Assert.Null(lv.ServerLicenseInfo)

        ' A key stored on the computer is still refused by the server, and activation fails.
        lv.QlmLicenseObject.StoreKeys("KEY-1", "")
        Dim needsActivation As Boolean
        Dim msg As String = ""
        Assert.False(lv.ValidateLicenseAtStartup(QlmLicenseLib.ELicenseBinding.LB_LICENSE, needsActivation, msg))
        Assert.True(needsActivation)
        Assert.False(String.IsNullOrEmpty(msg))
        Assert.False(LicenseTools.IsValid(lv, settings, IntPtr.Zero, False))

        Assert.True(LicenseTools.Deactivate(lv))
        Assert.False(lv.ValidateLicenseAtStartup(QlmLicenseLib.ELicenseBinding.LB_LICENSE, needsActivation, msg))
        Assert.False(needsActivation)
    End Sub

End Class
