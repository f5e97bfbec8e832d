''' <summary>
''' Checks whether an address exactly equals the SMTP address of any account in the running Outlook
''' session, returning True on the first match.
''' </summary>
Public Class accounts

    Public Function validate(Email As String) As Boolean
        Dim app As New Microsoft.Office.Interop.Outlook.Application
        For Each myAccount As Microsoft.Office.Interop.Outlook.Account In app.Session.Accounts
            If Email = myAccount.SmtpAddress Then
                validate = True
                Exit Function
            End If
        Next
        validate = False
    End Function

End Class
