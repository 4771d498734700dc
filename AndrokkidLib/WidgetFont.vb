Namespace wmdsoft.androkkid.widget

    ''' <summary>
    ''' A font of a widget: family, size, style ("Regular", "Bold", "Bold Italic"...), colour "R,G,B",
    ''' and whether its text is drawn outlined or with a shadow. The size is divided by the screen scale.
    ''' </summary>
    Public Class WidgetFont
        Public ReadOnly font As Font
        Public ReadOnly color As Color
        Public ReadOnly outlined As Boolean
        Public ReadOnly shadowed As Boolean

        Public Sub New()
            Me.New("Tahoma", 9, "Regular", "255,255,255", 1)
        End Sub

        Public Sub New(ByVal family As String, ByVal size As Integer, ByVal style As String, ByVal color As String, ByVal scale As Single, _
                       Optional ByVal outlined As Boolean = False, Optional ByVal shadowed As Boolean = False)
            Dim fontStyle As FontStyle = Drawing.FontStyle.Regular
            Try
                fontStyle = [Enum].Parse(GetType(FontStyle), Replace(Trim(style), " ", ","), True)
            Catch ex As Exception
            End Try
            If scale <= 0 Then scale = 1
            Me.font = New Font(family, Math.Max(1, size / scale), fontStyle)
            Dim rgb() As String = Split(color, ",")
            Me.color = Drawing.Color.FromArgb(CInt(rgb(0)), CInt(rgb(1)), CInt(rgb(2)))
            Me.outlined = outlined
            Me.shadowed = shadowed
        End Sub
    End Class

End Namespace
