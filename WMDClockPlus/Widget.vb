#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Drawing
Imports WMDAndrokkidLib
Imports WMDAndrokkidLib.wmdsoft.androkkid.widget
Imports System.Drawing.Imaging
Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.WindowsMobile.Status

#End Region

''' <summary>
''' The host calls DrawWidget to paint, ClickOnWidget on a tap, GetDimension for its size and
''' DisposeWidget on unload. All drawing goes through widgetMgr's buffer.
''' </summary>
Public Class Widget
#Region "Constants"
    'Device profiles
    Private Const PROFILE_RING As Integer = 0
    Private Const PROFILE_VIBRATE As Integer = 1
    Private Const PROFILE_MUTE As Integer = 2

    'Wifi status
    Private Const WIFI_CONNECTED As Integer = 0
    Private Const WIFI_POWER_OFF As Integer = 1
    Private Const WIFI_NOT_CONNECTED As Integer = 2

    'Weather panels
    Private Const PANEL_NONE As Integer = 0
    ''' <summary>
    ''' Values for showPanel and previousPanel. handleClick sets them from the click id, and
    ''' DrawWidget draws a panel over the clock once per change.
    ''' </summary>
    Private Const PANEL_WEATHER_CURRENT As Integer = 1
    Private Const PANEL_WEATHER_FORECAST As Integer = 2
    Private Const PANEL_WEATHER_TODAY As Integer = 3
    Private Const PANEL_WEATHER_WMD_WEATHER As Integer = 4

    'Panel buttons (next to close button)
    Private Const BUTTON_LEFT As Integer = 0
    ''' <summary>
    ''' showButton treats BUTTON_RIGHT coordinates as the bottom-right corner of the button, and any
    ''' other value as its top-left.
    ''' </summary>
    Private Const BUTTON_RIGHT As Integer = 1

    'Spacing between the different elements
    Private Const MARGIN As Integer = 10

    ''' <summary>
    ''' Passed to addIcon as pos, which decides column, anchor edge and direction.
    ''' </summary>
    Private Const LEFT_ICON As Integer = 0
    Private Const RIGHT_ICON As Integer = 1
    Private Const BOTTOM_ICON As Integer = 2
#End Region

#Region "Variables"
    Private scaleWidth As Single
    Private scaleHeight As Single
    Private DirWidget As String 'The folder in which the widget is executed (ie. \Windows\Widget)
    Private DirGfx As String 'the folder under the widget dir in which the gfx files of the widget are stored
    Private DirSkin As String    'The directory under the gfx directory containing the skin
    Private WidthWidget As Integer  'original width of the widget, before the skin file is loaded
    Private HeightWidget As Integer 'original height of the widget, before the skin file is loaded
    Private SettingsFile As String   'File in which settings for the widget are stored
    Private LastTime As String      'String containing the last time in HH.mm notation (ie. 16.53), use to check if it changed
    Private bmpClock As Bitmap      'The resized clock image to be shown
    Private weather As GorapsWeather
    Private weatherAvailable As Boolean

#Region "OMS Added"
    Private widgetMgr As WidgetManager

    Private imgBackground As Bitmap
    Private imgClockBackground As Bitmap
    Private imgWifiConnected As Bitmap
    Private imgWifiOff As Bitmap
    Private imgWifiNotConnected As Bitmap
    Private imgBluetoothOn As Bitmap
    Private imgBluetoothOff As Bitmap
    Private imgSms As Bitmap
    Private imgSmsNone As Bitmap
    Private imgMail As Bitmap
    Private imgNoMail As Bitmap
    Private imgVoiceMail As Bitmap
    Private imgVoiceMailUnread As Bitmap
    Private imgPhone As Bitmap
    Private imgPhoneMissedCalls As Bitmap
    Private imgBattery As Bitmap
    Private imgBatterySmall As Bitmap
    Private imgBatteryCharged As Bitmap
    Private imgBatteryMedium As Bitmap
    Private imgBatteryLow As Bitmap
    Private imgProfileMute As Bitmap
    Private imgProfileRing As Bitmap
    Private imgProfileVibrate As Bitmap
    Private imgAlarmOn As Bitmap
    Private imgAlarmOff As Bitmap
    Private imgAm As Bitmap
    Private imgPm As Bitmap
    Private imgButton As Bitmap
    Private imgPanelBackground As Bitmap
    Private imgPanelClose As Bitmap
    Private imgPanelUpdate As Bitmap
    Private imgNextAlarm As Bitmap
    ''' <summary>
    ''' Filled in by getImage in load order. Custom icon strings refer to these images by index.
    ''' </summary>
    Private imgCustom As ArrayList 'Custom images supplied
    Private customImgCount As Integer 'Count of custom images supplied
    Private iconOffset As Integer 'Y Offset to start putting icons in.
    ''' <summary>
    ''' Every bitmap getImage loads is added here, so DisposeWidget can release them all.
    ''' </summary>
    Private images As ArrayList 'list of images in the widget image management

    Private showWeather As Boolean
    Private showWifi As Boolean
    Private showBluetooth As Boolean
    Private showProfile As Boolean
    Private showBattery As Boolean
    Private showBatterySmall As Boolean
    Private showBatteryPct As Boolean
    Private showAlarm As Boolean
    Private showMissedCalls As Boolean
    Private showSms As Boolean
    Private showMail As Boolean
    Private showVoiceMail As Boolean

    Private wifiExe As String
    Private bluetoothExe As String
    Private alarmExe As String
    Private phoneExe As String
    Private voiceMailExe As String
    Private mailInbox As String

    'ArrayLists for holding the icons to process
    Dim leftIcons As ArrayList 'icons listed to appear left from the clock (and beyond)
    Dim rightIcons As ArrayList 'icons listed to appear right from the clock (and beyond)
    Dim bottomIcons As ArrayList 'icons listed to appear from the bottom of the clock 

    'fonts for the widget
    Dim fntDate As New WidgetFont()
    Dim fntWeather As New WidgetFont()
    Dim fntClock As New WidgetFont()
    Dim fntSms As New WidgetFont()
    Dim fntBattery As New WidgetFont()
    Dim fntBatteryOutline As New WidgetFont()
    Dim fntBatterySmall As New WidgetFont()
    Dim fntAlarm As New WidgetFont()
    Dim fntUnlockInfo As New WidgetFont()
    Dim fntPanel As New WidgetFont()
    Dim fntClockAmPm As New WidgetFont()
    Dim fntClockTemps As New WidgetFont()
    Dim fntClockCurrentTemp As New WidgetFont()
    Dim fntClockCity As New WidgetFont()
    Dim fntClockDate As New WidgetFont()
    Dim fntClockAlarm As New WidgetFont()
    Dim fntWeatherUpdateTime As New WidgetFont()

    ''' <summary>
    ''' Set by the state checks, panel changes and clicks. Cleared when the redraw starts and again
    ''' at the end of DrawWidget.
    ''' </summary>
    Dim forceRefresh As Boolean 'force a refresh of the widget
    ''' <summary>
    ''' Times both the 1-second state poll and the 5-second weather poll.
    ''' </summary>
    Dim lastRefresh As Date     'latest time the widget was drawn

    ''' <summary>
    ''' Also set when the user starts an update by hand, which postpones the automatic one.
    ''' </summary>
    Dim lastWeatherRefresh As Date
    Dim showPanel As Integer
    Dim previousPanel As Integer

    Dim usePanel As Boolean
    Dim alarmInClock As Boolean
    Dim dateInClock As Boolean
    Dim dateInClockFormat As String
    Dim bottomIconsSpacing As Integer
    ''' <summary>
    ''' In seconds. 0 or less turns automatic updates off.
    ''' </summary>
    Dim weatherUpdateInterval As Integer
    Dim confirmWeatherUpdate As Boolean

    Dim useZalsaTra As Boolean
    Dim zalsaTraLocation As String
    Dim zalsaTraDir As String
    Dim zalsaTraUnit As String
    Dim wmdCity As String
    ''' <summary>
    ''' Compared with the weather file's write time so the file is only parsed again after it
    ''' changes.
    ''' </summary>
    Dim zalsaTraLastUpdated As Date

    ''' <summary>
    ''' When False, the weather text and its click areas are left out and the unlock text is drawn.
    ''' </summary>
    Dim isUnlocked As Boolean

#End Region

    Private profile As clsNotification
    Private alarmInfo As String
    Private currentUnreadSms, currentUnreadMail, currentUnreadVoiceMail As Integer
    Private currentMissedCalls As Integer
    Private currentWifiState As Integer
    Private currentBluetoothState As Boolean
    Private currentProfile As clsNotification.SoundType
    Private currentWeatherDate As Date
    Private zalsaTraInfo As WeatherInfo
    ''' <summary>
    ''' -1 means no forecast for today was found in the last redraw.
    ''' </summary>
    Private todayForecastIndex As Integer
    Private daysOfWeek As String()

    Private storageCards As ArrayList

    ''' <summary>
    ''' The Y values of these rectangles are offsets from the y where the clock starts, not absolute
    ''' positions.
    ''' </summary>
    Private clockBgLeft As Rectangle
    Private clockBgRight As Rectangle
    Private clockDigitsLeft As Rectangle
    Private clockDigitsRight As Rectangle
    Private clockAmPm As Rectangle
    Private clockDate As Rectangle
    Private alarmText As Rectangle
    Private clockClickZone As Rectangle

    Private log As DebugLog

    ''' <summary>
    ''' Buffer filled by GetSystemPowerStatusEx each time a battery icon is drawn.
    ''' </summary>
    Private SPS As SYSTEM_POWER_STATUS_EX

#End Region

    ''' <summary>
    ''' coredll is the Windows CE system library. The structure is passed ByRef so the native call
    ''' can fill it in.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coredll", EntryPoint:="GetSystemPowerStatusEx")> _
    Private Shared Function GetSystemPowerStatusEx( _
    ByRef sps As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) As Boolean

    End Function

    ''' <summary>
    ''' Field order and sizes must match the native SYSTEM_POWER_STATUS_EX layout that coredll fills
    ''' in. The Reserved fields hold that layout and must not be removed or reordered.
    ''' BatteryLifePercent is 0 to 100, or 255 when the level is unknown.
    ''' </summary>
    Private Structure SYSTEM_POWER_STATUS_EX
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Int32
        Public BatteryFullLifeTime As Int32
        Public Reserved2 As Byte
        Public BackupBatteryFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As Int32
        Public BackupBatteryFullLifeTime As Int32
    End Structure

    ''' <summary>
    ''' Reads weather that an external script writes under HKEY_LOCAL_MACHINE. Page1 holds the
    ''' update time and city, Page2 the current conditions, and Page3 to Page7 one forecast day
    ''' each. The registry is only read at construction and when update() sees a new update time.
    ''' </summary>
    Private Class GorapsWeather
        Private _gorapsWeatherKey As RegistryKey
        Private _weatherInfo As New Dictionary(Of DateTime, GorapsWeatherItem)
        Private _hasWeatherInfo As Boolean = False
        Private _gorapsWeatherDir As Object = "/GORAPSWeather"
        Private _updateTime As DateTime = DateTime.MinValue
        Private _previousUpdateTime As DateTime
        Private _shortString1 As String = ""
        Private _shortString2 As String = ""
        Private _longString As String = ""
        Dim _image As Bitmap
        Dim _log As DebugLog
        Dim _weatherScript As String
        Dim _weatherRegKey As String

        Public currentTemp As String = ""
        Public currentTodayTemps As String = ""
        Public currentUpdateTime As String = ""
        Public currentWind As String = ""
        Public currentHumidity As String = ""
        Public currentDescription As String = ""
        Public currentIcon As String = ""
        Public currentCity As String = "City unknown"

        Public Sub New(ByVal widgetPath As String, ByVal weatherScript As String, ByVal weatherRegKey As String, ByVal log As DebugLog)
            ' Keeps everything before the last slash, so the weather folder is looked for
            ' beside the widget folder. A path without a slash makes LastIndexOf return -1,
            ' which Left rejects with an exception.
            widgetPath = Left(widgetPath, widgetPath.LastIndexOf("/"))

            ' Without the weather folder, the script, registry key and log stay Nothing and no
            ' data is read. hasWeatherInfo then stays False and getUpdateTime returns MaxValue.
            If Directory.Exists(widgetPath & _gorapsWeatherDir) Then
                _gorapsWeatherDir = widgetPath & _gorapsWeatherDir

                _weatherScript = weatherScript
                ' Either Nothing or an empty string falls back to the default script inside the
                ' weather folder.
                If _weatherScript Is Nothing Or _weatherScript = "" Then
                    _weatherScript = _gorapsWeatherDir & "/" & "GorapsWeather.mscr"
                End If

                _weatherRegKey = weatherRegKey
                If _weatherRegKey Is Nothing Or _weatherRegKey = "" Then
                    _weatherRegKey = "Software\Goraps\GorapsWeather"
                End If

                _log = log

                ' The first read happens here, and its time becomes the baseline that hasUpdated
                ' compares against.
                _update()
                _previousUpdateTime = _updateTime
            End If
        End Sub

        ''' <summary>
        ''' _gorapsWeatherKey must be opened before getUpdateTime is called, because getUpdateTime
        ''' returns MaxValue while it is Nothing.
        ''' </summary>
        Private Sub _update()
            Try
                Dim LocalMachine As RegistryKey = Registry.LocalMachine
                If Not _gorapsWeatherKey Is Nothing Then _gorapsWeatherKey.Close()
                _gorapsWeatherKey = LocalMachine.OpenSubKey(_weatherRegKey, False)

                If Not _gorapsWeatherKey Is Nothing Then
                    Dim arTemp() As String
                    Dim sDay As String
                    Dim sIcon As String = ""
                    Dim sTemp As String = ""
                    Dim sDesc As String = ""
                    Dim sWind As String = ""
                    Dim sOther As String = ""
                    Dim dWeatherDay As DateTime
                    Dim key As RegistryKey

                    _updateTime = getUpdateTime()

                    key = _gorapsWeatherKey.OpenSubKey("Page2")
                    If Not key Is Nothing Then
                        currentDescription = key.GetValue("Desc")
                        currentTemp = key.GetValue("CurrentTemp2")
                        currentTodayTemps = "Temp (hi/lo): " & key.GetValue("TodayTemps")
                        currentIcon = key.GetValue("CurrentIcon")
                        currentWind = key.GetValue("Winds")
                        sOther = key.GetValue("Other")

                        ' _shortString1 is the text before "feels" followed by CurrentTemp2, and
                        ' _shortString2 the rest from "feels" on (empty without it).
                        Dim intFeels As Integer = currentDescription.IndexOf("feels")
                        If intFeels < 0 Then intFeels = currentDescription.Length
                        _shortString1 = Trim(Left(currentDescription, intFeels)) & " " & key.GetValue("CurrentTemp2")
                        _shortString2 = Mid(currentDescription, intFeels + 1)

                        ' Other is a comma-separated list. Only the entry starting with Humidity
                        ' is kept, and if several match, the last one wins.
                        Dim arWeather() As String = sOther.Split(",")
                        For Each s As String In arWeather
                            If s.Trim().StartsWith("Humidity") Then
                                currentHumidity = Trim(s)
                            End If
                        Next

                        currentUpdateTime = "Updated at " & _updateTime.ToShortTimeString

                        If currentIcon <> "" Then
                            If Not _image Is Nothing Then _image.Dispose()
                            _image = New Bitmap(getIconPath(currentIcon))
                        End If
                        key.Close()
                    End If

                    ' The dictionary is rebuilt on each read, so days no longer present in the
                    ' registry are dropped.
                    _weatherInfo = New Dictionary(Of Date, GorapsWeatherItem)
                    ' Pages 3 to 7 each hold one forecast day. Missing pages are skipped.
                    For i As Integer = 3 To 7
                        key = _gorapsWeatherKey.OpenSubKey("Page" & i.ToString)

                        If Not key Is Nothing Then
                            sTemp = key.GetValue("Temps")
                            sIcon = key.GetValue("ForecastIcon")
                            sWind = key.GetValue("Winds")
                            sDesc = key.GetValue("Desc")
                            sOther = key.GetValue("Other")
                            sDay = key.GetValue("Day")

                            'trim first part containing name of day
                            sDay = Trim(Mid(sDay, InStr(sDay, ",") + 1))

                            'split day in day, month and year + convert time 
                            arTemp = Split(sDay, "/")
                            ' Day holds a weekday name, a comma, then month/day/year. After
                            ' splitting on "/", element 2 is the year, element 0 the month and
                            ' element 1 the day.
                            dWeatherDay = New DateTime(arTemp.GetValue(2), arTemp.GetValue(0), arTemp.GetValue(1))

                            ' Keys are whole days. Two pages with the same day make Add throw,
                            ' which ends the update in the catch below with the dictionary only
                            ' partly filled.
                            _weatherInfo.Add(dWeatherDay, New GorapsWeatherItem(dWeatherDay, sIcon, sTemp, sDesc, sWind, sOther, getUpdateScript()))
                            key.Close()
                        End If
                    Next


                    ' _hasWeatherInfo is only ever set to True. Once any forecast has been read,
                    ' hasUpdated keeps polling the registry.
                    If _weatherInfo.Count > 0 Then
                        _hasWeatherInfo = True
                    End If
                End If
            Catch ex As Exception
                _log.log(4, "Goraps weather problem: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Re-reads all pages only when the Page1 time has moved by at least a minute, then moves
        ''' the baseline.
        ''' </summary>
        Public Sub update()
            If hasUpdated() Then
                _update()
                _previousUpdateTime = _updateTime
            End If
        End Sub

        ''' <summary>
        ''' The update time combines the clock time at the end of Page1's Time value with the date
        ''' of the Page3 forecast. Page3 is the first of the forecast pages read by _update. As a
        ''' side effect, currentCity becomes the first comma-separated field of Time, so every call
        ''' refreshes it.
        ''' </summary>
        Public Function getUpdateTime() As DateTime
            If _gorapsWeatherKey Is Nothing Then
                Return DateTime.MaxValue
            End If

            Try
                Dim dResult As New DateTime
                dResult = DateTime.MaxValue

                Dim key(3) As RegistryKey
                key(1) = _gorapsWeatherKey

                If Not key(1) Is Nothing Then
                    key(2) = key(1).OpenSubKey("Page1")

                    If Not key(2) Is Nothing Then
                        Dim pageValue As String
                        pageValue = key(2).GetValue("Time")

                        Dim timeFields() As String
                        timeFields = pageValue.Split(",")
                        If timeFields.Length > 0 Then
                            currentCity = timeFields(0)
                        End If

                        ' The last 8 characters must be "hh:mm am" or "hh:mm pm". "07:45 pm" gives
                        ' minute 45 and hour 7 + 12 = 19, "12:10 am" hour 0 and "12:10 pm" 12.
                        ' Anything not ending in "am" is treated as pm.
                        pageValue = Right(pageValue, 8)

                        Dim iMin As Integer = Mid(pageValue, 4, 2)
                        Dim iHour As Integer
                        If (LCase(Right(pageValue, 2)) = "am") Then
                            iHour = Left(pageValue, 2) Mod 12
                        Else
                            iHour = Left(pageValue, 2) Mod 12 + 12
                        End If

                        'Get last day from page3 (last forecast)
                        key(2).Close()
                        key(2) = key(1).OpenSubKey("Page3")
                        pageValue = key(2).GetValue("Day")

                        'trim 
                        pageValue = Trim(Mid(pageValue, InStr(pageValue, ",") + 1))

                        Dim dateFields() As String = Split(pageValue, "/")
                        dResult = New DateTime(dateFields.GetValue(2), dateFields.GetValue(0), dateFields.GetValue(1), iHour, iMin, 0)
                        key(2).Close()
                    End If
                End If

                ' Missing keys or unparsable values return MaxValue. hasUpdated then sees a change
                ' against any real time and triggers a re-read.
                Return dResult
            Catch ex As Exception
                _log.log(1, "Exception getting weather update time: " & ex.Message)
            End Try

            Return DateTime.MaxValue
        End Function

        ''' <summary>
        ''' Calling this does not consume a change. _updateTime moves here, but _previousUpdateTime
        ''' moves only in update(), so DrawWidget can test hasUpdated in its 5-second check and
        ''' update() will still re-read the registry later in the same redraw.
        ''' </summary>
        Public Function hasUpdated() As Boolean
            If _hasWeatherInfo Then
                _updateTime = getUpdateTime()

                If DateDiff(DateInterval.Minute, _previousUpdateTime, _updateTime) <> 0 Then
                    Return True
                End If
            End If

            Return False
        End Function

        Public Function hasWeatherInfo() As Boolean
            Return _hasWeatherInfo
        End Function

        ''' <summary>
        ''' DateDiff by hour counts hour boundaries crossed, not elapsed time. An update at 14:05
        ''' read at 17:55 gives 3 and is used. One at 14:55 read at 18:05 gives 4 and is not. An
        ''' update time in the future, including MaxValue, gives a negative value and is not used.
        ''' </summary>
        Public Function useCurrentInfo() As Boolean
            Dim iDiff As Integer = DateDiff(DateInterval.Hour, _updateTime, Date.Now)
            Dim bUse As Boolean = (0 <= iDiff And iDiff < 4)
            Return bUse
        End Function

        Public Function getShortString1() As String
            Return _shortString1
        End Function

        Public Function getShortString2() As String
            Return _shortString2
        End Function

        Public Function getLongString() As String
            Return _longString
        End Function

        Public Function getImage() As Bitmap
            Return _image
        End Function

        ''' <summary>
        ''' The time of day is dropped, so any moment on a day finds that day's item. A day with no
        ''' item returns Nothing. The return type is Object, so callers assign it to
        ''' GorapsWeatherItem late-bound.
        ''' </summary>
        Public Function getItem(ByVal day As DateTime)
            Dim dCompDay As New DateTime(day.Year, day.Month, day.Day)

            If _weatherInfo.ContainsKey(dCompDay) Then
                Return _weatherInfo(dCompDay)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' For example, icon "12" gives "&lt;weather folder&gt;\gfx\12.png".
        ''' </summary>
        Public Function getIconPath(ByVal icon As String) As String
            Return _gorapsWeatherDir & "/gfx/" & icon & ".png"
        End Function

        Public Function getUpdateScript() As String
            Return _weatherScript
        End Function
    End Class

    ''' <summary>
    ''' Holds one forecast day as read from a Page3 to Page7 key. Temps is "hi/lo" and Other is a
    ''' comma-separated list, both split by the callers.
    ''' </summary>
    Private Class GorapsWeatherItem
        Private _date As DateTime
        Private _icon As String
        Private _temps As String
        Private _description As String
        Private _winds As String
        Private _other As String
        Private _updateScript As String

        Public Sub New(ByVal day As DateTime, ByVal icon As String, ByVal temps As String, ByVal description As String, ByVal winds As String, ByVal other As String, ByVal updateScript As String)
            _date = day
            _icon = icon
            _temps = temps
            _description = description
            _winds = winds
            _other = other
            _updateScript = updateScript
        End Sub

        Public Function getDate() As DateTime
            Return _date
        End Function

        Public Function getIcon() As String
            Return _icon
        End Function

        Public Function getTemps() As String
            Return _temps
        End Function

        Public Function getDescription() As String
            Return _description
        End Function

        Public Function getWinds() As String
            Return _winds
        End Function

        Public Function getOther() As String
            Return _other
        End Function

        Public Function getUpdateScript() As String
            Return _updateScript
        End Function
    End Class

#Region "Public Widget LoadWidget method"
    ''' <summary>
    ''' Reads the widget's settings (PathSettingsFile) and its skin (gfx/&lt;skin&gt;/skinSettings.txt):
    ''' images, layout rectangles, fonts, the three icon lists, the weather source and the programs
    ''' the taps start; then the unlock state.
    ''' </summary>
    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Try
            SettingsFile = PathSettingsFile
            DirWidget = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
            DirGfx = DirWidget & "/gfx"

            Dim settings As New WidgetSettings(SettingsFile)
            log = New DebugLog(DirWidget & "/Log.txt", 100, LCase(settings.getSetting("debugLevel", "none")))

            ' Either the shared WMD-WIDGETS key or this widget's own key unlocks it.
            For Each name As String In New String() {"WMD-WIDGETS", "WMD-CLOCKPLUS"}
                If New WmdUnlockVerification(name, log).verifySignature(DirWidget & "/unlock.txt", name) = UnlockErrorCode.Unlocked Then
                    isUnlocked = True
                End If
            Next

            ' Sizes are designed for a 480x640 portrait or 640x480 landscape screen.
            If SystemState.DisplayRotation = 0 Then
                scaleWidth = 480 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                scaleHeight = 640 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
            Else
                scaleWidth = 640 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                scaleHeight = 480 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
            End If

            images = New ArrayList
            imgCustom = New ArrayList

            DirSkin = DirGfx & "/" & settings.getSetting("skin", "default")
            Dim skin As New WidgetSettings(DirSkin & "/skinSettings.txt")
            imgBackground = New Bitmap(DirSkin & "/" & skin.getSetting("background", "background.png"))
            images.Add(imgBackground)
            WidthWidget = imgBackground.Width
            HeightWidget = imgBackground.Height
            imgClockBackground = New Bitmap(DirSkin & "/" & skin.getSetting("clockBackground", "clockBackground.png"))
            images.Add(imgClockBackground)
            imgNextAlarm = New Bitmap(DirSkin & "/" & skin.getSetting("nextAlarm", "nextAlarm.png"))
            images.Add(imgNextAlarm)
            imgAm = New Bitmap(DirSkin & "/" & skin.getSetting("am", "am.png"))
            images.Add(imgAm)
            imgPm = New Bitmap(DirSkin & "/" & skin.getSetting("pm", "pm.png"))
            images.Add(imgPm)

            clockBgLeft = getRectangle(skin, "clockBgLeft")
            clockBgRight = getRectangle(skin, "clockBgRight")
            clockDigitsLeft = getRectangle(skin, "clockDigitsLeft")
            clockDigitsRight = getRectangle(skin, "clockDigitsRight")
            clockAmPm = getRectangle(skin, "clockAmPm")
            clockDate = getRectangle(skin, "clockDate")
            alarmText = getRectangle(skin, "alarmText")
            clockClickZone = getRectangle(skin, "clockClickZone")
            iconOffset = skin.getSetting("iconOffset", 0)
            bottomIconsSpacing = skin.getSetting("bottomIconsSpacing", 0)

            fntDate = getFont(skin, "fntDate", 9, "Bold")
            fntClock = getFont(skin, "fntClock", 40, "Bold")
            fntSms = getFont(skin, "fntSms", 8, "Bold")
            fntBattery = getFont(skin, "fntBattery", 8, "Bold")
            fntBatterySmall = getFont(skin, "fntBatterySmall", 6, "Regular")
            fntAlarm = getFont(skin, "fntAlarm", 7, "Regular")
            fntUnlockInfo = getFont(skin, "fntUnlockInfo", 7, "Regular")
            fntPanel = getFont(skin, "fntPanel", 8, "Regular")
            fntClockAmPm = getFont(skin, "fntClockAmPm", 7, "Bold")
            fntClockTemps = getFont(skin, "fntClockTemps", 7, "Regular")
            fntClockCurrentTemp = getFont(skin, "fntClockCurrentTemp", 12, "Bold")
            fntClockCity = getFont(skin, "fntClockCity", 7, "Bold")
            fntClockDate = getFont(skin, "fntClockDate", 7, "Regular")
            fntClockAlarm = getFont(skin, "fntClockAlarm", 7, "Regular")
            fntWeatherUpdateTime = getFont(skin, "fntWeatherUpdateTime", 6, "Italic")

            showWeather = settings.getSetting("showWeather", "yes")
            usePanel = settings.getSetting("usePanel", "yes")
            alarmInClock = settings.getSetting("alarmInClock", "yes")
            dateInClock = settings.getSetting("dateInClock", "no")
            dateInClockFormat = settings.getSetting("dateInClockFormat", "dddd d MMMM")
            showBatteryPct = settings.getSetting("showBatteryPct", "yes")
            weatherUpdateInterval = settings.getSetting("weatherUpdateInterval", 0)
            confirmWeatherUpdate = settings.getSetting("confirmWeatherUpdate", "no")
            wifiExe = settings.getSetting("wifiExe", "")
            bluetoothExe = settings.getSetting("bluetoothExe", "")
            alarmExe = settings.getSetting("alarmExe", "")
            phoneExe = settings.getSetting("phoneExe", "")
            voiceMailExe = settings.getSetting("voiceMailExe", "")
            mailInbox = settings.getSetting("mailInbox", "")

            ' Icon lists are comma lists of built-in names or custom icons "image|program;arguments",
            ' the image relative to the widget folder.
            leftIcons = getIcons(settings.getSetting("leftIcons", ""))
            rightIcons = getIcons(settings.getSetting("rightIcons", ""))
            bottomIcons = getIcons(settings.getSetting("bottomIcons", ""))

            ' The weather comes from ZalsaTra's saved weather (its folder beside this one, its city
            ' the last "|" part of the location) or else from GorapsWeather, which the draw polls.
            useZalsaTra = settings.getSetting("useZalsaTra", "no")
            zalsaTraLocation = settings.getSetting("zalsaTraLocation", "")
            wmdCity = zalsaTraLocation.Split("|"c).Last()
            zalsaTraDir = Path.GetDirectoryName(DirWidget) & "/ZalsaTra"
            zalsaTraUnit = New WidgetSettings(zalsaTraDir & "/settings.txt").getSetting("Unit", "C")
            If useZalsaTra And (wmdCity = "" Or Not Directory.Exists(zalsaTraDir)) Then useZalsaTra = False
            If Not useZalsaTra Then
                weather = New GorapsWeather(DirWidget, settings.getSetting("weatherScript", ""), settings.getSetting("weatherRegKey", ""), log)
            End If
            todayForecastIndex = -1
            lastWeatherRefresh = Date.Now

            profile = New clsNotification()
            widgetMgr = New WidgetManager(imgBackground, False)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "LoadWidget() Error")
        End Try
    End Sub

    Private Function getFont(ByVal skin As WidgetSettings, ByVal name As String, ByVal size As Integer, ByVal style As String) As WidgetFont
        Return New WidgetFont(skin.getSetting(name & ".Family", "Tahoma"), skin.getSetting(name & ".Size", size), skin.getSetting(name & ".Style", style), _
                              skin.getSetting(name & ".Color", "255,255,255"), scaleHeight, skin.getSetting(name & ".Outlined", "no"), skin.getSetting(name & ".Shadowed", "no"))
    End Function

    ''' <summary>
    ''' A rectangle "x,y,width,height" of the skin; empty where it is not set.
    ''' </summary>
    Private Function getRectangle(ByVal skin As WidgetSettings, ByVal name As String) As Rectangle
        Dim r() As String = Split(skin.getSetting(name, "0,0,0,0"), ",")
        Return New Rectangle(r(0), r(1), r(2), r(3))
    End Function

    Private Function getIcons(ByVal list As String) As ArrayList
        Dim icons As New ArrayList
        For Each icon As String In Split(list, ",")
            icon = Trim(icon)
            If icon.IndexOf("|") >= 0 Then
                Dim custom() As String = Split(icon, "|")
                icons.Add("custom|" & custom(1) & "|" & getImage(DirWidget & "/" & custom(0)))
            ElseIf icon <> "" Then
                getImage(icon)
                icons.Add(icon)
            End If
        Next
        Return icons
    End Function
#End Region

#Region "Public Widget DrawSkin method"
    ''' <summary>
    ''' Called by the host on every paint. The buffer in widgetMgr is redrawn only when the minute
    ''' changes, a watched state changes, the weather data changes or a panel opens or closes. Every
    ''' call ends by copying the buffer to g.
    ''' </summary>
    Public Sub DrawWidget(ByRef g As Graphics, ByVal Name As String, ByVal Position As Rectangle, ByVal IA As ImageAttributes, ByVal Inflate As Single)
        Try
            Dim offsetY As Integer = 0
            Dim clockOffsetY As Integer = 0

            ' Opening or closing a panel forces a full redraw of the clock view first. On
            ' returning to PANEL_NONE, previousPanel is reset here so the panel block below stays
            ' skipped. For any other panel, previousPanel is only updated by that block.
            If showPanel <> previousPanel Then
                forceRefresh = True

                If showPanel = PANEL_NONE Then
                    previousPanel = PANEL_NONE
                End If
            End If

            Dim timeChanged As Boolean = False

            'Update the weather if it hasn't been updated within the update interval
            If Not useZalsaTra Then
                ' weatherUpdateInterval is in seconds, and 0 or less turns automatic updates off.
                ' lastWeatherRefresh is reset even if the user declines or the start fails, so the
                ' next attempt waits a full interval.
                If weatherUpdateInterval > 0 And DateDiff(DateInterval.Second, lastWeatherRefresh, Date.Now) >= weatherUpdateInterval Then
                    Try
                        Dim updateWeather As Boolean = True

                        If confirmWeatherUpdate Then
                            Dim mbr As MsgBoxResult
                            ' MsgBox blocks the drawing call until the user answers.
                            mbr = MsgBox("Update weather information?", vbYesNo, "WMD-Clock+ Weather")
                            If mbr = vbNo Then
                                updateWeather = False
                            End If
                        End If

                        If updateWeather Then
                            Dim sWeatherExe As String = weather.getUpdateScript
                            ' The script runs on its own and is not waited for. Its new data is
                            ' picked up later by the hasUpdated polling.
                            Process.Start(sWeatherExe, "")
                        End If
                    Catch ex As Exception
                        log.log(1, "Exception for automatic weather update: " & ex.Message)
                    End Try

                    lastWeatherRefresh = Date.Now
                End If
            End If

            ' State is polled at most once a second and only while no panel is open. lastRefresh
            ' is not reset here. Once a second has passed, the states are read on every call until
            ' a redraw or the 5-second check below resets it.
            If showPanel = PANEL_NONE And DateDiff(DateInterval.Second, lastRefresh, Date.Now) >= 1 Then
                ' Comparing "HH.mm" strings makes the clock redraw once per minute, not once per
                ' call.
                timeChanged = (LastTime <> Format(Date.Now, "HH.mm"))

                'check if wifi state changed
                If showWifi Then
                    ' Every branch below assigns one of the three WIFI_ constants, so
                    ' currentWifiState never holds any other value.
                    Dim newWifiState As Integer = WIFI_NOT_CONNECTED

                    If SystemState.WiFiStateConnected Then
                        newWifiState = WIFI_CONNECTED
                    Else
                        If SystemState.WiFiStatePowerOn Then
                            newWifiState = WIFI_NOT_CONNECTED
                        ElseIf Not SystemState.WiFiStatePowerOn Then
                            newWifiState = WIFI_POWER_OFF
                        End If
                    End If

                    If newWifiState <> currentWifiState Then
                        forceRefresh = True
                        currentWifiState = newWifiState
                    End If
                End If

                'check if bluetooth state changed
                If showBluetooth Then
                    If currentBluetoothState <> SystemState.BluetoothStatePowerOn Then
                        forceRefresh = True
                        If SystemState.BluetoothStatePowerOn Then
                            currentBluetoothState = True
                        Else
                            currentBluetoothState = False
                        End If
                    End If
                End If

                'check if # of unread sms is changed
                If showSms Then
                    If currentUnreadSms <> SystemState.MessagingSmsUnread Then
                        forceRefresh = True
                        currentUnreadSms = SystemState.MessagingSmsUnread
                    End If
                End If

                'check if # of unread mail is changed
                If showMail Then
                    If currentUnreadMail <> SystemState.MessagingTotalEmailUnread Then
                        forceRefresh = True
                        currentUnreadMail = SystemState.MessagingTotalEmailUnread
                    End If
                End If

                'check if # of unread voicemail is changed
                If showVoiceMail Then
                    If currentUnreadVoiceMail <> SystemState.MessagingVoiceMailTotalUnread Then
                        forceRefresh = True
                        currentUnreadVoiceMail = SystemState.MessagingVoiceMailTotalUnread
                    End If
                End If

                'check if # of missed calls is changed
                If showMissedCalls Then
                    If currentMissedCalls <> SystemState.PhoneMissedCalls Then
                        forceRefresh = True
                        currentMissedCalls = SystemState.PhoneMissedCalls
                    End If
                End If

                'check if profile is changed
                If showProfile Then
                    If currentProfile <> profile.GetSound.SstType Then
                        forceRefresh = True
                        currentProfile = profile.GetSound.SstType
                    End If
                End If
            End If

            'If nothing else changed, check every 5 sec whether the weather data has changed
            If Not (forceRefresh Or timeChanged) AndAlso DateDiff(DateInterval.Second, lastRefresh, Date.Now) >= 5 Then
                lastRefresh = Date.Now

                ' Resetting lastRefresh here spaces the registry reads in hasUpdated at least 5
                ' seconds apart.
                If Not useZalsaTra Then
                    If weather.hasUpdated Then
                        forceRefresh = True
                    End If
                End If
            End If

            If timeChanged Or forceRefresh Then
                forceRefresh = False
                timeChanged = False

                'get the current time to display
                LastTime = Format(Date.Now, "HH.mm")

                If useZalsaTra Then
                    If zalsaTraLocation <> "" Then
                        If File.Exists(zalsaTraDir & "/" & wmdCity & ".txt") Then
                            ' Write times are compared as strings, to the resolution of ToString.
                            ' The file is parsed again only when its write time differs from the
                            ' last one seen.
                            If zalsaTraLastUpdated.ToString <> File.GetLastWriteTime(zalsaTraDir & "/" & wmdCity & ".txt").ToString Then
                                zalsaTraLastUpdated = File.GetLastWriteTime(zalsaTraDir & "/" & wmdCity & ".txt")

                                Dim weatherUpdater As New WeatherUpdater(0, zalsaTraLocation, zalsaTraUnit, False, "no_update", zalsaTraDir, Nothing, log)
                                zalsaTraInfo = weatherUpdater.getLatest

                                log.log(4, zalsaTraInfo.currentText)

                                weatherUpdater = Nothing
                            Else
                                log.log(4, "Weather not updated")
                            End If
                        End If
                    End If
                End If

                Dim sString As String
                Dim clockY As Integer

                ' Every redraw starts from the background with an empty set of click areas. The
                ' ids passed to the show calls below are the ones handleClick matches, and an
                ' element not drawn in this pass gets no click area.
                widgetMgr.drawBackground(IA, New ClickHandler(AddressOf handleClick), Position)
                widgetMgr.clearClickAreas()

                ' The same date text is used in both modes. When dateInClock is set, it is drawn
                ' inside the clock further down. Otherwise it is centered at the top here, and
                ' offsetY moves below it, pushing the clock down.
                sString = Format(Date.Now, dateInClockFormat)
                If Not dateInClock Then
                    Dim sizeString As Object = widgetMgr.getTextWidth(sString, fntDate)

                    ' Centers the text: a 240-wide background with 100-pixel text starts at x =
                    ' 70.
                    offsetY = widgetMgr.showTextAt(sString, fntDate, ((imgBackground.Width - sizeString) / 2), 4, sizeString, _
                                                   1, True, "DATE")
                End If

                Dim clockHour As String = Date.Now.ToString("HH")
                Dim clockMinutes As String = Date.Now.ToString("mm")
                Dim bAmPmStyle As Boolean = False
                Dim imgAmPm As Bitmap = Nothing
                Dim stringAmPm As String = ""
                Dim hour As Integer = Date.Now.Hour

                ' 12-hour mode is detected from "am" or "pm" in the current culture's long time
                ' string. Cultures without these keep "HH" digits. At 15:07 the hour becomes 3 and
                ' is shown as "03"; at 12:30 it stays "12", and at 00:30 it becomes "12".
                If Date.Now.ToLongTimeString.ToLower.Contains("am") Then
                    bAmPmStyle = True
                    imgAmPm = imgAm
                    stringAmPm = "am"
                    If hour = 0 Then
                        hour = 12
                    End If
                Else
                    If Date.Now.ToLongTimeString.ToLower.Contains("pm") Then
                        bAmPmStyle = True
                        imgAmPm = imgPm
                        stringAmPm = "pm"
                        If hour > 12 Then
                            hour -= 12
                        End If
                    End If
                End If

                If bAmPmStyle Then
                    If hour < 10 Then
                        clockHour = "0" & hour.ToString
                    Else
                        clockHour = hour.ToString
                    End If
                End If

                'background of clock
                clockOffsetY = widgetMgr.showImageAt(imgClockBackground, clockBgLeft.X, offsetY + clockBgLeft.Y, clockBgLeft.Width, clockBgLeft.Height)
                clockOffsetY = widgetMgr.showImageAt(imgClockBackground, clockBgRight.X, offsetY + clockBgRight.Y, clockBgRight.Width, clockBgRight.Height)

                If bAmPmStyle Then
                    widgetMgr.showTextAt(stringAmPm, fntClockAmPm, clockAmPm.X, clockOffsetY + clockAmPm.Y, clockAmPm.Width, 1, True)
                End If

                'alarm
                If alarmInClock Then
                    ' The alarm text under the clock comes from getNextAlarm and is independent of
                    ' the alarm icon in the icon lists.
                    Dim alarm As String = getNextAlarm()

                    widgetMgr.showImageAt(imgNextAlarm, alarmText.X, clockOffsetY + alarmText.Y, "ALARM1")
                    widgetMgr.showTextAt(alarm, fntClockAlarm, imgNextAlarm.Width + alarmText.X, clockOffsetY + alarmText.Y, alarmText.Width, 1, True, "ALARM2")
                End If

                'print big clock
                widgetMgr.showTextAt(clockHour, fntClock, clockDigitsLeft.X, offsetY - 4, clockDigitsLeft.Width, 1, True)
                widgetMgr.showTextAt(clockMinutes, fntClock, clockDigitsRight.X, offsetY - 4, clockDigitsRight.Width, 1, True)

                ' From here offsetY marks the bottom of the clock background. clockOffsetY walks
                ' down the weather text columns, starting clockDate.Height lower.
                offsetY = clockOffsetY
                clockY = clockOffsetY

                clockOffsetY = clockY + clockDate.Height

                Try
                    If showWeather Then
                        If useZalsaTra Then
                            If Not zalsaTraInfo Is Nothing Then
                                log.log(4, "Using WMD weather to display info")
                                'figure out best weather to display
                                Dim imgWeather As Bitmap = Nothing
                                Dim sTodayHi As String = ""
                                Dim sTodayLo As String = ""
                                Dim sTodayArea As String = ""
                                Dim sTemp As String = "??"
                                ' Despite its name, Days holds hours. Current conditions are used
                                ' only while 0 to 3 hour boundaries old, the same rule as
                                ' GorapsWeather.useCurrentInfo.
                                Dim Days As Integer = DateDiff(DateInterval.Hour, zalsaTraInfo.getDate, Date.Now)
                                Dim showWeatherWeek As Boolean = (0 <= Days And Days < 4)
                                Dim currentText As String = "???"
                                Dim dtDate As DateTime
                                Dim i As Integer = 0
                                Dim forecast As WeatherForecast = Nothing

                                ' Reset on every redraw, so the WMD panel never uses an index from
                                ' older data. The panel therefore relies on a clock redraw having
                                ' run before it.
                                todayForecastIndex = -1

                                'find weather index
                                log.log(4, "Number of forecasts: " & zalsaTraInfo.forecast.Length)
                                Try
                                    For i = 0 To zalsaTraInfo.forecast.Length - 1
                                        forecast = zalsaTraInfo.forecast(i)
                                        If Not forecast Is Nothing Then
                                            dtDate = forecast.getDate()


                                            log.log(4, "Forecast date: " & dtDate.ToString)

                                            ' Matches day and month only, so the year is ignored.
                                            If dtDate.Day = Date.Now.Day And dtDate.Month = Date.Now.Month Then
                                                todayForecastIndex = i

                                                Exit For
                                            End If
                                        End If
                                    Next
                                Catch ex As Exception
                                    log.log(4, "Error looking up today's forecast: " & ex.Message & vbNewLine & ex.StackTrace)
                                End Try

                                Try
                                    ' With no forecast for today, todayForecastIndex is still -1
                                    ' and this index throws. The catch below leaves imgWeather as
                                    ' Nothing, so no weather is drawn at all rather than a partial
                                    ' block.
                                    forecast = zalsaTraInfo.forecast(todayForecastIndex)

                                    If Not forecast Is Nothing Then
                                        ' The current icon and temperature are used only while
                                        ' fresh. Otherwise today's forecast icon is shown with two
                                        ' spaces in place of the temperature.
                                        If showWeatherWeek And zalsaTraInfo.currentIcon <> "" Then
                                            imgWeather = New Bitmap(zalsaTraDir & "/" & "gfx" & "/" & zalsaTraInfo.currentIcon & ".png")
                                            currentText = zalsaTraInfo.currentText
                                            sTemp = zalsaTraInfo.currentTemperature
                                        Else
                                            imgWeather = New Bitmap(zalsaTraDir & "/" & "gfx" & "/" & forecast.dayIcon & ".png")
                                            currentText = forecast.dayShortText
                                            sTemp = "  "
                                        End If

                                        ' Long text is cut to 14 characters plus "...", so a
                                        ' 20-character text becomes 17.
                                        If Len(currentText) > 14 Then
                                            currentText = Left(currentText, 14) & "..."
                                        End If

                                        sTodayHi = "Hi: " & forecast.dayHigh & "°"
                                        sTodayLo = "Lo: " & forecast.dayLow & "°"
                                    End If
                                Catch ex As Exception
                                    log.log(1, "Error when verifying to use current weather info: " & ex.Message)
                                End Try

                                If Not imgWeather Is Nothing Then
                                    ' The icon is centered horizontally. The temperatures go to
                                    ' its right, and the city, description and update time are
                                    ' right-aligned against its left edge using startX minus the
                                    ' text width.
                                    Dim startX As Double = (imgBackground.Width - imgWeather.Width) / 2
                                    Dim startY As Integer = offsetY

                                    ' When locked, only the icon is drawn, with no click id and no
                                    ' text.
                                    If isUnlocked Then
                                        widgetMgr.showImageAt(imgWeather, startX, startY, "WMD_WEATHER_PANEL1")
                                        widgetMgr.showTextAt(sTemp, fntClockCurrentTemp, startX + imgWeather.Width, clockOffsetY, widgetMgr.getTextWidth(sTemp, fntClockCurrentTemp), 1, True, "WMD_WEATHER_PANEL2")
                                        clockOffsetY = widgetMgr.showTextAt(sTodayHi, _
                                                                            fntClockTemps, MARGIN + startX + imgWeather.Width + widgetMgr.getTextWidth(sTemp, fntClockCurrentTemp), _
                                                                            clockOffsetY, widgetMgr.getTextWidth(sTodayHi, fntClockTemps), 1, True, "WMD_WEATHER_PANEL3")
                                        widgetMgr.showTextAt(sTodayLo, _
                                                             fntClockTemps, MARGIN + startX + imgWeather.Width + widgetMgr.getTextWidth(sTemp, fntClockCurrentTemp), _
                                                             clockOffsetY, widgetMgr.getTextWidth(sTodayLo, fntClockTemps), 1, True, "WMD_WEATHER_PANEL4")
                                        ' The left column starts again at the top of the weather
                                        ' area. Each later call continues from the bottom returned
                                        ' by the one before.
                                        clockOffsetY = widgetMgr.showTextAt(zalsaTraInfo.city, _
                                                                            fntClockCity, startX - widgetMgr.getTextWidth(zalsaTraInfo.city, fntClockCity), _
                                                                            offsetY, widgetMgr.getTextWidth(zalsaTraInfo.city, fntClockCity), 1, True, "WMD_WEATHER_PANEL5")
                                        clockOffsetY = widgetMgr.showTextAt(currentText, _
                                                                            fntClockTemps, startX - widgetMgr.getTextWidth(currentText, fntClockTemps), _
                                                                            clockOffsetY, widgetMgr.getTextWidth(currentText, fntClockTemps), 1, True, "WMD_WEATHER_PANEL6")
                                        Dim currentUpdate As String = "(" & zalsaTraInfo.getDate.ToString("ddd") & " " & zalsaTraInfo.getDate.ToShortTimeString & ")"
                                        clockOffsetY = widgetMgr.showTextAt(currentUpdate, _
                                                                            fntWeatherUpdateTime, startX - widgetMgr.getTextWidth(currentUpdate, fntWeatherUpdateTime), _
                                                                            clockOffsetY, widgetMgr.getTextWidth(currentUpdate, fntWeatherUpdateTime), 1, True, "WMD_WEATHER_PANEL7")

                                    Else
                                        widgetMgr.showImageAt(imgWeather, startX, startY)
                                    End If
                                    imgWeather.Dispose()
                                End If
                            End If
                        Else
                            log.log(4, "Updating Goraps weather")
                            weather.update()

                            Dim imgTemp As Bitmap = Nothing
                            Dim tempShortMax As String = ""
                            Dim tempShortMin As String = ""
                            Dim tempShortDesc As String = ""
                            Dim tempTodayString As String

                            tempTodayString = weather.currentTemp

                            ' The current icon is used only while fresh. Otherwise today's
                            ' forecast icon is loaded below.
                            If weather.useCurrentInfo Then
                                imgTemp = weather.getImage
                            End If

                            'Now show extended weather info
                            Dim itemToday As GorapsWeatherItem
                            itemToday = weather.getItem(Date.Now)

                            Try
                                If Not itemToday Is Nothing Then
                                    If imgTemp Is Nothing Then
                                        imgTemp = New Bitmap(weather.getIconPath(itemToday.getIcon))
                                    End If

                                    ' Temps is "hi/lo": "25/14" gives "Hi: 25°" and "Lo: 14°".
                                    ' Without a "/", indexing element 1 throws. The catch keeps
                                    ' the icon already assigned and leaves both labels empty.
                                    Dim szTemps() As String = itemToday.getTemps.Split("/")
                                    tempShortMax = "Hi: " & szTemps(0) & "°"
                                    tempShortMin = "Lo: " & szTemps(1) & "°"
                                End If
                            Catch ex As Exception
                                log.log(1, "Error when verifying to use current weather info: " & ex.Message)
                            End Try

                            If Not imgTemp Is Nothing Then
                                Dim startX As Double = (imgBackground.Width - imgTemp.Width) / 2
                                Dim startY As Integer = offsetY

                                If isUnlocked Then

                                    widgetMgr.showImageAt(imgTemp, startX, startY, "WEATHER_CURRENT")
                                    widgetMgr.showTextAt(tempTodayString, fntClockCurrentTemp, startX + imgTemp.Width, clockOffsetY, widgetMgr.getTextWidth(tempTodayString, fntClockCurrentTemp), 1, True, "WEATHER_FORECAST1")
                                    clockOffsetY = widgetMgr.showTextAt(tempShortMax, _
                                                                        fntClockTemps, MARGIN + startX + imgTemp.Width + widgetMgr.getTextWidth(tempTodayString, fntClockCurrentTemp), _
                                                                        clockOffsetY, widgetMgr.getTextWidth(tempShortMax, fntClockTemps), 1, True, "WEATHER_FORECAST2")
                                    widgetMgr.showTextAt(tempShortMin, _
                                                         fntClockTemps, MARGIN + startX + imgTemp.Width + widgetMgr.getTextWidth(tempTodayString, fntClockCurrentTemp), _
                                                         clockOffsetY, widgetMgr.getTextWidth(tempShortMin, fntClockTemps), 1, True, "WEATHER_FORECAST3")

                                    clockOffsetY = widgetMgr.showTextAt(weather.currentCity, _
                                                                        fntClockCity, startX - widgetMgr.getTextWidth(weather.currentCity, fntClockCity), _
                                                                        offsetY, widgetMgr.getTextWidth(weather.currentCity, fntClockCity), 1, True, "WEATHER_TODAY1")
                                    clockOffsetY = widgetMgr.showTextAt(weather.getShortString2, _
                                                                        fntClockTemps, startX - widgetMgr.getTextWidth(weather.getShortString2, fntClockTemps), _
                                                                        clockOffsetY, widgetMgr.getTextWidth(weather.getShortString2, fntClockTemps), 1, True, "WEATHER_TODAY2")

                                    ' Each getUpdateTime call reads the registry again.
                                    Dim currentUpdate As String = "(" & weather.getUpdateTime.ToString("ddd") & " " & weather.getUpdateTime.ToShortTimeString & ")"
                                    clockOffsetY = widgetMgr.showTextAt(currentUpdate, _
                                                                        fntWeatherUpdateTime, startX - widgetMgr.getTextWidth(currentUpdate, fntWeatherUpdateTime), _
                                                                        clockOffsetY, widgetMgr.getTextWidth(currentUpdate, fntWeatherUpdateTime), 1, True, "WEATHER_TODAY3")

                                Else
                                    widgetMgr.showImageAt(imgTemp, startX, startY)
                                End If
                                If Not imgTemp Is weather.getImage Then imgTemp.Dispose()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    log.log(4, "Exception displaying weather: " & ex.Message)
                End Try

                ' The date goes at the bottom edge of the clock background, inside the clock.
                If dateInClock Then
                    sString = Format(Date.Now, dateInClockFormat)
                    clockOffsetY = widgetMgr.showTextAt(sString, fntClockDate, clockDate.X, clockY, clockDate.Width, 1, True)
                End If

                Dim clockOffsetX As Integer

                'Add the icons from the left to the right
                clockOffsetX = iconOffset
                For Each s As String In leftIcons
                    clockOffsetX = addIcon(s, LEFT_ICON, clockOffsetX)
                Next

                'Add the icons from the right to the left
                clockOffsetX = iconOffset
                For Each s As String In rightIcons
                    clockOffsetX = addIcon(s, RIGHT_ICON, clockOffsetX)
                Next

                'calculate the start position that centers the bottom icons
                Dim totalSize As Double
                ' Centering assumes every bottom icon is 48 wide plus bottomIconsSpacing. For a
                ' 240-wide background, 3 icons and spacing 8: (240 - 144 - 24) / 2 = 36. addIcon
                ' adds the spacing again before each icon, so the first one starts at x = 44.
                totalSize = (imgBackground.Width - (48 * bottomIcons.Count) - (bottomIconsSpacing * bottomIcons.Count)) / 2

                'Add the icons from the bottom to the top (or from left to right in horizontal screens)
                For Each s As String In bottomIcons
                    totalSize = addIcon(s, BOTTOM_ICON, totalSize)
                Next

                widgetMgr.addClickArea("CLOCK", New Rectangle(clockClickZone.X, clockClickZone.Y, clockClickZone.Width, clockClickZone.Height), Nothing)

                'reset refresh counter for main refresh loop
                lastRefresh = Date.Now
            End If

            'If the panel has changed, redraw
            If previousPanel <> showPanel And showPanel <> PANEL_NONE And showWeather Then
                'reset refresh counter for main refresh loop
                lastRefresh = Date.Now
                previousPanel = showPanel

                ' The panel is 90% of the background, centered. A 240x320 background gives a
                ' 216x288 panel at (12, 16).
                Dim panelWidth As Integer = 0.9 * imgBackground.Width
                Dim panelHeight As Integer = 0.9 * imgBackground.Height
                Dim panelStartX As Integer = (imgBackground.Width - panelWidth) / 2
                Dim panelStartY As Integer = (imgBackground.Height - panelHeight) / 2
                Dim panelY As Integer
                Dim textY As Integer

                Try
                    If usePanel Then
                        ' In panel mode the click areas of the clock view are dropped, leaving
                        ' only the panel buttons and the close icon clickable. In text mode the
                        ' panels are message boxes and the clock's click areas stay in place.
                        widgetMgr.clearClickAreas()

                        If imgPanelBackground Is Nothing Then
                            ' Loaded on first use and kept for later panels. DisposeWidget
                            ' releases it.
                            imgPanelBackground = New Bitmap(DirSkin & "/" & "panelBackground.png")
                        End If

                        widgetMgr.showImageAt(imgPanelBackground, panelStartX, panelStartY, panelWidth, panelHeight)
                    End If

                    Dim imgArea As Bitmap = Nothing
                    Dim areaTodayTitle As String = ""
                    Dim tempShortMax As String = ""
                    Dim tempShortMin As String = ""
                    Dim todayWeather As String = ""
                    Dim weatherInfoNotAvailable As String = ""

                    If showPanel = PANEL_WEATHER_WMD_WEATHER Then
                        If Not usePanel Then
                            'Not supported in text mode (yet)
                        Else
                            log.log(4, "Panel, todayForecastIndex = " & todayForecastIndex & ", forecast length = " & zalsaTraInfo.forecast.Length)
                            ' Shows up to three days after today, capped at the last forecast.
                            ' With today at index 1 and 5 forecasts, indices 2 to 4 are shown;
                            ' with 4 forecasts, only 2 and 3.
                            If todayForecastIndex <> -1 And todayForecastIndex < zalsaTraInfo.forecast.Length Then
                                Dim forecastItems As Integer = todayForecastIndex + 1
                                Dim forecastItemsEnd As Integer = forecastItems + 2

                                If forecastItemsEnd > zalsaTraInfo.forecast.Length - 1 Then
                                    forecastItemsEnd = zalsaTraInfo.forecast.Length - 1
                                End If

                                Dim yLastPart As Integer
                                panelY = panelStartY + 5
                                Dim forecast As WeatherForecast = Nothing

                                ' Each row moves down to whichever is taller, the icon or its two
                                ' text lines.
                                For i As Integer = forecastItems To forecastItemsEnd
                                    forecast = zalsaTraInfo.forecast(i)

                                    If Not forecast Is Nothing Then
                                        imgArea = New Bitmap(zalsaTraDir & "/" & "gfx" & "/" & forecast.dayIcon & ".png")
                                        yLastPart = widgetMgr.showImageAt(imgArea, panelStartX + MARGIN, panelY)
                                        textY = widgetMgr.showTextAt(Left(forecast.forecastDay, 3), fntPanel, panelStartX + 5, panelY, widgetMgr.getTextWidth(Left(forecast.forecastDay, 3), fntPanel), 1, True)
                                        Dim sTemp As String = _
                                            forecast.dayHigh & "/" & forecast.dayLow & " °" & zalsaTraInfo.unitTemp & " (feel " & forecast.dayRealFeelHigh & "/" & forecast.dayRealFeelLow & " °" & zalsaTraInfo.unitTemp & ")"
                                        textY = widgetMgr.showTextAt(sTemp, fntPanel, panelStartX + 20 + imgArea.Width, panelY + MARGIN, widgetMgr.getTextWidth(sTemp, fntPanel), 1, True)
                                        textY = widgetMgr.showTextAt(forecast.dayShortText, fntPanel, panelStartX + 20 + imgArea.Width, textY, widgetMgr.getTextWidth(forecast.dayShortText, fntPanel), 1, True)
                                        imgArea.Dispose()

                                        If textY > yLastPart Then
                                            yLastPart = textY
                                        End If

                                        panelY = yLastPart
                                    End If
                                Next
                            Else
                                textY = widgetMgr.showTextAt("No weather info available.", fntPanel, panelStartX, panelStartY + 5, panelWidth, 1, True)
                            End If
                        End If
                    Else
                        weather.update()

                        ' Current conditions are shown only while fresh. When they are older than
                        ' useCurrentInfo allows, PANEL_WEATHER_CURRENT is not matched here or by
                        ' the ElseIf. It falls through to the final Else and shows the today panel
                        ' instead.
                        If weather.useCurrentInfo And showPanel = PANEL_WEATHER_CURRENT Then
                            'current weather
                            areaTodayTitle = weather.getShortString1 & " " & weather.getShortString2

                            If usePanel Then
                                imgArea = weather.getImage
                                panelY = widgetMgr.showImageAt(imgArea, panelStartX + MARGIN, panelStartY + 5)
                                textY = widgetMgr.showTextAt(weather.currentUpdateTime, fntPanel, panelStartX + 20 + imgArea.Width, panelStartY + 5, widgetMgr.getTextWidth(weather.currentUpdateTime, fntPanel), 1, True)
                                textY = widgetMgr.showTextAt(weather.currentTemp, fntPanel, panelStartX + 20 + imgArea.Width, textY, widgetMgr.getTextWidth(weather.currentTemp, fntPanel), 1, True)
                                widgetMgr.showTextAt(weather.currentDescription, fntPanel, panelStartX + 20 + imgArea.Width, textY, panelWidth - (panelStartX + 20 + imgArea.Width - 5), 2, True)

                                If textY > panelY Then
                                    panelY = textY
                                End If

                                panelY = widgetMgr.showTextAt(weather.currentTodayTemps, fntPanel, panelStartX + MARGIN, panelY + MARGIN, imgBackground.Width - MARGIN, 1, False)

                                If Not Trim(weather.currentWind) = "" Then
                                    panelY = widgetMgr.showTextAt(weather.currentWind, fntPanel, panelStartX + MARGIN, panelY, imgBackground.Width - MARGIN, 1, False)
                                End If

                                If Not Trim(weather.currentHumidity) = "" Then
                                    panelY = widgetMgr.showTextAt(weather.currentHumidity, fntPanel, panelStartX + MARGIN, panelY, imgBackground.Width - MARGIN, 1, False)
                                End If

                                Dim yButton As Integer = 0
                                ' Buttons are stacked upward from the panel's bottom-right corner:
                                ' Update at the bottom, and the next button above it by its height
                                ' plus 20.
                                yButton = showButton("Update", panelStartX + panelWidth - 5, panelStartY + panelHeight - 5, "PANEL_UPDATE", BUTTON_RIGHT)
                                showButton("Today", panelStartX + panelWidth - 5, panelStartY + panelHeight - 20 - yButton, "WEATHER_TODAY", BUTTON_RIGHT)
                            Else
                                Dim sTextCurrent As String = weather.currentUpdateTime & vbNewLine & weather.currentTemp & vbNewLine & weather.currentDescription & vbNewLine & weather.currentTodayTemps
                                If Not Trim(weather.currentWind) = "" Then
                                    sTextCurrent += vbNewLine & Trim(weather.currentWind)
                                End If

                                If Not Trim(weather.currentHumidity) = "" Then
                                    sTextCurrent += vbNewLine & Trim(weather.currentHumidity)
                                End If

                                sTextCurrent += vbNewLine & vbNewLine & "Update weather?"

                                Dim mbr As MsgBoxResult
                                mbr = MsgBox(sTextCurrent, vbYesNo, "Current weather")
                                If mbr = vbYes Then
                                    Dim sWeatherExe As String = weather.getUpdateScript
                                    Process.Start(sWeatherExe, "")

                                    ' Counts as an update, so the automatic update waits a full
                                    ' interval from now.
                                    lastWeatherRefresh = Date.Now
                                End If
                            End If
                        ElseIf showPanel = PANEL_WEATHER_FORECAST Then
                            Dim startX As Integer = panelStartX + MARGIN
                            Dim startY As Integer = panelStartY + MARGIN
                            Dim sTextDay As String = ""
                            Dim item As GorapsWeatherItem

                            ' Today and the next three days. Days without an item are skipped and
                            ' leave no gap, because startX only advances after a day is drawn.
                            For i As Integer = 0 To 3
                                item = weather.getItem(Date.Now.AddDays(i))

                                If Not item Is Nothing Then
                                    Try
                                        imgArea = New Bitmap(weather.getIconPath(item.getIcon))
                                        Dim sTempday As String = item.getTemps & "°"

                                        If Not imgArea Is Nothing Then
                                            Dim sTodayLine As String = item.getDate.ToString("ddd")

                                            If usePanel Then
                                                panelY = widgetMgr.showTextAt(sTodayLine, fntPanel, startX + (((imgArea.Width / 2) - sTodayLine.Length) / 2), startY, widgetMgr.getTextWidth(sTodayLine, fntPanel), 1, True)
                                                panelY = widgetMgr.showImageAt(imgArea, startX, panelY + 5, 75)
                                                textY = widgetMgr.showTextAt(sTempday, fntPanel, startX + (((imgArea.Width / 2) - sTempday.Length) / 2), panelY + 5, widgetMgr.getTextWidth(sTempday, fntPanel), 1, True)
                                                ' The column step is three quarters of the icon
                                                ' width plus 5, so a 64-wide icon moves the next day
                                                ' 53 pixels right.
                                                startX = startX + (imgArea.Width * 0.75) + 5
                                            Else
                                                sTextDay = sTextDay & sTodayLine & ": " & sTempday & vbNewLine
                                            End If
                                            imgArea.Dispose()
                                        End If
                                    Catch ex As Exception
                                        ' A failing day is reported and the loop continues with
                                        ' the next one.
                                        MsgBox("Error adding weather item " & i & ": " & ex.Message)
                                    End Try
                                End If
                            Next

                            If usePanel Then
                                showButton("Update", panelStartX + panelWidth - 5, panelStartY + panelHeight - 5, "PANEL_UPDATE", BUTTON_RIGHT)
                            Else
                                sTextDay = sTextDay & vbNewLine & "Update weather?"

                                Dim mbr As MsgBoxResult
                                mbr = MsgBox(sTextDay, vbYesNo, "Weather forecast")
                                If mbr = vbYes Then
                                    Dim sWeatherExe As String = weather.getUpdateScript
                                    Process.Start(sWeatherExe, "")

                                    lastWeatherRefresh = Date.Now
                                End If
                            End If
                        Else
                            Dim item As GorapsWeatherItem = weather.getItem(Date.Now)
                            If Not item Is Nothing Then
                                Try
                                    imgArea = New Bitmap(weather.getIconPath(item.getIcon))
                                    Dim szTemps() As String = item.getTemps.Split("/")
                                    tempShortMax = "Max: " & szTemps(0) & "°"
                                    tempShortMin = "Min: " & szTemps(1) & "°"

                                    If usePanel Then
                                        If Not imgArea Is Nothing Then
                                            panelY = widgetMgr.showImageAt(imgArea, panelStartX + MARGIN, panelStartY + 5)
                                        End If

                                        textY = widgetMgr.showTextAt(tempShortMax, fntPanel, panelStartX + MARGIN + imgArea.Width, panelStartY + 5, widgetMgr.getTextWidth(tempShortMax, fntPanel), 1, True)
                                        textY = widgetMgr.showTextAt(tempShortMin, fntPanel, panelStartX + MARGIN + imgArea.Width, textY, widgetMgr.getTextWidth(tempShortMin, fntPanel), 1, True)

                                        panelY = widgetMgr.showTextAt(item.getDescription, fntPanel, panelStartX + MARGIN + imgArea.Width, textY, panelWidth - (panelStartX + MARGIN + imgArea.Width - MARGIN), 2, False)

                                        If textY > panelY Then
                                            panelY = textY
                                        End If

                                        panelY += MARGIN

                                        ' Shows the first two entries of Other. With only one
                                        ' entry, GetValue(1) throws and the catch below ends the
                                        ' panel there.
                                        Dim szItems() As String = item.getOther.Split(",")
                                        If szItems.Length > 0 Then
                                            panelY = widgetMgr.showTextAt(Trim(szItems.GetValue(0)), fntPanel, panelStartX + MARGIN, panelY, imgBackground.Width - 20, 1, False)
                                            panelY = widgetMgr.showTextAt(Trim(szItems.GetValue(1)), fntPanel, panelStartX + MARGIN, panelY, imgBackground.Width - 20, 1, False)
                                        End If

                                        panelY = widgetMgr.showTextAt("Winds: " & item.getWinds, fntPanel, panelStartX + MARGIN, panelY, imgBackground.Width - 20, 1, False)

                                        Dim yButton As Integer = 0
                                        yButton = showButton("Update", panelStartX + panelWidth - 5, panelStartY + panelHeight - 5, "PANEL_UPDATE", BUTTON_RIGHT)
                                        showButton("Forecast", panelStartX + panelWidth - 5, panelStartY + panelHeight - 20 - yButton, "WEATHER_FORECAST", BUTTON_RIGHT)
                                    Else
                                        Dim sTextToday As String = tempShortMax & vbNewLine & tempShortMin & vbNewLine & item.getDescription & vbNewLine
                                        Dim szItems() As String = item.getOther.Split(",")
                                        If szItems.Length > 0 Then
                                            sTextToday = sTextToday & Trim(szItems.GetValue(0)) & vbNewLine & Trim(szItems.GetValue(1)) & vbNewLine
                                        End If
                                        sTextToday = sTextToday & "Winds: " & item.getWinds & vbNewLine
                                        sTextToday = sTextToday & vbNewLine & "Update weather?"

                                        Dim mbr As MsgBoxResult
                                        mbr = MsgBox(sTextToday, vbYesNo, "Today's weather")
                                        If mbr = vbYes Then
                                            Dim sWeatherExe As String = weather.getUpdateScript
                                            Process.Start(sWeatherExe, "")

                                            lastWeatherRefresh = Date.Now
                                        End If
                                    End If
                                Catch ex As Exception
                                    weatherInfoNotAvailable = "Weather info not available."

                                    tempShortMax = ""
                                    tempShortMin = ""
                                End Try
                                If Not imgArea Is Nothing Then imgArea.Dispose()

                                If Not weather.useCurrentInfo Then
                                    todayWeather = weatherInfoNotAvailable
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    MsgBox("Exception in weather: " & ex.Message, MsgBoxStyle.OkOnly, "WMD-Clock+")
                    log.log(4, "Exception diplaying weather: " & ex.Message)
                End Try

                ' In text mode the panel was a message box, closed by now, so the clock view and
                ' its polling come back.
                If Not usePanel Then
                    showPanel = PANEL_NONE
                    previousPanel = PANEL_NONE
                End If

                ' The close icon sits MARGIN in from the panel's top-right corner, and clicking it
                ' sets PANEL_NONE. The image is loaded on first use and kept.
                If usePanel Then
                    Dim startX As Integer = panelStartX + panelWidth - MARGIN

                    Try
                        If imgPanelClose Is Nothing Then
                            imgPanelClose = New Bitmap(DirSkin & "/" & "panelClose.png")
                        End If

                        startX -= imgPanelClose.Width
                        widgetMgr.showImageAt(imgPanelClose, startX, panelStartY + MARGIN, "PANEL_BACK")
                        startX -= imgPanelClose.Width
                    Catch ex As Exception
                        log.log(4, "Exception for close panel icon: " & ex.Message)
                    End Try
                End If
            End If

            ' Drawn into the buffer on every call, after any redraw or panel, so it is never
            ' covered. Its bottom sits 5 pixels above HeightWidget.
            If Not isUnlocked Then
                Dim unlockInfo As String = "http://clock-unlock.example"

                offsetY = HeightWidget - 5 - widgetMgr.getTextHeight("XX", fntUnlockInfo)
                widgetMgr.showTextAt(unlockInfo, fntUnlockInfo, (imgBackground.Width - widgetMgr.getTextWidth(unlockInfo, fntUnlockInfo)) / 2, offsetY, _
                                     widgetMgr.getTextWidth(unlockInfo, fntUnlockInfo), 1, True, "UNLOCK_INFO")

            End If

            ' Any forceRefresh raised during this call has been acted on by now, so the next call
            ' starts clean.
            forceRefresh = False

            'Print it all in the main app
            widgetMgr.drawWidget(g, Position)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "WMD-Clock+ DrawWidget() Error")
        End Try

    End Sub
#End Region

#Region "Public Widget DisposeWidget method"
    ''' <summary>
    ''' Releases the bitmaps loaded on demand and every bitmap getImage put into images. Custom
    ''' icons are among them, because they go into both images and imgCustom.
    ''' </summary>
    Public Sub DisposeWidget()
        Try
            'Here you must dispose all variables defined in Public Sub New
            'Rectangles and strings doesnt need be dispose, only bitmaps and fonts
            If Not imgClockBackground Is Nothing Then
                imgClockBackground.Dispose()
                imgClockBackground = Nothing
            End If

            If Not bmpClock Is Nothing Then
                bmpClock.Dispose()
                bmpClock = Nothing
            End If

            If Not imgPanelBackground Is Nothing Then
                imgPanelBackground.Dispose()
                imgPanelBackground = Nothing
            End If

            If Not imgPanelClose Is Nothing Then
                imgPanelClose.Dispose()
                imgPanelClose = Nothing
            End If

            If Not imgButton Is Nothing Then
                imgButton.Dispose()
                imgButton = Nothing
            End If

            Dim img As Bitmap
            For Each img In images
                If Not img Is Nothing Then
                    img.Dispose()
                    img = Nothing
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "DisposeWidget() Error")
        End Try

    End Sub
#End Region

#Region "Public Widget ClickOnWidget method"
    ''' <summary>
    ''' The widget manager finds the click area under the point and calls its handler, which is
    ''' handleClick for every area registered by this class.
    ''' </summary>
    Public Sub ClickOnWidget(ByVal Position As Rectangle, ByVal PointMouse As Point)
        'Passes the click on to the widget manager, which calls the click handler of the clicked area
        Try

            widgetMgr.onClick(PointMouse)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "ClickOnWidget() Error")
        End Try
    End Sub
#End Region

#Region "Public Widget GetDimension method"
    ''' <summary>
    ''' Matching is case-insensitive. Any other argument returns 0, the Integer default.
    ''' </summary>
    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        'You have to return exactly the dimension either the width or the height depending on the already loaded skin
        'if an error occurs you must return 0
        Try

            Select Case WidthHeight.ToLower
                Case "width" : Return WidthWidget
                Case "height" : Return HeightWidget
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Function
#End Region

#Region "Load image for widget"
    'Adds the specified icon to the list of images to draw on widget
    'Returns the index in the custom images if a custom image was added, otherwise -1
    Private Function getImage(ByVal icon As String) As Integer
        If icon = "" Then
            Return -1
        End If

        Try
            If icon.IndexOf("/") < 0 Then
                If icon = "alarm" Then
                    imgAlarmOn = New Bitmap(DirSkin & "/" & "alarmOn.png")
                    images.Add(imgAlarmOn)

                    imgAlarmOff = New Bitmap(DirSkin & "/" & "alarmOff.png")
                    images.Add(imgAlarmOff)

                    showAlarm = True
                ElseIf icon = "wifi" Then
                    imgWifiNotConnected = New Bitmap(DirSkin & "/" & "wifiNotConnected.png")
                    images.Add(imgWifiNotConnected)

                    imgWifiConnected = New Bitmap(DirSkin & "/" & "wifiConnected.png")
                    images.Add(imgWifiConnected)

                    imgWifiOff = New Bitmap(DirSkin & "/" & "wifiOff.png")
                    images.Add(imgWifiOff)

                    showWifi = True
                ElseIf icon = "bluetooth" Then
                    imgBluetoothOn = New Bitmap(DirSkin & "/" & "bluetoothOn.png")
                    images.Add(imgBluetoothOn)

                    imgBluetoothOff = New Bitmap(DirSkin & "/" & "bluetoothOff.png")
                    images.Add(imgBluetoothOff)

                    showBluetooth = True
                ElseIf icon = "battery" Then
                    imgBattery = New Bitmap(DirSkin & "/" & "battery.png")
                    images.Add(imgBattery)

                    imgBatteryCharged = New Bitmap(DirSkin & "/" & "batteryCharged.png")
                    images.Add(imgBatteryCharged)

                    imgBatteryMedium = New Bitmap(DirSkin & "/" & "batteryMedium.png")
                    images.Add(imgBatteryMedium)

                    imgBatteryLow = New Bitmap(DirSkin & "/" & "batteryLow.png")
                    images.Add(imgBatteryLow)

                    showBattery = True
                ElseIf icon = "batterysmall" Then
                    imgBatterySmall = New Bitmap(DirSkin & "/" & "batterySmall.png")
                    images.Add(imgBatterySmall)

                    imgBatteryCharged = New Bitmap(DirSkin & "/" & "batteryCharged.png")
                    images.Add(imgBatteryCharged)

                    imgBatteryMedium = New Bitmap(DirSkin & "/" & "batteryMedium.png")
                    images.Add(imgBatteryMedium)

                    imgBatteryLow = New Bitmap(DirSkin & "/" & "batteryLow.png")
                    images.Add(imgBatteryLow)

                    showBatterySmall = True
                ElseIf icon = "profile" Then
                    imgProfileMute = New Bitmap(DirSkin & "/" & "profileMute.png")
                    images.Add(imgProfileMute)

                    imgProfileRing = New Bitmap(DirSkin & "/" & "profileRing.png")
                    images.Add(imgProfileRing)

                    imgProfileVibrate = New Bitmap(DirSkin & "/" & "profileVibrate.png")
                    images.Add(imgProfileVibrate)

                    showProfile = True
                ElseIf icon = "sms" Then
                    imgSms = New Bitmap(DirSkin & "/" & "sms.png")
                    images.Add(imgSms)

                    imgSmsNone = New Bitmap(DirSkin & "/" & "smsNone.png")
                    images.Add(imgSmsNone)

                    showSms = True
                ElseIf icon = "mail" Then
                    imgMail = New Bitmap(DirSkin & "/" & "mail.png")
                    images.Add(imgMail)

                    imgNoMail = New Bitmap(DirSkin & "/" & "mailNone.png")
                    images.Add(imgNoMail)

                    showMail = True
                ElseIf icon = "voicemail" Then
                    imgVoiceMail = New Bitmap(DirSkin & "/" & "voiceMail.png")
                    images.Add(imgVoiceMail)

                    imgVoiceMailUnread = New Bitmap(DirSkin & "/" & "voiceMailUnread.png")
                    images.Add(imgVoiceMailUnread)

                    showVoiceMail = True
                ElseIf icon = "missedcalls" Then
                    imgPhoneMissedCalls = New Bitmap(DirSkin & "/" & "phoneMissedCalls.png")
                    images.Add(imgPhoneMissedCalls)

                    imgPhone = New Bitmap(DirSkin & "/" & "phone.png")
                    images.Add(imgPhone)

                    showMissedCalls = True
                End If

                Return -1
            Else
                Dim img As Bitmap

                'Read full image into image cache
                img = New Bitmap(icon)
                images.Add(img)

                'Read custom image into custom images array list (and increase customImgCount)
                imgCustom.Insert(customImgCount, img)
                customImgCount += 1

                'return index 
                Return customImgCount - 1
            End If
        Catch ex As Exception
            log.log(1, "Exception getting image '" & icon & "': " & ex.Message)
        End Try

        Return -1
    End Function

    'Draws a button with the given caption and returns the height of the button
    'orientation: if right, the coordinates give the bottom right corner of the button
    Private Function showButton(ByVal caption As String, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal clickId As String, ByVal orientation As Integer) As Integer
        Dim newX As Integer
        Dim newY As Integer
        Dim strWidth As Integer
        Dim strHeight As Integer
        Dim strUpdate As String = caption
        ' Loaded from the skin on every call and disposed before returning. This local hides the
        ' field of the same name, which is left untouched.
        Dim imgButton As New Bitmap(DirSkin & "/" & "button.png")

        strWidth = widgetMgr.getTextWidth(strUpdate, fntPanel)
        strHeight = widgetMgr.getTextHeight(strUpdate, fntPanel)

        newX = strWidth + MARGIN
        newY = strHeight + MARGIN

        'x and y indicate bottom right corner of the button, so if orientation is right, adjust coordinates
        Dim x As Integer
        Dim y As Integer
        If orientation = BUTTON_RIGHT Then
            x = offsetX - newX
            y = offsetY - newY
        Else
            x = offsetX
            y = offsetY
        End If

        'Draw button
        widgetMgr.showImageAt(imgButton, x, y, newX, newY, clickId)
        y = widgetMgr.showTextAt(strUpdate, fntPanel, x + 5, y + 5, strWidth, 1, True)
        imgButton.Dispose()
        imgButton = Nothing

        Return newY
    End Function

    'Adds the specified icon to the widget
    'pos: left, right or bottom icon
    Private Function addIcon(ByVal myIcon As String, ByVal pos As Single, ByVal yPos As Integer)
        Dim offsetX As Integer
        Dim startY As Integer
        Dim startX As Integer
        Dim eindY As Integer

        Try
            If pos = BOTTOM_ICON Then 'Bottom position
                'Check if end is still in widget
                If offsetX > imgBackground.Width Then
                    Return offsetX
                End If
            Else
                ' Each left or right icon leaves a MARGIN gap above it. Once the start is past the
                ' background height, the icon is skipped and the position is passed on unchanged.
                offsetX = yPos + MARGIN
                If offsetX > imgBackground.Height Then
                    Return offsetX
                End If
            End If

            If pos = LEFT_ICON Then
                startY = MARGIN
            ElseIf pos = RIGHT_ICON Then
                ' The right column is anchored MARGIN from the right edge, and each icon is
                ' shifted left by its own width before drawing.
                startY = imgBackground.Width - MARGIN
            Else
                startY = yPos + bottomIconsSpacing
                ' The bottom row has a fixed y of 48 plus MARGIN above the background's bottom
                ' edge, matching the 48 used for centering in DrawWidget.
                offsetX = imgBackground.Height - MARGIN - 48
            End If

            If myIcon = "wifi" Then
                'Draw the correct wifi icon
                If currentWifiState = WIFI_CONNECTED Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgWifiConnected.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgWifiConnected, startY, offsetX, "WIFI")
                        eindY = startY + imgWifiConnected.Width
                    Else
                        If offsetX + imgWifiConnected.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgWifiConnected.Width
                        End If

                        eindY = widgetMgr.showImageAt(imgWifiConnected, startY, offsetX, "WIFI")
                    End If

                    Return eindY
                ElseIf currentWifiState = WIFI_NOT_CONNECTED Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgWifiNotConnected.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgWifiNotConnected, startY, offsetX, "WIFI")
                        eindY = startY + imgWifiNotConnected.Width
                    Else
                        If offsetX + imgWifiNotConnected.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgWifiNotConnected.Width
                        End If

                        eindY = widgetMgr.showImageAt(imgWifiNotConnected, startY, offsetX, "WIFI")
                    End If

                    Return eindY
                Else
                    If pos = BOTTOM_ICON Then
                        If startY + imgWifiOff.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgWifiOff, startY, offsetX, "WIFI")
                        eindY = startY + imgWifiOff.Width
                    Else
                        If offsetX + imgWifiOff.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgWifiOff.Width
                        End If

                        eindY = widgetMgr.showImageAt(imgWifiOff, startY, offsetX, "WIFI")
                    End If

                    Return eindY
                End If
            ElseIf myIcon = "bluetooth" Then
                If currentBluetoothState Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgBluetoothOn.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgBluetoothOn, startY, offsetX, "BLUETOOTH")
                        offsetX = startY + imgBluetoothOn.Width
                    Else
                        If offsetX + imgBluetoothOn.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgBluetoothOn.Width
                        End If

                        offsetX = widgetMgr.showImageAt(imgBluetoothOn, startY, offsetX, "BLUETOOTH")
                    End If

                    Return offsetX
                Else
                    If pos = BOTTOM_ICON Then
                        If startY + imgBluetoothOff.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgBluetoothOff, startY, offsetX, "BLUETOOTH")
                        offsetX = startY + imgBluetoothOff.Width
                    Else
                        If offsetX + imgBluetoothOff.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgBluetoothOff.Width
                        End If

                        offsetX = widgetMgr.showImageAt(imgBluetoothOff, startY, offsetX, "BLUETOOTH")
                    End If

                    Return offsetX
                End If
            ElseIf myIcon = "alarm" Then
                Dim alarmSet As Boolean = False
                Dim nextAlarmDate As DateTime
                Dim regKey As RegistryKey
                Dim ActiveAlarm As String
                Dim LocalMachine As RegistryKey = Registry.CurrentUser

                ' The alarm app is chosen by a substring of alarmExe, and only these two apps are
                ' read. Any other app shows the off icon. Values come from HKEY_CURRENT_USER.
                If LCase(alarmExe).IndexOf("klaxon") >= 0 Then
                    regKey = LocalMachine.OpenSubKey("Software\Klaxon", False)
                    If Not regKey Is Nothing Then
                        ActiveAlarm = regKey.GetValue("NextScheduledAlarmTime")

                        If ActiveAlarm <> "" Then
                            Dim ActiveAlarmId As Object = regKey.GetValue("NextScheduledAlarm")

                            If ActiveAlarmId <> "" Then
                                Dim keyAlarm As RegistryKey = regKey.OpenSubKey(ActiveAlarmId)

                                If Not keyAlarm Is Nothing Then
                                    Dim iEnabled As Integer = keyAlarm.GetValue("Enabled")
                                    If iEnabled <> 0 Then
                                        ' An alarm counts only when the time value is non-empty,
                                        ' the named subkey exists and its Enabled value is
                                        ' non-zero. The time is parsed with the current culture.
                                        nextAlarmDate = DateTime.Parse(ActiveAlarm)
                                        alarmSet = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf LCase(alarmExe).IndexOf("galarm") >= 0 Then
                    log.log(4, "G-Alarm")
                    Dim active As Boolean
                    Dim sTime As String
                    Dim oneTime As String
                    Dim strAlarmType As String
                    Dim iEvery As Integer

                    regKey = LocalMachine.OpenSubKey("Software\ageye\G-Alarm")
                    If Not regKey Is Nothing Then
                        ActiveAlarm = regKey.GetValue("NextAlarmID")
                        log.log(4, "NextAlarmID = " & ActiveAlarm)

                        If ActiveAlarm <> "" Then
                            Dim keyAlarm As RegistryKey = regKey.OpenSubKey(ActiveAlarm)

                            If Not keyAlarm Is Nothing Then
                                strAlarmType = keyAlarm.GetValue("AlarmType")
                                active = keyAlarm.GetValue("Active")
                                oneTime = keyAlarm.GetValue("OneTime")
                                sTime = keyAlarm.GetValue("StartTime")
                                iEvery = keyAlarm.GetValue("Every")

                                If active Then
                                    ' AlarmType is read as a string and compared to numbers by VB
                                    ' conversion. Types 1 and 3 use OneTime, written
                                    ' year.month.day.hour.minute.second with dots. Types 0 and 2
                                    ' use the Weekdays list with StartTime. Any other type means
                                    ' today at StartTime, given as h:m:s.
                                    If strAlarmType = 1 Or strAlarmType = 3 Then 'Onetime alarm of weekday related alarm
                                        log.log(4, "OneTime = " & oneTime)
                                        Dim arTime As String()
                                        arTime = oneTime.Split(".")

                                        If arTime.Length >= 6 Then
                                            nextAlarmDate = New DateTime(arTime(0), arTime(1), arTime(2), arTime(3), arTime(4), arTime(5))
                                            alarmSet = True
                                        End If
                                        log.log(4, "nextAlarmDate = " & nextAlarmDate.ToString("dd/MM/yy HH:mm"))
                                    ElseIf strAlarmType = 0 Or strAlarmType = 2 Then 'Weekday dependant
                                        Dim sWeekdays As String = keyAlarm.GetValue("Weekdays")
                                        Dim arWeekdays() As String = sWeekdays.Split(",")
                                        nextAlarmDate = getNextAlarmDate(Date.Now.DayOfWeek, arWeekdays, sTime)

                                        alarmSet = True
                                    Else
                                        alarmSet = True

                                        Dim arTime As String()
                                        arTime = sTime.Split(":")

                                        nextAlarmDate = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, arTime(0), arTime(1), arTime(2))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                If Not alarmSet Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgAlarmOff.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgAlarmOff, startY, offsetX, "ALARM")
                        offsetX = startY + imgAlarmOff.Width
                    Else
                        If offsetX + imgAlarmOff.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgAlarmOff.Width
                        End If

                        offsetX = widgetMgr.showImageAt(imgAlarmOff, startY, offsetX, "ALARM")
                    End If

                    Return offsetX
                Else
                    log.log(4, "Add alarm info to icon.")

                    'Get height of a line of alarm text
                    Dim heightMainLine As Object = widgetMgr.getTextHeight("XX", fntAlarm)
                    If pos = BOTTOM_ICON Then
                        If startY + imgAlarmOn.Width > imgBackground.Width Then
                            Return startY
                        End If

                        startX = widgetMgr.showImageAt(imgAlarmOn, startY, offsetX, "ALARM")
                        offsetX = offsetX + 2
                        log.log(4, "Determine date")

                        ' DateDiff by day counts calendar days crossed. An alarm at 06:00
                        ' tomorrow, seen at 23:00, gives 1 and shows its date.
                        If DateDiff(DateInterval.Day, Date.Now, nextAlarmDate) > 0 Then
                            log.log(4, "Future date")
                            Dim sDayMonth As String

                            ' A short time containing "m" means a 12-hour culture, which gets
                            ' month/day. Others get day/month.
                            If LCase(nextAlarmDate.ToShortTimeString).IndexOf("m") >= 0 Then
                                sDayMonth = nextAlarmDate.ToString("MM/dd")
                            Else
                                sDayMonth = nextAlarmDate.ToString("dd/MM")
                            End If
                            Dim lengthDay As Integer = widgetMgr.getTextWidth(sDayMonth, fntAlarm)
                            ' Centers the text under the icon. A 48-wide text under a 32-wide icon
                            ' starts 8 pixels left of the icon.
                            Dim placeDay As Integer = startY - ((lengthDay - imgAlarmOn.Width) / 2)


                            offsetX = widgetMgr.showTextAt(sDayMonth, fntAlarm, placeDay, offsetX, lengthDay, 1, False, "ALARM")
                        Else
                            log.log(4, "Today")
                            offsetX = offsetX + heightMainLine
                        End If

                        log.log(4, "Add hour")
                        Dim sTime As String = LCase(nextAlarmDate.ToShortTimeString)
                        Dim lengthTime As Integer = widgetMgr.getTextWidth(sTime, fntAlarm)
                        Dim placeText As Integer = startY - ((lengthTime - imgAlarmOn.Width) / 2)
                        offsetX = widgetMgr.showTextAt(sTime, _
                                                      fntAlarm, placeText, _
                                                              offsetX, widgetMgr.getTextWidth(sTime, fntAlarm), _
                                                              1, False, "ALARM")

                        Return (startY + imgAlarmOn.Width)
                    Else
                        If offsetX + imgAlarmOn.Height + heightMainLine > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgAlarmOn.Width
                        End If

                        startX = widgetMgr.showImageAt(imgAlarmOn, startY, offsetX, "ALARM")
                        offsetX = offsetX + 2
                        log.log(4, "Determine date")

                        If DateDiff(DateInterval.Day, Date.Now, nextAlarmDate) > 0 Then
                            log.log(4, "Future date")
                            Dim sDayMonth As String

                            If LCase(nextAlarmDate.ToShortTimeString).IndexOf("m") >= 0 Then
                                sDayMonth = nextAlarmDate.ToString("MM/dd")
                            Else
                                sDayMonth = nextAlarmDate.ToString("dd/MM")
                            End If
                            Dim lengthDay As Integer = widgetMgr.getTextWidth(sDayMonth, fntAlarm)
                            Dim placeDay As Integer = startY - ((lengthDay - imgAlarmOn.Width) / 2)

                            offsetX = widgetMgr.showTextAt(sDayMonth, fntAlarm, placeDay, offsetX, lengthDay, _
                                                          1, False)
                        Else
                            log.log(4, "Today")
                            offsetX = offsetX + heightMainLine
                        End If

                        log.log(4, "Add hour")
                        Dim sTime As String = LCase(nextAlarmDate.ToShortTimeString)
                        Dim lengthTime As Integer = widgetMgr.getTextWidth(sTime, fntAlarm)
                        Dim placeText As Integer = startY - ((lengthTime - imgAlarmOn.Width) / 2)
                        offsetX = widgetMgr.showTextAt(sTime, fntAlarm, placeText, offsetX, widgetMgr.getTextWidth(sTime, fntAlarm), _
                                                      1, False)

                        Return offsetX

                    End If
                End If
            ElseIf myIcon = "profile" Then
                'Draw the correct profile icon
                If currentProfile = PROFILE_RING Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgProfileRing.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgProfileRing, startY, offsetX, "PROFILE")
                        offsetX = startY + imgProfileRing.Width
                    Else
                        If offsetX + imgProfileRing.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgProfileRing.Width
                        End If

                        offsetX = widgetMgr.showImageAt(imgProfileRing, startY, offsetX, "PROFILE")
                    End If

                    Return offsetX
                ElseIf currentProfile = clsNotification.SoundType.Vibrate Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgProfileVibrate.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgProfileVibrate, startY, offsetX, "PROFILE")
                        offsetX = startY + imgProfileVibrate.Width
                    Else
                        If offsetX + imgProfileVibrate.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgProfileVibrate.Width
                        End If

                        offsetX = widgetMgr.showImageAt(imgProfileVibrate, startY, offsetX, "PROFILE")
                    End If

                    Return offsetX
                Else
                    If pos = BOTTOM_ICON Then
                        If startY + imgProfileMute.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgProfileMute, startY, offsetX, "PROFILE")
                        offsetX = startY + imgProfileMute.Width
                    Else
                        If offsetX + imgProfileMute.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgProfileMute.Width
                        End If

                        offsetX = widgetMgr.showImageAt(imgProfileMute, startY, offsetX, "PROFILE")
                    End If

                    Return offsetX
                End If
            ElseIf myIcon = "sms" Then
                If currentUnreadSms > 0 Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgSms.Width > imgBackground.Width Then
                            Return startY
                        End If

                        eindY = widgetMgr.showImageAt(imgSms, startY, offsetX, "SMS")
                        eindY = startY + imgSms.Width
                    Else
                        If offsetX + imgSms.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgSms.Width
                        End If

                        eindY = widgetMgr.showImageAt(imgSms, startY, offsetX, "SMS")
                    End If

                    ' Places the count over the icon. For a 32-wide icon and 8-wide text, x =
                    ' startY + (16 + 8) / 2 + 3 = startY + 15, and y is 7 pixels above the icon's
                    ' middle.
                    Dim textOffsetX As Integer = startY + ((imgSms.Width / 2 + widgetMgr.getTextWidth(currentUnreadSms, fntSms)) / 2) + 3
                    Dim textOffsetY As Integer = offsetX + (imgSms.Height / 2) - 7
                    widgetMgr.showTextAt(currentUnreadSms, fntSms, textOffsetX, textOffsetY, widgetMgr.getTextWidth(currentUnreadSms, fntSms), 1, True)

                    Return eindY
                Else
                    If pos = BOTTOM_ICON Then
                        If startY + imgSmsNone.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgSmsNone, startY, offsetX, "SMS")
                        offsetX = startY + imgSmsNone.Width
                    Else
                        If offsetX + imgSmsNone.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgSmsNone.Width
                        End If

                        offsetX = widgetMgr.showImageAt(imgSmsNone, startY, offsetX, "SMS")
                    End If

                    Return offsetX
                End If
            ElseIf myIcon = "voicemail" Then
                If currentUnreadVoiceMail > 0 Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgVoiceMailUnread.Width > imgBackground.Width Then
                            Return startY
                        End If

                        eindY = widgetMgr.showImageAt(imgVoiceMailUnread, startY, offsetX, "VOICEMAIL")
                        eindY = startY + imgVoiceMailUnread.Width
                    Else
                        If offsetX + imgVoiceMailUnread.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgVoiceMailUnread.Width
                        End If

                        eindY = widgetMgr.showImageAt(imgVoiceMailUnread, startY, offsetX, "VOICEMAIL")
                    End If

                    Dim textOffsetX As Integer = startY + ((imgVoiceMailUnread.Width / 2 + widgetMgr.getTextWidth(currentUnreadVoiceMail, fntSms)) / 2) + 3
                    Dim textOffsetY As Integer = offsetX + (imgVoiceMailUnread.Height / 2) - 7
                    widgetMgr.showTextAt(currentUnreadVoiceMail, fntSms, textOffsetX, textOffsetY, widgetMgr.getTextWidth(currentUnreadVoiceMail, fntSms), 1, True)

                    Return eindY
                Else
                    If pos = BOTTOM_ICON Then
                        If startY + imgVoiceMail.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgVoiceMail, startY, offsetX, "VOICEMAIL")
                        Return startY + imgVoiceMail.Width
                    Else
                        If offsetX + imgVoiceMail.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgVoiceMail.Width
                        End If

                        Return widgetMgr.showImageAt(imgVoiceMail, startY, offsetX, "VOICEMAIL")
                    End If
                End If
            ElseIf myIcon = "mail" Then
                If currentUnreadMail > 0 Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgMail.Width > imgBackground.Width Then
                            Return startY
                        End If

                        eindY = widgetMgr.showImageAt(imgMail, startY, offsetX, "MAIL")
                        eindY = startY + imgMail.Width
                    Else
                        If offsetX + imgMail.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgMail.Width
                        End If

                        eindY = widgetMgr.showImageAt(imgMail, startY, offsetX, "MAIL")
                    End If

                    Dim textOffsetX As Integer = startY + ((imgMail.Width / 2 + widgetMgr.getTextWidth(currentUnreadMail, fntSms)) / 2) + 3
                    Dim textOffsetY As Integer = offsetX + (imgMail.Height / 2) - 7
                    widgetMgr.showTextAt(currentUnreadMail, fntSms, textOffsetX, textOffsetY, widgetMgr.getTextWidth(currentUnreadMail, fntSms), 1, True)

                    Return eindY
                Else
                    If pos = BOTTOM_ICON Then
                        If startY + imgNoMail.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgNoMail, startY, offsetX, "MAIL")
                        Return startY + imgNoMail.Width
                    Else
                        If offsetX + imgNoMail.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgNoMail.Width
                        End If

                        Return widgetMgr.showImageAt(imgNoMail, startY, offsetX, "MAIL")
                    End If
                End If
            ElseIf myIcon = "missedcalls" Then
                If currentMissedCalls > 0 Then
                    If pos = BOTTOM_ICON Then
                        If startY + imgPhoneMissedCalls.Width > imgBackground.Width Then
                            Return startY
                        End If

                        eindY = widgetMgr.showImageAt(imgPhoneMissedCalls, startY, offsetX, "PHONE")
                        eindY = startY + imgPhoneMissedCalls.Width
                    Else
                        If offsetX + imgPhoneMissedCalls.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgPhoneMissedCalls.Width
                        End If

                        eindY = widgetMgr.showImageAt(imgPhoneMissedCalls, startY, offsetX, "PHONE")
                    End If

                    Dim textOffsetX As Integer = startY + ((imgPhoneMissedCalls.Width / 2 + widgetMgr.getTextWidth(currentMissedCalls, fntSms)) / 2) + 3
                    Dim textOffsetY As Integer = offsetX + (imgPhoneMissedCalls.Height / 2) - 7
                    widgetMgr.showTextAt(currentMissedCalls, fntSms, textOffsetX, textOffsetY, widgetMgr.getTextWidth(currentMissedCalls, fntSms), 1, True)

                    Return eindY
                Else
                    If pos = BOTTOM_ICON Then
                        If startY + imgPhone.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgPhone, startY, offsetX, "PHONE")
                        Return startY + imgPhone.Width
                    Else
                        If offsetX + imgPhone.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            startY = startY - imgPhone.Width
                        End If

                        Return widgetMgr.showImageAt(imgPhone, startY, offsetX, "PHONE")
                    End If
                End If
            ElseIf myIcon = "battery" Then
                Try
                    GetSystemPowerStatusEx(SPS, True)

                    Dim batteryLevel As Integer = SPS.BatteryLifePercent
                    Dim img As Bitmap = imgBatteryCharged

                    ' Below 20% uses the low bar, 20 to 59% the medium bar, and 60% or more the
                    ' charged bar. For example, 45 gives medium.
                    If batteryLevel < 20 Then
                        img = imgBatteryLow
                    ElseIf batteryLevel < 60 Then
                        img = imgBatteryMedium
                    End If

                    Dim textStartX As Integer

                    If showBatteryPct Then
                        ' With the percentage shown, the icon moves right by half the difference
                        ' between text and icon width, so both share a center. Text 30 wide and
                        ' icon 20 wide shift the icon by 5.
                        textStartX = startY + (widgetMgr.getTextWidth(batteryLevel & "%", fntBattery) - imgBattery.Width) / 2
                    Else
                        textStartX = startY
                    End If

                    If pos = BOTTOM_ICON Then
                        If startY + imgBattery.Width > imgBackground.Width Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(imgBattery, textStartX, offsetX, "POWER")

                        ' The bar fills the icon height minus MARGIN in proportion to the level,
                        ' drawn 3 pixels inside and 6 pixels narrower. A 40-high icon at 75% gives
                        ' 30 * 75 / 100 = 22.5, stored as 22.
                        Dim batteryBarHeight As Integer = ((imgBattery.Height - MARGIN) * batteryLevel) / 100
                        widgetMgr.showImageAt(img, textStartX + 3, offsetX - 3 - batteryBarHeight, imgBattery.Width - 6, batteryBarHeight)

                        ' The percentage is drawn below the icon only if a full line still fits.
                        If offsetX + widgetMgr.getTextHeight("XX", fntBattery) > imgBackground.Height Then
                            Return offsetX
                        End If

                        If showBatteryPct Then
                            offsetX = widgetMgr.showTextAt(batteryLevel & "%", fntBattery, startY, offsetX, widgetMgr.getTextWidth(batteryLevel & "%", fntBattery), 1, True, "POWER")
                        End If

                        Return startY + imgBattery.Width
                    Else
                        If offsetX + imgBattery.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        If pos = RIGHT_ICON Then
                            textStartX = textStartX - imgBattery.Width
                            startY = startY - imgBattery.Width
                        End If

                        offsetX = widgetMgr.showImageAt(imgBattery, textStartX, offsetX, "POWER")

                        Dim batteryBarHeight As Integer = ((imgBattery.Height - MARGIN) * batteryLevel) / 100
                        widgetMgr.showImageAt(img, textStartX + 3, offsetX - 3 - batteryBarHeight, imgBattery.Width - 6, batteryBarHeight)

                        If offsetX + widgetMgr.getTextHeight("XX", fntBattery) > imgBackground.Height Then
                            Return offsetX
                        End If

                        If showBatteryPct Then
                            offsetX = widgetMgr.showTextAt(batteryLevel & "%", fntBattery, startY, offsetX, widgetMgr.getTextWidth(batteryLevel & "%", fntBattery), 1, True, "POWER")
                        End If

                        Return offsetX
                    End If
                Catch ex As Exception
                    log.log(4, "Exception adding battery: " & ex.Message)

                    Return offsetX
                End Try
            ElseIf myIcon = "batterysmall" Then
                Try
                    GetSystemPowerStatusEx(SPS, True)

                    Dim batteryLevel As Integer = SPS.BatteryLifePercent
                    Dim img As Bitmap = imgBatteryCharged

                    If batteryLevel < 20 Then
                        img = imgBatteryLow
                    ElseIf batteryLevel < 60 Then
                        img = imgBatteryMedium
                    End If

                    Dim textStartX As Integer

                    If showBatteryPct Then
                        textStartX = startY + (widgetMgr.getTextWidth(batteryLevel & "%", fntBatterySmall) - imgBatterySmall.Width) / 2
                    Else
                        textStartX = startY
                    End If

                    If pos = BOTTOM_ICON Then
                        If startY + imgBatterySmall.Width > imgBackground.Width Then
                            Return startY
                        End If

                        Dim textOffsetY As Integer = offsetX

                        offsetX = widgetMgr.showImageAt(imgBatterySmall, textStartX, offsetX, "POWER")

                        Dim batteryBarHeight As Integer = ((imgBatterySmall.Height - MARGIN) * batteryLevel) / 100
                        widgetMgr.showImageAt(img, textStartX + 3, offsetX - 3 - batteryBarHeight, imgBatterySmall.Width - 6, batteryBarHeight)

                        If showBatteryPct Then
                            Dim fontSpace As Integer = 2 / scaleWidth
                            ' The small battery shows its percentage vertically centered on the
                            ' icon. textOffsetY keeps the icon's top, because offsetX has already
                            ' moved to its bottom.
                            widgetMgr.showTextAt(batteryLevel & "%", fntBatterySmall, startY, textOffsetY + ((imgBatterySmall.Height - widgetMgr.getTextHeight("XX", fntBatterySmall)) / 2), widgetMgr.getTextWidth(batteryLevel & "%", fntBatterySmall), 1, True, "POWER")
                        End If

                        Return startY + imgBatterySmall.Width
                    Else
                        If offsetX + imgBatterySmall.Height > imgBackground.Height Then
                            Return offsetX
                        End If

                        Dim textOffsetY As Integer

                        If pos = RIGHT_ICON Then
                            textStartX = textStartX - imgBatterySmall.Width
                            startY = startY - imgBatterySmall.Width
                        End If

                        textOffsetY = offsetX
                        offsetX = widgetMgr.showImageAt(imgBatterySmall, textStartX, offsetX, "POWER")

                        Dim batteryBarHeight As Integer = ((imgBatterySmall.Height - MARGIN) * batteryLevel) / 100
                        widgetMgr.showImageAt(img, textStartX + 3, offsetX - 3 - batteryBarHeight, imgBatterySmall.Width - 6, batteryBarHeight)

                        If showBatteryPct Then
                            Dim fontSpace As Integer = 2 / scaleWidth
                            widgetMgr.showTextAt(batteryLevel & "%", fntBatterySmall, startY, textOffsetY + ((imgBatterySmall.Height - widgetMgr.getTextHeight("XX", fntBatterySmall)) / 2), widgetMgr.getTextWidth(batteryLevel & "%", fntBatterySmall), 1, True, "POWER")
                        End If

                        Return offsetX
                    End If
                Catch ex As Exception
                    log.log(1, "Exception adding small battery: " & ex.Message)

                    Return offsetX
                End Try
            ElseIf myIcon.IndexOf("|") >= 0 Then
                'a custom icon has been passed
                'split up based on the | char into an action to perform 
                'and the number of the custom image
                Dim arParams As String() = Split(myIcon, "|")

                If arParams.Length > 2 Then
                    Dim img As Bitmap = imgCustom(arParams(2))


                    'Set our default height for all icons
                    Dim iconHeight As Integer = 48
                    Dim iconWidth As Integer

                    If pos = BOTTOM_ICON Then
                        'Now make size relative to given img height
                        iconWidth = (iconHeight / img.Width) * img.Height

                        'Now check if we don't overflow the background:
                        If (startY + iconHeight) > imgBackground.Width Or _
                           (offsetX + iconWidth) > imgBackground.Height Then
                            Return startY
                        End If

                        offsetX = widgetMgr.showImageAt(img, startY, offsetX, iconHeight, iconWidth, "CUSTOM" & arParams(2), arParams(1))
                        Return startY + iconHeight
                    Else
                        'Now make size relative to given img height
                        iconWidth = (iconHeight / img.Height) * img.Width

                        If pos = RIGHT_ICON Then
                            startY = startY - iconWidth
                        End If

                        If offsetX + iconHeight > imgBackground.Height Then
                            Return offsetX
                        End If

                        offsetX = widgetMgr.showImageAt(img, startY, offsetX, iconWidth, iconHeight, "CUSTOM" & arParams(2), arParams(1))
                        Return offsetX
                    End If

                End If


            End If
            ' Unknown names, and custom strings with fewer than three fields, draw nothing. In a
            ' side column they still advance by MARGIN.
            Return offsetX
        Catch ex As Exception
            log.log(4, "Exception adding icon " & myIcon & vbNewLine & ex.Message)
        End Try

        ' After an exception the input position is returned, so the next icon takes the same
        ' place.
        Return yPos
    End Function

    ''' <summary>
    ''' Builds the alarm text shown under the clock. It is "Alarm off" when no alarm is found.
    ''' </summary>
    Private Function getNextAlarm() As String
        Dim ActiveAlarmValue As DateTime
        Dim alarmSet As Boolean = False
        Dim result As String
        Dim LocalMachine As RegistryKey = Registry.CurrentUser
        Dim regKey As RegistryKey
        Dim ActiveAlarm As String

        If LCase(alarmExe).IndexOf("klaxon") >= 0 Then
            regKey = LocalMachine.OpenSubKey("Software\Klaxon", False)
            If Not regKey Is Nothing Then
                ActiveAlarm = regKey.GetValue("NextScheduledAlarmTime")

                If ActiveAlarm <> "" Then
                    Dim ActiveAlarmId As Object = regKey.GetValue("NextScheduledAlarm")

                    If ActiveAlarmId <> "" Then
                        Dim keyAlarm As RegistryKey = regKey.OpenSubKey(ActiveAlarmId)

                        If Not keyAlarm Is Nothing Then
                            Dim iEnabled As Integer = keyAlarm.GetValue("Enabled")
                            If iEnabled <> 0 Then
                                ActiveAlarmValue = DateTime.Parse(ActiveAlarm)
                                alarmSet = True
                            End If
                        End If
                    End If
                End If
            End If
        ElseIf LCase(alarmExe).IndexOf("galarm") >= 0 Then
            log.log(4, "G-Alarm")
            Dim active As Boolean
            Dim sTime As String
            Dim oneTime As String
            Dim strAlarmType As String
            Dim iEvery As Integer

            regKey = LocalMachine.OpenSubKey("Software\ageye\G-Alarm")
            If Not regKey Is Nothing Then
                ActiveAlarm = regKey.GetValue("NextAlarmID")
                log.log(4, "NextAlarmID = " & ActiveAlarm)

                If ActiveAlarm <> "" Then
                    Dim keyAlarm As RegistryKey = regKey.OpenSubKey(ActiveAlarm)

                    If Not keyAlarm Is Nothing Then
                        strAlarmType = keyAlarm.GetValue("AlarmType")
                        active = keyAlarm.GetValue("Active")
                        oneTime = keyAlarm.GetValue("OneTime")
                        sTime = keyAlarm.GetValue("StartTime")
                        iEvery = keyAlarm.GetValue("Every")

                        If active Then
                            If strAlarmType = 1 Or strAlarmType = 3 Then 'Onetime alarm
                                log.log(4, "OneTime = " & oneTime)
                                Dim arTime As String()
                                arTime = oneTime.Split(".")

                                If arTime.Length >= 6 Then
                                    ActiveAlarmValue = New DateTime(arTime(0), arTime(1), arTime(2), arTime(3), arTime(4), arTime(5))
                                    alarmSet = True
                                End If
                                log.log(4, "nextAlarmDate = " & ActiveAlarmValue.ToString("dd/MM/yy HH:mm"))
                            ElseIf strAlarmType = 0 Or strAlarmType = 2 Then 'Weekday alarm
                                Dim sWeekdays As String = keyAlarm.GetValue("Weekdays")
                                Dim arWeekdays() As String = sWeekdays.Split(",")
                                ActiveAlarmValue = getNextAlarmDate(Date.Now.DayOfWeek, arWeekdays, sTime)

                                alarmSet = True
                            Else
                                alarmSet = True

                                Dim arTime As String()
                                arTime = sTime.Split(":")

                                ActiveAlarmValue = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, arTime(0), arTime(1), arTime(2))
                            End If
                        End If
                    End If
                End If
            End If
        End If

        result = "Alarm off"
        If alarmSet Then
            result = LCase(ActiveAlarmValue.ToShortTimeString)
            If result.IndexOf("m") > 0 Then
                Dim arTime() As String = result.Split(" ")
                If result.IndexOf("p") > 0 Then
                    result = arTime(0) & "p"
                Else
                    result = arTime(0) & "a"
                End If
            End If

            ' An alarm 1 to 7 calendar days ahead gets its weekday abbreviation in front. Later
            ' alarms get month/day or day/month appended, depending on the culture. Alarms today
            ' show the time only.
            Dim days As Integer = DateDiff(DateInterval.Day, Date.Now, ActiveAlarmValue)
            If days > 0 And days <= 7 Then
                result = ActiveAlarmValue.ToString("ddd") & " " & result
            ElseIf days > 0 Then
                If LCase(ActiveAlarmValue.ToShortTimeString).IndexOf("m") >= 0 Then
                    result = result & " " & ActiveAlarmValue.ToString("MM/dd")
                Else
                    result = result & " " & ActiveAlarmValue.ToString("dd/MM")
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the listed weekday with the smallest offset of 0 to 6 days from today, at StartTime,
    ''' which is given as h:m:s.
    ''' </summary>
    Private Function getNextAlarmDate(ByVal todayDate As DayOfWeek, ByVal arWeekdays As String(), ByVal startTime As String) As DateTime
        Dim arTime As String()
        arTime = startTime.Split(":")

        Dim todayAlarm As New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, arTime(0), arTime(1), arTime(2))
        Dim nextAlarm As New DateTime
        nextAlarm = todayAlarm

        Dim today As Integer = 8
        Dim temp As Integer = 8

        Dim nextAlarmDate As DateTime

        For i As Integer = 0 To arWeekdays.Length - 1
            nextAlarmDate = getDate(arWeekdays(i), todayAlarm)
            today = DateDiff(DateInterval.Day, todayAlarm, nextAlarmDate)

            ' temp starts at 8, so any offset from 0 to 6 beats it and the smallest offset wins.
            ' With an empty weekday list, the alarm at StartTime today is returned.
            If today >= 0 And today < temp Then
                nextAlarm = nextAlarmDate
                temp = today
            End If
        Next

        Return nextAlarm
    End Function

    ''' <summary>
    ''' Day codes are two lowercase letters and are matched after LCase. The offset is counted from
    ''' today's DayOfWeek, where Sunday is 0, and wrapped into 0 to 6. If today is Thursday (4),
    ''' "mo" gives 1 - 4 = -3, and adding 7 gives 4 days. An unknown code gives 0, which is today.
    ''' </summary>
    Private Function getDate(ByVal weekDay As String, ByVal todayAlarm As DateTime) As DateTime
        Dim days As Integer = 0

        weekDay = LCase(weekDay)

        If weekDay = "mo" Then
            days = 1 - Date.Now.DayOfWeek
        ElseIf weekDay = "tu" Then
            days = 2 - Date.Now.DayOfWeek
        ElseIf weekDay = "we" Then
            days = 3 - Date.Now.DayOfWeek
        ElseIf weekDay = "th" Then
            days = 4 - Date.Now.DayOfWeek
        ElseIf weekDay = "fr" Then
            days = 5 - Date.Now.DayOfWeek
        ElseIf weekDay = "sa" Then
            days = 6 - Date.Now.DayOfWeek
        ElseIf weekDay = "su" Then
            days = 0 - Date.Now.DayOfWeek
        End If

        If days < 0 Then
            days += 7
        End If

        Dim pdaDate As Date
        pdaDate = DateAdd(DateInterval.Day, days, todayAlarm)

        Return pdaDate
    End Function
#End Region

    'ClickHandlers
    Public Function handleClick(ByVal id As String, ByVal info As ClickInfo, ByVal rect As Rectangle) As Boolean
        log.log(4, "handleClick: id = " & id)

        Try
            If id = "WIFI" Then
                Try
                    If wifiExe <> "" Then
                        Process.Start(wifiExe, "")
                    End If
                Catch ex As Exception
                    log.log(4, "Unable to execute the WIFI exe: " & wifiExe)
                End Try

                Return True
            ElseIf id = "BLUETOOTH" Then
                Try
                    If bluetoothExe <> "" Then
                        Process.Start(bluetoothExe, "")
                    End If
                Catch ex As Exception
                    log.log(4, "Unable to execute the Bluetooth exe: " & bluetoothExe)
                End Try

                Return True
            ElseIf id = "PANEL_BACK" Then
                showPanel = PANEL_NONE
                forceRefresh = True

                Return True
            ElseIf id = "SMS" Then
                Process.Start("\Windows\tmail.exe", "-service " & Chr(34) & "SMS" & Chr(34) & " -open " & Chr(34) & "inbox" & Chr(34))

                Return True
            ElseIf id = "MAIL" Then
                If mailInbox = "" Then
                    ' An empty mailInbox falls back to the ActiveSync account.
                    Process.Start("\Windows\tmail.exe", "-service " & Chr(34) & "ActiveSync" & Chr(34))
                Else
                    Process.Start("\Windows\tmail.exe", "-service " & Chr(34) & mailInbox & Chr(34))
                End If

                Return True
            ElseIf id = "VOICEMAIL" Then
                If voiceMailExe <> "" Then
                    Dim arTemp As String()
                    ' voiceMailExe is "program;arguments", and the arguments part may be missing.
                    arTemp = getParams(voiceMailExe)

                    Process.Start(arTemp(0), arTemp(1))
                End If

                Return True
            ElseIf id = "PHONE" Then
                If phoneExe <> "" Then
                    Process.Start(phoneExe, "")
                Else
                    Process.Start("cprog.exe", "")
                End If

                Return True
            ElseIf id.StartsWith("ALARM") Then
                If alarmExe <> "" Then
                    Process.Start(alarmExe, "")
                End If

                Return True
            ElseIf id = "POWER" Then
                Process.Start("ctlpnl", "cplmain.cpl,3")

                Return True
            ElseIf id = "DATE" Then
                Process.Start("ctlpnl", "cplmain.cpl,16")

                Return True
            ElseIf id.StartsWith("WEATHER_FORECAST") Then
                log.log(4, "Weather panel: forecast")
                showPanel = PANEL_WEATHER_FORECAST

                Return True
            ElseIf id.StartsWith("WMD_WEATHER_PANEL") Then
                log.log(4, "Weather panel: wmd-weather")
                showPanel = PANEL_WEATHER_WMD_WEATHER

                Return True
            ElseIf id = "WEATHER_CURRENT" Then
                log.log(4, "Weather panel: current")
                showPanel = PANEL_WEATHER_CURRENT

                Return True
            ElseIf id.StartsWith("WEATHER_TODAY") Then
                log.log(4, "Weather panel: today")
                showPanel = PANEL_WEATHER_TODAY

                Return True
            ElseIf id = "PANEL_UPDATE" Then
                Dim p As Process
                ' Starts the update script and returns to the clock view. Counts as an update for
                ' the automatic interval.
                p = Process.Start(weather.getUpdateScript, "")
                lastWeatherRefresh = Date.Now
                showPanel = PANEL_NONE

                Return True
            ElseIf id = "PROFILE" Then
                ' Each tap cycles the profile mute, ring, vibrate, then back to mute. The icon
                ' follows on the forced redraw.
                Dim sound As clsNotification.SoundType = profile.GetSound.SstType

                If sound = clsNotification.SoundType.None Then
                    profile.SetRingerOn()
                ElseIf sound = clsNotification.SoundType.On Then
                    profile.SetRingerVibrate()
                ElseIf sound = clsNotification.SoundType.Vibrate Then
                    profile.SetRingerOff()
                End If
                forceRefresh = True
                Return True
            ElseIf id.StartsWith("CUSTOM") Then
                Dim arTemp As String()
                ' info holds field 1 of the custom icon string, in the form "program;arguments".
                arTemp = getParams(info.getInfo.ToString)

                Dim p As Process
                p = Process.Start(arTemp(0), arTemp(1))

                Return True
            ElseIf id = "UNLOCK_INFO" Then
                MsgBox("Please visit http://clock-unlock.example for info on how to unlock all features.")
                Return True
            ElseIf id = "CLOCK" Then
                Process.Start("ctlpnl", "cplmain.cpl,16")

                Return True
            End If
        Catch ex As Exception
            log.log(1, "Exception in the click handler for id = " & id & ": " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Splits "program;arguments" at the first ";". "a;b;c" gives "a" and "b", and later parts are
    ''' dropped. Without a ";" the arguments are empty.
    ''' </summary>
    Private Function getParams(ByVal exe As String) As String()
        Dim arTemp As String()
        Dim szParams(2) As String

        arTemp = exe.Split(";")

        If arTemp.Length > 0 Then
            szParams(0) = arTemp(0)

            If arTemp.Length > 1 Then
                szParams(1) = arTemp(1)
            Else
                szParams(1) = ""
            End If
        Else
            szParams(0) = ""
            szParams(1) = ""
        End If

        Return szParams
    End Function
End Class
