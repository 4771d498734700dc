Imports System.Reflection

Public Class Part003Tests
    ''' <summary>
    ''' Evaluated once, when the class's shared fields are initialised, not once per test.
    ''' </summary>
    Private Shared ReadOnly Tomorrow As Date = Today.AddDays(1)

    Private Shared Function LoadAgenda(ByVal unlocked As Boolean) As Object
        Return Host.LoadAndWait("WMDAgenda", unlocked, "appList")
    End Function

    Private Shared Function Store(ParamArray lines() As String) As String
        Return Stores.PimStore(lines)
    End Function

    ''' <summary>
    ''' Builds one store line from kind, start, end, subject, a yes/no flag and a recurrence name,
    ''' joined by "|"; a completed task shows as yes in the flag field.
    ''' </summary>
    Private Shared Function Item(ByVal kind As String, ByVal first As Date, ByVal second As Date, ByVal subject As String, Optional ByVal flag As String = "no", Optional ByVal recurrence As String = "none") As String
        Return kind & "|" & Stores.At(first) & "|" & Stores.At(second) & "|" & subject & "|" & flag & "|" & recurrence
    End Function

    ''' <summary>The subjects drawn as appointments on the day, top to bottom.</summary>
    Private Shared Function Drawn(ByVal agenda As Object, ByVal day As Date) As String
        ' Keeps areas whose id starts with APP_ but not APP_DELETE (those ids share the prefix)
        ' and whose tagged appointment starts on the day; Item2 is the drawn rectangle whose Y
        ' sets the order, and no match yields an empty string.
        Return String.Join(",", Host.Areas(agenda).Where(Function(a) a.Item1.StartsWith("APP_") And Not a.Item1.StartsWith("APP_DELETE") AndAlso a.Item3.Start.Date = day) _
                                                   .OrderBy(Function(a) a.Item2.Y).Select(Function(a) CStr(a.Item3.Subject)))
    End Function

    ''' <summary>
    ''' Redraws for up to five seconds until an area id starting with the prefix appears; on timeout
    ''' it just returns, so the following tap or assertion fails.
    ''' </summary>
    Private Shared Sub DrawUntil(ByVal agenda As Object, ByVal id As String)
        Dim until As Date = Now.AddSeconds(5)
        Do
            Host.Draw(agenda)
        Loop Until Host.Areas(agenda).Any(Function(a) a.Item1.StartsWith(id)) Or Now > until
    End Sub

    <Fact>
    Public Sub EachDayListsItsAppointmentsInTimeOrder()
        ' Daily starts a week ago at 7:00 and recurs daily, Weekly starts tomorrow at 12:00, and
        ' Holiday, flagged yes, runs from midnight two days ahead to midnight three days ahead.
        Store(Item("appointment", Tomorrow.AddHours(15), Tomorrow.AddHours(16), "Later"),
              Item("appointment", Tomorrow.AddHours(9), Tomorrow.AddHours(10), "Soon"),
              Item("appointment", Today.AddDays(-7).AddHours(7), Today.AddDays(-7).AddHours(7.5), "Daily", "no", "daily"),
              Item("appointment", Tomorrow.AddDays(1), Tomorrow.AddDays(2), "Holiday", "yes"),
              Item("appointment", Tomorrow.AddHours(12), Tomorrow.AddHours(13), "Weekly", "no", "weekly"))
        Dim agenda As Object = LoadAgenda(True)
        ' Tomorrow sorts by start: Daily 7:00, Soon 9:00, Weekly 12:00, Later 15:00. Two days
        ' ahead Holiday is drawn above Daily, and three days ahead only Daily is left, since
        ' Holiday ends at that midnight and Weekly does not recur within the week.
        Assert.Equal("Daily,Soon,Weekly,Later", Drawn(agenda, Tomorrow))
        Assert.Equal("Holiday,Daily", Drawn(agenda, Tomorrow.AddDays(1)))
        Assert.Equal("Daily", Drawn(agenda, Tomorrow.AddDays(2)))
        ' With "hh:mm", formatTime writes 12-hour time with an a or p suffix: midnight is 12:00a
        ' and 12.5 hours later is 12:30p.
        Assert.Equal("12:00a", agenda.formatTime(Today, "hh:mm"))
        Assert.Equal("12:30p", agenda.formatTime(Today.AddHours(12.5), "hh:mm"))
    End Sub

    <Fact>
    Public Sub LockedTheAgendaShowsAndEveryTapAsksToUnlock()
        Store(Item("appointment", Tomorrow.AddHours(9), Tomorrow.AddHours(10), "Soon"), Item("task", Today, Tomorrow, "Report"))
        Dim agenda As Object = LoadAgenda(False)
        Assert.Equal("Soon", Drawn(agenda, Tomorrow))
        ' While locked, appointments are still drawn but no task or month-calendar areas are
        ' offered, and tapping any appointment area raises exactly one unlock message.
        Assert.DoesNotContain(Host.Areas(agenda), Function(a) a.Item1.StartsWith("TASK") Or a.Item1 = "MONTH_CALENDAR")
        Assert.StartsWith("Please visit", Assert.Single(Host.MessageBoxes(Sub() Host.TapId(agenda, "APP_", Function(id, info) True))))
    End Sub

    <Fact>
    Public Sub TasksAreTickedAddedAndDeletedThroughTheirView()
        Dim file As String = Store(Item("task", Today, Tomorrow, "Report"), Item("task", Today, Tomorrow, "Shopping"))
        Dim agenda As Object = LoadAgenda(True)
        ' Ticking Report's complete box writes yes into the flag field that follows its subject in
        ' the store file.
        Host.TapId(agenda, "TASK_COMPLETE", Function(id, t) t.Subject = "Report")
        Assert.Contains("|Report|yes|", IO.File.ReadAllText(file))
        Host.TapId(agenda, "FULL_TASKS")
        Host.Draw(agenda)
        ' FULL_TASKS sets currentView to 2 once the agenda has redrawn; BACK later returns it to
        ' 1.
        Assert.Equal(2, Host.GetField(agenda, "currentView"))
        ' NEW_TASK raises one message whose first line, up to the carriage return, is Edit, and
        ' stores a new task named Edit with its flag set to no.
        Assert.Equal("Edit", Assert.Single(Host.MessageBoxes(Sub() Host.TapId(agenda, "NEW_TASK"))).Split(vbCr)(0))
        Assert.Contains("|Edit|no|", IO.File.ReadAllText(file))
        ' Deleting takes two taps with a redraw between them: TASK_DELETE on Shopping, then the
        ' confirmation area drawn after it.
        Host.TapId(agenda, "TASK_DELETE", Function(id, t) t.Subject = "Shopping")
        Host.Draw(agenda)
        Host.TapId(agenda, "TASK_DELETE_CONFIRMATION")
        Assert.DoesNotContain("Shopping", IO.File.ReadAllText(file))
        DrawUntil(agenda, "BACK")
        Host.TapId(agenda, "BACK")
        Host.Draw(agenda)
        Assert.Equal(1, Host.GetField(agenda, "currentView"))
    End Sub

    <Fact>
    Public Sub AnAppointmentFromAnEarlierDayIsDeletedAfterConfirmation()
        ' Trip started yesterday at 9:00 and ends two days ahead, so today's list holds it
        ' although it began on an earlier day.
        Dim file As String = Store(Item("appointment", Today.AddDays(-1).AddHours(9), Today.AddDays(2), "Trip"))
        Dim agenda As Object = LoadAgenda(True)
        ' Tapping the appointment itself, not its APP_DELETE area, raises one message starting
        ' with its subject.
        Assert.StartsWith("Trip", Assert.Single(Host.MessageBoxes(Sub() Host.TapId(agenda, "APP_", Function(id, a) Not id.StartsWith("APP_DELETE")))))
        Host.TapId(agenda, "APP_DELETE", Function(id, a) a.Subject = "Trip")
        Host.Draw(agenda)
        Host.TapId(agenda, "APP_DELETE_CONFIRMATION")
        Assert.DoesNotContain("Trip", IO.File.ReadAllText(file))
        Host.Draw(agenda)
        ' Once the store is emptied, no APP_ area of any kind is drawn after the confirmation.
        Assert.DoesNotContain(Host.Areas(agenda), Function(a) a.Item1.StartsWith("APP_"))
    End Sub

    <Fact>
    Public Sub TheMonthPanelStartsOnTheFirstsWeekdayAndMarksAppointmentDays()
        Dim lastDay As New Date(Today.Year, Today.Month, Date.DaysInMonth(Today.Year, Today.Month))
        ' The only appointment falls on the month's last day (for example the 31st in a 31-day
        ' month), so getMonthAppointments must return just that day number.
        Store(Item("appointment", lastDay.AddHours(10), lastDay.AddHours(11), "Month end"))
        Dim agenda As Object = LoadAgenda(True)
        Host.TapId(agenda, "MONTH_CALENDAR")
        Host.Draw(agenda)
        Dim panel As Object = Host.GetField(agenda, "panelMonthCal")
        Dim first As Rectangle = Host.Areas(agenda).First(Function(a) a.Item1 = "DAY_1").Item2
        ' The CALENDAR_ header in DAY_1's X column carries a weekday index after its 9-character
        ' prefix. Since WEEKDAYS(0) is MON, a month that begins on a Monday must put DAY_1 under
        ' CALENDAR_0. ToString("ddd") follows the current culture, so the comparison relies on its
        ' abbreviations matching WEEKDAYS.
        Dim column As String = Host.Areas(agenda).First(Function(a) a.Item1.StartsWith("CALENDAR_") And a.Item2.X = first.X).Item1
        Dim weekdays() As String = Host.GetField(panel, "WEEKDAYS")
        Assert.Equal(UCase(New Date(Today.Year, Today.Month, 1).ToString("ddd")), weekdays(CInt(column.Substring(9))))
        Assert.Equal("MON", weekdays(0))
        ' getMonthAppointments is non-public, so it is reached by reflection with a new
        ' OutlookSession, the month, the year, Nothing and an empty string; it returns the marked
        ' days as an ArrayList of day numbers.
        Dim days As ArrayList = panel.GetType().GetMethod("getMonthAppointments", BindingFlags.Instance Or BindingFlags.NonPublic) _
                                     .Invoke(panel, {New Microsoft.WindowsMobile.PocketOutlook.OutlookSession(), Today.Month, Today.Year, Nothing, ""})
        Assert.Equal({lastDay.Day}, days.Cast(Of Integer))
        Host.TapId(agenda, "NEXT_MONTH")
        Host.Draw(agenda)
        ' NEXT_MONTH moves currentMonth one month on; comparing against Today.AddMonths(1).Month
        ' makes December wrap to 1.
        Assert.Equal(Today.AddMonths(1).Month, Host.GetField(panel, "currentMonth").Month)
        Host.TapId(agenda, "CLOSE_PANEL")
        ' CLOSE_PANEL resets currentPanel to 0 without waiting for a draw; reopening the calendar
        ' and tapping DAY_1 then raises no message.
        Assert.Equal(0, Host.GetField(agenda, "currentPanel"))
        Host.Draw(agenda)
        Host.TapId(agenda, "MONTH_CALENDAR")
        Host.Draw(agenda)
        Assert.Empty(Host.MessageBoxes(Sub() Host.TapId(agenda, "DAY_1")))
    End Sub

    <Fact>
    Public Sub ZalsaTrasSavedWeatherShowsUnderTheDaysAndOpensItsPanel()
        Dim saved As String = Path.Combine(Host.Widgets, "ZalsaTra", "london.txt")
        ' Writes a saved ZalsaTra forecast for tomorrow with a high of 1 into the widgets folder;
        ' the Finally block deletes it so no other test reads it.
        IO.File.WriteAllLines(saved, {"city=London", "date=" & Stores.At(Now), "forecastDays=1", "forecast1.date=" & Tomorrow.ToString("yyyy-MM-dd"), "forecast1.icon=snow", "forecast1.high=1"})
        Try
            Store()
            Dim agenda As Object = LoadAgenda(True)
            DrawUntil(agenda, "WMD_WEATHER_DETAILS")
            ' The details area id ends with the day of the month, so tapping tomorrow's area opens
            ' panel 1 with that day's high of 1.
            Host.TapId(agenda, "WMD_WEATHER_DETAILS" & Tomorrow.Day)
            Assert.Equal(1, Host.GetField(agenda, "currentPanel"))
            Assert.Equal("1", Host.GetField(agenda, "showPanelInfo").dayHigh)
        Finally
            IO.File.Delete(saved)
        End Try
    End Sub

    <Fact>
    Public Sub GorapsWeatherShowsUnderTheDaysAndOpensItsPanel()
        Using New GorapsData()
            Store()
            ' The settings apply only inside the callback. With useZalsaTra=no, the weather field
            ' must carry the GorapsData values: an update time of 12:10 today and the short string
            ' Cloudy 7.
            Stores.WithSettings("WMDAgenda", {"showWeather=yes", "useZalsaTra=no", "maxDays=3"},
                Sub()
                    Dim agenda As Object = LoadAgenda(True)
                    DrawUntil(agenda, "WEATHER_DETAILS")
                    Dim weather As Object = Host.GetField(agenda, "weather")
                    Assert.Equal(Today.AddHours(12).AddMinutes(10), weather.getUpdateTime())
                    Assert.Equal("Cloudy 7", Host.GetField(weather, "_shortString1"))
                    Host.TapId(agenda, "WEATHER_DETAILS" & Today.Day)
                    Assert.Equal(1, Host.GetField(agenda, "currentPanel"))
                End Sub)
        End Using
    End Sub
End Class
