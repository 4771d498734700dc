Imports System.Reflection

Public Class Part001Tests
    ''' <summary>
    ''' Expected colours at pixel (10, 10) when the state file says the radio is powered on and off.
    ''' </summary>
    Private Shared ReadOnly BluetoothOn As Color = Color.FromArgb(&H1E, &H6E, &HE6)
    Private Shared ReadOnly BluetoothOff As Color = Color.FromArgb(&H77, &H77, &H77)

    <Fact>
    Public Sub TileFollowsTheRadioAndATapBehindTheCheckFlipsIt()
        Dim state As String = Host.DeviceState("BluetoothStatePowerOn=False")
        ' The tile is loaded with unlocked:=True so the tap at (36, 36) gets past the unlock check
        ' and reaches the toggle.
        Dim tile As Object = Host.Load("WMDBTToggle", unlocked:=True)
        Assert.True(Host.Near(Host.Draw(tile).GetPixel(10, 10), BluetoothOff))
        Host.Tap(tile, 36, 36)
        Assert.Contains("BluetoothStatePowerOn=True", IO.File.ReadAllText(state))
        Assert.True(Host.Near(Host.Draw(tile).GetPixel(10, 10), BluetoothOn))
        ' Rewriting the state file with no tap must turn the tile back to the off colour on the
        ' next draw.
        Host.DeviceState("BluetoothStatePowerOn=False")
        Assert.True(Host.Near(Host.Draw(tile).GetPixel(10, 10), BluetoothOff))
    End Sub

    <Fact>
    Public Sub ALockedTapOnlyShowsWhereToUnlock()
        Dim state As String = Host.DeviceState("BluetoothStatePowerOn=False")
        Dim tile As Object = Host.Load("WMDBTToggle")
        Host.Draw(tile)
        ' Every message-box text raised during the tap is captured; while locked there must be
        ' exactly one, and the state file must still say False.
        Dim texts As List(Of String) = Host.MessageBoxes(Sub() Host.Tap(tile, 36, 36))
        Assert.StartsWith("Please visit", Assert.Single(texts))
        Assert.Contains("BluetoothStatePowerOn=False", IO.File.ReadAllText(state))
    End Sub

    <Fact>
    Public Sub TheUnlockCheckGivesEachRefusalItsCode()
        ' The widget's nested verification type is loaded by reflection and built with the same
        ' product name the checks below pass in.
        Dim type As Type = Assembly.LoadFrom(Path.Combine(Host.Widgets, "WMDBTToggle", "WMDBTToggle.dll")).GetType("WMDBTToggle.Widget+WmdUnlockVerification")
        Dim check As Object = Activator.CreateInstance(type, "WMD-BTTOGGLE")
        Dim file As String = Path.GetTempFileName()
        Dim signature As String = Convert.ToBase64String(New Byte(127) {})
        ' Overwrites the same temporary file for each case, then returns the late-bound
        ' verifySignature result for it.
        Dim code = Function(text As String) As Integer
                       IO.File.WriteAllText(file, text)
                       Return check.verifySignature(file, "WMD-BTTOGGLE")
                   End Function
        Assert.Equal(4, check.verifySignature(file & ".missing", "WMD-BTTOGGLE"))
        ' A missing file gives 4, and so does a line ended by LF alone; each later case changes
        ' one field of a CRLF line that otherwise returns 5.
        Assert.Equal(4, code("dummy|WMD-BTTOGGLE|1/1/2999" & vbLf & signature))
        ' Against that line, phone-1 in the first field gives 1, WMD-AGENDA in the second gives 2
        ' and a 2000 expiry gives 3.
        Assert.Equal(1, code("phone-1|WMD-BTTOGGLE|1/1/2999" & vbCrLf & signature))
        Assert.Equal(2, code("dummy|WMD-AGENDA|1/1/2999" & vbCrLf & signature))
        Assert.Equal(3, code("dummy|WMD-BTTOGGLE|1/1/2000" & vbCrLf & signature))
        Assert.Equal(5, code("dummy|WMD-BTTOGGLE|1/1/2999" & vbCrLf & signature))
    End Sub
End Class
