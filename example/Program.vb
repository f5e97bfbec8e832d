Imports Outlook = Microsoft.Office.Interop.Outlook

' The host's part and no more: it makes the Outlook stand-in for the identity in MAILBOX_USER, starts the
' add-in in it, and lets a user activate, send, list the Inbox and open a message with the add-in's pane.
Module Program
    ''' <summary>
    ''' Property tag under which --embed stores an attachment's content id; WebHtmlBuilder reads the
    ''' same tag to match cid: references in the HTML.
    ''' </summary>
    Const cidprop As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001F"

    Sub Main(ByVal args() As String)
        ' Mono reads no userSettings from example.exe.config, so the host sets the add-in's addresses from
        ' its appSettings there.
        For Each key As String In {"kdmurl", "partnerurl", "aiurl", "pinhost"}
            ' A key absent from appSettings gives Nothing, which then replaces that setting.
            Alroria.My.MySettings.Default(key) = Configuration.ConfigurationManager.AppSettings(key)
        Next
        Dim app As New Outlook.Application
        ' Made before any send or open, so the ItemSend and NewInspector handlers it hooks on app
        ' see them.
        Dim addin As New Alroria.ThisAddIn(app)
        Dim inbox As Outlook.Items = app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Items
        Select Case If(args.Length > 0, args(0), "")
            Case "activate"
                ' Needs args(1) and args(2); with fewer arguments this throws rather than printing
                ' the usage.
                Console.WriteLine(If(New Alroria.activation().activate(args(1), args(2)), "activated", "refused"))
            Case "send"
                Dim item As Outlook.MailItem = app.CreateItem(Outlook.OlItemType.olMailItem)
                ' Options come in pairs from args(1): for example, send --to a --subject s has
                ' Length 5, so i is 1 and then 3, and a last option without a value is skipped.
                For i As Integer = 1 To args.Length - 2 Step 2
                    Select Case args(i)
                        Case "--to" : item.To = args(i + 1)
                        Case "--cc" : item.CC = args(i + 1)
                        Case "--subject" : item.Subject = args(i + 1)
                        Case "--body" : item.HTMLBody = System.IO.File.ReadAllText(args(i + 1))
                        Case "--attach" : item.Attachments.Add(args(i + 1))
                        Case "--embed"
                            ' For example, "logo=pic.png" gives the content id "logo" to the file
                            ' pic.png, which the HTML then refers to as cid:logo.
                            Dim cid() As String = args(i + 1).Split("="c)
                            item.Attachments.Add(cid(1)).PropertyAccessor.SetProperty(cidprop, cid(0))
                    End Select
                Next
                Dim sent As Outlook.Items = app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items
                ' Success is judged by the Sent folder growing, since the add-in's ItemSend
                ' handler may cancel the send; the folder is fetched again afterwards for the new
                ' count.
                Dim before As Integer = sent.Count
                item.Send()
                Console.WriteLine(If(app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items.Count > before, "sent", "not sent"))
            Case "list"
                For i As Integer = 1 To inbox.Count
                    Dim names As New List(Of String)
                    For Each att As Outlook.Attachment In inbox(i).Attachments
                        names.Add(att.FileName)
                    Next
                    Console.WriteLine(i & vbTab & inbox(i).Subject & vbTab & String.Join(", ", names))
                Next
            Case "open"
                ' N is the 1-based number printed by list; Display(True) shows the item modally.
                inbox(CInt(args(1))).Display(True)
            Case Else
                Console.WriteLine("usage: example activate EMAIL PASSWORD | send --to A;B [--cc C] --subject S --body FILE.html [--attach FILE]... [--embed CID=FILE]... | list | open N")
        End Select
    End Sub
End Module
