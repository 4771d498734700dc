' Runs a world clock widget that shows the current time in a set of configured cities. LoadWidget
' reads the unlock files, settings.txt and timeZoneSettings.txt. From them it builds
' daylight-saving rules, a lookup from city name to GMT offset, up to 12 City objects, fonts and
' bitmaps. DrawWidget lays the clocks out in two columns on a WidgetManager surface and registers
' click areas whose ids and payloads come back to handleClick. It rebuilds that surface only when
' the displayed minute changes or an arrow click sets forceRefresh. handleClick either shows
' details for a city or moves the page start, and the next DrawWidget picks that up.
Imports Microsoft.VisualBasic
Imports WMDAndrokkidLib.wmdsoft.androkkid.widget
Partial Public Class Widget

    Const MARGIN As Single = 5 'margin from external widget border
    Const DIRECTION_LEFT As Single = 0
    Const DIRECTION_RIGHT As Single = 1

    ''' <summary>
    ''' Folder that holds unlock.txt, settings.txt, timeZoneSettings.txt and Log.txt; BaseDirGfx is
    ''' the folder the PNG files are loaded from.
    ''' </summary>
    Dim DirWidget As String
    Dim BaseDirGfx As String
    Dim WidthWidget As Integer
    Dim HeightWidget As Integer
    Dim SettingsFile As String
    ''' <summary>
    ''' Background image for the chosen clock count; its pixel size becomes the widget size that
    ''' GetDimension reports.
    ''' </summary>
    Dim BGApp As Bitmap

    Dim imgClockBackground As Bitmap
    Dim imgSun As Bitmap
    Dim imgLeft As Bitmap
    Dim imgLeftDisabled As Bitmap
    Dim imgRight As Bitmap
    Dim imgRightDisabled As Bitmap
    ''' <summary>
    ''' Time of the last full rebuild. DrawWidget compares its short time string with Now, so the
    ''' surface is rebuilt at most once per displayed minute unless forceRefresh is set.
    ''' </summary>
    Dim LastTime As Date

    Private widgetMgr As WidgetManager
    Private updateMgr As UpdateManager

    ''' <summary>
    ''' Rule slots DLZ0 through DLZ25 are read, so the array is indexed up to
    ''' MAX_DAYLIGHTSAVINGS_ITEMS inclusive. A slot is Nothing when either its start rule or its end
    ''' rule is blank.
    ''' </summary>
    Private Const MAX_DAYLIGHTSAVINGS_ITEMS As Integer = 25
    Private daylightSavings() As DaylightSavingsInfo
    Private localZone As TimeZone
    ''' <summary>
    ''' Configured cities in the order of the Cities setting, filled from index 0 to numCities - 1,
    ''' with at most 12 entries.
    ''' </summary>
    Private cities() As City
    Private numCities As Integer
    ''' <summary>
    ''' Maps each lower-case city name to its TimeZoneInfo, keyed by that same name. It is built
    ''' from every GMT offset line in timeZoneSettings.txt.
    ''' </summary>
    Private gmtOffset As Microsoft.VisualBasic.Collection
    Private numClocks As Integer
    Private showLocalTime As Boolean
    Private longDateFormat As Boolean
    ''' <summary>
    ''' Number of clocks per page. LoadWidget sets it to 2, 4 or 6 and uses it to pick the matching
    ''' background file.
    ''' </summary>
    Private numberOfClocksDisplayed As Integer

    ''' <summary>
    ''' Index of the first city drawn on the next rebuild; only arrow clicks in handleClick change
    ''' it.
    ''' </summary>
    Private currentCityIndex As Integer
    ''' <summary>
    ''' Copy of currentCityIndex taken at each rebuild. It is used to compute the left arrow target
    ''' and as the fallback when a right arrow target is out of range.
    ''' </summary>
    Private pageFirstCityIndex As Integer

    Private fntLocalClock As WidgetFont
    Private fntClock As WidgetFont
    Private fntCity As WidgetFont
    Private fntDate As WidgetFont
    Private log As DebugLog
    ''' <summary>
    ''' Set when either unlock key verifies; while False, DrawWidget draws a text notice instead of
    ''' clocks.
    ''' </summary>
    Private isUnlocked As Boolean
    ''' <summary>
    ''' Set by arrow clicks so the next DrawWidget rebuilds even within the same minute; it is
    ''' cleared at the start of that rebuild.
    ''' </summary>
    Private forceRefresh As Boolean

    Partial Private Class DaylightSavingsInfo
        ''' <summary>
        ''' Raw rule strings from timeZoneSettings.txt, in the format that convertToDate parses.
        ''' startDate and endDate hold the resolved window, which City.getDate tests Now against and
        ''' handleClick displays.
        ''' </summary>
        Private startInfo As String
        Private endInfo As String
        Public startDate As Date
        Public endDate As Date

        Public Sub New(ByVal _startInfo As String, ByVal _endInfo As String)
            startInfo = _startInfo
            endInfo = _endInfo
        End Sub

        ''' <summary>
        ''' Parses a rule of the form "dayOfWeek,occurrence,month,hh:mm" into a date in the year of
        ''' inYear. For example, "0,2,3,2:00" gives the second Sunday of March at 02:00. Empty input,
        ''' too few fields or any parse error gives Date.MinValue.
        ''' </summary>
        Public Shared Function convertToDate(ByVal inYear As DateTime, ByVal s As String) As Date
            Try

                'return minDate if the input string is empty
                If Trim(s) = "" Then
                    Return Date.MinValue
                End If

                Dim ruleFields() As String = s.Split(",")

                If ruleFields.Length < 4 Then
                    Return Date.MinValue
                End If

                ' The time field must hold hours and minutes separated by a colon. A missing
                ' minute part raises an exception, which the Catch turns into a message box and
                ' Date.MinValue.
                Dim arrTime() As String = ruleFields(3).Split(":")
                Dim hour As Integer = CInt(arrTime(0))
                Dim min As Integer = CInt(arrTime(1))

                Dim daysInMonth As Integer = System.DateTime.DaysInMonth(inYear.Year, CInt(ruleFields(2)))
                ' For "last", the target count is the number of days in the month, which no
                ' weekday can reach. The loop then runs to the month end and lastMatchDay keeps
                ' the final match, so "0,last,10,3:00" gives the last Sunday of October at 03:00.
                Dim wantedOccurrence As Integer = daysInMonth

                'Get the # of occurrences to count
                If LCase(ruleFields(1)) <> "last" Then
                    wantedOccurrence = CInt(ruleFields(1))
                End If

                Dim currentDate As Date
                Dim lastMatchDay As Integer
                Dim countOccurrences As Integer = 0
                Dim day As Integer = 0

                ' If the month has fewer matches than requested, such as a fifth Monday, the loop
                ' ends on its own and the last match found is used.
                For day = 1 To System.DateTime.DaysInMonth(inYear.Year, CInt(ruleFields(2)))
                    currentDate = New DateTime(inYear.Year, CInt(ruleFields(2)), day)

                    ' DayOfWeek numbers Sunday as 0 through Saturday as 6, so the first rule field
                    ' uses that scale; the string field is converted implicitly for the
                    ' comparison.
                    If currentDate.DayOfWeek = ruleFields(0) Then
                        countOccurrences = countOccurrences + 1
                        lastMatchDay = currentDate.Day

                        If countOccurrences >= wantedOccurrence Then
                            Exit For
                        End If
                    End If
                Next

                ' Stays 0 only when no day in the month matched the weekday, for example when the
                ' weekday value is outside 0 to 6.
                If lastMatchDay = 0 Then
                    Return Date.MinValue
                End If

                Dim myDate As New DateTime(inYear.Year, CInt(ruleFields(2)), lastMatchDay, hour, min, 0)

                Return myDate
            Catch ex As Exception
                MsgBox("Exception convertToDate(): " & ex.Message)
            End Try

            Return Date.MinValue
        End Function

    End Class

    ''' <summary>
    ''' One displayed clock: a fixed base offset from GMT plus an optional daylight-saving rule
    ''' object, which is shared by every city that names the same DLZ slot.
    ''' </summary>
    Private Class City
        Public gmtOffset As Double
        Public name As String
        Public daylightSavings As DaylightSavingsInfo
        Public isDaylightSavingsTime As Boolean = False

        Public Sub New(ByVal _name As String, ByVal _offset As Double, ByVal _daylightSavingsInfo As DaylightSavingsInfo)
            name = Trim(_name)
            gmtOffset = _offset
            daylightSavings = _daylightSavingsInfo
        End Sub

        ''' <summary>
        ''' Converts a UTC time to the city's local time, adding one hour while the current machine
        ''' time lies inside the rule's window. It records that in isDaylightSavingsTime, which
        ''' DrawWidget reads right after calling this, so the flag reflects only the latest call.
        ''' For example, an offset of 1 inside the window returns utcTime plus 2 hours.
        ''' </summary>
        Public Function getDate(ByVal utcTime As Date) As Date
            Dim offset As Double = gmtOffset
            isDaylightSavingsTime = False

            'Reset the daylightSavings values if the endDate has been reached
            If Not daylightSavings Is Nothing AndAlso daylightSavings.endDate < Now Then
                daylightSavings.calculateDates()
            End If

            If Not daylightSavings Is Nothing Then
                ' Both comparisons use the machine's local clock, not the city's time, and both
                ' are strict, so Now equal to either boundary counts as standard time.
                If daylightSavings.startDate < Now And Now < daylightSavings.endDate Then
                    isDaylightSavingsTime = True
                    offset = offset + 1
                End If
            End If

            Return utcTime.AddHours(offset)
        End Function

    End Class

    ''' <summary>
    ''' Lookup entry built from timeZoneSettings.txt: the lower-case city name, its offset in hours
    ''' and the index of the DLZ slot it follows, which is 0 when none is given.
    ''' </summary>
    Private Class TimeZoneInfo
        Public city As String = ""
        Public gmtOffset As Double = 0
        Public daylightSavingsKey As Integer = 0

        Public Sub New(ByVal _city As String, ByVal _gmtOffset As Double, ByVal _daylightSavingsKey As Integer)
            city = _city
            gmtOffset = _gmtOffset
            daylightSavingsKey = _daylightSavingsKey
        End Sub
    End Class


    Dim scale As Integer 'this value will increase/decrease font sizes

    ''' <summary>
    ''' Reads all configuration and resources; the other public methods depend on the fields it
    ''' sets. An exception stops loading at that point and shows a message box, so fields assigned
    ''' after that point keep their defaults.
    ''' </summary>
    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Dim cityKey As String

        Try
            'Set class global variables
            SettingsFile = PathSettingsFile
            ' Integer result of 640 divided by the screen height, rounded by the conversion: a
            ' 320-pixel screen gives 2 and a 480-pixel screen gives 1. Every WidgetFont receives
            ' this value.
            Me.scale = (640 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height)

            'Check for an unlock key
            Dim uvf As WmdUnlockVerification
            Dim verifyResult As Integer

            ' Two signatures are checked against the same unlock.txt: the general key first, then
            ' the clock-specific key only if the first failed. A result of 0 from either one
            ' unlocks the widget.
            uvf = New WmdUnlockVerification("WMD-WIDGETS", Me.log)
            verifyResult = uvf.verifySignature(DirWidget & "/unlock.txt", "WMD-WIDGETS")

            If verifyResult = 0 Then
                Me.isUnlocked = True
            End If

            If Not Me.isUnlocked Then
                uvf = New WmdUnlockVerification("WMD-WORLDCLOCK", Me.log)
                verifyResult = uvf.verifySignature(DirWidget & "/unlock.txt", "WMD-WORLDCLOCK")

                If verifyResult = 0 Then
                    Me.isUnlocked = True
                End If
            End If

            'Load debug settings 
            Dim widgetSettings As WidgetSettings = New WidgetSettings(DirWidget & "/settings.txt")
            Dim debugLevel As String = LCase(widgetSettings.getSetting("debugLevel", "none"))

            ' Any level other than none asks the user first. Declining, or a level of none, still
            ' creates the log with level "0", because later code calls log.log without checking.
            If debugLevel <> "none" Then
                Dim msgResult As MsgBoxResult = MsgBox("Debug logging is activated. Do you want to log?" & vbCrLf & "(You can deactivate logging via the settings.txt file)", MsgBoxStyle.YesNo, "WMD-WorldClock")

                If msgResult = vbYes Then
                    Me.log = New DebugLog(DirWidget & "/Log.txt", 100, debugLevel)
                Else
                    Me.log = New DebugLog(DirWidget & "/Log.txt", 100, "0")
                End If
            Else
                Me.log = New DebugLog(DirWidget & "/Log.txt", 100, "0")
            End If

            'Load custom settings    
            longDateFormat = LCase(widgetSettings.getSetting("LongDateFormat", "yes"))
            numberOfClocksDisplayed = widgetSettings.getSetting("numberOfClocksDisplayed", 4)

            ' Reduces the requested count to a layout of 2, 4 or 6; for example 3 becomes 2, 5
            ' becomes 4 and 9 becomes 6.
            If numberOfClocksDisplayed < 2 Then
                numberOfClocksDisplayed = 2
            ElseIf numberOfClocksDisplayed < 4 Then
                numberOfClocksDisplayed = 2
            ElseIf numberOfClocksDisplayed < 6 Then
                numberOfClocksDisplayed = 4
            Else
                numberOfClocksDisplayed = 6
            End If

            'Load the time zone settings and create daylight savings list
            Dim timeZoneSettings As WidgetSettings = New WidgetSettings(DirWidget & "/timeZoneSettings.txt")
            Dim nowLocal As Date = Now
            Dim nowGMT As Date = nowLocal.ToUniversalTime

            'get the list of daylight savings items
            Dim startInfo As String
            Dim endInfo As String

            Dim i As Integer

            ' Reads DLZ0 through DLZ25 inclusive, 26 slots. Slot 0 is also used by cities that
            ' name no slot.
            For i = 0 To MAX_DAYLIGHTSAVINGS_ITEMS Step 1
                startInfo = timeZoneSettings.getSetting("DLZ" & i & ".Start", "")
                endInfo = timeZoneSettings.getSetting("DLZ" & i & ".End", "")

                If Not (startInfo = "" Or endInfo = "") Then
                    daylightSavings(i) = New DaylightSavingsInfo(startInfo, endInfo)
                Else
                    daylightSavings(i) = Nothing
                End If
            Next

            'Load the city list
            Dim strCities As String = widgetSettings.getSetting("Cities", "")
            Dim arrCities() As String
            Dim arrGmtCities() As String
            Dim arrCityInfo() As String
            Dim offset As Double

            arrCities = strCities.Split(",")

            Dim gmtOffsetSign As String

            ' Scans every quarter-hour offset from -12 to +12, 97 keys in all. Keys take forms
            ' such as GMT+5.5.Cities, GMT-3.Cities and GMT+0.Cities, so the settings file must use
            ' exactly that form.
            For offset = -12 To 12 Step 0.25
                gmtOffsetSign = ""

                If offset >= 0 Then
                    gmtOffsetSign = "+"

                End If

                ' ToString follows the current culture, which may use a comma as the decimal
                ' separator; the replacement keeps the dotted key form.
                Dim offsetText As String = offset.ToString.Replace(",", ".")
                Dim gmtCitiesSetting As String = LCase(timeZoneSettings.getSetting("GMT" & gmtOffsetSign & offsetText & ".Cities", ""))

                If gmtCitiesSetting <> "" Then
                    arrGmtCities = gmtCitiesSetting.Split(",")

                    For Each city As String In arrGmtCities
                        ' Each entry has the form name;slot, such as "name;3", and the slot part
                        ' may be left out.
                        arrCityInfo = city.Split(";")

                        Dim name As String = LCase(Trim(arrCityInfo(0)))
                        Dim dlzIndex As String

                        If arrCityInfo.Length < 2 Then
                            dlzIndex = 0
                        Else
                            dlzIndex = Trim(arrCityInfo(1))
                        End If

                        ' Names are unique keys. A city listed under several offsets keeps the
                        ' first one scanned, which is the most negative, and empty names from
                        ' stray commas are skipped.
                        If Not gmtOffset.Contains(name) And name <> "" Then
                            Me.gmtOffset.Add(New TimeZoneInfo(name, offset, dlzIndex), name)
                        End If

                        Me.log.log(4, name & ": GMT" & offset & ", dlz: " & dlzIndex & " (" & gmtCitiesSetting & ")")
                    Next
                End If
            Next

            For Each city As String In arrCities
                ' At most 12 cities are kept, and names not found in the lookup are skipped
                ' without counting toward that limit. The lookup uses the lower-case name, while
                ' the City keeps the name as typed, trimmed, for display.
                If numCities < 12 Then
                    Dim addCity As Boolean
                    Dim daylightSavingsKey As Integer
                    Dim daylightSavingsInfo As DaylightSavingsInfo

                    addCity = False
                    cityKey = LCase(city.Trim)

                    If gmtOffset.Contains(cityKey) Then
                        Dim tzInfo As TimeZoneInfo = CType(gmtOffset(cityKey), TimeZoneInfo)

                        daylightSavingsKey = tzInfo.daylightSavingsKey
                        ' All cities that name the same slot share one DaylightSavingsInfo object.
                        daylightSavingsInfo = daylightSavings(daylightSavingsKey)
                        cities(numCities) = New City(city, tzInfo.gmtOffset, daylightSavingsInfo)

                        Me.log.log(4, "City: " & city & ", daylightSavingsKey=" & daylightSavingsKey)

                        numCities = numCities + 1
                    End If
                Else
                    Exit For
                End If
            Next

            Dim family As String
            Dim size As String
            Dim color As String
            Dim style As String
            Dim outlined As String
            Dim shadowed As Boolean

            'Load clock font

            family = widgetSettings.getSetting("fntClock.Family", "Verdana")
            size = widgetSettings.getSetting("fntClock.Size", 10)
            color = widgetSettings.getSetting("fntClock.Color", "200,227,222")
            style = widgetSettings.getSetting("fntClock.Style", "Bold")
            outlined = widgetSettings.getSetting("fntClock.Outlined", "No")
            shadowed = widgetSettings.getSetting("fntClock.Shadowed", "Yes")

            Me.fntClock = New WidgetFont(family, CInt(size), style, color, Me.scale, CBool(outlined), CBool(shadowed))

            'Load city font

            family = widgetSettings.getSetting("fntCity.Family", "Verdana")
            size = widgetSettings.getSetting("fntCity.Size", 7)
            color = widgetSettings.getSetting("fntCity.Color", "255,255,255")
            style = widgetSettings.getSetting("fntCity.Style", "Bold")
            outlined = widgetSettings.getSetting("fntCity.Outlined", "No")
            shadowed = widgetSettings.getSetting("fntCity.Shadowed", "Yes")

            Me.fntCity = New WidgetFont(family, CInt(size), style, color, Me.scale, CBool(outlined), CBool(shadowed))

            'Load date font
            family = widgetSettings.getSetting("fntDate.Family", "Verdana")
            size = widgetSettings.getSetting("fntDate.Size", 5)
            color = widgetSettings.getSetting("fntDate.Color", "255,255,255")
            style = widgetSettings.getSetting("fntDate.Style", "Italic")
            outlined = widgetSettings.getSetting("fntDate.Outlined", "No")
            shadowed = widgetSettings.getSetting("fntDate.Shadowed", "Yes")

            Me.fntDate = New WidgetFont(family, CInt(size), style, color, Me.scale, CBool(outlined), CBool(shadowed))

            'Load the graphics

            BGApp = New Bitmap(BaseDirGfx & "/background" & numberOfClocksDisplayed & ".png")

            WidthWidget = BGApp.Width
            HeightWidget = BGApp.Height

            imgClockBackground = New Bitmap(BaseDirGfx & "/clockBackground.png")
            imgSun = New Bitmap(BaseDirGfx & "/sun.png")
            imgLeft = New Bitmap(BaseDirGfx & "/left.png")
            imgLeftDisabled = New Bitmap(BaseDirGfx & "/leftDisabled.png")
            imgRight = New Bitmap(BaseDirGfx & "/right.png")
            imgRightDisabled = New Bitmap(BaseDirGfx & "/rightDisabled.png")

            Me.widgetMgr = New WidgetManager(BGApp, False)
            Me.updateMgr = New UpdateManager(0, 0)
        Catch ex As Exception
            MsgBox("WMD-WorldClock: LoadWidget() error: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the widget image only when the displayed minute has changed since the last rebuild
    ''' or a click set forceRefresh, and copies the WidgetManager image onto g on every call. Click
    ''' areas are cleared and registered again during each rebuild, so their ids and payloads match
    ''' the page being shown.
    ''' </summary>
    Public Sub DrawWidget(ByRef g As System.Drawing.Graphics, ByVal Name As String, ByVal Position As Rectangle, ByVal IA As System.Drawing.Imaging.ImageAttributes, ByVal Inflate As Single)
        Dim cityIndex As Integer
        Dim strClock As String
        Dim posx As Integer
        Dim posy As Integer
        Dim utcNow As Date
        Dim newY As Integer

        Try

            If LastTime.ToShortTimeString <> Now.ToShortTimeString Or forceRefresh Then
                forceRefresh = False
                Me.updateMgr.setUpdating(True)

                Me.widgetMgr.clearClickAreas()

                posy = 5
                posx = 0
                utcNow = Now.ToUniversalTime
                widgetMgr.drawBackground(IA, AddressOf Me.handleClick, Position)

                ' Records the page start for handleClick before the loop moves past it.
                Me.pageFirstCityIndex = Me.currentCityIndex

                Dim clocksDrawn As Integer
                clocksDrawn = 0

                If Me.isUnlocked Then
                    ' Draws from the page start toward the last city; the arrow check below ends
                    ' the loop once the page is full.
                    For cityIndex = Me.currentCityIndex To Me.numCities - 1 Step 1
                        ' The clock tile is the click area for this city and carries the City
                        ' object that handleClick shows details for.
                        Me.widgetMgr.showImageAt(Me.imgClockBackground, posx, posy, "CITY" & cityIndex, Me.cities(cityIndex))

                        'Show clock
                        strClock = Me.cities(cityIndex).getDate(utcNow).ToShortTimeString
                        ' Centres the text in the tile: with a tile 100 wide and text 40 wide, the
                        ' text starts 30 pixels right of posx. showTextAt returns the y below the
                        ' drawn text, which positions the next line.
                        newY = Me.widgetMgr.showTextAt(strClock, fntClock, posx + ((Me.imgClockBackground.Width - Me.widgetMgr.getTextWidth(strClock, Me.fntClock)) / 2), posy + 5, Me.WidthWidget)

                        'Show Date
                        If Me.longDateFormat Then
                            ' getDate is called again here, so the daylight-saving flag tested
                            ' next reflects this latest call.
                            strClock = Me.cities(cityIndex).getDate(utcNow).ToLongDateString
                        Else
                            strClock = Me.cities(cityIndex).getDate(utcNow).ToShortDateString
                        End If

                        If Me.cities(cityIndex).isDaylightSavingsTime Then
                            Me.widgetMgr.showImageAt(Me.imgSun, posx + Me.imgClockBackground.Width - Me.imgSun.Width - 3, posy + 3, "", Nothing)
                        End If

                        newY = Me.widgetMgr.showTextAt(strClock, fntDate, posx + ((Me.imgClockBackground.Width - Me.widgetMgr.getTextWidth(strClock, Me.fntDate)) / 2), newY, Me.WidthWidget)

                        'Show city
                        newY = Me.widgetMgr.showTextAt(Me.cities(cityIndex).name, fntCity, posx + ((Me.imgClockBackground.Width - Me.widgetMgr.getTextWidth(Me.cities(cityIndex).name, Me.fntCity)) / 2), newY + 5, Me.WidthWidget)

                        'Move the cursor to the next clockBackground.png position
                        If posx = 0 Then
                            ' Tiles fill two columns. The first tile of a row moves the cursor
                            ' right by a tile width plus 5, and the second returns it to the left
                            ' edge one tile height plus 5 lower.
                            posx = Me.imgClockBackground.Width + 5
                        Else
                            posx = 0
                            posy = posy + Me.imgClockBackground.Height + 5
                        End If

                        clocksDrawn = clocksDrawn + 1

                        'Show left and right arrows when appropriate
                        If Me.numCities <> Me.numberOfClocksDisplayed Then
                            ' And binds tighter than Or here. Arrows are drawn when the cursor is
                            ' at a row start and less than a tile height remains below the last
                            ' text, when the page holds numberOfClocksDisplayed clocks, or at the
                            ' last city. No arrows appear when the city count equals the page
                            ' size.
                            If Me.HeightWidget - newY < Me.imgClockBackground.Height And posx = 0 Or clocksDrawn = Me.numberOfClocksDisplayed Or cityIndex = Me.numCities - 1 Then
                                ' Example with 6 cities and 4 per page: the first page ends at
                                ' index 3, so the left arrow is disabled and the right arrow
                                ' carries 4. The second page ends at index 5, so the left arrow
                                ' carries 4 - 4 = 0 and the right arrow is disabled.
                                If cityIndex >= Me.numberOfClocksDisplayed Then
                                    ' The target can be negative when the current page does not
                                    ' start on a multiple of the page size; handleClick clamps it
                                    ' to 0.
                                    Me.widgetMgr.showImageAt(Me.imgLeft, 5, Me.HeightWidget - Me.imgLeft.Height - 3, "LEFT", Me.pageFirstCityIndex - Me.numberOfClocksDisplayed)
                                Else
                                    Me.widgetMgr.showImageAt(Me.imgLeftDisabled, 5, Me.HeightWidget - Me.imgLeft.Height - 3, "", Nothing)
                                End If

                                If (Me.numCities - 1) > cityIndex Then
                                    Me.widgetMgr.showImageAt(Me.imgRight, Me.WidthWidget - 5 - Me.imgRight.Width, Me.HeightWidget - Me.imgRight.Height - 3, "RIGHT", cityIndex + 1)
                                Else
                                    Me.widgetMgr.showImageAt(Me.imgRightDisabled, Me.WidthWidget - 5 - Me.imgRight.Width, Me.HeightWidget - Me.imgRight.Height - 3, "", Nothing)
                                End If

                                Exit For
                            End If
                        End If
                    Next

                    ' Stamped only after a full clock rebuild.
                    Me.LastTime = Now
                Else
                    widgetMgr.showTextAt("Visit http://clockwidget.example", Me.fntDate, 5, 5, Me.WidthWidget, 3, False)
                End If
            End If

            ' Runs on every call, whether or not a rebuild happened.
            Me.updateMgr.setUpdating(False)

            If Not Me.widgetMgr Is Nothing Then
                Me.widgetMgr.drawWidget(g, Position)
            End If
        Catch ex As Exception
            MsgBox("DrawWidget() error: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Releases the bitmaps loaded by LoadWidget, skipping any field that is still Nothing, for
    ''' example after a failed load.
    ''' </summary>
    Public Sub DisposeWidget()
        Try
            If Not Me.imgClockBackground Is Nothing Then
                Me.imgClockBackground.Dispose()
                Me.imgClockBackground = Nothing
            End If
            For Each img As Bitmap In {Me.BGApp, Me.imgSun, Me.imgLeft, Me.imgLeftDisabled, Me.imgRight, Me.imgRightDisabled}
                If Not img Is Nothing Then img.Dispose()
            Next
        Catch ex As Exception
            MsgBox("DisposeWidget() error: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Passes the tap to the WidgetManager, which matches it against the click areas from the last
    ''' rebuild and calls handleClick with that area's id and payload.
    ''' </summary>
    Public Sub ClickOnWidget(ByVal Position As System.Drawing.Rectangle, ByVal PointMouse As System.Drawing.Point)
        Try
            widgetMgr.onClick(PointMouse)
        Catch ex As Exception
            MsgBox("ClickOnWidget() error: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Accepts width or height in any letter case and returns the background image's size; any
    ''' other text returns 0, the Integer default.
    ''' </summary>
    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        Try
            WidthHeight = WidthHeight.ToLower
            Select Case WidthHeight
                Case "width"
                    Return WidthWidget
                Case "height"
                    Return HeightWidget
            End Select
        Catch ex As Exception
            MsgBox("GetDimension() error: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error")
        End Try
    End Function

    ''' <summary>
    ''' Callback registered through drawBackground. A CITY area shows a details box, while LEFT and
    ''' RIGHT carry a target city index that becomes the next page start and forces a rebuild on the
    ''' next DrawWidget. Returns False only when an exception is caught and logged.
    ''' </summary>
    Public Function handleClick(ByVal id As String, ByVal info As ClickInfo, ByVal rect As Rectangle) As Boolean
        Try
            Dim msg As String = ""

            If id.StartsWith("CITY") Then
                Dim cityInfo As City = CType(info.getInfo(), City)
                Dim gmtOffsetSign As String = ""

                If cityInfo.gmtOffset >= 0 Then
                    gmtOffsetSign = "+"
                End If

                ' The plus sign is added only for non-negative offsets because negative ones
                ' already print with a minus; for example, 5.5 gives GMT+5.5 and -3 gives GMT-3.
                msg = cityInfo.name & vbCrLf & "- GMT" & gmtOffsetSign & cityInfo.gmtOffset & vbCrLf & "- Daylight savings: "

                ' The year test treats dates that never resolved, such as Date.MinValue from a
                ' failed rule parse, as no daylight saving.
                If cityInfo.daylightSavings IsNot Nothing AndAlso cityInfo.daylightSavings.startDate.Year >= 2005 Then
                    msg = msg & vbCrLf & "  - start: " & cityInfo.daylightSavings.startDate.ToShortDateString & ", " & cityInfo.daylightSavings.startDate.ToShortTimeString & vbCrLf
                    msg = msg & "  - end: " & cityInfo.daylightSavings.endDate.ToShortDateString & ", " & cityInfo.daylightSavings.endDate.ToShortTimeString
                Else
                    msg = msg & "none"
                End If

                MsgBox(msg)
            ElseIf id = "LEFT" Then
                Dim previousCityIndex As Integer = CInt(info.getInfo)

                ' Clamps a negative target from a short page back to the first city.
                If previousCityIndex < 0 Then
                    previousCityIndex = 0
                End If

                Me.currentCityIndex = previousCityIndex
                Me.forceRefresh = True
            ElseIf id = "RIGHT" Then
                Dim nextCityIndex As Integer = CInt(info.getInfo)

                ' Falls back to the current page start, so a target past the end of the list keeps
                ' the view where it is.
                If nextCityIndex >= Me.numCities Then
                    nextCityIndex = Me.pageFirstCityIndex
                End If

                Me.currentCityIndex = nextCityIndex
                Me.forceRefresh = True
            End If

            Return True
        Catch ex As Exception
            Me.log.log(1, "Click error! " & ex.Message)

            Return False
        End Try
    End Function

End Class
