' Stand-in for the phone's btonoff.exe, which WMDBTToggle starts to switch the Bluetooth radio: it flips
' BluetoothStatePowerOn in the device state file (DEVICE_STATE).
Imports System.IO
Imports Microsoft.WindowsMobile.Status

Module btonoff
    Sub Main()
        Dim file As String = Environment.GetEnvironmentVariable("DEVICE_STATE")
        Dim lines As New List(Of String)
        Dim turnOn As Boolean = Not SystemState.BluetoothStatePowerOn
        If IO.File.Exists(file) Then lines.AddRange(IO.File.ReadAllLines(file))
        lines.RemoveAll(Function(line) line.StartsWith("BluetoothStatePowerOn="))
        lines.Add("BluetoothStatePowerOn=" & turnOn)
        IO.File.WriteAllLines(file, lines)
    End Sub
End Module
