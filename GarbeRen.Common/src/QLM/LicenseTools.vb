' Checks and manages the QLM license held by a LicenseValidator. IsFloating, IsServer and IsBP2LSA
' each fetch the license info for the stored activation key, turn its Features string into an
' integer array, and test one fixed position for the value 1. IsValid validates at startup. On
' failure it may try a silent activation, which uses IsFloating, and may then fall back to the
' license wizard and validate again. Deactivate releases the license for this machine and deletes
' the stored keys. In a Debug build with a debugger attached, IsServer, IsBP2LSA and IsValid
' return True without checking anything.
Imports System.Diagnostics
Imports System.Windows
Imports GarbeRen.Common.Views
Imports QlmLicenseLib
Imports QlmControls


Namespace QLM
Public Module LicenseTools

    ''' <summary>
    ''' Returns True only when the first feature value is 1. It returns False when no license info
    ''' is returned or its Features string is null or empty.
    ''' </summary>
    Function IsFloating(lv As LicenseValidator) As Boolean
        Dim n As String = ""
        Dim msg As String = ""
        ' The computer key argument is empty, and the n and msg outputs are not inspected here.
        Dim license As QlmLicenseLib.ILicenseInfo = lv.QlmLicenseObject.GetLicenseInfo(String.Empty, lv.ActivationKey, False, n, msg)
        If license IsNot Nothing AndAlso Not String.IsNullOrEmpty(license.Features) Then
            Dim features As Integer()
            features = lv.QlmLicenseObject.ConvertFeaturesToArray(license.Features)
            If features(0) = 1 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same lookup as IsFloating, but tests the second feature value.
    ''' </summary>
    Function IsServer(lv As LicenseValidator) As Boolean
#If DEBUG Then
        If Debugger.IsAttached Then
            Return True
        End If
#End If
        Dim n As String = ""
        Dim msg As String = ""
        Dim license As QlmLicenseLib.ILicenseInfo = lv.QlmLicenseObject.GetLicenseInfo(String.Empty, lv.ActivationKey, False, n, msg)
        If license IsNot Nothing AndAlso Not String.IsNullOrEmpty(license.Features) Then
            Dim features As Integer()
            features = lv.QlmLicenseObject.ConvertFeaturesToArray(license.Features)
            If features(1) = 1 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same lookup as IsFloating, but tests the third feature value.
    ''' </summary>
    Function IsBP2LSA(lv As LicenseValidator) As Boolean
#If DEBUG Then
        If Debugger.IsAttached Then
            Return True
        End If
#End If
        Dim n As String = ""
        Dim msg As String = ""
        Dim license As QlmLicenseLib.ILicenseInfo = lv.QlmLicenseObject.GetLicenseInfo(String.Empty, lv.ActivationKey, False, n, msg)
        If license IsNot Nothing AndAlso Not String.IsNullOrEmpty(license.Features) Then
            Dim features As Integer()
            features = lv.QlmLicenseObject.ConvertFeaturesToArray(license.Features)
            If features(2) = 1 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True if startup validation passes, a silent activation succeeds, or the license
    ''' validates again after the wizard. Otherwise it returns False.
    ''' </summary>
    Function IsValid(lv As LicenseValidator, settingsFile As String, MainWindowHandle As IntPtr, Optional ByVal PromptForActivation As Boolean = False) As Boolean
#If DEBUG Then
        If Debugger.IsAttached Then
            Return True
        End If
#End If

        Dim switchToCurrentVersion As Boolean = False
        Dim newVersion As String = String.Empty
        Dim bindingOption As QlmLicenseLib.ELicenseBinding = New QlmLicenseLib.ELicenseBinding
        ' switchToCurrentVersion is read after this call and gates the silent activation attempt.
        Dim licenseOK As Boolean = lv.ValidateLicenseAtStartup(bindingOption, switchToCurrentVersion, newVersion)
        If Not licenseOK Then

            ' Stays True, meaning activation is still needed, unless the silent activation below
            ' succeeds. While True, control goes on to the wizard or to returning False.
            Dim trySilentActivate As Boolean = True
            'Try a silent activation first in case this is a floating license
            If switchToCurrentVersion Then
                Try
                    If IsFloating(lv) Then
                        Dim msg1 As String = ""
                        ' Uses the machine name as both the computer ID and the computer name,
                        ' along with the license object's own version.
                        lv.QlmLicenseObject.ActivateLicense(String.Empty, lv.ActivationKey, Environment.MachineName(), Environment.MachineName(), lv.QlmLicenseObject.Version, String.Empty, msg1)
                        Dim licenseLocal As ILicenseInfo = New LicenseInfo
                        Dim newMsg As String = String.Empty
                        ' On success, the computer key from the response is stored with the
                        ' activation key, so that later validation finds both.
                        If lv.QlmLicenseObject.ParseResults(msg1, licenseLocal, newMsg) Then
                            lv.QlmLicenseObject.StoreKeys(lv.ActivationKey, licenseLocal.ComputerKey)
                            trySilentActivate = False
                        Else
                            Dim n As String = ""
                            Dim msg2 As String = ""
                            ' n receives XML whose root holds a Table element. If any element read
                            ' below is missing, reading its Value throws, and the empty Catch
                            ' leaves trySilentActivate True.
                            licenseLocal = lv.QlmLicenseObject.GetLicenseInfo(String.Empty, lv.ActivationKey, False, n, msg2)
                            Dim xdoc As XDocument = XDocument.Parse(n)
                            Dim NumLicenses As String = xdoc.Root.Element("Table").Element("NumLicenses").Value
                            Dim AvailableLicenses As String = xdoc.Root.Element("Table").Element("AvailableLicenses").Value
                            Dim ActivationCount As String = xdoc.Root.Element("Table").Element("ActivationCount").Value
                            Dim aWindow As New MessageWindow(lv.QlmLicenseObject.ProductName, "Your license failed to activate. All the available licenses have already been activated." & vbCrLf & vbCrLf & "Would you like to open the license wizard?")
                            ' Owning the dialog by the main window handle keeps it over that
                            ' window.
                            Dim helper As New Interop.WindowInteropHelper(aWindow)
                            helper.Owner = MainWindowHandle
                            ' Declining ends validation with False. Accepting falls through to the
                            ' wizard path.
                            If Not aWindow.ShowDialog Then
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If

            ' Without PromptForActivation, a failed validation returns False with no UI.
            If trySilentActivate Then
                If PromptForActivation Then
                    Dim LicenseWizard As New QlmLicenseWizard
                    ' Settings must be loaded before PostInitialize. The wizard's own result is
                    ' ignored, and only the repeated validation decides the outcome.
                    LicenseWizard.LoadSettings(settingsFile, "")
                    LicenseWizard.qlmWizardControl.PostInitialize()
                    LicenseWizard.ShowDialog()
                    'Revalidate the license:
                    licenseOK = lv.ValidateLicenseAtStartup(bindingOption, switchToCurrentVersion, newVersion)
                    If Not licenseOK Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True once release and key deletion have been attempted, even if deletion failed. It
    ''' returns False only when an exception is raised, after showing its message.
    ''' </summary>
    Function Deactivate(ByVal lv As LicenseValidator) As Boolean
        Dim returnVal As Boolean

        Try
            Dim pm As String = String.Empty
            ' The release message in pm is not inspected.
            lv.QlmLicenseObject.ReleaseLicense(String.Empty, lv.ActivationKey, Environment.MachineName, pm)
            Dim licenseLocal As ILicenseInfo = New LicenseInfo
            Dim n As String = String.Empty
            Dim m As String = String.Empty
            ' When deletion reports failure, m holds the message that is shown.
            Dim bSuccess As Boolean = lv.QlmLicenseObject.DeleteKeysEx(False, True, False, True, m)
            If Not bSuccess Then
                'User may or may not know that their keys were not removed
                MessageBox.Show(m)
            End If
            returnVal = True
        Catch excp As Exception
            MessageBox.Show(excp.Message)

            Return False
        End Try

        Return returnVal
    End Function

End Module
End Namespace
