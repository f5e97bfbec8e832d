''' <summary>
''' Ensures an Inbox subfolder named RidVault exists. When Add throws, as it does for an existing
''' name, the Catch looks the folder up by name instead. openvault returns True either way.
''' </summary>
Public Class ridvault
    Public Function openvault(application) As Boolean
        Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder
        folder = application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
        Dim sFolderName As String
        sFolderName = "RidVault"
        Try
            folder.Folders.Add(sFolderName, Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
        Catch er As Exception
            folder = folder.Folders(sFolderName)
        End Try
        Return True
    End Function
    Public Function closevault(application) As Boolean
        Return True
    End Function

End Class
