Namespace wmdsoft.androkkid.widget

    ''' <summary>
    ''' The versions of the library's interface that it serves: version 1.
    ''' </summary>
    Public Class Version
        Private Const SERVED As Integer = 1

        Public Function isSupported(ByVal version As Integer) As Boolean
            Return version = SERVED
        End Function
    End Class

End Namespace
