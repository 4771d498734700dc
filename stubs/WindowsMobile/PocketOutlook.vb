' Stand-in for the phone's Microsoft.WindowsMobile.PocketOutlook: one store of appointments and tasks per
' process, loaded from the text file named by the environment variable PIM_STORE (loaded again when it
' names another file or the file has changed since) and written back to it when an item is added, updated
' or deleted. One item a line,
' fields split by "|", times as yyyy-MM-dd HH:mm, recurrence none, daily or weekly:
'   appointment|start|end|subject|all day yes/no|recurrence
'   task|start|due|subject|complete yes/no|recurrence
' ShowDialog shows the item in a message box.
Imports System.Globalization

Namespace PocketOutlook

    Public MustInherit Class PimItem
        Public Subject As String = ""
        Public Recurrence As String = "none"

        Public ReadOnly Property IsRecurring() As Boolean
            Get
                Return Recurrence <> "none"
            End Get
        End Property

        Friend MustOverride Function fields() As Object()

        Public Sub Update()
            Store.save()
        End Sub

        Public Sub Delete()
            Store.items.Remove(If(TryCast(Me, Appointment)?.series, Me))
            Store.save()
        End Sub

        Public Sub ShowDialog()
            Dim f() As Object = fields()
            MsgBox(Subject & vbCrLf & f(1) & " - " & f(2), MsgBoxStyle.OkOnly, f(0))
        End Sub
    End Class

    Public Class Appointment
        Inherits PimItem
        Public Start As Date = Now
        Public [End] As Date = Now.AddHours(1)
        Public AllDayEvent As Boolean
        Friend series As Appointment

        Public ReadOnly Property RecurrencePattern() As RecurrencePattern
            Get
                Return New RecurrencePattern(If(series, Me), Me)
            End Get
        End Property

        Friend Overrides Function fields() As Object()
            Return {"appointment", Start, [End], Subject, AllDayEvent, Recurrence}
        End Function
    End Class

    Public Class RecurrencePattern
        Private ReadOnly series, occurrence As Appointment

        Friend Sub New(ByVal series As Appointment, ByVal occurrence As Appointment)
            Me.series = series
            Me.occurrence = occurrence
        End Sub

        ''' <summary>
        ''' The series' occurrence on that day (an occurrence gives itself back for its own day), or Nothing.
        ''' </summary>
        Public Function GetOccurrence(ByVal day As Date) As Appointment
            If occurrence.series IsNot Nothing AndAlso occurrence.Start.Date = day.Date Then Return occurrence
            Dim days As Integer = (day.Date - series.Start.Date).Days
            If days < 0 Or Not series.IsRecurring Or (series.Recurrence = "weekly" And days Mod 7 <> 0) Then Return Nothing
            Return New Appointment With {.series = series, .Subject = series.Subject, .Recurrence = series.Recurrence, .AllDayEvent = series.AllDayEvent,
                                         .Start = series.Start.AddDays(days), .[End] = series.End.AddDays(days)}
        End Function
    End Class

    Public Class Task
        Inherits PimItem
        Public StartDate As Date = Now.Date
        Public DueDate As Date = Now.Date
        Public Complete As Boolean

        Friend Overrides Function fields() As Object()
            Return {"task", StartDate, DueDate, Subject, Complete, Recurrence}
        End Function
    End Class

    ''' <summary>
    ''' The store's items of one kind, in the order of the last Sort.
    ''' </summary>
    Public Class PimItemCollection(Of T As PimItem)
        Implements IEnumerable(Of T)
        Private ReadOnly list As List(Of T)

        Friend Sub New()
            list = Store.items.OfType(Of T)().ToList()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return list(index)
            End Get
        End Property

        Public Sub Add(ByVal item As T)
            list.Add(item)
            Store.items.Add(item)
            Store.save()
        End Sub

        Public Sub Sort(ByVal propertyName As String, ByVal descending As Boolean)
            Dim field As System.Reflection.FieldInfo = GetType(T).GetField(propertyName)
            list.Sort(Function(a, b) If(descending, -1, 1) * CType(field.GetValue(a), IComparable).CompareTo(field.GetValue(b)))
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class AppointmentCollection
        Inherits PimItemCollection(Of Appointment)
    End Class

    Public Class TaskCollection
        Inherits PimItemCollection(Of Task)
    End Class

    Public Class AppointmentFolder
        Public ReadOnly Property Items() As AppointmentCollection
            Get
                Return New AppointmentCollection()
            End Get
        End Property
    End Class

    Public Class TaskFolder
        Public ReadOnly Property Items() As TaskCollection
            Get
                Return New TaskCollection()
            End Get
        End Property
    End Class

    Public Class OutlookSession
        Implements IDisposable

        Public ReadOnly Appointments As New AppointmentFolder()
        Public ReadOnly Tasks As New TaskFolder()

        ''' <summary>
        ''' Dispose does nothing in this stub, whereas the real OutlookSession releases its session
        ''' with Pocket Outlook; here the store stays loaded for the process whatever sessions are
        ''' disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The one store of the process and its file.
    ''' </summary>
    Friend Module Store
        Private Const TIME_FORMAT As String = "yyyy-MM-dd HH:mm"
        Private loadedFrom As String
        Private loadedTime As Date
        Private ReadOnly all As New List(Of PimItem)

        Friend Function items() As List(Of PimItem)
            Dim file As String = Environment.GetEnvironmentVariable("PIM_STORE")
            If file <> loadedFrom OrElse (file <> "" AndAlso IO.File.GetLastWriteTimeUtc(file) <> loadedTime) Then
                loadedFrom = file
                If file <> "" Then loadedTime = IO.File.GetLastWriteTimeUtc(file)
                all.Clear()
                If IO.File.Exists(file) Then
                    For Each line As String In IO.File.ReadAllLines(file)
                        Dim f() As String = line.Split("|"c)
                        If f.Length < 6 Then Continue For
                        Dim first As Date = Date.ParseExact(f(1).Trim(), {TIME_FORMAT, "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
                        Dim second As Date = Date.ParseExact(f(2).Trim(), {TIME_FORMAT, "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
                        Dim flag As Boolean = LCase(f(4).Trim()) = "yes"
                        If LCase(f(0).Trim()) = "task" Then
                            all.Add(New Task With {.StartDate = first, .DueDate = second, .Subject = f(3), .Complete = flag, .Recurrence = LCase(f(5).Trim())})
                        Else
                            all.Add(New Appointment With {.Start = first, .[End] = second, .Subject = f(3), .AllDayEvent = flag, .Recurrence = LCase(f(5).Trim())})
                        End If
                    Next
                End If
            End If
            Return all
        End Function

        Friend Sub save()
            If loadedFrom = "" Then Return
            IO.File.WriteAllLines(loadedFrom, all.Select(Function(item) String.Join("|", item.fields().Select(Function(v)
                                                                                                                       If TypeOf v Is Date Then Return CDate(v).ToString(TIME_FORMAT, CultureInfo.InvariantCulture)
                                                                                                                       If TypeOf v Is Boolean Then Return If(CBool(v), "yes", "no")
                                                                                                                       Return CStr(v)
                                                                                                                   End Function))))
            loadedTime = IO.File.GetLastWriteTimeUtc(loadedFrom)
        End Sub
    End Module

End Namespace
