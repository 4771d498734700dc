' Implements a home-screen widget that shows whether Bluetooth is on and runs an external toggler
' when tapped, if a local unlock file checks out. LoadWidget must run first. It reads the unlock
' file through the nested verifier, loads the artwork and sets the cached Bluetooth state.
' DrawWidget then rebuilds a cached composite bitmap only when the Bluetooth power state changes.
' DisposeWidget releases every bitmap. Every public method catches its own exceptions and reports
' them in a message box rather than letting them reach the host.
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography

Public Class Widget

    Private DirWidget As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
    Private DimScale As Single = 1
    Private WidthWidget As Integer = 72
    Private HeightWidget As Integer = 96

    Private imgBackground As Bitmap
    Private bluetoothBmp As Bitmap
    Private imgOn As Bitmap
    Private imgOff As Bitmap

    Private isUnlocked As Boolean = False

    Private currentBluetoothState As Boolean

    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Try
            ' The scale is the larger of two ratios against a 480x640 reference. On a 240x320
            ' screen both ratios give 2, and on a 480x640 screen both give 1.
            DimScale = Math.Max(480 / Math.Min(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height), 640 / Math.Max(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height))

            Dim result As Integer

            Dim wdv As WmdUnlockVerification = New WmdUnlockVerification("WMD-BTTOGGLE")

            result = wdv.verifySignature(DirWidget & "/unlock.txt", "WMD-BTTOGGLE")

            If result = 0 Then
                isUnlocked = True
            End If

            imgBackground = New Bitmap(DirWidget & "/gfx/background.png")

            ' The cached state starts as the opposite of the live state. This makes the first
            ' DrawWidget call see a mismatch and build bluetoothBmp, which would otherwise still
            ' be Nothing.
            currentBluetoothState = Not Microsoft.WindowsMobile.Status.SystemState.BluetoothStatePowerOn

            imgOn = New Bitmap(DirWidget & "/gfx/bluetoothOn.png")
            imgOff = New Bitmap(DirWidget & "/gfx/bluetoothOff.png")

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Load Widget Error")
        End Try
    End Sub


    Public Sub DrawWidget(ByRef g As Graphics, ByVal Name As String, ByVal Position As Rectangle, ByVal IA As Imaging.ImageAttributes, ByVal Inflate As Single)
        Try


            ' The composite is rebuilt only on a state change, so repeated redraws reuse the same
            ' bitmap. The background is stretched to 72x96, and the on or off icon is drawn
            ' unscaled at the origin.
            If currentBluetoothState <> Microsoft.WindowsMobile.Status.SystemState.BluetoothStatePowerOn Then
                currentBluetoothState = Microsoft.WindowsMobile.Status.SystemState.BluetoothStatePowerOn

                If bluetoothBmp IsNot Nothing Then
                    bluetoothBmp.Dispose()
                    bluetoothBmp = Nothing
                End If

                bluetoothBmp = New Bitmap(WidthWidget, HeightWidget)

                Using bg As Graphics = Graphics.FromImage(bluetoothBmp)
                    bg.DrawImage(imgBackground, New Rectangle(0, 0, bluetoothBmp.Width, bluetoothBmp.Height), New Rectangle(0, 0, imgBackground.Width, imgBackground.Height), GraphicsUnit.Pixel)
                    If currentBluetoothState = True Then
                        bg.DrawImage(imgOn, 0, 0)
                    Else
                        bg.DrawImage(imgOff, 0, 0)
                    End If
                End Using
            End If


            ' The top-left pixel's colour becomes transparent when drawing. If LoadWidget failed,
            ' bluetoothBmp is Nothing here, and the exception lands in the catch below.
            IA.SetColorKey(bluetoothBmp.GetPixel(0, 0), bluetoothBmp.GetPixel(0, 0))

            g.DrawImage(bluetoothBmp, Position, 0, 0, bluetoothBmp.Width, bluetoothBmp.Height, GraphicsUnit.Pixel, IA)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Draw Widget Error")
        End Try
    End Sub

    Public Sub DisposeWidget()
        Try

            If bluetoothBmp IsNot Nothing Then
                bluetoothBmp.Dispose()
                bluetoothBmp = Nothing
            End If
            ' These three bitmaps are disposed but not set to Nothing, so LoadWidget must run
            ' again before any further drawing.
            For Each img As Bitmap In {imgBackground, imgOn, imgOff}
                If img IsNot Nothing Then img.Dispose()
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Dispose Widget Error")
        End Try
    End Sub

    Public Sub ClickOnWidget(ByVal Position As Rectangle, ByVal PointMouse As Point)
        Try
            ' The external executable is only launched when the unlock check returned 0. The call
            ' blocks the caller until that process exits.
            If isUnlocked Then
                Dim myProcess As Process
                myProcess = System.Diagnostics.Process.Start(DirWidget & "/btonoff.exe", "")
                myProcess.WaitForExit()
                myProcess.Dispose()
            Else
                MsgBox("Please visit http://widgets.example/bttoggle for more information.", MsgBoxStyle.OkOnly, "WMD-BTToggle")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Click Widget Error")
        End Try
    End Sub

    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        Try
            ' Any other text makes the function fall through and return the Integer default of 0.
            Select Case WidthHeight.ToLower
                Case "width"
                    Return WidthWidget
                Case "height"
                    Return HeightWidget
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Get Dimension Widget Error")
        End Try
    End Function

    Public Sub ScrollWidget(ByVal ScrollY As Integer)
        Try

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Checks a two-line unlock file and returns one of the constants below. VALID, which is 0, is
    ''' the only value LoadWidget treats as unlocked.
    ''' </summary>
    Public Class WmdUnlockVerification

        Private _widgetName As Boolean = False

        Public Const VALID As Integer = 0
        Public Const INVALID_DEVICE_ID As Integer = 1
        Public Const WRONG_WIDGET_NAME As Integer = 2
        Public Const DATE_INVALID As Integer = 3
        Public Const VERIFICATION_ERROR As Integer = 4
        Public Const INVALID As Integer = 5

        Public Sub New(ByVal widgetName As String)
            _widgetName = False

        End Sub

        Public Function verifySignature(ByVal licenseFile As String, widgetName As String) As Integer
            Try
                Dim tmp As String

                Dim sr As StreamReader
                sr = New StreamReader(licenseFile)
                tmp = Trim(sr.ReadToEnd)
                Dim lArr As Array
                ' The file needs at least two CRLF-separated lines. The first is plain data, and
                ' the second is a Base64 signature over that data.
                lArr = Split(tmp, vbCrLf)
                sr.Close()

                If lArr.Length < 2 Then
                    Return VERIFICATION_ERROR
                End If

                Dim lnOneText As String
                Dim lnTwoText As String

                lnOneText = lArr.GetValue(0)
                lnTwoText = lArr.GetValue(1)


                If (lnOneText = "" Or lnTwoText = "") Then
                    Return VERIFICATION_ERROR
                End If


                Dim mData As String = lnOneText

                Dim fData As Array
                ' The data line is pipe-separated as device id, widget name and day/month/year.
                ' Any extra fields are ignored.
                fData = mData.Split("|")

                If fData.Length < 3 Then
                    Return VERIFICATION_ERROR
                End If

                Dim strDevId As String
                strDevId = fData.GetValue(0)
                strDevId = LCase(strDevId)


                If strDevId <> getDeviceId() And strDevId <> "dummy" Then
                    Return INVALID_DEVICE_ID
                End If

                Dim wName As String
                wName = fData.GetValue(1)
                ' The name check is a case-insensitive substring test, so a field that merely
                ' contains the requested name passes.
                If (InStr(LCase(wName), LCase(widgetName), CompareMethod.Binary) = 0) Then
                    Return WRONG_WIDGET_NAME
                End If

                Dim date_ As String
                date_ = fData.GetValue(2)

                Dim arrDate As Array
                arrDate = date_.Split("/")

                Dim stDate As DateTime
                ' The date parts are taken in reverse, as year, month, day. A part that is missing
                ' or not numeric throws and yields VERIFICATION_ERROR through the catch.
                stDate = New DateTime(arrDate.GetValue(2), arrDate.GetValue(1), arrDate.GetValue(0))

                ' The date is built at midnight, so the file already counts as expired for any
                ' time after the start of the named day.
                If (Now > stDate) Then
                    Return DATE_INVALID
                End If

                Dim ASCII As New System.Text.ASCIIEncoding

                Dim lnOneBytes As Byte() = ASCII.GetBytes(lnOneText)
                ' Only the first line, read as ASCII bytes, is covered by the signature. The
                ' second line must be valid Base64, or the catch returns VERIFICATION_ERROR.
                Dim lnTwoBytes As Byte() = Convert.FromBase64String(lnTwoText)

                Dim mRSA As Security.Cryptography.RSACryptoServiceProvider = New Security.Cryptography.RSACryptoServiceProvider

                mRSA.ImportCspBlob(My.Resources.WmdPubKey)

                ' Uses RSA with SHA-1 against the public key blob embedded in the resources. Any
                ' change to the data line invalidates it.
                Dim verify As Boolean = mRSA.VerifyData(lnOneBytes, New System.Security.Cryptography.SHA1CryptoServiceProvider, lnTwoBytes)

                If verify Then
                    Return VALID
                Else
                    Return INVALID
                End If

            Catch ex As Exception
                Return VERIFICATION_ERROR
            End Try
        End Function


        Private Function getDeviceId() As String

            Try
                ' The device id is the Name value under HKLM\Ident, lowercased to match the
                ' lowercased first field. If the key or value is missing, the exception is
                ' swallowed and the fixed fallback text below is returned.
                Dim reg As RegistryKey = Registry.LocalMachine
                Dim subKey As RegistryKey = reg.OpenSubKey("Ident", False)
                Dim devId As String
                devId = subKey.GetValue("Name")
                Return LCase(devId)
            Catch ex As Exception

            End Try

            Return "DEVICE_ID_NOT_FOUND_ERROR"

        End Function

    End Class

End Class
