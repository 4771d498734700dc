Imports System.IO
Imports System.Reflection

Partial Public Class Widget

    ''' <summary>
    ''' Sets what LoadWidget fills in: the widget and gfx folders, the 26 daylight-saving slots, room
    ''' for 12 cities and the GMT offset of each known city name.
    ''' </summary>
    Public Sub New()
        DirWidget = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        BaseDirGfx = DirWidget & "/gfx"
        ReDim daylightSavings(MAX_DAYLIGHTSAVINGS_ITEMS)
        ReDim cities(11)
        gmtOffset = New Collection
    End Sub

    Partial Private Class DaylightSavingsInfo

        ''' <summary>
        ''' Sets startDate and endDate to the daylight-saving window that has not ended yet: this year's,
        ''' else next year's. A rule that starts later in the year than it ends spans the new year, so
        ''' its window starts in one year and ends in the next. An unreadable rule leaves MinValue.
        ''' </summary>
        Public Sub calculateDates()
            Dim year As Date = Now
            For i As Integer = 0 To 1
                startDate = convertToDate(year, startInfo)
                endDate = convertToDate(year, endInfo)
                If startDate = Date.MinValue Or endDate = Date.MinValue Then Return

                If endDate < startDate Then
                    If Now < endDate Then
                        startDate = convertToDate(year.AddYears(-1), startInfo)
                    Else
                        endDate = convertToDate(year.AddYears(1), endInfo)
                    End If
                End If

                If endDate >= Now Then Return
                year = year.AddYears(1)
            Next
        End Sub

    End Class

End Class
