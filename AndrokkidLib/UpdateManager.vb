Namespace wmdsoft.androkkid.widget

    ''' <summary>
    ''' Says when a widget may rebuild its image: when forced, or once rate seconds have passed since the
    ''' last rebuild (the first one after wait seconds), and never while a rebuild is under way. Given a
    ''' start-up logo, it only shows that screen.
    ''' </summary>
    Public Class UpdateManager
        Private ReadOnly rate As Integer
        Private lastUpdate As Date
        Private updating As Boolean

        Public Sub New(ByVal rate As Integer, ByVal wait As Integer)
            Me.rate = rate
            lastUpdate = Now.AddSeconds(wait - rate)
        End Sub

        Public Function canUpdate(ByVal force As Boolean, ByVal logo As LogoInfo) As Boolean
            If updating Then Return False
            If logo IsNot Nothing Then
                logo.draw()
                Return False
            End If
            If force OrElse Now >= lastUpdate.AddSeconds(rate) Then
                lastUpdate = Now
                Return True
            End If
            Return False
        End Function

        Public Sub setUpdating(ByVal updating As Boolean)
            Me.updating = updating
        End Sub
    End Class

End Namespace
