''' <summary>
''' The widget's tap callback: the id of the area hit, its info and its rectangle in widget coordinates.
''' </summary>
Public Delegate Function ClickHandler(ByVal id As String, ByVal info As wmdsoft.androkkid.widget.ClickInfo, ByVal rect As Rectangle) As Boolean
