Imports Microsoft.Office.Interop.Outlook
Imports ElnetoInterfaceEngine

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part for each test: the module's settings cleared, the Outlook and engine
''' stand-ins, the module created by its ProgId and started on the engine, the explorer opened
''' unless a test opens it itself, an SMTP sink named in the settings, and the message boxes
''' answered.
''' </summary>
Public MustInherit Class Host
    Implements IDisposable

    Public Const Section As String = "EmailRedirect"
    Protected ReadOnly App As Application
    Protected ReadOnly Engine As Engine
    Protected ReadOnly AddIn As IModuleAPI
    Protected ReadOnly Sink As New SmtpSink
    Protected ReadOnly Boxes As New Dialogs

    Protected Sub New(Optional openExplorer As Boolean = True)
        Try
            DeleteSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, Section)
        Catch ex As ArgumentException
        End Try
        App = New Application("Ann Lee", "ann@example.com")
        Engine = New Engine(App)
        AddIn = CreateObject("CEmailRedirect_NET.CEmailRedirect")
        AddIn.YSStartup(Engine)
        If openExplorer Then AddIn.YSExplorerOpen(App.Explorer)
        Save("SMTPMailServer", "127.0.0.1")
        Save("SMTPPortNumber", Sink.Port)
    End Sub

    Protected Shared Sub Save(key As String, value As String)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, Section, key, value)
    End Sub

    Protected Shared Function Setting(key As String, Optional fallback As String = Nothing) As String
        Return GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, Section, key, fallback)
    End Function

    ''' <summary>A plain mail from Bob Sender to Ann Lee with Carl Copy in CC.</summary>
    Protected Function NewMail(subject As String, Optional body As String = "Hello there", Optional sent As Boolean = True) As MailItem
        Dim item As MailItem = App.CreateItem()
        item.Subject = subject
        item.Body = body
        item.Sent = sent
        item.Sender = New AddressEntry("Bob Sender", "bob@example.com")
        item.Recipients.Add(New Recipient(New AddressEntry("Ann Lee", "ann@example.com"), OlMailRecipientType.olTo))
        item.Recipients.Add(New Recipient(New AddressEntry("Carl Copy", "carl@example.com"), OlMailRecipientType.olCC))
        Return item
    End Function

    ''' <summary>Files the item in the Inbox, which raises its new-mail event.</summary>
    Protected Function Arrive(item As MailItem) As MailItem
        App.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Items.Add(item)
        Return item
    End Function

    ''' <summary>Selects the items in the explorer and clicks the module's explorer button.</summary>
    Protected Sub ClickExplorerButton(ParamArray items As Object())
        For Each item In items
            App.Explorer.Selection.Add(item)
        Next
        Assert.True(Engine.Click(1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sink.Dispose()
        Boxes.Dispose()
    End Sub
End Class
