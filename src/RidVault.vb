Public Class ridvault
    Public Function openvault(application) As Boolean
        Dim oFolders As Microsoft.Office.Interop.Outlook.MAPIFolder
        oFolders = application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
        Dim sFolderName As String
        sFolderName = "RidVault"
        Try
            oFolders.Folders.Add(sFolderName, Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
        Catch er As Exception
            oFolders = oFolders.Folders(sFolderName)
        End Try
        Return True
    End Function
    Public Function closevault(application) As Boolean
        Return True
    End Function

End Class
