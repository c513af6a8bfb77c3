' Stand-in for the external library's configuration access (VIConfig, VI.GetConnectionString) and
' the conversion helpers the data readers call (VI.CDateDB, VI.ConvertUSDateTimeString).
' Registry mode reads HKEY_LOCAL_MACHINE\<key path>; under Mono the registry is kept on disk
' (/etc/mono/registry, or the folder MONO_REGISTRY_PATH names).
Imports System.Globalization
Imports Microsoft.Win32

Public Class VIConfig

    Public Enum ConfigSource
        Registry
    End Enum

    Friend Shared Source As ConfigSource = ConfigSource.Registry
    Friend Shared KeyPath As String = ""

    ''' <summary>Where later VI.GetConnectionString calls read: the registry key under HKEY_LOCAL_MACHINE.</summary>
    Public Shared Sub SetConfigMode(source As ConfigSource, keyPath As String, configFile As String)
        VIConfig.Source = source
        VIConfig.KeyPath = keyPath
    End Sub

End Class

Partial Public Module VI

    ''' <summary>
    ''' The named value of the configured registry key, with the connection timeout (seconds) added
    ''' when the string sets none; "" when the key or value is missing.
    ''' </summary>
    Public Function GetConnectionString(name As String, timeout As Integer) As String
        Using key = Registry.LocalMachine.OpenSubKey(VIConfig.KeyPath)
            Dim value = If(key Is Nothing, "", Convert.ToString(key.GetValue(name, "")))
            If value = "" OrElse timeout <= 0 OrElse value.IndexOf("Timeout", StringComparison.OrdinalIgnoreCase) >= 0 Then Return value
            Return value.TrimEnd(";"c) & ";Default Timeout=" & timeout & ";"
        End Using
    End Function

    ''' <summary>A database value as a Date: DBNull or Nothing give Date.MinValue.</summary>
    Public Function CDateDB(value As Object) As Date
        If value Is Nothing OrElse value Is DBNull.Value Then Return Date.MinValue
        Return Convert.ToDateTime(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The date as US date text, month first: "MM/dd/yyyy HH:mm:ss".</summary>
    Public Function ConvertUSDateTimeString(value As Date) As String
        Return value.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

End Module
