Namespace wmdsoft.androkkid.widget

    ''' <summary>
    ''' What a tap hands to the widget's handler: the info object given with the click area.
    ''' </summary>
    Public Class ClickInfo
        Private ReadOnly info As Object

        Public Sub New(ByVal info As Object)
            Me.info = info
        End Sub

        Public Function getInfo() As Object
            Return info
        End Function
    End Class

End Namespace
