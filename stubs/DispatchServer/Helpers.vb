' Stand-in for the dispatch server's client library: its helper functions.
Namespace ELROREX.Leitstelle.API.Helpers
    Public Class Funktionen
        ''' <summary>
        ''' The number with at least two digits, 7 as "07".
        ''' </summary>
        Public Shared Function LeadingZero(n As Integer) As String
            Return n.ToString("00")
        End Function

        Public Shared Function GetDayOfWeekString(day As DayOfWeek) As String
            Return {"Sonntag", "Montag", "Dienstag", "Mittwoch", "Donnerstag", "Freitag", "Samstag"}(day)
        End Function
    End Class
End Namespace
