' Shows the running user applications as a paged list widget with per-row icon, window title, exe
' name and an optional kill button, plus paging arrows and a memory-use gauge. LoadWidget reads
' settings.txt and the skin's skinSettings.txt, loads bitmaps and fonts, and precomputes every
' layout position. DrawWidget repaints only when the UpdateManager allows it: it enumerates
' processes through getProcesses, draws rows until the height runs out, then draws the arrows and
' gauge. Clicks go from ClickOnWidget to the WidgetManager, which calls back handleClick with the
' id and info registered when each area was drawn. nextItemIndex, pageStartIndex and
' pageStartStack carry the paging state between draws and clicks, and LoadWidget must run before
' the other members because they use the managers and bitmaps it creates.
Imports System.IO
Imports System.Reflection

Imports System.Drawing
Imports System.Drawing.Imaging

Imports System.Runtime.InteropServices
Imports System.Text

Imports WMDAndrokkidLib.wmdsoft.androkkid.widget

Imports PROCESSENTRY32

Imports Microsoft.WindowsMobile.Status

Public Class Widget

    ''' <summary>
    ''' MARGIN is the left and top inset in pixels for the first row and the up arrow; SPACING is
    ''' the extra gap added below each drawn row.
    ''' </summary>
    Const MARGIN As Integer = 5
    Const SPACING As Integer = 2

    ''' <summary>
    ''' Values for the direction field; handleClick sets one of them on each paging click.
    ''' </summary>
    Const DIRECTION_UP = 0
    Const DIRECTION_DOWN = 1

    ' -------------------------------------------------------------------------------
    '
    ' Widget variables :
    '   these variables are required to
    Dim DirWidget As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    ''' <summary>
    ''' Graphics root under the assembly's folder; DirGfx starts equal to it and LoadWidget repoints
    ''' it to the chosen skin folder before any bitmap is loaded.
    ''' </summary>
    Dim BaseDirGfx As String = DirWidget & "/gfx"
    Dim DirGfx As String = BaseDirGfx

    ' WidthWidget = Widget's width
    ' HeightWidget = Widget's height
    Dim WidthWidget As Integer = 420
    ''' <summary>
    ''' Defaults only: LoadWidget replaces both with the background bitmap's size, and GetDimension
    ''' reports these values to the host.
    ''' </summary>
    Dim HeightWidget As Integer = 240

    ' SettingsFile = Path of the settings file
    Dim SettingsFile As String

    ' -------------------------------------------------------------------------------
    '
    ' Specific variables for this widget :
    '   the 3 variables below are REQUIRED for each widget (don't remove them)

    Dim BGApp As Bitmap

    ''' <summary>
    ''' widgetMgr composes the image and keeps the clickable areas; updateMgr decides when
    ''' DrawWidget may rebuild that image.
    ''' </summary>
    Dim widgetMgr As WidgetManager
    Dim updateMgr As UpdateManager

    ''' <summary>
    ''' Skin bitmaps loaded by LoadWidget from DirGfx and released by DisposeWidget.
    ''' </summary>
    Dim imgUp As Bitmap = Nothing
    Dim imgDown As Bitmap = Nothing
    Dim imgUpDisabled As Bitmap = Nothing
    Dim imgDownDisabled As Bitmap = Nothing
    Dim imgKill As Bitmap = Nothing
    Dim imgMemory As Bitmap = Nothing
    Dim imgDefaultIcon As Bitmap = Nothing

    ' All your fonts
    Dim fntExe As WidgetFont
    ''' <summary>
    ''' Fonts built from skinSettings.txt: the title font for the caption line of each row, the exe
    ''' font for the exe line and fixed messages, the percentage font for the gauge text.
    ''' </summary>
    Dim fntTitle As WidgetFont
    Dim fntMemoryPct As WidgetFont

    'Debug log
    Dim log As DebugLog

    Dim infoItems As New ArrayList
    Dim keySeparator As String
    Dim numItems As Integer = 0
    Dim currentItem As Integer

    Dim refreshRate As Integer

    Dim lastTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' textWidth is the horizontal room for text left of the kill and arrow columns; textheight is
    ''' the height of one row (title line plus exe line) used to decide whether another row fits.
    ''' </summary>
    Dim textWidth As Integer
    Dim textheight As Integer

    ''' <summary>
    ''' imgKillPos is the x of the kill button column and imgKillOffset the drop that centres the
    ''' button on a two-line row.
    ''' </summary>
    Dim imgKillPos As Integer
    Dim imgKillOffset As Integer
    ''' <summary>
    ''' imgUpDownPos is the x of the right-hand column shared by both arrows and the memory gauge;
    ''' imgDownY puts the down arrow at the bottom.
    ''' </summary>
    Dim imgUpDownPos As Integer
    Dim imgDownY As Integer

    ''' <summary>
    ''' imgMemoryY places the gauge between the arrows; textMemoryY centres the percentage text
    ''' inside the gauge image.
    ''' </summary>
    Dim imgMemoryY As Integer
    Dim textMemoryY As Integer

    ''' <summary>
    ''' Lowercased lists from settings.txt that getProcesses searches with InStr to drop or admit
    ''' entries.
    ''' </summary>
    Dim ignoreList As String
    Dim dontIgnoreList As String

    Dim showMemory As Boolean

    ''' <summary>
    ''' Message and precomputed position drawn when getProcesses returns an empty list.
    ''' </summary>
    Dim noRunningTxt As String
    Dim noRunningX As Integer
    Dim noRunningY As Integer
    Dim noRunningWidth As Integer

    'Keep track of what items we are showing
    Dim nextItemIndex As Integer = 0
    ''' <summary>
    ''' pageStartIndex is the index of the first row on the page last drawn; numberOfItemsDisplayed
    ''' counts the rows drawn on that page.
    ''' </summary>
    Dim pageStartIndex As Integer = 0
    Dim numberOfItemsDisplayed As Integer = 0

    ''' <summary>
    ''' LoadWidget seeds the stack with 0; a DOWN click pushes the current page start and an UP
    ''' click pops the page to return to.
    ''' </summary>
    Dim pageStartStack As New Stack(Of Integer)

    ''' <summary>
    ''' Native caption reader used by getWindowTitle together with GetWindowTextLength to size the
    ''' buffer.
    ''' </summary>
    Private Declare Auto Function GetWindowText Lib "coredll.dll" (ByVal hwnd As IntPtr, ByVal lpString As _
        StringBuilder, ByVal cch As Integer) As Integer


    Private Declare Auto Function GetWindowTextLength Lib "coredll.dll" (ByVal hwnd As IntPtr) As Integer


    ''' <summary>
    ''' Field order and Integer widths must match the native structure so GlobalMemoryStatus can
    ''' fill it; DrawWidget reads only dwTotalPhys and dwAvailPhys.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure MEMORYSTATUS

        Public dwLength As Integer
        Public dwMemoryLoad As Integer
        Public dwTotalPhys As Integer
        Public dwAvailPhys As Integer
        Public dwTotalPageFile As Integer
        Public dwAvailPageFile As Integer
        Public dwTotalVirtual As Integer
        Public dwAvailVirtual As Integer

    End Structure

    Private Declare Auto Function GlobalMemoryStatus Lib "coredll.dll" (ByRef ms As MEMORYSTATUS) As Integer

    Private Declare Auto Function GetSystemMemoryDivision Lib "coredll.dll" (ByRef lpdwStorePages As UInt32, ByRef ldpwRamPages As UInt32, ByRef ldpwPageSize As UInt32) As Int32


    ''' <summary>
    ''' Writes icon handles into the passed arrays; each returned handle must be released with
    ''' DestroyIcon, as getIcon does.
    ''' </summary>
    Private Declare Auto Function ExtractIconEx Lib "coredll.dll" (ByVal fileName As String, _
ByVal nIconIndex As Integer, ByVal phiconLarge() As IntPtr, ByVal phiconSmall() As IntPtr, ByVal nIcons As Integer) As Integer

    Private Declare Function DestroyIcon Lib "coredll.dll" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Click ids registered with the WidgetManager; UP and DOWN are always set in LoadWidget, the
    ''' other four only when unlocked, otherwise they stay empty strings so handleClick's prefix
    ''' tests never match them.
    ''' </summary>
    Dim clickIdActivate As String = ""
    Dim clickIdExe As String = ""

    Dim clickIdUp As String = ""
    Dim clickIdDown As String = ""
    Dim clickIdKill As String = ""
    Dim clickIdMemory As String = ""

    ''' <summary>
    ''' Set by the signature checks in LoadWidget; controls the kill buttons, the activate, kill and
    ''' memory ids and the footer text.
    ''' </summary>
    Dim isUnlocked As Boolean = False

    Dim direction As Integer = DIRECTION_DOWN

    ''' <summary>
    ''' Passed to canUpdate so a repaint happens even before the refresh interval; starts True so
    ''' the first DrawWidget always builds the image, and clicks set it again.
    ''' </summary>
    Dim forceRefresh As Boolean = True

    ''' <summary>
    ''' One listed entry: the Process object is what kill terminates, and the enumeration entry's
    ''' Exe path is where getIcon reads the icon.
    ''' </summary>
    Private Class MyProcess
        Public exe As String
        Public fullExe As String
        Public title As String

        Private wmdProcess As PROCESSENTRY32.WMDProcess
        Private proc As Process
        Private procIcon As Icon


        Private log As DebugLog

        ''' <summary>
        ''' getProcesses always passes an empty fullExe; title is the caption for windowed processes
        ''' or the lowercased exe name otherwise.
        ''' </summary>
        Public Sub New(ByVal _exe As String, _
                       ByVal _fullExe As String, _
                       ByVal _title As String, _
                       ByVal _wmdProcess As PROCESSENTRY32.WMDProcess, _
                       ByVal _process As Process, ByVal _log As DebugLog)
            exe = _exe
            fullExe = _fullExe
            title = _title
            wmdProcess = _wmdProcess
            proc = _process
            log = _log
        End Sub

        ''' <summary>
        ''' Process.Kill throws if the process is already gone; handleClick's catch then logs the
        ''' message and returns False.
        ''' </summary>
        Public Function kill() As Boolean

            proc.Kill()
            Return False
        End Function

        ''' <summary>
        ''' Returns a new Bitmap the caller must dispose, or Nothing when no icon is found or
        ''' anything throws; DrawWidget then uses the default icon.
        ''' </summary>
        Public Function getIcon() As Bitmap

            Try
                Dim lpdwLargeIcon As IntPtr()
                Dim lpdwSmallIcon As IntPtr()

                ' One-element arrays so the native call can write the handle into index 0; the
                ' preset zero stays when no icon exists.
                lpdwLargeIcon = {IntPtr.Zero}
                lpdwSmallIcon = {IntPtr.Zero}

                log.log(4, "exe name: " & wmdProcess.Exe)

                ' Only the small icon is requested, and a single one; its handle comes back in the
                ' array.
                ExtractIconEx(wmdProcess.Exe, 0, Nothing, lpdwSmallIcon, 1)
                Dim dwIcons As IntPtr = lpdwSmallIcon(0)

                If dwIcons <> IntPtr.Zero Then
                    Dim ico As Icon = Icon.FromHandle(dwIcons)

                    log.log(4, "icon handle: " & dwIcons.ToString)
                    ' The icon is copied into a managed bitmap so the native handle can be
                    ' destroyed at once; the Icon wrapper is disposed before DestroyIcon releases
                    ' the handle.
                    Dim bm As Bitmap = New Bitmap(ico.Width, ico.Height)
                    Dim gr As Graphics = Graphics.FromImage(bm)
                    gr.DrawIcon(ico, 0, 0)
                    gr.Dispose()
                    ico.Dispose()
                    DestroyIcon(dwIcons)

                    Return bm
                Else
                    log.log(4, "exe: " & wmdProcess.Exe)
                    Return Nothing

                End If
            Catch e As Exception
                log.log(4, "getIcon() exception: " & e.Message)
            End Try

            Return Nothing

        End Function

    End Class

    ''' <summary>
    ''' Integer factor passed to every WidgetFont, so the division result is rounded: a 640-pixel
    ''' side gives 1, a 320-pixel side gives 2, and 480 gives 640/480 = 1.33, stored as 1.
    ''' </summary>
    Dim scale As Integer = 1

    ' -------------------------------------------------------------------------------
    '
    Public Sub LoadWidget(ByVal PathSettingsFile As String)

        ' Every step runs in one Try, so a failure shows a message box and leaves later fields
        ' unset; a missing skin file, for example, leaves updateMgr Nothing and every DrawWidget
        ' call then reports its own error.
        Try

            ' PathSettingsFile = path of the settings file
            SettingsFile = PathSettingsFile

            ' Rotation 0 measures against the screen height, any other rotation against the width.
            If SystemState.DisplayRotation = 0 Then
                scale = 640 / Screen.PrimaryScreen.Bounds.Height
            Else
                'Landscape
                scale = 640 / Screen.PrimaryScreen.Bounds.Width
            End If

            ' Two signature names are tried in turn against unlock.txt; a return of 0 from either
            ' marks the widget unlocked.
            Dim u As WmdUnlockVerification = New WmdUnlockVerification("WMD-WIDGETS", log)
            Dim retVerify As Integer = u.verifySignature(DirWidget & "/unlock.txt", "WMD-WIDGETS")

            If retVerify = 0 Then
                isUnlocked = True
            End If

            u = Nothing

            If Not (isUnlocked) Then

                u = New WmdUnlockVerification("WMD-TASKMANAGER", log)
                retVerify = u.verifySignature(DirWidget & "/unlock.txt", "WMD-TASKMANAGER")

                If retVerify = 0 Then
                    isUnlocked = True
                End If
            End If
            u = Nothing
            ' ----------------------------------------------------------------------------------
            ' Loading of the widget's settings

            ' Settings
            ' -------------------------------- 
            clickIdUp = "UP"
            clickIdDown = "DOWN"

            If isUnlocked Then
                clickIdActivate = "ACTIVATE"
                clickIdExe = "ACTIVATE_EXE"
                clickIdKill = "KILL"
                clickIdMemory = "MEMORY"
            End If

            ' -------------------------------- 
            ' Load some widget parameters in the INI file
            Dim wds As WidgetSettings = New WidgetSettings(DirWidget & "/settings.txt")

            ' debugLevel defaults to "none"; any other value asks the user, and declining still
            ' creates the log at level 0, so log is set on every path through this block.
            Dim sDebugLevel As String = LCase(wds.getSetting("debugLevel", "none"))

            ' Will show as "none" if you set debugLevel = "none", or if this setting is missing.
            If sDebugLevel <> "none" Then
                ' A debug level is set: ask the user whether they really want debug logging.
                Dim yesNo As MsgBoxResult = MsgBox("Debug logging is activated. Do you want to log?" & vbCrLf & "(You can deactivate logging via the settings.txt file)", MsgBoxStyle.YesNo, "WMD-TaskManager")

                If (yesNo = MsgBoxResult.Yes) Then
                    log = Nothing

                    log = New DebugLog(DirWidget & "/Log.txt", 100, sDebugLevel)

                Else
                    log = New DebugLog(DirWidget & "/Log.txt", 100, 0)

                End If

            Else
                ' We are not allowing the user to disable debug messages (for now).
                log = New DebugLog(DirWidget & "/Log.txt", 100, 0)

            End If


            ' Read as text and handed to the UpdateManager at the end of LoadWidget.
            Dim sRefreshRate As String = wds.getSetting("refreshRate", 5)

            ' Lowercased so the lowercased titles and exe names tested in getProcesses match
            ' regardless of case.
            ignoreList = LCase(wds.getSetting("ignoreList", ""))
            dontIgnoreList = LCase(wds.getSetting("dontIgnoreList", ""))

            '   with INI files, you can add your own parameters in adition to the required settings :
            ' ex: Name of the skin folder = color
            DirGfx = BaseDirGfx & "/skins" & "/" & wds.getSetting("skin", "default")

            ' Skin settings come from the folder just selected; each font reads Family, Size,
            ' Color, Style, Outlined and Shadowed keys, with the defaults shown.
            Dim sfntSkinSettings As WidgetSettings = New WidgetSettings(DirGfx & "/skinSettings.txt")
            Dim sfntSkinFamily As String = sfntSkinSettings.getSetting("fntExe.Family", "Verdana")
            Dim sfntSkinSize As String = sfntSkinSettings.getSetting("fntExe.Size", 5)
            Dim sfntSkinColor As String = sfntSkinSettings.getSetting("fntExe.Color", "220,220,220")
            Dim sfntSkinStyle As String = sfntSkinSettings.getSetting("fntExe.Style", "Regular")
            Dim sfntSkinOutlined As String = sfntSkinSettings.getSetting("fntExe.Outlined", "no")
            Dim sfntSkinShadowed As String = sfntSkinSettings.getSetting("fntExe.Shadowed", "no")

            fntExe = New WidgetFont(sfntSkinFamily, _
                                   sfntSkinSize, _
                                   sfntSkinStyle, _
                                   sfntSkinColor, _
                                   scale, sfntSkinOutlined, sfntSkinShadowed)

            sfntSkinFamily = sfntSkinSettings.getSetting("fntTitle.Family", "Verdana")
            sfntSkinSize = sfntSkinSettings.getSetting("fntTitle.Size", 8)
            sfntSkinColor = sfntSkinSettings.getSetting("fntTitle.Color", "255,255,255")
            sfntSkinStyle = sfntSkinSettings.getSetting("fntTitle.Style", "Bold")
            sfntSkinOutlined = sfntSkinSettings.getSetting("fntTitle.Outlined", "no")
            sfntSkinShadowed = sfntSkinSettings.getSetting("fntTitle.Shadowed", "no")

            fntTitle = New WidgetFont(sfntSkinFamily, _
                                   sfntSkinSize, _
                                   sfntSkinStyle, _
                                   sfntSkinColor, _
                                   scale, sfntSkinOutlined, sfntSkinShadowed)

            sfntSkinFamily = sfntSkinSettings.getSetting("fntMemoryPct.Family", "Verdana")
            sfntSkinSize = sfntSkinSettings.getSetting("fntMemoryPct.Size", 6)
            sfntSkinColor = sfntSkinSettings.getSetting("fntMemoryPct.Color", "255,255,255")
            sfntSkinStyle = sfntSkinSettings.getSetting("fntMemoryPct.Style", "Regular")
            sfntSkinOutlined = sfntSkinSettings.getSetting("fntMemoryPct.Outlined", "yes")
            sfntSkinShadowed = sfntSkinSettings.getSetting("fntMemoryPct.Shadowed", "no")

            fntMemoryPct = New WidgetFont(sfntSkinFamily, _
                                   sfntSkinSize, _
                                   sfntSkinStyle, _
                                   sfntSkinColor, _
                                   scale, sfntSkinOutlined, sfntSkinShadowed)

            ' The lowercased text is converted to Boolean, so the setting must read true or false
            ' in any case; the default True becomes "true".
            showMemory = LCase(sfntSkinSettings.getSetting("showMemory", True))

            Dim sBG As String = sfntSkinSettings.getSetting("background", "background.png")
            ' The background image sets the widget's size and is the surface the WidgetManager
            ' draws on.
            BGApp = New Bitmap(DirGfx & "/" & sBG)

            ' Create your WidgetManager
            ' --------------------------- 

            WidthWidget = BGApp.Width
            HeightWidget = BGApp.Height

            widgetMgr = New WidgetManager(BGApp, False)

            imgDefaultIcon = New Bitmap(DirGfx & "/defaultIcon.png")

            imgUp = New Bitmap(DirGfx & "/up.png")
            imgDown = New Bitmap(DirGfx & "/down.png")
            imgUpDisabled = New Bitmap(DirGfx & "/upDisabled.png")
            imgDownDisabled = New Bitmap(DirGfx & "/downDisabled.png")
            imgKill = New Bitmap(DirGfx & "/kill.png")
            imgMemory = New Bitmap(DirGfx & "/memory.png")

            ' Example: width 420 with 32-pixel kill and arrow images gives textWidth 420-20-32-32
            ' = 336, kill column at 420-32-10-32 = 346 and arrow column at 420-32-5 = 383.
            textWidth = WidthWidget - 20 - imgKill.Width - imgUp.Width

            imgKillPos = (WidthWidget - imgKill.Width - 10 - imgUp.Width)
            imgUpDownPos = (WidthWidget - imgUp.Width) - 5

            ' Row height measured as one title line plus one exe line, matching the two showTextAt
            ' calls per row.
            textheight = widgetMgr.getTextHeight("XXX", fntTitle) + widgetMgr.getTextHeight("XXX", fntExe)

            ' Example: a 40-pixel row and a 32-pixel kill image give an offset of 4, centring the
            ' button on the row.
            imgKillOffset = (textheight - imgKill.Height) / 2

            ' Example: height 240 with a 32-pixel arrow puts the down arrow at 240-5-32 = 203.
            imgDownY = HeightWidget - 5 - imgDown.Height

            ' Centres the gauge between the top margin and the bottom of the down arrow: with
            ' imgDownY 203, 32-pixel arrows and a 48-pixel gauge, (203+5+32-48)/2 = 96.
            imgMemoryY = (imgDownY + 5 + imgUp.Height - imgMemory.Height) / 2

            textMemoryY = imgMemoryY + (imgMemory.Height - widgetMgr.getTextHeight("99", fntMemoryPct)) / 2

            noRunningTxt = "No running user applications."
            noRunningWidth = widgetMgr.getTextWidth(noRunningTxt, fntExe)

            ' The message is centred in the area left of the right-hand column, and vertically in
            ' the full height.
            noRunningX = (WidthWidget - noRunningWidth - imgMemory.Width) / 2
            noRunningY = (HeightWidget - widgetMgr.getTextHeight(noRunningTxt, fntExe)) / 2

            updateMgr = New UpdateManager(sRefreshRate, 0)

            ' Seeds the paging stack with the first page start, 0.
            pageStartStack.Push(nextItemIndex)

        Catch LoadError As Exception
            MsgBox("LoadWidget() error: " & LoadError.Message, MsgBoxStyle.Critical, "Error")
        End Try

    End Sub

    ' -------------------------------------------------------------------------------

    Public Sub DrawWidget(ByRef g As Graphics, ByVal Name As String, ByVal Position As Rectangle, ByVal IA As ImageAttributes, ByVal Inflate As Single)

        Try

            ' When canUpdate refuses, the previously built image is only drawn again at the end.
            If updateMgr.canUpdate(forceRefresh, Nothing) Then

                updateMgr.setUpdating(True)

                ' Clear the list of clickable areas - this is important on the PocketDial animationm (at least).
                widgetMgr.clearClickAreas()

                ' ----------------------------------------------------------------------------------
                ' Widget drawing
                ' Blend the widget and the background and show the result
                widgetMgr.drawBackground(IA, AddressOf handleClick, Position)

                forceRefresh = False
                lastTime = Now


                ' Vertical cursor for the rows, advanced by the two showTextAt calls.
                Dim yPos As Integer = MARGIN

                Dim i As Integer

                ' 1-based row number on this page, appended to click ids so each row's areas get
                ' distinct ids.
                Dim ItemCount = 1


                ' -------------------------------- 
                ' MODULE YOUR OWN CODE HERE

                'Display all the running processes -   

                Dim maxedOut As Boolean = False

                ' A fresh enumeration each repaint, so page indices refer to the current list and
                ' shift if processes start or exit between draws.
                Dim procs As ArrayList = getProcesses()

                numberOfItemsDisplayed = 0
                ' Captures this page's start before the loop advances nextItemIndex.
                Dim nextStartIndex = nextItemIndex

                If procs.Count > 0 Then
                    ' The loop visits every remaining process but stops drawing once one row does
                    ' not fit; maxedOut stays True for the rest. If rows advanced 42 pixels with
                    ' textheight 40 and height 240, rows start at 5, 47, 89, 131 and 173 (173+40 =
                    ' 213 < 240), and the next at 215 fails, giving five rows.
                    For i = nextItemIndex To procs.Count - 1

                        If maxedOut = False And (yPos + textheight) < HeightWidget Then

                            numberOfItemsDisplayed = numberOfItemsDisplayed + 1

                            Dim p As MyProcess = CType(procs(i), MyProcess)

                            Dim yPosHere As Integer = yPos

                            ' A new bitmap per row, disposed right after drawing unless it is the
                            ' shared default icon.
                            Dim ico As Bitmap = p.getIcon()

                            If ico Is Nothing Then
                                ico = imgDefaultIcon
                            End If

                            log.log(4, "Get icon succeeded")

                            ' Icon area id is the activate id plus "_Icon" and the row number,
                            ' carrying the title that handleClick passes to AppActivate.
                            widgetMgr.showImageAt(ico, MARGIN, yPos, imgDefaultIcon.Width, imgDefaultIcon.Height, clickIdActivate & "_Icon" & ItemCount, p.title)
                            If Not ico Is imgDefaultIcon Then ico.Dispose()

                            yPos = widgetMgr.showTextAt(p.title, fntTitle, 7 + imgDefaultIcon.Width, yPos, textWidth - imgDefaultIcon.Width, 1, True, clickIdActivate & ItemCount, p.title)

                            yPos = widgetMgr.showTextAt("(" & p.exe & ")", fntExe, 10 + imgDefaultIcon.Width, yPos, textWidth - imgDefaultIcon.Width, 1, True, clickIdExe & ItemCount, p.title)

                            If isUnlocked Then
                                ' The kill area's info is the MyProcess itself, which handleClick
                                ' casts back and kills.
                                widgetMgr.showImageAt(imgKill, imgKillPos, yPosHere + imgKillOffset, clickIdKill & ItemCount, p)
                            End If

                            ItemCount = ItemCount + 1

                            'Get next item
                            nextItemIndex = nextItemIndex + 1

                            ' SPACING is added only while showTextAt returns a non-negative y.
                            If yPos > -1 Then
                                yPos = yPos + SPACING
                            End If
                        Else
                            If maxedOut = False Then
                                'We ran out of room - stop adding
                                maxedOut = True
                            End If
                        End If



                    Next
                Else
                    Try
                        ' Drawing errors for the empty-list message are swallowed so the arrows
                        ' and gauge are still drawn.
                        widgetMgr.showTextAt(noRunningTxt, fntExe, noRunningX, noRunningY, noRunningWidth, 2, False, "", Nothing)

                    Catch ex As Exception
                    End Try
                End If

                pageStartIndex = nextStartIndex

                '
                'Do up/down proximity
                '
                If maxedOut Then
                    ' The down arrow carries nextItemIndex, the index of the first process not
                    ' drawn, which handleClick uses as the next page start.
                    widgetMgr.showImageAt(imgDown, imgUpDownPos, imgDownY, clickIdDown, nextItemIndex)
                Else
                    widgetMgr.showImageAt(imgDownDisabled, imgUpDownPos, imgDownY, "", Nothing)
                End If


                ' Up is enabled only when the page drawn does not start at the first process.
                If (pageStartIndex > 0) Then
                    Try
                        widgetMgr.showImageAt(imgUp, imgUpDownPos, MARGIN, clickIdUp, Nothing)

                    Catch ex As Exception
                    End Try
                Else
                    widgetMgr.showImageAt(imgUpDisabled, imgUpDownPos, MARGIN, "", Nothing)
                End If
                '
                'Show the memory available
                '
                If showMemory Then

                    widgetMgr.showImageAt(imgMemory, imgUpDownPos, imgMemoryY, clickIdMemory, Nothing)

                    'Displays the percentage of memory in use

                    Dim st As MEMORYSTATUS = New MEMORYSTATUS()

                    GlobalMemoryStatus(st)

                    Dim totalMeg As Double = st.dwTotalPhys / 1024 / 1024

                    Dim availMeg As Double = st.dwAvailPhys / 1024 / 1024

                    ' Example: 128 MB total and 32 MB available give (128-32)*100/128 = 75, shown
                    ' as "75%".
                    Dim pct As Integer = (totalMeg - availMeg) * 100 / totalMeg

                    Dim pctStr As String = pct & "%"
                    Dim pctWidth As Integer = widgetMgr.getTextWidth(pctStr, fntMemoryPct)

                    'Center the text
                    Dim textXPos As Integer = (imgMemory.Width - pctWidth) / 2

                    widgetMgr.showTextAt(pctStr, fntMemoryPct, imgUpDownPos + textXPos, textMemoryY, pctWidth, 1, True, clickIdMemory, Nothing)

                End If

                ' Undo the advance made while drawing, so a redraw without paging starts again at
                ' the first item of this page. This must come after the down arrow above has
                ' captured the advanced index.
                nextItemIndex = pageStartIndex

                ' Locked mode adds a footer line centred horizontally just above the bottom
                ' margin.
                If isUnlocked = False Then
                    Dim lStartX As Integer = (WidthWidget - widgetMgr.getTextWidth("Visit http://widgethome.example", fntExe)) / 2
                    widgetMgr.showTextAt("Visit http://widgethome.example", fntExe, lStartX, HeightWidget - MARGIN - widgetMgr.getTextHeight("XXX", fntExe), textWidth, 3, False, "", Nothing)
                End If


                updateMgr.setUpdating(False)

            End If

            ' Runs on every call, repainted or not, copying the current image to the host's
            ' Graphics at Position.
            If Not (widgetMgr Is Nothing) Then

                widgetMgr.drawWidget(g, Position)

            End If

        Catch DrawError As Exception
            MsgBox("DrawWidget() error: " & DrawError.Message, MsgBoxStyle.Critical, "Error")
        End Try

    End Sub


    ' -------------------------------------------------------------------------------
    Public Sub DisposeWidget()

        ' Each bitmap is disposed only if LoadWidget got far enough to create it.
        Try

            ' Dispose used memory

            If Not (imgUp Is Nothing) Then
                imgUp.Dispose()
                imgUp = Nothing
            End If
            If Not (imgUpDisabled Is Nothing) Then
                imgUpDisabled.Dispose()
                imgUpDisabled = Nothing
            End If

            If Not (imgDown Is Nothing) Then
                imgDown.Dispose()
                imgDown = Nothing
            End If
            If Not (imgDownDisabled Is Nothing) Then
                imgDownDisabled.Dispose()
                imgDownDisabled = Nothing
            End If

            If Not (imgKill Is Nothing) Then
                imgKill.Dispose()
                imgKill = Nothing
            End If
            ' The gauge, default icon and background are disposed in one pass.
            For Each img As Bitmap In {imgMemory, imgDefaultIcon, BGApp}
                If Not (img Is Nothing) Then img.Dispose()
            Next

        Catch DisposeError As Exception
            MsgBox("DisposeWidget() error: " & DisposeError.Message, MsgBoxStyle.Critical, "Error")
        End Try

    End Sub

    ' -------------------------------------------------------------------------------
    Public Sub ClickOnWidget(ByVal Position As Rectangle, ByVal PointMouse As Point)

        Try

            ' The WidgetManager finds the area under the point and calls handleClick; forceRefresh
            ' is then set so the next DrawWidget rebuilds the image even if no area was hit.
            widgetMgr.onClick(PointMouse)

            'We pass the x,y down to the WidgetMgr so it can make the individual determination
            'of what item was clicked on.

            forceRefresh = True

        Catch ClickError As Exception
            MsgBox("ClickOnWidget() error: " & ClickError.Message, MsgBoxStyle.Critical, "Error")
        End Try

    End Sub


    ' -------------------------------------------------------------------------------
    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        'Returns the width or height of the widget - used to set the default
        'widget height and width when added to PocketDial.

        Try

            ' Case-insensitive; any other string falls through and the function returns 0.
            Select Case WidthHeight.ToLower

                Case "width"
                    Return WidthWidget

                Case "height"
                    Return HeightWidget

            End Select

        Catch DimensionError As Exception
            MsgBox("GetDimension() error: " & DimensionError.Message, MsgBoxStyle.Critical, "Error")
        End Try

    End Function


    ''' <summary>
    ''' Writes the paging stack to the log, top entry first, since Stack.ToArray returns items in
    ''' pop order.
    ''' </summary>
    Public Sub logQueue()
        Dim aStack As Integer() = pageStartStack.ToArray


        Dim stackStr As String = ""

        For Each a As Integer In aStack
            stackStr = stackStr & a & ", "

        Next

        log.log(4, "Queue: " & stackStr)

    End Sub

    ''' <summary>
    ''' Builds the list DrawWidget pages through, one MyProcess per admitted process, in enumeration
    ''' order.
    ''' </summary>
    Public Function getProcesses() As ArrayList

        Dim p() As PROCESSENTRY32.WMDProcess

        Dim retArray As New ArrayList
        Dim numProcs As Integer = 0

        Try
            p = PROCESSENTRY32.WMDProcess.GetProcesses()

            For Each pr As PROCESSENTRY32.WMDProcess In p

                ' Any exception here or below ends the scan, and the items gathered so far are
                ' still returned. A process left out of the list is disposed at the end.
                Dim listed As Integer = retArray.Count
                Dim pp As Process = Process.GetProcessById(pr.ProcessId)

                ' A windowed process is admitted when its caption is not blank and neither caption
                ' nor exe name is found in ignoreList; comparing InStr with False means "not
                ' found", since False converts to 0.
                If pp.MainWindowHandle <> 0 Then

                    Dim windowTitle As String = getWindowTitle(pp.MainWindowHandle)

                    If Trim(windowTitle) <> "" And False = InStr(ignoreList, LCase(windowTitle)) And _
                      False = InStr(ignoreList, LCase(pr.ProcessName)) Then

                        retArray.Add(New MyProcess(pr.ProcessName, "", windowTitle, pr, pp, log))

                    End If

                Else
                    'If there is no window, include the exe if it is in the dontIgnoreList (not on the ignoreList either case)
                    Dim windowTitleLC As String = LCase(Trim(getWindowTitle(pp.MainWindowHandle)))
                    ' For a windowless process the caption is normally blank, so the exe name
                    ' stands in as the lowercased title.
                    Dim exeLc As String = LCase(pr.ProcessName)

                    If windowTitleLC = "" Then
                        windowTitleLC = exeLc
                    End If

                    ' InStr looks for the name inside the whole list text: with dontIgnoreList
                    ' "sync,backup", exe "sync" gives 1 and is admitted unless ignoreList also
                    ' contains it.
                    If InStr(dontIgnoreList, windowTitleLC) > 0 Or InStr(dontIgnoreList, exeLc) > 0 Then
                        If Trim(windowTitleLC) <> "" And False = InStr(ignoreList, LCase(windowTitleLC)) And _
                                              False = InStr(ignoreList, LCase(pr.ProcessName)) Then

                            retArray.Add(New MyProcess(pr.ProcessName, "", windowTitleLC, pr, pp, log))

                        End If

                    Else
                        log.log(4, "None window exe ignored: " & exeLc)
                    End If
                End If

                ' A Process not added to the list is disposed; listed ones keep theirs for kill.
                If retArray.Count = listed Then pp.Dispose()
            Next

            Return retArray

        Catch ex As Exception
            log.log(4, "Exception getting processes list: " & ex.Message)
        End Try

        Return retArray

    End Function

    ''' <summary>
    ''' Sizes the buffer to the caption length plus one for the terminator; a window without text
    ''' yields an empty string.
    ''' </summary>
    Function getWindowTitle(ByVal hwnd As System.IntPtr) As String

        Dim length As Integer = GetWindowTextLength(hwnd)
        Dim sb As StringBuilder = New StringBuilder(length + 1)
        GetWindowText(hwnd, sb, sb.Capacity)

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Dispatches on the click id registered during drawing; returns True when an action ran, False
    ''' for unknown ids or when an action throws (the message is logged).
    ''' </summary>
    Public Function handleClick(ByVal id As String, ByVal info As ClickInfo, ByVal rect As Rectangle) As Boolean

        Try

            ' The prefix also matches the exe-line and "_Icon" ids, so icon, title and exe line
            ' all activate the window whose title was stored as info.
            If id.StartsWith("ACTIVATE") Then
                Dim itemExeToActivate As String = info.getInfo()
                AppActivate(itemExeToActivate)

                Return True
            End If

            If id.StartsWith("KILL") Then
                Dim p As Widget.MyProcess = info.getInfo()

                p.kill()

                forceRefresh = True
                Return True
            End If

            If id.StartsWith("MEMORY") Then
                ' Starts the control panel process with that argument, then forces a repaint.
                System.Diagnostics.Process.Start("ctlpnl", "cplmain.cpl,4")

                forceRefresh = True
                Return True
            End If

            ' DOWN pushes the current page start and jumps to the index stored with the arrow.
            ' Trace with pages at 0, 5 and 10: the stack goes 0 (from LoadWidget), then 0,0 after
            ' the first DOWN and 5,0,0 after the second, and two UP clicks pop 5 and then 0.
            If id = "DOWN" Then
                direction = DIRECTION_DOWN
                Dim index As Integer = info.getInfo()

                pageStartStack.Push(pageStartIndex)

                nextItemIndex = index


                forceRefresh = True
                Return True
            End If
            If id = "UP" Then
                direction = DIRECTION_UP

                Try
                    ' Popping an empty stack throws, and the catch falls back to the first page.
                    nextItemIndex = pageStartStack.Pop
                Catch e As Exception
                    nextItemIndex = 0
                End Try

                forceRefresh = True
                Return True
            End If
        Catch e As Exception
            log.log(4, "Click handler exception: " & e.Message)
            Return False
        End Try

        ' Reached when the id matches none of the known prefixes or values.
        Return False

    End Function

End Class
