Imports System.IO.Path
Imports System.Security
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class savecopy
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies item into the Sent Items subfolder named by Savefolder, marked read, with subject
    ''' "Copy:" plus the lowercased text after the last colon, so "Re: Report" becomes "Copy:
    ''' report". Returns False when the current folder is already that folder or the copy fails.
    ''' </summary>
    Function emailsave(ByVal item, application) As Boolean
        Dim stitle As String = ""
        Dim fText As String = item.subject
        fText = fText.ToLower()
        ' With no colon, LastIndexOf gives -1, so the whole subject is kept.
        stitle = fText.Substring(fText.LastIndexOf(":") + 1)

        Dim sentFolder As Outlook.MAPIFolder = application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail)
        Dim subFolder As Outlook.MAPIFolder = Nothing
        Dim foundfolder As Boolean = True
        Dim savefolder As String = My.Settings.Savefolder
        Try
            ' Indexing Folders by a missing name throws, so the catch creates it.
            subFolder = sentFolder.Folders(savefolder)
        Catch er As Exception
            subFolder = sentFolder.Folders.Add(savefolder, Outlook.OlDefaultFolders.olFolderInbox)
        End Try
        If application.ActiveExplorer.CurrentFolder.Name <> savefolder Then
            Dim rMailItem As Outlook.MailItem
            Try
                rMailItem = item.copy
                rMailItem.UnRead = False
                rMailItem.Subject = "Copy:" & stitle
                rMailItem.Move(subFolder)
                Return True

            Catch er As Exception
                Return False
            End Try
        End If
        Return False

    End Function

End Class
