''' <summary>
''' Checks the TelvaLin agenda against appointment lines written to a PIM store file, each holding
''' kind, start, end, subject, a flag and a recurrence. Results are read through getAppointments on
''' the appList field, the field LoadAndWait is given when loading, rather than from pixels.
''' Message-box texts are captured to tell a locked widget's replies from an unlocked one's.
''' </summary>
Public Class Part008Tests
    Private Shared Function LoadAgenda(ByVal unlocked As Boolean) As Object
        Return Host.LoadAndWait("TelvaLin", unlocked, "appList")
    End Function

    ''' <summary>
    ''' day is an offset from today, and subjects keep the order getAppointments returns; a day that
    ''' yields Nothing cannot be passed here, because Cast needs a list.
    ''' </summary>
    Private Shared Function Subjects(ByVal agenda As Object, ByVal day As Integer) As String
        Dim list As ArrayList = Host.GetField(agenda, "appList").getAppointments(Today.AddDays(day))
        Return String.Join(",", list.Cast(Of Object).Select(Function(a) CStr(a.Subject)))
    End Function

    <Fact>
    Public Sub ShowsTheDayOneAppointmentAtATimeAndOpensIt()
        ' Both appointments are under way now; Running ends at +30 minutes and Second at +40,
        ' matching the expected order.
        Stores.PimStore("appointment|" & Stores.At(Now.AddMinutes(-30)) & "|" & Stores.At(Now.AddMinutes(30)) & "|Running|no|none",
                        "appointment|" & Stores.At(Now.AddMinutes(-30)) & "|" & Stores.At(Now.AddMinutes(40)) & "|Second|no|none")
        Dim agenda As Object = LoadAgenda(True)
        Assert.Equal("Running,Second", Subjects(agenda, 0))
        Assert.Equal(0, Host.GetField(agenda, "selectedAppointmentIndex"))
        ' A tap 12 pixels in from the corner at (460, 150) selects the next appointment, and a tap
        ' 12 pixels from the left edge at the same height moves the selection back.
        Host.Tap(agenda, 460 - 12, 150 - 12)
        Host.Draw(agenda)
        Assert.Equal(1, Host.GetField(agenda, "selectedAppointmentIndex"))
        ' A tap at (60, 36) opens the selected appointment with one message starting with its
        ' subject, while the DATE area raises none.
        Assert.StartsWith("Second", Assert.Single(Host.MessageBoxes(Sub() Host.Tap(agenda, 60, 36))))
        Assert.Empty(Host.MessageBoxes(Sub() Host.TapId(agenda, "DATE")))
        Host.Tap(agenda, 12, 150 - 12)
        Host.Draw(agenda)
        Assert.Equal(0, Host.GetField(agenda, "selectedAppointmentIndex"))
    End Sub

    <Fact>
    Public Sub AnAppointmentAddedToTheStoreFileByAnotherProgramShowsAfterAnUpdate()
        Dim store As String = Stores.PimStore("appointment|" & Stores.At(Now.AddMinutes(-30)) & "|" & Stores.At(Now.AddMinutes(30)) & "|Running|no|none")
        Dim agenda As Object = LoadAgenda(True)
        ' Another writer appends Added after the load; it shows only after UPDATE is tapped and
        ' the agenda redraws.
        IO.File.AppendAllLines(store, {"appointment|" & Stores.At(Now.AddMinutes(-30)) & "|" & Stores.At(Now.AddMinutes(40)) & "|Added|no|none"})
        Host.TapId(agenda, "UPDATE")
        Host.DrawUntil(agenda, Function() Subjects(agenda, 0) = "Running,Added")
        Assert.Equal("Running,Added", Subjects(agenda, 0))
    End Sub

    <Fact>
    Public Sub ASkinMissingAnImageIsReportedOnceNotOnEachDraw()
        Stores.WithSettings("TelvaLin", {"skin=missing"}, Sub()
                                                              Dim agenda As Object = Nothing
                                                              Assert.Single(Host.MessageBoxes(Sub() agenda = Host.Load("TelvaLin", True)))
                                                              Assert.Empty(Host.MessageBoxes(Sub() Host.Draw(agenda)))
                                                          End Sub)
    End Sub

    <Fact>
    Public Sub LockedEveryTapOnlyShowsTheUnlockMessage()
        Stores.PimStore("appointment|" & Stores.At(Now.AddMinutes(-30)) & "|" & Stores.At(Now.AddMinutes(30)) & "|Running|no|none")
        Dim agenda As Object = LoadAgenda(False)
        Assert.StartsWith("Please visit", Assert.Single(Host.MessageBoxes(Sub() Host.Tap(agenda, 60, 36))))
        Assert.Equal("Running", Subjects(agenda, 0))
    End Sub

    <Fact>
    Public Sub AppointmentsLandOnTheirDaysRecurringAndAllDayOnesIncluded()
        ' Daily spans 0:00 to 23:59 (1439 minutes) a week ago and recurs daily, Weekly is tomorrow
        ' at 9:00, Holiday is flagged yes from two to three days ahead, and Past was yesterday and
        ' is never listed.
        Stores.PimStore("appointment|" & Stores.At(Today.AddDays(-7)) & "|" & Stores.At(Today.AddDays(-7).AddMinutes(1439)) & "|Daily|no|daily",
                        "appointment|" & Stores.At(Today.AddDays(1).AddHours(9)) & "|" & Stores.At(Today.AddDays(1).AddHours(10)) & "|Weekly|no|weekly",
                        "appointment|" & Stores.At(Today.AddDays(2)) & "|" & Stores.At(Today.AddDays(3)) & "|Holiday|yes|none",
                        "appointment|" & Stores.At(Today.AddDays(-1).AddHours(9)) & "|" & Stores.At(Today.AddDays(-1).AddHours(10)) & "|Past|no|none")
        Dim agenda As Object = LoadAgenda(True)
        Assert.Equal("Daily", Subjects(agenda, 0))
        Assert.Equal("Daily,Weekly", Subjects(agenda, 1))
        Assert.Equal({"Daily", "Holiday"}, Subjects(agenda, 2).Split(","c).OrderBy(Function(s) s))
        Assert.Equal("Daily", Subjects(agenda, 4))
        ' Five days ahead gives Nothing even though Daily recurs, while four days ahead still
        ' lists it.
        Assert.Null(Host.GetField(agenda, "appList").getAppointments(Today.AddDays(5)))
    End Sub

    <Fact>
    Public Sub TwelveHourTimesMarkMorningAndAfternoon()
        Dim agenda As Object = Host.Load("TelvaLin")
        Assert.Equal("12:00a", agenda.formatTime(Today, "hh:mm"))
        ' 719.9 minutes is 11:59:54, shown as 11:59a with the seconds dropped, while 795 minutes
        ' with HH:mm stays 24-hour as 13:15 with no suffix.
        Assert.Equal("11:59a", agenda.formatTime(Today.AddMinutes(719.9), "hh:mm"))
        Assert.Equal("12:00p", agenda.formatTime(Today.AddHours(12), "hh:mm"))
        Assert.Equal("13:15", agenda.formatTime(Today.AddMinutes(795), "HH:mm"))
    End Sub
End Class
