' The host's part, as the engine does it in Outlook: the Outlook and engine stand-ins, the module
' created by its ProgId, started and shown the explorer, then commands from standard input.
Imports System.IO
Imports System.Net.Mail
Imports Microsoft.Office.Interop.Outlook
Imports ElnetoInterfaceEngine

Module Program
    Private m_appTitle As String
    Private m_app As Application
    ''' <summary>
    ''' Taken once; the mail, select and open commands all use this collection's 1-based positions.
    ''' </summary>
    Private m_inbox As Items
    Private m_engine As Engine
    Private m_addIn As IModuleAPI
    ''' <summary>
    ''' Engine lines printed so far, so each one prints only once.
    ''' </summary>
    Private m_printed As Integer

    Sub Main(args As String())
        ' Naming the module's shared library loads its assembly, where CreateObject finds the ProgId.
        m_appTitle = ElnetoShared.CYSUtil.YSUtil_GetAppTitle
        Dim user As AddressEntry
        If args.Length >= 2 Then
            user = New AddressEntry(args(0), args(1))
        Else
            Console.WriteLine("First command: user NAME <ADDRESS>")
            user = Entries(Mid(Console.ReadLine(), Len("user ") + 1))(0)
        End If
        m_app = New Application(user.Name, user.Address)
        m_inbox = m_app.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Items
        m_engine = New Engine(m_app)
        m_addIn = CreateObject("CEmailRedirect_NET.CEmailRedirect")
        ' The host keeps this order: startup with the engine, then explorer open, then the
        ' commands, and YSShutdown on quit.
        Console.WriteLine("YSStartup: " & m_addIn.YSStartup(m_engine))
        Console.WriteLine(m_addIn.FriendlyName & ", key " & m_addIn.Key & ", version " & m_addIn.Version)
        m_addIn.YSExplorerOpen(m_app.Explorer)
        PrintLines()

        Dim words As String()
        Do
            ' At the end of input ReadLine gives Nothing, which is read as quit, so the module is
            ' still shut down.
            Dim line As String = If(Console.ReadLine(), "quit")
            If Console.IsInputRedirected Then Console.WriteLine("> " & line)
            ' The added space makes the split with a limit of 2 always give two parts: "quit"
            ' gives "quit" and "", and an empty line gives "" and "".
            words = (line.Trim & " ").Split({" "c}, 2)
            ' Any command's error is printed and the loop goes on; quit still ends the loop after
            ' Run's YSShutdown, even when that call fails.
            Try
                Run(words(0), words(1).Trim)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
            PrintLines()
        Loop Until words(0) = "quit"
    End Sub

    Private Sub Run(command As String, rest As String)
        Select Case command
            Case ""
            Case "set"
                ' The value is everything after the first space and may be empty;
                ' Engine.YSSubscribeToMultipleItemEvents reads FolderCount, FolderEntryIdN and
                ' FolderStoreIdN with GetSetting, so set can supply them under the title and
                ' section the engine is given.
                Dim pair As String() = (rest & " ").Split({" "c}, 2)
                SaveSetting(m_appTitle, "EmailRedirect", pair(0), pair(1).Trim)
            Case "contact"
                m_app.Session.AddressEntries.AddRange(Entries(rest))
            Case "mail"
                ' Adding saves the item and raises ItemAdd, which reaches a module subscribed to
                ' the inbox through the engine.
                m_inbox.Add(ReadMail(rest))
            Case "select"
                ' An out-of-range position throws after the positions before it have already been
                ' selected.
                m_app.Explorer.Selection.Clear()
                For Each n In rest.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    m_app.Explorer.Selection.Add(m_inbox(CInt(n)))
                Next
            Case "open"
                m_app.Inspector = New Inspector(m_inbox(CInt(rest)))
                m_addIn.YSInspectorOpen(m_app.Inspector)
            Case "click"
                If Not m_engine.Click(CInt(rest)) Then Console.WriteLine("no button " & rest)
            Case "menu"
                If Not m_engine.ClickMenu(CInt(rest)) Then Console.WriteLine("no menu item " & rest)
            Case "message"
                Console.WriteLine("answer: " & m_addIn.YSSendMessage(rest))
            Case "quit"
                m_addIn.YSShutdown()
            Case Else
                Console.WriteLine("unknown command: " & command)
        End Select
    End Sub

    ''' <summary>The entries of "Ann Lee &lt;ann@example.com&gt;; bob@example.com" and the like.</summary>
    Private Function Entries(text As String) As List(Of AddressEntry)
        ' Semicolons become commas because MailAddressCollection.Add parses a comma-separated
        ' list.
        Dim list As New MailAddressCollection
        list.Add(text.Replace(";", ","))
        Return list.Select(Function(a) New AddressEntry(If(a.DisplayName = "", a.Address, a.DisplayName), a.Address)).ToList
    End Function

    ''' <summary>A mail item from a file: header lines, a blank line, the body.</summary>
    Private Function ReadMail(file As String) As MailItem
        Dim item As MailItem = m_app.CreateItem()
        Dim lines As String() = IO.File.ReadAllLines(file)
        Dim i As Integer
        Do While i < lines.Length AndAlso lines(i).Trim <> ""
            Dim key As String = LCase(Split(lines(i), ":")(0).Trim)
            ' Everything after the first colon: "Subject: Re: hi" keeps "Re: hi".
            Dim value As String = Mid(lines(i), InStr(lines(i), ":") + 1).Trim
            Select Case key
                Case "from" : item.Sender = Entries(value)(0)
                Case "to", "cc", "bcc"
                    For Each entry In Entries(value)
                        ' "cc" gives "olcc", which is parsed ignoring case as olCC.
                        item.Recipients.Add(New Recipient(entry, [Enum].Parse(GetType(OlMailRecipientType), "ol" & key, True)))
                    Next
                Case "subject" : item.Subject = value
                Case "format"
                    If LCase(value) = "html" Then item.BodyFormat = OlBodyFormat.olFormatHTML
                    If LCase(value) = "rtf" Then item.BodyFormat = OlBodyFormat.olFormatRichText
                Case "sent" : item.Sent = LCase(value) <> "no"
                Case "attach" : item.Attachments.Add(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(file)), value))
            End Select
            i += 1
        Loop
        ' With no blank line, i equals the line count and the body is empty.
        Dim body As String = String.Join(vbCrLf, lines.Skip(i + 1))
        ' Set after all headers are read, so a Format line anywhere among them decides.
        If item.BodyFormat = OlBodyFormat.olFormatHTML Then item.HTMLBody = body Else item.Body = body
        Return item
    End Function

    ''' <summary>Prints the engine's new lines: log lines, buttons and menu items added.</summary>
    Private Sub PrintLines()
        Do While m_printed < m_engine.Lines.Count
            Console.WriteLine("  " & m_engine.Lines(m_printed))
            m_printed += 1
        Loop
    End Sub
End Module
