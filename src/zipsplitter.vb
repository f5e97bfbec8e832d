Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Splits a large archive into parts name1.zip, name2.zip, … that splitjoin joins again. Every part but
''' the last goes out as a new MailItem; item itself becomes the last. All parts share the subject
''' "ml:<email ID>:<number of parts>:<name>". Returns True on success.
''' </summary>
Public Class zipsplitter
    Function filesplit(ByVal prefix As String, ByVal zipname As String, ByVal partsize As Integer, ByVal email As String, application As Object, ByVal emailid As String, item As Object) As Boolean
        Try
            Dim name As String = System.IO.Path.GetFileNameWithoutExtension(zipname)
            Dim partdir As String = System.IO.Path.GetDirectoryName(zipname) & "\" & name & "_parts\"
            System.IO.Directory.CreateDirectory(partdir)
            Dim splitter As New Chilkat.FileAccess
            If splitter.SplitFile(zipname, name, "zip", partsize * 1024, partdir) = False Then
                Return False
            End If
            Dim total As Integer = System.IO.Directory.GetFiles(partdir, name & "*.zip").Length
            Dim htmlmes As New HtmlBodyBuilder
            For i As Integer = 1 To total
                Dim part As Object = item
                If i < total Then
                    part = application.CreateItem(Outlook.OlItemType.olMailItem)
                    part.To = email
                End If
                part.Attachments.Add(partdir & name & i & ".zip")
                part.Subject = prefix & emailid & ":" & total & ":" & name
                part.HTMLBody = htmlmes.htmlmultibody(emailid, CStr(i), CStr(total))
                If i < total Then
                    part.Send()
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
