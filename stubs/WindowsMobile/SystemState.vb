' Stand-in for the phone's Microsoft.WindowsMobile.Status.SystemState: each property is read, on each
' read, from the device state file named by the environment variable DEVICE_STATE, whose lines are
' "Name=value" with the property names (PhoneSignalStrength=80, BluetoothStatePowerOn=True...). A name
' that is not there gives the type's default. The calendar properties come from the PIM store (PocketOutlook.vb).
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Status

    ''' <summary>
    ''' The real SystemState can also be built for one SystemProperty and raises Changed when it
    ''' moves; this stub has only the shared getters, so a change in the file or store is seen only
    ''' when a property is read again.
    ''' </summary>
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

        Public Shared ReadOnly Property PhoneMissedCalls() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property TasksActive() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property TasksDueToday() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property TasksOverdue() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property TasksHighPriority() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property MessagingTotalEmailUnread() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property MessagingSmsUnread() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property MessagingMmsUnread() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property MessagingVoiceMailTotalUnread() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property ConnectionsNetworkCount() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property ConnectionsBluetoothCount() As Integer
            Get
                Return value(Of Integer)()
            End Get
        End Property

        Public Shared ReadOnly Property PhoneOperatorName() As String
            Get
                Return value(Of String)()
            End Get
        End Property

        Public Shared ReadOnly Property PhoneLastIncomingCallerName() As String
            Get
                Return value(Of String)()
            End Get
        End Property

        Public Shared ReadOnly Property PhoneLastIncomingCallerNumber() As String
            Get
                Return value(Of String)()
            End Get
        End Property

        Public Shared ReadOnly Property OwnerName() As String
            Get
                Return value(Of String)()
            End Get
        End Property

        Public Shared ReadOnly Property OwnerEmail() As String
            Get
                Return value(Of String)()
            End Get
        End Property

        Public Shared ReadOnly Property OwnerPhoneNumber() As String
            Get
                Return value(Of String)()
            End Get
        End Property

        Public Shared ReadOnly Property MediaPlayerTrackTitle() As String
            Get
                Return value(Of String)()
            End Get
        End Property

        Public Shared ReadOnly Property MediaPlayerTrackArtist() As String
            Get
                Return value(Of String)()
            End Get
        End Property

        Public Shared ReadOnly Property WiFiStatePowerOn() As Boolean
            Get
                Return value(Of Boolean)()
            End Get
        End Property

        Public Shared ReadOnly Property WiFiStateConnected() As Boolean
            Get
                Return value(Of Boolean)()
            End Get
        End Property

        ''' <summary>
        ''' The appointments of the PIM store (recurring ones as their occurrences) from yesterday to a week ahead.
        ''' </summary>
        Private Shared Function appointments() As IEnumerable(Of PocketOutlook.Appointment)
            Dim list As New List(Of PocketOutlook.Appointment)
            For Each a As PocketOutlook.Appointment In New PocketOutlook.OutlookSession().Appointments.Items
                If Not a.IsRecurring Then list.Add(a)
                For day As Integer = -1 To 7
                    If a.IsRecurring AndAlso a.RecurrencePattern.GetOccurrence(Now.Date.AddDays(day)) IsNot Nothing Then list.Add(a.RecurrencePattern.GetOccurrence(Now.Date.AddDays(day)))
                Next
            Next
            Return list.OrderBy(Function(a) a.Start)
        End Function

        Public Shared ReadOnly Property CalendarNextAppointment() As PocketOutlook.Appointment
            Get
                Return appointments().FirstOrDefault(Function(a) a.Start > Now)
            End Get
        End Property

        ''' <summary>
        ''' The appointment in progress, if any.
        ''' </summary>
        Public Shared ReadOnly Property CalendarAppointment() As PocketOutlook.Appointment
            Get
                Return appointments().FirstOrDefault(Function(a) a.Start <= Now And Now < a.End)
            End Get
        End Property

        Public Shared ReadOnly Property CalendarAppointmentStartTime() As Date
            Get
                Return If(CalendarAppointment?.Start, Nothing)
            End Get
        End Property

        Public Shared ReadOnly Property CalendarAppointmentEndTime() As Date
            Get
                Return If(CalendarAppointment?.End, Nothing)
            End Get
        End Property
    End Class

End Namespace
