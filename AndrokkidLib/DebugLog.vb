Namespace wmdsoft.androkkid.widget

    ''' <summary>
    ''' A widget's log file. A message is written when its level (LOG_ERROR 1 ... LOG_DEBUG 4) is within
    ''' the configured one; a level of 0 or "none" writes nothing. The file keeps its last maxLines lines,
    ''' and is started afresh by a new log.
    ''' </summary>
    Public Class DebugLog
        Public Const LOG_ERROR As Integer = 1
        Public Const LOG_DEBUG As Integer = 4

        Private ReadOnly path As String
        Private ReadOnly maxLines As Integer
        Private ReadOnly level As Single

        Public Sub New(ByVal path As String, ByVal maxLines As Integer, ByVal level As String)
            Me.path = path
            Me.maxLines = maxLines
            Me.level = Val(level)
            If isLogging Then IO.File.WriteAllText(path, "")
        End Sub

        Public ReadOnly Property isLogging() As Boolean
            Get
                Return level > 0
            End Get
        End Property

        ''' <summary>
        ''' Returns the line logged ("" when the level is off); it goes to the file where writeFile holds.
        ''' </summary>
        Public Function log(ByVal level As Single, ByVal text As String, Optional ByVal writeFile As Boolean = True) As String
            If level > Me.level Or Not isLogging Then Return ""
            Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & level & "] " & text
            If writeFile Then
                SyncLock Me
                    Dim lines As New List(Of String)
                    If IO.File.Exists(path) Then lines.AddRange(IO.File.ReadAllLines(path))
                    lines.Add(line)
                    IO.File.WriteAllLines(path, lines.Skip(Math.Max(0, lines.Count - maxLines)))
                End SyncLock
            End If
            Return line
        End Function
    End Class

End Namespace
