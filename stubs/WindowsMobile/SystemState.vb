' Stand-in for the phone's Microsoft.WindowsMobile.Status.SystemState: each property is read, on each
' read, from the device state file named by the environment variable DEVICE_STATE, whose lines are
' "Name=value" with the property names (PhoneSignalStrength=80, BluetoothStatePowerOn=True...). A name
' that is not there gives the type's default.
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Status

    Public Class SystemState

        Friend Shared Function value(Of T)(<CallerMemberName> Optional ByVal name As String = Nothing) As T
            Dim file As String = Environment.GetEnvironmentVariable("DEVICE_STATE")
            If file <> "" AndAlso IO.File.Exists(file) Then
                For Each line As String In IO.File.ReadAllLines(file)
                    Dim parts() As String = line.Split(New Char() {"="c}, 2)
                    If parts.Length = 2 AndAlso parts(0).Trim() = name Then
                        Return CType(Convert.ChangeType(parts(1).Trim(), GetType(T), Globalization.CultureInfo.InvariantCulture), T)
                    End If
                Next
            End If
            Return Nothing
        End Function

        Public Shared ReadOnly Property DisplayRotation() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property BluetoothStatePowerOn() As Boolean
            Get
                Return value(Of Boolean)()
            End Get
        End Property

        Public Shared ReadOnly Property PhoneSignalStrength() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property
    End Class

End Namespace
