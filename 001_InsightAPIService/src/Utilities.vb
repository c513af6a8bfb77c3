''' <summary>Date conversions shared by the data layer and the routes. Unix times are whole seconds since 1970-01-01.</summary>
Public Class Utilities

    Private Shared ReadOnly _UnixEpoch As New DateTime(1970, 1, 1)

    ''' <summary>The date as SQL takes it in CAST(... AS DATETIME), e.g. "2026-12-01 08:30:00".</summary>
    Public Shared Function GetFormattedDate(value As DateTime) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function GetUnixTime(value As DateTime) As Long
        Return CLng(Math.Floor((value - _UnixEpoch).TotalSeconds))
    End Function

    Public Shared Function GetDateFromUnixTime(unixTime As Long) As DateTime
        Return _UnixEpoch.AddSeconds(unixTime)
    End Function

End Class
