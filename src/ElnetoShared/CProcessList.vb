Namespace Global.ElnetoShared

    Public Class CProcessList

        ''' <summary>True while a running process is a screen saver, a program whose name ends in ".scr".</summary>
        Public Function IsScreenSaverRunning() As Boolean
            Return Process.GetProcesses().Any(Function(p) p.ProcessName.EndsWith(".scr", StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace
