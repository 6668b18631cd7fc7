Imports Microsoft.Office.Interop.Outlook

Public Class RedirectTests
    Inherits Host

    ''' <summary>
    ''' The display name appears in the To, Reply-To and From headers wherever the redirect address
    ''' is used.
    ''' </summary>
    Public Sub New()
        Save("RedirectToEmailAddress", "me@mobile.example")
        Save("RedirectToDisplayName", "My Phone")
    End Sub

    <Fact>
    Public Sub ExplorerButtonRedirectsEachSelectedMailItem()
        ' The plain Object in the selection is skipped, so two mails give two messages and two
        ' success boxes.
        ClickExplorerButton(NewMail("First"), New Object, NewMail("Second"))
        Assert.Equal(2, Sink.Messages.Count)
        Assert.Contains("Subject: Second", Sink.Messages(1))
        Assert.Equal({"Message sent successfully", "Message sent successfully"}, Boxes.Texts)
    End Sub

    <Fact>
    Public Sub ReceivedItemGoesToTheRedirectAddressWithReplyToTheSender()
        ' A received item goes to the redirect address, and its From and Reply-To are taken from
        ' the original sender.
        ClickExplorerButton(NewMail("Received"))
        Dim sent As String = Sink.Messages(0)
        Assert.Contains("RCPT TO:<me@mobile.example>", sent)
        Assert.Contains("To: ""My Phone"" <me@mobile.example>", sent)
        Assert.Contains("Reply-To: ""Bob Sender"" <bob@example.com>", sent)
        Assert.Contains("From: ""Bob Sender"" <bob@example.com>", sent)
    End Sub

    <Fact>
    Public Sub ExchangeSenderIsAnsweredAtItsSmtpAddress()
        Dim item As MailItem = NewMail("From Exchange")
        ' The sender is an EX entry whose Address is not SMTP. The reply address comes from its
        ' SMTP address, which the entry gives through PR_SMTP_ADDRESS.
        item.Sender = New AddressEntry("Bob Sender", "/o=Example/cn=Recipients/cn=bob", "EX", "bob@example.com")
        ClickExplorerButton(item)
        Assert.Contains("Reply-To: ""Bob Sender"" <bob@example.com>", Sink.Messages(0))
    End Sub

    <Fact>
    Public Sub UnsentItemKeepsItsRecipientsAndTakesTheProxyFrom()
        ' An unsent item keeps its To and CC headers, and its BCC recipient gets only an envelope
        ' RCPT. The redirect address is left out of the envelope but used as From and Reply-To.
        ' The second click reuses the selection left by the first, and with the proxy off, From is
        ' the current user's address.
        Dim item As MailItem = NewMail("Draft", sent:=False)
        item.Recipients.Add(New Recipient(New AddressEntry("Dee Blind", "dee@example.com"), OlMailRecipientType.olBCC))
        ClickExplorerButton(item)
        Save("UseFromAddressProxy", "False")
        Engine.Click(1)
        Dim sent As String = Sink.Messages(0)
        Assert.Contains("To: ""Ann Lee"" <ann@example.com>", sent)
        Assert.Contains("Cc: ""Carl Copy"" <carl@example.com>", sent)
        Assert.Contains("RCPT TO:<dee@example.com>", sent)
        Assert.DoesNotContain("RCPT TO:<me@mobile.example>", sent)
        Assert.Contains("Reply-To: ""My Phone"" <me@mobile.example>", sent)
        Assert.Contains("From: ""My Phone"" <me@mobile.example>", sent)
        Assert.Contains("From: ann@example.com", Sink.Messages(1))
    End Sub

    <Fact>
    Public Sub BlankRedirectAddressIsNotSent()
        ' With no redirect address, neither the draft nor the received item reaches the sink, and
        ' each reports "Message not sent: ".
        Save("RedirectToEmailAddress", "")
        ClickExplorerButton(NewMail("Draft", sent:=False), NewMail("Received"))
        Assert.Empty(Sink.Messages)
        Assert.Equal("Message not sent: ", Boxes.Texts(0))
        Assert.Equal("Message not sent: ", Boxes.Texts.Last)
    End Sub

    <Fact>
    Public Sub AddressBookPromptSendsToTheChosenEntryOrNothing()
        ' PickEntry 1 makes the dialog answer OK on the second list row, Fay. With -1, the next
        ' prompt is cancelled, which sends nothing and reports failure.
        Save("PromptForEmailAddresses", "1")
        App.Session.AddressEntries.Add(New AddressEntry("Eve Mobile", "eve@mobile.example"))
        App.Session.AddressEntries.Add(New AddressEntry("Fay Mobile", "fay@mobile.example"))
        Boxes.PickEntry = 1
        ClickExplorerButton(NewMail("Chosen"))
        Boxes.PickEntry = -1
        Engine.Click(1)
        Assert.Single(Sink.Messages)
        Assert.Contains("To: ""Fay Mobile"" <fay@mobile.example>", Sink.Messages(0))
        Assert.Equal({"Message sent successfully", "Message not sent: "}, Boxes.Texts)
    End Sub

    <Fact>
    Public Sub NoSelectionIsReported()
        ClickExplorerButton()
        Assert.Empty(Sink.Messages)
        Assert.Equal({"There are no items selected to redirect."}, Boxes.Texts)
    End Sub

    <Fact>
    Public Sub InspectorButtonAndMenuRedirectTheOpenItem()
        ' Button 2 and menu 3 each redirect the open item, yet the test expects one success box
        ' for the two messages.
        App.Inspector = New Inspector(NewMail("Open"))
        AddIn.YSInspectorOpen(App.Inspector)
        Assert.True(Engine.Click(2))
        Assert.True(Engine.ClickMenu(3))
        Assert.Equal(2, Sink.Messages.Count)
        Assert.Equal({"Message sent successfully"}, Boxes.Texts)
    End Sub

    <Fact>
    Public Sub AfterSendingMarksAsReadAndKeepsACopyInSentItems()
        ' After sending, the original is marked read and a copy is saved in Sent Items, while the
        ' Inbox still holds only the original.
        Save("MarkAsRead", "True")
        Save("SaveInSentItems", "True")
        Dim item As MailItem = Arrive(NewMail("Keep"))
        ClickExplorerButton(item)
        Assert.False(item.UnRead)
        Dim sentItems As Items = App.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Items
        Assert.Equal("Keep", sentItems(1).Subject)
        Assert.Equal(1, App.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Items.Count)
    End Sub

    <Fact>
    Public Sub SmtpPasswordIsStoredReturnedAndUsedDecrypted()
        ' The password is set by a command string with the value appended to the command name, and
        ' it is read back unchanged. The login the sink records carries a different text, and its
        ' " (TLS)" mark shows the login came after STARTTLS.
        Assert.Equal("noerror", AddIn.YSSendMessage("SetSMTPPasswordfrperg-42"))
        Assert.Equal("frperg-42", AddIn.YSSendMessage("GetSMTPPassword"))
        Assert.Equal("noerror", AddIn.YSSendMessage("Refresh"))
        Save("SMTPUserName", "ann")
        ClickExplorerButton(NewMail("Login"))
        Assert.Equal({"ann:secret-42 (TLS)"}, Sink.Logins)
    End Sub

End Class
