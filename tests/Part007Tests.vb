Imports System.Globalization
Imports System.Reflection
Imports Microsoft.Win32

Public Class Part007Tests
    ''' <summary>
    ''' Copies WMDClockPlus's settings.txt into a new temporary file, removing every line whose key
    ''' matches a change before appending that change. For example, useZalsaTra=yes replaces any
    ''' existing useZalsaTra= line, and passing no changes gives a plain copy.
    ''' </summary>
    Private Shared Function Settings(ParamArray changes() As String) As String
        Dim lines As List(Of String) = IO.File.ReadAllLines(Path.Combine(Host.Widgets, "WMDClockPlus", "settings.txt")).ToList()
        For Each change As String In changes
            lines.RemoveAll(Function(l) l.StartsWith(change.Split("="c)(0) & "="))
            lines.Add(change)
        Next
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    Private Shared Function Pixel(ByVal clock As Object, ByVal id As String) As Color
        Dim bmp As Bitmap = Host.Draw(clock)
        ' After a fresh draw, samples the pixel 3 in from the top-left corner of the last area
        ' recorded with the given id.
        Dim area As Rectangle = Host.Areas(clock).Last(Function(a) a.Item1 = id).Item2
        Return bmp.GetPixel(area.X + 3, area.Y + 3)
    End Function

    <Fact>
    Public Sub StatusIconsFollowTheDeviceAndTheProfileTapCyclesTheRinger()
        ' DeviceState returns the state file path, which is read back below to see what each tap
        ' wrote.
        Dim state As String = Host.DeviceState("WiFiStatePowerOn=True", "WiFiStateConnected=True", "RingerSoundType=0", "MessagingSmsUnread=2")
        Dim clock As Object = Host.Load("WMDClockPlus", settings:=Settings())
        Assert.True(Host.Near(Pixel(clock, "WIFI"), Color.FromArgb(&H20, &HA0, &H50)))
        Assert.True(Host.Near(Pixel(clock, "PROFILE"), Color.FromArgb(&H30, &HC0, &H30)))
        ' CUSTOM0's area tag is the string \Windows\notes.exe;-new, coming from the unchanged
        ' settings.
        Assert.Contains(Host.Areas(clock), Function(a) a.Item1 = "CUSTOM0" And CStr(a.Item3) = "\Windows\notes.exe;-new")
        ' Starting from RingerSoundType=0, each PROFILE tap writes the next type, cycling through
        ' 2, 3 and back to 0.
        For Each ringer As Integer In {2, 3, 0}
            Host.TapId(clock, "PROFILE")
            Assert.Contains("RingerSoundType=" & ringer, IO.File.ReadAllText(state))
        Next
        ' Rewrites the state from outside the clock; after a wait of just over a second, the
        ' redraw must show WiFi in grey and the profile in the colour for RingerSoundType=3.
        IO.File.WriteAllLines(state, {"WiFiStatePowerOn=False", "RingerSoundType=3"})
        Threading.Thread.Sleep(1100)
        Host.Draw(clock)
        Assert.True(Host.Near(Pixel(clock, "WIFI"), Color.FromArgb(&H50, &H50, &H50)))
        Assert.True(Host.Near(Pixel(clock, "PROFILE"), Color.FromArgb(&HC0, &H30, &H30)))
        ' The SMS tap raises no message, and LastTime holds the current time formatted as HH.mm.
        Assert.Empty(Host.MessageBoxes(Sub() Host.TapId(clock, "SMS")))
        Assert.Equal(Format(Now, "HH.mm"), Host.GetField(clock, "LastTime"))
    End Sub

    <Fact>
    Public Sub LockedTheUnlockLineAnswersATap()
        Host.DeviceState()
        Dim clock As Object = Host.Load("WMDClockPlus", settings:=Settings())
        Host.Draw(clock)
        Assert.Single(Host.MessageBoxes(Sub() Host.TapId(clock, "UNLOCK_INFO")))
    End Sub

    Private Shared Function NextAlarm(ByVal clock As Object) As String
        ' getNextAlarm is non-public, so it is invoked by reflection with no arguments.
        Return clock.GetType().GetMethod("getNextAlarm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(clock, Nothing)
    End Function

    <Fact>
    Public Sub TheNextAlarmIsReadFromKlaxonOrGAlarmInTwelveHourTime()
        Host.DeviceState()
        Dim clock As Object = Host.Load("WMDClockPlus", settings:=Settings())
        Dim culture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' en-US fixes both the text that alarm.ToString() writes to the registry and the ddd day
        ' name; the Finally block restores the thread's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Dim alarm As Date = Today.AddDays(2).AddHours(19.5)
        Try
            Using klaxon As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Klaxon")
                klaxon.SetValue("NextScheduledAlarmTime", alarm.ToString())
                klaxon.SetValue("NextScheduledAlarm", "a1")
                ' NextScheduledAlarm names subkey a1, which is marked Enabled, and
                ' NextScheduledAlarmTime holds the alarm as text: two days ahead at 19:30, shown
                ' as the day name and 7:30p.
                klaxon.CreateSubKey("a1").SetValue("Enabled", 1)
            End Using
            Assert.Equal(alarm.ToString("ddd") & " 7:30p", NextAlarm(clock))

            ' Pointing alarmExe at galarm.exe switches the clock to the G-Alarm keys. Their
            ' one-time alarm, in yyyy.M.d.H.m.s layout, is 12 hours earlier, 7:30 the same day, so
            ' the result becomes 7:30a.
            Host.SetField(clock, "alarmExe", "\Windows\galarm.exe")
            Using gAlarm As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\ageye\G-Alarm")
                gAlarm.SetValue("NextAlarmID", "g1")
                Using one As RegistryKey = gAlarm.CreateSubKey("g1")
                    one.SetValue("AlarmType", "1")
                    one.SetValue("Active", "True")
                    one.SetValue("OneTime", alarm.AddHours(-12).ToString("yyyy.M.d.H.m.s"))
                End Using
            End Using
            Assert.Equal(alarm.ToString("ddd") & " 7:30a", NextAlarm(clock))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            ' Passing False lets DeleteSubKeyTree skip a key that was never created instead of
            ' throwing.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Klaxon", False)
            Registry.CurrentUser.DeleteSubKeyTree("Software\ageye", False)
        End Try
    End Sub

    <Fact>
    Public Sub ZalsaTrasWeatherShowsUnderTheClockAndItsPanelOpensAndCloses()
        Dim saved As String = Path.Combine(Host.Widgets, "ZalsaTra", "london.txt")
        IO.File.WriteAllLines(saved, {"city=London", "date=" & Stores.At(Now), "currentIcon=rain", "currentTemperature=7", "forecastDays=2",
                                      "forecast1.date=" & Today.ToString("yyyy-MM-dd"), "forecast1.high=9", "forecast2.date=" & Today.AddDays(1).ToString("yyyy-MM-dd"), "forecast2.day=Wednesday", "forecast2.icon=snow"})
        Try
            Host.DeviceState()
            Dim clock As Object = Host.Load("WMDClockPlus", unlocked:=True, settings:=Settings("useZalsaTra=yes"))
            Host.Draw(clock)
            Assert.Equal("London", Host.GetField(clock, "zalsaTraInfo").city)
            ' Tapping the second forecast day's panel area leaves previousPanel at 4 after the
            ' redraw; PANEL_BACK then returns showPanel to 0 and the CLOCK area is drawn again.
            Host.TapId(clock, "WMD_WEATHER_PANEL2")
            Host.Draw(clock)
            Assert.Equal(4, Host.GetField(clock, "previousPanel"))
            Host.TapId(clock, "PANEL_BACK")
            Host.Draw(clock)
            Assert.Equal(0, Host.GetField(clock, "showPanel"))
            Assert.Contains(Host.Areas(clock), Function(a) a.Item1 = "CLOCK")
        Finally
            IO.File.Delete(saved)
        End Try
    End Sub

    <Fact>
    Public Sub GorapsWeatherShowsUnderTheClockAndItsPanelsOpen()
        Using New GorapsData()
            Host.DeviceState()
            Dim clock As Object = Host.Load("WMDClockPlus", unlocked:=True, settings:=Settings())
            Host.Draw(clock)
            ' With the settings unchanged, the weather comes from GorapsData, updated at 12:10
            ' today. WEATHER_TODAY1 and then WEATHER_FORECAST leave previousPanel at 3 and 2, and
            ' PANEL_BACK brings showPanel back to 0.
            Assert.Equal(Today.AddHours(12).AddMinutes(10), Host.GetField(clock, "weather").getUpdateTime())
            Host.TapId(clock, "WEATHER_TODAY1")
            Host.Draw(clock)
            Assert.Equal(3, Host.GetField(clock, "previousPanel"))
            Host.TapId(clock, "WEATHER_FORECAST")
            Host.Draw(clock)
            Assert.Equal(2, Host.GetField(clock, "previousPanel"))
            Host.TapId(clock, "PANEL_BACK")
            Host.Draw(clock)
            Assert.Equal(0, Host.GetField(clock, "showPanel"))
        End Using
    End Sub
End Class
