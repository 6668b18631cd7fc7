Imports Microsoft.Office.Interop

Namespace Global.ElnetoShared

    ''' <summary>The attachments of an Outlook item itself, rather than of a safe wrapper around it.</summary>
    Public Class CRealAttachments

        Public olApp As Outlook.Application
        Private m_item As Object

        Public Function Count(ByVal olItem As Object) As Integer
            m_item = olItem
            Return olItem.Attachments.Count
        End Function

        ''' <summary>The attachment at a 1-based index of the item last counted.</summary>
        Public Function OutlookAttachment(ByVal index As Integer) As Outlook.Attachment
            Return m_item.Attachments(index)
        End Function

    End Class

End Namespace
