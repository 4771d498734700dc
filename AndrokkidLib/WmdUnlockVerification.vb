Imports System.Security.Cryptography

Namespace wmdsoft.androkkid.widget

    Public Enum UnlockErrorCode
        Unlocked = 0
        InvalidDeviceId = 1
        WrongWidgetName = 2
        DateInvalid = 3
        VerificationError = 4
        Invalid = 5
    End Enum

    ''' <summary>
    ''' Checks a widget's unlock.txt. Line one is "deviceId|widgetName|day/month/year" (device "dummy"
    ''' fits any phone) and line two, after a CRLF, a Base64 RSA signature over SHA-1 of line one, made
    ''' with the key whose public half is the WmdPubKey resource. Only Unlocked (0) unlocks.
    ''' </summary>
    Public Class WmdUnlockVerification
        Private ReadOnly widgetName As String
        Private ReadOnly log As DebugLog

        Public Sub New(ByVal widgetName As String, ByVal log As DebugLog)
            Me.widgetName = widgetName
            Me.log = log
        End Sub

        Public Function verifySignature(ByVal licenseFile As String, ByVal widgetName As String) As Integer
            Dim result As UnlockErrorCode = check(licenseFile, widgetName)
            If log IsNot Nothing Then log.log(DebugLog.LOG_DEBUG, widgetName & " unlock check: " & result.ToString())
            Return result
        End Function

        Private Function check(ByVal licenseFile As String, ByVal widgetName As String) As UnlockErrorCode
            Try
                Dim lines() As String = Split(Trim(IO.File.ReadAllText(licenseFile)), vbCrLf)
                If lines.Length < 2 OrElse lines(0) = "" OrElse lines(1) = "" Then Return UnlockErrorCode.VerificationError
                Dim fields() As String = lines(0).Split("|"c)
                If fields.Length < 3 Then Return UnlockErrorCode.VerificationError
                Dim device As String = LCase(fields(0))
                If device <> deviceId() And device <> "dummy" Then Return UnlockErrorCode.InvalidDeviceId
                If InStr(LCase(fields(1)), LCase(widgetName)) = 0 Then Return UnlockErrorCode.WrongWidgetName
                Dim dayMonthYear() As String = fields(2).Split("/"c)
                If Now > New DateTime(dayMonthYear(2), dayMonthYear(1), dayMonthYear(0)) Then Return UnlockErrorCode.DateInvalid
                Dim rsa As New RSACryptoServiceProvider()
                rsa.ImportCspBlob(New Resources.ResourceManager("WMDAndrokkidLib.Resources", GetType(WmdUnlockVerification).Assembly).GetObject("WmdPubKey"))
                If rsa.VerifyData(Text.Encoding.ASCII.GetBytes(lines(0)), New SHA1CryptoServiceProvider(), Convert.FromBase64String(lines(1))) Then
                    Return UnlockErrorCode.Unlocked
                End If
                Return UnlockErrorCode.Invalid
            Catch ex As Exception
                Return UnlockErrorCode.VerificationError
            End Try
        End Function

        ''' <summary>
        ''' The phone's name from HKLM\Ident, lower case; an upper-case marker, which no device field
        ''' equals, where there is none.
        ''' </summary>
        Private Shared Function deviceId() As String
            Try
                Return LCase(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Ident", False).GetValue("Name"))
            Catch ex As Exception
                Return "DEVICE_ID_NOT_FOUND_ERROR"
            End Try
        End Function
    End Class

End Namespace
