Imports System.Net.Sockets
Imports WMDAndrokkidLib.wmdsoft.androkkid.widget

''' <summary>
''' The weather service stand-in (python3 -m http.server on 127.0.0.1) serving today's weather of two
''' locations from a folder of the test's own.
''' </summary>
Public Class WeatherService
    Implements IDisposable
    ''' <summary>
    ''' Fixed loopback port that the constructor's server binds; the tests' settings point
    ''' weatherService here.
    ''' </summary>
    Public Const Address As String = "http://127.0.0.1:8643"
    ''' <summary>
    ''' Unique for each fixture, so separate runs never share weather files.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "weather-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    Public Sub New()
        ' Files are written before the server starts, so the first request already finds them.
        Write("eur/uk/london", "London", "rain")
        Write("eur/fr/paris", "Paris", "sunny")
        ' Serves Folder as static files with python3's http.server, so a location's file is
        ' fetched by its path under Folder.
        server = Process.Start(New ProcessStartInfo("python3", "-m http.server 8643 --bind 127.0.0.1 --directory " & Folder) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Poll for up to ten seconds, every 100 ms, until a TCP connection succeeds; a refused
        ' connection raises SocketException and is retried.
        Dim until As Date = Now.AddSeconds(10)
        Do
            Try
                Using New TcpClient("127.0.0.1", 8643)
                End Using
                Exit Do
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Loop Until Now > until
    End Sub

    Public Sub Write(ByVal location As String, ByVal city As String, ByVal icon As String)
        ' For example, "eur/uk/london" becomes Folder/eur/uk/london.txt, and the eur/uk folders
        ' are created first.
        Dim file As String = Path.Combine(Folder, location & ".txt")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' Two forecast days: today with the given icon and a high of 9, tomorrow with snow and a
        ' high of 1; the tests read back the city, the high of 9 and the UV index of 3.
        IO.File.WriteAllLines(file, {"city=" & city, "date=" & Stores.At(Now), "currentIcon=" & icon, "currentTemperature=7", "uvIndex=3",
                                     "forecastDays=2", "forecast1.date=" & Today.ToString("yyyy-MM-dd"), "forecast1.icon=" & icon, "forecast1.high=9",
                                     "forecast2.date=" & Today.AddDays(1).ToString("yyyy-MM-dd"), "forecast2.icon=snow", "forecast2.high=1"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the server when xUnit disposes the fixture after the class's tests.
        server.Kill()
    End Sub
End Class

Public Class Part012Tests
    Implements IClassFixture(Of WeatherService)
    Private ReadOnly service As WeatherService
    ''' <summary>
    ''' Where the widget saves fetched weather and the cities list.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Host.Widgets, "ZalsaTra")

    ''' <summary>
    ''' xUnit makes a new instance for each test, so deleting the saved files here starts every test
    ''' with no saved weather; deleting a missing file is not an error.
    ''' </summary>
    Public Sub New(ByVal service As WeatherService)
        Me.service = service
        For Each saved As String In {"london.txt", "paris.txt", "cities.txt"}
            IO.File.Delete(Path.Combine(Folder, saved))
        Next
    End Sub

    Private Shared Function Settings(ByVal address As String) As String()
        ' Locations 1 and 3 are set and 2 is left out, so weather indexes 0 and 2 exist and index
        ' 1 stays empty for the arrows to skip.
        Return {"location1=eur|uk|london", "location3=eur|fr|paris", "Unit=C", "updateFrequency=60", "weatherService=" & address}
    End Function

    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        ' Poll every 50 ms for up to fifteen seconds, then check once more so a timeout fails the
        ' test.
        Dim until As Date = Now.AddSeconds(15)
        Do Until done() Or Now > until
            Threading.Thread.Sleep(50)
        Loop
        Assert.True(done())
    End Sub

    ' Buttons down the right edge: update, update all, browse, air; the city arrows at the top corners.
    Private Shared Sub Press(ByVal widget As Object, ByVal button As Integer)
        ' Drawing first lays out the button areas that the tap is matched against.
        Host.Draw(widget)
        ' x = 460 - 5 - 16 = 439 and y = 50 + 37 * button, so button 0 is at y 50 and button 3 at
        ' y 161.
        Host.Tap(widget, 460 - 5 - 16, 34 + button * 37 + 16)
    End Sub

    <Fact>
    Public Sub UpdatesFetchTheCurrentCityThenAllCitiesAndNameThem()
        Stores.WithSettings("ZalsaTra", Settings(WeatherService.Address),
            Sub()
                Dim zalsa As Object = Host.Load("ZalsaTra")
                ' No weather is saved yet, so the first slot starts empty.
                Assert.Null(Host.GetField(zalsa, "weather")(0))
                Press(zalsa, 0)
                ' The update finishes in the background.
                WaitFor(Function() Host.GetField(zalsa, "weather")(0) IsNot Nothing)
                Assert.Equal("London", Host.GetField(zalsa, "weather")(0).city)
                Assert.True(IO.File.Exists(Path.Combine(Folder, "london.txt")))
                Press(zalsa, 1)
                ' Update all is finished only when the updating flag clears and the third location
                ' has weather.
                WaitFor(Function() Not Host.GetField(zalsa, "updating") And Host.GetField(zalsa, "weather")(2) IsNot Nothing)
                ' One location=city line for each fetched location, in settings order.
                Assert.Equal({"eur|uk|london=London", "eur|fr|paris=Paris"}, IO.File.ReadAllLines(Path.Combine(Folder, "cities.txt")))
                ' Next arrow at (443, 17): from 0 it skips empty slot 1 to reach 2, then wraps to
                ' 0 and returns to 2.
                For Each expected As Integer In {2, 0, 2}
                    Host.Draw(zalsa)
                    Host.Tap(zalsa, 460 - 5 - 12, 17)
                    Assert.Equal(expected, Host.GetField(zalsa, "currentWeatherIndex"))
                Next
                Host.Draw(zalsa)
                ' Previous arrow at (17, 17) goes from 2 back to 0, skipping slot 1.
                Host.Tap(zalsa, 17, 17)
                Assert.Equal(0, Host.GetField(zalsa, "currentWeatherIndex"))

                ' Saved weather is what a new start shows.
                Dim restarted As Object = Host.Load("ZalsaTra")
                ' Read from the files saved by update all, with no fetch.
                Assert.Equal("Paris", Host.GetField(restarted, "weather")(2).city)
            End Sub)
    End Sub

    <Fact>
    Public Sub PanelsOpenOnATapAndCloseOnTheirButton()
        ' Saved London weather gives the panels data to show without an update.
        IO.File.Copy(Path.Combine(service.Folder, "eur/uk/london.txt"), Path.Combine(Folder, "london.txt"))
        Stores.WithSettings("ZalsaTra", Settings(WeatherService.Address),
            Sub()
                Dim zalsa As Object = Host.Load("ZalsaTra")
                Host.Draw(zalsa)
                ' A tap at (10, 148) opens panel 1, whose dayHigh comes from forecast1.high in the
                ' saved file.
                Host.Tap(zalsa, 10, 220 - 5 - 70 + 3)
                Assert.Equal(1, Host.GetField(zalsa, "panel"))
                Assert.Equal("9", Host.GetField(zalsa, "panelWeatherForecast").dayHigh)
                Host.Draw(zalsa)
                ' (450, 10) closes the open panel.
                Host.Tap(zalsa, 450, 10)
                Host.Draw(zalsa)
                Assert.Equal(0, Host.GetField(zalsa, "panel"))
                ' Button 3 opens panel 2, whose UV index comes from uvIndex in the saved file.
                Press(zalsa, 3)
                Assert.Equal(2, Host.GetField(zalsa, "panel"))
                Host.Draw(zalsa)
                Assert.Equal("3", Host.GetField(zalsa, "currentUvIndex"))
                Host.Tap(zalsa, 450, 10)
                Host.Draw(zalsa)
                Assert.Equal(0, Host.GetField(zalsa, "panel"))
                ' The browse button must raise no message box.
                Assert.Empty(Host.MessageBoxes(Sub() Press(zalsa, 2)))
            End Sub)
    End Sub

    <Fact>
    Public Sub AnAirTapForACityWithNoWeatherLeavesTheArrowsAndButtons()
        Stores.WithSettings("ZalsaTra", Settings(WeatherService.Address),
            Sub()
                Dim zalsa As Object = Host.Load("ZalsaTra")
                ' With no weather for the current city, the air button is tapped and then a draw
                ' must still lay out all six areas in this order.
                Press(zalsa, 3)
                Host.Draw(zalsa)
                Assert.Equal({"PREV_CITY", "NEXT_CITY", "UPDATE", "ALL_UPDATE", "BROWSE", "AIR_INFO"}, Host.Areas(zalsa).Select(Function(a) a.Item1))
            End Sub)
    End Sub

    <Fact>
    Public Sub WithTheServiceDownTheSavedWeatherStays()
        IO.File.Copy(Path.Combine(service.Folder, "eur/uk/london.txt"), Path.Combine(Folder, "london.txt"))
        ' The settings point at a loopback port that the fixture's server does not serve.
        Stores.WithSettings("ZalsaTra", Settings("http://127.0.0.1:9"),
            Sub()
                Dim zalsa As Object = Host.Load("ZalsaTra")
                ' Weather loaded at start from the copied file.
                Dim saved As Object = Host.GetField(zalsa, "weather")(0)
                Press(zalsa, 0)
                ' A failed fetch refills the slot with a new object holding the saved weather, so
                ' the wait is on the reference changing.
                WaitFor(Function() Host.GetField(zalsa, "weather")(0) IsNot saved)
                Assert.Equal("London", Host.GetField(zalsa, "weather")(0).city)
                ' cities.txt is still written, naming only London.
                Assert.Equal({"eur|uk|london=London"}, IO.File.ReadAllLines(Path.Combine(Folder, "cities.txt")))
            End Sub)
    End Sub

    <Fact>
    Public Sub AnUpdateAllWaitsForTheSingleUpdateStillRunning()
        IO.File.Copy(Path.Combine(service.Folder, "eur/uk/london.txt"), Path.Combine(Folder, "london.txt"))
        ' Port 0 lets the system choose a free port; Accept is never called, so a request sent
        ' there gets no answer.
        Dim silent As New TcpListener(Net.IPAddress.Loopback, 0)
        silent.Start()
        Stores.WithSettings("ZalsaTra", Settings("http://127.0.0.1:" & CType(silent.LocalEndpoint, Net.IPEndPoint).Port),
            Sub()
                Dim zalsa As Object = Host.Load("ZalsaTra")
                Press(zalsa, 0)
                ' Update all is pressed while the single update is still waiting on the silent
                ' port.
                Press(zalsa, 1)
                Threading.Thread.Sleep(500)
                ' The saved weather stays in place while both updates are pending.
                Assert.NotNull(Host.GetField(zalsa, "weather")(0))
                ' Stopping the listener makes the pending fetches fail, after which the updating
                ' flag must clear.
                silent.Stop()
                WaitFor(Function() Not Host.GetField(zalsa, "updating"))
            End Sub)
    End Sub

    <Fact>
    Public Sub TheUpdaterCallsBackOnceWithTheSavedWeatherWhenItFails()
        ' A fresh folder, so the updater starts with no saved weather.
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim calls As New List(Of String)
        ' Records the index, the location, the city or "-" when no weather is passed, and the
        ' success flag as one string.
        Dim handler As WeatherUpdateHandler = Function(index, location, info, succeeded)
                                                  calls.Add(index & location & If(info Is Nothing, "-", info.city) & succeeded)
                                                  Return True
                                              End Function
        IO.File.WriteAllText(Path.Combine(dir, "settings.txt"), "weatherService=" & WeatherService.Address)
        ' Fetches London from the fixture and calls the handler once, reporting success.
        Call New WeatherUpdater(4, "eur|uk|london", "C", False, "update", dir, handler, Nothing).update()
        ' With "no_update" the updater only reads saved weather; both "x|london" and plain
        ' "london" must find the weather saved for "eur|uk|london".
        Assert.Equal("London", New WeatherUpdater(0, "x|london", "C", False, "no_update", dir, Nothing, Nothing).getLatest().city)
        Assert.Equal(Today, New WeatherUpdater(0, "london", "C", False, "no_update", dir, Nothing, Nothing).getLatest().forecast(0).getDate())
        IO.File.WriteAllText(Path.Combine(dir, "settings.txt"), "weatherService=http://127.0.0.1:9")
        ' The failing fetch still calls back once, with the saved London weather and False; Paris
        ' has nothing saved, so its call carries no weather.
        Call New WeatherUpdater(4, "eur|uk|london", "C", False, "update", dir, handler, Nothing).update()
        Call New WeatherUpdater(1, "eur|fr|paris", "C", False, "update", dir, handler, Nothing).update()
        ' Exactly three calls, one per update, in the order they ran.
        Assert.Equal({"4eur|uk|londonLondonTrue", "4eur|uk|londonLondonFalse", "1eur|fr|paris-False"}, calls)
    End Sub
End Class
