''' <summary>
''' Resolves a sender's SMTP address. Exchange user and Exchange remote-user entries are looked up
''' through GetExchangeUser, and their PrimarySmtpAddress is returned. Outlook contact entries and
''' every other entry type return the email argument unchanged.
''' </summary>
Public Class getcontact

    Function getemail(name As String, email As String, oSender As Microsoft.Office.Interop.Outlook.AddressEntry) As String
        If oSender.AddressEntryUserType = Microsoft.Office.Interop.Outlook.OlAddressEntryUserType.olOutlookContactAddressEntry Then
            'Outlook Contact AddressEntry
            Return email
        ElseIf oSender.AddressEntryUserType = Microsoft.Office.Interop.Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Or oSender.AddressEntryUserType = Microsoft.Office.Interop.Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
            'Exchange Contact AddressEntry
            Return oSender.GetExchangeUser().PrimarySmtpAddress
        Else
            'Not Outlook or Exchange Contact AddressEntry
            Return email
        End If

    End Function

End Class
