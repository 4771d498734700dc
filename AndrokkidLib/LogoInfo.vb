Namespace wmdsoft.androkkid.widget

    ''' <summary>
    ''' A widget's start-up screen: its logo, title, text and web address, drawn through its manager
    ''' onto the host's Graphics at Position.
    ''' </summary>
    Public Class LogoInfo
        Private ReadOnly logoPath, title, text, address As String
        Private ReadOnly manager As WidgetManager
        Private ReadOnly g As System.Drawing.Graphics
        Private ReadOnly ia As ImageAttributes
        Private ReadOnly position As Rectangle

        Public Sub New(ByVal logoPath As String, ByVal title As String, ByVal text As String, ByVal address As String, _
                       ByVal manager As WidgetManager, ByVal g As System.Drawing.Graphics, ByVal ia As ImageAttributes, ByVal position As Rectangle)
            Me.logoPath = logoPath
            Me.title = title
            Me.text = text
            Me.address = address
            Me.manager = manager
            Me.g = g
            Me.ia = ia
            Me.position = position
        End Sub

        ''' <summary>
        ''' Draws the whole screen in one go. UpdateManager.canUpdate calls it on each poll while a
        ''' logo is passed in.
        ''' </summary>
        Friend Sub draw()
            Dim font As New WidgetFont()
            ' Passing Nothing keeps the manager's current click handler. Redrawing the background
            ' also drops all earlier click areas.
            manager.drawBackground(ia, Nothing, position)
            Dim y As Integer = 5
            If IO.File.Exists(logoPath) Then
                Using logo As New Bitmap(logoPath)
                    ' showImageAt returns the logo's bottom edge, so a 40 pixel high logo gives y
                    ' = 5 + 40 + 5 = 50.
                    y = manager.showImageAt(logo, 5, y) + 5
                End Using
            End If
            For Each line As String In New String() {title, text, address}
                ' showTextAt returns -1 when the text would run past the widget's bottom, and
                ' Math.Max then keeps y at its last value. The width leaves a 5 pixel margin on
                ' each side.
                y = Math.Max(y, manager.showTextAt(line, font, 5, y, manager.width - 10, 3, False))
            Next
            ' This also stores position, which onClick later uses to map taps.
            manager.drawWidget(g, position)
        End Sub
    End Class

End Namespace
