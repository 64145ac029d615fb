''' <summary>The part of an export's period that falls in one calendar month.</summary>
Public Class DateInMonth
    Public Property StartDate As Date
    Public Property EndDate As Date
End Class

Public Module ClassDateFunction

    ''' <summary>
    ''' Adds to monthlist the period from startDate to endDate cut at calendar-month boundaries:
    ''' the first piece starts at startDate, each later one on the 1st at 00:00:00, each piece but
    ''' the last ends on its month's last second, and the last ends at endDate.
    ''' </summary>
    Public Sub GetMonthStr(startDate As Date, endDate As Date, monthlist As List(Of DateInMonth))
        Dim pieceStart = startDate
        While pieceStart <= endDate
            Dim nextMonth = New Date(pieceStart.Year, pieceStart.Month, 1).AddMonths(1)
            Dim pieceEnd = nextMonth.AddSeconds(-1)
            If pieceEnd > endDate Then pieceEnd = endDate
            monthlist.Add(New DateInMonth With {.StartDate = pieceStart, .EndDate = pieceEnd})
            pieceStart = nextMonth
        End While
    End Sub
End Module
