Public Class ridvault
    Public Function openvault(application) As Boolean
        Dim oFolders As Microsoft.Office.Interop.Outlook.MAPIFolder
        oFolders = application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
        Dim sFolderName As String
        sFolderName = "RidVault"
        oFolders.Folders.Add(sFolderName, Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
        Return True
    End Function
    Public Function closevault(application) As Boolean
        Return True
    End Function

End Class
