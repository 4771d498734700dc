Namespace Global

    ''' <summary>
    ''' The process list of the phone's tool-help snapshot.
    ''' </summary>
    Public Class PROCESSENTRY32

        ''' <summary>
        ''' A running process: its id, its name and the path of its program file.
        ''' </summary>
        Public Class WMDProcess
            Public ProcessId As Integer
            Public ProcessName As String
            Public Exe As String

            ''' <summary>
            ''' The processes running now, in the order of their ids.
            ''' </summary>
            Public Shared Function GetProcesses() As WMDProcess()
                Dim list As New List(Of WMDProcess)
                For Each p As Process In Process.GetProcesses().OrderBy(Function(x) x.Id)
                    ' A process that ends while the list is read is left out.
                    Try
                        Dim entry As New WMDProcess With {.ProcessId = p.Id, .ProcessName = p.ProcessName, .Exe = p.ProcessName}
                        Try
                            entry.Exe = p.MainModule.FileName
                        Catch ex As Exception
                        End Try
                        list.Add(entry)
                    Catch ex As Exception
                    End Try
                Next
                Return list.ToArray()
            End Function
        End Class

    End Class

End Namespace
