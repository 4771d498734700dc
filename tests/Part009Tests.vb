''' <summary>
''' Checks that the WMDProfile tile colours its pixel at (12, 12) by the ringer type in the device
''' state file. Each tap at (48, 48) writes the next type, cycling from 3 to 0, 2 and back to 3.
''' </summary>
Public Class Part009Tests
    Private Shared ReadOnly Mute As Color = Color.FromArgb(&HC0, &H30, &H30)
    Private Shared ReadOnly Ring As Color = Color.FromArgb(&H30, &HC0, &H30)
    Private Shared ReadOnly Vibrate As Color = Color.FromArgb(&HC0, &HA0, &H30)

    <Fact>
    Public Sub TapsCycleTheRingerAndOutsideChangesShow()
        Dim state As String = Host.DeviceState("RingerSoundType=3")
        Dim tile As Object = Host.Load("WMDProfile")
        Assert.True(Host.Near(Host.Draw(tile).GetPixel(12, 12), Mute))
        For Each expected In {Tuple.Create(Ring, 0), Tuple.Create(Vibrate, 2), Tuple.Create(Mute, 3)}
            Host.Tap(tile, 48, 48)
            Assert.True(Host.Near(Host.Draw(tile).GetPixel(12, 12), expected.Item1))
            Assert.Contains("RingerSoundType=" & expected.Item2, IO.File.ReadAllText(state))
        Next
        ' A ringer change made through clsNotification, outside the tile, shows on the next draw.
        Call New clsNotification().SetRingerVibrate()
        Host.Draw(tile)
        Assert.True(Host.Near(Host.Draw(tile).GetPixel(12, 12), Vibrate))

        ' A fresh tile loaded on a state already at 0 draws the ring colour and leaves the state
        ' file at 0.
        Host.DeviceState("RingerSoundType=0")
        tile = Host.Load("WMDProfile")
        Host.Draw(tile)
        Assert.True(Host.Near(Host.Draw(tile).GetPixel(12, 12), Ring))
        Assert.Contains("RingerSoundType=0", IO.File.ReadAllText(state))
    End Sub
End Class
