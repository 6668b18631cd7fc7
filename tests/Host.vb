Imports Microsoft.Office.Interop.Outlook
Imports ElnetoInterfaceEngine

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part for a test: the module's settings cleared, the Outlook and engine
''' stand-ins, and the module created by its ProgId and started on the engine.
''' </summary>
Public Class Host
    Public Const Section As String = "EmailRedirect"
    Public ReadOnly App As Application
    Public ReadOnly Engine As Engine
    Public ReadOnly AddIn As IModuleAPI

    Public Sub New()
        Try
            DeleteSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, Section)
        Catch ex As ArgumentException
        End Try
        App = New Application("Ann Lee", "ann@example.com")
        Engine = New Engine(App)
        AddIn = CreateObject("CEmailRedirect_NET.CEmailRedirect")
        AddIn.YSStartup(Engine)
    End Sub

    Public Shared Function Setting(key As String, Optional fallback As String = Nothing) As String
        Return GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, Section, key, fallback)
    End Function
End Class
