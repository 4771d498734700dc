' Shows a weather widget for up to five configured locations and keeps their data current on
' worker threads. LoadWidget must run first. It reads the settings and the skin, loads the weather
' saved by earlier runs and starts the autoUpdate thread. DrawWidget rebuilds the WidgetManager
' canvas as either the weather view or a panel, tagging tappable regions with ids that handleClick
' matches when ClickOnWidget forwards a tap. updateWeather starts one WeatherUpdater thread per
' location, and each reports to weatherUpdaterHandler, which counts replies under a lock on the
' instance and, after the last one, writes cities.txt and clears updating. The flags updating,
' forceRefresh and showPanel are shared by the drawing path, the click handler and these worker
' threads.
Imports System.Drawing
Imports System.Threading
Imports System.Diagnostics
Imports WMDAndrokkidLib
Imports WMDAndrokkidLib.wmdsoft.androkkid
Imports WMDAndrokkidLib.wmdsoft.androkkid.widget

Public Class Widget

    ''' <summary>
    ''' Pixel gap between drawn elements and at the widget edges; LoadWidget sets it to 5.
    ''' </summary>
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
    ''' <summary>
    ''' Time of the last successful update of each location, set in weatherUpdaterHandler.
    ''' updateWeather starts locations oldest first, so a location whose update failed keeps its old
    ''' time and goes early in the next run.
    ''' </summary>
    Private locationsUpdatePriority() As DateTime
    Private numLocations As Integer
    Private WithEvents oWeatherUpdater As WeatherUpdater
    ''' <summary>
    ''' Weather per slot, Nothing until loaded and again while an update-all run waits for that
    ''' slot's reply. The city arrows skip Nothing slots, and drawWeather shows a placeholder for
    ''' them.
    ''' </summary>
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
    ''' <summary>
    ''' Which panel drawPanel draws, one of the PANEL_ constants; handleClick sets it and every full
    ''' redraw resets it to PANEL_NONE.
    ''' </summary>
    Private panel As Integer
    Private panelWeatherForecast As WeatherForecast
    ''' <summary>
    ''' True from the start of an update until weatherUpdaterHandler gets the last expected reply;
    ''' it keeps other updates from starting and picks the placeholder text.
    ''' </summary>
    Private updating As Boolean
    Private updateFrequency As Integer
    Private switchToForecastAfter As Integer
    Private nextUpdateStartIndex As Integer
    ''' <summary>
    ''' Asks DrawWidget for a full redraw of the weather view; set at load, on a city change, on
    ''' panel close and when an update completes.
    ''' </summary>
    Private forceRefresh As Boolean
    Private init As Boolean
    Private scale As Integer
    Private numCitiesUpdating As Integer
    Private numCitiesUpdated As Integer
    ''' <summary>
    ''' Per slot, the city name and location string of the last reply; weatherUpdaterHandler writes
    ''' these pairs to cities.txt.
    ''' </summary>
    Private updatedCities() As String
    Private updatedLocations() As String

    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Try
            SettingsFile = PathSettingsFile
            DirWidget = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
            ' Settings and the log are read from files beside the executing assembly, not from
            ' PathSettingsFile, which is only stored.
            Dim settings As New WidgetSettings(DirWidget & "/settings.txt")
            log = New DebugLog(DirWidget & "/Log.txt", 100, LCase(settings.getSetting("debugLevel", "none")))

            ' The same screen scale as the sibling widgets: 1 on a 640 pixel high screen.
            scale = 640 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
            MARGIN = 5

            ' Up to five locations, "region|country|city"; numLocations counts up to the last one set.
            ReDim locations(4), locationsUpdatePriority(4), updatedLocations(4), weather(5), updatedCities(5)
            For i As Integer = 0 To 4
                ' Keys run from location1 to location5. An empty key before a set one still
                ' counts: with only location1 and location3 set, numLocations is 3, and slot 1 is
                ' skipped wherever locations are read.
                locations(i) = settings.getSetting("location" & (i + 1), "")
                If locations(i) <> "" Then numLocations = i + 1
            Next
            unit = settings.getSetting("Unit", "C")
            updateFrequency = settings.getSetting("updateFrequency", 60)
            updateType = settings.getSetting("updateType", "update")
            timeFormat = settings.getSetting("timeFormat", "HH:mm")
            dateFormat = settings.getSetting("dateFormat", "dd/MM")

            ' A skin is a folder under gfx/skins holding skinSettings.txt and all the images
            ' below. A missing file makes Bitmap throw, and the Catch reports it, leaving the rest
            ' of loading undone.
            BaseDirGfx = DirWidget & "/gfx/skins/" & settings.getSetting("skin", "default")
            Dim skin As New WidgetSettings(BaseDirGfx & "/skinSettings.txt")
            fntCity = getFont(skin, "fntCity", 10, "Bold")
            fntDate = getFont(skin, "fntDate", 7, "Regular")
            fntTodayTemp = getFont(skin, "fntTodayTemp", 16, "Bold")
            fntTodayInfo = getFont(skin, "fntTodayInfo", 8, "Regular")
            fntForecastTemp = getFont(skin, "fntForecastTemp", 8, "Bold")
            fntForecastInfo = getFont(skin, "fntForecastInfo", 7, "Regular")

            BGApp = New Bitmap(BaseDirGfx & "/" & skin.getSetting("background", "background.png"))
            ' The widget takes its size from the skin's background image.
            WidthWidget = BGApp.Width
            HeightWidget = BGApp.Height
            imgSun = New Bitmap(BaseDirGfx & "/sun.png")
            imgMoon = New Bitmap(BaseDirGfx & "/moon.png")
            imgThermo = New Bitmap(BaseDirGfx & "/thermo.png")
            imgWind = New Bitmap(BaseDirGfx & "/wind.png")
            imgPressure = New Bitmap(BaseDirGfx & "/pressure.png")
            imgHumidity = New Bitmap(BaseDirGfx & "/humidity.png")
            imgVisibility = New Bitmap(BaseDirGfx & "/visibility.png")
            imgLeft = New Bitmap(BaseDirGfx & "/left.png")
            imgRight = New Bitmap(BaseDirGfx & "/right.png")
            imgUpdate = New Bitmap(BaseDirGfx & "/update.png")
            imgUpdateAll = New Bitmap(BaseDirGfx & "/updateAll.png")
            imgBrowser = New Bitmap(BaseDirGfx & "/browser.png")
            imgUvIndex = New Bitmap(BaseDirGfx & "/uvIndex.png")
            imgUvIndexPointer = New Bitmap(BaseDirGfx & "/uvIndexPointer.png")
            imgAirQuality = New Bitmap(BaseDirGfx & "/airQuality.png")
            imgPollen = New Bitmap(BaseDirGfx & "/pollen.png")
            imgPollenPointer = New Bitmap(BaseDirGfx & "/pollenPointer.png")

            widgetMgr = New WidgetManager(BGApp, False)
            updateMgr = New UpdateManager(60, 0)

            ' The weather saved by earlier updates; the first automatic update comes only after
            ' updateFrequency minutes.
            currentWeatherIndex = -1
            For i As Integer = 0 To numLocations - 1
                If locations(i) <> "" Then
                    ' With "no_update" and no handler, the updater is used only to read getLatest,
                    ' the weather kept from earlier runs. The first slot holding data becomes the
                    ' shown city.
                    weather(i) = New WeatherUpdater(i, locations(i), unit, False, "no_update", DirWidget, Nothing, log).getLatest
                    If weather(i) IsNot Nothing And currentWeatherIndex < 0 Then currentWeatherIndex = i
                End If
            Next
            If currentWeatherIndex < 0 Then currentWeatherIndex = 0
            forceRefresh = True

            ' A background thread does not keep the process alive; DisposeWidget aborts it.
            autoUpdateThread = New Thread(AddressOf autoUpdate)
            autoUpdateThread.IsBackground = True
            autoUpdateThread.Start()
        Catch ex As Exception
            MsgBox("LoadWidget() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the keys name.Family, .Size, .Style, .Color, .Outlined and .Shadowed from the skin. It
    ''' falls back to Tahoma, the given size and style, white, not outlined and shadowed, and passes
    ''' the screen scale along.
    ''' </summary>
    Private Function getFont(ByVal skin As WidgetSettings, ByVal name As String, ByVal size As Integer, ByVal style As String) As WidgetFont
        Return New WidgetFont(skin.getSetting(name & ".Family", "Tahoma"), skin.getSetting(name & ".Size", size), skin.getSetting(name & ".Style", style), _
                              skin.getSetting(name & ".Color", "255,255,255"), scale, skin.getSetting(name & ".Outlined", "no"), skin.getSetting(name & ".Shadowed", "yes"))
    End Function

    Public Sub DrawWidget(ByRef g As Graphics, ByVal Name As String, ByVal Position As Rectangle, ByVal IA As Imaging.ImageAttributes, ByVal Inflate As Single)
        Try
            ' Content is rebuilt only when the update manager allows it. The flag is true while a
            ' full redraw or a panel is pending.
            If updateMgr.canUpdate(forceRefresh Or showPanel, Nothing) Then
                updateMgr.setUpdating(True)
                ' handleClick goes to the WidgetManager with the background. The ids given to
                ' showImageAt and showTextAt during this redraw are the ones handleClick later
                ' matches.
                widgetMgr.drawBackground(IA, AddressOf handleClick, Position)

                ' A panel opened by a tap is drawn once and stays until the next full redraw
                ' (CLOSE_PANEL, another city, new weather). A city with no weather has no panel.
                If showPanel And Not forceRefresh And weather(currentWeatherIndex) IsNot Nothing Then
                    showPanel = False
                    drawPanel()
                Else
                    ' Clearing both flags means later calls pass false until a click or a
                    ' completed update sets one again.
                    forceRefresh = False
                    showPanel = False
                    panel = PANEL_NONE
                    drawWeather()
                End If
                updateMgr.setUpdating(False)
            End If

            ' Runs on every call, whether or not the content was rebuilt, so the last drawn view
            ' stays on screen.
            widgetMgr.drawWidget(g, Position)
        Catch ex As Exception
            ' Resetting the busy state here keeps a failed redraw from blocking later ones.
            updateMgr.setUpdating(False)
            log.log(1, "DrawWidget() error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The current city: its name and the time of the data between the city arrows, the current
    ''' icon, temperature and text, sunrise and sunset of today, wind, pressure, humidity and
    ''' visibility, the forecast days (a tap opens their details) and the update, update-all,
    ''' browse and air buttons.
    ''' </summary>
    Private Sub drawWeather()
        Dim y As Integer = MARGIN
        widgetMgr.showImageAt(imgLeft, MARGIN, y, "PREV_CITY", Nothing)
        widgetMgr.showImageAt(imgRight, WidthWidget - MARGIN - imgRight.Width, y, "NEXT_CITY", Nothing)

        Dim w As WeatherInfo = weather(currentWeatherIndex)
        If w Is Nothing Then
            ' While an update runs, the empty slot says it is updating; otherwise it says no data
            ' has arrived.
            widgetMgr.showTextAt(IIf(updating, "Updating...", "No weather yet."), fntCity, MARGIN * 2 + imgLeft.Width, y, WidthWidget, 1, True)
        Else
            Dim title As String = w.city & "  " & w.getDate.ToString(dateFormat) & " " & w.getDate.ToString(timeFormat)
            ' The title is centred by width. With a widget 240 wide and a title 100 wide, it
            ' starts at x = 70.
            widgetMgr.showTextAt(title, fntCity, (WidthWidget - widgetMgr.getTextWidth(title, fntCity)) / 2, y, WidthWidget, 1, True)
            y += imgLeft.Height + MARGIN

            ' Today is the forecast day of this date, else the first one.
            todayForecastIndex = 0
            ' The last forecast whose day and month match today wins; the year is not compared,
            ' and no match leaves index 0.
            For i As Integer = 0 To w.forecast.Length - 1
                If w.forecast(i).getDate.Day = Now.Day And w.forecast(i).getDate.Month = Now.Month Then todayForecastIndex = i
            Next

            Dim x As Integer = MARGIN
            ' Weather icons come from the shared gfx folder, not the skin, and are named by the
            ' weather code. If the file is missing, the icon is skipped and the thermometer moves
            ' left to MARGIN.
            If IO.File.Exists(DirWidget & "/gfx/" & w.currentIcon & ".png") Then
                Using icon As New Bitmap(DirWidget & "/gfx/" & w.currentIcon & ".png")
                    widgetMgr.showImageAt(icon, x, y, "", Nothing)
                    x += icon.Width + MARGIN
                End Using
            End If
            widgetMgr.showImageAt(imgThermo, x, y, "", Nothing)
            xTemp = x + imgThermo.Width + MARGIN
            ' showTextAt returns the y just below the text it drew, so the description starts
            ' under the temperature.
            Dim yText As Integer = widgetMgr.showTextAt(w.currentTemperature & "°" & w.unitTemp, fntTodayTemp, xTemp, y, WidthWidget, 1, True)
            widgetMgr.showTextAt(w.currentText, fntTodayInfo, xTemp, yText, WidthWidget / 2 - xTemp, 2, False)

            ' Sunrise and sunset of today, with the sun by day and the moon by night.
            xSun = WidthWidget / 2
            If w.forecast.Length > 0 Then
                Dim today As WeatherForecast = w.forecast(todayForecastIndex)
                ' The sunrise and sunset texts are parsed as times on today's date. A failed parse
                ' leaves DateTime.MinValue, which makes isDayTime false and shows the moon. With
                ' no forecasts, morning and evening keep their earlier values.
                Date.TryParse(Now.ToString("yyyy-MM-dd ") & today.sunRise, morning)
                Date.TryParse(Now.ToString("yyyy-MM-dd ") & today.sunSet, evening)
                isDayTime = morning <= Now And Now < evening
                widgetMgr.showImageAt(IIf(isDayTime, imgSun, imgMoon), xSun, y, "", Nothing)
                widgetMgr.showTextAt(today.sunRise & vbLf & today.sunSet, fntTodayInfo, xSun + imgSun.Width + MARGIN, y, WidthWidget, 2, True)
            End If
            xWind = xSun
            ' The pressure and visibility column sits midway between the centre and the button
            ' column. Width 240, button width 30: 120 + (240 - 30 - 120) / 2 = 165.
            xPressure = xSun + (WidthWidget - imgUpdate.Width - xSun) / 2
            xHumidity = xSun
            Dim yRow As Integer = y + imgSun.Height + MARGIN
            showIconAndText(imgWind, xWind, yRow, w.currentWindSpeed & " " & w.unitSpeed)
            showIconAndText(imgPressure, xPressure, yRow, w.currentPressure)
            yRow += imgWind.Height + MARGIN
            showIconAndText(imgHumidity, xHumidity, yRow, w.currentHumidity & "%")
            showIconAndText(imgVisibility, xPressure, yRow, w.currentVisibility)

            ' Today and the next forecast days, in columns along the bottom.
            Dim columnWidth As Integer = (WidthWidget - imgUpdate.Width - MARGIN * 2) / 5
            x = MARGIN
            ' The forecast row always starts 70 pixels above the bottom margin, whatever the skin.
            y = HeightWidget - MARGIN - 70
            ' Up to five days from today. With three forecasts and today at index 1, only days 1
            ' and 2 are shown; with no forecasts, the loop runs zero times.
            For i As Integer = todayForecastIndex To Math.Min(w.forecast.Length - 1, todayForecastIndex + 4)
                Dim f As WeatherForecast = w.forecast(i)
                ' The day name, icon and temperatures all carry the same DETAILS id and forecast,
                ' so a tap anywhere in the column opens that day's details.
                Dim yDay As Integer = widgetMgr.showTextAt(Left(f.forecastDay, 3), fntForecastInfo, x, y, columnWidth, 1, True, "DETAILS" & i, f)
                If IO.File.Exists(DirWidget & "/gfx/" & f.dayIcon & ".png") Then
                    Using icon As New Bitmap(DirWidget & "/gfx/" & f.dayIcon & ".png")
                        yDay = widgetMgr.showImageAt(icon, x, yDay, 50, "DETAILS" & i, f)
                    End Using
                End If
                widgetMgr.showTextAt(f.dayHigh & "/" & f.dayLow & "°", fntForecastTemp, x, yDay, columnWidth, 1, True, "DETAILS" & i, f)
                x += columnWidth
            Next
        End If

        ' The buttons, down the right edge under the next-city arrow.
        Dim xButton As Integer = WidthWidget - MARGIN - imgUpdate.Width
        Dim yButton As Integer = MARGIN * 2 + imgRight.Height
        yButton = widgetMgr.showImageAt(imgUpdate, xButton, yButton, "UPDATE", Nothing) + MARGIN
        yButton = widgetMgr.showImageAt(imgUpdateAll, xButton, yButton, "ALL_UPDATE", Nothing) + MARGIN
        yButton = widgetMgr.showImageAt(imgBrowser, xButton, yButton, "BROWSE", Nothing) + MARGIN
        widgetMgr.showImageAt(imgAirQuality, xButton, yButton, "AIR_INFO", Nothing)
    End Sub

    ''' <summary>
    ''' An icon with its line of text to its right.
    ''' </summary>
    Private Sub showIconAndText(ByVal icon As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal text As String)
        ' Shared by the weather view and the air panel; the text is allowed the full widget width.
        widgetMgr.showImageAt(icon, x, y, "", Nothing)
        widgetMgr.showTextAt(text, fntTodayInfo, x + icon.Width + MARGIN, y, WidthWidget, 1, True)
    End Sub

    ''' <summary>
    ''' The tapped forecast day's details, or the UV index, air quality and pollen of the current
    ''' city, with a close button.
    ''' </summary>
    Private Sub drawPanel()
        ' DrawWidget calls this only when the current slot is not Nothing, so w is set.
        Dim w As WeatherInfo = weather(currentWeatherIndex)
        Dim x As Integer = MARGIN
        Dim y As Integer = MARGIN
        If panel = PANEL_DETAILS Then
            ' The forecast attached to the tapped column, stored by handleClick's DETAILS branch.
            Dim f As WeatherForecast = panelWeatherForecast
            If IO.File.Exists(DirWidget & "/gfx/" & f.dayIcon & ".png") Then
                Using icon As New Bitmap(DirWidget & "/gfx/" & f.dayIcon & ".png")
                    widgetMgr.showImageAt(icon, x, y, "", Nothing)
                    x += icon.Width + MARGIN
                End Using
            End If
            Dim text As String = f.forecastDay & " " & f.getDate.ToString(dateFormat) & vbLf & _
                "High " & f.dayHigh & "°, low " & f.dayLow & "° (feels like " & f.dayRealFeelHigh & "°/" & f.dayRealFeelLow & "°)" & vbLf & _
                "Sunrise " & f.sunRise & ", sunset " & f.sunSet & vbLf & _
                "Rain " & f.dayPrecipationAmount & " " & w.unitRainAmount & ", wind " & f.dayWindSpeed & " " & w.unitSpeed & vbLf & _
                f.dayShortText & vbLf & f.dayLongText
            ' The wrap width leaves room for the button column at the right edge.
            widgetMgr.showTextAt(text, fntTodayInfo, x, y, WidthWidget - x - MARGIN * 3 - imgUpdate.Width, 8, False)
        ElseIf panel = PANEL_AIR_INFO Then
            ' These values are copied from the current city's weather on every draw of this panel.
            currentUvIndex = w.uvIndex
            airQuality = w.airQuality
            treePollen = w.treePollen
            weedPollen = w.weedPollen
            moldPollen = w.moldPollen
            grassPollen = w.grassPollen
            ' The pointers mark the level on the scales: UV 0-11, pollen low, moderate, high.
            y = widgetMgr.showImageAt(imgUvIndex, x, y, "", Nothing)
            ' The pointer is centred on the UV value's share of the scale, capped at 11. Scale 110
            ' wide, pointer 10, UV "5": 5 + 110 * 5 / 11 - 5 = 50. Text that Val cannot read gives
            ' 0, the left end.
            widgetMgr.showImageAt(imgUvIndexPointer, x + imgUvIndex.Width * Math.Min(Val(currentUvIndex), 11) / 11 - imgUvIndexPointer.Width / 2, y, "", Nothing)
            ' The UV label stays on the top row, beside the scale.
            widgetMgr.showTextAt("UV index " & currentUvIndex, fntTodayInfo, x + imgUvIndex.Width + MARGIN, MARGIN, WidthWidget, 1, True)
            y += imgUvIndexPointer.Height + MARGIN
            showIconAndText(imgAirQuality, x, y, "Air quality: " & airQuality)
            y += imgAirQuality.Height + MARGIN
            Dim yPollen As Integer = widgetMgr.showImageAt(imgPollen, x, y, "", Nothing)
            ' Only tree pollen moves the pointer. "Moderate" gives IndexOf 1, so level 2; a value
            ' outside the three words gives level 0.
            Dim level As Integer = Array.IndexOf({"low", "moderate", "high"}, LCase(treePollen)) + 1
            ' The pointer's right edge ends at the level's third of the scale. Scale 90 wide,
            ' level 2: x + 60 - pointer width. Level 0 places it left of the scale.
            widgetMgr.showImageAt(imgPollenPointer, x + imgPollen.Width * level / 3 - imgPollenPointer.Width, yPollen, "", Nothing)
            widgetMgr.showTextAt("Pollen: trees " & treePollen & ", weeds " & weedPollen & ", mold " & moldPollen & ", grass " & grassPollen, _
                                 fntTodayInfo, x + imgPollen.Width + MARGIN, y, WidthWidget - x - imgPollen.Width - MARGIN * 3 - imgUpdate.Width, 3, False)
        End If
        ' The close mark sits top right; its id only sets forceRefresh, which brings back the
        ' weather view.
        widgetMgr.showTextAt("[X]", fntCity, WidthWidget - MARGIN - widgetMgr.getTextWidth("[X]", fntCity), MARGIN, WidthWidget, 1, True, "CLOSE_PANEL", Nothing)
    End Sub

    Public Sub DisposeWidget()
        Try
            If BGApp IsNot Nothing Then
                ' Only the background bitmap is released here.
                BGApp.Dispose()
                BGApp = Nothing
            End If
            If autoUpdateThread IsNot Nothing Then
                ' The abort raises inside autoUpdate, whose Catch logs it.
                autoUpdateThread.Abort()
            End If
        Catch ex As Exception
            MsgBox("DisposeWidget() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Public Sub ClickOnWidget(ByVal Position As Rectangle, _
                             ByVal PointMouse As Point)
        Try
            ' Hit testing is left to the WidgetManager, which was given the tagged regions during
            ' the last redraw.
            widgetMgr.onClick(pointMouse)
        Catch ex As Exception
            MsgBox("ClickOnWidget() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        Try
            ' Matching ignores case. Any other string ends the function with Integer's default, 0.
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
            If id.StartsWith("NEXT_CITY") Then
                ' Scans forward to the next slot with weather and wraps to 0 past the end. With
                ' weather in slots 0 and 2 and slot 2 shown, slots 3 to 5 are empty, so the index
                ' reaches 6 and becomes 0.
                currentWeatherIndex += 1
                While currentWeatherIndex < weather.Length
                    If weather(currentWeatherIndex) IsNot Nothing Then Exit While
                    currentWeatherIndex += 1
                End While
                If currentWeatherIndex >= weather.Length Then currentWeatherIndex = 0
                forceRefresh = True

            ElseIf id.StartsWith("PREV_CITY") Then
                ' Scans backward, starting from the last slot when leaving slot 0. With weather in
                ' slots 0 and 2 and slot 2 shown, slot 1 is empty, so the scan stops at 0.
                currentWeatherIndex -= 1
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
                Dim browserStart As New ProcessStartInfo
                browserStart.UseShellExecute = True
                ' The page path is the stored location with its pipes turned into slashes;
                ' UseShellExecute has the shell open it in the default browser.
                browserStart.FileName = "http://www.accuweather.com/m/en-us/" & Replace(locations(currentWeatherIndex), "|", "/") & "/Forecast.aspx?md=1"
                Process.Start(browserStart)

            ElseIf id.StartsWith("DETAILS") Then
                ' getInfo returns the forecast attached to the tapped column when it was drawn.
                Dim forecast As WeatherForecast = CType(info.getInfo, WeatherForecast)
                If forecast IsNot Nothing Then
                    panelWeatherForecast = forecast
                    panel = PANEL_DETAILS
                    showPanel = True
                End If

            ElseIf id = "AIR_INFO" Then
                ' Only the flags change here; the panel appears on the next DrawWidget call.
                panel = PANEL_AIR_INFO
                showPanel = True
            ElseIf id.StartsWith("ALL_UPDATE") Then
                log.log(1, "Update all...")
                ' Runs on its own thread so the tap returns at once; updateWeather itself returns
                ' if an update is already running.
                Dim t As New Thread(AddressOf updateWeather)
                t.Start()

            ElseIf id.StartsWith("UPDATE") Then
                log.log(1, "Update single...")
                If Not updating Then
                    updating = True
                    numCitiesUpdating = 1
                    numCitiesUpdated = 0
                    ' Counters are set to one pending city so the handler's completion branch runs
                    ' after this single callback, which clears updating; until then no other update
                    ' starts.
                    Dim w As New WeatherUpdater(currentWeatherIndex, locations(currentWeatherIndex), unit, updateOnly, updateType, dirWidget, AddressOf weatherUpdaterHandler, log)
                    Dim t As New Thread(AddressOf w.update)
                    t.Start()
                    ' A short pause after starting the worker thread before the click handler
                    ' returns.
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
        ' The lock on the instance, shared with weatherUpdaterHandler, makes the check and the
        ' setting of updating one step, so two update-all runs cannot both start.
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
        For i = 0 To 5
            ' Clearing every slot makes each city show the updating text until its reply arrives.
            weather(i) = Nothing
            updatedCities(i) = ""
        Next

        log.log(4, "Start updating weather")

        ' Every city to update is counted before the first updater starts, so that no callback
        ' can find the run complete early.
        For i = 0 To numLocations - 1
            If locations(i) <> "" Then numCitiesUpdating += 1
        Next

        ' Each pass picks the location with the oldest update time
        For i = 0 To numLocations - 1
            ' Each pass takes the earliest time, with the first index winning ties, then marks it
            ' with Now so it is not picked again. Times 10:00, 09:00 and 11:00 start slots 1, 0,
            ' 2; when all are unset, the order is 0, 1, 2.
            indexCurrentMinUpdateTime = 0
            newMinUpdateTime = updateTimes(0)
            For j = 1 To numLocations - 1
                If updateTimes(j) < newMinUpdateTime Then
                    indexCurrentMinUpdateTime = j
                    newMinUpdateTime = updateTimes(j)
                End If
            Next j
            updateTimes(indexCurrentMinUpdateTime) = System.DateTime.Now

            'Update the city if the location is not empty, else go to the next city
            If locations(indexCurrentMinUpdateTime) <> "" Then
                log.log(4, "Update thread for location: " & locations(indexCurrentMinUpdateTime))
                Dim w As New WeatherUpdater(indexCurrentMinUpdateTime, locations(indexCurrentMinUpdateTime), unit, updateOnly, updateType, dirWidget, AddressOf weatherUpdaterHandler, log)
                Dim t As New Thread(AddressOf w.update)
                t.Start()
                ' The starts are spaced 100 ms apart, which also makes each Now mark later than
                ' the one before.
                System.Threading.Thread.Sleep(100)
            End If
        Next

        Return Nothing   ' Does not return anything
    End Function

    Public Function weatherUpdaterHandler(ByVal index As Integer, ByVal location As String, _
                                          ByVal wInfo As WeatherInfo, ByVal updateSucceeded As Boolean) As Boolean
        ' Replies arrive on the updaters' threads; the lock keeps the counters, slots and file
        ' writing from interleaving.
        SyncLock Me
            Dim i As Integer

            ' Widget logic
            numCitiesUpdated += 1
            log.log(4, "Cities updated: " & CStr(numCitiesUpdated))
            If updateSucceeded Then
                locationsUpdatePriority(index) = DateTime.Now
            End If

            If Not wInfo Is Nothing Then
                ' Update complete; copy weather info to our local array
                log.log(4, "Got weather info for location: " & locations(Index))
                ' The new weather is stored at once and appears at the next full redraw.
                weather(index) = wInfo
                updatedCities(index) = wInfo.city
                updatedLocations(index) = location
                index += 1
            End If

            ' A single-city update set the count to 1, so its one reply ends the run here.
            If numCitiesUpdated >= numCitiesUpdating Then
                ' Done updating: update the list of cities to be stored in the cities.txt file
                Dim citiesFile As New WidgetSettings(dirWidget & "/cities.txt")
                ' cities.txt is rewritten from scratch, with one entry for each slot whose city
                ' name is not empty.
                citiesFile.clearSettings()
                For i = 0 To 4
                    If updatedCities(i) <> "" Then
                        citiesFile.addSetting(updatedLocations(i), updatedCities(i))
                    End If
                Next
                LastUpdate = DateTime.Now
                updating = False
                ' The completed run triggers a full redraw with the new data.
                forceRefresh = True
            End If
        End SyncLock
    End Function

    Public Sub autoUpdate()
        Dim timeForUpdate As DateTime

        Try
            ' The first automatic update comes updateFrequency minutes after start, 60 by default.
            timeForUpdate = DateTime.Now.AddMinutes(updateFrequency)
            While True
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
                ' With this polling interval, an update may start up to about five seconds after
                ' its deadline.
                Thread.Sleep(5000)
            End While
        Catch ex As Exception
            ' The endless loop is left only through an exception, such as the abort raised by
            ' DisposeWidget.
            log.log(4, "Auto update exception: " & ex.Message)
        End Try
    End Sub

End Class
