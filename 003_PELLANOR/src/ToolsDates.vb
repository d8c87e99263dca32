Partial Public Class Tools

    ''' <summary>
    ''' A date (a delivery date on picking lists) told relative to now: "I dag", "I morgen" or
    ''' "I går", the weekday name within the coming week, else the short date; the time of day
    ''' follows unless it is midnight.
    ''' </summary>
    Public Shared Function FormatDateTime(ByVal value As Date, ByVal now As Date) As String
        Dim days As Integer = CInt((value.Date - now.Date).TotalDays)
        Dim text As String
        Select Case days
            Case 0 : text = "I dag"
            Case 1 : text = "I morgen"
            Case -1 : text = "I går"
            Case 2 To 6 : text = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(value.DayOfWeek)
            Case Else : text = value.ToShortDateString
        End Select
        If value.TimeOfDay <> TimeSpan.Zero Then text &= " " & value.ToShortTimeString
        Return text
    End Function
End Class
