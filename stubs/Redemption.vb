' Stand-in for the Redemption library (safe MAPI wrappers for Outlook), a Windows COM DLL: the
' wrappers read through to the Outlook stand-in, and MAPIUtils.AddressBook is a small WinForms
' dialog listing the session's address entries.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption

    <ProgId("SSOutlook.SSSafeMailItem")>
    Public Class SafeMailItem
        Public Item As Object

        Public ReadOnly Property Sender As AddressEntry
            Get
                Return If(Item.Sender Is Nothing, Nothing, New AddressEntry(Item.Sender))
            End Get
        End Property

        Public ReadOnly Property Recipients As SafeRecipients
            Get
                Dim all As New SafeRecipients
                For i = 1 To Item.Recipients.Count
                    all.Add(New SafeRecipient(Item.Recipients(i)))
                Next
                Return all
            End Get
        End Property

        Public ReadOnly Property Attachments As Outlook.OutlookCollection(Of Attachment)
            Get
                Dim all As New Outlook.OutlookCollection(Of Attachment)
                For i = 1 To Item.Attachments.Count
                    all.Add(New Attachment(Item.Attachments(i)))
                Next
                Return all
            End Get
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return Item.SenderName
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return Item.Subject
            End Get
        End Property

        Public ReadOnly Property Sent As Boolean
            Get
                Return Item.Sent
            End Get
        End Property

        Public ReadOnly Property BodyFormat As Outlook.OlBodyFormat
            Get
                Return Item.BodyFormat
            End Get
        End Property

        Public ReadOnly Property Body As String
            Get
                Return Item.Body
            End Get
        End Property

        Public ReadOnly Property HTMLBody As String
            Get
                Return Item.HTMLBody
            End Get
        End Property

        Public ReadOnly Property [To] As String
            Get
                Return Item.To
            End Get
        End Property

        Public ReadOnly Property CC As String
            Get
                Return Item.CC
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return Item.EntryID
            End Get
        End Property

        Public ReadOnly Property Session As Outlook.NameSpace
            Get
                Return Item.Session
            End Get
        End Property
    End Class

    Public Class AddressEntry
        Public Const PR_SMTP_ADDRESS As Integer = &H39FE001E
        Private ReadOnly m_entry As Outlook.AddressEntry

        Public Sub New(entry As Outlook.AddressEntry)
            m_entry = entry
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_entry.Name
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return m_entry.Address
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return m_entry.Type
            End Get
        End Property

        ''' <summary>A MAPI property of the entry; the one held here is PR_SMTP_ADDRESS.</summary>
        Public ReadOnly Property Fields(propTag As Integer) As Object
            Get
                ' Any other tag gives Nothing in this stub, whereas Redemption's Fields reads
                ' whichever MAPI property the tag names.
                Return If(propTag = PR_SMTP_ADDRESS, m_entry.PrimarySmtpAddress, Nothing)
            End Get
        End Property
    End Class

    ''' <summary>The current user of the Outlook running in this process.</summary>
    <ProgId("SSOutlook.SSSafeCurrentUser")>
    Public Class SafeCurrentUser
        Inherits AddressEntry

        Public Sub New()
            MyBase.New(Outlook.Application.Running.Session.CurrentUser.AddressEntry)
        End Sub
    End Class

    Public Class SafeRecipient
        Private ReadOnly m_recipient As Outlook.Recipient

        Public Sub New(recipient As Outlook.Recipient)
            m_recipient = recipient
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_recipient.Name
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return m_recipient.Address
            End Get
        End Property

        Public ReadOnly Property Type As Integer
            Get
                Return m_recipient.Type
            End Get
        End Property

        Public ReadOnly Property AddressEntry As AddressEntry
            Get
                Return New AddressEntry(m_recipient.AddressEntry)
            End Get
        End Property
    End Class

    Public Class SafeRecipients
        Inherits Outlook.OutlookCollection(Of SafeRecipient)
    End Class

    Public Class Attachment
        Private ReadOnly m_attachment As Outlook.Attachment

        Public Sub New(attachment As Outlook.Attachment)
            m_attachment = attachment
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return m_attachment.DisplayName
            End Get
        End Property

        Public ReadOnly Property FileName As String
            Get
                Return m_attachment.FileName
            End Get
        End Property
    End Class

    <ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils

        ''' <summary>Releases the MAPI session; the in-memory Outlook holds none.</summary>
        Public Sub Cleanup()
        End Sub

        ''' <summary>
        ''' Shows the session's address entries; OK returns the chosen ones as recipients of the
        ''' first list (To), Cancel returns Nothing.
        ''' </summary>
        Public Function AddressBook(Optional recipients As Object = Nothing, Optional title As String = "Address Book",
                                    Optional oneAddress As Boolean = False, Optional forceResolution As Boolean = False,
                                    Optional recipLists As Integer = 1, Optional toLabel As String = "To") As SafeRecipients
            ' Only title and toLabel are used here. Recipients, oneAddress, forceResolution and
            ' recipLists are ignored, so there is always a single list that allows several
            ' selections, whereas Redemption's dialog takes these arguments into account.
            Dim entries As List(Of Outlook.AddressEntry) = Outlook.Application.Running.Session.AddressEntries
            Using dialog As New Form With {.Text = title, .Name = "AddressBook"}
                Dim list As New ListBox With {.Dock = DockStyle.Fill, .SelectionMode = SelectionMode.MultiExtended, .Name = toLabel}
                list.Items.AddRange(entries.Select(Function(e) e.Name & " <" & e.Address & ">").ToArray)
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
                dialog.Controls.AddRange({list, ok, cancel})
                dialog.AcceptButton = ok
                dialog.CancelButton = cancel
                If dialog.ShowDialog() <> DialogResult.OK Then Return Nothing
                Dim chosen As New SafeRecipients
                For Each index As Integer In list.SelectedIndices
                    chosen.Add(New SafeRecipient(New Outlook.Recipient(entries(index), Outlook.OlMailRecipientType.olTo)))
                Next
                Return chosen
            End Using
        End Function
    End Class

End Namespace
