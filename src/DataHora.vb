''' <summary>
''' Gives the current date and time in the E. South America Standard Time zone, and that zone's
''' offset from UTC as a whole-hour string.
''' </summary>
Public Class DataHora
    Public Shared Function Now() As Date
        Dim inputDateTime As DateTime = DateTime.UtcNow
        Dim outputDateTime As DateTime = TimeZoneInfo.ConvertTime(inputDateTime, TimeZoneInfo.FindSystemTimeZoneById("E. South America Standard Time"))
        Now = outputDateTime
    End Function

    Public Shared Function GMT() As String
        GMT = Math.Round(DataHora.Now.Subtract(DateTime.UtcNow).TotalHours) & ":00"
    End Function
End Class
