Imports System.IO

Namespace Global.ElnetoShared

    ''' <summary>Utilities shared by the modules.</summary>
    Public Class CYSUtil

        Public Shared Function YSUtil_GetAppTitle() As String
            Return "Elneto Software"
        End Function

        ''' <summary>The application title's folder under the user's application data, created when missing.</summary>
        Public Shared Function YSUtil_GetAppDataFolder() As String
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), YSUtil_GetAppTitle())
            Directory.CreateDirectory(folder)
            Return folder
        End Function

        Public Shared Function YSUtil_MsgBox(ByVal prompt As String, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly,
                                            Optional ByVal title As String = Nothing) As MsgBoxResult
            Return MsgBox(prompt, buttons, If(title, YSUtil_GetAppTitle()))
        End Function

        ''' <summary>True when the text holds every word of wanted, whatever the case.</summary>
        Public Shared Function YSUtil_Compare(ByVal text As String, ByVal wanted As String) As Boolean
            Return wanted.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries).
                All(Function(word) InStr(text, word, CompareMethod.Text) > 0)
        End Function

        ''' <summary>Drops quote marks and the characters that a file name can't hold.</summary>
        Public Shared Function YSUtil_MakeValidFileName(ByVal fileName As String) As String
            Return New String(fileName.Where(Function(c) Not "'""\/:*?<>|".Contains(c) AndAlso Not Char.IsControl(c)).ToArray)
        End Function

        Public Shared Function OutlookTypeName(ByVal item As Object) As String
            Return TypeName(item)
        End Function

    End Class

End Namespace
