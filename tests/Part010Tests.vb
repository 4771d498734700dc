''' <summary>
''' Exercises the EvriTo widget through the Host helpers: each test loads it, draws it so its tap
''' areas exist, then taps coordinates and reads private fields back to check state. Items are built
''' only when the widget is unlocked, so the locked test expects an empty list. The unlocked tests
''' seed device state, stored settings or the registry before loading. A tap that launches a program
''' completes on its own, so that test polls for the program's side effect instead of checking right
''' away.
''' </summary>
Public Class Part010Tests
    <Fact>
    Public Sub LockedItShowsOnlyWhereToUnlock()
        Dim info As Object = Host.Load("EvriTo")
        Host.Draw(info)
        Assert.Equal(0, Host.GetField(info, "infoItems").Count)
    End Sub

    <Fact>
    Public Sub ArrowsStepThroughTheItemsSkippingEmptyOnes()
        ' Unread SMS count that the first item reports as "Number of unread SMS: 3".
        Host.DeviceState("MessagingSmsUnread=3")
        Stores.PimStore()
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("ControlPanel\Owner").SetValue("Name", "Ann Example")
        Dim info As Object = Host.Load("EvriTo", unlocked:=True)
        Dim items As ArrayList = Host.GetField(info, "infoItems")
        ' Five entries where items 1 and 4 are "next" separators, which the arrows must step over.
        Assert.Equal(5, items.Count)
        Assert.Equal("Messages|Number of unread SMS: 3", items(0).getText())
        Assert.Equal("next", items(1).getText())
        Assert.Equal("Owner|Ann Example", items(2).getText())
        Assert.Equal("next", items(4).getText())
        Host.Draw(info)
        ' Right arrow at x = 360 - 5 - 12 = 343; from item 0 it lands on 2, past the separator at
        ' 1.
        Host.Tap(info, 360 - 5 - 12, 45)
        Host.Draw(info)
        Assert.Equal(2, Host.GetField(info, "currentItem"))
        ' Left arrow at x = 5 + 12 = 17 steps back from 2 to 0, again over the separator.
        Host.Tap(info, 5 + 12, 45)
        Host.Draw(info)
        Assert.Equal(0, Host.GetField(info, "currentItem"))
    End Sub

    <Fact>
    Public Sub UnlockedWithNoItemsItDrawsWithoutAnError()
        Stores.WithSettings("EvriTo", {"numInfoItems=0"}, Sub() Assert.Empty(Host.MessageBoxes(Sub() Host.Draw(Host.Load("EvriTo", unlocked:=True)))))
    End Sub

    <Fact>
    Public Sub ATapStartsTheItemsProgramWithItsArguments()
        ' A unique temp path, so a file left from an earlier run cannot make the test pass.
        Dim touched As String = Path.Combine(Path.GetTempPath(), "evrito-" & Guid.NewGuid().ToString("N"))
        ' The text after the semicolon in exe1 is passed to the program as its argument, so touch
        ' creates the file.
        Stores.WithSettings("EvriTo", {"numInfoItems=1", "infoItem1=Now, SystemState.Date", "exe1=/usr/bin/touch;" & touched},
                            Sub()
                                Dim info As Object = Host.Load("EvriTo", unlocked:=True)
                                Host.Draw(info)
                                Host.Tap(info, 40, 10)
                            End Sub)
        ' The launched program runs independently, so poll for up to five seconds before
        ' asserting.
        Dim until As Date = Now.AddSeconds(5)
        Do Until IO.File.Exists(touched) Or Now > until
            Threading.Thread.Sleep(50)
        Loop
        Assert.True(IO.File.Exists(touched))
    End Sub
End Class
