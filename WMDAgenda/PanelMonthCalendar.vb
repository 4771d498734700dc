Imports System.Globalization
Imports WMDAndrokkidLib.wmdsoft.androkkid.widget

Partial Public Class Widget

    Partial Private Class PanelMonthCalendar

        ''' <summary>
        ''' The month panel of a widget of the given size: its images from dirGfx (panelBgCalendar,
        ''' panelLeft, panelRight, panelClose), the panel font for titles and days, green for today,
        ''' red for the weekday headers, yellow for days with appointments; it opens on this month.
        ''' </summary>
        Public Sub New(ByVal widgetWidth As Integer, ByVal widgetHeight As Integer, ByVal dirGfx As String, _
                       ByVal fntPanel As WidgetFont, ByVal fntGreen As WidgetFont, ByVal fntRed As WidgetFont, ByVal fntYellow As WidgetFont, _
                       ByVal showDaysWithAppointments As Boolean, ByVal showRecurringAppointments As Boolean, ByVal sundayFirstDayOfWeek As Boolean, _
                       ByVal scale As Integer, ByVal log As DebugLog)
            Me.widgetWidth = widgetWidth
            Me.widgetHeight = widgetHeight
            Me.imgBg = New Bitmap(dirGfx & "/panelBgCalendar.png")
            Me.imgLeft = New Bitmap(dirGfx & "/panelLeft.png")
            Me.imgRight = New Bitmap(dirGfx & "/panelRight.png")
            Me.imgClose = New Bitmap(dirGfx & "/panelClose.png")
            Me.fntPanel = fntPanel
            Me.fntPanelDayOfMonth = fntGreen
            Me.fntPanelCurrentDay = fntRed
            Me.fntPanelDayWithAppointment = fntYellow
            Me.showDaysWithAppointments = showDaysWithAppointments
            Me.showRecurringAppointments = showRecurringAppointments
            Me.sundayFirstDayOfWeek = sundayFirstDayOfWeek

            ' The culture's short day names, Sunday first, or Monday first with Sunday last.
            Dim names() As String = CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedDayNames
            Me.WEEKDAYS = names.Skip(IIf(sundayFirstDayOfWeek, 0, 1)).Concat(names.Take(IIf(sundayFirstDayOfWeek, 0, 1))).Select(Function(n) UCase(n)).ToArray()

            Me.scale = scale
            Me.log = log
            Me.isLogging = log IsNot Nothing
            setDate(Now)
        End Sub

        ''' <summary>
        ''' Shows the month of d, from its first day.
        ''' </summary>
        Public Sub setDate(ByVal d As DateTime)
            Me.currentMonth = New DateTime(d.Year, d.Month, 1)
        End Sub

    End Class

End Class
