Imports System.IO
Imports Microsoft.Office.Interop.Outlook

Public Class BodyTests
    Inherits Host

    Public Sub New()
        Save("RedirectToEmailAddress", "me@mobile.example")
    End Sub

    ''' <summary>
    ''' ClickExplorerButton only adds to the selection, so the selection is cleared first and each
    ''' call redirects just this item. The newest sink message is its copy.
    ''' </summary>
    Private Function Redirect(item As MailItem) As String
        App.Explorer.Selection.Clear()
        ClickExplorerButton(item)
        Return Sink.Messages.Last
    End Function

    Private Function HtmlMail() As MailItem
        Dim item As MailItem = NewMail("Html")
        item.BodyFormat = OlBodyFormat.olFormatHTML
        item.HTMLBody = "<html><body><p>Hi &amp; bye</p></body></html>"
        Return item
    End Function

    <Fact>
    Public Sub PlainAndHtmlCopiesStartWithTheToAndCcLines()
        ' Plain copies get To and CC lines of recipient names ahead of the body. HTML copies get
        ' the same lines as a paragraph with bold labels, inserted right after <body>.
        Dim plain As String = Redirect(NewMail("Plain"))
        Dim html As String = Redirect(HtmlMail())
        Assert.Contains("Content-Type: text/plain", plain)
        Assert.Contains("To: Ann Lee" & vbLf & "CC: Carl Copy" & vbLf & "Hello there", plain)
        Assert.Contains("Content-Type: text/html", html)
        Assert.Contains("<body><p><strong>To:</strong> Ann Lee<br /><strong>CC:</strong> Carl Copy<br /><br /></p><p>Hi &amp; bye</p>", html)
    End Sub

    <Fact>
    Public Sub ForcedPlainTextSendsASavedCopyThatIsDeletedAgain()
        ' Forced plain text sends the HTML mail as text, with &amp; turned into &. The Inbox item
        ' stays HTML, and the converted copy leaves no extra Inbox item and no Deleted Items
        ' entry.
        Save("AlwaysSendInPlainText", "True")
        Dim item As MailItem = Arrive(HtmlMail())
        Dim sent As String = Redirect(item)
        Assert.Contains("Content-Type: text/plain", sent)
        Assert.Contains("CC: Carl Copy" & vbLf & "Hi & bye", sent)
        Assert.Equal(OlBodyFormat.olFormatHTML, item.BodyFormat)
        Assert.Equal(1, App.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Items.Count)
        Assert.Equal(0, App.Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems).Items.Count)
    End Sub

    <Theory>
    <InlineData("TakeOutBasicWhiteSpace", "one  two" & vbTab & vbTab & "three" & vbCrLf & "  " & vbCrLf & "four", "one two three" & vbLf & "four")>
    <InlineData("TakeOutWhiteSpace", "one" & vbCrLf & vbCrLf & "two   three", "CC: Carl Copy one two three")>
    <InlineData("TakeOutVowels", "Please read the attached", "Pls rd th attchd")>
    <InlineData("BasicIMTranslationsWanted", "Thanks, see you tomorrow before the Total", "thx, see u 2moro b4 the Total")>
    <InlineData("TakeOutOriginalMessage", "Short reply" & vbCrLf & "----- Original Message -----" & vbCrLf & "old text", "Short reply")>
    <InlineData("MinimumChunkSizeWanted", "short", "short      ")>
    Public Sub ShrinkOptionsShortenTheBody(optionKey As String, body As String, expected As String)
        Save(optionKey, "1")
        ' Only MinimumChunkSizeWanted uses the 39. The six spaces after "short" fill a
        ' 39-character body if the To and CC lines end in CRLF: 13 + 15 + 5 + 6. The sink drops
        ' the CR. Other cases: vowels at a word start stay ("attached" becomes "attchd"),
        ' TakeOutWhiteSpace joins even the header lines, and IM translation leaves "Total" alone.
        Save("MinimumChunkSize", "39")
        Dim sent As String = Redirect(NewMail("Shrunk", body))
        Assert.EndsWith(expected & vbLf, sent)
    End Sub

    <Fact>
    Public Sub ChunkingSendsSeveralMessagesAndTruncationCutsOne()
        ' With 20-character chunks, the 48-character body splits into pieces of 20, 20 and 8. That
        ' body is the To and CC lines with CRLF (28) plus 20 characters. Truncation then sends
        ' only the first 20, so from Subject onwards the fourth message equals the first.
        Save("MaximumChunkSize", "20")
        Save("MultipleChunksWanted", "1")
        Redirect(NewMail("Long", "0123456789abcdefghij"))
        Save("MultipleChunksWanted", "0")
        Save("MaximumChunkSizeWanted", "1")
        Redirect(NewMail("Long", "0123456789abcdefghij"))
        Assert.Equal(4, Sink.Messages.Count)
        Assert.EndsWith(vbLf & "To: Ann Lee" & vbLf & "CC: Car" & vbLf, Sink.Messages(0))
        Assert.EndsWith(vbLf & "l Copy" & vbLf & "0123456789ab" & vbLf, Sink.Messages(1))
        Assert.EndsWith(vbLf & "cdefghij" & vbLf, Sink.Messages(2))
        Assert.Equal(Sink.Messages(0).Substring(Sink.Messages(0).IndexOf("Subject")), Sink.Messages(3).Substring(Sink.Messages(3).IndexOf("Subject")))
    End Sub

    <Fact>
    Public Sub AttachmentsAndHighPriorityAreCarried()
        Save("IncludeAttachments", "True")
        Save("SendWithHighPriority", "True")
        ' The test expects the apostrophe to be dropped from the attachment name, and the copy
        ' under the app data folder to be removed after sending.
        Dim source As String = Path.Combine(Path.GetTempPath(), "it's.txt")
        File.WriteAllText(source, "attached words")
        Dim item As MailItem = NewMail("With file")
        item.Attachments.Add(source)
        ' Port 1 makes the first send fail with "Message not sent: ". The port is then restored
        ' and the item is sent twice. The assertion skips the first recorded box.
        Save("SMTPPortNumber", "1")
        ClickExplorerButton(item)
        Save("SMTPPortNumber", Sink.Port)
        Redirect(item)
        Dim sent As String = Redirect(item)
        Assert.Equal({"Message not sent: ", "Message sent successfully", "Message sent successfully"}, Boxes.Texts.Skip(1))
        Assert.False(File.Exists(Path.Combine(ElnetoShared.CYSUtil.YSUtil_GetAppDataFolder(), "its.txt")))
        Assert.Contains("Priority: urgent", sent)
        Assert.Contains("name=its.txt", sent)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("attached words")), sent)
    End Sub

End Class
