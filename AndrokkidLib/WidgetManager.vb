Namespace wmdsoft.androkkid.widget

    ''' <summary>
    ''' Draws a widget into an image of its own, keeps the click areas of what it drew, and paints the
    ''' image into the host's Graphics. A tap is mapped through the Position of the last drawWidget and
    ''' handed to the widget's handler with the id and info of the area under it.
    ''' </summary>
    Public Class WidgetManager
        Private ReadOnly background As Bitmap
        Private ReadOnly image As Bitmap
        Private ReadOnly gx As System.Drawing.Graphics
        Private ReadOnly shadowText As Boolean
        Private handler As WMDAndrokkidLib.ClickHandler
        Private ia As ImageAttributes
        Private position As Rectangle
        Private ReadOnly areas As New List(Of Tuple(Of String, Rectangle, ClickInfo))

        Public Sub New(ByVal background As Bitmap, ByVal shadowText As Boolean)
            Me.background = background
            Me.shadowText = shadowText
            image = New Bitmap(background.Width, background.Height)
            gx = System.Drawing.Graphics.FromImage(image)
            position = New Rectangle(0, 0, image.Width, image.Height)
        End Sub

        Friend ReadOnly Property width() As Integer
            Get
                Return image.Width
            End Get
        End Property

        ''' <summary>
        ''' Starts a new image from the background, with no click areas; a handler given replaces the one held.
        ''' </summary>
        Public Sub drawBackground(ByVal ia As ImageAttributes, ByVal handler As WMDAndrokkidLib.ClickHandler, Optional ByVal position As Rectangle = Nothing)
            Me.ia = ia
            If handler IsNot Nothing Then Me.handler = handler
            If Not position.IsEmpty Then Me.position = position
            gx.Clear(Color.Transparent)
            gx.DrawImage(background, 0, 0, image.Width, image.Height)
            clearClickAreas()
        End Sub

        Public Sub clearClickAreas()
            areas.Clear()
        End Sub

        Public Sub addClickArea(ByVal id As String, ByVal rect As Rectangle, ByVal info As Object)
            If id = "" Then Return
            areas.Add(Tuple.Create(id, rect, New ClickInfo(info)))
        End Sub

        ''' <summary>
        ''' Draws img at x, y, scaled to w x h where given, and returns the y below it.
        ''' </summary>
        Public Function showImageAt(ByVal img As Image, ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, _
                                    Optional ByVal id As String = "", Optional ByVal info As Object = Nothing) As Integer
            Dim rect As New Rectangle(x, y, w, h)
            If rect.Width > 0 And rect.Height > 0 Then gx.DrawImage(img, rect)
            addClickArea(id, rect, info)
            Return rect.Bottom
        End Function

        Public Function showImageAt(ByVal img As Image, ByVal x As Double, ByVal y As Double, ByVal id As String, Optional ByVal info As Object = Nothing) As Integer
            Return showImageAt(img, x, y, img.Width, img.Height, id, info)
        End Function

        Public Function showImageAt(ByVal img As Image, ByVal x As Double, ByVal y As Double) As Integer
            Return showImageAt(img, x, y, "")
        End Function

        ''' <summary>
        ''' Draws img at percent of its own size.
        ''' </summary>
        Public Function showImageAt(ByVal img As Image, ByVal x As Double, ByVal y As Double, ByVal percent As Integer, _
                                    Optional ByVal id As String = "", Optional ByVal info As Object = Nothing) As Integer
            Return showImageAt(img, x, y, img.Width * percent \ 100, img.Height * percent \ 100, id, info)
        End Function

        ''' <summary>
        ''' Draws text at x, y within width, wrapped at words (a word wider than width stands whole on
        ''' a line of its own) to at most maxLines lines; the callers' flag changes nothing here.
        ''' Returns the y below it, or -1 (drawing nothing) where it does not fit above the bottom of
        ''' the widget.
        ''' </summary>
        Public Function showTextAt(ByVal text As String, ByVal font As WidgetFont, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, _
                                   Optional ByVal maxLines As Integer = 1, Optional ByVal flag As Boolean = False, _
                                   Optional ByVal id As String = "", Optional ByVal info As Object = Nothing) As Integer
            Dim lines As List(Of String) = wrap(text, font, width)
            If lines.Count > maxLines Then lines.RemoveRange(maxLines, lines.Count - maxLines)
            Dim lineHeight As Integer = Math.Ceiling(font.font.GetHeight(gx))
            Dim bottom As Integer = y + lineHeight * lines.Count
            If bottom > image.Height Then Return -1
            Dim textWidth As Integer = 0
            Using brush As New SolidBrush(font.color), dark As New SolidBrush(Color.Black)
                For i As Integer = 0 To lines.Count - 1
                    Dim ly As Integer = y + i * lineHeight
                    If font.outlined Then
                        For Each d As Point In New Point() {New Point(-1, 0), New Point(1, 0), New Point(0, -1), New Point(0, 1)}
                            gx.DrawString(lines(i), font.font, dark, x + d.X, ly + d.Y)
                        Next
                    End If
                    If font.shadowed Or shadowText Then gx.DrawString(lines(i), font.font, dark, x + 1, ly + 1)
                    gx.DrawString(lines(i), font.font, brush, x, ly)
                    textWidth = Math.Max(textWidth, getTextWidth(lines(i), font))
                Next
            End Using
            addClickArea(id, New Rectangle(x, y, textWidth, bottom - y), info)
            Return bottom
        End Function

        Private Function wrap(ByVal text As String, ByVal font As WidgetFont, ByVal width As Integer) As List(Of String)
            Dim lines As New List(Of String)
            For Each part As String In Split(Replace(text & "", vbCrLf, vbLf), vbLf)
                Dim line As String = ""
                For Each word As String In Split(part, " ")
                    If line <> "" AndAlso getTextWidth(line & " " & word, font) > width Then
                        lines.Add(line)
                        line = word
                    Else
                        line = IIf(line = "", word, line & " " & word)
                    End If
                Next
                lines.Add(line)
            Next
            Return lines
        End Function

        Public Function getTextWidth(ByVal text As String, ByVal font As WidgetFont) As Integer
            Return Math.Ceiling(gx.MeasureString(text, font.font).Width)
        End Function

        Public Function getTextHeight(ByVal text As String, ByVal font As WidgetFont) As Integer
            Return Math.Ceiling(gx.MeasureString(text, font.font).Height)
        End Function

        ''' <summary>
        ''' Draws a horizontal line from x1 to x2 and returns the y below it.
        ''' </summary>
        Public Function drawLineAt(ByVal color As Color, ByVal thickness As Integer, ByVal x1 As Integer, ByVal y As Integer, ByVal x2 As Integer) As Integer
            Using pen As New Pen(color, thickness)
                gx.DrawLine(pen, x1, y, x2, y)
            End Using
            Return y + thickness
        End Function

        Public Sub drawWidget(ByVal g As System.Drawing.Graphics, ByVal position As Rectangle)
            Me.position = position
            If ia Is Nothing Then ia = New ImageAttributes()
            g.DrawImage(image, position, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, ia)
        End Sub

        ''' <summary>
        ''' Hands the tap to the handler with the last drawn area under it; False where there is none.
        ''' </summary>
        Public Function onClick(ByVal point As Point) As Boolean
            If handler Is Nothing Or position.Width = 0 Or position.Height = 0 Then Return False
            Dim p As New Point((point.X - position.X) * image.Width \ position.Width, (point.Y - position.Y) * image.Height \ position.Height)
            For i As Integer = areas.Count - 1 To 0 Step -1
                If areas(i).Item2.Contains(p) Then Return handler(areas(i).Item1, areas(i).Item3, areas(i).Item2)
            Next
            Return False
        End Function
    End Class

End Namespace
