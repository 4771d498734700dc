' Draws a ringer-mode button whose caller must run LoadWidget before DrawWidget, then sends taps
' to ClickOnWidget and ends with DisposeWidget. An offscreen bitmap holds the background plus the
' icon for the current mode, and it is rebuilt only while forceRefresh is set, either by a tap or
' by DrawWidget noticing the device's sound mode changed elsewhere. Each rebuild also applies the
' chosen mode to the device through clsNotification, so a tap takes effect on the next draw.
' Public methods show exceptions in a message box instead of throwing.
Imports System.Windows.Forms
Imports System.IO
Imports System.Reflection
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports clsNotification

Public Class Widget

    'Main variables
    Private DirWidget As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    Private DirGfx As String = DirWidget & "/gfx"
    Private WidthWidget As Integer = 96
    Private HeightWidget As Integer = 96
    Private SettingsFile As String
    Private profile As New clsNotification()

    Private BGApp As Bitmap
    Private currentGx As Graphics
    Private currentIa As ImageAttributes
    Private bmpApp As Bitmap

    ''' <summary>
    ''' Starts True so the first DrawWidget composes bmpApp.
    ''' </summary>
    Private forceRefresh As Boolean = True
    Private scale As Integer = 1
    ''' <summary>
    ''' Read from the device when the widget is constructed, then changed by taps or by the
    ''' outside-change check in DrawWidget.
    ''' </summary>
    Private currentProfile As SoundType = profile.GetSound().SstType


    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Try

            SettingsFile = PathSettingsFile

            If Microsoft.WindowsMobile.Status.SystemState.DisplayRotation = 0 Then
                ' The screen's longer side is divided into 640 and CInt rounds, so a 320-pixel
                ' side gives 2 and a 640-pixel side gives 1.
                scale = CInt(640 / Screen.PrimaryScreen.Bounds.Height)
            Else
                scale = CInt(640 / Screen.PrimaryScreen.Bounds.Width)
            End If

            BGApp = New Bitmap(DirGfx & "/background.png")
            ' Same size as the background, so the composite keeps the background's pixel
            ' dimensions.
            bmpApp = New Bitmap(BGApp.Width, BGApp.Height)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")

        End Try
    End Sub

    Public Sub DrawWidget(ByRef g As Graphics, ByVal Name As String, ByVal Position As Rectangle, ByVal IA As ImageAttributes, ByVal Inflate As Single)
        'Inflate --> Zoom (Default = 0)

        Try
            ' The device is only polled when no refresh is pending, so a tap's new mode is not
            ' overwritten by the old device mode before it is applied.
            If Not forceRefresh And currentProfile <> profile.GetSound().SstType Then
                forceRefresh = True
                currentProfile = profile.GetSound().SstType
            End If


            If forceRefresh Then
                forceRefresh = False
                Using bmpGx As Graphics = Graphics.FromImage(bmpApp)
                    currentGx = bmpGx
                    currentIa = IA
                    bmpGx.DrawImage(BGApp, 0, 0)

                    ' None switches the ringer off and shows the mute icon, On turns
                    ' ringing on, and Vibrate sets vibrate.
                    If currentProfile = SoundType.None Then
                        profile.SetRingerOff()
                        setIcon(bmpGx, IA, "mute.png")
                    ElseIf currentProfile = SoundType.On Then
                        profile.SetRingerOn()
                        setIcon(bmpGx, IA, "ring.png")
                    ElseIf currentProfile = SoundType.Vibrate Then
                        profile.SetRingerVibrate()
                        setIcon(bmpGx, IA, "vibrate.png")
                    End If

                End Using
            End If


            ' The composite's top-left pixel color becomes transparent when drawn, replacing the
            ' key setIcon left on the same ImageAttributes.
            IA.SetColorKey(bmpApp.GetPixel(0, 0), bmpApp.GetPixel(0, 0))
            ' The whole composite is stretched into Position.
            g.DrawImage(bmpApp, Position, 0, 0, bmpApp.Width, bmpApp.Height, GraphicsUnit.Pixel, IA)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")

        End Try
    End Sub

    Public Sub DisposeWidget()
        Try

            If Not bmpApp Is Nothing Then
                ' Call Dispose to release the resources held by the Bitmap object.
                bmpApp.Dispose()
                ' Setting the fields to Nothing makes a second call do nothing.
                bmpApp = Nothing
            End If

            If Not BGApp Is Nothing Then
                BGApp.Dispose()
                BGApp = Nothing
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")

        End Try
    End Sub

    ''' <summary>
    ''' Any tap cycles the mode, wherever it lands. The order is None, On, Vibrate, then back
    ''' to None.
    ''' </summary>
    Public Sub ClickOnWidget(ByVal Position As Rectangle, ByVal PointMouse As Point)
        Try
            If currentProfile = SoundType.None Then
                currentProfile = SoundType.On
            ElseIf currentProfile = SoundType.On Then
                currentProfile = SoundType.Vibrate
            ElseIf currentProfile = SoundType.Vibrate Then
                currentProfile = SoundType.None
            End If
            ' Makes the next DrawWidget skip the device check, then redraw and apply the new mode.
            forceRefresh = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")

        End Try
    End Sub

    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        Try
            ' Matching ignores case, and any other string leaves the Select, so the function
            ' returns the Integer default of 0.
            Select Case WidthHeight.ToLower
                Case "width"
                    Return WidthWidget
                Case "height"
                    Return HeightWidget
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")

        End Try
    End Function

    Private Sub setIcon(ByVal gx As Graphics, ByVal ia As ImageAttributes, ByVal iconName As String)
        Dim TempIcon As Bitmap = New Bitmap(DirGfx & "/" & iconName)
        Dim RectIcon As New Rectangle(0, 0, WidthWidget, HeightWidget)
        ' The icon's top-left pixel color is keyed out so the background shows around it.
        ia.SetColorKey(TempIcon.GetPixel(0, 0), TempIcon.GetPixel(0, 0))
        ' The icon is stretched to 96 by 96 at the composite's top-left corner.
        gx.DrawImage(TempIcon, RectIcon, 0, 0, TempIcon.Width, TempIcon.Height, GraphicsUnit.Pixel, ia)
        TempIcon.Dispose()
        TempIcon = Nothing
    End Sub
End Class
