Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

' Sending encrypted through the add-in's start (ItemSend -> unisend) against the KDM stand-in: one
' recipient by archive or web page, several recipients, and the refusals.
Public Class SendTests
    Public Sub New()
        ' bob is activated before alice sends, so messages to him take the archive route; carol,
        ' never activated, gets the web route.
        Become(Bob)
        Become(Alice)
    End Sub

    Private Shared Sub Send(ByVal recipients As String, ByVal subject As String)
        ' Sending on the UI thread from a fresh host fires ItemSend and hands the message to
        ' unisend.
        OnUi(Sub() Compose(Host(), recipients, subject).Send())
    End Sub

    ' Saves item's archive (name ending .zip) to a new folder and gives its path.
    Friend Shared Function SaveArchive(ByVal item As Outlook.MailItem) As String
        Dim dir As String = Path.Combine(Root, "got", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim att = item.Attachments.Cast(Of Outlook.Attachment).Single(Function(a) a.FileName.EndsWith(".zip"))
        att.SaveAsFile(Path.Combine(dir, att.FileName))
        Return Path.Combine(dir, att.FileName)
    End Function

    Friend Shared Function Unzip(ByVal archive As String, ByVal password As String) As String
        Dim dir As String = archive & ".out"
        Dim zip As New Chilkat.Zip
        Assert.True(zip.OpenZip(archive))
        zip.SetPassword(password)
        ' The password is verified before extracting, so a wrong one fails here rather than
        ' yielding an empty folder.
        Assert.True(zip.VerifyPassword())
        Assert.True(zip.Unzip(dir) > 0)
        zip.CloseZip()
        Return dir
    End Function

    ' Checks an archive-route message for bob.
    Private Shared Sub CheckArchiveRoute(ByVal item As Outlook.MailItem, ByVal subject As String)
        Dim archive As String = SaveArchive(item)
        Dim eid As String = Path.GetFileNameWithoutExtension(archive)
        ' The subject is "SSL:" and the hash, so Substring(4) leaves the hash, which must match
        ' the saved archive.
        Assert.True(New Alroria.HashHelper().VerifyFileHash(archive, item.Subject.Substring(4)))
        Assert.Contains("Email ID : " & eid, item.HTMLBody)
        ' Entry 1 of ReadKeyArray is the message ID, which must equal the archive's file name.
        Assert.Equal(eid, New Alroria.readkey().ReadKeyArray(archive, Path.GetDirectoryName(archive))(1))
        ' The archive password is zippass applied to the password the test KDM stored for this
        ' message ID.
        Dim dir As String = Unzip(archive, New Alroria.randgen().zippass(KdmMessage(eid, "password")))
        Dim xml As New Chilkat.Xml
        Assert.True(xml.LoadXmlFile(Path.Combine(dir, "s4smessage.xml")))
        Assert.Equal(subject, xml.GetChildContent("subject"))
        Assert.Contains("Body of " & subject, xml.GetChildContent("body"))
        ' Exactly one pdf must come out; in the XML its stored name maps to "report.pdf" and, with
        ' "_hash", to its chash.
        Dim pdf As String = Directory.GetFiles(dir, "*.pdf").Single()
        Assert.Equal("report.pdf", xml.GetChildContent(Path.GetFileName(pdf)))
        Assert.Equal(New Alroria.HashHelper().chash(pdf), xml.GetChildContent(Path.GetFileName(pdf) & "_hash"))
        Assert.True(File.Exists(Path.Combine(dir, "embd_logo#png_logo.png")))
    End Sub

    ' Checks a web-route message for email: the page decrypts with the password from the outbox to the
    ' cleaned HTML, which gives the password of the attached archive.
    Private Shared Sub CheckWebRoute(ByVal item As Outlook.MailItem, ByVal email As String, ByVal subject As String)
        Dim archive As String = SaveArchive(item)
        Dim eid As String = Path.GetFileNameWithoutExtension(archive)
        ' Web-route subjects start with the three characters "SW:", so Substring(3) leaves the
        ' hash.
        Assert.True(New Alroria.HashHelper().VerifyFileHash(archive, item.Subject.Substring(3)))
        Dim page As String = Path.Combine(Path.GetDirectoryName(archive), eid & ".htm")
        item.Attachments.Cast(Of Outlook.Attachment).Single(Function(a) a.FileName = eid & ".htm").SaveAsFile(page)
        Dim html As String = File.ReadAllText(page)
        Assert.Contains(email, html)
        ' The page carries its ciphertext in a var data = "..." line, which the regex pulls out.
        Dim data As String = Regex.Match(html, "var data = ""([^""]+)""").Groups(1).Value
        Dim sha As New Chilkat.Crypt2 With {.HashAlgorithm = "sha256", .EncodingMode = "hex"}
        Dim aes As New Chilkat.Crypt2 With {.CryptAlgorithm = "aes", .KeyLength = 256}
        ' The AES-256 key is the SHA-256 hex of the web secret the outbox holds for the recipient;
        ' the IV is the first 32 hex digits, 16 bytes, of the SHA-256 of the message ID.
        aes.SetEncodedKey(sha.HashStringENC(OutboxSecret("web", email)), "hex")
        aes.SetEncodedIV(sha.HashStringENC(eid).Substring(0, 32), "hex")
        Dim shown As String = aes.DecryptStringENC(data)
        Assert.Contains("<h2>" & subject & "</h2>", shown)
        ' The embedded image must appear inline as a base64 data URI in place of its cid
        ' reference.
        Assert.Contains("Body of " & subject & " <img src=""data:image/png;base64,", shown)
        Assert.Contains("<li>report.pdf</li>", shown)
        ' The decrypted page shows the archive password in bold after "password: ", and the
        ' attachments sit in an attachments folder.
        Dim dir As String = Unzip(archive, Regex.Match(shown, "password: <b>([^<]+)</b>").Groups(1).Value)
        Assert.True(File.Exists(Path.Combine(dir, "attachments", "report.pdf")))
    End Sub

    <Fact> Public Sub ArchiveRouteToOneRecipient()
        Send(Bob, "Budget")
        Become(Bob)
        CheckArchiveRoute(Latest("SSL:"), "Budget")
    End Sub

    <Fact> Public Sub WebRouteToOneRecipient()
        Send(Carol, "Plan")
        Become(Carol)
        CheckWebRoute(Latest("SW:"), Carol, "Plan")
    End Sub

    <Fact> Public Sub ThreeMixedRecipients()
        ' One send with mixed separators reaches three recipients, each checked in their own inbox
        ' by the route chosen for them.
        Send(Bob & ";" & Carol & "; erin@example.com", "Team")
        Become(Bob)
        CheckArchiveRoute(Latest("SSL:"), "Team")
        Become(Carol)
        CheckWebRoute(Latest("SW:"), Carol, "Team")
        ' erin was not activated before the send, so her message took the web route; this Become
        ' then activates her.
        Become("erin@example.com")
        CheckWebRoute(Latest("SW:"), "erin@example.com", "Team")
    End Sub

    ' More than 10 recipients, a KDM refusal and no KDM: each shows its error and sends nothing.
    <Fact> Public Sub RefusalsSendNothing()
        ' Eleven addresses, r1 to r11, are one over the limit of 10.
        Dim eleven As String = String.Join(";", Enumerable.Range(1, 11).Select(Function(i) "r" & i & "@example.com"))
        Send(eleven, "Eleven")
        Assert.Contains("AlroRia error 100:  sending encrypted message is not allowed for more than 10 recipients", Dialogs)
        Dim password As String = Settings.password
        ' A wrong sealed password makes the KDM refuse the request's rechmac; the real one is
        ' restored right after.
        Settings.password = New Alroria.HardwareKeyProvider().enctext("not the password")
        Send(Bob, "Refused")
        Settings.password = password
        Assert.Contains("AlroRia error: invalid rechmac", Dialogs)
        ' Port 1 on loopback has no listener; later tests are unaffected because Become's Start
        ' resets kdmurl.
        Settings.kdmurl = "http://127.0.0.1:1/api/"
        Send(Bob, "Nowhere")
        Assert.Contains("AlroRia error: Error: Network error , No KDM response ", Dialogs)
        Become("r1@example.com")
        ' r1's empty inbox shows the eleven-recipient send delivered nothing.
        Assert.Equal(0, Inbox(New Outlook.Application).Count)
        Become(Bob)
        Assert.DoesNotContain(Inbox(New Outlook.Application).Cast(Of Outlook.MailItem), Function(m) m.Subject.Contains("Refused") Or m.Subject.Contains("Nowhere"))
    End Sub
End Class
