Imports System.Drawing
Imports System.Threading
Imports System.Diagnostics
Imports LORVIDORAndrokkidLib
Imports LORVIDORAndrokkidLib.wmdsoft.androkkid
Imports LORVIDORAndrokkidLib.wmdsoft.androkkid.widget

Public Class Widget

    Private MARGIN As Integer
    Private Const DIRECTION_LEFT As Integer = 0
    Private Const DIRECTION_RIGHT As Integer = 1
    Private Const PANEL_NONE As Integer = 0
    Private Const PANEL_DETAILS As Integer = 1
    Private Const PANEL_AIR_INFO As Integer = 2
    Private DirWidget As String
    Private BaseDirGfx As String

    Private WidthWidget As Integer
    Private HeightWidget As Integer

    Private SettingsFile As String
    Private BGApp As Drawing.Bitmap
    Private imgSun As Drawing.Bitmap
    Private imgMoon As Drawing.Bitmap
    Private imgThermo As Drawing.Bitmap
    Private imgWind As Drawing.Bitmap
    Private imgPressure As Drawing.Bitmap
    Private imgHumidity As Drawing.Bitmap
    Private imgVisibility As Drawing.Bitmap
    Private imgLeft As Drawing.Bitmap
    Private imgRight As Drawing.Bitmap
    Private imgUpdate As Drawing.Bitmap
    Private imgUpdateAll As Drawing.Bitmap
    Private imgBrowser As Drawing.Bitmap
    Private imgUvIndex As Drawing.Bitmap
    Private imgUvIndexPointer As Drawing.Bitmap
    Private imgAirQuality As Drawing.Bitmap
    Private imgPollen As Drawing.Bitmap
    Private imgPollenPointer As Drawing.Bitmap
    Private LastTime As DateTime
    Private LastUpdate As DateTime
    Private evening As DateTime
    Private morning As DateTime
    Private isDayTime As Boolean
    Private widgetMgr As WidgetManager
    Private updateMgr As UpdateManager
    Private timeFormat As String
    Private dateFormat As String
    Private addAmPm As Boolean

    Private locations() As String
    Private locationsUpdatePriority() As DateTime
    Private numLocations As Integer
    Private WithEvents oWeatherUpdater As WeatherUpdater
    Private weather() As WeatherInfo
    Private currentWeatherIndex As Integer
    Private todayForecastIndex As Integer
    Private unit As String
    Private currentCity As String
    Private updateType As String
    Private widgetSize As String
    Private autoUpdateThread As Thread
    Private currentUvIndex As String
    Private treePollen As String
    Private weedPollen As String
    Private moldPollen As String
    Private grassPollen As String
    Private airQuality As String
    Private xTemp As Integer
    Private xSun As Integer
    Private xWind As Integer
    Private xPressure As Integer
    Private xHumidity As Integer
    Private updateOnly As Boolean
    Private currentCityIndex As Integer
    Private previousCityIndex As Integer
    Private fntTodayTemp As WidgetFont
    Private fntForecastTemp As WidgetFont
    Private fntTodayInfo As WidgetFont
    Private fntForecastInfo As WidgetFont
    Private fntCity As WidgetFont
    Private fntDate As WidgetFont
    Private log As DebugLog
    Private isUnlocked As Boolean
    Private showPanel As Boolean
    Private panel As Integer
    Private panelWeatherForecast As WeatherForecast
    Private updating As Boolean
    Private updateFrequency As Integer
    Private switchToForecastAfter As Integer
    Private nextUpdateStartIndex As Integer
    Private forceRefresh As Boolean
    Private init As Boolean
    Private scale As Integer
    Private numCitiesUpdating As Integer
    Private numCitiesUpdated As Integer
    Private updatedCities() As String
    Private updatedLocations() As String

    Public Sub DisposeWidget()
        Try
            If BGApp IsNot Nothing Then
                BGApp.Dispose()
                BGApp = Nothing
            End If
            If autoUpdateThread IsNot Nothing Then
                ' Abort raises ThreadAbortException inside autoUpdate, and that method's own Catch
                ' logs it.
                autoUpdateThread.Abort()
            End If
        Catch ex As Exception
            MsgBox("DisposeWidget() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Public Sub ClickOnWidget(ByVal Position As Rectangle, _
                             ByVal PointMouse As Point)
        Try
            widgetMgr.onClick(pointMouse)
        Catch ex As Exception
            MsgBox("ClickOnWidget() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        Try
            ' Matching ignores case. Any other string falls through and returns 0.
            Select Case WidthHeight.ToLower
                Case "width"
                    Return widthWidget
                Case "height"
                    Return heightWidget
            End Select
        Catch ex As Exception
            MsgBox("GetDimension() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Function

    Public Function handleClick(ByVal id As String, ByVal info As ClickInfo, ByVal rect As Rectangle) As Boolean
        Try
            Dim s As String = ""

            If id.StartsWith("NEXT_CITY") Then
                currentWeatherIndex += 1
                ' Moves forward to the next slot with weather and wraps to 0 past the end. If no
                ' later slot is filled, index 0 is used even when it is empty.
                While currentWeatherIndex < weather.Length
                    If weather(currentWeatherIndex) IsNot Nothing Then Exit While
                    currentWeatherIndex += 1
                End While
                If currentWeatherIndex >= weather.Length Then currentWeatherIndex = 0
                forceRefresh = True

            ElseIf id.StartsWith("PREV_CITY") Then
                currentWeatherIndex -= 1
                ' Going back from 0 wraps to the last slot, then steps down past empty slots. If
                ' every slot is empty it stops at 0.
                If currentWeatherIndex < 0 Then currentWeatherIndex = weather.Length - 1
                While currentWeatherIndex >= 0
                    If weather(currentWeatherIndex) IsNot Nothing Then Exit While
                    currentWeatherIndex -= 1
                End While
                If currentWeatherIndex < 0 Then currentWeatherIndex = 0
                forceRefresh = True

            ElseIf id = "CLOSE_PANEL" Then
                forceRefresh = True

            ElseIf id = "BROWSE" Then
                Dim i As New ProcessStartInfo
                i.UseShellExecute = True
                ' Stored locations separate their parts with "|"; these become "/" path segments
                ' in the forecast URL.
                i.FileName = "http://www.accuweather.com/m/en-us/" & Replace(locations(currentWeatherIndex), "|", "/") & "/Forecast.aspx?md=1"
                Process.Start(i)

            ElseIf id.StartsWith("DETAILS") Then
                ' The panel opens only when the clicked item carries a WeatherForecast. Otherwise
                ' the click is ignored.
                Dim t As WeatherForecast = CType(info.getInfo, WeatherForecast)
                If t IsNot Nothing Then
                    panelWeatherForecast = t
                    panel = PANEL_DETAILS
                    showPanel = True
                End If

            ElseIf id = "AIR_INFO" Then
                panel = PANEL_AIR_INFO
                showPanel = True
            ElseIf id.StartsWith("ALL_UPDATE") Then
                log.log(1, "Update all...")
                Dim t As New Thread(AddressOf updateWeather)
                t.Start()

            ElseIf id.StartsWith("UPDATE") Then
                log.log(1, "Update single...")
                If Not updating Then
                    numCitiesUpdating = 1
                    numCitiesUpdated = 0
                    ' Counters are set to one pending city so the handler's completion branch runs
                    ' after this single callback.
                    Dim w As New WeatherUpdater(currentWeatherIndex, locations(currentWeatherIndex), unit, updateOnly, updateType, dirWidget, AddressOf weatherUpdaterHandler, log)
                    Dim t As New Thread(AddressOf w.update)
                    t.Start()
                    System.Threading.Thread.Sleep(100)
                End If
            End If

            Return True

        Catch ex As Exception
            log.log(1, "Click error! " & ex.Message)
            Return False
        End Try
    End Function

    Public Function updateWeather()

        log.log(1, "updateWeather(): Checking if already updating")
        ' The check and the set of updating happen under one lock, so the click handler and the
        ' auto-update thread cannot both start a full update.
        SyncLock Me
            If updating Then
                Return Nothing
            Else
                log.log(1, "updateWeather(): start update")
                updating = True
            End If
        End SyncLock

        Dim i, indexCurrentMinUpdateTime, j, currentIndex As Integer
        Dim newMinUpdateTime As DateTime
        Dim updateTimes(5) As DateTime

        currentIndex = nextUpdateStartIndex
        For i = 0 To 4
            updateTimes(i) = locationsUpdatePriority(i)
        Next
        indexCurrentMinUpdateTime = 0
        numCitiesUpdating = 0
        numCitiesUpdated = 0
        ' Clearing these slots makes every city look absent until its callback arrives, so city
        ' switching skips cities that have not reported yet.
        For i = 0 To 5
            weather(i) = Nothing
            updatedCities(i) = ""
        Next

        log.log(4, "Start updating weather")

        ' Each pass picks the location with the oldest update time
        For i = 0 To numLocations - 1
            ' Linear scan for the oldest time; ties keep the lowest index. Example: times 10:00,
            ' 09:00, 11:00 give the order 1, 0, 2.
            indexCurrentMinUpdateTime = 0
            newMinUpdateTime = updateTimes(0)
            For j = 1 To numLocations - 1
                If updateTimes(j) < newMinUpdateTime Then
                    indexCurrentMinUpdateTime = j
                    newMinUpdateTime = updateTimes(j)
                End If
            Next j
            ' Stamping the chosen slot with Now keeps it from being picked again in this run, so
            ' each of the numLocations passes takes a different slot.
            updateTimes(indexCurrentMinUpdateTime) = System.DateTime.Now

            'Update the city if the location is not empty, else go to the next city
            If locations(indexCurrentMinUpdateTime) <> "" Then
                log.log(4, "Update thread for location: " & locations(indexCurrentMinUpdateTime))
                numCitiesUpdating += 1
                Dim w As New WeatherUpdater(indexCurrentMinUpdateTime, locations(indexCurrentMinUpdateTime), unit, updateOnly, updateType, dirWidget, AddressOf weatherUpdaterHandler, log)
                Dim t As New Thread(AddressOf w.update)
                t.Start()
                ' The 100 ms pause spaces out the updater thread starts; it does not wait for any
                ' update to finish.
                System.Threading.Thread.Sleep(100)
            End If
        Next

        Return Nothing   ' Does not return anything
    End Function

    Public Function weatherUpdaterHandler(ByVal index As Integer, ByVal location As String, _
                                          ByVal wInfo As WeatherInfo, ByVal updateSucceeded As Boolean) As Boolean
        SyncLock Me
            Dim i As Integer

            ' Widget logic
            numCitiesUpdated += 1
            log.log(4, "Cities updated: " & CStr(numCitiesUpdated))
            If updateSucceeded Then
                ' Only successful updates refresh the priority, so a failed city keeps its old
                ' time and is picked first on the next run.
                locationsUpdatePriority(index) = DateTime.Now
            End If

            If Not wInfo Is Nothing Then
                ' Update complete; copy weather info to our local array
                log.log(4, "Got weather info for location: " & locations(Index))
                weather(index) = wInfo
                updatedCities(index) = wInfo.city
                updatedLocations(index) = location
                index += 1
            End If

            ' The last callback of a run saves the cities and clears updating. Completions are
            ' counted, not matched to indexes, so numCitiesUpdating must be set before any updater
            ' thread can call back.
            If numCitiesUpdated >= numCitiesUpdating Then
                ' Done updating: update the list of cities to be stored in the cities.txt file
                Dim wSet As New WidgetSettings(dirWidget & "\cities.txt")
                ' The file is rewritten from scratch with only the slots that returned a city name
                ' this run. Slots that failed or were skipped are dropped from it.
                wSet.clearSettings()
                For i = 0 To 4
                    If updatedCities(i) <> "" Then
                        wSet.addSetting(updatedLocations(i), updatedCities(i))
                    End If
                Next
                LastUpdate = DateTime.Now
                updating = False
                forceRefresh = True
            End If
        End SyncLock
    End Function

    Public Sub autoUpdate()
        Dim timeForUpdate As DateTime

        Try
            ' The first automatic update comes updateFrequency minutes after this thread starts,
            ' not at once.
            timeForUpdate = DateTime.Now.AddMinutes(updateFrequency)
            While True
                ' If an update is still running, timeForUpdate is left in the past, so the check
                ' repeats every 5 seconds until one can start.
                If DateTime.Now > timeForUpdate Then
                    log.log(4, "Auto update; it's time to update " + DateTime.Now.ToString)

                    ' Time for regular automatic update
                    If Not updating Then
                        log.log(4, "Auto update; start update " + DateTime.Now.ToString)
                        Dim t As New Thread(AddressOf updateWeather)
                        t.Start()
                        forceRefresh = False
                        LastUpdate = DateTime.Now
                        timeForUpdate = DateTime.Now.AddMinutes(updateFrequency)
                    End If
                End If
                ' The loop only ends through an exception; the Abort in DisposeWidget raises one
                ' here, and the Catch below logs it.
                Thread.Sleep(5000)
            End While
        Catch ex As Exception
            log.log(4, "Auto update exception: " & ex.Message)
        End Try
    End Sub

End Class
