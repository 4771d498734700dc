Imports System.Reflection

Public Class Part013Tests
    ' Four clocks a page: 110x70 tiles, 5 apart; the arrows at the bottom corners.
    Private Shared ReadOnly RightArrow As New Point(204, 172)

    <Fact>
    Public Sub ClocksPageThroughTheCitiesAndATapTellsTheZone()
        Dim clock As Object = Host.Load("WMDWorldClock", unlocked:=True)
        Host.Draw(clock)
        Dim cities() As Object = Host.GetField(clock, "cities")
        Dim utc As Date = Now.ToUniversalTime()
        Dim paris As Date = cities(1).getDate(utc)
        ' The second city must read UTC plus 1 hour, or plus 2 while its daylight saving is on.
        Assert.Equal(utc.AddHours(If(cities(1).isDaylightSavingsTime, 2, 1)), paris)
        Assert.Equal(8, Host.GetField(clock, "numCities"))
        ' A page holds four clocks, so the next page starts at city 4.
        Host.Tap(clock, RightArrow.X, RightArrow.Y)
        Host.Draw(clock)
        Assert.Equal(4, Host.GetField(clock, "currentCityIndex"))
        ' A top tile of the second page shows one message box with the city's name, its offset and
        ' the start of its daylight saving.
        Dim sydney As String = Assert.Single(Host.MessageBoxes(Sub() Host.Tap(clock, 170, 40)))
        Assert.StartsWith("Sydney" & vbCrLf & "- GMT+10" & vbCrLf & "- Daylight savings: " & vbCrLf & "  - start: ", sydney)
        ' The tile below it reports "none" for daylight saving.
        Assert.EndsWith("none", Assert.Single(Host.MessageBoxes(Sub() Host.Tap(clock, 170, 115))))
        Host.Tap(clock, 20, 172)
        Host.Draw(clock)
        Assert.Equal(0, Host.GetField(clock, "currentCityIndex"))
    End Sub

    <Fact>
    Public Sub WithLoggingDeclinedTheClocksStillLoad()
        ' The same settings with debugLevel forced to 4, which must raise exactly one message box
        ' while the widget loads.
        Dim lines() As String = IO.File.ReadAllLines(Path.Combine(Host.Widgets, "WMDWorldClock", "settings.txt")).Select(Function(l) If(l.StartsWith("debugLevel="), "debugLevel=4", l)).ToArray()
        Stores.WithSettings("WMDWorldClock", lines, Sub()
                                                        Dim clock As Object = Nothing
                                                        Assert.Single(Host.MessageBoxes(Sub() clock = Host.Load("WMDWorldClock", unlocked:=True)))
                                                        Assert.Equal(8, Host.GetField(clock, "numCities"))
                                                    End Sub)
    End Sub

    <Fact>
    Public Sub LockedItOnlyAsksToVisit()
        Dim clock As Object = Host.Load("WMDWorldClock")
        Host.Draw(clock)
        ' While locked, a tap on a tile shows nothing and the arrow does not page.
        Assert.Empty(Host.MessageBoxes(Sub() Host.Tap(clock, 50, 40)))
        Host.Tap(clock, RightArrow.X, RightArrow.Y)
        Assert.Equal(0, Host.GetField(clock, "currentCityIndex"))
    End Sub

    Private Shared Function Window(ByVal startRule As String, ByVal endRule As String) As Object
        ' Reflection loads the widget's DLL and its nested DaylightSavingsInfo type, which is
        ' built through a non-public constructor from a start rule and an end rule.
        Dim type As Type = Assembly.LoadFrom(Path.Combine(Host.Widgets, "WMDWorldClock", "WMDWorldClock.dll")).GetType("WMDWorldClock.Widget+DaylightSavingsInfo")
        Dim rule As Object = Activator.CreateInstance(type, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Object() {startRule, endRule}, Nothing)
        ' Dates are computed from the rules only when calculateDates is called.
        rule.calculateDates()
        Return rule
    End Function

    <Fact>
    Public Sub DaylightSavingWindowsEndAheadAndSouthernOnesSpanTheNewYear()
        ' The assertions read each rule as weekday 0 (Sunday), occurrence, month and time: here
        ' the last Sunday of March and of October at 1:00.
        Dim north As Object = Window("0,last,3,1:00", "0,last,10,1:00")
        ' The computed window is one whose end still lies ahead of now.
        Assert.True(north.endDate >= Now)
        Assert.Equal(north.startDate.Year, north.endDate.Year)
        Assert.Equal({3, 10}, {north.startDate.Month, north.endDate.Month})
        Assert.Equal(DayOfWeek.Sunday, north.startDate.DayOfWeek)
        ' A week after the start falls in April, so the start is March's last Sunday.
        Assert.True(north.startDate.AddDays(7).Month = 4)

        ' From the first Sunday of October to the first Sunday of April at 3:00, and the end falls
        ' in the following year.
        Dim south As Object = Window("0,1,10,2:00", "0,1,4,3:00")
        Assert.True(south.endDate >= Now)
        Assert.Equal(south.startDate.Year + 1, south.endDate.Year)
        Assert.Equal(New TimeSpan(3, 0, 0), south.endDate.TimeOfDay)
        ' A day from 1 to 7 confirms the first occurrence.
        Assert.True(south.endDate.Day <= 7)

        Assert.Equal(Date.MinValue, Window("", "0,1,4,3:00").startDate)
    End Sub
End Class
