Imports WMDAndrokkidLib.wmdsoft.androkkid.widget

''' <summary>
''' Each test builds its own manager on an in-memory bitmap, with no widget loaded.
''' </summary>
Public Class LibraryTests
    Private ReadOnly font As New WidgetFont("DejaVu Sans", 9, "Regular", "255,255,255", 1)

    <Fact>
    Public Sub TextWrapsToTheWidthKeepsToMaxLinesAndSaysWhenItDoesNotFit()
        Dim manager As New WidgetManager(New Bitmap(200, 60), False)
        ' One line drawn at y 0 returns the y below it, which is the height of one line.
        Dim lineHeight As Integer = manager.showTextAt("a", font, 0, 0, 200) - 0
        ' The eight words need more than two lines at 80 pixels, so the cap of 2 stops them at 10
        ' + 2 lines.
        Assert.Equal(10 + 2 * lineHeight, manager.showTextAt("one two three four five six seven eight", font, 0, 10, 80, 2))
        Assert.Equal(10 + 2 * lineHeight, manager.showTextAt("one two three four five six seven eight", font, 0, 10, 80, 2, True))
        ' The breaks give three lines, under the cap of 5, so 10 + 3 lines.
        Assert.Equal(10 + 3 * lineHeight, manager.showTextAt("one" & vbCrLf & "two" & vbCrLf & "three", font, 0, 10, 80, 5, True))
        ' Starting one pixel too low for a whole line in the 60-pixel bitmap gives -1, not a y.
        Assert.Equal(-1, manager.showTextAt("no room", font, 0, 60 - lineHeight + 1, 200))
        ' Starting one line above the bottom ends exactly at 60 and still counts as fitting.
        Assert.Equal(60, manager.showTextAt("just fits", font, 0, 60 - lineHeight, 200))
    End Sub

    <Fact>
    Public Sub ATapReachesTheHandlerWithTheTopmostAreaUnderItThroughThePosition()
        Dim manager As New WidgetManager(New Bitmap(100, 100), False)
        Dim taps As New List(Of String)
        ' The second argument is the tap handler; it records id, info and the area's x, and
        ' accepts the tap.
        manager.drawBackground(Nothing, Function(id, info, rect)
                                            taps.Add(id & ":" & CStr(info.getInfo()) & ":" & rect.X)
                                            Return True
                                        End Function)
        ' 50 is 10 + 40, the far edge of the image.
        Assert.Equal(50, manager.showImageAt(New Bitmap(40, 40), 10, 10, "UNDER", "u"))
        manager.showImageAt(New Bitmap(20, 20), 20, 20, "OVER", "o")
        manager.showImageAt(New Bitmap(20, 20), 60, 60, "", "none")
        ' The 100 by 100 bitmap is drawn at (100,100) into 200 by 200, so a screen point maps back
        ' by subtracting 100 and halving.
        manager.drawWidget(Graphics.FromImage(New Bitmap(300, 300)), New Rectangle(100, 100, 200, 200))
        ' Bitmap point (25,25) is inside both UNDER and OVER; only OVER, added last, is expected
        ' to be handled.
        Assert.True(manager.onClick(New Point(100 + 2 * 25, 100 + 2 * 25)))
        ' (12,45) is inside UNDER but not OVER.
        Assert.True(manager.onClick(New Point(100 + 2 * 12, 100 + 2 * 45)))
        ' (65,65) hits only the image with an empty id, and the tap is refused.
        Assert.False(manager.onClick(New Point(100 + 2 * 65, 100 + 2 * 65)))
        ' (50,50) lies outside the drawn rectangle.
        Assert.False(manager.onClick(New Point(50, 50)))
        Assert.Equal({"OVER:o:20", "UNDER:u:10"}, taps)
        manager.drawBackground(Nothing, Nothing)
        ' With the handler cleared, a tap on OVER is refused.
        Assert.False(manager.onClick(New Point(100 + 2 * 25, 100 + 2 * 25)))
    End Sub

    <Fact>
    Public Sub UpdatesComeWhenForcedOrDueAndNeverWhileUpdating()
        Dim manager As New UpdateManager(1, 0)
        ' The first unforced call is allowed; the same call right after is not.
        Assert.True(manager.canUpdate(False, Nothing))
        Assert.False(manager.canUpdate(False, Nothing))
        Assert.True(manager.canUpdate(True, Nothing))
        manager.setUpdating(True)
        ' While updating, even a forced call is refused.
        Assert.False(manager.canUpdate(True, Nothing))
        manager.setUpdating(False)
        ' Just over a second later an unforced update is allowed again.
        Threading.Thread.Sleep(1100)
        Assert.True(manager.canUpdate(False, Nothing))
        Assert.False(New UpdateManager(60, 2).canUpdate(False, Nothing))
    End Sub
End Class

Public Class LibrarySettingsLogAndUnlockTests
    <Fact>
    Public Sub SettingsGiveValuesOrDefaultsAndYesNoAsBooleans()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, {"Skin = dark", "showMemory=Yes", "maxDays=5", "empty="})
        Dim settings As New WidgetSettings(file)
        ' Skin = dark is found as skin, with the spaces trimmed.
        Assert.Equal("dark", settings.getSetting("skin", "default"))
        Assert.True(CBool(settings.getSetting("showMemory", "no")))
        Assert.Equal(5, CInt(settings.getSetting("maxDays", 7)))
        ' An empty value is returned as empty, not replaced by the default.
        Assert.Equal("", settings.getSetting("empty", "x"))
        Assert.Equal("7", settings.getSetting("missing", 7))
        Dim shown As Boolean = settings.getSetting("missing", "no")
        Assert.False(shown)
        ' With no file, the default YES comes back as the string True.
        Assert.Equal("True", New WidgetSettings(file & ".none").getSetting("any", "YES"))
        settings.addSetting("maxDays", "3")
        settings.addSetting("London|UK", "London")
        Assert.Equal("3", settings.getSetting("maxDays", 7))
        Assert.Equal("London", settings.getSetting("London|UK", ""))
        settings.clearSettings()
        Assert.Equal("default", settings.getSetting("skin", "default"))
    End Sub

    <Fact>
    Public Sub TheLogWritesOnlyWithinItsLevel()
        Dim file As String = Path.GetTempFileName()
        ' Level 1 writes error messages but not debug ones; the second argument bounds the lines
        ' kept.
        Dim errors As New DebugLog(file, 100, "1")
        Assert.True(errors.isLogging)
        Assert.Equal("", errors.log(DebugLog.LOG_DEBUG, "detail"))
        Assert.EndsWith("failed", errors.log(DebugLog.LOG_ERROR, "failed"))
        Assert.Single(IO.File.ReadAllLines(file))
        Dim off As New DebugLog(file, 100, "none")
        Assert.False(off.isLogging)
        Assert.Equal("", off.log(DebugLog.LOG_ERROR, "failed"))
        ' With a bound of 2, three writes leave only the newest two lines.
        Dim kept As New DebugLog(file, 2, "4")
        For i As Integer = 1 To 3
            kept.log(4.0F, "line " & i)
        Next
        Assert.Equal(2, IO.File.ReadAllLines(file).Length)
        Assert.EndsWith("line 3", IO.File.ReadAllLines(file)(1))
    End Sub

    <Fact>
    Public Sub TheUnlockCheckGivesEachRefusalItsCode()
        Dim check As New WmdUnlockVerification("WMD-WIDGETS", Nothing)
        Dim file As String = Path.GetTempFileName()
        Dim signature As String = Convert.ToBase64String(New Byte(127) {})
        ' Writes the text as the unlock file and returns its code for WMD-AGENDA.
        Dim code = Function(text As String) As UnlockErrorCode
                       IO.File.WriteAllText(file, text)
                       Return check.verifySignature(file, "WMD-AGENDA")
                   End Function
        Assert.Equal(UnlockErrorCode.VerificationError, CType(check.verifySignature(file & ".missing", "WMD-AGENDA"), UnlockErrorCode))
        ' The same fields split by a bare LF fail as VerificationError; the lines below use CRLF
        ' and each gets the code of its one bad field.
        Assert.Equal(UnlockErrorCode.VerificationError, code("dummy|WMD-AGENDA|1/1/2999" & vbLf & signature))
        Assert.Equal(UnlockErrorCode.InvalidDeviceId, code("phone-1|WMD-AGENDA|1/1/2999" & vbCrLf & signature))
        Assert.Equal(UnlockErrorCode.WrongWidgetName, code("dummy|WMD-CLOCK|1/1/2999" & vbCrLf & signature))
        Assert.Equal(UnlockErrorCode.DateInvalid, code("dummy|WMD-AGENDA|1/1/2000" & vbCrLf & signature))
        ' Two widget names in the name field give Invalid rather than WrongWidgetName.
        Assert.Equal(UnlockErrorCode.Invalid, code("dummy|WMD-AGENDA,WMD-CLOCK|1/1/2999" & vbCrLf & signature))
    End Sub
End Class
