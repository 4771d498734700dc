Namespace wmdsoft.androkkid.widget

    ''' <summary>
    ''' A settings file of "key=value" lines (keys match ignoring case). A value, or a default, of yes or
    ''' no comes back as "True" or "False", so that CBool and a Boolean take it.
    ''' </summary>
    Public Class WidgetSettings
        Private ReadOnly path As String

        Public Sub New(ByVal path As String)
            Me.path = path
        End Sub

        Public Function getSetting(ByVal key As String, ByVal defaultValue As Object) As String
            Dim value As String = CStr(defaultValue)
            If IO.File.Exists(path) Then
                For Each line As String In IO.File.ReadAllLines(path)
                    Dim separator As Integer = line.IndexOf("="c)
                    If separator > 0 AndAlso String.Equals(line.Substring(0, separator).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                        value = line.Substring(separator + 1).Trim()
                        Exit For
                    End If
                Next
            End If
            Select Case LCase(value)
                Case "yes"
                    Return "True"
                Case "no"
                    Return "False"
            End Select
            Return value
        End Function

        ''' <summary>
        ''' Sets key to value in the file, in place of an earlier value.
        ''' </summary>
        Public Sub addSetting(ByVal key As String, ByVal value As String)
            Dim lines As New List(Of String)
            If IO.File.Exists(path) Then lines.AddRange(IO.File.ReadAllLines(path))
            lines.RemoveAll(Function(line) String.Equals(Split(line, "=")(0).Trim(), key, StringComparison.OrdinalIgnoreCase))
            lines.Add(key & "=" & value)
            IO.File.WriteAllLines(path, lines)
        End Sub

        Public Sub clearSettings()
            IO.File.WriteAllText(path, "")
        End Sub
    End Class

End Namespace
