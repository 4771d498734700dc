Imports WMDAndrokkidLib.wmdsoft.androkkid.widget

Public Class LibraryTests
    Private ReadOnly font As New WidgetFont("DejaVu Sans", 9, "Regular", "255,255,255", 1)

    <Fact>
    Public Sub TextWrapsToTheWidthKeepsToMaxLinesAndSaysWhenItDoesNotFit()
        Dim manager As New WidgetManager(New Bitmap(200, 60), False)
        Dim lineHeight As Integer = manager.showTextAt("a", font, 0, 0, 200) - 0
        Assert.Equal(10 + 2 * lineHeight, manager.showTextAt("one two three four five six seven eight", font, 0, 10, 80, 2))
        Assert.Equal(10 + 3 * lineHeight, manager.showTextAt("one" & vbCrLf & "two" & vbCrLf & "three", font, 0, 10, 80, 5, True))
        Assert.Equal(-1, manager.showTextAt("no room", font, 0, 60 - lineHeight + 1, 200))
        Assert.Equal(60, manager.showTextAt("just fits", font, 0, 60 - lineHeight, 200))
    End Sub

    <Fact>
    Public Sub ATapReachesTheHandlerWithTheTopmostAreaUnderItThroughThePosition()
        Dim manager As New WidgetManager(New Bitmap(100, 100), False)
        Dim taps As New List(Of String)
        manager.drawBackground(Nothing, Function(id, info, rect)
                                            taps.Add(id & ":" & CStr(info.getInfo()) & ":" & rect.X)
                                            Return True
                                        End Function)
        Assert.Equal(50, manager.showImageAt(New Bitmap(40, 40), 10, 10, "UNDER", "u"))
        manager.showImageAt(New Bitmap(20, 20), 20, 20, "OVER", "o")
        manager.showImageAt(New Bitmap(20, 20), 60, 60, "", "none")
        manager.drawWidget(Graphics.FromImage(New Bitmap(300, 300)), New Rectangle(100, 100, 200, 200))
        Assert.True(manager.onClick(New Point(100 + 2 * 25, 100 + 2 * 25)))
        Assert.True(manager.onClick(New Point(100 + 2 * 12, 100 + 2 * 45)))
        Assert.False(manager.onClick(New Point(100 + 2 * 65, 100 + 2 * 65)))
        Assert.False(manager.onClick(New Point(50, 50)))
        Assert.Equal({"OVER:o:20", "UNDER:u:10"}, taps)
        manager.drawBackground(Nothing, Nothing)
        Assert.False(manager.onClick(New Point(100 + 2 * 25, 100 + 2 * 25)))
    End Sub

    <Fact>
    Public Sub UpdatesComeWhenForcedOrDueAndNeverWhileUpdating()
        Dim manager As New UpdateManager(1, 0)
        Assert.True(manager.canUpdate(False, Nothing))
        Assert.False(manager.canUpdate(False, Nothing))
        Assert.True(manager.canUpdate(True, Nothing))
        manager.setUpdating(True)
        Assert.False(manager.canUpdate(True, Nothing))
        manager.setUpdating(False)
        Threading.Thread.Sleep(1100)
        Assert.True(manager.canUpdate(False, Nothing))
        Assert.False(New UpdateManager(60, 2).canUpdate(False, Nothing))
    End Sub
End Class
