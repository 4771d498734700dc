''' <summary>
''' Checks that each clsNotification ringer setter shows in GetSound. It also checks that the
''' vibrate mode saved by SaveSound comes back through RestoreSound after the ringer was switched
''' off and then on.
''' </summary>
Public Class Part002Tests
    <Fact>
    Public Sub RingerIsSetReadBackAndRestored()
        Host.DeviceState()
        Dim ringer As New clsNotification()
        Assert.Equal(0, ringer.SetRingerVibrate())
        Assert.Equal(clsNotification.SoundType.Vibrate, ringer.GetSound().SstType)
        Assert.Equal(0, ringer.SaveSound())
        ringer.SetRingerOff()
        Assert.Equal(clsNotification.SoundType.None, ringer.GetSound().SstType)
        ringer.SetRingerOn()
        Assert.Equal(clsNotification.SoundType.On, ringer.GetSound().SstType)
        Assert.Equal(0, ringer.RestoreSound())
        Assert.Equal(clsNotification.SoundType.Vibrate, ringer.GetSound().SstType)
    End Sub
End Class
