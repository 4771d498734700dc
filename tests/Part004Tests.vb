Public Class Part004Tests
    ' The first battery bar sits after the centre line, the battery icon (16) and a 3-pixel gap.
    Private Shared Function FirstBatteryBar(ByVal percent As Integer) As Color
        Host.DeviceState("BatteryLifePercent=" & percent, "PhoneSignalStrength=50")
        Dim tile As Object = Host.Load("WMDBatSig")
        Return Host.Draw(tile).GetPixel(70 + 3 + 16 + 2, 12)
    End Function

    <Fact>
    Public Sub BatteryBarsTakeTheColourOfTheirBand()
        Assert.True(Host.Near(FirstBatteryBar(20), Color.FromArgb(&HE0, &H20, &H20)))
        Assert.True(Host.Near(FirstBatteryBar(60), Color.FromArgb(&HE0, &HD0, &H20)))
        Assert.True(Host.Near(FirstBatteryBar(61), Color.FromArgb(&H20, &HC0, &H20)))
    End Sub

    <Fact>
    Public Sub BarsCountTheLevelsAndATapNamesThem()
        Host.DeviceState("BatteryLifePercent=30", "PhoneSignalStrength=80")
        Dim tile As Object = Host.Load("WMDBatSig")
        Dim bmp As Bitmap = Host.Draw(tile)
        ' Battery: 3 filled bars of 4 pixels, then empty ones; signal: 8 filled bars leftwards of the antenna.
        Assert.True(Host.Near(bmp.GetPixel(89 + 2 * 4 + 1, 12), Color.FromArgb(&HE0, &HD0, &H20)))
        Assert.True(Host.Near(bmp.GetPixel(89 + 3 * 4 + 1, 12), Color.FromArgb(&H50, &H50, &H50)))
        Assert.True(Host.Near(bmp.GetPixel(51 - 8 * 4 + 1, 12), Color.FromArgb(&H40, &HA0, &HFF)))
        Assert.True(Host.Near(bmp.GetPixel(51 - 9 * 4 + 1, 12), Color.FromArgb(&H50, &H50, &H50)))
        Assert.Equal("Battery: 30%, Signal: 80%", Assert.Single(Host.MessageBoxes(Sub() Host.Tap(tile, 10, 10))))
    End Sub
End Class
