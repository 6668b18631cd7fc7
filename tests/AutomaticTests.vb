Imports System.IO
Imports Microsoft.Office.Interop.Outlook

''' <summary>
''' Mail filed into the Inbox through Arrive is redirected without a click here. The explorer that
''' Host opens watches the Inbox, and the constructor turns automatic mode on and sets a target
''' address.
''' </summary>
Public Class AutomaticTests
    Inherits Host

    Public Sub New()
        Save("RedirectToEmailAddress", "me@mobile.example")
        Save("AutomaticModeWanted", "1")
    End Sub

    <Fact>
    Public Sub NewMailIsRedirectedOnlyInAutomaticMode()
        ' Only mail that arrives while AutomaticModeWanted is "1" is sent, so the sink holds just
        ' the "On" copy.
        Save("AutomaticModeWanted", "0")
        Arrive(NewMail("Off"))
        Save("AutomaticModeWanted", "1")
        Arrive(NewMail("On"))
        Assert.Single(Sink.Messages)
        Assert.Contains("Subject: On", Sink.Messages(0))
    End Sub

    <Theory>
    <InlineData("SubjectLine", "urgent")>
    <InlineData("EmailFrom", "bob")>
    <InlineData("EmailFromAddress", "BOB@example")>
    <InlineData("AttachmentName", "report")>
    Public Sub EachFilterPicksItsMail(filter As String, wanted As String)
        Save("RedirectAllEmail", "False")
        Save(filter & "Enabled", "1")
        Save(filter, wanted)
        Dim other As MailItem = NewMail("Routine")
        other.Sender = New AddressEntry("Zed Other", "zed@example.org")
        Arrive(other)
        Dim match As MailItem = NewMail("Urgent report")
        match.Attachments.Add(New Attachment("Report.pdf", {1}))
        Arrive(match)
        Assert.Single(Sink.Messages)
        Assert.Contains("Subject: Urgent report", Sink.Messages(0))
    End Sub

    <Fact>
    Public Sub SendWindowsHoldMissOrAreVetoed()
        Dim hour As Integer = Now.Hour
        SetWindow("OnlySend", 2, hour + 1, hour + 2)
        Arrive(NewMail("Missed"))
        SetWindow("OnlySend", 1, hour + 1, hour + 2)
        Arrive(NewMail("Missed"))
        SetWindow("OnlySend", 2, hour, hour + 1)
        Arrive(NewMail("Second window"))
        Save("OnlySendBetween2", "0")
        ' At hour 10 this window runs from 22 to 11 across midnight. At hour 22 or 23 it runs from
        ' 21 or 22 to 1. Each of these contains the current hour.
        SetWindow("OnlySend", 1, If(hour <= 21, 22, hour - 1), If(hour <= 21, hour + 1, 1))
        Arrive(NewMail("Across midnight"))
        ' The NeverSend window vetoes this mail even though OnlySend window 1 still covers the
        ' hour.
        SetWindow("NeverSend", 1, hour, hour + 1)
        Arrive(NewMail("Vetoed"))
        Assert.Equal(2, Sink.Messages.Count)
        Assert.Contains("Subject: Second window", Sink.Messages(0))
        Assert.Contains("Subject: Across midnight", Sink.Messages(1))
    End Sub

    ''' <summary>
    ''' Writes the three keys of one window, for example OnlySendBetween2, OnlySendStartingAt2Hour
    ''' and OnlySendEndingAt2Hour. Mod 24 turns hour 24 or 25 into 0 or 1 near midnight.
    ''' </summary>
    Private Shared Sub SetWindow(kind As String, number As Integer, startHour As Integer, endHour As Integer)
        Save(kind & "Between" & number, "1")
        Save(kind & "StartingAt" & number & "Hour", startHour Mod 24)
        Save(kind & "EndingAt" & number & "Hour", endHour Mod 24)
    End Sub

    <Fact>
    Public Sub OnlySendWhenIdleWaitsForAScreenSaver()
        Save("OnlySendWhenIdle", "1")
        Arrive(NewMail("Busy"))
        ' The test expects the add-in to treat a running .scr process as the user being idle, so a
        ' copy of sleep under that name runs while the second mail arrives. The first mail, with
        ' no such process, stays unsent.
        Dim saver As String = Path.Combine(Path.GetTempPath(), "idle.scr")
        File.Copy("/bin/sleep", saver, True)
        Using screenSaver As Process = Process.Start(saver, "30")
            Arrive(NewMail("Idle"))
            screenSaver.Kill()
        End Using
        Assert.Single(Sink.Messages)
        Assert.Contains("Subject: Idle", Sink.Messages(0))
    End Sub

End Class
