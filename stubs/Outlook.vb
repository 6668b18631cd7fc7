' Stand-in for Microsoft Outlook's object model (Microsoft.Office.Interop.Outlook), which needs
' Outlook on Windows: a small in-memory Outlook with one store of default folders, the explorer
' selection, an inspector, mail items, recipients, address entries and attachments.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' Only three of Outlook's default folders are defined here, with Outlook's values.
    ''' </summary>
    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderSentMail = 5
        olFolderInbox = 6
    End Enum

    Public Enum OlBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Enum OlMailRecipientType
        olOriginator = 0
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    ''' <summary>A 1-based collection, as Outlook's collections are.</summary>
    Public Class OutlookCollection(Of T)
        Protected ReadOnly m_list As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return m_list(index - 1)
            End Get
        End Property

        Public Overridable Sub Add(value As T)
            m_list.Add(value)
        End Sub

        ''' <summary>
        ''' Removes by the item itself, unlike Outlook's Items.Remove, Recipients.Remove and
        ''' Attachments.Remove, which take a 1-based index.
        ''' </summary>
        Public Sub Remove(value As T)
            m_list.Remove(value)
        End Sub

        Public Sub Clear()
            m_list.Clear()
        End Sub
    End Class

    Public Class Application
        ''' <summary>The Outlook running in this process, which MAPI-level code finds without being handed it.</summary>
        Public Shared Running As Application

        Public ReadOnly Session As [NameSpace]
        Public ReadOnly Explorer As New Explorer
        Public Inspector As Inspector

        Public Sub New(userName As String, userAddress As String)
            Session = New [NameSpace](New Recipient(New AddressEntry(userName, userAddress), OlMailRecipientType.olTo))
            Running = Me
        End Sub

        Public Function ActiveExplorer() As Explorer
            Return Explorer
        End Function

        Public Function ActiveInspector() As Inspector
            Return Inspector
        End Function

        Public Function GetNamespace(type As String) As [NameSpace]
            Return Session
        End Function

        ''' <summary>
        ''' Takes no item type and always makes a MailItem, whereas Outlook's CreateItem takes an
        ''' OlItemType.
        ''' </summary>
        Public Function CreateItem() As MailItem
            Return New MailItem With {.Session = Session}
        End Function
    End Class

    Public Class [NameSpace]
        Public ReadOnly CurrentUser As Recipient
        ''' <summary>The entries of the address book.</summary>
        Public ReadOnly AddressEntries As New List(Of AddressEntry)
        Private ReadOnly m_folders As New Dictionary(Of OlDefaultFolders, MAPIFolder)

        Public Sub New(user As Recipient)
            CurrentUser = user
            ' Store and folder IDs stay the same from one run to the next, as Outlook's do.
            Dim storeId As String = user.Address
            m_folders(OlDefaultFolders.olFolderInbox) = New MAPIFolder("Inbox", storeId)
            m_folders(OlDefaultFolders.olFolderSentMail) = New MAPIFolder("Sent Items", storeId)
            m_folders(OlDefaultFolders.olFolderDeletedItems) = New MAPIFolder("Deleted Items", storeId)
        End Sub

        Public Function GetDefaultFolder(folderType As OlDefaultFolders) As MAPIFolder
            Return m_folders(folderType)
        End Function

        ''' <summary>
        ''' An unknown ID gives Nothing here, whereas Outlook raises an error; the same holds for
        ''' GetItemFromID.
        ''' </summary>
        Public Function GetFolderFromID(entryId As String, storeId As String) As MAPIFolder
            Return m_folders.Values.FirstOrDefault(Function(f) f.EntryID = entryId AndAlso f.StoreID = storeId)
        End Function

        Public Function GetItemFromID(entryId As String) As MailItem
            For Each folder In m_folders.Values
                For i = 1 To folder.Items.Count
                    If folder.Items(i).EntryID = entryId Then Return folder.Items(i)
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public Class MAPIFolder
        Public ReadOnly Name As String
        Public ReadOnly EntryID As String
        Public ReadOnly StoreID As String
        Public ReadOnly Items As New Items

        Public Sub New(name As String, storeId As String)
            Me.Name = name
            Me.StoreID = storeId
            EntryID = storeId & "/" & name
            Items.Folder = Me
        End Sub
    End Class

    Public Class Items
        Inherits OutlookCollection(Of Object)
        Friend Folder As MAPIFolder

        Public Event ItemAdd(Item As Object)

        ''' <summary>Files the item in this folder, saving it first, and raises ItemAdd.</summary>
        Public Overrides Sub Add(value As Object)
            ' Outlook's Items.Add takes an item type and returns a new item; this one files an
            ' object it is given, saves it and raises ItemAdd at once.
            value.Parent = Folder
            value.Save()
            MyBase.Add(value)
            RaiseEvent ItemAdd(value)
        End Sub
    End Class

    Public Class Explorer
        Public ReadOnly Selection As New Selection
    End Class

    ''' <summary>
    ''' Outlook's Selection has no Add or Clear; here the host changes the selection through them.
    ''' </summary>
    Public Class Selection
        Inherits OutlookCollection(Of Object)
    End Class

    Public Class Inspector
        Public ReadOnly CurrentItem As Object

        Public Sub New(item As Object)
            CurrentItem = item
        End Sub
    End Class

    Public Class AddressEntry
        Public ReadOnly Name As String
        Public ReadOnly Address As String
        ''' <summary>"SMTP", or "EX" for an Exchange entry, whose Address is not an SMTP address.</summary>
        Public ReadOnly Type As String
        Public ReadOnly PrimarySmtpAddress As String

        Public Sub New(name As String, address As String, Optional type As String = "SMTP", Optional primarySmtpAddress As String = Nothing)
            Me.Name = name
            Me.Address = address
            Me.Type = type
            Me.PrimarySmtpAddress = If(primarySmtpAddress, address)
        End Sub
    End Class

    Public Class Recipient
        Public ReadOnly AddressEntry As AddressEntry
        Public Type As OlMailRecipientType

        Public Sub New(entry As AddressEntry, type As OlMailRecipientType)
            AddressEntry = entry
            Me.Type = type
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return AddressEntry.Name
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return AddressEntry.Address
            End Get
        End Property
    End Class

    Public Class Recipients
        Inherits OutlookCollection(Of Recipient)
    End Class

    Public Class Attachment
        Public ReadOnly FileName As String
        Public ReadOnly DisplayName As String
        Private ReadOnly m_data As Byte()

        Public Sub New(fileName As String, data As Byte())
            Me.FileName = fileName
            DisplayName = fileName
            m_data = data
        End Sub

        Public Sub SaveAsFile(path As String)
            File.WriteAllBytes(path, m_data)
        End Sub
    End Class

    Public Class Attachments
        Inherits OutlookCollection(Of Attachment)

        Public Overloads Function Add(source As String) As Attachment
            Dim one As New Attachment(Path.GetFileName(source), File.ReadAllBytes(source))
            Add(one)
            Return one
        End Function
    End Class

    Public Class MailItem
        Public Session As [NameSpace]
        Public Parent As MAPIFolder
        Public EntryID As String = ""
        Public Subject As String = ""
        Public Body As String = ""
        Public BodyFormat As OlBodyFormat = OlBodyFormat.olFormatPlain
        ''' <summary>
        ''' Writable here, whereas Outlook's MailItem.Sent is read-only.
        ''' </summary>
        Public Sent As Boolean = True
        Public UnRead As Boolean = True
        Public Sender As AddressEntry
        Public Recipients As New Recipients
        Public Attachments As New Attachments
        Private m_htmlBody As String = ""

        ''' <summary>Setting it also sets Body to the text that the HTML shows, as Outlook does.</summary>
        Public Property HTMLBody As String
            Get
                Return m_htmlBody
            End Get
            Set(value As String)
                m_htmlBody = value
                Body = Net.WebUtility.HtmlDecode(Regex.Replace(Regex.Replace(value, "(?is)<head.*?</head>", ""), "<[^>]*>", ""))
            End Set
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return If(Sender Is Nothing, "", Sender.Name)
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return If(Sender Is Nothing, "", Sender.Address)
            End Get
        End Property

        Public ReadOnly Property [To] As String
            Get
                Return Names(OlMailRecipientType.olTo)
            End Get
        End Property

        Public ReadOnly Property CC As String
            Get
                Return Names(OlMailRecipientType.olCC)
            End Get
        End Property

        Private Function Names(type As OlMailRecipientType) As String
            Dim found As New List(Of String)
            For i = 1 To Recipients.Count
                If Recipients(i).Type = type Then found.Add(Recipients(i).Name)
            Next
            Return String.Join("; ", found)
        End Function

        ''' <summary>An unsaved duplicate, with no EntryID until it is saved.</summary>
        Public Function Copy() As MailItem
            Dim twin As MailItem = MemberwiseClone()
            twin.Parent = Nothing
            twin.EntryID = ""
            twin.Recipients = New Recipients
            For i = 1 To Recipients.Count
                twin.Recipients.Add(New Recipient(Recipients(i).AddressEntry, Recipients(i).Type))
            Next
            twin.Attachments = New Attachments
            For i = 1 To Attachments.Count
                twin.Attachments.Add(Attachments(i))
            Next
            Return twin
        End Function

        Public Sub Save()
            ' Saving only gives an unsaved item an EntryID and touches no folder, whereas Outlook
            ' files a newly saved item in Drafts.
            If EntryID = "" Then EntryID = Guid.NewGuid.ToString("N")
        End Sub

        Public Function Move(folder As MAPIFolder) As MailItem
            If Parent IsNot Nothing Then Parent.Items.Remove(Me)
            folder.Items.Add(Me)
            Return Me
        End Function

        ''' <summary>Moves the item to Deleted Items, or removes it for good when it is already there.</summary>
        Public Sub Delete()
            Dim deleted As MAPIFolder = Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            If Parent Is deleted Then
                deleted.Items.Remove(Me)
                Parent = Nothing
            Else
                Move(deleted)
            End If
        End Sub
    End Class

End Namespace
