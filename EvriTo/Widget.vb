' Shows one information item at a time on a home-screen widget, with arrows to step between items.
' Each item is read from the registry or from a device status property. LoadWidget must run first:
' it reads settings.txt, sets up the DebugLog and fonts, builds the RegInfoItem list, and loads
' the skin bitmaps, which fix the widget size. DrawWidget then redraws the current item through
' the WidgetManager. That manager's click areas send taps, via ClickOnWidget, back into
' handleClick. Drawing and clicking share the currentItem, direction and forceRefresh fields, and
' DisposeWidget releases the bitmaps once the widget is done.
Imports System.IO
Imports System.Diagnostics
Imports System.Reflection
Imports System.Collections
Imports System.Threading
Imports System.Drawing.Imaging

Imports Microsoft.WindowsMobile.Status
Imports Microsoft.WindowsMobile.PocketOutlook
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports WMDAndrokkidLib.wmdsoft.androkkid.widget

Public Class Widget
    ''' <summary>
    ''' Gap in pixels used for both the arrow placement and the text layout in DrawWidget.
    ''' </summary>
    Private Const MARGIN          As Single = 5.0F
    ''' <summary>
    ''' The two direction values are only compared for equality; direction decides which way
    ''' auto-rotation and empty-item skipping move through the list.
    ''' </summary>
    Private Const DIRECTION_LEFT  As Single = 0.0F
    Private Const DIRECTION_RIGHT As Single = 1.0F

    ''' <summary>
    ''' The folder of the running assembly; settings.txt, unlock.txt, Log.txt and the gfx tree are
    ''' all resolved against it.
    ''' </summary>
    Private DirWidget As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    Private BaseDirGfx As String = DirWidget & "/gfx"
    Private DirGfx As String = BaseDirGfx
    ''' <summary>
    ''' These defaults are replaced by the background bitmap's size in LoadWidget, and GetDimension
    ''' reports them.
    ''' </summary>
    Private WidthWidget As Integer = 440
    Private HeightWidget As Integer = 100
    Private SettingsFile As String
    Private BGApp As Bitmap
    Private widgetMgr As WidgetManager
    Private updateMgr As UpdateManager
    Private imgLeft As Bitmap = Nothing
    Private imgRight As Bitmap = Nothing
    Private fntText As WidgetFont
    Private fntTitle As WidgetFont
    Private fntShadow As Boolean
    Private log As DebugLog
    ''' <summary>
    ''' RegInfoItem entries in the order of their settings keys; currentItem indexes into this list.
    ''' </summary>
    Private infoItems As ArrayList = New ArrayList()
    Private keySeparator As String
    Private numItems As Integer = 0
    ''' <summary>
    ''' Starts at -1 under autoRotate, so the first rotation step to the right lands on index 0.
    ''' </summary>
    Private currentItem As Integer
    Private refreshRate As Integer
    Private showEmptyItems As Boolean
    Private autoRotate As Boolean
    ''' <summary>
    ''' MinValue makes the first auto-rotate check see an elapsed time far above refreshRate.
    ''' </summary>
    Private lastTime As DateTime = DateTime.MinValue
    Private isUnlocked As Boolean = False
    Private direction As Single = DIRECTION_RIGHT
    ''' <summary>
    ''' Starts True so the very first DrawWidget call renders content instead of waiting for the
    ''' update manager.
    ''' </summary>
    Private forceRefresh As Boolean = True
    Private scale As Integer = 1


    ''' <summary>
    ''' Reads every setting and loads resources in a fixed order: the DebugLog before any item logs,
    ''' the items before the background, and the background before the sizes are known. Any
    ''' exception is reported in a message box, and the steps after it do not run.
    ''' </summary>
    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Try
            SettingsFile = PathSettingsFile

            ' The scale is 640 divided by the screen side in the current orientation, converted to
            ' Integer with rounding. For example, a 320 side gives 2, 640 gives 1, and 400 gives
            ' 1.6, which rounds to 2.
            If (SystemState.DisplayRotation = 0) Then
                scale = 640 / Screen.PrimaryScreen.Bounds.Height
            Else
                scale = 640 / Screen.PrimaryScreen.Bounds.Width
            End If

            Dim unlockVerification As WmdUnlockVerification = New WmdUnlockVerification("LORVIDOR-REGINFO", log)

            ' Only a return value of 0 unlocks the widget; any other result keeps isUnlocked
            ' False.
            Dim valid As Integer = unlockVerification.verifySignature(DirWidget + "/unlock.txt", "LORVIDOR-REGINFO")
            If (valid = 0) Then
                isUnlocked = True
            End If

            Dim settings As WidgetSettings = New WidgetSettings(DirWidget & "/settings.txt")
            ' Compared in lower case, so "None" or "NONE" also turns logging off without asking.
            Dim debugLevel As String = LCase(settings.getSetting("debugLevel", "none"))

            If (debugLevel <> "none") Then
                ' The user is asked each time the widget loads while a debug level is set; a No
                ' answer still creates a log, but with level "0".
                Dim result As MsgBoxResult = MsgBox("Debug logging is activated. Do you want to log?" & vbNewLine & _
                                                    "(You can deactivate logging via the settings.txt file)", _
                                                     MsgBoxStyle.YesNo, "LORVIDOR-RegInfo")
                If (result = MsgBoxResult.Yes) Then
                    log = New DebugLog(DirWidget + "/Log.txt", 100, debugLevel)
                Else
                    log = New DebugLog(DirWidget + "/Log.txt", 100, "0")
                End If
            Else
                log = New DebugLog(DirWidget + "/Log.txt", 100, "0")
            End If

            ' Skin graphics are taken from gfx/skins/<skin>. The background, arrow bitmaps and
            ' widget size all come from this folder.
            DirGfx = BaseDirGfx & "/skins/" & settings.getSetting("skin", "default")

            ' read the font definitions:
            Dim family As String = settings.getSetting("fntText.Family", "Verdana")
            ' The default 9 is numeric but is stored as a String, and WidgetFont receives the text
            ' form.
            Dim size As String = settings.getSetting("fntText.Size", 9)
            Dim colorStr As String = settings.getSetting("fntText.Color", "255,255,255")
            Dim style As String = settings.getSetting("fntText.Style", "Regular")
            fntText = New WidgetFont(family, size, style, colorStr, scale)

            family = settings.getSetting("fntTitle.Family", "Verdana")
            size = settings.getSetting("fntTitle.Size", 9)
            colorStr = settings.getSetting("fntTitle.Color", "128,6,0")
            style = settings.getSetting("fntTitle.Style", "Bold")
            fntTitle = New WidgetFont(family, size, style, colorStr, scale)

            keySeparator = settings.getSetting("keySeparator", ",")
            ' The number of numbered infoItemN/iconN/exeN triples to read; it defaults to 0, which
            ' adds no items.
            Dim numItems As Integer = settings.getSetting("numInfoItems", 0)
            showEmptyItems = settings.getSetting("showEmptyItems", False)
            ' Seconds between automatic item changes in DrawWidget; the same value also goes to
            ' the UpdateManager.
            refreshRate = settings.getSetting("refreshRate", "3")
            fntShadow = settings.getSetting("fntShadow", False)
            autoRotate = settings.getSetting("autoRotate", False)

            Dim info As String
            Dim icon As String
            Dim exe As String
            ' Items are only read when unlocked; otherwise infoItems stays empty and DrawWidget
            ' shows the fixed notice text instead.
            If (isUnlocked) Then
                Dim i As Integer
                ' Settings keys are numbered from 1, so numInfoItems = 3 reads
                ' infoItem1..infoItem3 with their matching icon and exe keys.
                For i = 1 To numItems
                    info = settings.getSetting("infoItem" & i, "")
                    icon = settings.getSetting("icon" & i, "")
                    exe = settings.getSetting("exe" & i, "")
                    log.log(4.0F, vbNewLine & "Add item: " & info & vbNewLine & "Icon: " & icon & vbNewLine & "Exe: " & exe)
                    addInfoItem(info, icon, exe)
                Next
            End If

            log.log(4.0F, "Total items: " & infoItems.Count)
            Dim k As Integer
            For k = 0 To infoItems.Count - 1
                Dim item As RegInfoItem = infoItems.Item(k)
                log.log(4.0F, "Item" & k & ": " & item.getInfo())
            Next


            ' ===== LOAD GFX =====
            BGApp = New Bitmap(DirGfx & "/background.png")
            ' The widget takes its size from the skin's background.png, so a skin can change the
            ' size without any code change.
            WidthWidget = BGApp.Width
            HeightWidget = BGApp.Height
            widgetMgr = New WidgetManager(BGApp, fntShadow)
            If (autoRotate) Then
                currentItem = -1
            Else
                currentItem = 0
            End If

            imgLeft = New Bitmap(DirGfx & "/left.png")
            imgRight = New Bitmap(DirGfx & "/right.png")
            ' Created last, so DrawWidget depends on the whole of LoadWidget having succeeded.
            updateMgr = New UpdateManager(refreshRate, 0)

        Catch ex As Exception
            MsgBox("LoadWidget() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Each call may first advance the item (auto-rotate) and then, only when the update manager
    ''' allows it, rebuild the whole widget image: background, arrows, icon and text, plus their
    ''' click areas. The cached image is blitted to g on every call, whether or not it was rebuilt.
    ''' </summary>
    Public Sub DrawWidget(ByRef g As Graphics, ByVal Name As String, ByVal Position As Rectangle, ByVal IA As ImageAttributes, ByVal Inflate As Single)
        Try
            ' Advances one item once more than refreshRate seconds have passed since the last
            ' rebuild, wrapping at both ends, and forces the redraw that resets lastTime. With
            ' refreshRate 3, the item changes after roughly four seconds.
            If (autoRotate And DateDiff(DateInterval.Second, lastTime, Now) > refreshRate) Then
                forceRefresh = True
                If (direction = DIRECTION_LEFT) Then
                    currentItem = currentItem - 1
                    If (currentItem < 0) Then
                        currentItem = infoItems.Count - 1
                    End If
                Else
                    currentItem = currentItem + 1
                    If (currentItem >= infoItems.Count) Then
                        currentItem = 0
                    End If
                End If
            End If

            ' forceRefresh, set by rotation or by clicks, is what lets a rebuild happen right
            ' away.
            If (updateMgr.canUpdate(forceRefresh, Nothing)) Then
                updateMgr.setUpdating(True)
                ' Click areas are added again while drawing, so old ones must be cleared first, or
                ' stale regions would stay active.
                widgetMgr.clearClickAreas()
                forceRefresh = False
                lastTime = Now

                ' handleClick is registered here as the callback for every click area added during
                ' this rebuild.
                widgetMgr.drawBackground(IA, AddressOf handleClick, Position)

                ' The arrows, and their LEFT/RIGHT click areas, only appear when there is more
                ' than one item to step through.
                If (infoItems.Count > 1) Then
                    widgetMgr.showImageAt(imgLeft, 5, (HeightWidget - imgLeft.Height) / 2, "LEFT", Nothing)
                    widgetMgr.showImageAt(imgRight, BGApp.Width - MARGIN - imgRight.Width, (HeightWidget - imgRight.Height) / 2, "RIGHT", Nothing)
                End If

                Dim x As Integer              ' x coordinate
                Dim maxWidth As Integer       ' maximum width of the text
                Dim y As Integer              ' y coordinate

                ' Calculate x for text and image.
                ' First use the width of the background image to
                ' calculate the start of the right arrow (x = WIDTH - MARGIN - WIDTH OF RIGHT ARROW),
                ' say this is point a.
                ' Then the x position for the text is: x = MARGIN + WIDTH OF LEFT ARROW + MARGIN
                x = MARGIN + imgLeft.Width + MARGIN
                ' Now the maximum width of the text is: maxWidth = a - x - MARGIN, but a is value
                ' we calculated in fist step: maxWidth = WIDTH - MARGIN - WIDTH OF RIGHT ARROW - MARGIN - x
                maxWidth = BGApp.Width - MARGIN - imgRight.Width - MARGIN - x
                ' With a 440-wide background and 20-pixel arrows, x = 5 + 20 + 5 = 30 and maxWidth
                ' = 440 - 5 - 20 - 5 - 30 = 380.
                y = MARGIN

                ' The item branch runs only when unlocked and the list is non-empty; a non-empty
                ' list already implies unlocked, because items are only added then.
                If (isUnlocked And infoItems.Count > 0) Then
                    Dim item As RegInfoItem
                    Dim counter As Integer = 1
                    item = infoItems.Item(currentItem)
                    Dim text As String = item.getText()

                    ' Items whose getText returns "next" are skipped, moving in the last direction
                    ' used, so an empty item does not leave a blank widget.
                    If (showEmptyItems = False) Then
                        ' The counter caps the skipping at one full lap. With 3 items that are all
                        ' empty, the counter goes from 1 to 4, the loop stops, and the check below
                        ' sees 4 > 3.
                        Do While (text = "next" And counter <= (infoItems.Count))
                            If (direction = DIRECTION_LEFT) Then
                                currentItem = currentItem - 1
                                If (currentItem < 0) Then
                                    currentItem = infoItems.Count - 1
                                End If
                            Else
                                currentItem = currentItem + 1
                                If (currentItem >= infoItems.Count) Then
                                    currentItem = 0
                                End If
                            End If

                            item = infoItems.Item(currentItem)
                            text = item.getText()
                            counter = counter + 1
                        Loop
                    End If

                    ' The counter only exceeds the count when every item returned "next", which
                    ' means there is nothing to show.
                    If (counter > infoItems.Count) Then
                        text = "Nothing to report."
                    End If


                    Dim clickId As String = ""
                    Dim clickInfo As String = ""
                    ' iconH is a percentage for showImageAt; 100 draws the icon at its natural
                    ' size.
                    Dim iconH As Integer = 100
                    ' The click id carries the item index, for example EXE2, and the exe string is
                    ' passed as the click info.
                    If (item.getExe() <> "") Then
                        clickId = "EXE" & currentItem
                        clickInfo = item.getExe()
                        log.log(4.0F, "ClickId: " & clickId & ", clickInfo: " & clickInfo)
                    End If

                    If (item.getIcon() IsNot Nothing) Then
                        ' Icons taller than the background minus 10 pixels are shrunk to fit. For
                        ' a 100-high background and a 120-high icon, iconH = 90 / 120 * 100 = 75,
                        ' so a 48-wide icon moves the text right by 48 * 75 \ 100 + 5 = 41.
                        If (item.getIcon().Height > BGApp.Height - 10.0F) Then
                            iconH = (BGApp.Height - 10.0F) / item.getIcon().Height * 100.0F
                        End If
                        widgetMgr.showImageAt(item.getIcon(), x, y, iconH, clickId, clickInfo)
                        ' Text starts after the icon, as drawn, plus a margin.
                        x = x + item.getIcon().Width * iconH \ 100 + MARGIN
                    End If

                    ' The text click areas use the exe string, or the item's raw settings key when
                    ' no exe is set.
                    Dim exe As String = item.getExe()
                    If (exe = "") Then
                        exe = item.getInfo()
                    End If

                    ' getText joins a prefix and a value with "|". The prefix is drawn as a title
                    ' in fntTitle, and showTextAt returns the y below it so the value is drawn
                    ' underneath. The width removes the icon offset: with x = 71, the width is 380
                    ' - (71 - 30) = 339.
                    If (text.IndexOf("|") >= 0) Then
                        Dim arr() As String = text.Split("|"c)
                        If (Trim(arr(0)) <> "") Then
                            y = widgetMgr.showTextAt(Trim(arr(0)), fntTitle, x, y, maxWidth - (x - MARGIN - imgLeft.Width - MARGIN), 3, False, "KEY_INFO1", exe)
                        End If
                        ' Only the segment after the first "|" is kept, so any text after a second
                        ' "|" is not shown.
                        text = arr(1)
                    End If
                    log.log(4.0F, "Item: " & text)
                    If (Trim(text) <> "") Then
                        widgetMgr.showTextAt(text, fntText, x, y, maxWidth - (x - MARGIN - imgLeft.Width - MARGIN), 3, False, "KEY_INFO2", exe)
                    End If
                ElseIf Not isUnlocked Then
                    ' Shown while locked, with no click id, so the text is not clickable.
                    widgetMgr.showTextAt("Visit http://reginfo.example", fntText, x, MARGIN, maxWidth, 3, False, "", Nothing)
                End If
                ' Clears the updating flag set at the start of this rebuild.
                updateMgr.setUpdating(False)
            End If

            ' The widget image is drawn on every call, including calls where nothing was rebuilt.
            If (widgetMgr IsNot Nothing) Then
                widgetMgr.drawWidget(g, Position)
            End If
        Catch ex As Exception
            MsgBox("DrawWidget() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Frees the arrow bitmaps, the background bitmap and any loaded item icons; the three widget
    ''' bitmaps are also set to Nothing.
    ''' </summary>
    Public Sub DisposeWidget()
        Try
            If (imgLeft IsNot Nothing) Then
                imgLeft.Dispose()
                imgLeft = Nothing
            End If
            If (imgRight IsNot Nothing) Then
                imgRight.Dispose()
                imgRight = Nothing
            End If
            If (BGApp IsNot Nothing) Then
                BGApp.Dispose()
                BGApp = Nothing
            End If
            For Each item As RegInfoItem In infoItems
                item.disposeIcon()
            Next
        Catch ex As Exception
            MsgBox("DisposeWidget() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' The WidgetManager matches the point against the click areas from the last rebuild and calls
    ''' handleClick. forceRefresh then makes the next DrawWidget rebuild with the new state.
    ''' </summary>
    Public Sub ClickOnWidget(ByVal Position As Rectangle, ByVal PointMouse As Point)
        Try
            widgetMgr.onClick(PointMouse)
            forceRefresh = True
        Catch ex As Exception
            MsgBox("ClickOnWidget() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' The comparison ignores case. Any argument other than width or height ends the Function
    ''' without a Return, so it yields 0.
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
            MsgBox("GetDimension() error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Function

    ''' <summary>
    ''' The key has three accepted shapes, split by keySeparator: "prefix,icon" gives an icon-only
    ''' item, "prefix,SystemState.Name" gives a status item, and "prefix,HIVE\path,valueName" gives
    ''' a registry item. Any other shape adds nothing.
    ''' </summary>
    Private Sub addInfoItem(ByVal key As String, ByVal itemIcon As String, ByVal itemExe As String)
        Try
            log.log(4.0F, "key: " & key)
            Dim arr() As String = Split(key, keySeparator)
            Dim subVal As String = Trim(arr.GetValue(1))
            log.log(4.0F, "addInfoItem(): " & key & ", " & subVal)
            ' An icon item has an empty value, so its text becomes "next" unless showEmptyItems is
            ' set.
            If (arr.Length = 2 And LCase(subVal) = "icon") Then
                log.log(4.0F, "Adding icon item: " & key)
                infoItems.Add(New RegInfoItem(key, itemIcon, itemExe, Trim(arr.GetValue(0)), "icon", showEmptyItems, log))
            ElseIf (arr.Length = 2) Then
                ' The match ignores case and can appear anywhere in the second part. The state
                ' name is the text after the first dot, trimmed and lower-cased:
                ' "SystemState.PhoneMissedCalls" gives "phonemissedcalls".
                If (LCase(subVal).IndexOf("systemstate") >= 0) Then
                    log.log(4.0F, "SystemState: " & subVal)
                    Dim a() As String = subVal.Split("."c)
                    log.log(4.0F, "State = " & a(1))
                    If (a.Length >= 2) Then
                        Dim state As String = a(1)
                        infoItems.Add(New RegInfoItem(key, itemIcon, itemExe, Trim(arr.GetValue(0)), LCase(Trim(state)), showEmptyItems, log))
                    End If
                End If
            ElseIf (arr.Length = 3) Then
                ' The hive is the part of the path before the first backslash.
                Dim keys() As String = Split(arr.GetValue(1), "\")
                Dim root As String = keys.GetValue(0)
                log.log(4.0F, "root: " & root)
                root = LCase(Trim(root))
                Dim rootKey As RegistryKey
                ' Only these four hive abbreviations are accepted; any other root returns without
                ' adding an item.
                If (root = "hklm") Then
                    rootKey = Registry.LocalMachine
                ElseIf (root = "hkcu") Then
                    rootKey = Registry.CurrentUser
                ElseIf (root = "hkcr") Then
                    rootKey = Registry.ClassesRoot
                ElseIf (root = "hkus") Then
                    rootKey = Registry.Users
                Else
                    Return
                End If

                Dim fullKeyPath As String = Trim(arr.GetValue(1))
                log.log(4.0F, fullKeyPath & " len: " & Len(fullKeyPath) & " - " & Len(root))
                ' Removes the hive and its backslash. For "HKLM\Software\X" (15 characters) and
                ' root "hklm" (4), Right takes 15 - 4 - 1 = 10 characters, giving "Software\X".
                Dim keyPath As String = Trim(Right(fullKeyPath, Len(fullKeyPath) - Len(root) - 1))
                log.log(4.0F, "keyPath: " & keyPath)
                Dim regKey As RegistryKey = Nothing
                regKey = rootKey.OpenSubKey(keyPath, False)
                Dim regValue As Object = rootKey.GetValue(arr.GetValue(2))
                log.log(4.0F, "value: " & arr.GetValue(2))
                If Not regKey Is Nothing Then regKey.Close()
                ' The item stores the hive, path and value name, and getText reads the value again
                ' on every draw, so the widget shows registry changes.
                infoItems.Add(New RegInfoItem(key, itemIcon, itemExe, Trim(arr.GetValue(0)), rootKey, keyPath, Trim(arr.GetValue(2)), showEmptyItems, log))
            End If
        Catch ex As Exception
            ' A malformed key only writes a log line; that item is simply left out of the list.
            log.log(4.0F, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' LEFT and RIGHT step currentItem with wrap-around and set direction, which also steers the
    ''' empty-item skipping in DrawWidget. EXE and KEY_INFO areas launch the program held in the
    ''' click info.
    ''' </summary>
    Public Function handleClick(ByVal id As String, ByVal info As ClickInfo, ByVal rect As Rectangle) As Boolean
        Try
            ' Wraps to the last item: with 3 items, index 0 becomes 2.
            If (id = "LEFT") Then
                currentItem = currentItem - 1
                If (currentItem < 0) Then
                    currentItem = infoItems.Count - 1
                End If
                forceRefresh = True
                direction = DIRECTION_LEFT
                Return True
            ElseIf (id = "RIGHT") Then
                currentItem = currentItem + 1
                If (currentItem >= infoItems.Count) Then
                    currentItem = 0
                End If
                forceRefresh = True
                direction = DIRECTION_RIGHT
                Return False
            ElseIf (id.StartsWith("EXE") Or id.StartsWith("KEY_INFO")) Then
                log.log(4.0F, "Exe or key_info click")
                Dim tmp As String = info.getInfo()
                log.log(4.0F, "Exe: " & tmp)
                ' The text before the first ";" is the program and the next segment is its
                ' argument string; for "app.exe;-x", the program is app.exe and the argument is
                ' -x.
                Dim arr() As String = tmp.Split(";"c)
                Dim exe As String = ""
                Dim pars As String = ""
                If (arr.Length > 0) Then
                    exe = arr(0)
                    If (arr.Length > 1) Then
                        pars = arr(1)
                    End If
                End If
                log.log(4.0F, "exe: '" & exe & "', pars: '" & pars & "'")
                ' An empty program name starts nothing; any failure from Process.Start is caught
                ' below and returns False.
                If (exe <> "") Then
                    Process.Start(exe, pars)
                End If

                Return False
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Holds one configured item. The first constructor makes a registry item and the second a
    ''' device-status item; getText tells them apart by whether a hive is set.
    ''' </summary>
    Private Class RegInfoItem

        Private _prefix As String
        Private _rootKey As RegistryKey = Nothing
        Private _subkey As String = ""
        Private _valueName As String = ""
        Private _info As String
        Private _icon As String
        Private _imgIcon As Bitmap = Nothing
        Private _exe As String
        Private _log As DebugLog
        Private _state As String = ""
        Private _showEmptyItems As Boolean = False


        ''' <summary>
        ''' Registry form: the value named valueName under rootKey\subkey is read on every getText
        ''' call.
        ''' </summary>
        Public Sub New(ByVal info As String, ByVal itemIcon As String, ByVal itemExe As String, ByVal prefix As String, ByVal rootKey As RegistryKey, _
                       ByVal subkey As String, ByVal valueName As String, ByVal showEmptyItems As Boolean, ByVal log As DebugLog)
            _info = info
            _icon = itemIcon
            _exe = itemExe
            _prefix = prefix
            _rootKey = rootKey
            _subkey = subkey
            _valueName = valueName
            _showEmptyItems = showEmptyItems
            _log = log
            _log.log(4.0F, "New item (1): " & _info & vbNewLine & "icon: " & _icon & vbNewLine & "exe: " & _exe & vbNewLine & "value name: " & _valueName)
        End Sub

        ''' <summary>
        ''' Status form: state is the lower-case status name chosen in addInfoItem, or "icon".
        ''' </summary>
        Public Sub New(ByVal info As String, ByVal itemIcon As String, ByVal itemExe As String, ByVal prefix As String, ByVal state As String, ByVal showEmptyItems As Boolean, ByVal log As DebugLog)
            _info = info
            _icon = itemIcon
            _exe = itemExe
            _prefix = prefix
            _state = state
            _showEmptyItems = showEmptyItems
            _log = log
            _log.log(4.0F, "New item (2): " & _info & vbNewLine & "icon: " & _icon & vbNewLine & "exe: " & _exe & vbNewLine & "state: " & _state)
        End Sub

        ''' <summary>
        ''' Builds the text for the current moment. "next" means DrawWidget should skip the item,
        ''' "prefix|value" gives a title and a body, and any exception gives a fixed error text.
        ''' </summary>
        Public Function getText() As String
            Try
                Dim val As String = ""

                ' A missing hive marks a status item, which is chosen by the lower-case state
                ' name.
                If (_rootKey Is Nothing) Then
                    _log.log(4.0F, "getText() for " & _state)
                    ' A missing appointment gives "next" unless empty items are shown, so the
                    ' appointment items drop out of the rotation when nothing is scheduled.
                    If (_state = "calendarnextappointment") Then
                        If (Microsoft.WindowsMobile.Status.SystemState.CalendarNextAppointment Is Nothing) Then
                            If (_showEmptyItems) Then
                                val = "No next appointment."
                            Else
                                val = "next"
                            End If
                        Else
                            val = LCase(Microsoft.WindowsMobile.Status.SystemState.CalendarNextAppointment.Start.ToShortTimeString()) & "-" & _
                                  LCase(Microsoft.WindowsMobile.Status.SystemState.CalendarNextAppointment.End.ToShortTimeString()) & ": " & _
                                  Microsoft.WindowsMobile.Status.SystemState.CalendarNextAppointment.Subject
                        End If
                    ElseIf (_state = "calendarappointment") Then
                        If (Microsoft.WindowsMobile.Status.SystemState.CalendarAppointment Is Nothing) Then
                            If (_showEmptyItems) Then
                                val = "No current appointment."
                            Else
                                val = "next"
                            End If
                        Else
                            val = LCase(Microsoft.WindowsMobile.Status.SystemState.CalendarAppointmentStartTime.ToShortTimeString()) & "-" & _
                                  LCase(Microsoft.WindowsMobile.Status.SystemState.CalendarAppointmentEndTime.ToShortTimeString()) & ": " & _
                                  Microsoft.WindowsMobile.Status.SystemState.CalendarAppointment.Subject
                        End If
                    ElseIf (_state = "phonemissedcalls") Then
                        ' The caller name, when known, comes before the last number, separated by
                        ' a comma.
                        Dim callerName As String = Microsoft.WindowsMobile.Status.SystemState.PhoneLastIncomingCallerName
                        If (callerName <> "") Then
                            callerName = callerName & ", "
                        End If
                        val = "Number of missed calls: " & Microsoft.WindowsMobile.Status.SystemState.PhoneMissedCalls
                        If (Microsoft.WindowsMobile.Status.SystemState.PhoneMissedCalls > 0) Then
                            val = val & vbNewLine & " (last number: " & callerName & Microsoft.WindowsMobile.Status.SystemState.PhoneLastIncomingCallerNumber & ")"
                        End If
                    ElseIf (_state = "phoneoperatorname") Then
                        val = "Operator name: " & Microsoft.WindowsMobile.Status.SystemState.PhoneOperatorName
                    ElseIf (_state = "owner") Then
                        val = "Name: " & Microsoft.WindowsMobile.Status.SystemState.OwnerName & vbNewLine & _
                              "E-mail: " & Microsoft.WindowsMobile.Status.SystemState.OwnerEmail & vbNewLine & _
                              "Phone: " & Microsoft.WindowsMobile.Status.SystemState.OwnerPhoneNumber
                    ElseIf (_state = "tasksactive") Then
                        val = "Number of active tasks: " & Microsoft.WindowsMobile.Status.SystemState.TasksActive
                    ElseIf (_state = "tasksduetoday") Then
                        val = "Number of tasks due today: " & Microsoft.WindowsMobile.Status.SystemState.TasksDueToday
                    ElseIf (_state = "tasksoverdue") Then
                        val = "Number of overdue tasks: " & Microsoft.WindowsMobile.Status.SystemState.TasksOverdue
                    ElseIf (_state = "taskshighpriority") Then
                        val = "Number of high priority tasks: " & Microsoft.WindowsMobile.Status.SystemState.TasksHighPriority
                    ElseIf (_state = "messagingtotalemailunread") Then
                        val = "Number of unread e-mails: " & Microsoft.WindowsMobile.Status.SystemState.MessagingTotalEmailUnread
                    ElseIf (_state = "messagingsmsunread") Then
                        val = "Number of unread SMS: " & Microsoft.WindowsMobile.Status.SystemState.MessagingSmsUnread
                    ElseIf (_state = "messagingmmsunread") Then
                        val = "Number of unread MMS: " & Microsoft.WindowsMobile.Status.SystemState.MessagingMmsUnread
                    ElseIf (_state = "messagingvoicemailtotalunread") Then
                        val = "Number of new voice mails: " & Microsoft.WindowsMobile.Status.SystemState.MessagingVoiceMailTotalUnread
                    ElseIf (_state = "wifi") Then
                        ' WiFi is checked in a fixed order: power off first, then connected with
                        ' the network count, then powered but not connected.
                        If (Microsoft.WindowsMobile.Status.SystemState.WiFiStatePowerOn = False) Then
                            val = "Power off"
                        ElseIf (Microsoft.WindowsMobile.Status.SystemState.WiFiStateConnected) Then
                            val = "Power on, connected" & vbNewLine & _
                                  "Number of connections: " & Microsoft.WindowsMobile.Status.SystemState.ConnectionsNetworkCount
                        Else
                            val = "Power on, not connected"
                        End If
                    ElseIf (_state = "bluetooth") Then
                        If (Microsoft.WindowsMobile.Status.SystemState.BluetoothStatePowerOn) Then
                            val = "Power on"
                        Else
                            val = "Power off"
                        End If
                    ElseIf (_state = "date") Then
                        ' Uses the device's short date and time formats, on two lines.
                        val = Now.ToShortDateString() & vbNewLine & Now.ToShortTimeString()
                    ElseIf (_state = "mediaplayer") Then
                        If (Microsoft.WindowsMobile.Status.SystemState.MediaPlayerTrackTitle Is Nothing) Then
                            val = "No track playing."
                        Else
                            val = """" & Microsoft.WindowsMobile.Status.SystemState.MediaPlayerTrackTitle & """"
                        End If
                        If (Microsoft.WindowsMobile.Status.SystemState.MediaPlayerTrackArtist Is Nothing) Then
                            val = val & "(Artist unknown)"
                        Else
                            val = val & " (" & Microsoft.WindowsMobile.Status.SystemState.MediaPlayerTrackArtist & ")"
                        End If
                    ElseIf (_state = "icon") Then
                        ' Icon-only items give empty text, which the final check turns into "next"
                        ' unless showEmptyItems is set.
                        _log.log(4.0F, "getText for Icon")
                        val = ""
                    End If
                Else
                    _log.log(4.0F, "subkey: '" & _subkey & "'")
                    _log.log(4.0F, "valueName: '" & _valueName & "'")
                    ' The subkey is opened read-only on every call. If the subkey is missing, key
                    ' is Nothing and the call below throws, which returns the error text.
                    Dim key As RegistryKey = _rootKey.OpenSubKey(_subkey, False)
                    val = key.GetValue(_valueName)
                    key.Close()
                End If


                ' An empty value counts as "next" only when empty items are hidden; an empty
                ' prefix leaves out the "|" so DrawWidget draws no title.
                If val = "next" Or (val = "" And _showEmptyItems = False) Then
                    Return "next"
                ElseIf (_prefix = "") Then
                    Return val
                Else
                    Return _prefix & "|" & val
                End If
            Catch ex As Exception
                _log.log(4.0F, "getText() exception: " & ex.Message)
                Return "Error getting value."
            End Try
        End Function

        Public Function getExe() As String
            Return _exe
        End Function

        ''' <summary>
        ''' The icon file is loaded on first request and cached. A failed load leaves Nothing and is
        ''' tried again on the next call, and an empty path never loads anything.
        ''' </summary>
        Public Function getIcon() As Bitmap
            Try
                If (_imgIcon Is Nothing And _icon <> "") Then
                    _log.log(4.0F, "Load icon: " & _icon)
                    _imgIcon = New Bitmap(_icon)
                End If
            Catch ex As Exception

            End Try

            Return _imgIcon
        End Function

        ''' <summary>
        ''' Frees the icon if it was loaded; one never drawn is not loaded for this.
        ''' </summary>
        Public Sub disposeIcon()
            If (_imgIcon IsNot Nothing) Then _imgIcon.Dispose()
        End Sub

        ''' <summary>
        ''' Returns the raw settings key the item was built from, which is logged and used as the
        ''' click fallback.
        ''' </summary>
        Public Function getInfo() As String
            Return _info
        End Function
    End Class

End Class
