Imports Microsoft.WindowsMobile.Status
Imports Microsoft.WindowsMobile.PocketOutlook
Imports System.Threading
Imports WMDAndrokkidLib.wmdsoft.androkkid.widget
Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' Shows appointments and tasks with multiline support
''' </summary>
Public Class Widget

#Region "Variables"


    'Paths, Settings, Images, Fonts
    Dim DirWidget As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
    ''' <summary>
    ''' Skins are subfolders of gfx in the widget's folder; LoadWidget appends the chosen skin name
    ''' to form DirGfx, from which every image and the skin's own settings.txt are read.
    ''' </summary>
    Dim BaseDirGfx As String = DirWidget & "/gfx" 'The screen orientation
    ''' <summary>
    ''' Set from the background image's size in LoadWidget; all layout in DrawWidget and the panels
    ''' is measured against these, and GetDimension reports them to the host.
    ''' </summary>
    Dim WidthWidget As Integer
    Dim HeightWidget As Integer
    ''' <summary>
    ''' Whole-number ratio between a 480x640 reference and the actual screen, handed to every
    ''' WidgetFont and to the month panel.
    ''' </summary>
    Dim scale As Integer
    Dim SettingsFile As String
    Dim BGApp As Bitmap
    ''' <summary>
    ''' Set whenever a refresh starts or a new list is swapped in; DrawWidget starts another refresh
    ''' once more than updateRate seconds have passed since it, and the agenda header shows it as
    ''' the update time.
    ''' </summary>
    Dim LastTime As DateTime
    Dim LastFocus As DateTime
    ''' <summary>
    ''' Last time the ZalsaTra city file was checked, so DrawWidget looks at the file at most once
    ''' every 30 seconds.
    ''' </summary>
    Dim LastWeatherUpdateVerification As DateTime
    Dim bmpApp As Bitmap
    ''' <summary>
    ''' True until the first DrawWidget call, which either shows the error screen or starts the
    ''' first update thread and the weather source, then clears it.
    ''' </summary>
    Dim init As Boolean = True
    Dim showLogo As Boolean

    ''' <summary>
    ''' Skin images loaded in LoadWidget; the five Ico images are the optional item-type icons and
    ''' imgButton is loaded only when a panel first needs it.
    ''' </summary>
    Dim imgNew As Bitmap
    Dim imgCalendar As Bitmap
    Dim imgUpdate As Bitmap
    Dim imgTasks As Bitmap
    Dim imgTaskDelete As Bitmap
    Dim imgTaskComplete As Bitmap
    Dim imgTaskNotComplete As Bitmap
    Dim imgBack As Bitmap
    Dim imgWarning As Bitmap
    Dim imgButton As Bitmap
    Dim imgIcoAllDayAppointment As Bitmap
    Dim imgIcoAllDayRecurringAppointment As Bitmap
    Dim imgIcoAppointment As Bitmap
    Dim imgIcoRecurringAppointment As Bitmap
    Dim imgIcoTask As Bitmap

    ''' <summary>
    ''' One WidgetFont per text role, all built in LoadWidget from the skin's settings and the
    ''' screen scale.
    ''' </summary>
    Dim fntNoAppointments As WidgetFont
    Dim fntAppointments As WidgetFont
    Dim fntRecurringAppointments As WidgetFont
    Dim fntActiveAppointments As WidgetFont
    Dim fntAllDayAppointments As WidgetFont
    Dim fntDate As WidgetFont
    Dim fntDateToday As WidgetFont
    Dim fntUpdateTime As WidgetFont
    Dim fntWeather As WidgetFont
    Dim fntPanelCalendar As WidgetFont
    Dim fntPanelTitle As WidgetFont
    Dim fntPanel As WidgetFont
    Dim fntPanelRed As WidgetFont
    Dim fntPanelGreen As WidgetFont
    Dim fntPanelYellow As WidgetFont
    Dim fntActiveTasks As WidgetFont
    Dim fntOverdueTasks As WidgetFont
    Dim fntTasks As WidgetFont

    'Variables
    Dim specialFunctionStatus As Integer
    Dim specialFunction As Integer
    Dim strForm As StringFormat

    'Weather Info
    Dim weatherAvailable As Boolean

    ''' <summary>
    ''' Weather is read from the ZalsaTra folder while this stays true; LoadWidget clears it when
    ''' the city setting is empty, the folder is missing or reading its settings fails.
    ''' </summary>
    Dim useZalsaTra As Boolean
    Dim zalsaTraLocation As String
    Dim zalsaTraDir As String
    Dim zalsaTraUnit As String
    Dim wmdCity As String
    ''' <summary>
    ''' Last-write time of the city file that was last read; DrawWidget compares it as text with the
    ''' file's current time and rereads the file only on a change.
    ''' </summary>
    Dim zalsaTraLastUpdated As DateTime
    Dim zalsaTraInfo As WeatherInfo
    ''' <summary>
    ''' Index into zalsaTraInfo.forecast of the entry matching the day being drawn, or -1 when none
    ''' matched.
    ''' </summary>
    Dim todayForecastIndex As Integer


    Dim firstUpdate As Boolean
    Dim forceRefresh As Boolean
    Dim refreshData As Boolean
    Dim viewChanged As Boolean
    ''' <summary>
    ''' Earliest future start and end among the appointments last drawn. When Now reaches either,
    ''' DrawWidget redraws so an appointment switches to the active font or drops off. DrawWidget
    ''' sets both to MaxValue when it starts a periodic or retry refresh.
    ''' </summary>
    Dim nextAppointmentStartTime As DateTime
    Dim nextAppointmentEndTime As DateTime
    ''' <summary>
    ''' newAppList is written only by the update thread and moved into appList by DrawWidget;
    ''' appList is what gets drawn and what handleClick edits when an appointment is deleted.
    ''' </summary>
    Dim appList As MyAppointments
    Dim newAppList As MyAppointments
    ''' <summary>
    ''' Same handshake as the appointment lists: updateData fills newTasksList and DrawWidget moves
    ''' it into tasksList.
    ''' </summary>
    Dim tasksList As MyTasks
    Dim newTasksList As MyTasks
    ''' <summary>
    ''' Set and cleared by updateData; while true, other updateData calls return at once and
    ''' DrawWidget does not draw.
    ''' </summary>
    Dim isUpdating As Boolean
    Dim showWeather As Boolean


    ''' <summary>
    ''' DrawWidget compares this with the number of seconds since LastTime; it is also passed to
    ''' UpdateManager.
    ''' </summary>
    Private updateRate As Integer 'min between dataupdates [min]
    ''' <summary>
    ''' Number of day lists created by getAppointments and getTasks, starting with today; items
    ''' dated past the last list are dropped.
    ''' </summary>
    Private maxDays As Integer 'number of days
    Private dateFormat As String
    Private timeFormat As String
    Private addAmPm As Boolean
    Private showAppointmentEndTime As Boolean
    ''' <summary>
    ''' Upper limit on wrapped lines for each appointment, task and placeholder text passed to
    ''' showTextAt.
    ''' </summary>
    Private maxLinesPerAppointment As Integer
    Private pimExe As String
    Private pimExeParam As String
    Private pimExeNewAppointment As String
    Private pimExeParamNewAppointment As String
    Private pimTasksExe As String
    Private pimTasksExeParam As String
    Private pimTasksExeNewTask As String
    Private pimTasksExeParamNewTask As String
    Private showUpdateTime As Boolean
    Private showIcons As Boolean
    Private allowDeleteTask As Boolean
    Private allowCompleteTask As Boolean
    Private allowDeleteAppointment As Boolean
    Private useFontShadow As Boolean

    Private monthViewShowDaysWithAppointments As Boolean
    Private monthViewShowRecurringAppointments As Boolean

    Private showOverdueTasks As Boolean
    Private showTasks As Boolean
    Private showAppointmentType As Boolean

    'Update manager
    Private log As DebugLog
    Private DirGfx As String
    Private updateMgr As UpdateManager
    ''' <summary>
    ''' Set by updateData only after both lists are ready; DrawWidget swaps the lists in and clears
    ''' it.
    ''' </summary>
    Private appsUpdated As Boolean
    ''' <summary>
    ''' Set by updateData when a refresh fails; DrawWidget then starts a new refresh on its next
    ''' call without waiting for updateRate.
    ''' </summary>
    Private restartUpdate As Boolean
    Private weather As GorapsWeather
    ''' <summary>
    ''' Set when the library version check fails or a skin image is missing; the first DrawWidget
    ''' call then draws only an instructions screen.
    ''' </summary>
    Private hasError As Boolean
    Private widgetLastUpdated As DateTime
    ''' <summary>
    ''' Keeps DrawWidget from starting a second drawing pass before the current one has finished;
    ''' cleared at the end and in the catch.
    ''' </summary>
    Private widgetIsDrawing As Boolean


    'Global DLL elements
    Private widgetMgr As WidgetManager
    ''' <summary>
    ''' Appointments and the month panel read through outlook, tasks through outlookTasks;
    ''' updateData disposes and recreates each one on every refresh.
    ''' </summary>
    Private outlook As OutlookSession
    Private outlookTasks As OutlookSession
    ''' <summary>
    ''' Set when either unlock signature verifies. When false, LoadWidget turns off tasks, weather,
    ''' appointment deletion and header icons, DrawWidget shows the home page line, and handleClick
    ''' refuses every tap.
    ''' </summary>
    Private isUnlocked As Boolean


    'Static number locations on Widget
    Private Const LEFT_MARGIN As Integer = 5
    ''' <summary>
    ''' Width of the date column, used to center the weather temperature text under its icon.
    ''' </summary>
    Private Const DATE_WIDTH As Int16 = 55
    Private Const LEFT_TEXT As Int16 = 60
    ''' <summary>
    ''' Recomputed on every redraw from the widget width and the text column.
    ''' </summary>
    Private rightMargin As Int16
    Private lineLength As Int16

    'Allowed Views
    Private Const FUNCTION_SETTINGS As Integer = 1
    ''' <summary>
    ''' Values for currentView; the tasks view lists only tasks under each day and shows a back
    ''' button instead of the agenda header.
    ''' </summary>
    Private Const VIEW_AGENDA As Integer = 1
    Private Const VIEW_TASKS As Integer = 2
    ''' <summary>
    ''' DrawWidget compares currentView and currentPanel with their previous values on each call and
    ''' redraws when either differs.
    ''' </summary>
    Private currentView As Integer = VIEW_AGENDA
    Private previousView As Integer

    'For daysAhead views
    Private currentRecurringAppointments As ArrayList

    'Debug
    Private isLogging As Boolean
    Private isWeatherUpdated As Boolean

    'Panel variables
    Private Const PANEL_NONE As Int32 = 0
    Private Const PANEL_WEATHER As Int32 = 1
    Private Const PANEL_DELETE_APPOINTMENT As Int32 = 2
    Private Const PANEL_DELETE_TASK As Int32 = 3
    Private Const PANEL_ITEM_DETAIL As Int32 = 4
    Private Const PANEL_MONTH_CALENDAR As Int32 = 5
    Private currentPanel As Int32
    Private previousPanel As Int32
    ''' <summary>
    ''' Created on first use in DrawWidget and then kept; panelMonthCalCurrentMonth holds its last
    ''' getCurrentMonth value so that a month change forces a redraw.
    ''' </summary>
    Private panelMonthCal As PanelMonthCalendar
    Private panelMonthCalCurrentMonth As Integer
    Private sundayFirstDayOfTheWeek As Boolean
    ''' <summary>
    ''' Set in LoadWidget from whether the calendar panel images could be loaded, then passed to
    ''' each panel method and logged.
    ''' </summary>
    Private panelsSupported As Boolean
    ''' <summary>
    ''' The appointment, task or forecast the open panel shows; handleClick sets it together with
    ''' currentPanel, and DrawWidget casts it back according to the panel type.
    ''' </summary>
    Private showPanelInfo As Object
    Private imgPanel As Bitmap
    Private imgPanelClose As Bitmap

    ''' <summary>
    ''' Set whenever something visible may have changed; DrawWidget clears it when it redraws.
    ''' </summary>
    Private redrawScreen As Boolean

#End Region

#Region "Load Widget"

    ''' <summary>
    ''' Loads everything DrawWidget needs, in order: library version check, unlock check, screen
    ''' scale, logging, weather source, display and behavior settings, skin images, fonts,
    ''' background and the WidgetManager. PathSettingsFile is only stored; the settings themselves
    ''' come from settings.txt in the widget's folder. An exception anywhere shows an "Error 6" box,
    ''' and every field after the failing step stays unset.
    ''' </summary>
    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        'Loads settings
        Try
            'Check the latest version of WMD-AndrokkidLib
            Try
                ' A failed or throwing version check only sets hasError; loading continues so that
                ' the fonts and background the error screen needs still exist.
                Dim ve As New WMDAndrokkidLib.wmdsoft.androkkid.widget.Version
                If Not ve.isSupported(1) Then
                    MsgBox("This widget requires the latest version of WMD-AndrokkidLib. Please visit http://widgets.example/library.", MsgBoxStyle.OkOnly, "WMD-Agenda")
                    hasError = True
                End If
            Catch ex As Exception
                MsgBox("This widget requires the latest version of WMD-AndrokkidLib. Please visit http://widgets.example/library.", MsgBoxStyle.OkOnly, "WMD-Agenda")
                hasError = True
            End Try

            ' The suite-wide signature is tried first and the widget-only one second, both against
            ' the same unlock.txt; either verified result unlocks.
            Dim unlock As New WmdUnlockVerification("WMD-WIDGETS", log)
            Dim verify As Integer = unlock.verifySignature(DirWidget & "/unlock.txt", "WMD-WIDGETS")
            If (verify = UnlockErrorCode.Unlocked) Then
                isUnlocked = True
            End If

            If isUnlocked = False Then
                unlock = New WmdUnlockVerification("WMD-AGENDA", log)
                verify = unlock.verifySignature(DirWidget & "/unlock.txt", "WMD-AGENDA")
                If (verify = UnlockErrorCode.Unlocked) Then
                    isUnlocked = True
                End If
            End If

            'Used to resize the widget for high resolution VGA screens
            Dim scaleWidth As Integer
            Dim scaleHeight As Integer

            SettingsFile = PathSettingsFile
            ' Rotation 0 compares the screen with a 480x640 portrait reference, other rotations
            ' with 640x480. The Double quotient is rounded into an Integer with halves going to
            ' the even number: a 240x320 screen gives 2 for both ratios, and a 320-wide one gives
            ' 1.5, which rounds to 2.
            If SystemState.DisplayRotation = 0 Then
                scaleWidth = (480 / Screen.PrimaryScreen.Bounds.Width)
                scaleHeight = (640 / Screen.PrimaryScreen.Bounds.Height)
            Else
                scaleWidth = (640 / Screen.PrimaryScreen.Bounds.Width)
                scaleHeight = (480 / Screen.PrimaryScreen.Bounds.Height)
            End If
            ' The larger ratio wins, so the scale follows the dimension that is furthest below the
            ' reference.
            scale = Math.Max(scaleWidth, scaleHeight)


            ' Any key missing from the file falls back to the second argument of its getSetting
            ' call.
            Dim mySettings As New WidgetSettings(DirWidget & "/settings.txt")

            ' Created with level "none" first so that later log calls always have an object; it is
            ' replaced below when debug logging is accepted.
            log = New DebugLog(DirWidget & "/Log.txt", 100, "none")
            Dim debugLevel As String = LCase(mySettings.getSetting("debugLevel", "none"))
            Dim askForDebug As String = LCase(mySettings.getSetting("askForDebug", "yes"))

            ' Logging needs no earlier error and a level other than "none"; with askForDebug on,
            ' the user must also answer Yes.
            If Not (Me.hasError) AndAlso (debugLevel <> "none") Then
                Dim dialogRes As MsgBoxResult = MsgBoxResult.Yes
                If CBool(askForDebug) Then
                    dialogRes = MsgBox("Debug logging is activated. Do you want to log?" & vbNewLine & "(You can deactivate logging via the settings.txt file)", MsgBoxStyle.YesNo, "WMD-Agenda")
                End If

                If (dialogRes = MsgBoxResult.Yes) Then
                    log = Nothing
                    ' Only here does isLogging become true, and most logging calls in the widget
                    ' are guarded by it.
                    log = New DebugLog(DirWidget & "/Log.txt", 100, debugLevel) 'Clears the log
                    isLogging = True
                End If
            End If

            ' Skin folder, "transparent" when the setting is absent.
            DirGfx = BaseDirGfx & "/" & mySettings.getSetting("skin", "transparent")

            ' Whatever is read here, showWeather is turned off again further down when the widget
            ' is locked.
            showWeather = CBool(mySettings.getSetting("showWeather", "no"))
            If isLogging Then
                log.log(DebugLog.LOG_DEBUG, "Weather settings showWeather = " & showWeather)
            End If
            If showWeather Then
                'Weather enabled so find out if zalsaTra is allowed
                useZalsaTra = CBool(mySettings.getSetting("useZalsaTra", "no"))


                If useZalsaTra Then

                    If isLogging Then
                        log.log(DebugLog.LOG_DEBUG, "Weather settings useZalsaTra = " & useZalsaTra)
                    End If

                    'get allowed city
                    zalsaTraLocation = mySettings.getSetting("zalsaTraLocation", "")
                    ' Entries are separated by "|", and the last one is used: "A|B" gives "B".
                    ' Split always returns at least one element, so an empty setting yields an
                    ' empty city and turns useZalsaTra off below.
                    Dim cities() As String = zalsaTraLocation.Split("|"c)
                    If cities.Length > 0 Then
                        wmdCity = cities(cities.Length - 1)
                    End If
                    log.log(DebugLog.LOG_DEBUG, "ZalsaTra city = " & wmdCity)
                    ' An empty city turns ZalsaTra off, leaving showWeather on, so DrawWidget's
                    ' first call sets up GorapsWeather instead.
                    If wmdCity <> "" Then
                        'Initialize zalsaTra
                        Try
                            ' Keeps the path up to and including the backslash before the widget
                            ' folder, then appends the sibling folder name. "\Widgets\WMDAgenda"
                            ' gives "\Widgets\ZalsaTra".
                            zalsaTraDir = Mid(DirWidget, 1, InStr(LCase(DirWidget), "/wmdagenda")) & "ZalsaTra"
                            log.log(DebugLog.LOG_DEBUG, "ZalsaTra dir = " & zalsaTraDir)

                            ' A missing folder also drops ZalsaTra with showWeather still on; the
                            ' unit falls back to "C" when the folder's settings lack it.
                            If (System.IO.Directory.Exists(zalsaTraDir)) Then
                                Dim zalsaTraSettings As New WidgetSettings(zalsaTraDir & "/settings.txt")
                                zalsaTraUnit = zalsaTraSettings.getSetting("Unit", "C")

                                'If everything seems to be in order, then zalsaTra is usable
                                showWeather = True
                            Else
                                useZalsaTra = False
                            End If


                        Catch ex As Exception
                            'ZalsaTra installation problem
                            useZalsaTra = False
                        End Try
                    Else
                        useZalsaTra = False

                    End If
                End If
            End If

            ' Defaults are three lines per item, seven days and 60 for updateRate.
            maxLinesPerAppointment = CInt(mySettings.getSetting("maxLinesPerAppointment", 3))
            maxDays = CInt(mySettings.getSetting("maxDays", 7))
            updateRate = CInt(mySettings.getSetting("updateRate", 60))
            showAppointmentEndTime = CBool(mySettings.getSetting("showAppointmentEndTime", "yes"))
            allowDeleteAppointment = CBool(mySettings.getSetting("allowDeleteAppointment", "no"))
            useFontShadow = CBool(mySettings.getSetting("useFontShadow", "yes"))
            monthViewShowDaysWithAppointments = CBool(mySettings.getSetting("monthViewShowDaysWithAppointments", "yes"))
            monthViewShowRecurringAppointments = CBool(mySettings.getSetting("monthViewShowRecurringAppointments", "no"))
            sundayFirstDayOfTheWeek = CBool(mySettings.getSetting("monthViewSundayFirstDayOfTheWeek", "yes"))
            showAppointmentType = CBool(mySettings.getSetting("showAppointmentType", "yes"))

            ' The current culture's long time string decides both formats: with "am" or "pm" in
            ' it, times use the 12-hour "hh:mm" and dates put the month first; otherwise times use
            ' the 24-hour "HH:mm" and dates put the day first. formatTime adds its a/p suffix only
            ' for the 12-hour pattern.
            Dim lCurrentTime As String = Now.ToLongTimeString.ToLower
            If lCurrentTime.Contains("am") Or lCurrentTime.Contains("pm") Then
                'AM/PM time format
                timeFormat = "hh:mm"
                dateFormat = "MM/dd"
                addAmPm = True
            Else
                'Military time format
                timeFormat = "HH:mm"
                dateFormat = "dd/MM"
                addAmPm = False
            End If

            'Exe file
            pimExe = mySettings.getSetting("pimExe", "\windows\poutlook.exe")
            pimExeParam = mySettings.getSetting("pimExeParam", "calendar")
            ' An empty program for new appointments or new tasks makes handleClick create the item
            ' itself and open its dialog instead of starting a program.
            pimExeNewAppointment = mySettings.getSetting("pimExeNewAppointment", "")
            pimExeParamNewAppointment = mySettings.getSetting("pimExeParamNewAppointment", "")
            pimTasksExe = mySettings.getSetting("pimTasksExe", "\windows\poutlook.exe")
            pimTasksExeParam = mySettings.getSetting("pimTasksExeParam", "tasks")
            pimTasksExeNewTask = mySettings.getSetting("pimTasksExeNewTask", "")
            pimTasksExeParamNewTask = mySettings.getSetting("pimTasksExeParamNewTask", "")

            allowCompleteTask = CBool(mySettings.getSetting("allowCompleteTask", "yes"))
            allowDeleteTask = CBool(mySettings.getSetting("allowDeleteTask", "no"))

            ' The overdue setting affects only the agenda view; the tasks view shows overdue tasks
            ' regardless.
            showTasks = CBool(mySettings.getSetting("showTasks", "yes"))
            showOverdueTasks = CBool(mySettings.getSetting("showOverdueTasksInAgenda", "no"))


            ' If any of these nine images is missing, hasError is set and none of the header
            ' images is loaded.
            If Not File.Exists(DirGfx & "/back.png") Or _
            Not File.Exists(DirGfx & "/warning.png") Or _
            Not File.Exists(DirGfx & "/calendar.png") Or _
            Not File.Exists(DirGfx & "/new.png") Or _
            Not File.Exists(DirGfx & "/taskDelete.png") Or _
            Not File.Exists(DirGfx & "/taskComplete.png") Or _
            Not File.Exists(DirGfx & "/taskNotComplete.png") Or _
            Not File.Exists(DirGfx & "/update.png") Or _
            Not File.Exists(DirGfx & "/tasks.png") Then
                ' hasError makes the first DrawWidget call show the instructions screen; loading
                ' goes on with the rest of the settings.
                MsgBox("One of the skin's images is missing! The widget cannot be initialized.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "WMD-Agenda")
                Me.hasError = True
            Else
                ' Header images; imgWarning marks overlapping appointments and imgBack leads from
                ' the tasks view back to the agenda.
                imgBack = New Bitmap(DirGfx & "/back.png")
                imgCalendar = New Bitmap(DirGfx & "/calendar.png")
                imgNew = New Bitmap(DirGfx & "/new.png")
                imgTaskDelete = New Bitmap(DirGfx & "/taskDelete.png")
                imgTaskComplete = New Bitmap(DirGfx & "/taskComplete.png")
                imgTaskNotComplete = New Bitmap(DirGfx & "/taskNotComplete.png")
                imgTasks = New Bitmap(DirGfx & "/tasks.png")
                imgUpdate = New Bitmap(DirGfx & "/update.png")
                imgWarning = New Bitmap(DirGfx & "/warning.png")
            End If

            ' All five type icons must exist; if any is missing, showAppointmentType is turned
            ' off, so DrawWidget neither reserves the icon column nor draws icons.
            If showAppointmentType Then
                If File.Exists(DirGfx & "/IcoAllDayAppointment.png") And _
                File.Exists(DirGfx & "/IcoAppointment.png") And _
                File.Exists(DirGfx & "/IcoRecurringAppointment.png") And _
                File.Exists(DirGfx & "/IcoAllDayRecurringAppointment.png") And _
                File.Exists(DirGfx & "/IcoTask.png") Then

                    imgIcoAllDayAppointment = New Bitmap(DirGfx & "/IcoAllDayAppointment.png")
                    imgIcoAppointment = New Bitmap(DirGfx & "/IcoAppointment.png")
                    imgIcoRecurringAppointment = New Bitmap(DirGfx & "/IcoRecurringAppointment.png")
                    imgIcoAllDayRecurringAppointment = New Bitmap(DirGfx & "/IcoAllDayRecurringAppointment.png")
                    imgIcoTask = New Bitmap(DirGfx & "/IcoTask.png")
                Else
                    showAppointmentType = False
                End If
            End If


            '--------------------------------------------------------------------------------
            'Skin configurations
            '--------------------------------------------------------------------------------

            Dim settingsSkin As String
            ' Skin-level settings: header icon visibility, update-time display and every font come
            ' from the skin folder's own settings.txt.
            Dim stgSkin As WidgetSettings = New WidgetSettings(DirGfx & "/settings.txt")

            showUpdateTime = CBool(stgSkin.getSetting("showUpdateTime", "yes"))
            showIcons = CBool(stgSkin.getSetting("showIcons", "yes"))

            Dim fntFamily As String
            Dim fntSize As Integer
            Dim fntColor As String
            Dim fntStyle As String
            Dim fntShade As Boolean
            Dim fntOutline As Boolean

            ' Each font reads six keys under its name: Family, Size, Color as "R,G,B", Style,
            ' Shadowed and Outlined; the same pattern repeats for each font below with its own
            ' defaults.
            fntFamily = stgSkin.getSetting("fntNoAppointments.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntNoAppointments.Size", 7)
            fntColor = stgSkin.getSetting("fntNoAppointments.Color", "182,177,201")
            fntStyle = stgSkin.getSetting("fntNoAppointments.Style", "Italic")
            fntShade = CBool(stgSkin.getSetting("fntNoAppointments.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntNoAppointments.Outlined", "no"))
            fntNoAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntAppointments.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntAppointments.Size", 7)
            fntColor = stgSkin.getSetting("fntAppointments.Color", "224,246,255")
            fntStyle = stgSkin.getSetting("fntAppointments.Style", "Regular")
            fntShade = CBool(stgSkin.getSetting("fntAppointments.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntAppointments.Outlined", "no"))
            fntAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntRecurringAppointments.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntRecurringAppointments.Size", 7)
            fntColor = stgSkin.getSetting("fntRecurringAppointments.Color", "200,219,227")
            fntStyle = stgSkin.getSetting("fntRecurringAppointments.Style", "Regular")
            fntShade = CBool(stgSkin.getSetting("fntRecurringAppointments.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntRecurringAppointments.Outlined", "no"))
            fntRecurringAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntActiveAppointments.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntActiveAppointments.Size", 7)
            fntColor = stgSkin.getSetting("fntActiveAppointments.Color", "181,255,181")
            fntStyle = stgSkin.getSetting("fntActiveAppointments.Style", "Bold")
            fntShade = CBool(stgSkin.getSetting("fntActiveAppointments.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntActiveAppointments.Outlined", "no"))
            fntActiveAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntAllDayAppointments.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntAllDayAppointments.Size", 7)
            fntColor = stgSkin.getSetting("fntAllDayAppointments.Color", "255,240,181")
            fntStyle = stgSkin.getSetting("fntAllDayAppointments.Style", "Italic")
            fntShade = CBool(stgSkin.getSetting("fntAllDayAppointments.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntAllDayAppointments.Outlined", "no"))
            fntAllDayAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntDate.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntDate.Size", 6)
            fntColor = stgSkin.getSetting("fntDate.Color", "255,255,255")
            fntStyle = stgSkin.getSetting("fntDate.Style", "Bold")
            fntShade = CBool(stgSkin.getSetting("fntDate.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntDate.Outlined", "yes"))
            fntDate = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntUpdateTime.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntUpdateTime.Size", 6)
            fntColor = stgSkin.getSetting("fntUpdateTime.Color", "255,255,255")
            fntStyle = stgSkin.getSetting("fntUpdateTime.Style", "Bold")
            fntShade = CBool(stgSkin.getSetting("fntUpdateTime.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntUpdateTime.Outlined", "no"))
            fntUpdateTime = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntDateToday.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntDateToday.Size", 5)
            fntColor = stgSkin.getSetting("fntDateToday.Color", "255,255,255")
            fntStyle = stgSkin.getSetting("fntDateToday.Style", "Bold")
            fntShade = CBool(stgSkin.getSetting("fntDateToday.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntDateToday.Outlined", "no"))
            fntDateToday = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntWeather.Family", "Arial")
            fntSize = stgSkin.getSetting("fntWeather.Size", 6)
            fntColor = stgSkin.getSetting("fntWeather.Color", "255,255,255")
            fntStyle = stgSkin.getSetting("fntWeather.Style", "Bold")
            fntShade = CBool(stgSkin.getSetting("fntWeather.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntWeather.Outlined", "yes"))
            fntWeather = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntActiveTasks.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntActiveTasks.Size", 7)
            fntColor = stgSkin.getSetting("fntActiveTasks.Color", "6,201,26")
            fntStyle = stgSkin.getSetting("fntActiveTasks.Style", "Bold")
            fntShade = CBool(stgSkin.getSetting("fntActiveTasks.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntActiveTasks.Outlined", "no"))
            fntActiveTasks = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntOverdueTasks.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntOverdueTasks.Size", 7)
            fntColor = stgSkin.getSetting("fntOverdueTasks.Color", "255,100,100")
            fntStyle = stgSkin.getSetting("fntOverdueTasks.Style", "Bold")
            fntShade = CBool(stgSkin.getSetting("fntOverdueTasks.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntOverdueTasks.Outlined", "no"))
            fntOverdueTasks = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntFamily = stgSkin.getSetting("fntTasks.Family", "Verdana")
            fntSize = stgSkin.getSetting("fntTasks.Size", 7)
            fntColor = stgSkin.getSetting("fntTasks.Color", "181,255,248")
            fntStyle = stgSkin.getSetting("fntTasks.Style", "Bold")
            fntShade = CBool(stgSkin.getSetting("fntTasks.Shadowed", "no"))
            fntOutline = CBool(stgSkin.getSetting("fntTasks.Outlined", "no"))
            fntTasks = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)


            'Font from panel, default values
            fntFamily = stgSkin.getSetting("fntPanel.Family", "Arial")
            fntSize = stgSkin.getSetting("fntPanel.Size", 8)
            fntColor = stgSkin.getSetting("fntPanel.Color", "255,255,255")
            fntStyle = stgSkin.getSetting("fntPanel.Style", "Regular")
            fntShade = CBool(stgSkin.getSetting("fntPanel.Shadowed", "yes"))
            fntOutline = CBool(stgSkin.getSetting("fntPanel.Outlined", "no"))
            fntPanel = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)
            'Title Panel, one number higher than fntPanel and always Bold
            fntPanelTitle = New WidgetFont(fntFamily, fntSize + 1, "Bold", fntColor, scale, fntOutline, fntShade)

            ' Calendar panel font; the red, yellow and green variants below reuse its family, size
            ' and shadow settings and change only the color, green also being Bold. All four are
            ' handed to PanelMonthCalendar.
            fntFamily = stgSkin.getSetting("fntPanelCalendar.Family", "Arial")
            fntSize = stgSkin.getSetting("fntPanelCalendar.Size", 8)
            fntColor = stgSkin.getSetting("fntPanelCalendar.Color", "255,255,255")
            fntStyle = stgSkin.getSetting("fntPanelCalendar.Style", "Regular")
            fntShade = CBool(stgSkin.getSetting("fntPanelCalendar.Shadowed", "yes"))
            fntOutline = CBool(stgSkin.getSetting("fntPanelCalendar.Outlined", "no"))
            fntPanelCalendar = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            'Red Font
            fntColor = "128,0,0"
            fntPanelRed = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            'Yellow font
            fntColor = "255,223,94"
            fntPanelYellow = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            fntColor = "73,227,7"
            fntStyle = "Bold"
            fntPanelGreen = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scale, fntOutline, fntShade)

            ' UpdateManager gets updateRate here and is told through setUpdating whenever
            ' DrawWidget draws.
            updateMgr = New UpdateManager(updateRate, 0)

            'Gets widget background image
            settingsSkin = stgSkin.getSetting("background", "background.png")
            ' The background image sets the widget's size: WidthWidget and HeightWidget come from
            ' it, and bmpApp is a blank bitmap of the same size.
            BGApp = New Bitmap(DirGfx & "/" & settingsSkin)


            WidthWidget = BGApp.Width
            HeightWidget = BGApp.Height
            bmpApp = New Bitmap(BGApp.Width, BGApp.Height)

            'Initializes panels support
            panelsSupported = True

            ' The panel close button is loaded only when the calendar panel background fits inside
            ' the widget in both dimensions; a missing file shows a message and turns panels off.
            Try
                imgPanel = New Bitmap(DirGfx & "/panelBgCalendar.png")
                If imgPanel.Width < BGApp.Width And imgPanel.Height < BGApp.Height Then
                    imgPanelClose = New Bitmap(DirGfx & "/panelClose.png")
                    panelsSupported = True
                End If
            Catch ex As Exception
                MsgBox("Missing panel images")
                panelsSupported = False
            End Try

            If isLogging Then
                log.log(DebugLog.LOG_DEBUG, "Panels supported: " & panelsSupported & ", widget wxh = " & BGApp.Width & "x" & BGApp.Height)
            End If

            ' All drawing, text measuring and click areas from here on go through this manager,
            ' built on the background image.
            widgetMgr = New WidgetManager(BGApp, False)

            ' Runs after every setting is read, so the locked state overrides whatever the user
            ' configured.
            If Not isUnlocked Then
                showTasks = False
                showWeather = False
                allowDeleteAppointment = False
                showIcons = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error 6")
        End Try
    End Sub

#End Region

#Region "Draw widget"

#Region "Draw widget (old)"


    ''' <summary>
    ''' Called repeatedly by the host; Name and Inflate are not read. The first call starts data
    ''' loading or shows the error screen. Every call then works out whether the picture is stale,
    ''' swaps in finished lists, starts a periodic refresh when due, redraws into the WidgetManager
    ''' when needed, and always copies the manager's bitmap to g.
    ''' </summary>
    Public Sub DrawWidget(ByRef g As System.Drawing.Graphics, ByVal Name As System.String, ByVal Position As System.Drawing.Rectangle, ByVal IA As System.Drawing.Imaging.ImageAttributes, ByVal Inflate As Single) 'Not_Used parameters: ByVal Name As System.String, ByVal Inflate As Single
        Try
            'Error state, shows instructions to download latest androkkid library
            If hasError And init Then

                ' Only the first call with hasError set comes here; it draws the background, a
                ' centered title and home page line, wrapped instructions and the library page
                ' line, then clears init and returns.
                widgetMgr.drawBackground(IA, New WMDAndrokkidLib.ClickHandler(AddressOf handleClick), Position)
                Const xStart As Int32 = 10
                Dim yPos As Int32 = 10
                Dim st As String

                st = "WMD-AGENDA"
                ' Centered text: x = (WidthWidget - text width) / 2, so a 100 px line on a 240 px
                ' widget starts at 70. showTextAt returns the y below the text, which chains the
                ' lines downward.
                yPos = widgetMgr.showTextAt(st, fntNoAppointments, (WidthWidget - widgetMgr.getTextWidth(st, fntNoAppointments)) / 2, yPos, widgetMgr.getTextWidth(st, fntNoAppointments), 1, True, "", Nothing)

                st = "http://widgets.example/home"
                yPos = widgetMgr.showTextAt(st, fntNoAppointments, (WidthWidget - widgetMgr.getTextWidth(st, fntNoAppointments)) / 2, yPos, widgetMgr.getTextWidth(st, fntNoAppointments), 1, True, "", Nothing)

                yPos = yPos + 20
                st = "This widget requires the latest version of WMD-Androkkid lib. Please visit the library's page and download the latest version:"
                ' Wraps over up to four lines between x 10 and WidthWidget - 10.
                yPos = widgetMgr.showTextAt(st, fntNoAppointments, xStart, yPos, WidthWidget - 20, 4, False, "", Nothing)

                yPos = yPos + 20
                st = "http://widgets.example/library"

                widgetMgr.showTextAt(st, fntNoAppointments, (WidthWidget - widgetMgr.getTextWidth(st, fntNoAppointments)) / 2, yPos, widgetMgr.getTextWidth(st, fntNoAppointments), 2, False, "", Nothing)

                'Draws on screen
                If Not widgetMgr Is Nothing Then
                    widgetMgr.drawWidget(g, Position)
                End If

                init = False
                Exit Sub
            End If

            ' On the first normal call the data thread starts before the weather source is built,
            ' so the store is read while weather loads.
            If init Then
                init = False

                'Loading the updater thread, first executes the code and initializes all variables
                Dim updateThread As New Thread(AddressOf updateData)
                updateThread.Start()

                'Goraps

                If showWeather AndAlso useZalsaTra = False Then

                    ' GorapsWeather is used only when weather is on and ZalsaTra is not; its
                    ' update call reloads only if the registry's update time changed.
                    weather = New GorapsWeather(DirWidget, log)
                    weatherAvailable = weather.hasWeatherInfo
                    If isLogging Then
                        log.log(DebugLog.LOG_DEBUG, "Goraps update 1, useZalsaTra = " & useZalsaTra)
                    End If
                    weather.update()

                End If

                'add updates
                updateMgr.canUpdate(False, New LogoInfo(DirGfx & "/logo.png", "WMD-AGENDA 3.2", "Initializing...", "http://widgets.example/home", widgetMgr, g, IA, Position))
            End If


            '---------------------------------------------------------------------------------------------------
            'this method executes every second
            '---------------------------------------------------------------------------------------------------

            If previousPanel <> currentPanel Or previousView <> currentView Then
                'panel or view changed update screen
                redrawScreen = True
                ' Storing the new values makes each change trigger a single redraw.
                previousPanel = currentPanel
                previousView = currentView
            End If

            If Not panelMonthCal Is Nothing Then
                If currentPanel = PANEL_MONTH_CALENDAR Then
                    'Check if month has changed, if so redrawscreen
                    If panelMonthCal.getCurrentMonth <> panelMonthCalCurrentMonth Then
                        ' Next or previous month in the panel changes getCurrentMonth's value,
                        ' which forces a redraw.
                        panelMonthCalCurrentMonth = panelMonthCal.getCurrentMonth
                        redrawScreen = True
                    End If
                End If
            End If

            Dim updatingItem As Boolean = False

            ' Both fields start at the default minimum date, so this is true until drawing or a
            ' refresh moves them into the future. Afterwards, with a next start at 14:00, the
            ' first call at or after 14:00 redraws so that appointment gets the active font.
            If Now >= nextAppointmentStartTime Or Now > nextAppointmentEndTime Then
                redrawScreen = True
            End If

            'Goraps update 

            isWeatherUpdated = False

            ' Weather changes only request a redraw here; GorapsWeather data itself is reloaded in
            ' the drawing block further down.
            If showWeather Then

                If useZalsaTra Then

                    'Checking if weather has been updated
                    If DateDiff(DateInterval.Second, LastWeatherUpdateVerification, Now) > 30 Then
                        log.log(DebugLog.LOG_DEBUG, "Verify if wmd-weather updated")
                        LastWeatherUpdateVerification = Now 'Don't update every second :-)

                        ' Needs a configured location and a file named after the city with ".txt"
                        ' in zalsaTraDir; its last-write time, compared as text with
                        ' zalsaTraLastUpdated, tells whether it changed.
                        If zalsaTraLocation <> "" AndAlso System.IO.File.Exists(zalsaTraDir & "/" & wmdCity & ".txt") Then
                            If zalsaTraLastUpdated.ToString <> System.IO.File.GetLastWriteTime(zalsaTraDir & "/" & wmdCity & ".txt").ToString Then
                                zalsaTraLastUpdated = System.IO.File.GetLastWriteTime(zalsaTraDir & "/" & wmdCity & ".txt")

                                ' The reader's getLatest result replaces zalsaTraInfo, which is
                                ' used for the day icons and for the units in the ZalsaTra panel.
                                Dim wUpdater As New WeatherUpdater(0, zalsaTraLocation, zalsaTraUnit, False, "no_update", zalsaTraDir, Nothing, log)
                                zalsaTraInfo = wUpdater.getLatest
                                log.log(DebugLog.LOG_DEBUG, zalsaTraInfo.currentText)
                                wUpdater = Nothing

                                isWeatherUpdated = True
                                redrawScreen = True
                            Else
                                log.log(DebugLog.LOG_DEBUG, "Weather not updated")
                            End If
                        End If
                    End If

                Else
                    ' hasUpdated rereads the update time from the registry and is true when it
                    ' differs from the time of the last reload.
                    If Not (weather Is Nothing) AndAlso weather.hasUpdated Then
                        redrawScreen = True
                        isWeatherUpdated = True
                    End If
                End If

            End If

            Dim updateNow As Boolean = False

            ' The swap happens only once updateData has set appsUpdated and left a list; clearing
            ' newAppList makes it one-time. Tasks are swapped only when shown and present,
            ' otherwise the old tasksList stays.
            If appsUpdated And Not newAppList Is Nothing Then
                'Update if lists have been updated
                redrawScreen = True
                appsUpdated = False
                LastTime = Now
                appList = newAppList
                newAppList = Nothing

                'tasksList stuff goes here
                If showTasks And Not newTasksList Is Nothing Then
                    tasksList = newTasksList
                    newTasksList = Nothing
                End If

            Else
                'Update every x seconds
                updateNow = DateDiff(DateInterval.Second, LastTime, Now) > updateRate
            End If

            ' Without a swap, updateNow becomes true once more than updateRate seconds have passed
            ' since LastTime.
            Try
                ' A periodic or retry refresh: LastTime restarts the timer and the
                ' next-appointment fields go to MaxValue until the next drawing pass recomputes
                ' them. Clearing redrawScreen means this call draws only because updateNow is
                ' true.
                If (updateNow Or restartUpdate) Then
                    refreshData = False
                    restartUpdate = False
                    LastTime = Now

                    Dim updateThread As New Thread(AddressOf updateData)
                    updateThread.Start()

                    'Resets fields that are updated
                    nextAppointmentStartTime = Date.MaxValue
                    nextAppointmentEndTime = Date.MaxValue

                    redrawScreen = False
                End If
            Catch ex As Exception

            End Try

            ' Drawing needs no pass already in progress, no refresh running, a list to show, and a
            ' reason: the timer or redrawScreen.
            If Not widgetIsDrawing And Not isUpdating And Not appList Is Nothing And (updateNow Or redrawScreen) Then
                ' UpdateManager is told drawing has started; both the normal end and the catch
                ' tell it drawing has stopped.
                updateMgr.setUpdating(True)
                widgetIsDrawing = True

                ' liX holds the bottom y returned by the last image or text call and headY the y
                ' where the next row starts; liDay numbers click ids across all days and li counts
                ' the days drawn.
                Dim liX As Int32 = 0
                Dim liY As Int32 = 0
                Dim liDay As Int32 = 0
                Dim lsItemId As String = ""
                Dim li As Int32 = 1
                Dim headY As Int32 = 10
                'Sets the margins taking into consideration high res screens
                rightMargin = GetDimension("width") - 60
                ' Starting values only; the day-list branch recomputes both from the text column.
                lineLength = GetDimension("width") - 5

                'update goraps
                If showWeather AndAlso useZalsaTra = False AndAlso isWeatherUpdated Then

                    ' GorapsWeather is reloaded only after the check above reported a change.
                    If isLogging Then
                        log.log(DebugLog.LOG_DEBUG, "Goraps update 2")
                    End If

                    weather.update()
                    weatherAvailable = weather.hasWeatherInfo
                    isWeatherUpdated = False

                End If

                If redrawScreen And Not appList Is Nothing Then
                    'Updates screen

                    redrawScreen = False
                    ' Clearing click areas first means only what this pass draws can be tapped.
                    widgetMgr.clearClickAreas()

                    ' Only this branch draws the background; the panel branches draw over the last
                    ' picture, and after clearClickAreas only the panel's own areas respond.
                    If Me.currentPanel = PANEL_NONE Then

                        'Set background of bmpApp to BGApp and start drawing there
                        widgetMgr.drawBackground(IA, New WMDAndrokkidLib.ClickHandler(AddressOf handleClick), Position)

                        Dim textX As Integer
                        Dim dateLabelWidth As Integer

                        ' Today's date text in fntDate sets the label column for every day. With a
                        ' 40 px label, textX = 5 + 40 + 5 = 50; type icons then push the text right by
                        ' their width plus 2.
                        dateLabelWidth = widgetMgr.getTextWidth(DateTime.Now.ToString(dateFormat), fntDate)
                        textX = LEFT_MARGIN + dateLabelWidth + 5

                        ' Type icons go where the text would otherwise start; textX moves right by
                        ' the icon width plus 2 to make room.
                        Dim typeIconX As Integer = textX
                        If showAppointmentType Then
                            textX = textX + imgIcoAppointment.Width + 2
                        End If

                        ' Width left for text, from the text column to the right edge.
                        rightMargin = WidthWidget - textX
                        lineLength = WidthWidget - 5


                        ' The first future start and end found in this pass overwrite the stored
                        ' fields; later ones can only lower them.
                        Dim updatingNextStart As Boolean = False
                        Dim updatingNextEnd As Boolean = False

                        ' Agenda header: icons are right-aligned, each placed left of the previous
                        ' one with 5 px more gap. showImageAt returns the image's bottom y, and
                        ' headY keeps the largest so the list starts below the tallest icon.
                        If Me.currentView = VIEW_AGENDA Then
                            'View Agenda

                            If (isLogging) Then
                                log.log(DebugLog.LOG_DEBUG, "Draw Agenda view")
                            End If

                            'Draws calendar and tasks icons
                            If showIcons Then

                                '------------------------------------------------------------
                                'Draw header
                                '------------------------------------------------------------

                                'Calendar
                                headY = widgetMgr.showImageAt(imgCalendar, WidthWidget - imgCalendar.Width - 5, 2, "MONTH_CALENDAR", Nothing)

                                ' Today's day number is centered on the calendar icon: x = icon
                                ' left + (icon width - text width) / 2. On a 240 px widget with a
                                ' 30 px icon the icon starts at 205, so a 10 px number starts at
                                ' 215.
                                Dim headDateWidth As Int32 = widgetMgr.getTextWidth(Now.Day, fntDateToday)
                                Dim headDateHeight As Int32 = widgetMgr.getTextHeight(Now.Day, fntDateToday)
                                widgetMgr.showTextAt(Now.Day, fntDateToday, WidthWidget - imgCalendar.Width - 5 + (imgCalendar.Width - headDateWidth) / 2, 2 + (imgCalendar.Height - headDateHeight) / 2, widgetMgr.getTextWidth(Now.ToString(dateFormat), fntDateToday), 1, True, "", Nothing)

                                'Update
                                liX = widgetMgr.showImageAt(imgUpdate, WidthWidget - imgCalendar.Width - imgUpdate.Width - 10, 2, "UPDATE_AGENDA", New Point(WidthWidget - imgCalendar.Width - imgUpdate.Width - 10, 2))
                                If liX > headY Then headY = liX

                                'New
                                liX = widgetMgr.showImageAt(imgNew, WidthWidget - imgCalendar.Width - imgUpdate.Width - imgNew.Width - 15, 2, "NEW", Nothing)
                                If liX > headY Then headY = liX

                                'Draws Tasks icon
                                If showTasks Then
                                    ' The tasks icon, whose id switches to the tasks view, appears
                                    ' only when tasks are shown.
                                    liX = widgetMgr.showImageAt(imgTasks, WidthWidget - imgCalendar.Width - imgUpdate.Width - imgNew.Width - imgTasks.Width - 20, 2, "FULL_TASKS", Nothing)
                                    If liX > headY Then headY = liX
                                End If

                            End If

                            'Show update time
                            If showUpdateTime Then
                                ' timeFormat & ":ss" no longer equals "hh:mm", so formatTime adds
                                ' no a/p suffix here and 12-hour mode shows, say, "02:05:09". The
                                ' returned y plus 5 becomes a candidate for headY.
                                liX = widgetMgr.showTextAt(formatTime(LastTime, timeFormat & ":ss"), fntUpdateTime, LEFT_MARGIN + 5, 5, 100, 1, True, "", Nothing) + 5
                            End If

                            If liX > headY Then headY = liX

                        ElseIf Me.currentView = VIEW_TASKS Then
                            'View Tasks

                            'Draws backbutton icon
                            liX = widgetMgr.showImageAt(imgBack, LEFT_MARGIN, 2, "BACK", Nothing)

                            'Draws calendar and tasks icons
                            headY = widgetMgr.showImageAt(imgTasks, WidthWidget - imgTasks.Width - 5, 2, "PIM_TASKS", Nothing)
                            ' Tasks header: back button at the left, and at the right the icon
                            ' that opens the tasks program, the refresh icon and the new-task
                            ' icon.
                            If liX > headY Then headY = liX

                            liX = widgetMgr.showImageAt(imgUpdate, WidthWidget - imgTasks.Width - imgUpdate.Width - 10, 2, "UPDATE_TASKS", New Point(WidthWidget - imgTasks.Width - imgUpdate.Width - 10, 2))
                            If liX > headY Then headY = liX

                            headY = widgetMgr.showImageAt(imgNew, WidthWidget - imgTasks.Width - imgUpdate.Width - imgNew.Width - 15, 2, "NEW_TASK", Nothing)
                            If liX > headY Then headY = liX

                        End If

                        Dim rowDeleteWidth As Int32 = 4
                        Dim userMargin As Int32 = 0


                        'draw appointments

                        Dim lineHeight As Int32 = widgetMgr.getTextHeight("X", fntAppointments)
                        Dim lsText As String
                        Dim lsEndTime As String
                        Dim lsItem As String

                        If Not appList Is Nothing Then

                            ' Runs once per day key of the current list; a failure inside one day
                            ' is caught and logged, and the loop moves on to the next day.
                            For Each d As DateTime In appList.getDates

                                Try

                                    ' Reference interval for the overlap check, reset for each day
                                    ' to a date long past so the day's first appointment never
                                    ' gets a warning. Each timed appointment then becomes the
                                    ' reference for the next; with the day sorted by start time,
                                    ' 09:00-10:00 followed by 09:30-11:00 marks the second.
                                    Dim nextAppointmentStart As New DateTime(2000, 1, 1, 0, 0, 0)
                                    Dim nextAppointmentEnd As New DateTime(2000, 1, 1, 0, 0, 0)

                                    ' allApps and allTasks record whether the day drew any item;
                                    ' if neither did, a placeholder line is drawn.
                                    Dim allApps As Boolean = False

                                    If currentView = VIEW_TASKS Then
                                        allApps = False
                                    End If

                                    Dim allTasks As Boolean = False

                                    ' A day is drawn only while headY has not fallen above the
                                    ' previous day's start and one more line of appointment text
                                    ' fits above HeightWidget; otherwise the whole day loop ends.
                                    If headY >= liY Then

                                        liY = headY

                                        If headY + lineHeight < HeightWidget Then

                                            ' The first five days drawn show the abbreviated
                                            ' weekday; the sixth and later show the date in
                                            ' dateFormat, since li starts at 1.
                                            If li <= 5 Then
                                                liX = widgetMgr.showTextAt(d.ToString("ddd"), fntDate, 5, headY, dateLabelWidth, 1, False, "", Nothing)
                                            Else
                                                liX = widgetMgr.showTextAt(d.ToString(dateFormat), fntDate, 5, headY, dateLabelWidth, 1, False, "", Nothing)
                                            End If

                                            li += 1

                                            ' In the tasks view this block is skipped, so each day
                                            ' shows only its tasks.
                                            If currentView = VIEW_AGENDA Then

                                                Dim apps As ArrayList = appList.getAppointments(d)

                                                ' Weather goes under the date label only when the
                                                ' label was drawn (liX > 0) and a source has data:
                                                ' ZalsaTra needs a forecast already read,
                                                ' GorapsWeather needs weatherAvailable.
                                                If liX > 0 And (weatherAvailable Or (useZalsaTra And zalsaTraInfo IsNot Nothing)) Then
                                                    If useZalsaTra Then
                                                        '------------------------------------------------------------
                                                        'Draw weather info from ZalsaTra
                                                        '------------------------------------------------------------

                                                        Dim l_i As Integer = 0
                                                        Dim l_wfc As WeatherForecast = Nothing
                                                        Dim l_date As Date
                                                        ' Stays -1 when no forecast matches the day; the
                                                        ' lookup below then throws, the catch only logs, and
                                                        ' that day shows no weather.
                                                        todayForecastIndex = -1

                                                        log.log(DebugLog.LOG_DEBUG, "Number of forecasts: " & zalsaTraInfo.forecast.Length)

                                                        Try


                                                            'Loops through zone forecasts to identify today's forecast index
                                                            For l_i = 0 To zalsaTraInfo.forecast.Length - 1
                                                                l_wfc = zalsaTraInfo.forecast(l_i)
                                                                If Not l_wfc Is Nothing Then
                                                                    l_date = l_wfc.getDate
                                                                    log.log(DebugLog.LOG_DEBUG, "Forecast date: " & l_date.ToString)

                                                                    ' Matches on day and month only; the year is not
                                                                    ' compared.
                                                                    If l_date.Day = d.Day And l_date.Month = d.Month Then
                                                                        todayForecastIndex = l_i
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            Next


                                                        Catch ex As Exception
                                                            log.log(DebugLog.LOG_DEBUG, "Error looking up today's forecast: " & ex.Message & vbNewLine & ex.StackTrace)
                                                        End Try


                                                        Try
                                                            l_wfc = zalsaTraInfo.forecast(todayForecastIndex)
                                                            If Not l_wfc Is Nothing Then
                                                                Dim imgForecast As Bitmap
                                                                ' Forecast icons are read from the gfx folder inside
                                                                ' zalsaTraDir, named by the forecast's dayIcon.
                                                                imgForecast = New Bitmap(zalsaTraDir & "/gfx/" & l_wfc.dayIcon & ".png")

                                                                'Draw weather
                                                                liX = widgetMgr.showImageAt(imgForecast, 5, liX - 9, 55, "WMD_WEATHER_DETAILS" & d.Day, l_wfc)
                                                                ' The icon was drawn at x 5, 9 px above the date
                                                                ' label's bottom, 55 px wide, and its bottom y came
                                                                ' back in liX. The "high/low" text is centered over
                                                                ' DATE_WIDTH with its bottom on the icon's bottom: y
                                                                ' = liX - text height.
                                                                widgetMgr.showTextAt(l_wfc.dayHigh & "/" & l_wfc.dayLow, fntWeather, 5 + (DATE_WIDTH - widgetMgr.getTextWidth(l_wfc.dayHigh & "/" & l_wfc.dayLow, fntWeather)) / 2, _
                                                                                     liX - widgetMgr.getTextHeight(l_wfc.dayHigh & "/" & l_wfc.dayLow, fntWeather), rightMargin, 1, False, "", Nothing)
                                                                imgForecast.Dispose()
                                                            End If

                                                        Catch ex As Exception
                                                            log.log(DebugLog.LOG_DEBUG, "Error using wmd-weather info.")
                                                        End Try
                                                    Else
                                                        '------------------------------------------------------------
                                                        'Draw weather info from Goraps
                                                        '------------------------------------------------------------

                                                        'draws weather icon
                                                        Dim returnwi As GorapsWeatherItem = weather.getItem(d)


                                                        ' getItem looks up by date only and returns Nothing
                                                        ' for days without a forecast, which are skipped.
                                                        If Not returnwi Is Nothing Then
                                                            Dim imgWeather As Bitmap

                                                            imgWeather = New Bitmap(weather.getIconPath(returnwi.getIcon))

                                                            'draw weather
                                                            liX = widgetMgr.showImageAt(imgWeather, 5, liX - 9, 55, "WEATHER_DETAILS" & d.Day, returnwi)
                                                            ' Same placement as in the ZalsaTra branch, using
                                                            ' the item's temperature text.
                                                            widgetMgr.showTextAt(returnwi.getTemps, fntWeather, 5 + (DATE_WIDTH - widgetMgr.getTextWidth(returnwi.getTemps, fntWeather)) / 2, liX - widgetMgr.getTextHeight(returnwi.getTemps, fntWeather), rightMargin, 1, False, "", Nothing)
                                                            imgWeather.Dispose()
                                                        End If
                                                    End If


                                                End If

                                                If apps.Count <> 0 Then

                                                    ' Each item is drawn in its own Try, so one bad
                                                    ' appointment is logged and skipped without ending
                                                    ' the day.
                                                    For Each a As Appointment In apps
                                                        Try

                                                            ' Right-side icons for this row are placed leftward
                                                            ' from the edge, each adding its width plus 5 to
                                                            ' userMargin, which in turn narrows the text.
                                                            userMargin = LEFT_MARGIN

                                                            ' Ids are "APP_" plus a counter shared by
                                                            ' appointments and tasks across all days, so every
                                                            ' row's id is unique; handleClick treats any other
                                                            ' id starting with "APP" as an appointment to open.
                                                            lsItemId = "APP_" & liDay
                                                            liDay = liDay + 1

                                                            Dim sTime As DateTime = a.Start
                                                            Dim eTime As DateTime = a.End

                                                            ' For a recurring item the times are rebuilt on the
                                                            ' shown day d from the occurrence's clock times, and
                                                            ' the end moves forward by the days the occurrence
                                                            ' spans: 10:00 to 10:00 two days later gives an end
                                                            ' on d + 2 at 10:00. a is replaced by the
                                                            ' occurrence, which is what the delete icon and the
                                                            ' text's click area carry.
                                                            If a.IsRecurring Then
                                                                Dim aOccurence As Appointment = a.RecurrencePattern.GetOccurrence(d)

                                                                Dim l_lDiff As Integer = DateDiff(DateInterval.Day, aOccurence.Start, aOccurence.End)
                                                                sTime = New DateTime(d.Year, d.Month, d.Day, aOccurence.Start.Hour, aOccurence.Start.Minute, aOccurence.Start.Second)
                                                                eTime = New DateTime(d.Year, d.Month, d.Day, aOccurence.End.Hour, aOccurence.End.Minute, aOccurence.End.Second).AddDays(l_lDiff)

                                                                a = aOccurence

                                                            End If



                                                            ' Timed items that have ended are skipped; all-day
                                                            ' items are drawn under every day they are listed.
                                                            If eTime > Now Or a.AllDayEvent Then

                                                                lsText = ""
                                                                lsEndTime = ""

                                                                ' An empty subject is shown as "(no subject)".
                                                                If a.Subject = "" Then
                                                                    lsItem = "(no subject)"
                                                                Else
                                                                    lsItem = a.Subject
                                                                End If

                                                                Dim fntAppService As WidgetFont

                                                                'Appointment duration
                                                                If a.AllDayEvent Then
                                                                    'All day event

                                                                    If DateDiff(DateInterval.Day, sTime, eTime) > 1 Then
                                                                        ' All-day items spanning more than one day show
                                                                        ' their end date in brackets before the subject; one
                                                                        ' from the 1st at 00:00 to the 3rd at 00:00 differs
                                                                        ' by 2 days and gets the prefix.
                                                                        lsEndTime = "[" & eTime.ToString(dateFormat) & "] "
                                                                    End If

                                                                    fntAppService = fntAllDayAppointments
                                                                Else
                                                                    'Appointment has a duration

                                                                    If DateDiff(DateInterval.Day, sTime, eTime) <> 0 AndAlso sTime < Now Then
                                                                        ' An item that spans dates and has already started
                                                                        ' shows its start date in brackets before the time;
                                                                        ' one started yesterday at 08:00 and ending today at
                                                                        ' 18:00 reads "[yesterday's date]08:00".
                                                                        lsText = "[" & sTime.ToString(dateFormat) & "]"
                                                                    End If

                                                                    lsText = lsText & formatTime(sTime, timeFormat)

                                                                    ' With end times on, the text becomes the start,
                                                                    ' "-", an optional bracketed end date when the end
                                                                    ' is more than one day later, and the end time, as
                                                                    ' in "09:00-10:30".
                                                                    If showAppointmentEndTime Then
                                                                        If DateDiff(DateInterval.Day, sTime, eTime) > 1 Then
                                                                            lsEndTime = "[" & eTime.ToString(dateFormat) & "]"
                                                                        End If

                                                                        lsEndTime = "-" & lsEndTime & formatTime(eTime, timeFormat)
                                                                    End If


                                                                    ' Font priority: running now, then recurring, then
                                                                    ' plain.
                                                                    If sTime <= Now And Now <= eTime Then
                                                                        fntAppService = fntActiveAppointments
                                                                    ElseIf a.IsRecurring Then
                                                                        fntAppService = fntRecurringAppointments
                                                                    Else
                                                                        fntAppService = fntAppointments
                                                                    End If

                                                                End If

                                                                'Gets closest next start time
                                                                If Now < sTime Then
                                                                    If Not updatingNextStart Then
                                                                        updatingNextStart = True
                                                                        nextAppointmentStartTime = sTime
                                                                    Else
                                                                        If sTime < nextAppointmentStartTime Then
                                                                            nextAppointmentStartTime = sTime
                                                                        End If
                                                                    End If
                                                                End If

                                                                'Gets closest next end time
                                                                If Now < eTime Then
                                                                    If Not updatingNextEnd Then
                                                                        updatingNextEnd = True
                                                                        nextAppointmentEndTime = eTime
                                                                    Else
                                                                        If eTime < nextAppointmentEndTime Then
                                                                            nextAppointmentEndTime = eTime
                                                                        End If
                                                                    End If
                                                                End If

                                                                ' ": " separates a time from the subject, giving
                                                                ' "09:00-10:30: Meeting"; all-day rows have no time,
                                                                ' so they read "[end date] Subject" or just the
                                                                ' subject.
                                                                If lsText <> "" Then
                                                                    lsItem = ": " & lsItem
                                                                End If

                                                                Dim rowDelete As Int32 = 0


                                                                'Draws delete icon
                                                                If allowDeleteAppointment Then
                                                                    ' The delete icon sits at the right edge with id
                                                                    ' "APP_DELETE" plus the counter and carries the
                                                                    ' appointment; its bottom y in rowDelete keeps the
                                                                    ' next row below it when the icon is taller than the
                                                                    ' text.
                                                                    rowDelete = widgetMgr.showImageAt(imgTaskDelete, WidthWidget - imgTaskDelete.Width - userMargin, headY, "APP_DELETE" & liDay, a)
                                                                    userMargin = userMargin + imgTaskDelete.Width + 5
                                                                End If

                                                                'Show appointment type
                                                                If showAppointmentType Then
                                                                    Dim imgIcon As Bitmap
                                                                    ' Icon by type: recurring all-day, recurring,
                                                                    ' all-day, or plain. A shorter icon is centered on
                                                                    ' the first text line: lineHeight 14 and a 10 px
                                                                    ' icon give an offset of 2.
                                                                    If a.IsRecurring And a.AllDayEvent Then
                                                                        imgIcon = imgIcoAllDayRecurringAppointment
                                                                    ElseIf a.IsRecurring Then
                                                                        imgIcon = imgIcoRecurringAppointment
                                                                    ElseIf a.AllDayEvent Then
                                                                        imgIcon = imgIcoAllDayAppointment
                                                                    Else
                                                                        imgIcon = imgIcoAppointment
                                                                    End If
                                                                    Dim iconY As Int32 = headY
                                                                    If lineHeight > imgIcon.Height Then
                                                                        iconY = headY + (lineHeight - imgIcon.Height) / 2
                                                                    End If
                                                                    ' The icon is drawn only if a full line still fits
                                                                    ' above the widget's bottom.
                                                                    If headY + lineHeight < HeightWidget Then
                                                                        widgetMgr.showImageAt(imgIcon, typeIconX, iconY, "", Nothing)
                                                                    End If
                                                                End If

                                                                'Overlapping appointments get a warning icon
                                                                If Not a.AllDayEvent And sTime >= nextAppointmentStart And sTime < nextAppointmentEnd Then
                                                                    ' Marks a timed appointment that starts inside the
                                                                    ' previous timed appointment of this day; the
                                                                    ' warning takes space from the text like the delete
                                                                    ' icon.
                                                                    widgetMgr.showImageAt(imgWarning, WidthWidget - imgWarning.Width - userMargin, headY, "", Nothing)
                                                                    userMargin = userMargin + imgWarning.Width + 5
                                                                End If

                                                                If Not a.AllDayEvent Then
                                                                    nextAppointmentStart = sTime
                                                                    nextAppointmentEnd = eTime

                                                                End If

                                                                ' Text runs from textX to the right-side icons over
                                                                ' at most maxLinesPerAppointment lines, and its
                                                                ' click area carries the appointment. When
                                                                ' showTextAt returns -1 the appointment loop ends,
                                                                ' and the check after it ends the day loop too.
                                                                headY = widgetMgr.showTextAt(lsText & lsEndTime & lsItem, fntAppService, textX, headY, WidthWidget - textX - userMargin, maxLinesPerAppointment, False, lsItemId, a)
                                                                allApps = True

                                                                If headY = -1 Then
                                                                    Exit For
                                                                ElseIf headY < rowDelete Then
                                                                    headY = rowDelete
                                                                End If
                                                            End If
                                                        Catch
                                                            If isLogging Then
                                                                log.log(DebugLog.LOG_DEBUG, "Error displaying an appointment for " & d.ToString)
                                                            End If
                                                        End Try
                                                    Next

                                                End If

                                            End If

                                            ' Ends the day loop after an appointment row returned
                                            ' -1.
                                            If headY = -1 Then Exit For

                                            'Draws tasks
                                            If (showTasks Or currentView = VIEW_TASKS) And Not tasksList Is Nothing Then

                                                ' Tasks block: drawn in the agenda when showTasks is
                                                ' on and always in the tasks view, provided a task
                                                ' list has been loaded.
                                                Dim rowComplete As Int32 = 0
                                                Dim rowDelete As Int32 = 0

                                                Dim fntTaskService As WidgetFont = fntTasks

                                                ' Today at midnight; due dates before it count as
                                                ' overdue.
                                                Dim CurDateTime As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                                                Dim lsTask As String = ""
                                                Dim lsOverduedateStr As DateTime = Now.AddDays(-1)
                                                lsOverduedateStr = New DateTime(lsOverduedateStr.Year, lsOverduedateStr.Month, lsOverduedateStr.Day, 23, 59, 59)
                                                Dim lsOverduedateEnd As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)

                                                ' Tasks for the same day key; getTasks files overdue
                                                ' and already-started tasks under today.
                                                Dim tasksDay As ArrayList = tasksList.getTasks(d)
                                                If tasksDay.Count > 0 Then

                                                    For Each t As Task In tasksDay

                                                        Try

                                                            ' Same per-row margin and id scheme as appointments,
                                                            ' with a "TASK_" prefix.
                                                            userMargin = LEFT_MARGIN

                                                            lsItemId = "TASK_" & liDay
                                                            liDay = liDay + 1

                                                            lsItem = ""
                                                            Dim bShowTask As Boolean = False

                                                            If t.Subject = "" Then
                                                                lsTask = "(no subject)"
                                                            Else
                                                                lsTask = t.Subject
                                                            End If

                                                            ' Overdue tasks are shown only with the overdue
                                                            ' setting on or in the tasks view, prefixed by the
                                                            ' due date in its default text form and drawn in the
                                                            ' overdue font.
                                                            If (showOverdueTasks Or currentView = VIEW_TASKS) And t.DueDate < CurDateTime Then
                                                                lsItem = t.DueDate & ": " & lsTask
                                                                fntTaskService = fntOverdueTasks
                                                                bShowTask = True
                                                            Else
                                                                ' Remaining cases: a task whose start-to-due range
                                                                ' contains today, or that is due today, is active;
                                                                ' one due later is plain, with a due-date prefix
                                                                ' when due after its start; anything else is hidden.
                                                                ' Today the 3rd, start the 1st, due the 5th gives an
                                                                ' active row reading "due date: Subject". An overdue
                                                                ' task with the setting off matches none of these
                                                                ' and is hidden.
                                                                Dim bIsToday As Boolean = t.DueDate.Date.Equals(Now.Date)
                                                                If (CurDateTime >= t.StartDate And CurDateTime <= t.DueDate) Or (bIsToday = True) Then
                                                                    fntTaskService = fntActiveTasks 'Because it is a task with due date today or an active task (taks with a start date and with the current day in its range)
                                                                    bShowTask = True

                                                                    If t.DueDate > t.StartDate And bIsToday = False Then
                                                                        'Show due date only if the task is not today
                                                                        lsItem = t.DueDate.ToString(dateFormat) & ": "
                                                                    End If
                                                                ElseIf t.DueDate > CurDateTime Then
                                                                    fntTaskService = fntTasks 'because it's an earlier task
                                                                    bShowTask = True
                                                                    'Shows due date
                                                                    If t.DueDate > t.StartDate Then
                                                                        lsItem = t.DueDate.ToString(dateFormat) & ": "
                                                                    End If
                                                                ElseIf bIsToday Then
                                                                    fntTaskService = fntActiveTasks 'Because it is a task with due date today or an active task (taks with a start date and with the current day in its range)
                                                                    bShowTask = True
                                                                End If
                                                                lsItem = lsItem + lsTask
                                                            End If

                                                            If bShowTask Then


                                                                ' Delete and complete icons both report their bottom
                                                                ' into rowDelete, and the complete icon sits left of
                                                                ' the delete icon. getTasks leaves completed tasks
                                                                ' out, so each listed task gets the not-completed
                                                                ' icon.
                                                                If allowDeleteTask Then
                                                                    rowDelete = widgetMgr.showImageAt(imgTaskDelete, WidthWidget - imgTaskDelete.Width - userMargin, headY, "TASK_DELETE" & liDay, t)
                                                                    userMargin = userMargin + imgTaskDelete.Width + 5
                                                                End If

                                                                If allowCompleteTask Then
                                                                    rowDelete = widgetMgr.showImageAt(imgTaskNotComplete, WidthWidget - imgTaskNotComplete.Width - userMargin, headY, "TASK_COMPLETE" & liDay, t)
                                                                    userMargin = userMargin + imgTaskNotComplete.Width + 5
                                                                End If

                                                                'Show appointment type
                                                                If showAppointmentType Then
                                                                    ' Task icon, centered like the appointment icons but
                                                                    ' drawn without the fit check.
                                                                    Dim iconY As Int32 = headY
                                                                    If lineHeight > imgIcoTask.Height Then
                                                                        iconY = headY + (lineHeight - imgIcoTask.Height) / 2
                                                                    End If
                                                                    widgetMgr.showImageAt(imgIcoTask, typeIconX, iconY, "", Nothing)
                                                                End If

                                                                ' Same wrapping and -1 handling as appointments; the
                                                                ' click area carries the task.
                                                                headY = widgetMgr.showTextAt(lsItem, fntTaskService, textX, headY, WidthWidget - textX - userMargin, maxLinesPerAppointment, False, lsItemId, t)

                                                                allTasks = True

                                                                If headY = -1 Then Exit For

                                                                If rowDelete > headY Then
                                                                    headY = rowDelete
                                                                End If
                                                            End If

                                                        Catch
                                                            ' A task that fails to draw is removed from the
                                                            ' cached day list, so later redraws skip it until
                                                            ' the next refresh.
                                                            tasksList.remove(d, t)
                                                        End Try
                                                    Next
                                                End If

                                            End If

                                            If headY = -1 Then Exit For

                                            ' The placeholder text depends on the view.
                                            If Not allApps And Not allTasks Then
                                                If currentView = VIEW_TASKS Then
                                                    headY = widgetMgr.showTextAt("No tasks.", fntNoAppointments, textX, headY, rightMargin, maxLinesPerAppointment, False, "", Nothing)
                                                Else
                                                    headY = widgetMgr.showTextAt("No appointments.", fntNoAppointments, textX, headY, rightMargin, maxLinesPerAppointment, False, "", Nothing)
                                                End If
                                            End If

                                            ' The next row starts no higher than the bottom of the
                                            ' date label or weather icon, so a short day does not
                                            ' overlap the next day's date column.
                                            If headY < liX Then
                                                headY = liX
                                            End If

                                            ' Separator from the text column to lineLength; its
                                            ' returned y starts the next day.
                                            headY = widgetMgr.drawLineAt(Color.Black, 1, textX, headY, lineLength)

                                            ' Reset so the next day's fit check uses its own
                                            ' label.
                                            liX = 0

                                        Else
                                            'break from day loop
                                            Exit For
                                        End If

                                    Else
                                        ' Reached when headY fell above the previous day's start.
                                        Exit For
                                    End If

                                Catch
                                    'Error while displaying a day
                                    If isLogging Then
                                        log.log(DebugLog.LOG_DEBUG, "Error updating widget for day " & d.ToString)
                                    End If

                                End Try
                            Next
                        End If

                    ElseIf Me.currentPanel = PANEL_WEATHER Then
                        'Show weather panel
                        If Me.useZalsaTra Then
                            ' ZalsaTra takes priority; the GorapsWeather panel is drawn only when
                            ' that source has data.
                            panelZalsaTraDetails(DirectCast(showPanelInfo, WeatherForecast), panelsSupported, Me.widgetMgr)
                        ElseIf Me.weatherAvailable Then
                            panelWeatherDetails(DirectCast(showPanelInfo, GorapsWeatherItem), panelsSupported, Me.widgetMgr)
                        End If


                    ElseIf Me.currentPanel = PANEL_DELETE_APPOINTMENT Then
                        'Shows delete appointment panel
                        panelDeleteAppointment(DirectCast(showPanelInfo, Appointment), panelsSupported, Me.widgetMgr)


                    ElseIf Me.currentPanel = PANEL_DELETE_TASK Then
                        'Shows delete task panel
                        panelDeleteTask(DirectCast(showPanelInfo, Task), panelsSupported, widgetMgr)
                    ElseIf Me.currentPanel = PANEL_MONTH_CALENDAR Then
                        'Shows panel month view calendar
                        If panelMonthCal Is Nothing Then
                            ' Built once with the widget size, skin folder, panel fonts and month
                            ' settings; the log is passed only while logging.
                            If isLogging Then
                                panelMonthCal = New PanelMonthCalendar(BGApp.Width, BGApp.Height, DirGfx, fntPanelCalendar, fntPanelGreen, fntPanelRed, fntPanelYellow, Me.monthViewShowDaysWithAppointments, Me.monthViewShowRecurringAppointments, sundayFirstDayOfTheWeek, scale, log)
                            Else
                                panelMonthCal = New PanelMonthCalendar(BGApp.Width, BGApp.Height, DirGfx, fntPanelCalendar, fntPanelGreen, fntPanelRed, fntPanelYellow, Me.monthViewShowDaysWithAppointments, Me.monthViewShowRecurringAppointments, sundayFirstDayOfTheWeek, scale, Nothing)
                            End If

                        End If

                        ' Drawn on every redraw with the current outlook session and the recurring
                        ' appointments from the last getAppointments.
                        panelMonthCal.draw(widgetMgr, outlook, currentRecurringAppointments)

                    End If

                    'Shows the widget's home page when features are locked
                    If Not isUnlocked Then
                        ' While locked, the home page line is centered 2 px above the bottom edge
                        ' on every redraw.
                        Dim st As String = "http://widgets.example/home"
                        widgetMgr.showTextAt(st, fntNoAppointments, (WidthWidget - widgetMgr.getTextWidth(st, fntNoAppointments)) / 2, _
                             (HeightWidget - widgetMgr.getTextHeight(st, fntNoAppointments)) - 2, widgetMgr.getTextWidth(st, fntNoAppointments), 1, True, "", Nothing)
                    End If

                    If isLogging Then
                        log.log(DebugLog.LOG_DEBUG, "Next app start: " & nextAppointmentStartTime.ToString("dd/MM/yyyy HH:mm:ss") & ", next app end: " & nextAppointmentEndTime.ToString("dd/MM/yyyy HH:mm:ss"))
                    End If

                End If

            End If


            'Draws on screen
            If Not widgetMgr Is Nothing Then
                ' Copies the manager's bitmap to g on every call, whether or not anything was
                ' redrawn.
                widgetMgr.drawWidget(g, Position)
            End If

            updateMgr.setUpdating(False)
            Me.widgetIsDrawing = False
        Catch ex As Exception
            ' Resets both drawing flags so the next call can draw again, then reports the error in
            ' an "Error 5" box.
            updateMgr.setUpdating(False)
            widgetIsDrawing = False
            If isLogging Then
                log.log(DebugLog.LOG_ERROR, "Error updating widget: " & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
            End If
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error 5")
        End Try
    End Sub

#End Region

#End Region

#Region "Public Functions"


#Region "Dispose Widget"

    ''' <summary>
    ''' Disposes the loaded bitmaps and sets each field to Nothing; a field that was never loaded is
    ''' skipped by its Nothing check, and any exception is ignored.
    ''' </summary>
    Public Sub DisposeWidget()
        'Disposes objects
        Try

            If Not imgBack Is Nothing Then
                imgBack.Dispose()
                imgBack = Nothing
            End If
            If Not imgButton Is Nothing Then
                imgButton.Dispose()
                imgButton = Nothing
            End If
            If Not imgCalendar Is Nothing Then
                imgCalendar.Dispose()
                imgCalendar = Nothing
            End If
            If Not imgNew Is Nothing Then
                imgNew.Dispose()
                imgNew = Nothing
            End If


            If Not imgPanel Is Nothing Then
                imgPanel.Dispose()
                imgPanel = Nothing
            End If
            If Not imgPanelClose Is Nothing Then
                imgPanelClose.Dispose()
                imgPanelClose = Nothing
            End If

            If Not imgTaskComplete Is Nothing Then
                imgTaskComplete.Dispose()
                imgTaskComplete = Nothing
            End If
            If Not imgTaskDelete Is Nothing Then
                imgTaskDelete.Dispose()
                imgTaskDelete = Nothing
            End If
            If Not imgTaskNotComplete Is Nothing Then
                imgTaskNotComplete.Dispose()
                imgTaskNotComplete = Nothing
            End If
            If Not imgTasks Is Nothing Then
                imgTasks.Dispose()
                imgTasks = Nothing
            End If

        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region "Click on Widget"

    Public Sub ClickOnWidget(ByVal Position As Rectangle, ByVal PointMouse As Point)
        Try

            ' handleClick is the handler given to drawBackground, and the ids it tests are the
            ' ones passed with each showImageAt and showTextAt call.
            widgetMgr.onClick(PointMouse)

        Catch ex As Exception
            If isLogging Then
                log.log(DebugLog.LOG_ERROR, "Error clicking on widget: " & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
            End If
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error 3")
        End Try
    End Sub

#End Region

#Region "Get Dimension Widget"
    ''' <summary>
    ''' Matches "width" or "height" in any case; any other string falls off the end and returns 0,
    ''' as does a Nothing argument after the "Error 2" box.
    ''' </summary>
    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        Try
            Select Case WidthHeight.ToLower
                Case "width"
                    Return WidthWidget

                Case "height"
                    Return HeightWidget
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error 2")
        End Try
    End Function
#End Region

#End Region

#Region "Private Functions"


    'Define updates here
    Sub updateData()

        ' A refresh already running makes later calls return at once. The click handlers and
        ' DrawWidget may each start this method on a new thread, so the check and the set are
        ' made under one lock.
        SyncLock Me
            If isUpdating Then
                Exit Sub
            End If
            isUpdating = True
        End SyncLock

        ' Reads appointments, then tasks if shown, into the new lists; the results reach the
        ' screen only after appsUpdated is set at the end.
        Try

            ' Restarting the timer here keeps DrawWidget from starting another refresh within
            ' updateRate seconds.
            restartUpdate = False
            LastTime = Now
            If isLogging Then
                log.log(DebugLog.LOG_DEBUG, "UpdateData()")
            End If

            ' Clearing the flag and both lists first means DrawWidget cannot swap in a partial or
            ' stale result while this runs.
            appsUpdated = False

            newAppList = Nothing
            newTasksList = Nothing

            Dim logData As String = ""

            ' A fresh session for every refresh, with the old one disposed first; the month panel
            ' reads through the same field.
            If Not outlook Is Nothing Then
                outlook.Dispose()
                outlook = Nothing
            End If
            outlook = New OutlookSession()

            Try
                ' getAppointments returns Nothing instead of throwing on most errors; an exception
                ' that does escape is caught below and requests a retry.
                newAppList = getAppointments(log, logData)
                Try

                    If showTasks Then
                        If Not outlookTasks Is Nothing Then
                            outlookTasks.Dispose()
                            outlookTasks = Nothing
                        End If
                        outlookTasks = New OutlookSession()
                        ' A task failure keeps the appointment list but leaves newTasksList empty,
                        ' which the check below treats as a failure when tasks are shown.
                        newTasksList = getTasks(log, logData)
                    End If

                Catch ex As Exception
                    'task updating failed
                    isUpdating = False
                    restartUpdate = True
                    newTasksList = Nothing
                End Try

            Catch ex As Exception
                isUpdating = False
                restartUpdate = True
                newAppList = Nothing
                If isLogging Then
                    log.log(DebugLog.LOG_ERROR, "getAppointments() error: " & ex.Message)
                End If
            End Try

            ' Cleared before the outcome check, so the retry that restartUpdate requests is not
            ' stopped by the guard at the top.
            isUpdating = False

            ' And binds tighter than Or, so this reads (showTasks And no task list) Or no
            ' appointment list; either case asks for a retry and does not report success.
            If showTasks And newTasksList Is Nothing Or newAppList Is Nothing Then
                restartUpdate = True
                appsUpdated = False
                Return
            End If

            ' Set last, after both lists are assigned, so DrawWidget never sees the flag without
            ' the data.
            appsUpdated = True

        Catch ex As Exception
            If isLogging Then
                log.log(DebugLog.LOG_ERROR, "updateData() error: " & ex.Message)
            End If
            restartUpdate = True
            appsUpdated = False
            newAppList = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Only the 12-hour pattern gets a suffix, "a" from midnight to before noon and "p" otherwise,
    ''' because "hh" alone carries no AM/PM.
    ''' </summary>
    Function formatTime(ByVal t As DateTime, ByVal timeFormat As String) As Object
        ' 14:05 gives "02:05p" and 09:30 gives "09:30a"; "HH:mm" or "hh:mm:ss" is returned
        ' unchanged.
        If timeFormat = "hh:mm" Then
            If t.Hour < 12 Then
                Return t.ToString(timeFormat) + "a"
            Else
                Return t.ToString(timeFormat) + "p"
            End If

        Else
            Return t.ToString(timeFormat)
        End If
    End Function



    ''' <summary>
    ''' Reacts to a tap by id and returns True when it handled it. Tests run top to bottom and the
    ''' first match returns, so longer ids must stay above their prefixes: "APP_DELETE_CONFIRMATION"
    ''' before "APP_DELETE" before "APP", and the same for tasks. Most branches only change
    ''' currentView or currentPanel and leave the drawing to the next DrawWidget call. Any exception
    ''' is logged, the panel is closed and False is returned.
    ''' </summary>
    Function handleClick(ByVal id As String, ByVal info As ClickInfo, ByVal rect As Rectangle) As Boolean

        Try
            ' While locked, every tap only shows the unlock message.
            If Not isUnlocked Then
                MsgBox("Please visit http://widgets.example/unlock for more info on unlocking all features.", 0, "WMD-Agenda")
                Return False
            End If

            'delete appointment confirmation
            If id = "APP_DELETE_CONFIRMATION" Then
                Dim a As Appointment = info.getInfo
                ' The item is taken out of the cached day lists (one that began on an earlier day
                ' is filed under today) before the store delete. The redraw triggered by closing
                ' the panel then no longer draws it, even before the next refresh.
                For Each day As DateTime In Me.appList.getDates
                    Me.appList.getAppointments(day).Remove(a)
                Next
                a.Delete()
                'try to redraw
                Me.currentPanel = PANEL_NONE
                Return True
            End If

            'delete task confirmation
            If id = "TASK_DELETE_CONFIRMATION" Then
                Dim t As Task = info.getInfo
                ' The deleted task is not taken out of tasksList; instead a refresh thread
                ' rebuilds both lists, and closing the panel forces a redraw in the meantime.
                t.Delete()
                'try to redraw
                Me.currentPanel = PANEL_NONE
                Dim updateThread As New Thread(AddressOf updateData)
                updateThread.Start()
                Return True
            End If


            'delete appointment panel
            If id.StartsWith("APP_DELETE") Then
                ' Opens the confirmation panel; its Delete button carries the same appointment
                ' under "APP_DELETE_CONFIRMATION".
                Dim a As Appointment = info.getInfo
                Me.currentPanel = PANEL_DELETE_APPOINTMENT
                Me.showPanelInfo = a
                Me.viewChanged = True
                Return True
            End If


            'Only appointmets
            If id.StartsWith("APP") Then
                ' Any other "APP" id is an appointment row; a missing item is ignored.
                Dim a As Appointment = info.getInfo
                If Not (a Is Nothing) Then
                    a.ShowDialog()
                End If
                Return True
            End If

            'Delete task
            If id.StartsWith("TASK_DELETE") Then
                ' Opens the task confirmation panel.
                Dim t As Task = info.getInfo
                Me.currentPanel = PANEL_DELETE_TASK
                Me.showPanelInfo = t
                Me.viewChanged = True
                Return True
            End If

            'Complete Task
            If id.StartsWith("TASK_COMPLETE") Then
                Dim t As Task = info.getInfo
                ' Toggles completion, draws the matching icon at once over the tapped area and
                ' saves with Update; once complete, getTasks drops the task on the next refresh.
                If t.Complete Then
                    t.Complete = False
                    Me.widgetMgr.showImageAt(Me.imgTaskNotComplete, rect.X, rect.Y, "", Nothing)
                Else
                    t.Complete = True
                    Me.widgetMgr.showImageAt(Me.imgTaskComplete, rect.X, rect.Y, "", Nothing)
                End If
                t.Update()
                Return True
            End If

            'Only tasks
            If id.StartsWith("TASK") Then
                ' Any other "TASK" id opens the task's dialog.
                Dim t As Task = info.getInfo
                t.ShowDialog()
                Return True
            End If

            'New task
            If id.StartsWith("NEW_TASK") Then

                ' Without a configured program, a task starting and due now with subject "Edit" is
                ' added to the store through a short-lived session and its dialog shown; the
                ' session is disposed afterwards.
                If Me.pimTasksExeNewTask <> "" Then
                    System.Diagnostics.Process.Start(Me.pimTasksExeNewTask, Me.pimTasksExeParamNewTask)
                Else
                    Dim outlook As OutlookSession = New OutlookSession()
                    Dim tsk As Task = New Task()
                    tsk.StartDate = Now
                    tsk.DueDate = Now
                    tsk.Subject = "Edit"
                    outlook.Tasks.Items.Add(tsk)
                    tsk.ShowDialog()
                    outlook.Dispose()
                    outlook = Nothing
                End If

                Return True
            End If

            'Update tasks
            If id = "UPDATE_TASKS" Then
                ' The refresh runs on a new thread; updateData returns at once if one is already
                ' running.
                Dim updateThread As New Thread(AddressOf updateData)
                updateThread.Start()
                Return True
            End If

            'Open pim on Tasks
            If id.StartsWith("PIM_TASKS") Then
                ' An empty program falls back to the built-in PIM program opened on tasks.
                If Me.pimTasksExe = "" Then
                    System.Diagnostics.Process.Start("\windows\poutlook.exe", "tasks")
                Else
                    System.Diagnostics.Process.Start(Me.pimTasksExe, Me.pimTasksExeParam)
                End If
                Return True

            End If

            'Switch to tasks view
            If id = "FULL_TASKS" Then
                ' The next DrawWidget call notices the changed view and redraws.
                Me.currentView = VIEW_TASKS
                Return True
            End If

            'Switch back to agenda view
            If id = "BACK" Then
                'Reshow agenda view
                Me.currentPanel = PANEL_NONE
                ' Closes any open panel as well as going back to the agenda.
                Me.currentView = VIEW_AGENDA
                Return True
            End If


            'View Goraps details
            If id.StartsWith("WEATHER_DETAILS") Then

                ' A GorapsWeather forecast row; its item becomes the panel content.
                Dim grItem As GorapsWeatherItem = info.getInfo

                'add Panel

                If isLogging Then
                    log.log(DebugLog.LOG_DEBUG, "Show panel weather details")
                End If

                currentPanel = PANEL_WEATHER
                showPanelInfo = grItem
                Return True
            End If

            'View zalsatra details
            If id.StartsWith("WMD_WEATHER_DETAILS") Then

                ' A ZalsaTra forecast row; the same panel type, with a WeatherForecast as content.
                Dim wfc As WeatherForecast = info.getInfo

                'add Panel

                If isLogging Then
                    log.log(DebugLog.LOG_DEBUG, "Show panel wmd-weather details")
                End If

                currentPanel = PANEL_WEATHER
                showPanelInfo = wfc
                Return True
            End If


            'Day in the month view, open poutlook
            If id.StartsWith("DAY_") Then

                Dim d As Date = info.getInfo

                ' Opens the PIM calendar on that day, passing "-d" and the date as eight digits:
                ' year, month, day.
                System.Diagnostics.Process.Start("\windows\poutlook.exe", "calendar -d" & d.ToString("yyyyMMdd"))

                Return True
            End If

            'Call goraps update
            If id = "WEATHER_UPDATE" Then

                Dim r As System.Diagnostics.Process
                Dim w As GorapsWeatherItem

                w = info.getInfo

                Try

                    ' A wait image is drawn centered and click areas are cleared, so nothing
                    ' responds until the next redraw; a missing image is ignored.
                    Dim imgWait As New Bitmap(DirGfx & "/wait.png")
                    widgetMgr.clearClickAreas()
                    Me.widgetMgr.showImageAt(imgWait, (Me.WidthWidget - imgWait.Width) / 2, (Me.HeightWidget - imgWait.Height) / 2, "", Nothing)
                    imgWait.Dispose()
                Catch ex As Exception
                    'Image could not load
                End Try

                ' Runs the forecast item's update script, then closes the panel.
                r = System.Diagnostics.Process.Start(w.getUpdateScript, "")

                Me.currentPanel = PANEL_NONE

                Return True

            End If

            If id = "UPDATE_AGENDA" Then
                Dim updateThread As New Thread(AddressOf updateData)
                updateThread.Start()
                Return True
            End If

            'New appointment
            If id = "NEW" Then

                ' Same fallback as for new tasks, except the new appointment's dialog opens
                ' without adding it to a session here.
                If Me.pimExeNewAppointment <> "" Then
                    System.Diagnostics.Process.Start(Me.pimExeNewAppointment, Me.pimExeParamNewAppointment)
                Else
                    Dim app As Appointment = New Appointment()
                    app.ShowDialog()
                End If


                Return True
            End If

            If id = "MONTH_CALENDAR" Then
                ' Reopening resets an existing panel to today; the first opening builds the panel
                ' in DrawWidget.
                If Not panelMonthCal Is Nothing Then
                    panelMonthCal.setDate(Now) 'Restarts calendar back to today
                End If
                Me.currentPanel = PANEL_MONTH_CALENDAR
                Return True
            End If
            If id = "CLOSE_PANEL" Then
                Me.currentPanel = PANEL_NONE
                Return True
            End If

            ' The month changes inside the panel; DrawWidget sees the new getCurrentMonth value
            ' and redraws.
            If id = "NEXT_MONTH" Then
                panelMonthCal.nextMonth()
                Return True
            End If

            If id = "PREV_MONTH" Then
                panelMonthCal.previousMonth()
                Return True
            End If

            ' The month title and weekday headers in the month panel have "CALENDAR_" ids and open
            ' the configured calendar program, or the built-in one when none is set.
            If id.StartsWith("CALENDAR_") Then
                If Me.pimExe = "" Then
                    System.Diagnostics.Process.Start("\windows\poutlook.exe", "calendar")
                Else
                    System.Diagnostics.Process.Start(Me.pimExe, Me.pimExeParam)
                End If
                Return True
            End If

            Return False

        Catch ex As Exception
            If Me.isLogging Then
                Me.log.log(DebugLog.LOG_ERROR, "Error in click handler: " & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
            End If

            ' Closing the panel after an error returns to the day list on the next redraw.
            Me.currentPanel = PANEL_NONE
            Return False
        End Try

    End Function

#Region "Delete Appointments and Tasks with Confirmation"
    ''' <summary>
    ''' Draws a confirmation dialog centered on the widget: title, a dark red rule, the subject over
    ''' up to four lines, a close button, and a Delete button whose click area carries the
    ''' appointment under "APP_DELETE_CONFIRMATION". inPanel is not read. If the dialog background
    ''' cannot be loaded, a message is shown and the panel closes.
    ''' </summary>
    Private Sub panelDeleteAppointment(ByVal app As Appointment, ByVal inPanel As Boolean, ByRef wMgr As WidgetManager)

        Try

            If Not (wMgr Is Nothing) Then

                Dim imgPanel As Image = New Bitmap(Me.DirGfx & "/panelBgDialog.png")
                ' Centered origin: a 200 px panel on a 240 px widget starts at (240 - 200) / 2 =
                ' 20.
                Dim x As Double = (Me.BGApp.Width - imgPanel.Width) / 2
                Dim y As Double = (Me.BGApp.Height - imgPanel.Height) / 2

                Me.widgetMgr.showImageAt(DirectCast(imgPanel, Bitmap), x, y, "", Nothing)
                Me.widgetMgr.showImageAt(Me.imgPanelClose, x + imgPanel.Width - imgPanelClose.Width - 5, y + 5, "CLOSE_PANEL", Nothing)

                ' The panel origin is kept here because x and y are reused as a moving cursor
                ' below.
                Dim clickX As Int32 = x
                Dim clickY As Int32 = y
                Dim st As String
                st = "Delete appointment?"

                y = wMgr.showTextAt(st, fntPanelTitle, x + 5, y + 5, imgPanel.Width - 10, 1, False, "", Nothing) + 10
                wMgr.drawLineAt(System.Drawing.Color.DarkRed, 1, x + 2, y, x + imgPanel.Width - 4)

                st = app.Subject
                wMgr.showTextAt(st, fntPanel, x + 5, y, imgPanel.Width - 10, 4, False, "", Nothing)

                ' The button image is loaded on first need and then shared by all panels;
                ' DisposeWidget releases it.
                If Me.imgButton Is Nothing Then
                    'Load button image because first time loading
                    Me.imgButton = New Bitmap(Me.DirGfx & "/button.png")

                End If

                st = "Delete"
                Dim lenDel As Int32 = wMgr.getTextWidth(st, Me.fntPanel)
                Dim heightDel As Int32 = wMgr.getTextHeight(st, Me.fntPanel)
                ' The button is the label plus 10 px each way and sits 5 px inside the panel's
                ' bottom-right corner: a 40x12 label gives a 50x22 button 55 px left of the
                ' panel's right edge and 27 px above its bottom.
                Dim imgWidth As Int32 = lenDel + 10
                Dim imgHeight As Int32 = heightDel + 10
                x = clickX + imgPanel.Width - imgWidth - 5
                y = clickY + imgPanel.Height - imgHeight - 5

                wMgr.showImageAt(Me.imgButton, x, y, imgWidth, imgHeight, "APP_DELETE_CONFIRMATION", app)
                y = wMgr.showTextAt(st, Me.fntPanel, x + 5, y + 5, lenDel, 1, True, "", Nothing)

                imgPanel.Dispose()
                imgPanel = Nothing
            End If
        Catch ex As Exception
            MsgBox("Missing panel background (panelBgDialog.png)")
            Me.currentPanel = PANEL_NONE
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as the appointment dialog, with the task's subject and
    ''' "TASK_DELETE_CONFIRMATION" on the button.
    ''' </summary>
    Private Sub panelDeleteTask(ByVal tsk As Task, ByVal inPanel As Boolean, ByRef wMgr As WidgetManager)

        Try

            If Not (wMgr Is Nothing) Then
                Dim imgPanel As Image = New Bitmap(Me.DirGfx & "/panelBgDialog.png")
                Dim x As Double = (Me.BGApp.Width - imgPanel.Width) / 2
                Dim y As Double = (Me.BGApp.Height - imgPanel.Height) / 2

                Me.widgetMgr.showImageAt(DirectCast(imgPanel, Bitmap), x, y, "", Nothing)
                Me.widgetMgr.showImageAt(Me.imgPanelClose, x + imgPanel.Width - imgPanelClose.Width - 5, y + 5, "CLOSE_PANEL", Nothing)

                Dim clickX As Int32 = x
                Dim clickY As Int32 = y
                Dim st As String
                st = "Delete task?"

                y = wMgr.showTextAt(st, fntPanelTitle, x + 5, y + 5, imgPanel.Width - 10, 1, False, "", Nothing) + 10
                wMgr.drawLineAt(System.Drawing.Color.DarkRed, 1, x + 2, y, x + imgPanel.Width - 4)
                st = tsk.Subject
                wMgr.showTextAt(st, Me.fntPanel, x + 5, y, imgPanel.Width - 10, 4, False, "", Nothing)

                If Me.imgButton Is Nothing Then
                    'Load button image because first time loading
                    Me.imgButton = New Bitmap(Me.DirGfx & "/button.png")

                End If

                st = "Delete"
                Dim lenDel As Int32 = wMgr.getTextWidth(st, Me.fntPanel)
                Dim heightDel As Int32 = wMgr.getTextHeight(st, Me.fntPanel)

                Dim imgWidth As Int32 = lenDel + 10
                Dim imgHeight As Int32 = heightDel + 10
                x = clickX + imgPanel.Width - imgWidth - 5
                y = clickY + imgPanel.Height - imgHeight - 5

                wMgr.showImageAt(Me.imgButton, x, y, imgWidth, imgHeight, "TASK_DELETE_CONFIRMATION", tsk)
                y = wMgr.showTextAt(st, fntPanel, x + 5, y + 5, lenDel, 1, True, "", Nothing)

                imgPanel.Dispose()
                imgPanel = Nothing
            End If
        Catch ex As Exception
            MsgBox("Missing panel background (panelBgDialog.png)")
            Me.currentPanel = PANEL_NONE
        End Try
    End Sub
#End Region

#Region "View goraps details"
    ''' <summary>
    ''' Shows a GorapsWeatherItem. With a manager it draws a centered panel: icon, Max and Min
    ''' beside it, the first two extra entries, winds, description, and an Update button carrying
    ''' the item under "WEATHER_UPDATE". Without one it shows the same facts in a Yes/No box, runs
    ''' the update script on Yes and returns to the agenda view. Errors are only logged.
    ''' </summary>
    Private Sub panelWeatherDetails(ByVal weatherInfo As GorapsWeatherItem, ByVal inPanel As Boolean, ByRef wMgr As WidgetManager)
        Try

            If Not (wMgr Is Nothing) Then

                Dim imgPanel As Image
                Dim x, y As Double
                Dim lenUpdate As Int32
                Dim heightUpdate As Int32
                Dim imgWidth As Int32
                Dim imgHeight As Int32
                Dim st As String
                Dim clickX As Int32
                Dim clickY As Int32


                imgPanel = New Bitmap(Me.DirGfx & "/panelBgDialog.png")

                x = (Me.BGApp.Width - imgPanel.Width) / 2
                y = (Me.BGApp.Height - imgPanel.Height) / 2

                Me.widgetMgr.showImageAt(DirectCast(imgPanel, Bitmap), x, y, "", Nothing)
                Me.widgetMgr.showImageAt(Me.imgPanelClose, x + imgPanel.Width - imgPanelClose.Width - 5, y + 5, "CLOSE_PANEL", Nothing)

                clickX = x
                clickY = y


                ' The icon file comes from the GorapsWeather folder.
                Dim imgWeather As Bitmap = New Bitmap(Me.weather.getIconPath(weatherInfo.getIcon))

                Dim yTemps As Int32 = y


                x = x + 5
                ' The icon's bottom y becomes the cursor for the lines below it.
                y = wMgr.showImageAt(imgWeather, x, y + 5, "", Nothing)

                If Me.imgButton Is Nothing Then
                    'Load button image because it is first time loading
                    Me.imgButton = New Bitmap(Me.DirGfx & "/button.png")

                End If


                ' Temperatures arrive as "high/low": "25/15" gives Max 25 and Min 15. The two
                ' lines are centered beside the icon by starting (icon height - two line heights)
                ' / 2 below its top.
                Dim temps As String() = Split(weatherInfo.getTemps, "/")
                yTemps = yTemps + (imgWeather.Height - 2 * Me.widgetMgr.getTextHeight("XX", Me.fntPanel)) / 2

                st = "Max: " & temps(0)

                yTemps = wMgr.showTextAt(st, Me.fntPanel, x + imgWeather.Width + 5, yTemps, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)

                st = "Min: " & temps(1)
                yTemps = wMgr.showTextAt(st, Me.fntPanel, x + imgWeather.Width + 5, yTemps, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)

                ' Extra info is a comma-separated list whose first two entries, trimmed, get one
                ' line each.
                Dim other As Array = weatherInfo.getOther.Split(","c)
                If other.Length > 0 Then
                    st = Trim(other.GetValue(0))
                    y = wMgr.showTextAt(st, Me.fntPanel, x, y, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)
                    st = Trim(other.GetValue(1))
                    y = wMgr.showTextAt(st, Me.fntPanel, x, y, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)
                End If

                st = "Winds: " & weatherInfo.getWinds
                y = wMgr.showTextAt(st, Me.fntPanel, x, y, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)

                st = weatherInfo.getDescription
                y = wMgr.showTextAt(st, Me.fntPanel, x, y + 5, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)


                If Me.imgButton Is Nothing Then
                    'Load button image because first time loading
                    Me.imgButton = New Bitmap(Me.DirGfx & "/button.png")

                End If

                ' Update button sized and placed like the Delete button in the confirmation
                ' dialogs.
                st = "Update"
                lenUpdate = wMgr.getTextWidth(st, Me.fntPanel)
                heightUpdate = wMgr.getTextHeight(st, Me.fntPanel)

                imgWidth = lenUpdate + 10
                imgHeight = heightUpdate + 10
                x = clickX + imgPanel.Width - imgWidth - 5
                y = clickY + imgPanel.Height - imgHeight - 5

                wMgr.showImageAt(Me.imgButton, x, y, imgWidth, imgHeight, "WEATHER_UPDATE", weatherInfo)
                y = wMgr.showTextAt(st, Me.fntPanel, x + 5, y + 5, lenUpdate, 1, True, "", Nothing)
                imgPanel.Dispose()
                imgWeather.Dispose()

                If Me.isLogging Then
                    Me.log.log(DebugLog.LOG_DEBUG, "Panel weather details displayed")
                End If

            Else

                Dim st As String

                ' Message-box text; here the unit is written as °C.
                st = "Temp (hi/lo): " & weatherInfo.getTemps & " °C" & vbNewLine


                Dim other As Array = weatherInfo.getOther.Split(","c)
                If other.Length > 0 Then
                    st = st & Trim(other.GetValue(0)) & vbNewLine
                    st = st & Trim(other.GetValue(1)) & vbNewLine
                End If

                st = st & "Winds: " & weatherInfo.getWinds & vbNewLine & vbNewLine

                st = st & weatherInfo.getDescription & vbNewLine & vbNewLine


                st = st & "Update weather?"

                Dim msgResponse As MsgBoxResult = MsgBox(st, MsgBoxStyle.YesNo, "Details" & " " & weatherInfo.getDate.ToString(Me.dateFormat))

                If msgResponse = MsgBoxResult.Yes Then
                    Dim p As Process = Process.Start(weatherInfo.getUpdateScript, "")
                End If

                Me.currentView = VIEW_AGENDA
            End If

        Catch ex As Exception
            If Me.isLogging Then
                Me.log.log(DebugLog.LOG_DEBUG, "Weather details error: " & ex.Message)
            End If
        End Try

    End Sub

    'ZalsaTra details
    Private Sub panelZalsaTraDetails(ByVal weatherInfo As WeatherForecast, ByVal inPanel As Boolean, ByRef wMgr As WidgetManager)

        ' Same panel layout for a ZalsaTra WeatherForecast, without an Update button; nothing is
        ' drawn when the forecast is Nothing. Units for temperature, rain and wind come from
        ' zalsaTraInfo. Without a manager the details go to an OK box and the view returns to the
        ' agenda.
        Try

            If Not (weatherInfo Is Nothing) Then

                Dim imgGrid As Bitmap
                Dim imgPanel As Image
                Dim x, y As Double
                Dim st As String
                Dim clickX As Int32
                Dim clickY As Int32

                If Not (wMgr Is Nothing) Then
                    imgPanel = New Bitmap(Me.DirGfx & "/panelBgDialog.png")

                    x = (Me.BGApp.Width - imgPanel.Width) / 2
                    y = (Me.BGApp.Height - imgPanel.Height) / 2

                    Me.widgetMgr.showImageAt(DirectCast(imgPanel, Bitmap), x, y, "", Nothing)
                    Me.widgetMgr.showImageAt(Me.imgPanelClose, x + imgPanel.Width - imgPanelClose.Width - 5, y + 5, "CLOSE_PANEL", Nothing)

                    clickX = x
                    clickY = y

                    'Draws a big icon
                    imgGrid = New Bitmap(Me.zalsaTraDir & "/gfx/" & weatherInfo.dayIcon & ".png")

                    Dim yTemps As Int32 = y


                    x = x + 5
                    y = wMgr.showImageAt(imgGrid, x, y + 5, "", Nothing)

                    If Me.imgButton Is Nothing Then
                        'Load button image because it is first time loading
                        Me.imgButton = New Bitmap(Me.DirGfx & "/button.png")

                    End If


                    '--------------------------------------------------------------------
                    'Temperature
                    '--------------------------------------------------------------------
                    yTemps = yTemps + (imgGrid.Height - 2 * Me.widgetMgr.getTextHeight("XX", Me.fntPanel)) / 2

                    ' Units come from zalsaTraInfo, the last info read in DrawWidget.
                    st = "Temp: " & weatherInfo.dayHigh & "/" & weatherInfo.dayLow & " °" & Me.zalsaTraInfo.unitTemp
                    yTemps = wMgr.showTextAt(st, Me.fntPanel, x + imgGrid.Width + 5, yTemps, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)

                    ' Feels-like high and low follow on the next line in the same unit.
                    st = "(Feel: " & weatherInfo.dayRealFeelHigh & "/" & weatherInfo.dayRealFeelLow & " °" & Me.zalsaTraInfo.unitTemp & ")"
                    yTemps = wMgr.showTextAt(st, Me.fntPanel, x + imgGrid.Width + 5, yTemps, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)

                    '--------------------------------------------------------------------
                    'Rise and set
                    '--------------------------------------------------------------------
                    st = "Sun: rise " & weatherInfo.sunRise & ", set " & weatherInfo.sunSet
                    ' Sunrise and sunset share one line below the icon.
                    y = wMgr.showTextAt(st, Me.fntPanel, x, y, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)


                    '--------------------------------------------------------------------
                    'Rain
                    '--------------------------------------------------------------------
                    st = "Rain: " & weatherInfo.dayPrecipationAmount & " " & Me.zalsaTraInfo.unitRainAmount
                    y = wMgr.showTextAt(st, Me.fntPanel, x, y, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)

                    '--------------------------------------------------------------------
                    'Winds
                    '--------------------------------------------------------------------
                    st = "Winds: " & weatherInfo.dayWindSpeed & " " & Me.zalsaTraInfo.unitSpeed
                    y = wMgr.showTextAt(st, Me.fntPanel, x, y, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)


                    '--------------------------------------------------------------------
                    'Description
                    '--------------------------------------------------------------------
                    st = weatherInfo.dayShortText
                    y = wMgr.showTextAt(st, Me.fntPanel, x, y + 5, wMgr.getTextWidth(st, Me.fntPanel), 1, True, "", Nothing)
                    imgPanel.Dispose()
                    imgGrid.Dispose()

                    If Me.isLogging Then
                        Me.log.log(DebugLog.LOG_DEBUG, "Panel weather details displayed")
                    End If
                Else
                    st = "Temp (hi/lo): " & weatherInfo.dayHigh & "/" & weatherInfo.dayLow & " " & Me.zalsaTraInfo.unitTemp & vbNewLine

                    st = st & "Sun rise: " & weatherInfo.sunRise & vbNewLine
                    st = st & "Sun set: " & weatherInfo.sunSet & vbNewLine

                    st = st & "Winds: " & weatherInfo.dayWindSpeed & " " & Me.zalsaTraInfo.unitSpeed & vbNewLine & vbNewLine

                    st = st & weatherInfo.dayLongText & vbNewLine & vbNewLine

                    Dim msgResponse As MsgBoxResult = MsgBox(st, MsgBoxStyle.OkOnly, "Details" & " " & weatherInfo.getDate.ToString(Me.dateFormat))

                    Me.currentView = VIEW_AGENDA
                End If
            End If

        Catch ex As Exception
            If Me.isLogging Then
                Me.log.log(DebugLog.LOG_DEBUG, "Weather details error: " & ex.Message)
            End If
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Builds a MyAppointments with one list per day for maxDays days from today. Non-recurring
    ''' items that start before endDate and have not ended go under their start day, or under today
    ''' if already started; recurring ones are collected and then expanded with GetOccurrence for
    ''' every listed day. Each day is sorted by time of day, and the recurring list is kept for the
    ''' month panel. A failure returns Nothing, which updateData treats as a failed refresh.
    ''' </summary>
    Private Function getAppointments(ByVal log As DebugLog, ByRef logBuffer As String) As Object

        Try

            Dim curList As New MyAppointments
            Dim lookup As DateTime = Now
            Dim nowdate As DateTime = Now
            ' Items are read up to maxDays + 1 days ahead, but add ignores dates without a list:
            ' with maxDays 7 the lists cover today to today + 6, so an item on today + 7 passes
            ' this bound and is dropped.
            Dim endDate As DateTime = Now.AddDays(maxDays + 1)

            Dim currtime As DateTime = nowdate
            Dim recurringApps As ArrayList = New ArrayList()
            For i As Integer = 1 To maxDays
                curList.initDate(lookup)
                lookup = lookup.AddDays(1)
            Next

            Dim apts As AppointmentCollection
            apts = outlook.Appointments.Items
            apts.Sort("Start", False)

            Dim lastEventNotes As String = ""
            Try
                ' Each item is read inside its own Try, so one failing item is logged and skipped.
                For i As Int32 = 0 To apts.Count - 1

                    Dim a As Appointment = apts(i)
                    Try

                        If a.Start < endDate Then

                            If a.IsRecurring Then
                                'Register recurring appointments to show later
                                recurringApps.Add(a)
                            Else
                                If a.End >= Now Then
                                    If isLogging Then
                                        logBuffer = logBuffer & vbCrLf & Me.logAppointment(log, a)
                                    End If

                                    ' An item that began earlier and is still running is filed
                                    ' under today at its original clock time, which also places it
                                    ' by that time in the sort.
                                    If a.Start < Now Then
                                        'Event that began on an earlier date
                                        curList.add(New Date(Now.Year, Now.Month, Now.Day, a.Start.Hour, a.Start.Minute, a.Start.Second), a)
                                    Else
                                        'Normal processing
                                        curList.add(a.Start, a)
                                    End If

                                End If
                            End If
                        End If


                    Catch ex As Exception
                        If isLogging Then
                            logBuffer = logBuffer & vbCrLf & log.log(DebugLog.LOG_ERROR, "Error getting appointment in loop" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, False)
                        End If
                    End Try
                Next
            Catch ex As Exception
                If isLogging Then
                    logBuffer = logBuffer & vbCrLf & log.log(DebugLog.LOG_ERROR, "Error (1) getting appointments" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, False)
                End If
                Return Nothing
            End Try

            'Set recurring app instances
            Try

                ' GetOccurrence gives Nothing on days without an occurrence, and those days are
                ' skipped.
                For Each a As Appointment In recurringApps
                    For Each d As DateTime In curList.getDates
                        Dim app As Appointment
                        app = a.RecurrencePattern.GetOccurrence(d)

                        If Not (app Is Nothing) Then

                            If isLogging Then
                                logBuffer = logBuffer & vbCrLf & Me.logAppointment(log, app)
                            End If

                            ' All-day occurrences are always kept. A timed one is kept only if the
                            ' series' end clock time on day d has not passed: a daily 08:00-09:00
                            ' series read at 10:00 skips today and keeps tomorrow.
                            If app.AllDayEvent Then
                                curList.add(d, app)
                            ElseIf New DateTime(d.Year, d.Month, d.Day, a.End.Hour, a.End.Minute, a.End.Second) >= Now Then
                                curList.add(d, app)
                            End If
                        End If

                    Next
                Next
            Catch ex As Exception
                If isLogging Then
                    logBuffer = logBuffer & vbCrLf & log.log(DebugLog.LOG_ERROR, "Error (2) getting appointments" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, False)
                End If
                Return Nothing
            End Try


            ' Shared with the month panel, which draws its days from this list.
            Me.currentRecurringAppointments = recurringApps
            curList.sort()

            Return curList
        Catch ex As Exception
            If isLogging Then
                logBuffer = logBuffer & vbCrLf & log.log(DebugLog.LOG_ERROR, "Error getting appointments" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, False)
            End If

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the text log.log hands back when logging is on, and "" otherwise; callers append it
    ''' to their log buffer.
    ''' </summary>
    Public Function logAppointment(ByVal log As DebugLog, ByVal app As Appointment) As String
        Try
            If log.isLogging Then
                Return log.log(DebugLog.LOG_DEBUG, "Appointment: " & vbCrLf & _
                               vbTab & "Subject: " & app.Subject & vbCrLf & _
                               vbTab & "Recurring: " & app.IsRecurring & vbCrLf & _
                               vbTab & "StartDate: " & app.Start.ToString("dd/MM/yy HH:mm") & vbCrLf & _
                               vbTab & "EndDate: " & app.End.ToString("dd/MM/yy HH:mm") & vbCrLf & _
                               vbTab & "AllDayEvent: " & app.AllDayEvent, False)

            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Builds a MyTasks with the same day lists as getAppointments. Completed tasks are skipped;
    ''' the rest are placed by their start date, falling back to the due date and then to now when a
    ''' date equals withoutDueDate. Overdue and already-started tasks go under today. A failure
    ''' outside the per-task Try disposes the tasks session and returns Nothing.
    ''' </summary>
    Private Function getTasks(ByVal log As DebugLog, ByRef logBuffer As String) As Object
        Dim val As Object = Nothing

        Try

            Dim curList As New MyTasks

            Dim maxDate As DateTime = Now.AddDays(maxDays + 1)
            Dim withoutDueDate As New DateTime(4501, 1, 1, 0, 0, 0)
            Dim lookup As DateTime = Now

            Dim nowDate As DateTime = Now
            Dim currtime As DateTime = nowDate
            For i As Integer = 1 To maxDays
                curList.initDate(lookup)
                lookup = lookup.AddDays(1)
            Next

            Dim rightLimit As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
            Dim leftLimit As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)

            Dim apts As TaskCollection
            apts = outlookTasks.Tasks.Items
            apts.Sort("DueDate", False)

            For i As Int32 = 0 To apts.Count - 1

                Try
                    Dim t As Task = apts(i)
                    Dim dtStart As DateTime = t.StartDate
                    ' A task with no start date is placed by its due date, and one with neither
                    ' lands on today.
                    If t.StartDate.Equals(withoutDueDate) Then
                        dtStart = t.DueDate
                    End If
                    If dtStart.Equals(withoutDueDate) Then
                        dtStart = Now
                    End If

                    ' Tasks starting more than maxDays + 1 days ahead are left out, as are
                    ' completed ones.
                    If dtStart < maxDate AndAlso Not t.Complete Then

                        ' Due before today's midnight: filed under today, and DrawWidget decides
                        ' whether to show it as overdue.
                        If t.DueDate < leftLimit Then
                            If isLogging Then
                                logBuffer = logBuffer & vbCrLf & Me.logTask(log, t)
                            End If
                            curList.add(Now, t)

                        Else
                            If isLogging Then
                                logBuffer = logBuffer & vbCrLf & log.log(DebugLog.LOG_DEBUG, "Overdue: False", False)
                            End If
                            ' Already started: today, at the start's clock time; otherwise the
                            ' start day.
                            If dtStart < Now Then

                                'Event that began on an earlier date
                                If isLogging Then
                                    logBuffer = logBuffer & vbCrLf & Me.logTask(log, t)
                                End If
                                curList.add(New Date(Now.Year, Now.Month, Now.Day, dtStart.Hour, dtStart.Minute, dtStart.Second), t)
                            Else
                                'Normal processing
                                If isLogging Then
                                    logBuffer = logBuffer & vbCrLf & Me.logTask(log, t)
                                End If
                                curList.add(dtStart, t)
                            End If

                        End If
                    End If

                Catch ex As Exception
                    If isLogging Then
                        logBuffer = logBuffer & vbCrLf & (log.log(DebugLog.LOG_ERROR, "Exception getting tasks: " & ex.Message, False))
                    End If
                End Try

            Next
            apts = Nothing

            val = curList

        Catch ex As Exception
            If isLogging Then
                logBuffer = logBuffer & vbCrLf & log.log(DebugLog.LOG_ERROR, "Error getting tasks: " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, False)
            End If

            outlookTasks.Dispose()
            outlookTasks = Nothing
        End Try

        Return val

    End Function

    Private Function logTask(ByVal log As DebugLog, ByVal t As Task) As Object
        Try
            If log.isLogging Then
                Return log.log(DebugLog.LOG_DEBUG, "Tasks: " & vbCrLf & _
                               vbTab & "Subject: " & t.Subject & vbCrLf & _
                               vbTab & "Recurring: " & t.IsRecurring & vbCrLf & _
                               vbTab & "StartDate: " & t.StartDate.ToLongDateString & vbCrLf & _
                               vbTab & "DueDate: " & t.DueDate.ToLongDateString & vbCrLf, False)

            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function

#End Region

#Region "Private class"

    'Panel Month Calendar class
    Partial Private Class PanelMonthCalendar

        Private wMgr As WidgetManager

        ''' <summary>
        ''' Any date within the month being shown; draw uses its month, year and weekday.
        ''' </summary>
        Private currentMonth As DateTime
        Private imgBg As Bitmap
        Private imgLeft As Bitmap
        Private imgRight As Bitmap
        Private imgClose As Bitmap
        Private widgetWidth As Integer
        Private widgetHeight As Integer
        Private log As DebugLog
        Private fntPanel As WidgetFont
        Private fntPanelDayOfMonth As WidgetFont
        Private fntPanelCurrentDay As WidgetFont
        Private fntPanelDayWithAppointment As WidgetFont
        Private showDaysWithAppointments As Boolean
        Private showRecurringAppointments As Boolean
        Private sundayFirstDayOfWeek As Boolean
        ''' <summary>
        ''' Seven header labels, drawn left to right in the weekday row.
        ''' </summary>
        Private WEEKDAYS() As String
        Private scale As Integer
        Private isLogging As Boolean


        ''' <summary>
        ''' AddMonths keeps the day where it can and otherwise uses the month's last day: the 31st
        ''' moved into a 30-day month becomes the 30th.
        ''' </summary>
        Public Sub nextMonth()
            Me.currentMonth = Me.currentMonth.AddMonths(1)
            If Me.isLogging Then
                Me.log.log(DebugLog.LOG_DEBUG, "NextMonth: " & Me.currentMonth.ToString)
            End If
        End Sub

        Public Sub previousMonth()
            Me.currentMonth = Me.currentMonth.AddMonths(-1)
            If Me.isLogging Then
                Me.log.log(DebugLog.LOG_DEBUG, "PrevMonth: " & Me.currentMonth.ToString)
            End If
        End Sub

        ''' <summary>
        ''' DrawWidget only compares successive results of this call to notice navigation.
        ''' </summary>
        Public Function getCurrentMonth() As Integer
            Return Me.currentMonth.Month + 1
        End Function

        ''' <summary>
        ''' Draws the month panel centered on the widget: a header with the previous arrow, month
        ''' name (plus the year when it is not the current one), next arrow and close button; a
        ''' weekday row; then the day numbers in a seven-column grid. Today uses one font, days with
        ''' appointments another, the rest fntPanel, and each day's click area carries its date.
        ''' Errors are logged and leave the panel partly drawn.
        ''' </summary>
        Public Sub draw(ByRef wMgr As WidgetManager, ByRef outlook As OutlookSession, ByRef currentRecurringAppointments As ArrayList)

            Dim x, y, lineHeight, lineWidth As Integer
            Dim w As Integer
            Dim curDayOfWeek As System.DayOfWeek
            Dim dayCount As Integer


            Try

                If Not wMgr Is Nothing Then


                    If Me.isLogging Then
                        log.log(DebugLog.LOG_DEBUG, "Panel Month Calendar")
                    End If

                    'Draws background
                    Dim widgetX As Double = (Me.widgetWidth - Me.imgBg.Width) / 2
                    Dim widgetY As Double = (Me.widgetHeight - Me.imgBg.Height) / 2
                    wMgr.showImageAt(Me.imgBg, widgetX, widgetY, "", Nothing)


                    Dim st As String
                    Dim clickX As Int32 = widgetX
                    Dim clickY As Int32 = widgetY
                    ' Gap used between columns, around the header and inside the panel's edge.
                    Dim padding As Integer = 10

                    Dim month As Integer = Me.currentMonth.Month
                    Dim day As Integer = Me.currentMonth.Day

                    curDayOfWeek = Me.currentMonth.DayOfWeek

                    lineWidth = wMgr.getTextWidth("MON", fntPanel)
                    lineHeight = wMgr.getTextHeight("44", fntPanel)

                    Dim verifyDay As DateTime = New DateTime(Now.Year, Now.Month, 1)
                    ' Starts as the weekday number of currentMonth's date, Sunday being 0, which
                    ' is its column in a Sunday-first grid.
                    dayCount = curDayOfWeek
                    x = widgetX + padding
                    y = widgetY + padding
                    Dim m As Int32 = 0


                    st = UCase(Me.currentMonth.ToString("MMMM"))
                    If Me.currentMonth.Year <> Now.Year Then
                        st = st & " " & Me.currentMonth.Year
                    End If

                    Dim widthMon As Integer = wMgr.getTextWidth(st, Me.fntPanel)
                    Dim heightMon As Integer = wMgr.getTextHeight(st, Me.fntPanel)


                    wMgr.showImageAt(imgLeft, x, y, "PREV_MONTH", Nothing)

                    Dim yTemp As Int32
                    ' The month title's click area has a "CALENDAR_" id, which opens the calendar
                    ' program.
                    yTemp = wMgr.showTextAt(st, Me.fntPanel, x + Me.imgLeft.Width + padding, y + (Me.imgLeft.Height - heightMon) / 2, widthMon, 1, True, "CALENDAR_" & st, Nothing)

                    w = wMgr.showImageAt(imgRight, x + Me.imgLeft.Width + (2 * padding) + widthMon, y, "NEXT_MONTH", Nothing)
                    If w > yTemp Then yTemp = w

                    w = wMgr.showImageAt(imgClose, widgetX + Me.imgBg.Width - padding - Me.imgClose.Width, y, "CLOSE_PANEL", Nothing)
                    If w > yTemp Then yTemp = w
                    ' The weekday row starts one padding below the close button.
                    y = w + padding


                    Dim widthDay As Int32 = wMgr.getTextWidth("Mon", fntPanel)
                    ' Columns are widthDay + padding apart, widthDay being the width of "Mon" in
                    ' the panel font.
                    For j As Int32 = 0 To 6
                        wMgr.showTextAt(WEEKDAYS(j), fntPanelCurrentDay, x, y, widthDay, 1, False, "CALENDAR_" & j, Nothing)
                        x = x + (widthDay + padding)
                    Next


                    'Draws next days
                    Dim appWithinMonth As New ArrayList()
                    Try
                        ' Marked days come from getMonthAppointments only when enabled; on failure
                        ' the list stays empty and no day is marked.
                        If Me.showDaysWithAppointments Then
                            Dim logText As String = ""
                            appWithinMonth = Me.getMonthAppointments(outlook, Me.currentMonth.Month, Me.currentMonth.Year, log, logText)
                        End If
                    Catch ex As Exception

                    End Try

                    ' Monday-first grids shift every weekday one column left and move Sunday to
                    ' the last column: Wednesday, 3, becomes 2 and Sunday, 0, becomes 6.
                    If Me.sundayFirstDayOfWeek = False Then
                        If dayCount = 0 Then
                            dayCount = 6
                        Else
                            If Me.isLogging Then
                                log.log(DebugLog.LOG_DEBUG, "Month = " & st & ", DayCount = " & dayCount)
                            End If
                            dayCount = dayCount - 1
                        End If
                    End If

                    ' First cell x = panel left + padding + column × (widthDay + padding): with
                    ' widthDay 20 and column 2 that is 10 + 60 = 70 px in.
                    x = widgetX + padding + (padding + widthDay) * dayCount
                    y = y + (lineHeight + padding)
                    lineWidth = wMgr.getTextWidth("99", fntPanel)
                    For i As Int32 = 1 To System.DateTime.DaysInMonth(Me.currentMonth.Year, Me.currentMonth.Month)
                        ' Today's font wins over the appointment font.
                        If i = Now.Day And Me.currentMonth.Month = Now.Month And Me.currentMonth.Year = Now.Year Then
                            wMgr.showTextAt(i, Me.fntPanelDayOfMonth, x, y, widthDay, 1, False, "DAY_" & i, New DateTime(Me.currentMonth.Year, Me.currentMonth.Month, i))
                        ElseIf appWithinMonth.Contains(i) Then
                            wMgr.showTextAt(i, Me.fntPanelDayWithAppointment, x, y, widthDay, 1, False, "DAY_" & i, New DateTime(Me.currentMonth.Year, Me.currentMonth.Month, i))
                        Else
                            wMgr.showTextAt(i, Me.fntPanel, x, y, widthDay, 1, False, "DAY_" & i, New DateTime(Me.currentMonth.Year, Me.currentMonth.Month, i))
                        End If

                        x = x + (widthDay + padding)
                        dayCount = dayCount + 1
                        ' After the seventh column the cursor returns to the left edge and moves
                        ' one row down by lineHeight + 10.
                        If dayCount >= 7 Then
                            y = y + (lineHeight + 10)
                            x = widgetX + padding
                            dayCount = 0

                        End If

                        m = m + 1
                    Next

                End If

            Catch ex As Exception
                If Me.isLogging Then
                    log.log(DebugLog.LOG_ERROR, "Exception drawing full month view: " & ex.Message & vbNewLine & ex.StackTrace)
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Returns the days within the specified month that have appointments to display them in a different color in the month view
        ''' </summary>
        Private Function getMonthAppointments(ByRef outlook As OutlookSession, ByVal m As Integer, ByVal y As Integer, ByVal log As DebugLog, ByRef logBuffer As String) As ArrayList
            ' Stays Nothing only when the outer Try fails; inner failures leave a partial day
            ' list.
            Dim val As ArrayList = Nothing

            Try

                Dim opDays As New ArrayList()
                ' Month bounds run from the first day's midnight to the end of the last day.
                Dim minDate As New DateTime(y, m, 1)
                Dim daysInMonth As Integer = System.DateTime.DaysInMonth(y, m)
                Dim maxDate As DateTime = New DateTime(y, m, System.DateTime.DaysInMonth(y, m), 23, 59, 59)
                Dim recurringApps As ArrayList = New ArrayList()
                Dim apts As AppointmentCollection
                apts = outlook.Appointments.Items
                apts.Sort("Start", False)

                Try
                    For i As Int32 = 0 To apts.Count - 1
                        Dim a As Appointment = apts(i)
                        ' Recurring items are set aside and expanded per day below, only when that
                        ' setting is on.
                        If a.IsRecurring Then
                            'Register recurring appointments to show later
                            recurringApps.Add(a)
                        Else
                            Dim stime As DateTime = a.Start
                            Dim etime As DateTime = a.End
                            ' An all-day item's end is pulled back one minute so an end at
                            ' midnight marks only the days before it: 00:00 on the 5th becomes
                            ' 23:59 on the 4th.
                            If a.AllDayEvent Then
                                etime = etime.AddMinutes(-1)
                            End If

                            ' Kept if its start or end is on or after the month's first moment,
                            ' and its start or end is on or before its last.
                            If (stime >= minDate Or etime >= minDate) And (stime <= maxDate Or etime <= maxDate) Then
                                'Event belongs to this month
                                Dim minDay As Integer
                                Dim maxDay As Integer
                                'We only need to figure out the days this event occurs, everything else is not important
                                If stime.Day <> etime.Day Then
                                    ' Multi-day items mark every day of their range inside this
                                    ' month: one from the 28th of the previous month to the 3rd
                                    ' marks days 1 to 3. Days already listed are not added twice.
                                    If stime.Month <> m Then
                                        'The event started in a previous month
                                        minDay = 1
                                    Else
                                        minDay = stime.Day
                                    End If
                                    If etime.Month <> m Then
                                        'The event continues after this month
                                        maxDay = daysInMonth
                                    Else
                                        maxDay = etime.Day
                                    End If
                                    For c As Integer = minDay To maxDay
                                        If Not opDays.Contains(c) Then
                                            opDays.Add(c)
                                        End If
                                    Next
                                Else
                                    'The event occurs within a day
                                    If Not opDays.Contains(stime.Day) Then
                                        opDays.Add(stime.Day)
                                    End If
                                End If

                            End If ' Event belongs to this month

                        End If ' For normal events (not recurring)
                    Next
                Catch ex As Exception
                    If isLogging Then
                        logBuffer = logBuffer & vbCrLf & log.log(DebugLog.LOG_ERROR, "Error (1) getting appointments" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, False)
                    End If
                End Try

                'Gets history of recurring events
                If Me.showRecurringAppointments Then
                    Try

                        For Each a As Appointment In recurringApps
                            For day As Integer = 1 To daysInMonth
                                ' Each recurring series is asked for an occurrence on every day of
                                ' the month; days already marked are skipped before the range is
                                ' worked out.
                                Dim app As Appointment = a.RecurrencePattern.GetOccurrence(New DateTime(y, m, day))

                                'Event belongs to this month
                                If Not (app Is Nothing) And Not opDays.Contains(day) Then
                                    Dim minDay As Integer
                                    Dim maxDay As Integer
                                    Dim stime As DateTime = app.Start
                                    Dim etime As DateTime = app.End

                                    'We only need to figure out the days this event occurs, everything else is not important
                                    If stime.Day <> etime.Day Then
                                        If stime.Month <> m Then
                                            'The event started in a previous month
                                            minDay = 1
                                        Else
                                            minDay = stime.Day
                                        End If
                                        If etime.Month <> m Then
                                            'The event continues after this month
                                            maxDay = daysInMonth
                                        Else
                                            maxDay = etime.Day
                                        End If
                                        For c As Integer = minDay To maxDay
                                            If Not opDays.Contains(c) Then
                                                opDays.Add(c)
                                            End If
                                        Next
                                    Else
                                        'The event occurs within a day
                                        If Not opDays.Contains(stime.Day) Then
                                            opDays.Add(stime.Day)
                                        End If
                                    End If

                                End If
                            Next
                        Next
                    Catch ex As Exception
                        If isLogging Then
                            logBuffer = logBuffer & vbCrLf & log.log(DebugLog.LOG_ERROR, "Error (2) getting appointments" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, False)
                        End If
                    End Try
                End If

                ' Day numbers of the month, which draw tests with Contains.
                val = opDays
                recurringApps = Nothing

            Catch ex As Exception
                If Me.isLogging Then
                    logBuffer = logBuffer & vbCrLf & log.log(DebugLog.LOG_ERROR, "Error getting appointments" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, False)
                End If

                ' The session was passed ByRef from draw, which received the Widget's outlook
                ' field ByRef, so disposing it here also leaves that field Nothing until
                ' updateData creates a new one.
                outlook.Dispose()
                outlook = Nothing
            End Try

            Return val
        End Function


    End Class

    ''' <summary>
    ''' Appointments grouped by day. Only days registered with initDate accept items, and every key
    ''' is built from the date part alone, so any time of day on the same date reaches the same
    ''' list.
    ''' </summary>
    Public Class MyAppointments

        Dim _appDate As DateTime
        Dim appList As ArrayList
        Dim _dict As Dictionary(Of String, ArrayList)

        Public Sub New()
            _dict = New Dictionary(Of String, ArrayList)
        End Sub

        ''' <summary>
        ''' Registering a day twice has no effect.
        ''' </summary>
        Public Sub initDate(ByVal d As DateTime)
            'Inits date with no appointments
            Dim k As String = d.ToString("ddd")
            Dim valDate As New DateTime(d.Year, d.Month, d.Day)

            If Not _dict.ContainsKey(valDate) Then
                _dict.Add(valDate, New ArrayList)
            End If
        End Sub

        Public Sub add(ByVal d As DateTime, ByVal app As Appointment)
            Dim lstApp As ArrayList
            Dim valDate As New DateTime(d.Year, d.Month, d.Day)

            ' Items for unregistered days are silently dropped; getAppointments relies on this to
            ' cut off days past maxDays.
            If Not _dict.ContainsKey(valDate) Then Return
            lstApp = _dict.Item(valDate)

            lstApp.Add(app)
        End Sub

        Public Function contains(ByVal d As DateTime)
            Dim valDate As New DateTime(d.Year, d.Month, d.Day)
            contains = _dict.ContainsKey(valDate)
        End Function

        Public Function getDates() As Dictionary(Of String, ArrayList).KeyCollection

            Return _dict.Keys
        End Function

        ''' <summary>
        ''' Returns the live list, not a copy, or Nothing for an unregistered day; handleClick
        ''' removes deleted appointments from it directly.
        ''' </summary>
        Public Function getAppointments(ByVal d As DateTime)
            Dim valDate As New DateTime(d.Year, d.Month, d.Day)

            If _dict.ContainsKey(valDate) Then
                Return _dict.Item(valDate)
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Returns the internal dictionary itself.
        ''' </summary>
        Public Function getItems() As Dictionary(Of String, ArrayList)
            Dim val As Dictionary(Of String, ArrayList) = _dict

            Return val
        End Function

        ''' <summary>
        ''' Sorts each day's list in place with AppointmentSort.
        ''' </summary>
        Public Sub sort()
            For Each d As DateTime In _dict.Keys
                _dict.Item(d).Sort(New AppointmentSort())
            Next
        End Sub

    End Class

    Public Class AppointmentSort
        Implements System.Collections.IComparer

        ''' <summary>
        ''' Orders appointments by start hour and minute only; date and seconds are ignored, so
        ''' 09:30:10 and 09:30:50 compare equal while 09:30 against 10:05 gives -1. If either object
        ''' is not an Appointment or reading it fails, 0 is returned.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Try
                Dim ap1 As Appointment = DirectCast(x, Appointment)
                Dim ap2 As Appointment = DirectCast(y, Appointment)
                Dim isEarlier As Boolean

                isEarlier = ap1.Start.Hour < ap2.Start.Hour
                If Not isEarlier And ap1.Start.Hour = ap2.Start.Hour Then
                    isEarlier = ap1.Start.Minute < ap2.Start.Minute
                End If

                If isEarlier Then Return -1
                If ap1.Start.Hour = ap2.Start.Hour And ap1.Start.Minute = ap2.Start.Minute Then Return 0
                Return 1
            Catch ex As Exception
                Return 0
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Tasks grouped by day under the same rules as MyAppointments: only days registered through
    ''' initDate accept items, and keys use the date part.
    ''' </summary>
    Private Class MyTasks

        Dim _taskDate As DateTime
        Dim _dict As Dictionary(Of String, ArrayList)

        Public Sub New()
            _dict = New Dictionary(Of String, ArrayList)
        End Sub

        Public Sub initDate(ByVal d As DateTime)
            'Inits date with no appointments
            Dim k As String = d.ToString("ddd")
            Dim valDate As New DateTime(d.Year, d.Month, d.Day)

            If Not _dict.ContainsKey(valDate) Then
                _dict.Add(valDate, New ArrayList)
            End If
        End Sub

        Public Sub add(ByVal d As DateTime, ByVal tsk As Task)
            Dim valDate As New DateTime(d.Year, d.Month, d.Day)

            If Not _dict.ContainsKey(valDate) Then Return
            Dim lstTask As ArrayList = _dict.Item(valDate)

            lstTask.Add(tsk)
        End Sub

        Public Function contains(ByVal d As DateTime) As Boolean
            Dim valDate As New DateTime(d.Year, d.Month, d.Day)

            contains = _dict.ContainsKey(valDate)
        End Function

        ''' <summary>
        ''' Removes one task from a registered day's list; other days are untouched.
        ''' </summary>
        Public Sub remove(ByVal d As DateTime, ByVal t As Task)
            If Me.contains(d) = True Then
                Dim lst As ArrayList = Me.getTasks(d)
                lst.Remove(t)
            End If
        End Sub

        Public Function getDates() As Dictionary(Of String, ArrayList).KeyCollection
            Return _dict.Keys
        End Function

        ''' <summary>
        ''' Live list for the day, or Nothing when the day is not registered.
        ''' </summary>
        Public Function getTasks(ByVal d As DateTime) As ArrayList
            Dim valDate As New DateTime(d.Year, d.Month, d.Day)
            If _dict.ContainsKey(valDate) Then
                Return _dict.Item(valDate)
            End If

            Return Nothing
        End Function

        Public Function getItems() As Dictionary(Of String, ArrayList)
            Dim val As Dictionary(Of String, ArrayList) = _dict

            Return val
        End Function

    End Class

    ''' <summary>
    ''' Reads a forecast from the GorapsWeather registry key under LocalMachine: Page1 gives the
    ''' update time and city, Page2 current conditions, and Page3 to Page7 one forecast day each.
    ''' Icons and the update script live in a "GORAPSWeather" folder beside the widget's folder. The
    ''' constructor loads once if that folder exists; update reloads only when hasUpdated sees a new
    ''' update time.
    ''' </summary>
    Private Class GorapsWeather
        Dim _gorapsWeatherKey As Microsoft.Win32.RegistryKey
        ''' <summary>
        ''' Forecasts keyed by date at midnight, rebuilt on every reload.
        ''' </summary>
        Dim _weatherInfo As New Dictionary(Of DateTime, GorapsWeatherItem)
        ''' <summary>
        ''' Becomes true once a reload finds at least one forecast day and is never set back.
        ''' </summary>
        Dim _hasWeatherInfo As Boolean = False
        ''' <summary>
        ''' Starts as a relative name; the constructor turns it into a full path only when the
        ''' folder exists.
        ''' </summary>
        Dim _gorapsWeatherDir = "/GORAPSWeather"
        Dim _updateTime As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Update time at the last reload; hasUpdated compares the registry's time with it.
        ''' </summary>
        Dim _previousUpdateTime As DateTime

        Dim _shortString1 As String = ""
        Dim _shortString2 As String = ""
        Dim _longString As String = ""

        Dim _image As Bitmap

        Dim _log As DebugLog

        'Widget info
        Public currentTemp As String = ""
        Public currentTodayTemps As String = ""
        Public currentUpdateTime As String = ""
        Public currentWind As String = ""
        Public currentHumidity As String = ""
        Public currentDescription As String = ""
        Public currentIcon As String = ""

        Public currentCity As String = "City unknown"

        Public Sub New(ByVal widgetPath As String, ByVal log As DebugLog)

            _log = log
            ' Cuts the path at its last "/", giving the parent folder: "/Widgets/WMDAgenda"
            ' becomes "/Widgets", which is then checked for "/Widgets/GORAPSWeather".
            widgetPath = Left(widgetPath, widgetPath.LastIndexOf("/"))
            If System.IO.Directory.Exists(widgetPath & _gorapsWeatherDir) Then
                _gorapsWeatherDir = widgetPath & _gorapsWeatherDir

                'Initialize weather info
                _update()
                _previousUpdateTime = _updateTime
            End If
        End Sub

        ''' <summary>
        ''' Reloads current conditions and forecast days from the registry; any exception is logged
        ''' and leaves the fields as far as they got.
        ''' </summary>
        Private Sub _update()
            Try
                Dim days As Array
                Dim Shortdate As String = ""
                Dim forecastIcon As String
                Dim tempsHiLo As String
                Dim description As String
                Dim wind As String
                Dim other As String
                Dim pageKey As Microsoft.Win32.RegistryKey

                ' The root key is reopened on each reload and the previous handle closed.
                If Not _gorapsWeatherKey Is Nothing Then _gorapsWeatherKey.Close()
                _gorapsWeatherKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Goraps\GorapsWeather", False)

                If Not _gorapsWeatherKey Is Nothing Then

                    'Updates current time
                    _updateTime = getUpdateTime()

                    'Gets page 2 values
                    pageKey = _gorapsWeatherKey.OpenSubKey("Page2")
                    If Not pageKey Is Nothing Then

                        currentDescription = pageKey.GetValue("Desc")
                        currentTemp = pageKey.GetValue("CurrentTemp2")
                        currentTodayTemps = "Temp (hi/lo): " & pageKey.GetValue("TodayTemps")
                        currentIcon = pageKey.GetValue("CurrentIcon")

                        currentWind = pageKey.GetValue("Winds")
                        other = pageKey.GetValue("Other")

                        ' Splits the description at "feels": "Cloudy feels like 18" gives short1
                        ' "Cloudy" followed by the current temperature, and short2 "feels like
                        ' 18". Without "feels", short2 is empty.
                        Dim element As Integer = currentDescription.IndexOf("feels")
                        If element < 0 Then element = currentDescription.Length

                        _shortString1 = Trim(Left(currentDescription, element)) & " " & pageKey.GetValue("CurrentTemp2")
                        _shortString2 = Mid(currentDescription, element + 1)

                        ' The humidity entry is picked out of the comma-separated Other value by
                        ' its prefix.
                        Dim w As Array = other.Split(","c)
                        For Each sub_element As String In w
                            'Checking humidity
                            If sub_element.Trim.StartsWith("Humidity") Then
                                currentHumidity = Trim(sub_element)
                            End If
                        Next

                        currentUpdateTime = "Updated at " & _updateTime.ToShortTimeString

                        If currentIcon <> "" Then
                            If Not _image Is Nothing Then _image.Dispose()
                            _image = New Bitmap(getIconPath(currentIcon))
                        End If
                        pageKey.Close()
                    End If


                    'Populates weather forecast
                    _weatherInfo = New Dictionary(Of DateTime, GorapsWeatherItem)

                    ' Pages 3 to 7 are each optional; a missing page is skipped.
                    For i As Integer = 3 To 7

                        pageKey = _gorapsWeatherKey.OpenSubKey("Page" & i.ToString)

                        If Not pageKey Is Nothing Then
                            tempsHiLo = pageKey.GetValue("Temps")
                            forecastIcon = pageKey.GetValue("ForecastIcon")
                            wind = pageKey.GetValue("Winds")
                            description = pageKey.GetValue("Desc")

                            other = pageKey.GetValue("Other")

                            Shortdate = pageKey.GetValue("Day")

                            ' The Day value is read after its first comma as month/day/year, so
                            ' "Tue, M/D/Y" becomes DateTime(Y, M, D).
                            Shortdate = Trim(Mid(Shortdate, InStr(Shortdate, ",") + 1))
                            days = Split(Shortdate, "/")

                            Dim day As New DateTime(days.GetValue(2), days.GetValue(0), days.GetValue(1))

                            _weatherInfo.Add(day, New GorapsWeatherItem(day, forecastIcon, tempsHiLo, description, wind, other, getUpdateScript))
                            pageKey.Close()
                        End If

                    Next

                    If _weatherInfo.Count > 0 Then
                        _hasWeatherInfo = True
                    End If

                End If

            Catch ex As Exception
                _log.log(DebugLog.LOG_DEBUG, "Goraps weather problem: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Reloads only when hasUpdated reports a change, then records the new update time.
        ''' </summary>
        Public Sub update()
            _log.log(DebugLog.LOG_DEBUG, "GorapsWeather update()")
            If hasUpdated() Then
                _update()
                _previousUpdateTime = _updateTime
            End If
        End Sub

        ''' <summary>
        ''' Returns MaxValue when the root key is missing or reading fails. The city is the text
        ''' before the first comma of Page1's Time value, and the date is Page3's Day read as
        ''' month/day/year, combined with the parsed hour and minute.
        ''' </summary>
        Public Function getUpdateTime() As DateTime
            If _gorapsWeatherKey Is Nothing Then
                Return DateTime.MaxValue
            Else

                Try
                    Dim currUpdateTime As DateTime = DateTime.MaxValue

                    Dim l_key As Microsoft.Win32.RegistryKey
                    Dim l_sub As Microsoft.Win32.RegistryKey
                    Dim l_time As String
                    'Gets updatetime
                    l_key = _gorapsWeatherKey
                    If Not l_key Is Nothing Then
                        l_sub = l_key.OpenSubKey("Page1")
                        If Not l_sub Is Nothing Then
                            l_time = l_sub.GetValue("Time")

                            Dim timeFields() As String = l_time.Split(","c)
                            If timeFields.Length > 0 Then
                                Me.currentCity = timeFields(0)
                            End If

                            ' The last 8 characters hold the time: "07:45 pm" gives minutes 45 and
                            ' hours 7 + 12 = 19; "12:10 am" gives 0 and "12:10 pm" 12.
                            l_time = Right(l_time, 8)

                            Dim minutes As Integer = Mid(l_time, 4, 2)
                            Dim hours As Integer

                            If LCase(Right(l_time, 2)) = "am" Then
                                hours = Left(l_time, 2) Mod 12
                            Else
                                hours = Left(l_time, 2) Mod 12 + 12
                            End If

                            'Retrieves date
                            l_sub.Close()
                            l_sub = l_key.OpenSubKey("Page3")

                            Dim itemDate As String = l_sub.GetValue("Day")


                            itemDate = Trim(Mid(itemDate, InStr(itemDate, ",") + 1))
                            Dim items As String() = Split(itemDate, "/")

                            currUpdateTime = New DateTime(items.GetValue(2), items.GetValue(0), items.GetValue(1), hours, minutes, 0)
                            l_sub.Close()

                        End If
                    End If

                    Return currUpdateTime
                Catch ex As Exception
                    _log.log(DebugLog.LOG_ERROR, "Exception getting weather update time: " & ex.Message)
                End Try

            End If

            Return System.DateTime.MaxValue
        End Function

        ''' <summary>
        ''' DateDiff in minutes serves as the condition: any non-zero difference, earlier or later,
        ''' counts as updated, so 10:00 then 10:30 gives 30 and True while equal times give 0 and
        ''' False. It also stores the time just read in _updateTime.
        ''' </summary>
        Public Function hasUpdated() As Boolean
            If _hasWeatherInfo Then
                _updateTime = getUpdateTime()
                If DateDiff(DateInterval.Minute, _previousUpdateTime, _updateTime) Then
                    Return True
                End If
            End If

            Return False
        End Function

        Public Function hasWeatherInfo() As Boolean
            Return _hasWeatherInfo
        End Function

        ''' <summary>
        ''' True when the last update is 0 to 3 whole hours old: 3 hours later gives True, 4 gives
        ''' False.
        ''' </summary>
        Public Function useCurrentInfo() As Boolean
            Dim deltaHours As Integer = DateDiff(DateInterval.Hour, _updateTime, Now)

            Dim val As Boolean = deltaHours >= 0 And deltaHours < 4 'We use this information if it is not later than an 4 hours
            Return val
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
        ''' Looks up by date only; Nothing when that day has no forecast.
        ''' </summary>
        Public Function getItem(ByVal day As DateTime)
            Dim val As New DateTime(day.Year, day.Month, day.Day)

            If _weatherInfo.ContainsKey(val) Then
                Return _weatherInfo.Item(val)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Icon file in the gfx subfolder of the GorapsWeather folder.
        ''' </summary>
        Public Function getIconPath(ByVal icon As String) As String
            Return _gorapsWeatherDir & "/gfx/" & icon & ".png"
        End Function

        ''' <summary>
        ''' Script path stored in each forecast item and run by the weather panel's Update button.
        ''' </summary>
        Public Function getUpdateScript() As String
            Return _gorapsWeatherDir & "/" & "GorapsWeather.mscr"
        End Function

    End Class

    ''' <summary>
    ''' Read-only record of one forecast day as built by GorapsWeather; temps is the "high/low" text
    ''' that the weather panel splits.
    ''' </summary>
    Private Class GorapsWeatherItem
        Dim _date As DateTime
        Dim _icon As String
        Dim _temps As String
        Dim _description As String
        Dim _winds As String
        Dim _other As String
        Dim _updateScript As String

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

#End Region

    ''' <summary>
    ''' Same signature as handleClick.
    ''' </summary>
    Public Delegate Function ClickHandler(ByVal id As String, ByVal info As ClickInfo, ByVal rect As Rectangle) As Boolean

End Class
