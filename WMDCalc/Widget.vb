' Implements a four-function calculator widget. LoadWidget loads a PNG theme and sets the start
' state. DrawWidget lays a result strip and the keys onto a WidgetManager canvas and copies that
' canvas to the host's Graphics. Clicks passed to ClickOnWidget reach handleClick, which is
' registered while drawing. outResult is both the shown text and the number being typed, inNumber1
' and oper hold the pending operation, and calc turns two strings into a rounded string result.
' The digit, C and = handlers set forceRefresh so the next DrawWidget call rebuilds the canvas,
' and LoadWidget must run before the other methods, which use the managers it creates.
Imports System.Drawing.Graphics
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports Microsoft.WindowsMobile.Status
Imports WMDAndrokkidLib.wmdsoft.androkkid.widget
Imports WMDAndrokkidLib.wmdsoft.androkkid.graphics
Imports WMDAndrokkidLib.wmdsoft.androkkid.utils

Public Class Widget


#Region "Class initializers"
    ''' <summary>
    ''' Graphics are read from a gfx folder beside the running assembly, and LoadWidget appends the
    ''' theme subfolder to DirGfx.
    ''' </summary>
    Private DirWidget As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    Private BaseDirGfx As String = DirWidget + "/gfx"
    Private DirGfx As String = BaseDirGfx
    ''' <summary>
    ''' Starting size only: LoadWidget replaces it with the dimensions of background.png, and
    ''' GetDimension reports it.
    ''' </summary>
    Private WidthWidget As Integer = 420
    Private HeightWidget As Integer = 180
    ''' <summary>
    ''' Ratio of a 480 by 640 reference screen (640 by 480 when rotated) to the real screen, set in
    ''' LoadWidget; scaleHeight is passed to the font.
    ''' </summary>
    Private scaleWidth As Single
    Private scaleHeight As Single
    Private SettingsFile As String
    ''' <summary>
    ''' Starts True so the first DrawWidget call builds the canvas, and is cleared as soon as a
    ''' rebuild begins.
    ''' </summary>
    Private forceRefresh As Boolean = True
    ''' <summary>
    ''' Converted to Integer and passed as the first argument of the UpdateManager.
    ''' </summary>
    Private updateRate As Single = 60

#End Region

#Region "Class variables"
    ''' <summary>
    ''' The background and key images are loaded once from the theme folder and released in
    ''' DisposeWidget.
    ''' </summary>
    Private BGApp As Bitmap

    Private img0 As Bitmap
    Private img1 As Bitmap
    Private img2 As Bitmap
    Private img3 As Bitmap
    Private img4 As Bitmap
    Private img5 As Bitmap
    Private img6 As Bitmap
    Private img7 As Bitmap
    Private img8 As Bitmap
    Private img9 As Bitmap
    Private imgSep As Bitmap

    Private imgC As Bitmap
    Private imgAdd As Bitmap
    Private imgSub As Bitmap
    Private imgMul As Bitmap
    Private imgDiv As Bitmap
    Private imgEq As Bitmap
    Private imgResult As Bitmap

    ''' <summary>
    ''' inNumber1 is the first operand or a chained result, oper is one of + - x : or empty, and
    ''' inNumber2 is set only when = is pressed. After LoadWidget, outResult is never empty.
    ''' </summary>
    Private inNumber1 As String
    Private inNumber2 As String
    Private oper As String
    Private outResult As String
    ''' <summary>
    ''' True while the display shows a result, which the next digit replaces.
    ''' </summary>
    Private newEntry As Boolean
    ''' <summary>
    ''' Where the result text was last drawn, computed in DrawWidget so that the text is
    ''' right-aligned in the strip.
    ''' </summary>
    Private resultXPos As Integer
    Private resultYPos As Integer
    Private bmpApp As Bitmap

    Private fntDigits As WidgetFont
    Private fntResult As WidgetFont
    Private fntFunction As WidgetFont
    ''' <summary>
    ''' Both managers are created in LoadWidget, which must succeed before drawing or clicking can
    ''' work.
    ''' </summary>
    Private updateMgr As UpdateManager

    Private widgetMgr As WidgetManager

#End Region

#Region "Class constants"
    Private Const ICON_SPACING As Single = 2
    ''' <summary>
    ''' Limits typed entries and calc results, counted as string length, including any sign and
    ''' decimal point.
    ''' </summary>
    Private Const MAX_DIGITS As Single = 12


#End Region

#Region "Class lifecycle"
    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Try
            SettingsFile = PathSettingsFile

            ' At rotation 0 the reference is 480 wide by 640 high, and otherwise the axes swap.
            ' For example, on a 240 by 320 portrait screen both scales are 2.0.
            If SystemState.DisplayRotation = 0 Then
                scaleWidth = 480.0 / Screen.PrimaryScreen.Bounds.Width
                scaleHeight = 640.0 / Screen.PrimaryScreen.Bounds.Height
            Else
                scaleWidth = 640.0 / Screen.PrimaryScreen.Bounds.Width
                scaleHeight = 480.0 / Screen.PrimaryScreen.Bounds.Height
            End If

            Dim fontName As String = "Verdana"
            Dim fontSize As Integer = 9
            Dim fontColor As String = "255,120,120"
            Dim fontStyle As String = "Regular"

            ' fntDigits is the only font created here, and it draws the result text.
            fntDigits = New WidgetFont(fontName, _
                                    fontSize, _
                                    fontStyle, _
                                    fontColor, _
                                    scaleHeight)


            updateMgr = New UpdateManager(CInt(updateRate), 0)
            DirGfx = DirGfx + "/default"

            ' A missing image throws and is shown as a message. Any bitmaps loaded before the
            ' failure stay assigned.
            BGApp = New Bitmap(DirGfx + "/background.png")

            'Set the True Dimensions for the current theme
            WidthWidget = BGApp.Width
            HeightWidget = BGApp.Height
            widgetMgr = New WidgetManager(BGApp, True)

            img0 = New Bitmap(DirGfx + "/0.png")
            img1 = New Bitmap(DirGfx + "/1.png")
            img2 = New Bitmap(DirGfx + "/2.png")
            img3 = New Bitmap(DirGfx + "/3.png")
            img4 = New Bitmap(DirGfx + "/4.png")
            img5 = New Bitmap(DirGfx + "/5.png")
            img6 = New Bitmap(DirGfx + "/6.png")
            img7 = New Bitmap(DirGfx + "/7.png")
            img8 = New Bitmap(DirGfx + "/8.png")
            img9 = New Bitmap(DirGfx + "/9.png")
            imgSep = New Bitmap(DirGfx + "/Sep.png")

            imgC = New Bitmap(DirGfx + "/C.png")
            imgAdd = New Bitmap(DirGfx + "/Add.png")
            imgSub = New Bitmap(DirGfx + "/Sub.png")
            imgMul = New Bitmap(DirGfx + "/Mul.png")
            imgDiv = New Bitmap(DirGfx + "/Div.png")
            imgEq = New Bitmap(DirGfx + "/Eq.png")

            imgResult = New Bitmap(DirGfx + "/result.png")

            ' Start state: nothing is pending and the display shows 0.
            inNumber1 = ""
            inNumber2 = ""
            outResult = "0"
            oper = ""


        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error 6")
        End Try

    End Sub

    Public Sub DrawWidget(ByRef g As Graphics, _
                                 ByVal Name As String, _
                                 ByVal Position As Rectangle, _
                                 ByVal IA As ImageAttributes, _
                                 ByVal Inflate As Single)
        Try

            ' The canvas is rebuilt only when canUpdate, given forceRefresh, returns True.
            ' Otherwise the last composed canvas is drawn again below.
            If updateMgr.canUpdate(forceRefresh, Nothing) Then
                updateMgr.setUpdating(True)
                ' Cleared before composing, so a click handled later sets it again for the next
                ' call.
                forceRefresh = False

                Dim x As Single = ICON_SPACING
                Dim y As Single = ICON_SPACING
                Dim yNext As Single = ICON_SPACING


                ' Passing handleClick here registers it as the click callback. The string ids
                ' given to each showImageAt call below match those tested in handleClick.
                widgetMgr.drawBackground(IA, AddressOf handleClick)
                x = ICON_SPACING
                y = ICON_SPACING

                widgetMgr.showImageAt(imgResult, x, y, "", Nothing)

                ' Right-aligns the text near the strip's right edge. For example, with x 2, a
                ' 300-pixel strip and 40-pixel text, 2+2+300-40-5 = 259, so the text ends at 299.
                resultXPos = x + ICON_SPACING + imgResult.Width - widgetMgr.getTextWidth(outResult, fntDigits) - 5
                resultYPos = y + 5
                widgetMgr.showTextAt(outResult, fntDigits, resultXPos, resultYPos, imgResult.Width, 1, True, "", Nothing)

                x = x + imgResult.Width + ICON_SPACING
                widgetMgr.showImageAt(imgEq, x, y, "=", Nothing)

                ' The = key sits to the right of the strip, and C sits directly below it in the
                ' same column.
                yNext = y + imgEq.Height + ICON_SPACING
                widgetMgr.showImageAt(imgC, x, yNext, "C", Nothing)
                ' Below the strip come three rows: the separator and operators, then digits 0 to
                ' 4, then 5 to 9. Each row starts at the left margin and advances by the previous
                ' image's width plus the spacing.
                x = ICON_SPACING
                y = y + ICON_SPACING + imgResult.Height
                widgetMgr.showImageAt(imgSep, x, y, ".", Nothing)
                x = x + imgSep.Width + ICON_SPACING
                widgetMgr.showImageAt(imgAdd, x, y, "+", Nothing)
                x = x + imgAdd.Width + ICON_SPACING
                widgetMgr.showImageAt(imgSub, x, y, "-", Nothing)
                x = x + imgSub.Width + ICON_SPACING
                widgetMgr.showImageAt(imgMul, x, y, "x", Nothing)
                x = x + imgMul.Width + ICON_SPACING
                widgetMgr.showImageAt(imgDiv, x, y, ":", Nothing)

                x = ICON_SPACING
                y = y + ICON_SPACING + imgDiv.Height
                widgetMgr.showImageAt(img0, x, y, "0", Nothing)
                x = x + img0.Width + ICON_SPACING
                widgetMgr.showImageAt(img1, x, y, "1", Nothing)
                x = x + img1.Width + ICON_SPACING
                widgetMgr.showImageAt(img2, x, y, "2", Nothing)
                x = x + img2.Width + ICON_SPACING
                widgetMgr.showImageAt(img3, x, y, "3", Nothing)
                x = x + img3.Width + ICON_SPACING
                widgetMgr.showImageAt(img4, x, y, "4", Nothing)

                x = ICON_SPACING
                ' The row step takes its height from img6, which is one of this row's images.
                y = y + ICON_SPACING + img6.Height
                widgetMgr.showImageAt(img5, x, y, "5", Nothing)
                x = x + img5.Width + ICON_SPACING
                widgetMgr.showImageAt(img6, x, y, "6", Nothing)
                x = x + img6.Width + ICON_SPACING
                widgetMgr.showImageAt(img7, x, y, "7", Nothing)
                x = x + img7.Width + ICON_SPACING
                widgetMgr.showImageAt(img8, x, y, "8", Nothing)
                x = x + img8.Width + ICON_SPACING
                widgetMgr.showImageAt(img9, x, y, "9", Nothing)

            End If

            ' Runs on every call, even without a rebuild, so the host always receives the current
            ' canvas at Position.
            widgetMgr.drawWidget(g, Position)

            updateMgr.setUpdating(False)

        Catch e As Exception
            ' Reset here as well, so a failure while composing does not leave the manager marked
            ' as updating.
            updateMgr.setUpdating(False)
            MsgBox(e.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error 5")
        End Try
    End Sub

    Public Sub DisposeWidget()

        Try
            ' The null checks let this run after a LoadWidget that failed partway.
            For Each bmp As Bitmap In {BGApp, img0, img1, img2, img3, img4, img5, img6, img7, img8, img9, imgSep, imgC, imgAdd, imgSub, imgMul, imgDiv, imgEq, imgResult}
                If bmp IsNot Nothing Then bmp.Dispose()
            Next

        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error 4")
        End Try
    End Sub

    Public Sub ClickOnWidget(ByVal Position As Rectangle, ByVal PointMouse As Point)
        Try
            ' Hit-testing is done by the WidgetManager, using the handleClick callback registered
            ' in DrawWidget.
            widgetMgr.onClick(PointMouse)
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error 3")
        End Try
    End Sub

    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        Try

            ' Matching ignores case. Any other string returns 0, the Integer default, and so does
            ' a null argument after its error message.
            Select Case WidthHeight.ToLower

                Case "width"

                    Return WidthWidget

                Case "height"

                    Return HeightWidget

            End Select

        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error 2")
        End Try
    End Function
#End Region

#Region "Click handler"
    ''' <summary>
    ''' Maps a key id to a calculator action. Returns True for a known key, and False for an unknown
    ''' id or an exception.
    ''' </summary>
    Public Function handleClick(ByVal id As String, _
                                ByVal info As ClickInfo, _
                                ByVal rect As Rectangle) As Boolean
        Try

            If id = "0" Then
                ' A 0 is ignored while the display shows 0, so leading zeros don't build up; after
                ' 5, a 0 gives 50.
                If outResult <> "0" Then
                    addDigit("0")
                End If

                Return True
            End If

            If id = "1" Then
                addDigit("1")
                Return True
            End If
            If id = "2" Then
                addDigit("2")
                Return True
            End If
            If id = "3" Then
                addDigit("3")
                Return True
            End If
            If id = "4" Then
                addDigit("4")
                Return True
            End If
            If id = "5" Then
                addDigit("5")
                Return True
            End If
            If id = "6" Then
                addDigit("6")
                Return True
            End If
            If id = "7" Then
                addDigit("7")
                Return True
            End If
            If id = "8" Then
                addDigit("8")
                Return True
            End If
            If id = "9" Then
                addDigit("9")
                Return True
            End If
            If id = "." Then
                ' A second point is refused, so 12.5 stays 12.5. After a result the point is
                ' accepted, because addDigit first resets the display, giving "0.".
                If newEntry Or Not outResult.Contains(".") Then addDigit(".")
                Return True
            End If
            If id = "C" Then
                outResult = "0"
                inNumber1 = ""
                inNumber2 = ""
                oper = ""
                forceRefresh = True
                Return True
            End If
            ' An operator stores the shown value as the first operand, or the result of the pending
            ' operation with it, and starts a new entry at "0". No refresh is forced, so the strip
            ' keeps its old text until the next digit.
            If id = "+" Then
                ' For example, 2 + 3 + stores calc("2","3","+") = 5. Pressing 2 + then x stores
                ' calc("2","0","+") = 2, so switching operators keeps the operand.
                inNumber1 = If(oper = "", outResult, calc(inNumber1, outResult, oper))
                outResult = "0"
                oper = "+"
                Return True
            End If
            If id = "-" Then
                inNumber1 = If(oper = "", outResult, calc(inNumber1, outResult, oper))
                outResult = "0"
                oper = "-"
                Return True
            End If
            If id = "x" Then
                inNumber1 = If(oper = "", outResult, calc(inNumber1, outResult, oper))
                outResult = "0"
                oper = "x"
                Return True
            End If
            If id = ":" Then
                inNumber1 = If(oper = "", outResult, calc(inNumber1, outResult, oper))
                outResult = "0"
                oper = ":"
                Return True
            End If
            If id = "=" Then
                inNumber2 = outResult
                ' Calculates only when an operand, an operator and a second value are all present.
                ' After a result the state is cleared, so pressing = again does nothing, and the next
                ' digit starts a new entry.
                If inNumber1 <> "" And inNumber2 <> "" And oper <> "" Then
                    ' An Error or Overflow result becomes inNumber1 if an operator follows, and
                    ' the next calc on it returns Error because that text can't convert to Double.
                    outResult = calc(inNumber1, inNumber2, oper)
                    inNumber1 = ""
                    inNumber2 = ""
                    oper = ""
                    newEntry = True
                    forceRefresh = True
                End If
                Return True
            End If

            Return False

        Catch e As Exception
            Return False
        End Try

    End Function
#End Region

#Region "Calc methods"
    ''' <summary>
    ''' Declared without a return type, so it returns Object. The value is always a string: the
    ''' result rounded to 2 decimals, Overflow when that text is longer than MAX_DIGITS, or Error
    ''' when an operand can't be converted.
    ''' </summary>
    Private Function calc(ByVal nr1 As String, ByVal nr2 As String, ByVal oper As String)
        Try
            ' The strings convert implicitly to Double using the current culture, and a
            ' non-numeric string throws and ends as Error.
            Dim val1 As Double = nr1
            Dim val2 As Double = nr2
            Dim valT As Double = 0
            Dim result As String = ""

            If oper = "+" Then
                valT = val1 + val2
            ElseIf oper = "-" Then
                valT = val1 - val2
            ElseIf oper = "x" Then
                valT = val1 * val2
            ElseIf oper = ":" Then
                valT = val1 / val2
            End If

            ' Math.Round to 2 places rounds halves to even; for example, 10 : 3 gives 3.33.
            result = Math.Round(valT, 2).ToString

            ' For example, 999999 x 999999 = 999998000001 has 12 characters and is kept, while
            ' 1000000 x 1000000 has 13 and becomes Overflow.
            If result.Length > MAX_DIGITS Then
                Return "Overflow"
            End If

            Return result

        Catch e As Exception
            Return "Error"
        End Try
    End Function

    Private Sub addDigit(ByVal digit As String)

        ' A shown result is replaced by the new entry. Entry stops at MAX_DIGITS characters. A
        ' leading "0" is replaced by a digit but kept before ".", which gives "0.".
        If newEntry Then
            outResult = "0"
            newEntry = False
        End If
        ' The length is checked before appending, so an entry tops out at exactly MAX_DIGITS
        ' characters.
        If outResult.Length < MAX_DIGITS Then
            If outResult = "0" And digit <> "." Then
                outResult = ""
            End If
            outResult = outResult + digit
            forceRefresh = True
        End If
    End Sub
#End Region
End Class
