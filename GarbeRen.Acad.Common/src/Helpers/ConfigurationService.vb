Imports System.IO
Imports System.Reflection
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration

Namespace Helpers
    ''' <summary>
    ''' Service for retrieving configuration values
    ''' </summary>
    Public Class ConfigurationService
        ' Private shared field to hold the configuration instance
        Private Shared _config As IConfigurationRoot
        ''' <summary>
        ''' Guards reads of _config. GetConfigValue holds this lock for each lookup.
        ''' </summary>
        Private Shared ReadOnly _configReloadLock As New Object()

        ' Shared constructor to initialize the configuration instance
        Shared Sub New()
            ' Runs once, on first use of the class. If it fails, every later use of the class
            ' throws TypeInitializationException.
            LoadConfiguration()
        End Sub

        ' Private Sub to load the configuration instance
        Private Shared Sub LoadConfiguration()
            _logger.LogInformation($"{NameOf(ConfigurationService)}.{NameOf(LoadConfiguration)} START")

            ' Get path to current executing .dll
            Dim asm As Assembly = Assembly.GetExecutingAssembly
            ' Settings come from the folder holding this assembly, not from the host's working
            ' folder.
            Dim projectDirectory As String = Path.GetDirectoryName(asm.Location)

            ' Initialize configuration instance
            Dim builder = New ConfigurationBuilder
            ' optional: a missing appsettings.json gives an empty configuration, so every lookup
            ' returns its default. reloadOnChange: edits to the file are picked up without a
            ' restart.
            builder.SetBasePath(projectDirectory) _
                .AddJsonFile("appsettings.json", optional:=True, reloadOnChange:=True)

            ' Replace existing configuration instance
            _config = builder.Build

            _logger.LogInformation($"{NameOf(ConfigurationService)}.{NameOf(LoadConfiguration)} END")
        End Sub

        ' Shared function to retrieve configuration values
        Public Shared Function GetConfigValue(ByVal key As String, ByVal defaultValue As Integer) As Integer
            _logger.LogInformation($"{NameOf(ConfigurationService)}.{NameOf(GetConfigValue)} START")

            SyncLock _configReloadLock
                ' Nested settings use colon-separated keys, e.g. "Section:Name".
                Dim value As String = _config.GetSection(key).Value
                ' Missing, empty or non-integer values, or values outside the Integer range, return
                ' defaultValue.
                Dim parsed As Integer
                If Not String.IsNullOrEmpty(value) AndAlso Integer.TryParse(value, parsed) Then
                    Return parsed
                Else
                    Return defaultValue
                End If
            End SyncLock
        End Function

    End Class
End Namespace
