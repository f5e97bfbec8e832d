Imports System.IO
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

' Decrypting from the pane that the add-in docks beside an opened message, and joining split messages,
' against the KDM stand-in and its SMS, phone and partner stand-ins.
Public Class DecryptTests
    ''' <summary>
    ''' The last Become decides who is current, so each test starts as Alice, the sender, after Bob
    ''' has been made current once.
    ''' </summary>
    Public Sub New()
        Become(Bob)
        Become(Alice)
    End Sub

    ''' <summary>
    ''' Holds Bob's host from the latest Received call; SplitReceived reads it, so it is only valid
    ''' after Received has run in the same test.
    ''' </summary>
    Private Shared bobs As Outlook.Application

    ' Alice sends subject to bob; bob, in mode, gets the host and the message as it arrives.
    Private Shared Function Received(ByVal subject As String, ByVal mode As String, Optional ByVal prefix As String = "SSL:", Optional ByVal size As Integer = 100) As Outlook.MailItem
        ' The message is sent while Alice is current, before the switch to Bob. His mode is set
        ' before his host is fetched and the message is picked up.
        OnUi(Sub() Compose(Host(), Bob, subject, size).Send())
        Become(Bob)
        Kdm.SetMode(Bob, mode)
        bobs = Host()
        ' prefix picks which arrival counts: "SSL:" for a single archive, "ml:" for the parts of a
        ' split one.
        Return Latest(prefix, bobs)
    End Function

    ' The message is back as alice wrote it, saved, and the KDM has its done report.
    Private Shared Sub CheckRestored(ByVal item As Outlook.MailItem, ByVal subject As String, ByVal eid As String)
        ' The subject changes back only once decryption has restored the message; on timeout the
        ' failure text lists every dialog shown so far.
        Assert.True(WaitFor(Function() item.Subject = subject), String.Join("; ", Dialogs))
        ' The item is fetched again through a fresh Application by EntryID, so the checks run on
        ' the stored item and not on the one held open.
        Dim saved As Outlook.MailItem = Inbox(New Outlook.Application).Cast(Of Outlook.MailItem).Single(Function(m) m.EntryID = item.EntryID)
        Assert.Equal(subject, saved.Subject)
        Assert.Contains("Body of " & subject, saved.HTMLBody)
        Assert.Equal(Bob, saved.To)
        ' Maps each file name to its content id, which separates inline images from ordinary
        ' attachments.
        Dim names = saved.Attachments.Cast(Of Outlook.Attachment).ToDictionary(Function(a) a.FileName, Function(a) CStr(a.PropertyAccessor.GetProperty(CidProp)))
        ' The PDF stays an ordinary attachment with an empty content id, while the embedded image,
        ' stored under its encoded name, gets its content id "logo.png" back.
        Assert.Equal("", names("report.pdf"))
        Assert.Equal("logo.png", names("embd_logo#png_logo.png"))
        ' Reading the message again leaves the KDM's record of it marked read by the done report.
        Assert.Equal("true", KdmMessage(eid, "read"))
    End Sub

    Private Shared Function Eid(ByVal item As Outlook.MailItem) As String
        ' The name of the one .zip attachment, without its extension, is the message id; Single
        ' throws if there is no such attachment or more than one.
        Return Path.GetFileNameWithoutExtension(item.Attachments.Cast(Of Outlook.Attachment).Single(Function(a) a.FileName.EndsWith(".zip")).FileName)
    End Function

    <Fact> Public Sub SslKeyDecryptsAtOnceAndAsksToKeep()
        Dim item = Received("Quarterly", "ssl")
        Dim id As String = Eid(item)
        Settings.keep = "Yes"
        ' Button2 starts decryption; in ssl mode nothing more is needed before the keep question.
        OnUi(Sub() Open(Of Alroria.ssldecrypt)(item).Button2.PerformClick())
        CheckRestored(item, "Quarterly", id)
        Assert.Contains("Do you want to keep This email Encrypted in your inbox", Dialogs)
    End Sub

    <Fact> Public Sub SmsKeyDecryptsWithOutboxCodeOnly()
        Dim item = Received("Texted", "sms")
        Dim id As String = Eid(item)
        Dim pane As Alroria.ssldecrypt = Nothing
        OnUi(Sub()
                 pane = Open(Of Alroria.ssldecrypt)(item)
                 pane.Button2.PerformClick()
                 ' A wrong code must fail with error 205 and leave the item encrypted before the
                 ' right code is tried.
                 pane.TextBox2.Text = "000000"
                 pane.SMSbutton.PerformClick()
             End Sub)
        Assert.Contains("AlroRia error 205: Decryption Failed", Dialogs)
        Assert.StartsWith("SSL:", item.Subject)
        OnUi(Sub()
                 ' The same pane is reused without another Button2 click, so the code taken from
                 ' Bob's outbox entry must unlock the key already fetched.
                 pane.TextBox2.Text = OutboxSecret("sms", Bob)
                 pane.SMSbutton.PerformClick()
             End Sub)
        CheckRestored(item, "Texted", id)
    End Sub

    <Fact> Public Sub TfaKeyDecryptsWithTotpCodeOnly()
        ' The message is received in ssl mode and switched to tfa only afterwards, so this test
        ' expects the mode to be read when the key is requested and not when the message was sent.
        Dim item = Received("Timed", "ssl")
        Dim id As String = Eid(item)
        Dim secret As String = Kdm.SetMode(Bob, "tfa")
        Dim pane As Alroria.ssldecrypt = Nothing
        OnUi(Sub()
                 pane = Open(Of Alroria.ssldecrypt)(item)
                 pane.Button2.PerformClick()
                 pane.TextBox2.Text = "123456"
                 pane.TFAbutton.PerformClick()
             End Sub)
        Assert.Contains("AlroRia error 208: Invalid TFA Code ", Dialogs)
        ' oathtool must be on the PATH; it computes the current TOTP from the same Base32 secret
        ' that SetMode returned.
        Dim oathtool = Process.Start(New ProcessStartInfo("oathtool", "--totp -b " & secret) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim code As String = oathtool.StandardOutput.ReadToEnd().Trim()
        OnUi(Sub()
                 pane.TextBox2.Text = code
                 pane.TFAbutton.PerformClick()
             End Sub)
        CheckRestored(item, "Timed", id)
    End Sub

    ' The QR window shows; the phone stand-in reads it from a picture and answers on the realtime channel.
    <Fact> Public Sub RealAxsKeyDecryptsOnPhoneReply()
        Dim item = Received("Phoned", "RealAXS")
        Dim id As String = Eid(item)
        Dim qr As String = Path.Combine(Root, "qr-" & id & ".png")
        Dim window As Alroria.Realtime = Nothing
        OnUi(Sub()
                 Open(Of Alroria.ssldecrypt)(item).Button2.PerformClick()
                 ' The Realtime window opened by the click is taken as the last open form of its
                 ' type.
                 window = Windows.Forms.Application.OpenForms.OfType(Of Alroria.Realtime).Last()
                 window.PictureBox1.Image.Save(qr, Drawing.Imaging.ImageFormat.Png)
             End Sub)
        ' Phone returns False when no QR is readable or Bob has no phone key, so True means that
        ' the signed key was sent.
        Assert.True(Kdm.Phone(qr, Bob))
        CheckRestored(item, "Phoned", id)
        ' The QR window must be hidden once the phone's reply has been used.
        Assert.False(window.Visible)
    End Sub

    ' PaciForm shows; the partner stand-in's approval arrives on the realtime channel.
    <Fact> Public Sub CidKeyDecryptsOnPartnerApproval()
        Dim item = Received("Approved", "CID")
        Dim id As String = Eid(item)
        ' No code is typed here: the approval arrives by itself, and CheckRestored's wait covers
        ' the time it takes.
        OnUi(Sub() Open(Of Alroria.ssldecrypt)(item).Button2.PerformClick())
        CheckRestored(item, "Approved", id)
        Assert.False(Windows.Forms.Application.OpenForms.OfType(Of Alroria.PaciForm).Any(Function(f) f.Visible))
    End Sub

    ' Packs archive again as unisend does, without its message file.
    Private Shared Sub DropMessageFile(ByVal archive As String, ByVal eid As String)
        ' The archive password comes from the KDM's stored password for this message, passed
        ' through randgen.zippass.
        Dim password As String = New Alroria.randgen().zippass(KdmMessage(eid, "password"))
        Dim dir As String = SendTests.Unzip(archive, password)
        ' Removes both the message file and key.xml, and leaves the rest of the contents as they
        ' were.
        File.Delete(Path.Combine(dir, "s4smessage.xml"))
        File.Delete(Path.Combine(dir, "key.xml"))
        ' The archive is rebuilt at the same path with the same password, so only its contents
        ' differ.
        Dim zip As New Chilkat.Zip With {.Encryption = 4, .EncryptKeyLength = 256, .AppendFromDir = dir}
        zip.NewZip(archive)
        zip.SetPassword(password)
        zip.AppendFiles("*", True)
        Assert.True(zip.WriteZipAndClose())
        ' Registers the rebuilt archive offline again under this message id.
        Assert.True(New Alroria.offline().addkey(eid, "SSL", eid, archive))
    End Sub

    ' A changed archive, inactive settings and an archive without its message file decrypt nothing;
    ' the last keeps its archive.
    <Fact> Public Sub ChangedArchiveAndInactiveSettingsDecryptNothing()
        Dim item = Received("Tampered", "ssl")
        Dim subject As String = item.Subject
        ' Inactive settings must stop decryption at once, with error 200.
        Settings.active = False
        OnUi(Sub() Open(Of Alroria.ssldecrypt)(item).Button2.PerformClick())
        Assert.Contains("AlroRia error 200: AlroRia outlook functions are not activated", Dialogs)
        Settings.active = True
        Dim zip = item.Attachments.Cast(Of Outlook.Attachment).Single(Function(a) a.FileName.EndsWith(".zip"))
        Dim copy As String = Path.Combine(Root, zip.FileName)
        zip.SaveAsFile(copy)
        Dim bytes = File.ReadAllBytes(copy)
        ' Flipping the lowest bit of the middle byte changes the archive but keeps its name and
        ' size.
        bytes(bytes.Length \ 2) = bytes(bytes.Length \ 2) Xor CByte(1)
        File.WriteAllBytes(copy, bytes)
        ' Outlook numbers attachments from 1, so this replaces the only attachment with the
        ' changed copy.
        item.Attachments.Remove(1)
        item.Attachments.Add(copy)
        OnUi(Sub() Open(Of Alroria.ssldecrypt)(item).Button2.PerformClick())
        ' A changed archive must show a message box and leave the subject and the single
        ' attachment as they were.
        Assert.Contains("MessageBox", Dialogs)
        Assert.Equal(subject, item.Subject)
        Assert.Equal(1, item.Attachments.Count)
        item = Received("Incomplete", "ssl")
        Dim archive As String = SendTests.SaveArchive(item)
        DropMessageFile(archive, Eid(item))
        item.Attachments.Remove(1)
        item.Attachments.Add(archive)
        ' The subject is rebuilt from the new archive's hash, so the missing message file is the
        ' only thing left to fail on.
        item.Subject = "SSL:" & New Alroria.randgen().hashpass(New Alroria.HashHelper().chash(archive))
        OnUi(Sub() Open(Of Alroria.ssldecrypt)(item).Button2.PerformClick())
        Assert.Contains("AlroRia error 206: can't read the XML data file", Dialogs)
        Assert.StartsWith("SSL:", item.Subject)
        ' After the failure the rebuilt archive is still attached under its own name.
        Assert.Equal(Path.GetFileName(archive), item.Attachments(1).FileName)
    End Sub

    ' With a small part size the archive goes out in parts that splitjoin can join.
    Private Shared Function SplitReceived(ByVal subject As String, ByVal mode As String) As Outlook.MailItem()
        ' A part size of "1" makes the larger message, passed as 5000, go out in several parts.
        Settings.part = "1"
        Dim item = Received(subject, mode, "ml:", 5000)
        ' Every inbox item with the first part's subject is one part of the same message.
        Return Inbox(bobs).Cast(Of Outlook.MailItem).Where(Function(m) m.Subject = item.Subject).ToArray()
    End Function

    ' Saves the parts' archives to a new folder and joins them there; gives the joined archive.
    Private Shared Function JoinParts(ByVal parts As Outlook.MailItem()) As String
        ' The subject fields are prefix, id, part count and part base name. For example,
        ' "ml:ID:5:NAME" gives pieces NAME1.zip to NAME5.zip, which is the naming that
        ' ReassembleFile and the re-split below rely on.
        Dim fields() As String = parts(0).Subject.Split(":"c)
        Dim dir As String = Path.Combine(Root, "parts-" & fields(1))
        Directory.CreateDirectory(dir)
        For Each part In parts
            part.Attachments(1).SaveAsFile(Path.Combine(dir, part.Attachments(1).FileName))
        Next
        Dim joined As String = Path.Combine(dir, fields(3) & ".zip")
        ' ReassembleFile joins the numbered pieces named from fields(3) in this folder into a
        ' single archive.
        Assert.True(New Chilkat.FileAccess().ReassembleFile(dir, fields(3), "zip", joined))
        Return joined
    End Function

    <Fact> Public Sub SplitsLargeArchiveIntoParts()
        Dim parts = SplitReceived("Large", "ssl")
        Dim fields() As String = parts(0).Subject.Split(":"c)
        ' The part count in the subject must equal the number of parts that arrived.
        Assert.Equal(CInt(fields(2)), parts.Length)
        Assert.True(parts.Length > 3)
        For i As Integer = 0 To parts.Length - 1
            ' Each part's body states its own position, counting from 1, and the total.
            Assert.Contains("Part Number: " & (i + 1) & " / from: " & parts.Length & " Parts", parts(i).HTMLBody)
        Next
        Dim joined As String = JoinParts(parts)
        ' The key read from the joined archive carries the subject's id, which shows that the
        ' parts rejoin into the archive that was split.
        Assert.Equal(fields(1), New Alroria.readkey().ReadKeyArray(joined, Path.GetDirectoryName(joined))(1))
    End Sub

    ' With a part missing splitjoin only says how many arrived; with all parts its sms path decrypts
    ' with the outbox code, reports done for the key's id and deletes the other parts.
    <Fact> Public Sub JoinsPartsAndDecrypts()
        Dim parts = SplitReceived("Joined", "sms")
        Dim subject As String = parts(0).Subject
        Dim inboxfolder As Outlook.MAPIFolder = parts(0).Parent
        ' Moving the first part aside makes one part missing, but keeps its item so it can be put
        ' back.
        Dim aside = parts(0).Move(inboxfolder.Folders.Add("Aside"))
        Dim last = parts.Last()
        Dim pane As Alroria.splitjoin = Nothing
        OnUi(Sub()
                 pane = Open(Of Alroria.splitjoin)(last)
                 pane.Button2.PerformClick()
             End Sub)
        ' With one part away, the pane only reports the count: parts.Length - 1 of parts.Length.
        Assert.Contains("You Received " & (parts.Length - 1) & " from " & parts.Length & " parts, some emails parts are missing please wait tell you receive all parts", Dialogs)
        aside.Move(inboxfolder)
        OnUi(Sub()
                 ' Once the part is back, Button2 joins the parts and fetches the key again, and
                 ' the sms code from the outbox unlocks it.
                 pane.Button2.PerformClick()
                 pane.TextBox1.Text = OutboxSecret("sms", Bob)
                 pane.SMSbutton.PerformClick()
             End Sub)
        ' The last part becomes the restored message; the id for the done report is the subject's
        ' second field.
        CheckRestored(last, "Joined", subject.Split(":"c)(1))
        ' No inbox item may keep the parts' subject: the last part has its own subject back and
        ' the other parts are gone.
        Assert.DoesNotContain(Inbox(New Outlook.Application).Cast(Of Outlook.MailItem), Function(m) m.Subject = subject)
    End Sub

    ' Parts whose joined archive lacks its message file show the error, and every part stays as it came.
    <Fact> Public Sub JoinedArchiveWithoutMessageFileKeepsParts()
        Dim parts = SplitReceived("Incomplete", "ssl")
        Dim fields() As String = parts(0).Subject.Split(":"c)
        Dim joined As String = JoinParts(parts)
        Dim dir As String = Path.GetDirectoryName(joined)
        DropMessageFile(joined, fields(1))
        ' Rounding the piece size up keeps the piece count equal to the part count. For example,
        ' 10001 bytes over 4 parts gives 2501, so the pieces are 2501, 2501, 2501 and 2498 bytes.
        Dim size As Integer = CInt(Math.Ceiling(New FileInfo(joined).Length / parts.Length))
        Assert.True(New Chilkat.FileAccess().SplitFile(joined, fields(3), "zip", size, Path.Combine(dir, "again")))
        For i As Integer = 0 To parts.Length - 1
            parts(i).Attachments.Remove(1)
            ' Each part gets the piece with its own number, and Save stores the change in Outlook.
            parts(i).Attachments.Add(Path.Combine(dir, "again", fields(3) & (i + 1) & ".zip"))
            parts(i).Save()
        Next
        OnUi(Sub() Open(Of Alroria.splitjoin)(parts.Last()).Button2.PerformClick())
        Assert.Contains("AlroRia error: can't read the XML data file", Dialogs)
        ' Every part must still be in the inbox, each with exactly one attachment.
        Assert.Equal(parts.Length, Inbox(New Outlook.Application).Cast(Of Outlook.MailItem).Count(Function(m) m.Subject = parts(0).Subject And m.Attachments.Count = 1))
    End Sub
End Class
