' Draws a calendar widget that lists appointments from the Pocket Outlook store for today and the
' following days, showing one appointment at a time with arrows, weekday tabs, a calendar icon
' showing the selected day of the month, an update icon and a warning icon while an appointment is
' in progress. LoadWidget must run first: it reads settings.txt and the skin's settings, builds
' the fonts, bitmaps, UpdateManager and WidgetManager, and sets hasError on any failure. The host
' calls DrawWidget repeatedly; it starts updateData on background threads, takes over the list
' built by getAppointments once appsUpdated is set, and re-renders only when flags or appointment
' times ask for it. Clicks go from ClickOnWidget through the WidgetManager to handleClick, which
' changes the selected date or index and sets redrawScreen for the next DrawWidget call. The
' fields isUpdating, appsUpdated, newAppList, restartUpdate and LastTime are shared between the
' drawing thread and the update threads.
Imports System.Collections.Generic
Imports WMDAndrokkidLib.wmdsoft.androkkid.widget
Imports System.IO
Imports System.Reflection
Imports System.Drawing
Imports Microsoft.WindowsMobile.PocketOutlook
Imports System.Windows.Forms
Imports WMDAndrokkidLib

Public Class Widget

    ''' <summary>
    ''' Folder of the running assembly; settings.txt, unlock.txt, Log.txt and the gfx/skins tree are
    ''' all found relative to it.
    ''' </summary>
    Private DirWidget As String = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    Private BaseDirGfx As String = DirWidget & "/gfx/skins"
    ''' <summary>
    ''' Starting size only: LoadWidget replaces both values with the size of the skin's background
    ''' bitmap, while rightMargin and lineLength below are first computed from these starting
    ''' values.
    ''' </summary>
    Private WidthWidget As Integer = 460
    Private HeightWidget As Integer = 125
    ''' <summary>
    ''' Set in LoadWidget as a reference size divided by the screen size; scaleWidth shrinks or
    ''' widens the gap between day tabs and scaleHeight is handed to every WidgetFont.
    ''' </summary>
    Private scaleWidth As Single
    Private scaleHeight As Single
    Private SettingsFile As String

    Private BGApp As Bitmap

    ''' <summary>
    ''' Time the last update was started or its result taken over; DrawWidget compares it with Now
    ''' against updateRate and against the calendar day.
    ''' </summary>
    Private LastTime As DateTime = Nothing
    Private LastFocus As DateTime = Nothing
    Private bmpApp As Bitmap
    Private w As Integer = Screen.PrimaryScreen.Bounds.Width
    Private h As Integer = Screen.PrimaryScreen.Bounds.Height
    ''' <summary>
    ''' True until the first DrawWidget call, which clears it, starts the first update and shows the
    ''' logo.
    ''' </summary>
    Private init As Boolean = True
    Private showLogo As Boolean = True
    ''' <summary>
    ''' Set by updateData inside SyncLock Me so only one update runs at a time; while it is True
    ''' DrawWidget does not render.
    ''' </summary>
    Private isUpdating As Boolean = False


    Private imgLeft As Image
    Private imgLeftDisabled As Image
    Private imgRight As Image
    Private imgRightDisabled As Image
    Private imgWarning As Image
    Private imgCalendar As Image

    Private fntNoAppointments As WidgetFont
    Private fntAppointments As WidgetFont
    Private fntRecurringAppointments As WidgetFont
    Private fntActiveAppointments As WidgetFont
    Private fntAllDayAppointments As WidgetFont
    Private fntDay As WidgetFont
    Private fntDateToday As WidgetFont
    Private fntUpdateTime As WidgetFont
    Private fntSelectedDate As WidgetFont
    Private fntAppointmentCount As WidgetFont
    Private strForm As New StringFormat()
    Private firstUpdate As Boolean
    Private forceRefresh As Boolean = False


    Private viewChanged As Boolean = False

    ''' <summary>
    ''' DateTime.MaxValue means no appointment is known to be in progress; DrawWidget sets both
    ''' times from today's list and forces a redraw once Now passes either of them.
    ''' </summary>
    Private nextAppointmentStartTime As DateTime = DateTime.MaxValue
    Private nextAppointmentEndTime As DateTime = DateTime.MaxValue
    Private nextApp As Appointment = Nothing
    ''' <summary>
    ''' appList is the list that is drawn; newAppList is filled by an update thread and moved into
    ''' appList by DrawWidget when appsUpdated is True.
    ''' </summary>
    Private appList As MyAppointments = Nothing
    Private newAppList As MyAppointments = Nothing
    Private updateRate As Integer
    Private waitTimeBeforeUpdateVerification As Integer
    Private maxDays As Integer
    Private dateFormat As String
    Private timeFormat As String
    Private addAmPm As Boolean = False
    Private showAppointmentEndTime As Boolean = True
    Private maxLinesPerAppointment As Integer
    Private pimExe As String
    Private pimExeParam As String
    Private showDate As Boolean = True
    Private showUpdateTime As Boolean = True
    Private includeAllDayAppointments As Boolean = True
    ''' <summary>
    ''' Set by updateData when loading fails, so the next DrawWidget call starts another update.
    ''' </summary>
    Private restartUpdate As Boolean = False
    Private showOverdueTasks As Boolean = True
    Private showTasks As Boolean = True
    Private isLogging As Boolean = False
    ''' <summary>
    ''' Asks the next DrawWidget call to re-render the whole widget; set by clicks, by appointment
    ''' time boundaries and by a finished update.
    ''' </summary>
    Private redrawScreen As Boolean = False
    Private log As DebugLog
    Private DirGfx As String
    Private updateMgr As UpdateManager
    Private hasError As Boolean = False
    Private widgetMgr As WidgetManager
    Private outlook As OutlookSession = Nothing
    Private isUnlocked As Boolean = False
    ''' <summary>
    ''' Guards against a second render starting while one is under way; reset on both the normal and
    ''' the error path of DrawWidget.
    ''' </summary>
    Private widgetIsDrawing As Boolean = False
    ''' <summary>
    ''' Set by updateData only after newAppList holds a complete list, and cleared by DrawWidget
    ''' when it takes that list over.
    ''' </summary>
    Private appsUpdated As Boolean = False

    'safety margins
    Private Const LEFT_MARGIN As Integer = 5
    Private Const DATE_WIDTH As Short = 55
    Private Const LEFT_TEXT As Short = LEFT_MARGIN + DATE_WIDTH
    ''' <summary>
    ''' Recomputed by DrawWidget from the real widget width before use.
    ''' </summary>
    Private rightMargin As Short = WidthWidget - 5
    Private lineLength As Short = WidthWidget - 5


    ''' <summary>
    ''' X positions of the right-hand icons, computed in LoadWidget from right to left.
    ''' </summary>
    Private icoUpdate As Integer
    Private icoWarning As Integer
    Private icoCalendar As Integer

    ''' <summary>
    ''' DateTime.MinValue means no date is chosen yet; DrawWidget then selects the first date it
    ''' draws as a tab.
    ''' </summary>
    Private selectedDate As DateTime = DateTime.MinValue
    Private previousSelectedDate As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Position within the selected day's list; LEFT and RIGHT clicks move it and DrawWidget clamps
    ''' it to the list's bounds.
    ''' </summary>
    Private selectedAppointmentIndex As Integer = 0
    Private showNextDay As Boolean = False
    Private imgUpdate As Bitmap = Nothing


    ''' <summary>
    ''' Reads the widget settings and the skin, and builds everything DrawWidget needs; any
    ''' exception sets hasError and shows a message box, after which DrawWidget draws nothing.
    ''' </summary>
    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Try

            Dim fntColor, fntFamily, fntStyle, myLogLevel, styleFile As String
            Dim fntSize As Integer
            Dim fntShadowed, fntOutlined As Boolean

            Try
                Dim verification As Version = New Version
                ' This check sets hasError, which makes DrawWidget return at once, and so does
                ' any other failure in LoadWidget, after its message box.
                If Not verification.isSupported(1) Then
                    MsgBox("This widget requires the latest version of LORVIDOR-AndrokkidLib. Please visit http://widgetlib.example/download.", MsgBoxStyle.OkOnly, "LORVIDOR-NextApps")
                    hasError = True
                End If
            Catch ex As Exception
                MsgBox("This widget requires the latest version of LORVIDOR-AndrokkidLib. Please visit http://widgetlib.example/download.", MsgBoxStyle.OkOnly, "LORVIDOR-NextApps")
                hasError = True
            End Try

            ' A result of 0 from verifySignature counts as unlocked; the suite key is tried first
            ' and the single-widget key only if that fails. isUnlocked decides whether clicks act
            ' and whether the unlock text is drawn.
            Dim lorvidorVerification As WmdUnlockVerification = New WmdUnlockVerification("LORVIDOR-WIDGETS", log)
            Dim unlocked As Integer = lorvidorVerification.verifySignature(DirWidget & "/unlock.txt", "LORVIDOR-WIDGETS")
            If unlocked = 0 Then
                isUnlocked = True
            End If

            'Verification for single app version
            If Not isUnlocked Then
                lorvidorVerification = New WmdUnlockVerification("LORVIDOR-NEXTAPPOINTMENTS", log)
                unlocked = lorvidorVerification.verifySignature(DirWidget & "/unlock.txt", "LORVIDOR-NEXTAPPOINTMENTS")
                If unlocked = 0 Then
                    isUnlocked = True
                End If
            End If

            SettingsFile = PathSettingsFile
            ' Worked example: on a 240x320 screen both factors are 2, and on a 480x640 screen both
            ' are 1.
            scaleWidth = 480 / Screen.PrimaryScreen.Bounds.Width
            scaleHeight = 640 / Screen.PrimaryScreen.Bounds.Height
            Dim settings As WidgetSettings = New WidgetSettings(DirWidget & "/settings.txt")

            ' Any level other than "none" asks the user before logging; until createLogFile runs,
            ' log stays Nothing and myLog does nothing.
            myLogLevel = LCase(settings.getSetting("debugLevel", "none"))
            If myLogLevel <> "none" Then
                Dim msg = MsgBox("Debug logging is activated. Do you want to log?" & vbCrLf & "(You can deactivate logging via the settings.txt file)", MsgBoxStyle.YesNo, "LORVIDOR-NextAppointments")
                If msg = vbYes Then
                    isLogging = True
                    createLogFile(myLogLevel)
                End If
            End If

            ' Skin folder under gfx/skins; the fonts, images and background below are all read
            ' from it.
            DirGfx = BaseDirGfx & "/" & settings.getSetting("skin", "transparent")
            
            ' getSetting results are converted implicitly to the Boolean or Integer type of the
            ' field they are assigned to.
            includeAllDayAppointments = settings.getSetting("includeAllDayAppointments", "yes")
            maxLinesPerAppointment = settings.getSetting("maxLinesPerAppointment", 3)
            maxDays = settings.getSetting("maxDays", 7)
            ' getAppointments creates one date slot per day starting today, so maxDays is the
            ' number of day tabs; with 0 or less no slot is made and every day shows as empty.
            If maxDays > 7 Then
                maxDays = 7     'only a week allowed
            End If
            updateRate = settings.getSetting("updateRate", 60)
            waitTimeBeforeUpdateVerification = settings.getSetting("waitTimeBeforeUpdateVerification", 2)
            showAppointmentEndTime = settings.getSetting("showAppointmentEndTime", "yes")

            Dim sd As Boolean = settings.getSetting("dummy", "yes")
            timeFormat = settings.getSetting("timeFormat", "HH:mm")
            
            ' addAmPm is set only for the exact string "hh:mm"; formatTime repeats the same test
            ' itself to add the a/p suffix.
            If timeFormat = "hh:mm" Then
                addAmPm = True
            End If
            dateFormat = settings.getSetting("dateFormat", "dd/MM")
            pimExe = settings.getSetting("pimExe", "\windows\poutlook.exe")
            pimExeParam = settings.getSetting("pimExeParam", "calendar")


            'fonts
            Dim fntSettings As WidgetSettings = New WidgetSettings(DirGfx & "/settings.txt")

            fntFamily = fntSettings.getSetting("fntNoAppointments.Family", "Verdana")
            fntSize = fntSettings.getSetting("fntNoAppointments.Size", 7)
            fntColor = fntSettings.getSetting("fntNoAppointments.Color", "182,177,201")
            fntStyle = fntSettings.getSetting("fntNoAppointments.Style", "Italic")
            fntShadowed = fntSettings.getSetting("fntNoAppointments.Shadowed", "no")
            fntOutlined = fntSettings.getSetting("fntNoAppointments.Outlined", "no")
            fntNoAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scaleHeight, fntOutlined, fntShadowed)

            fntFamily = fntSettings.getSetting("fntAppointments.Family", "Verdana")
            fntSize = fntSettings.getSetting("fntAppointments.Size", 7)
            fntColor = fntSettings.getSetting("fntAppointments.Color", "224,246,255")
            fntStyle = fntSettings.getSetting("fntAppointments.Style", "Regular")
            fntShadowed = fntSettings.getSetting("fntAppointments.Shadowed", "no")
            fntOutlined = fntSettings.getSetting("fntAppointments.Outlined", "no")
            fntAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scaleHeight, fntOutlined, fntShadowed)

            fntFamily = fntSettings.getSetting("fntRecurringAppointments.Family", "Verdana")
            fntSize = fntSettings.getSetting("fntRecurringAppointments.Size", 7)
            fntColor = fntSettings.getSetting("fntRecurringAppointments.Color", "200,219,227")
            fntStyle = fntSettings.getSetting("fntRecurringAppointments.Style", "Regular")
            fntShadowed = fntSettings.getSetting("fntRecurringAppointments.Shadowed", "no")
            fntOutlined = fntSettings.getSetting("fntRecurringAppointments.Outlined", "no")
            fntRecurringAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scaleHeight, fntOutlined, fntShadowed)

            fntFamily = fntSettings.getSetting("fntActiveAppointments.Family", "Verdana")
            fntSize = fntSettings.getSetting("fntActiveAppointments.Size", 7)
            fntColor = fntSettings.getSetting("fntActiveAppointments.Color", "181,255,181")
            fntStyle = fntSettings.getSetting("fntActiveAppointments.Style", "Bold")
            fntShadowed = fntSettings.getSetting("fntActiveAppointments.Shadowed", "no")
            fntOutlined = fntSettings.getSetting("fntActiveAppointments.Outlined", "no")
            fntActiveAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scaleHeight, fntOutlined, fntShadowed)

            fntFamily = fntSettings.getSetting("fntAllDayAppointments.Family", "Verdana")
            fntSize = fntSettings.getSetting("fntAllDayAppointments.Size", 7)
            fntColor = fntSettings.getSetting("fntAllDayAppointments.Color", "255,240,181")
            fntStyle = fntSettings.getSetting("fntAllDayAppointments.Style", "Italic")
            fntShadowed = fntSettings.getSetting("fntAllDayAppointments.Shadowed", "no")
            fntOutlined = fntSettings.getSetting("fntAllDayAppointments.Outlined", "no")
            fntAllDayAppointments = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scaleHeight, fntOutlined, fntShadowed)

            fntFamily = fntSettings.getSetting("fntAppointmentCount.Family", "Verdana")
            fntSize = fntSettings.getSetting("fntAppointmentCount.Size", 6)
            fntColor = fntSettings.getSetting("fntAppointmentCount.Color", "160,160,160")
            fntStyle = fntSettings.getSetting("fntAppointmentCount.Style", "Bold")
            fntShadowed = fntSettings.getSetting("fntAppointmentCount.Shadowed", "yes")
            fntOutlined = fntSettings.getSetting("fntAppointmentCount.Outlined", "no")
            fntAppointmentCount = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scaleHeight, fntOutlined, fntShadowed)

            fntFamily = fntSettings.getSetting("fntDay.Family", "Verdana")
            fntSize = fntSettings.getSetting("fntDay.Size", 9)
            fntColor = fntSettings.getSetting("fntDay.Color", "255,255,255")
            fntStyle = fntSettings.getSetting("fntDay.Style", "Bold")
            fntShadowed = fntSettings.getSetting("fntDay.Shadowed", "no")
            fntOutlined = fntSettings.getSetting("fntDay.Outlined", "no")
            fntDay = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scaleHeight, fntOutlined, fntShadowed)

            ' The selected-day font reuses the fntDay family and size keys (default size 6 instead
            ' of 9), always uses white bold, and keeps the Shadowed and Outlined values just read
            ' for fntDay.
            fntFamily = fntSettings.getSetting("fntDay.Family", "Verdana")
            fntSize = fntSettings.getSetting("fntDay.Size", 6)
            fntColor = "255,255,255"
            fntStyle = "Bold"
            fntSelectedDate = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scaleHeight, fntOutlined, fntShadowed)


            fntFamily = fntSettings.getSetting("fntDateToday.Family", "Verdana")
            fntSize = fntSettings.getSetting("fntDateToday.Size", 5)
            fntColor = fntSettings.getSetting("fntDateToday.Color", "255,255,255")
            fntStyle = fntSettings.getSetting("fntDateToday.Style", "Bold")
            fntShadowed = fntSettings.getSetting("fntDateToday.Shadowed", "no")
            fntOutlined = fntSettings.getSetting("fntDateToday.Outlined", "no")
            fntDateToday = New WidgetFont(fntFamily, fntSize, fntStyle, fntColor, scaleHeight, fntOutlined, fntShadowed)


            ' The update manager is given the refresh rate and wait time; DrawWidget marks
            ' rendering with setUpdating and shows the start-up logo through canUpdate.
            updateMgr = New UpdateManager(updateRate, waitTimeBeforeUpdateVerification)


            ' A missing image file throws here, which lands in the outer Catch and sets hasError.
            imgLeft = New Bitmap(DirGfx & "/left.png")
            imgLeftDisabled = New Bitmap(DirGfx & "/leftDisabled.png")
            imgRight = New Bitmap(DirGfx & "/right.png")
            imgRightDisabled = New Bitmap(DirGfx & "/rightDisabled.png")
            imgUpdate = New Bitmap(DirGfx & "/update.png")
            imgWarning = New Bitmap(DirGfx & "/warning.png")
            imgCalendar = New Bitmap(DirGfx & "/calendar.png")

            ' The background bitmap decides the widget size, so skins with other sizes work
            ' without code changes.
            styleFile = fntSettings.getSetting("background", "background.png")
            BGApp = New Bitmap(DirGfx & "/" & styleFile)
            WidthWidget = BGApp.Width
            HeightWidget = BGApp.Height
            ' Example: width 460, calendar icon 40 wide and update and warning icons 32 wide give
            ' x = 460-40-5 = 415, then 415-32-5 = 378, then 378-32-5 = 341.
            icoCalendar = WidthWidget - imgCalendar.Width - LEFT_MARGIN
            icoUpdate = icoCalendar - imgUpdate.Width - LEFT_MARGIN
            icoWarning = icoUpdate - imgWarning.Width - LEFT_MARGIN

            bmpApp = New Bitmap(BGApp.Width, BGApp.Height)
            ' The WidgetManager takes the background bitmap; every later showTextAt and
            ' showImageAt call draws onto the widget image it keeps, and drawWidget paints that
            ' image onto the host's Graphics.
            widgetMgr = New WidgetManager(BGApp, False)


        Catch ex As Exception
            hasError = True
            myLog(1, "LoadWidget(): " & ex.Message & vbCrLf & ex.StackTrace)
            MsgBox(ex.Message, vbOKOnly + vbCritical, "Error 6")
        End Try
    End Sub

    ''' <summary>
    ''' Called by the host for each paint. It starts updates, takes over finished lists, re-renders
    ''' when needed and always paints the last composed image to g.
    ''' </summary>
    Public Sub DrawWidget(ByRef g As Graphics, ByVal Name As String, ByVal Position As System.Drawing.Rectangle, ByVal IA As System.Drawing.Imaging.ImageAttributes, ByVal Inflate As Single)
        Try
            If hasError Then
                Return
            End If


            ' The first call starts loading appointments in the background and shows the logo and
            ' initializing text until the list is ready.
            If (init) Then
                init = False

                LastTime = Now
                Dim thread As New System.Threading.Thread(AddressOf updateData)
                thread.Start()


                updateMgr.canUpdate(False, New LogoInfo(DirGfx & "/logo.png", "LORVIDOR-NextAppointmens v1.3", vbCrLf & "Initializing...", " ", widgetMgr, g, IA, Position))


            End If


            Dim hasAppointments As Boolean = False



            ' Forces a redraw when an appointment starts or ends; while both times are MaxValue
            ' this never fires.
            If Now >= nextAppointmentStartTime Or Now > nextAppointmentEndTime Then
                redrawScreen = True
            End If
            Dim shouldRestart As Boolean = False
            ' A finished update is taken over here on the drawing thread, and newAppList is
            ' cleared so the same list is not taken twice.
            If appsUpdated And Not (newAppList Is Nothing) Then
                'getting here means that the new app list is ready for display
                redrawScreen = True
                appsUpdated = False
                LastTime = Now
                appList = newAppList
                newAppList = Nothing
            Else
                ' Example: with updateRate 60 and LastTime 10:00:00, a call at 10:01:01 gives 61
                ' seconds and triggers a reload.
                shouldRestart = DateDiff(DateInterval.Second, LastTime, Now) > updateRate
                ' When the calendar day changes, the selection resets to the first date and a
                ' reload starts, so the tabs move on to the new day.
                If LastTime.Day <> Now.Day Then
                    selectedDate = DateTime.MinValue
                    shouldRestart = True
                End If


            End If


            Try
                ' Clearing redrawScreen keeps the old list from being re-rendered while the new
                ' one loads; the real redraw happens after the update sets appsUpdated.
                If shouldRestart Or restartUpdate Then
                    restartUpdate = False
                    LastTime = Now
                    Dim myThread As New System.Threading.Thread(AddressOf updateData)
                    myThread.Start()
                    redrawScreen = False
                End If
            Catch ex As Exception
            End Try


            ' Rendering is skipped while another render or an update is running, or before any
            ' list exists; even then the last image is still painted below.
            If Not (widgetIsDrawing) And Not (isUpdating) And Not (appList Is Nothing) And (shouldRestart Or redrawScreen) Then

                updateMgr.setUpdating(True)
                widgetIsDrawing = True


                Dim scrollDays As Integer = 0
                Dim y As Integer = 0
                Dim i As Integer = 0
                Dim emptyDays As Integer = 0
                Dim appKeyIndex As Integer
                Dim appKey As String = ""
                Dim dayCount As Integer = 1

                Dim yboxt As Integer = 5
                ' GetDimension returns the width taken from the background, so these margins
                ' follow the skin.
                rightMargin = GetDimension("width") - 60
                lineLength = GetDimension("width") - 5
                showNextDay = False
                forceRefresh = False
                appsUpdated = False
                Dim someDay As DateTime
                Dim dayData As String = ""


                Dim dx As Integer = 0

                Dim tWidth As Integer
                Dim j As Integer = 0
                ' Day tabs start just to the right of the left arrow image.
                Dim xTextOffset = imgLeft.Width + 5


                If redrawScreen And Not (appList Is Nothing) Then

                    ' The background is drawn with handleClick as the click callback, and the old
                    ' click areas are cleared before this pass registers new ones.
                    widgetMgr.drawBackground(IA, AddressOf handleClick)
                    widgetMgr.clearClickAreas()
                    redrawScreen = False


                    ' One tab per date slot, with ids DAY0, DAY1 and so on; the date is passed as
                    ' click info so handleClick can select it. The selected date, or the first
                    ' date when none is selected, gets fntSelectedDate.
                    For Each someDay In appList.getDates

                        Dim widgetFont As WidgetFont
                        If someDay.Equals(selectedDate) Or selectedDate.Equals(DateTime.MinValue) Then
                            widgetFont = fntSelectedDate
                            selectedDate = someDay
                        Else
                            widgetFont = fntDay
                        End If

                        dayData = UCase(someDay.ToString("ddd"))
                        tWidth = widgetMgr.getTextWidth(dayData, widgetFont)

                        ' showTextAt's return value is kept and later used to place the
                        ' appointment text below the tabs.
                        scrollDays = widgetMgr.showTextAt(dayData, widgetFont, xTextOffset, yboxt, tWidth, 1, False, "DAY" & j, someDay)

                        j += 1
                        ' Tabs advance by their text width plus a gap; on a screen with scaleWidth
                        ' 2 the gap is 15 pixels.
                        xTextOffset += tWidth + 30 / scaleWidth

                    Next


                    xTextOffset = imgLeft.Width
                    ' Example: width 460 with 30-pixel arrow images leaves 460-30-30-10 = 390
                    ' pixels for appointment text.
                    Dim appointmentTextWidth As Integer = WidthWidget - imgLeft.Width - imgRight.Width - 10
                    Dim dateWidth = widgetMgr.getTextWidth(Now.ToString(dateFormat), fntDay)


                    rightMargin = WidthWidget - dateWidth
                    lineLength = WidthWidget - 5

                    'show date
                    dayData = selectedDate.Day
                    Dim tDayWidth As Integer = widgetMgr.getTextWidth(dayData, fntDateToday)
                    Dim tDayHeight As Integer = widgetMgr.getTextHeight(dayData, fntDateToday)
                    widgetMgr.showImageAt(imgCalendar, icoCalendar, LEFT_MARGIN, "DATE", Nothing)
                    If showDate Then
                        widgetMgr.showTextAt(dayData, fntDateToday, icoCalendar + ((imgCalendar.Width - tDayWidth) / 2), LEFT_MARGIN + ((imgCalendar.Height - tDayHeight) / 2), tDayWidth, 1, True)
                    End If

                    'end show date

                    y = widgetMgr.showImageAt(imgUpdate, icoUpdate, LEFT_MARGIN, "UPDATE", Nothing)


                    ' Appointment text starts 10 pixels below the value returned for the day tabs.
                    y = scrollDays + 5
                    y += 5

                    yboxt = LEFT_MARGIN
                    yboxt += 4
                    emptyDays = 0

                    someDay = selectedDate
                    Try

                        Dim skipDay As Boolean = False
                        myLog(4, "RENDER APPOINTMENTS")
                        myLog(4, "Date: " & someDay.ToShortDateString())
                        yboxt = y
                        i += 1
                        ' getAppointments returns Nothing for a date with no slot; Count then
                        ' throws, and the error is caught and logged by the outer Catch.
                        Dim newListOfApps As ArrayList = appList.getAppointments(someDay)

                        If newListOfApps.Count > 0 Then

                            Try
                                If selectedAppointmentIndex >= newListOfApps.Count Then
                                    'if the selected app index is greater than the last index, set it to the last index
                                    selectedAppointmentIndex = newListOfApps.Count - 1
                                End If

                                'this should never happen but...
                                If selectedAppointmentIndex < 0 Then
                                    selectedAppointmentIndex = 0
                                End If

                                'show left and right arrows if required
                                If selectedAppointmentIndex > 0 Then
                                    ' Only active arrows get a click id (LEFT or RIGHT); the
                                    ' disabled images are registered with an empty id, which
                                    ' handleClick does not act on.
                                    widgetMgr.showImageAt(imgLeft, 0, HeightWidget - imgLeft.Height, "LEFT", Nothing)
                                Else
                                    widgetMgr.showImageAt(imgLeftDisabled, 0, HeightWidget - imgLeft.Height, "", Nothing)
                                End If

                                If selectedAppointmentIndex < (newListOfApps.Count - 1) Then
                                    widgetMgr.showImageAt(imgRight, WidthWidget - imgRight.Width, HeightWidget - imgRight.Height, "RIGHT", Nothing)
                                Else
                                    widgetMgr.showImageAt(imgRightDisabled, WidthWidget - imgRight.Width, HeightWidget - imgRight.Height, "", Nothing)
                                End If


                                Dim oneApp As Appointment = newListOfApps(selectedAppointmentIndex)
                                dx = 5
                                logAppointment(log, oneApp)
                                ' The key takes the form APP_0, and handleClick matches on its
                                ' "APP" prefix; the appointment itself is passed as click info.
                                appKey = "APP_" & appKeyIndex
                                appKeyIndex += 1


                                Dim appStartTime As DateTime = oneApp.Start
                                Dim appEndTime As DateTime = oneApp.End

                                ' For a recurring series, the occurrence on the shown day supplies
                                ' the times: start and end are rebuilt on that day and the end is
                                ' moved by the occurrence's length in days. Example: 23:00 to
                                ' 01:00 the next day gives offset 1, so the end lands on the
                                ' following day at 01:00.
                                If oneApp.IsRecurring Then
                                    Dim occurence As Appointment
                                    Dim offset As Integer

                                    occurence = oneApp.RecurrencePattern.GetOccurrence(someDay)
                                    offset = DateDiff(DateInterval.Day, occurence.Start, occurence.End)
                                    appStartTime = New DateTime(someDay.Year, someDay.Month, someDay.Day, occurence.Start.Hour, occurence.Start.Minute, occurence.Start.Second)
                                    appEndTime = New DateTime(someDay.Year, someDay.Month, someDay.Day, occurence.End.Hour, occurence.End.Minute, occurence.End.Second)
                                    appEndTime = appEndTime.AddDays(offset)

                                    oneApp = occurence
                                End If

                                ' Appointments that have already ended are not drawn unless they
                                ' are all-day; hasAppointments then stays False, so "No
                                ' appointments." is shown instead.
                                If appEndTime > Now Or oneApp.AllDayEvent Then

                                    Dim timeData As String = ""
                                    Dim extraData = ""
                                    Dim subjectData As String
                                    Dim appointmentFont As WidgetFont

                                    If oneApp.Subject = "" Then
                                        subjectData = "(no subject)"
                                    Else
                                        subjectData = oneApp.Subject
                                    End If

                                    If (oneApp.AllDayEvent) Then
                                        ' Example: all-day from Monday 00:00 to Thursday 00:00
                                        ' spans 3 days, so the text is prefixed with Thursday's
                                        ' date in brackets.
                                        If (DateDiff(DateInterval.Day, appStartTime, appEndTime) > 1) Then
                                            extraData = "[" & appEndTime.ToString(dateFormat) & "] "
                                        End If
                                        appointmentFont = fntAllDayAppointments

                                    Else
                                        'if datestart<today, we show both date and time - maybe we check days>1
                                        If (DateDiff(DateInterval.Day, appStartTime, appEndTime) And (appStartTime < Now)) Then
                                            timeData = "[" & appStartTime.ToString(dateFormat) & "]"
                                        End If
                                        ' Example with "HH:mm" and end times shown: 09:00 to 10:30
                                        ' becomes "09:00-10:30: Subject".
                                        timeData = timeData & formatTime(appStartTime, timeFormat)


                                        If showAppointmentEndTime Then
                                            'show end time also if app duration is > 1 day
                                            If (DateDiff(DateInterval.Day, appStartTime, appEndTime) > 1) Then
                                                extraData = "[" & appEndTime.ToString(dateFormat) & "]"
                                            End If
                                            extraData = "-" & extraData & formatTime(appEndTime, timeFormat)
                                        End If


                                        ' Font priority: in progress now, then recurring, then
                                        ' ordinary.
                                        If (appStartTime <= Now And Now <= appEndTime) Then
                                            appointmentFont = fntActiveAppointments

                                        ElseIf oneApp.IsRecurring Then
                                            appointmentFont = fntRecurringAppointments
                                        Else
                                            appointmentFont = fntAppointments
                                        End If

                                    End If

                                    ' The colon is added only after a time; all-day entries show
                                    ' only the optional end-date tag before the subject.
                                    If timeData <> "" Then subjectData = ": " & subjectData
                                    Dim oldyboxt = y
                                    ' The text may wrap onto two lines within appointmentTextWidth
                                    ' and is registered as a clickable area under appKey.
                                    y = widgetMgr.showTextAt(timeData & extraData & subjectData, appointmentFont, xTextOffset, y, appointmentTextWidth, 2, False, appKey, oneApp)
                                    hasAppointments = True

                                    ' y never moves upward, even if showTextAt returns a smaller
                                    ' value.
                                    If y < oldyboxt Then
                                        y = oldyboxt
                                    End If
                                End If


                                ' Only the day of the month is compared with today. The scan finds
                                ' the appointment in progress with the earliest start, for the
                                ' warning icon and the redraw check; both times are reset to
                                ' MaxValue first, so they stay MaxValue when nothing is running.
                                If someDay.Day = Now.Day Then 'recurring or not
                                    nextApp = Nothing


                                    'update the list of apps for the selected day
                                    newListOfApps = appList.getAppointments(someDay)
                                    nextAppointmentStartTime = DateTime.MaxValue
                                    nextAppointmentEndTime = DateTime.MaxValue
                                    Dim anApp As Appointment
                                    For Each anApp In newListOfApps
                                        appStartTime = anApp.Start
                                        appEndTime = anApp.End

                                        If anApp.IsRecurring Then
                                            Dim occurence As Appointment
                                            Dim offset As Integer
                                            occurence = anApp.RecurrencePattern.GetOccurrence(someDay)
                                            offset = DateDiff(DateInterval.Day, occurence.Start, occurence.End)
                                            appStartTime = New DateTime(someDay.Year, someDay.Month, someDay.Day, occurence.Start.Hour, occurence.Start.Minute, occurence.Start.Second)
                                            appEndTime = New DateTime(someDay.Year, someDay.Month, someDay.Day, occurence.End.Hour, occurence.End.Minute, occurence.End.Second)
                                            appEndTime = appEndTime.AddDays(offset)

                                            anApp = occurence
                                        End If


                                        If appStartTime <= Now And Now <= appEndTime Then


                                            ' Example: at 10:30, with 09:00-12:00 and 10:00-11:00
                                            ' both running, the 09:00 appointment is kept because
                                            ' its start is earlier.
                                            If nextAppointmentStartTime > appStartTime Then 'if an app is already active
                                                nextAppointmentStartTime = appStartTime
                                                nextAppointmentEndTime = appEndTime
                                                nextApp = anApp
                                            End If


                                        End If

                                    Next

                                End If

                            Catch ex As Exception
                                myLog(4, "Error displaying an appointment for " & someDay.ToString() & vbCrLf & ex.Message)
                                'doesnt matter
                            End Try

                            If hasAppointments Then

                                'show the apps count widget
                                Dim appCount = CType(selectedAppointmentIndex + 1, String) & " of " & CType(newListOfApps.Count, String)
                                Dim wAppCount As Integer = widgetMgr.getTextWidth(appCount, fntAppointmentCount)
                                y = widgetMgr.showTextAt(appCount, _
                                                         fntAppointmentCount, _
                                                         (WidthWidget - wAppCount) / 2, _
                                                         HeightWidget - 5 - widgetMgr.getTextHeight(appCount, fntDateToday), _
                                                         wAppCount, _
                                                         1, _
                                                         False)
                            End If

                        End If


                        ' The warning icon appears only while the tracked appointment is running,
                        ' and clicking it opens that appointment.
                        If nextAppointmentStartTime <= Now And Now <= nextAppointmentEndTime Then

                            widgetMgr.showImageAt(imgWarning, icoWarning, LEFT_MARGIN, "WARNING", nextApp)

                        End If


                        ' With nothing shown, both arrows are drawn disabled and without click
                        ' ids.
                        If Not hasAppointments Then
                            widgetMgr.showImageAt(imgLeftDisabled, 0, HeightWidget - imgLeft.Height, "", Nothing)
                            widgetMgr.showImageAt(imgRightDisabled, WidthWidget - imgRight.Width, HeightWidget - imgRight.Height, "", Nothing)
                            y = widgetMgr.showTextAt("No appointments.", fntNoAppointments, xTextOffset, y, rightMargin, maxLinesPerAppointment)
                        End If

                        scrollDays = 0

                    Catch ex As Exception
                        myLog(4, "Error updating widget for day " & someDay.ToString & vbCrLf & ex.Message)
                    End Try

                End If

                ' When the widget is not unlocked, the unlock text is drawn at the current y below
                ' the content.
                If Not isUnlocked Then
                    Dim unlockedString As String = "http://calendarwidget.example/unlock"
                    Dim unlockedWidth As Integer = widgetMgr.getTextWidth(unlockedString, fntNoAppointments)
                    widgetMgr.showTextAt(unlockedString, fntNoAppointments, xTextOffset, y, unlockedWidth, 1, True)
                End If
                myLog(4, "Next app start: " & nextAppointmentStartTime.ToString("dd/MM/yyyy HH:mm:ss") & ", next app end: " & nextAppointmentEndTime.ToString("dd/MM/yyyy HH:mm:ss"))

            End If

            ' Paints the composed image every call, even when nothing was re-rendered, so the host
            ' always receives the last rendering.
            If Not widgetMgr Is Nothing Then
                widgetMgr.drawWidget(g, Position)
            End If

            ' The drawing flags are cleared here and in the Catch, so a failed render does not
            ' block later ones.
            updateMgr.setUpdating(False)
            widgetIsDrawing = False

        Catch ex As Exception
            updateMgr.setUpdating(False)
            widgetIsDrawing = False
            myLog(1, "Error updating widget: " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            MsgBox(ex.Message, vbOKOnly + vbCritical, "Error 5")
        End Try
    End Sub

    ''' <summary>
    ''' Each image, and the calendar session, is set to Nothing after disposal, so a second call does nothing.
    ''' </summary>
    Public Sub DisposeWidget()

        ' Each disposal is guarded, so images that LoadWidget never loaded are skipped.
        Try
            If Not imgCalendar Is Nothing Then
                imgCalendar.Dispose()
                imgCalendar = Nothing
            End If

            If Not imgLeft Is Nothing Then
                imgLeft.Dispose()
                imgLeft = Nothing
            End If

            If Not imgLeftDisabled Is Nothing Then
                imgLeftDisabled.Dispose()
                imgLeftDisabled = Nothing
            End If

            If Not imgRight Is Nothing Then
                imgRight.Dispose()
                imgRight = Nothing
            End If

            If Not imgRightDisabled Is Nothing Then
                imgRightDisabled.Dispose()
                imgRightDisabled = Nothing
            End If

            If Not imgUpdate Is Nothing Then
                imgUpdate.Dispose()
                imgUpdate = Nothing
            End If

            If Not imgWarning Is Nothing Then
                imgWarning.Dispose()
                imgWarning = Nothing
            End If

            If Not BGApp Is Nothing Then
                BGApp.Dispose()
                BGApp = Nothing
            End If

            If Not bmpApp Is Nothing Then
                bmpApp.Dispose()
                bmpApp = Nothing
            End If

            ' This is the session opened by the most recent updateData call.
            If Not outlook Is Nothing Then
                outlook.Dispose()
                outlook = Nothing
            End If

        Catch ex As Exception
            myLog(1, "Error disposing widget: " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            MsgBox(ex.Message, vbOKOnly + vbCritical, "Error 4")
        End Try
    End Sub

    ''' <summary>
    ''' Position is not used; the point goes to widgetMgr, whose click areas were registered during
    ''' DrawWidget and whose callback is handleClick.
    ''' </summary>
    Public Sub ClickOnWidget(ByVal Position As System.Drawing.Rectangle, ByVal PointMouse As System.Drawing.Point)
        Try
            widgetMgr.onClick(PointMouse)

        Catch ex As Exception
            myLog(1, "ClickOnWidget(): " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            MsgBox(ex.Message, vbOKOnly + vbCritical, "Error 3")
        End Try
    End Sub

#Region "Widget Helper Functions"
    ''' <summary>
    ''' Returns the skin-derived size for "width" or "height" in any letter case; any other string
    ''' leaves the Select without a Return, so the function gives the Integer default 0.
    ''' </summary>
    Public Function GetDimension(ByVal WidthHeight As String) As Integer

        Try

            Select Case WidthHeight.ToLower
                Case "width"
                    Return WidthWidget
                Case "height"
                    Return HeightWidget
                Case Else
            End Select
        Catch ex As Exception
            myLog(1, "GetDimension(): " & ex.Message & vbCrLf & ex.StackTrace)
            MsgBox(ex.Message, vbOKOnly + vbCritical, "Error 2")
        End Try

    End Function
#End Region

    Private Shared Sub Items_ListChanged()
        MsgBox("Appointments changed")
    End Sub

    ''' <summary>
    ''' Has the same signature as handleClick, which is what drawBackground receives as its click
    ''' callback.
    ''' </summary>
    Delegate Function ClickHandler(ByVal id As String, ByVal info As ClickInfo, ByVal rect As Rectangle) As Boolean


    ''' <summary>
    ''' Runs on a worker thread. The SyncLock makes the check and the setting of isUpdating one
    ''' step, so a second caller returns at once and only one update runs.
    ''' </summary>
    Public Sub updateData()
        SyncLock Me
            If isUpdating Then
                Return
            End If

            isUpdating = True
        End SyncLock
        restartUpdate = False
        LastTime = Now
        If isLogging Then
            log.log(4, "UpdateData()")
        End If
        ' Clearing these first keeps DrawWidget from taking a half-built or stale list while this
        ' update runs.
        appsUpdated = False
        newAppList = Nothing
        Dim logbuff As String = ""

        ' A fresh OutlookSession is opened for each update, and the previous one is disposed
        ' first.
        If Not (outlook Is Nothing) Then
            outlook.Dispose()
            outlook = Nothing
        End If
        outlook = New OutlookSession

        Try
            newAppList = getAppointments(includeAllDayAppointments, log, logbuff)

        Catch ex As Exception

            isUpdating = False
            restartUpdate = True
            newAppList = Nothing
            If isLogging Then
                log.log(1, "getAppointments() error: " & ex.Message)
            End If

        End Try


        ' On success, appsUpdated tells DrawWidget to take over newAppList; a Nothing result sets
        ' restartUpdate, so the next DrawWidget call retries.
        isUpdating = False
        If newAppList Is Nothing Then
            restartUpdate = True
            appsUpdated = False
        Else
            appsUpdated = True
        End If

    End Sub

    ''' <summary>
    ''' With "hh:mm", times from midnight to before noon get "a" and all others get "p". For
    ''' example, 00:00 gives "12:00a", 09:30 gives "09:30a" and 13:15 gives "01:15p".
    ''' Any other format is passed straight to ToString.
    ''' </summary>
    Public Function formatTime(ByVal t As DateTime, ByVal timeFormat As String)
        If timeFormat = "hh:mm" Then
            If t.Hour < 12 Then
                Return t.ToString(timeFormat) & "a"
            Else
                Return t.ToString(timeFormat) & "p"
            End If
        Else
            Return t.ToString(timeFormat)
        End If

    End Function

    ''' <summary>
    ''' Acts on a click according to the id registered for its area and returns True when it handled
    ''' the click.
    ''' </summary>
    Public Function handleClick(ByVal id As String, ByVal info As ClickInfo, ByVal rect As Rectangle) As Boolean
        Try

            ' While the widget is not unlocked, every click only shows the info message and is
            ' reported as not handled.
            If Not isUnlocked Then
                MsgBox("Please visit http://calendarwidget.example/benefits for more info on unlocking all features.", MsgBoxStyle.OkOnly, "LORVIDOR-Agenda")
                Return False
            End If

            If id.StartsWith("APP") Then
                Dim app As Appointment = info.getInfo
                app.ShowDialog()
                Return True
            ElseIf (id.StartsWith("DAY")) Then

                ' Selecting a day restarts at its first appointment; the new date takes effect on
                ' the next DrawWidget call.
                selectedAppointmentIndex = 0
                selectedDate = info.getInfo()
                redrawScreen = True
                showNextDay = True
                Return True
            ElseIf (id = "WARNING") Then

                Dim app As Appointment = info.getInfo()

                If Not app Is Nothing Then
                    app.ShowDialog()
                End If

                Return True
            ElseIf id.StartsWith("LEFT") Then
                ' The index is not checked here; DrawWidget clamps it to the list's bounds.
                selectedAppointmentIndex -= 1
                redrawScreen = True
                Return True
            ElseIf id.StartsWith("RIGHT") Then
                selectedAppointmentIndex += 1
                redrawScreen = True
                Return True
            ElseIf id.StartsWith("UPDATE") Then
                ' Starting another thread while an update is running is harmless, because
                ' updateData returns at once when isUpdating is set.
                Dim thread As New System.Threading.Thread(AddressOf updateData)
                thread.Start()
                Return True
            ElseIf id = "DATE" Then


                ' An empty pimExe setting falls back to the default PIM program and calendar
                ' parameter.
                If pimExe = "" Then
                    System.Diagnostics.Process.Start("\windows\poutlook.exe", "calendar")

                Else
                    System.Diagnostics.Process.Start(pimExe, pimExeParam)
                End If
                Return True

            End If
            ' Ids with no action, including the empty id of disabled arrows, return False.
            Return False
        Catch ex As Exception
            myLog(1, "handleClick(): " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the per-day list for maxDays days starting today. Single appointments are placed
    ''' directly, and recurring series are collected first and then expanded for each date slot.
    ''' Returns Nothing if reading from the store fails at the loop or expansion level.
    ''' </summary>
    Private Function getAppointments(ByVal includeAllDayAppointments As Boolean, ByVal log As DebugLog, ByRef logBuffer As String)


        Try
            'add them to arraylist in order to sort them
            Dim appList = New MyAppointments()

            Dim d As DateTime = Now
            Dim startDate As DateTime = Now
            ' Example: with maxDays 7 at Monday 10:00, appointments starting before the following
            ' Tuesday 10:00 are considered, but the slots cover only Monday to Sunday, and add
            ' drops any date without a slot.
            Dim finalDate As DateTime = Now.AddDays(maxDays + 1)

            Dim sDate As DateTime = startDate
            Dim abuf As DateTime

            Dim recurringAppointments As New ArrayList

            For i = 1 To maxDays
                appList.initDate(sDate)
                sDate = sDate.AddDays(1)
            Next


            ' Get the appointments folder.
            Dim appoints As AppointmentCollection = outlook.Appointments.Items

            ' Sorted by start, ascending, before the loop.
            appoints.Sort("Start", False)
            Dim aTime As String = ""

            Dim isValid As Boolean
            Try

                For i As Integer = 0 To appoints.Count - 1
                    Dim app As Appointment = appoints.Item(i)


                    isValid = True
                    ' When all-day appointments are excluded, they are skipped for both single and
                    ' recurring handling.
                    If Not includeAllDayAppointments Then
                        isValid = Not app.AllDayEvent
                    End If
                    Try

                        If isValid Then
                            If app.Start < finalDate Then


                                If app.IsRecurring Then
                                    recurringAppointments.Add(app)
                                Else

                                    If app.End >= Now Then
                                        If isLogging Then
                                            logBuffer &= vbCrLf & logAppointment(log, app)
                                        End If
                                        ' An appointment that started earlier but is still running
                                        ' goes under today at its original clock time. Example:
                                        ' 22:00 yesterday to 02:00 today, read at 01:00, is listed
                                        ' today at 22:00.
                                        If (app.Start < Now) Then
                                            appList.add(New DateTime(Now.Year, Now.Month, Now.Day, app.Start.Hour, app.Start.Minute, app.Start.Second), app)
                                        Else
                                            appList.add(app.Start, app)
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure on one item is logged and the loop goes on with the next item.
                        If isLogging Then
                            logBuffer &= vbCrLf & log.log(1, "Error getting appointment in loop" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
                        End If
                    End Try
                Next
            Catch ex As Exception
                If isLogging Then
                    logBuffer &= vbCrLf & log.log(1, "Error (1) getting appointments" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
                End If
                Return Nothing
            End Try


            Try
                ' Each recurring series is checked against every date slot; dates with no
                ' occurrence returned are skipped.
                For Each app As Appointment In recurringAppointments
                    Dim ddate As DateTime
                    Dim offset As Integer
                    For Each ddate In appList.getDates
                        Dim occurrence As Appointment = app.RecurrencePattern.GetOccurrence(ddate)
                        If Not occurrence Is Nothing Then
                            If isLogging Then
                                logBuffer &= vbCrLf & logAppointment(log, occurrence)
                            End If
                            If occurrence.AllDayEvent Then
                                appList.add(ddate, occurrence)
                            Else
                                ' Timed occurrences are kept only if the series' end time on that
                                ' date has not passed. Example: a daily 08:00-09:00 read at 10:00
                                ' is dropped for today and kept for later days.
                                Dim occurrenceEndDate As DateTime = New DateTime(ddate.Year, ddate.Month, ddate.Day, app.End.Hour, app.End.Minute, app.End.Second)

                                If occurrenceEndDate >= Now Then
                                    appList.add(ddate, occurrence)
                                End If

                            End If
                        End If
                    Next

                Next
            Catch ex As Exception
                If isLogging Then
                    logBuffer &= vbCrLf & log.log(1, "Error (2) getting appointments" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
                End If
                Return Nothing
            End Try

            ' Orders each day's list by time of day, as AppointmentSort defines it.
            appList.sort()

            Return appList
        Catch ex As Exception
            If isLogging Then
                logBuffer &= vbCrLf & log.log(1, "Error getting appointments" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            End If
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the text that log.log returns for the entry, or an empty string when logging is off;
    ''' if log is Nothing, the exception is swallowed and the result is also empty.
    ''' </summary>
    Public Function logAppointment(ByVal log As DebugLog, ByVal app As Appointment) As String
        Try
            If log.isLogging Then


                Return log.log(4, "Appointment: " & vbCrLf & _
                                  vbTab & "Subject: " & app.Subject & vbCrLf & _
                                  vbTab & "Recurring: " & app.IsRecurring & vbCrLf & _
                                  vbTab & "StartDate: " & app.Start.ToString("dd/MM/yy HH:mm") & vbCrLf & _
                                  vbTab & "EndDate: " & app.End.ToString("dd/MM/yy HH:mm") & vbCrLf & _
                                  vbTab & "AllDayEvent: " & app.AllDayEvent)
            End If
        Catch ex As Exception
            'do nothing 
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Writes only when logging was accepted in LoadWidget and a log exists; errors while writing
    ''' are ignored.
    ''' </summary>
    Private Sub myLog(ByVal debugLevel As Single, ByVal msg As String)
        If isLogging Then
            Try
                If Not log Is Nothing Then
                    log.log(debugLevel, msg)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub createLogFile(ByVal debugLevel As String)
        log = Nothing
        ' The log file is Log.txt in the widget folder; the value 100 and the chosen level are
        ' passed to DebugLog as given.
        log = New DebugLog(DirWidget & "/Log.txt", 100, debugLevel)
    End Sub


    ''' <summary>
    ''' Holds one list of appointments per date slot. Only dates prepared with initDate accept
    ''' appointments; each key is the date with its time removed, converted to the dictionary's
    ''' String key type.
    ''' </summary>
    Public Class MyAppointments
        Private _appDate As DateTime
        Private appList As ArrayList
        Private _dict As New Dictionary(Of String, ArrayList)

        'initDate() initializes an arrayList for the date.
        Public Sub initDate(ByVal d As DateTime)
            Dim sday As String = d.ToString("ddd")
            Dim adate As DateTime = New DateTime(d.Year, d.Month, d.Day)
            ' Preparing the same date twice keeps the existing list.
            If Not _dict.ContainsKey(adate) Then
                _dict.Add(adate, New ArrayList())
            End If
        End Sub

        ''' <summary>
        ''' Appointments for dates without a slot are silently dropped, which limits the data to the
        ''' days set up by getAppointments.
        ''' </summary>
        Public Sub add(ByVal d As DateTime, ByVal app As Appointment)
            Dim adate As DateTime = New DateTime(d.Year, d.Month, d.Day)
            If Not _dict.ContainsKey(adate) Then
                Return
            End If
            Dim arrApp As ArrayList = _dict.Item(adate)
            arrApp.Add(app)

        End Sub

        Public Function contains(ByVal d As DateTime)
            Dim adate As DateTime = New DateTime(d.Year, d.Month, d.Day)
            If _dict.ContainsKey(adate) Then Return True
            Return False
        End Function

        Public Function getDates() As Dictionary(Of String, ArrayList).KeyCollection
            Return _dict.Keys
        End Function

        ''' <summary>
        ''' Returns Nothing for a date without a slot, and otherwise the live list for that date.
        ''' </summary>
        Public Function getAppointments(ByVal d As DateTime)
            Dim adate As DateTime = New DateTime(d.Year, d.Month, d.Day)
            If Not _dict.ContainsKey(adate) Then
                Return Nothing
            End If

            Return _dict.Item(adate)
        End Function

        Public Function getItems() As Dictionary(Of String, ArrayList)
            Return _dict
        End Function

        Public Sub sort()
            Dim d As New AppointmentSort()
            For Each ddate In _dict.Keys
                _dict.Item(ddate).Sort(d)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Orders appointments by the hour and minute of their start time only, ignoring the date and
    ''' seconds.
    ''' </summary>
    Public Class AppointmentSort
        Implements System.Collections.IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Try

                Dim xd As Appointment = x
                Dim yd As Appointment = y


                ' Example: 09:15 against 09:40 gives -1, 09:40 against 09:15 gives 1, and 09:40
                ' against another 09:40 gives 0; if either object is not an Appointment, the Catch
                ' returns 0.
                Dim isLess As Boolean = xd.Start.Hour < yd.Start.Hour
                If Not isLess And xd.Start.Hour = yd.Start.Hour Then
                    isLess = xd.Start.Minute < yd.Start.Minute
                End If
                If isLess Then
                    Return -1
                ElseIf xd.Start.Hour = yd.Start.Hour And xd.Start.Minute = yd.Start.Minute Then
                    Return 0
                End If
                Return 1
            Catch ex As Exception
                Return 0
            End Try

        End Function
    End Class

End Class
