Imports QlmLicenseLib

Namespace QLM

    ''' <summary>
    ''' Holds the QLM licence object for one product settings file (*.lw.xml) and the keys stored
    ''' on this computer. LicenseTools and the About window work through it.
    ''' </summary>
    Public Class LicenseValidator

        Public ReadOnly Property QlmLicenseObject As QlmLicense
        Public Property ActivationKey As String = ""
        Public Property ComputerKey As String = ""

        ''' <summary>
        ''' The licence as the server last confirmed it; Nothing until a validation succeeds.
        ''' </summary>
        Public Property ServerLicenseInfo As ILicenseInfo

        Public Sub New(settingsFile As String)
            QlmLicenseObject = New QlmLicense()
            QlmLicenseObject.LoadSettings(settingsFile)
        End Sub

        ''' <summary>
        ''' Reads the stored keys and asks the licence server for their licence. True only when the
        ''' server returns one; errorMsg then is empty, else it says why not. needsActivation is
        ''' True when a key is stored but the server gave no licence for it.
        ''' </summary>
        Public Function ValidateLicenseAtStartup(binding As ELicenseBinding, ByRef needsActivation As Boolean, ByRef errorMsg As String) As Boolean
            ServerLicenseInfo = Nothing
            needsActivation = False
            Dim storedActivationKey As String = ""
            Dim storedComputerKey As String = ""
            QlmLicenseObject.ReadKeys(storedActivationKey, storedComputerKey)
            ActivationKey = storedActivationKey
            ComputerKey = storedComputerKey
            If String.IsNullOrEmpty(ActivationKey) AndAlso String.IsNullOrEmpty(ComputerKey) Then
                errorMsg = "No license key is stored on this computer."
                Return False
            End If

            Dim dataSet As String = ""
            Dim message As String = ""
            Dim info = QlmLicenseObject.GetLicenseInfo(ComputerKey, ActivationKey, False, dataSet, message)
            If info Is Nothing OrElse String.IsNullOrEmpty(info.ComputerKey) Then
                needsActivation = True
                errorMsg = message
                Return False
            End If
            ServerLicenseInfo = info
            errorMsg = ""
            Return True
        End Function

        Public Function IsFloating() As Boolean
            Return LicenseTools.IsFloating(Me)
        End Function

        Public Function Deactivate() As Boolean
            Return LicenseTools.Deactivate(Me)
        End Function

        ''' <summary>
        ''' Removes the keys stored on this computer.
        ''' </summary>
        Public Sub DeleteKeys()
            Dim message As String = ""
            QlmLicenseObject.DeleteKeysEx(False, True, False, True, message)
            ActivationKey = ""
            ComputerKey = ""
            ServerLicenseInfo = Nothing
        End Sub

    End Class

End Namespace
