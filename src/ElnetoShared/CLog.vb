Imports System.IO

Namespace Global.ElnetoShared

    ''' <summary>The modules' log file in the application data folder.</summary>
    Public Class CLog

        Public Sub SaveMessage(ByVal section As String, ByVal title As String, ByVal message As String)
            ' Each call appends one line of time, section, title and message, creating Log.txt
            ' when it is missing, in the folder that YSUtil_GetAppDataFolder creates if needed.
            File.AppendAllText(Path.Combine(CYSUtil.YSUtil_GetAppDataFolder(), "Log.txt"),
                Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & section & " " & title & ": " & message & vbCrLf)
        End Sub

    End Class

End Namespace
