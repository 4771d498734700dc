Imports System.Globalization

Namespace wmdsoft.androkkid.widget

    ''' <summary>
    ''' Called once when a weather update ends: the updater's index and location, the weather (the last
    ''' saved one when the update failed, Nothing when there is none) and whether the update succeeded.
    ''' </summary>
    Public Delegate Function WeatherUpdateHandler(ByVal index As Integer, ByVal location As String, ByVal wInfo As WeatherInfo, ByVal updateSucceeded As Boolean) As Boolean

    ''' <summary>
    ''' One day of a forecast.
    ''' </summary>
    Public Class WeatherForecast
        Private ReadOnly day As Date
        Public forecastDay, dayIcon, dayHigh, dayLow, dayRealFeelHigh, dayRealFeelLow, sunRise, sunSet As String
        Public dayPrecipationAmount, dayWindSpeed, dayShortText, dayLongText As String

        Friend Sub New(ByVal settings As WidgetSettings, ByVal key As String)
            day = WeatherInfo.parse(settings.getSetting(key & ".date", ""))
            forecastDay = settings.getSetting(key & ".day", day.ToString("dddd"))
            dayIcon = settings.getSetting(key & ".icon", "")
            dayHigh = settings.getSetting(key & ".high", "")
            dayLow = settings.getSetting(key & ".low", "")
            dayRealFeelHigh = settings.getSetting(key & ".realFeelHigh", "")
            dayRealFeelLow = settings.getSetting(key & ".realFeelLow", "")
            sunRise = settings.getSetting(key & ".sunRise", "")
            sunSet = settings.getSetting(key & ".sunSet", "")
            dayPrecipationAmount = settings.getSetting(key & ".precipitation", "")
            dayWindSpeed = settings.getSetting(key & ".windSpeed", "")
            dayShortText = settings.getSetting(key & ".shortText", "")
            dayLongText = settings.getSetting(key & ".longText", "")
        End Sub

        Public Function getDate() As Date
            Return day
        End Function
    End Class

    ''' <summary>
    ''' The weather of one location, read from a weather file: "key=value" lines, as the weather service
    ''' answers and as the updater saves them (README: "Weather files").
    ''' </summary>
    Public Class WeatherInfo
        Private ReadOnly time As Date
        Public city, currentText, currentIcon, currentTemperature, currentWindSpeed, currentPressure, currentHumidity, currentVisibility As String
        Public unitTemp, unitSpeed, unitRainAmount As String
        Public uvIndex, airQuality, treePollen, weedPollen, moldPollen, grassPollen As String
        Public forecast() As WeatherForecast

        Public Sub New(ByVal file As String)
            Dim settings As New WidgetSettings(file)
            city = settings.getSetting("city", "")
            time = parse(settings.getSetting("date", ""))
            currentText = settings.getSetting("currentText", "")
            currentIcon = settings.getSetting("currentIcon", "")
            currentTemperature = settings.getSetting("currentTemperature", "")
            currentWindSpeed = settings.getSetting("currentWindSpeed", "")
            currentPressure = settings.getSetting("currentPressure", "")
            currentHumidity = settings.getSetting("currentHumidity", "")
            currentVisibility = settings.getSetting("currentVisibility", "")
            unitTemp = settings.getSetting("unitTemp", "C")
            unitSpeed = settings.getSetting("unitSpeed", "km/h")
            unitRainAmount = settings.getSetting("unitRainAmount", "mm")
            uvIndex = settings.getSetting("uvIndex", "")
            airQuality = settings.getSetting("airQuality", "")
            treePollen = settings.getSetting("treePollen", "")
            weedPollen = settings.getSetting("weedPollen", "")
            moldPollen = settings.getSetting("moldPollen", "")
            grassPollen = settings.getSetting("grassPollen", "")
            ReDim forecast(CInt(settings.getSetting("forecastDays", 0)) - 1)
            For i As Integer = 0 To forecast.Length - 1
                forecast(i) = New WeatherForecast(settings, "forecast" & (i + 1))
            Next
        End Sub

        ''' <summary>
        ''' When the weather was observed.
        ''' </summary>
        Public Function getDate() As Date
            Return time
        End Function

        Friend Shared Function parse(ByVal text As String) As Date
            Dim value As Date
            Date.TryParseExact(text, {"yyyy-MM-dd HH:mm", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, value)
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Fetches the weather of a location ("region|country|city"; its last part names the file) from the
    ''' weather service whose address is the weatherService setting in dir/settings.txt, in the given
    ''' unit, and saves it as dir/&lt;last part&gt;.txt. With updateType "no_update" it keeps to the saved file.
    ''' </summary>
    Public Class WeatherUpdater
        Private ReadOnly index As Integer
        Private ReadOnly location, unit, updateType, dir As String
        Private ReadOnly handler As WeatherUpdateHandler
        Private ReadOnly log As DebugLog

        ''' <param name="updateOnly">Has no meaning for this service.</param>
        Public Sub New(ByVal index As Integer, ByVal location As String, ByVal unit As String, ByVal updateOnly As Boolean, ByVal updateType As String, _
                       ByVal dir As String, ByVal handler As WeatherUpdateHandler, ByVal log As DebugLog)
            Me.index = index
            Me.location = location
            Me.unit = unit
            Me.updateType = updateType
            Me.dir = dir
            Me.handler = handler
            Me.log = log
        End Sub

        Private ReadOnly Property file() As String
            Get
                Return dir & "/" & location.Split("|"c).Last() & ".txt"
            End Get
        End Property

        ''' <summary>
        ''' The saved weather, or Nothing where there is none.
        ''' </summary>
        Public Function getLatest() As WeatherInfo
            If Not IO.File.Exists(file) Then Return Nothing
            Return New WeatherInfo(file)
        End Function

        ''' <summary>
        ''' Fetches and saves the weather, then hands the result to the handler, once, whatever happened.
        ''' </summary>
        Public Sub update()
            Dim succeeded As Boolean = False
            Try
                If updateType <> "no_update" Then
                    Dim address As String = New WidgetSettings(dir & "/settings.txt").getSetting("weatherService", "")
                    Dim request As Net.WebRequest = Net.WebRequest.Create(address & "/" & Replace(location, "|", "/") & ".txt?unit=" & Uri.EscapeDataString(unit))
                    request.Timeout = 10000
                    Using response As Net.WebResponse = request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream())
                        IO.File.WriteAllText(file, reader.ReadToEnd())
                    End Using
                End If
                succeeded = True
            Catch ex As Exception
                If log IsNot Nothing Then log.log(DebugLog.LOG_ERROR, "Weather update of " & location & " failed: " & ex.Message)
            End Try
            Dim latest As WeatherInfo = Nothing
            Try
                latest = getLatest()
            Catch ex As Exception
                succeeded = False
            End Try
            If handler IsNot Nothing Then handler(index, location, latest, succeeded)
        End Sub
    End Class

End Namespace
