Namespace Global.ElnetoShared

    Public Class CProcessList

        ''' <summary>True while a running process is a screen saver, a program whose name ends in ".scr".</summary>
        Public Function IsScreenSaverRunning() As Boolean
            For Each p As Process In Process.GetProcesses()
                Try
                    If p.ProcessName.EndsWith(".scr", StringComparison.OrdinalIgnoreCase) Then Return True
                Catch ex As InvalidOperationException
                    ' the process ended after the list was taken: it is no screen saver
                End Try
            Next
            Return False
        End Function

    End Class

End Namespace
