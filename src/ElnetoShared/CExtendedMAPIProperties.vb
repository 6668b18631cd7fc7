Imports Microsoft.Office.Interop

Namespace Global.ElnetoShared

    ''' <summary>Addresses read from MAPI properties through Redemption.</summary>
    Public Class CExtendedMAPIProperties

        Public Const PR_SMTP_ADDRESS As Integer = &H39FE001E

        ''' <summary>The SMTP address of an address entry; an Exchange entry's is its PR_SMTP_ADDRESS.</summary>
        Public Function GetSMTPAddress(ByVal entry As Object) As String
            If entry.Type = "EX" Then Return entry.Fields(PR_SMTP_ADDRESS)
            Return entry.Address
        End Function

        Public Function GetSenderEmailAddress(ByVal safeItem As Object) As String
            Return safeItem.Item.SenderEmailAddress
        End Function

        Public Function GetCurrentUser(ByVal olApp As Outlook.Application) As String
            Return olApp.Session.CurrentUser.Name
        End Function

        Public Function GetCurrentUserSMTPAddress(ByVal olApp As Outlook.Application) As String
            Return GetSMTPAddress(CreateObject("SSOutlook.SSSafeCurrentUser"))
        End Function

    End Class

End Namespace
