' Draws a battery-and-signal indicator into a cached bitmap and paints it onto a caller's
' Graphics, treating its top-left pixel color as transparent. LoadWidget must run first: it loads
' the images from the gfx folder beside the executing assembly and takes the widget size from the
' background. DrawWidget rebuilds the bitmap only when at least two second boundaries have passed,
' reading battery from coredll and signal from SystemState. Each reading is turned into ten
' segments: battery segments run rightward from the center, signal segments leftward.
' ClickOnWidget reports the battery value cached by the last rebuild, and DisposeWidget releases
' the images.
Imports Microsoft.WindowsMobile.Status
Imports System.Drawing.Imaging

Public Class Widget
    Private DirWidget As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    Private scale As Single
    Private lastTime As Date
    Private WidthWidget As Integer
    Private HeightWidget As Integer
    Private imgBg, imgWidget As Bitmap
    Private imgBatt, imgBattRe, imgBattGr, imgBattYe, imgBattEmpty As Bitmap
    Private imgSign, imgSignEmpty As Bitmap
    Private imgBattery As Bitmap
    Private imgSignal As Bitmap
    Private imgAntenna As Bitmap
    Private yPos As Integer
    Private batteryLifePct As Integer
    Private SPS As SYSTEM_POWER_STATUS_EX
    Private PercOnCharge As Integer

    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Try
            ' The larger ratio against a 480x640 reference wins, e.g. a 240x320 screen gives
            ' Max(480/240, 640/320) = 2.
            scale = Math.Max(480 / Math.Min(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height), 640 / Math.Max(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height))

            imgBg = New Bitmap(DirWidget & "/gfx/background.png")
            WidthWidget = imgBg.Width
            HeightWidget = imgBg.Height
            imgBattRe = New Bitmap(DirWidget & "/gfx/battRd.png")
            imgBattGr = New Bitmap(DirWidget & "/gfx/battGr.png")
            imgBattYe = New Bitmap(DirWidget & "/gfx/battYe.png")
            imgBattEmpty = New Bitmap(DirWidget & "/gfx/battEmpty.png")
            imgSign = New Bitmap(DirWidget & "/gfx/sign.png")
            imgSignEmpty = New Bitmap(DirWidget & "/gfx/signEmpty.png")
            imgAntenna = New Bitmap(DirWidget & "/gfx/antenna.png")
            imgBattery = New Bitmap(DirWidget & "/gfx/battery.png")
            ' Vertically centers the segment images against the antenna, e.g. antenna 20 px and
            ' segment 10 px give 5.
            yPos = (imgAntenna.Height - imgSign.Height) / 2
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Load Widget Error")
        End Try
    End Sub


    Public Sub DrawWidget(ByRef g As Graphics, ByVal Name As String, ByVal Position As Rectangle, ByVal IA As ImageAttributes, ByVal Inflate As Single)
        Try
            ' lastTime starts at the Date default, so the first call rebuilds. Later calls within
            ' the window reuse the cached imgWidget.
            If DateDiff(DateInterval.Second, lastTime, Now) > 1 Then
                lastTime = Now
                ' The previous bitmap is released before being replaced on each rebuild.
                If imgWidget IsNot Nothing Then imgWidget.Dispose()
                imgWidget = New Bitmap(WidthWidget, HeightWidget)

                Using bg As Graphics = Graphics.FromImage(imgWidget)
                    bg.DrawImage(imgBg, New Rectangle(0, 0, imgWidget.Width, imgWidget.Height), New Rectangle(0, 0, imgBg.Width, imgBg.Height), GraphicsUnit.Pixel)

                    Try
                        ' A failed call is ignored, so SPS keeps its previous values, or zeros
                        ' before any success.
                        GetSystemPowerStatusEx(SPS, True)
                    Catch ex As Exception

                    End Try
                    batteryLifePct = SPS.BatteryLifePercent

                    ' CInt rounds half to even: 47% gives 5 segments, 25% gives 2. A value above
                    ' 100 gives more than ten filled segments and no empty ones.
                    Dim BattToDraw As Integer = CInt((batteryLifePct / 100) * 10)
                    Dim SignToDraw As Integer = CInt((SystemState.PhoneSignalStrength / 100) * 10)
                    ' Color by band: 20% or less red, 21–60% yellow, above 60% green.
                    If batteryLifePct <= 20 Then
                        imgBatt = imgBattRe
                    ElseIf batteryLifePct <= 60 Then
                        imgBatt = imgBattYe
                    Else
                        imgBatt = imgBattGr
                    End If

                    ' Battery starts 3 px right of center and the antenna ends 3 px left of it,
                    ' leaving a 6 px gap.
                    Dim BatteryX As Integer = CInt((WidthWidget / 2) + 3)
                    Dim SignalX As Integer = CInt(WidthWidget / 2 - imgAntenna.Width - 3)

                    bg.DrawImage(imgAntenna, SignalX, 0)
                    bg.DrawImage(imgBattery, BatteryX, 0)

                    BatteryX += imgBattery.Width

                    For i As Integer = 1 To BattToDraw
                        bg.DrawImage(imgBatt, BatteryX, yPos)
                        BatteryX += imgBatt.Width
                    Next

                    For i As Integer = BattToDraw + 1 To 10
                        bg.DrawImage(imgBattEmpty, BatteryX, yPos)
                        ' Advances by the filled segment's width, so empty segments line up only
                        ' if both images share that width.
                        BatteryX += imgBatt.Width
                    Next

                    For i As Integer = 1 To SignToDraw
                        ' X is decremented before drawing, so filled segments sit next to the
                        ' antenna and empty ones extend farther left.
                        SignalX -= imgSign.Width
                        bg.DrawImage(imgSign, SignalX, yPos)
                    Next

                    For i As Integer = SignToDraw + 1 To 10
                        SignalX -= imgSign.Width
                        bg.DrawImage(imgSignEmpty, SignalX, yPos)
                    Next

                End Using
            End If

            ' Using the same color as both low and high key makes only that exact color
            ' transparent. The caller's ImageAttributes is changed by this call.
            IA.SetColorKey(imgWidget.GetPixel(0, 0), imgWidget.GetPixel(0, 0))
            g.DrawImage(imgWidget, Position, 0, 0, imgWidget.Width, imgWidget.Height, GraphicsUnit.Pixel, IA)
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Draw Widget Error")
        End Try
    End Sub

    Public Sub DisposeWidget()
        Try
            If imgWidget IsNot Nothing Then
                imgWidget.Dispose()
                imgWidget = Nothing
            End If
            If imgBg IsNot Nothing Then
                imgBg.Dispose()
                imgBg = Nothing
            End If
            ' imgBatt only ever points to one of these images, so it is not disposed separately.
            For Each img As Bitmap In {imgBattRe, imgBattGr, imgBattYe, imgBattEmpty, imgSign, imgSignEmpty, imgAntenna, imgBattery}
                If img IsNot Nothing Then img.Dispose()
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Dispose Widget Error")
        End Try
    End Sub

    Public Sub ClickOnWidget(ByVal Position As System.Drawing.Rectangle, ByVal PointMouse As Point)
        Try
            ' The battery value comes from the last rebuild, but the signal value is read fresh.
            MsgBox("Battery: " & batteryLifePct & "%, Signal: " & SystemState.PhoneSignalStrength & "%")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Click Widget Error")
        End Try
    End Sub

    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        Try
            ' Matching is case-insensitive. Any other string, or an exception, returns 0.
            Select Case WidthHeight.ToLower
                Case Is = "width"
                    Return WidthWidget
                Case Is = "height"
                    Return HeightWidget
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Get Dimension Widget Error")
        End Try
    End Function

    ''' <summary>
    ''' Field order and sizes must match the native structure, because it is passed ByRef to
    ''' coredll.
    ''' </summary>
    Private Structure SYSTEM_POWER_STATUS_EX
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Int32
        Public BatteryFullLifeTime As Int32
        Public Reserved2 As Byte
        Public BackupBatteryFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As Int32
        Public BackupBatteryFullLifeTime As Int32
    End Structure
    ''' <summary>
    ''' Passing True for fUpdate requests freshly read values rather than cached ones.
    ''' </summary>
    Private Declare Function GetSystemPowerStatusEx Lib "coredll" (ByRef sps As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) As Boolean
End Class
