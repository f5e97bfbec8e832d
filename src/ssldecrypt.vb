Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports TwoStepsAuthenticator
Imports IO.Ably
Imports IO.Ably.Realtime
Imports System.Web

''' <summary>
''' Decrypts a protected mail item open in the active Outlook inspector. It finds the zip
''' attachment, asks the server through restapi for the zip's wrapped password and an unlock mode,
''' then either decrypts at once or waits for a second factor. The SMS, TFA, QR-realtime and
''' channel-code modes keep the server reply in class fields, and a later button click or Ably
''' channel message finishes the job. Each successful path ends in Decryptzip, which checks the zip
''' against a hash in the subject, unpacks it into a temp folder and rebuilds the mail item from the
''' contained XML and files. Because EmailID, receivedpassword, receivedtfaserverkey, rkdmkey and
''' apppublickey are filled by Button2_Click, the later handlers only work after it has run for the
''' current item.
''' </summary>
Public Class ssldecrypt
    ''' <summary>
    ''' Wrapped password carried from the first click to the unlock step; SMS mode stores it AES-
    ''' and RSA-wrapped, TFA mode stores it already RSA-decrypted, realtime and CID modes store it
    ''' RSA-wrapped.
    ''' </summary>
    Dim receivedpassword As String = ""
    Dim receivedtfaserverkey As String = ""
    ''' <summary>
    ''' Zip attachment name without its extension; it keys the server request, the Decryptzip call
    ''' and the completion report.
    ''' </summary>
    Dim EmailID As String = ""
    ''' <summary>
    ''' Kept at class level so the Disposed handler can unsubscribe whichever realtime channel was
    ''' opened last.
    ''' </summary>
    Dim mychannel As Global.IO.Ably.Realtime.IRealtimeChannel
    Dim rtwin As Realtime = New Realtime
    Dim paciwin As PaciForm = New PaciForm
    ''' <summary>
    ''' One-time value sent to the phone inside the QR code and later checked by mobverify against
    ''' the phone's reply.
    ''' </summary>
    Dim rkdmkey As String
    ''' <summary>
    ''' Holds the reply's "extra" field, which serves as the public key for mobenc and mobverify in
    ''' realtime mode but is the RSA-wrapped TFA secret in TFA mode.
    ''' </summary>
    Dim apppublickey As String
    Dim ridreport As erroreport = New erroreport

    ''' <summary>
    ''' Entry point: the server reply's "mess" field selects the unlock mode, and only the "ssl key"
    ''' mode decrypts within this click.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Try
            Dim myitem As Outlook.MailItem
            myitem = Globals.ThisAddIn.Application.ActiveInspector.CurrentItem
            Dim atts As Outlook.Attachments = Nothing
            Dim att As Outlook.Attachment = Nothing
            atts = myitem.Attachments
            Dim thezipfile As String = ""
            ' Contains rather than EndsWith is used, and the last match wins, so "report.zip.bak"
            ' also qualifies.
            For Each att In atts
                If att.FileName.Contains(".zip") Then
                    thezipfile = att.FileName
                End If
            Next
            If thezipfile = "" Then
                ridreport.errdisplay("AlroRia error 200: Invalid AlroRia Email, couldnt find zip file")
                Exit Sub
            End If
            Dim hw As New HardwareKeyProvider
            Dim cRsa As New rsakeys
            Dim dotindex As Integer
            Dim statusmess As String
            ' For "report.zip" EmailID becomes "report"; for "report.zip.bak" it becomes
            ' "report.zip".
            dotindex = thezipfile.LastIndexOf(".")
            EmailID = thezipfile.Substring(0, dotindex)
            If Not My.Settings.active Then
                ridreport.errdisplay("AlroRia error 200: AlroRia outlook functions are not activated")
                Exit Sub
            End If
            Dim api As restapi = New restapi
            Dim sreturnjson As String = ""
            Dim sstatus As String
            Dim senc As String
            ' The reply is JSON, or plain text beginning with "Error" when the request fails.
            sreturnjson = api.decreqcore(EmailID, "")
            If sreturnjson.StartsWith("Error") Then
                ridreport.errdisplay("AlroRia error: " & sreturnjson)
                Exit Sub
            End If
            Dim json As Chilkat.JsonObject = New Chilkat.JsonObject
            json.Load(sreturnjson)
            json.EmitCompact = False
            sstatus = json.StringOf("status")
            statusmess = json.StringOf("mess")
            ' Status is compared as the string "True"; any other value, including a missing field,
            ' shows the "mess" text and stops.
            If sstatus = "True" Then
                senc = json.StringOf("pass")
                apppublickey = json.StringOf("extra")
            Else
                ridreport.errdisplay("AlroRia error 201: couldn't get encryption password from KDM server: " & statusmess)
                Exit Sub
            End If
            Dim encryptionpassword As String
            ' A "mess" value matching no Case ends the handler silently, with no error shown.
            Select Case statusmess
                Case "ssl key"
                    ' Direct mode: the private key is recovered from settings by hw.dectext, the
                    ' password is RSA-unwrapped and the zip is opened immediately.
                    Dim PR As String = hw.dectext(My.Settings.pkey)
                    encryptionpassword = cRsa.rsadec(senc, PR)
                    Decryptzip(encryptionpassword, EmailID)

                Case "sms key"
                    ridreport.errdisplay("AlroRia info: SMS was successfully sent, you will receive the password within few seconds")
                    ' The wrapped password is kept; Button2 is swapped for SMSbutton and TextBox2
                    ' is shown so the SMS code can be typed in.
                    receivedpassword = senc
                    Button2.Visible = False
                    SMSbutton.Visible = True
                    TextBox2.Visible = True
                Case "tfa key"
                    Dim tPR As String = hw.dectext(My.Settings.pkey)
                    ' Both the TFA secret and the password are unwrapped now with the same private
                    ' key, so TFAbutton only has to check the code.
                    receivedtfaserverkey = cRsa.rsadec(apppublickey, tPR)
                    receivedpassword = cRsa.rsadec(senc, tPR)
                    Button2.Visible = False
                    TFAbutton.Visible = True
                    TextBox2.Visible = True
                Case "RealAXS key"
                    receivedpassword = senc
                    Dim cRand As New randgen
                    ' Two randgen values are concatenated into the one-time key; the JSON
                    ' {"UID":…,"Key":…} is encrypted with apppublickey and shown as a QR code.
                    rkdmkey = cRand.newrand & cRand.newrand
                    Dim ser As New Dictionary(Of String, String)()
                    Dim myserial As New JavaScriptSerializer()
                    ser.Add("UID", My.Settings.uid)
                    ser.Add("Key", rkdmkey)
                    Dim rtStr As String = myserial.Serialize(ser)
                    Dim mobkey As String = cRsa.mobenc(rtStr, apppublickey)
                    Dim myrtbitmap As Image
                    myrtbitmap = bigQRCode(mobkey)
                    rtwin.PictureBox1.Image = myrtbitmap
                    rtwin.Show()
                    ' The Connected handler only writes a log line; subscription does not wait for
                    ' it.
                    Dim client = New AblyRealtime("YOUR_ABLY_API_KEY_REALTIME")
                    client.Connection.On(ConnectionEvent.Connected, Function(args)
                                                                        Console.Out.WriteLine("Connected to Ably!")
                                                                        Return Nothing
                                                                    End Function)
                    Dim myrtcode As String = ""
                    ' Channel name is "Rid00" plus the user id, e.g. uid 42 gives "Rid0042".
                    Dim mychannelname As String = "Rid00" & My.Settings.uid
                    mychannel = client.Channels.Get(mychannelname)
                    ' The callback runs on a library thread, so hiding rtwin goes through Invoke;
                    ' the message text is the phone's code checked in decrypt, and unsubscribing
                    ' after the first message allows one attempt per subscription.
                    Me.mychannel.Subscribe(Sub(message)
                                               Dim messageEventNames = message.Name
                                               Dim messageData = message.Data
                                               myrtcode = messageData.ToString
                                               rtwin.Invoke(New MethodInvoker(AddressOf Display))
                                               decrypt(myrtcode)
                                               mychannel.Unsubscribe()
                                           End Sub)
                Case "CID key"
                    Dim myrtcode As String = ""
                    receivedpassword = senc
                    Dim sshrand As New randgen
                    ' The same random value is sent with shapireq and used as the channel name, so
                    ' the reply for this request arrives on its own channel.
                    myrtcode = sshrand.newrand
                    Dim SSHEMID As String = "YOUR_EMID"
                    api.shapireq(myrtcode, SSHEMID)
                    paciwin.Show()
                    Dim client = New AblyRealtime("YOUR_ABLY_API_KEY_PACI")
                    client.Connection.On(ConnectionEvent.Connected, Function(args)
                                                                        Console.Out.WriteLine("Connected to Ably!")
                                                                        Return Nothing
                                                                    End Function)
                    Dim shrtcode As String = ""
                    Dim shmychannelname As String = myrtcode
                    Me.mychannel = client.Channels.Get(shmychannelname)
                    ' Receiving a message on this channel hides paciwin via Invoke and triggers
                    ' shdecrypt.
                    Me.mychannel.Subscribe(Sub(message)
                                               Dim messageEventNames = message.Name
                                               Dim messageData = message.Data
                                               shrtcode = messageData.ToString
                                               paciwin.Invoke(New MethodInvoker(AddressOf shdisplay))
                                               shdecrypt(shrtcode)
                                               mychannel.Unsubscribe()
                                           End Sub)

            End Select

        Catch ex As Exception
            ' Any exception in this handler shows the same rights message and sends the exception
            ' text in an error report.
            MsgBox("AlroRia error 202:  insufficient outlook rights")
            ridreport.SendErrorReport("ssldecrypt", "Button2_Click", "decrypting message", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Takes an already-unwrapped password and re-reads the current item; steps run in order: hash
    ''' check, zip password check, extraction, item rebuild, keep-encrypted choice, completion
    ''' report, temp cleanup.
    ''' </summary>
    Private Sub Decryptzip(ByVal zippassword As String, ByVal emailID As String)
        Try
            If Not My.Settings.active Then
                ridreport.errdisplay("AlroRia error 203: AlroRia outlook functions are not activated")
                Exit Sub
            End If
            Dim thefolder As String = Nothing
            thefolder = Environment.GetFolderPath(
        Environment.SpecialFolder.LocalApplicationData)
            Dim mymessagesubject As String = Nothing
            Dim maintemppath As String = Nothing
            Dim myitem As Outlook.MailItem
            myitem = Globals.ThisAddIn.Application.ActiveInspector.CurrentItem
            mymessagesubject = myitem.Subject
            Dim atts As Outlook.Attachments = Nothing
            Dim att As Outlook.Attachment = Nothing
            Dim zipatt As Outlook.Attachment = Nothing
            atts = myitem.Attachments
            Dim maindatapath As String = ""
            For Each att In atts
                If att.FileName.Contains(".zip") Then
                    zipatt = att
                End If
            Next
            Dim startccNumber As Integer
            ' The expected hash is the text after the last colon, e.g. "Secure mail:AB12" gives
            ' "AB12"; with no colon LastIndexOf returns -1 and the whole subject is used.
            startccNumber = mymessagesubject.LastIndexOf(":")
            Dim subjecthash As String
            subjecthash = mymessagesubject.Substring(startccNumber + 1, mymessagesubject.Length - startccNumber - 1)
            Dim cRand As New randgen
            Dim randompath As String = cRand.newrand
            ' Extraction goes into a random subfolder, while the zip itself is saved directly
            ' under RIDSMStemp.
            maintemppath = thefolder & "\RIDSMStemp\" & randompath
            If System.IO.Directory.Exists(maintemppath) = False Then
                System.IO.Directory.CreateDirectory(maintemppath)
            End If
            maindatapath = thefolder & "\RIDSMStemp\" & Path.GetFileName(zipatt.FileName)
            zipatt.SaveAsFile(maindatapath)
            Dim cHash As New HashHelper
            ' A mismatch stops before the password is used and leaves the item unchanged.
            Dim mycheck As Boolean = cHash.VerifyFileHash(maindatapath, subjecthash)
            If mycheck = False Then
                MsgBox("AlroRia Warning: This email have been modified and should NOT be trusted")
                Exit Sub
            End If
            Dim zip As New Chilkat.Zip()
            Dim success As Boolean
            ' 65001 is the UTF-8 code page, so entry names with non-ASCII characters are read as
            ' UTF-8.
            zip.OemCodePage = 65001
            success = zip.OpenZip(maindatapath)
            If success <> True Then
                ridreport.errdisplay("AlroRia error 204:  insufficient outlook rights , be sure that outlook work in administrator mode")
                Exit Sub
            End If
            ' The zip password is derived from the server password by cRand.zippass, and
            ' VerifyPassword rejects it before anything is extracted.
            zip.SetPassword(cRand.zippass(zippassword))
            If (zip.VerifyPassword() = False) Then
                ridreport.errdisplay("AlroRia error 205: Decryption Failed")
                zip.CloseZip()
                Exit Sub
            End If
            Dim unzipcount As Long
            unzipcount = zip.Unzip(maintemppath)

            Dim xDoc As Chilkat.Xml
            xDoc = New Chilkat.Xml
            ' s4smessage.xml maps each stored file name to its original name and hash and holds
            ' the subject, body and recipients.
            success = xDoc.LoadXmlFile(maintemppath & "\s4smessage.xml")
            If success = False Then
                ridreport.errdisplay("AlroRia error 206: can't read the XML data file")
                zip.CloseZip()
                Exit Sub
            End If

            ' Original attachments are removed only after the XML loads; index 1 is removed
            ' repeatedly because the 1-based collection shrinks after each removal.
            Dim attcount As Integer = myitem.Attachments.Count
            For i As Integer = 1 To attcount
                myitem.Attachments.Remove(1)
            Next

            Dim strings As Array = New DirectoryInfo(maintemppath).GetFiles()
            Dim att1 As FileInfo
            Dim currentfilename As String
            Dim mycurrenthash As HashHelper
            mycurrenthash = New HashHelper
            For Each att1 In strings
                ' The two control files are skipped; any other file is restored only when the XML
                ' has its entry and its "_hash" entry equals chash of the file, then it is renamed
                ' to the original name in the temp folder and attached.
                If (att1.Name = "s4smessage.xml" Or att1.Name = "key.xml") = False Then
                    currentfilename = att1.Name
                    If xDoc.GetChildContent(currentfilename) IsNot Nothing AndAlso xDoc.GetChildContent(currentfilename & "_hash") = mycurrenthash.chash(att1.FullName) Then
                        My.Computer.FileSystem.RenameFile(att1.FullName, xDoc.GetChildContent(currentfilename))
                        Dim newatt As Outlook.Attachment
                        newatt = myitem.Attachments.Add(maintemppath & "\" & xDoc.GetChildContent(currentfilename))
                    End If

                    ' Files named "embd_" are attached as they are, with an id from the second
                    ' underscore segment and "#" turned into ".", e.g. "embd_logo#png" gives
                    ' "logo.png"; this check is independent of the one above.
                    If currentfilename.StartsWith("embd_") Then
                        Dim newatt As Outlook.Attachment
                        Dim mycid As String
                        newatt = myitem.Attachments.Add(att1.FullName)
                        mycid = currentfilename.Split("_"c)(1)
                        mycid = mycid.Replace("#", ".")
                        newatt.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001F", mycid)
                    End If

                End If
            Next

            myitem.Subject = xDoc.GetChildContent("subject")
            myitem.HTMLBody = xDoc.GetChildContent("body")
            myitem.To = xDoc.GetChildContent("eto")
            myitem.CC = xDoc.GetChildContent("ecc")
            myitem.BCC = xDoc.GetChildContent("ebcc")
            Dim myclient As String = xDoc.GetChildContent("client")
            ' With keep set to "Yes", choosing OK closes with olDiscard so the stored copy stays
            ' encrypted, and any other answer saves the decrypted item; otherwise it is always
            ' saved.
            If My.Settings.keep = "Yes" Then
                Dim cenc As encDialog = New encDialog

                cenc.TextBox2.Text = "Do you want to keep This email Encrypted in your inbox"
                cenc.ShowDialog()
                If cenc.DialogResult = System.Windows.Forms.DialogResult.OK Then
                    Dim closeoption As Outlook.OlInspectorClose
                    closeoption = Outlook.OlInspectorClose.olDiscard
                    myitem.Close(closeoption)
                Else
                    myitem.Save()
                End If

            Else
                myitem.Save()
            End If
            Dim cyap As restapi = New restapi
            ' After the completion report the whole RIDSMStemp tree is deleted, including
            ' subfolders from other runs.
            cyap.donereport(emailID, "")
            zip.CloseZip()
            System.IO.Directory.Delete(thefolder & "\RIDSMStemp\", True)
            Exit Sub
        Catch ex As Exception
            ' Any exception shows the rights message and sends the exception text in an error
            ' report.
            ridreport.errdisplay("AlroRia error 207:  insufficient outlook rights")
            ridreport.SendErrorReport("ssldecrypt", "Decryptzip", "decrypting message", ex.Message)
        End Try
        Exit Sub
    End Sub


    ''' <summary>
    ''' The typed SMS code strips the AES layer via passAESdec, then the RSA layer is removed with
    ''' the private key from settings.
    ''' </summary>
    Private Sub SMSbutton_Click(sender As System.Object, e As System.EventArgs) Handles SMSbutton.Click
        Dim cRsa As New rsakeys

        Dim hw As New HardwareKeyProvider
        Dim myencpass As String = ""
        Dim smscodeStr As String = TextBox2.Text
        Dim rsapass As String = cRsa.passAESdec(receivedpassword, smscodeStr)
        Dim srsa As String = hw.dectext(My.Settings.pkey)
        myencpass = cRsa.rsadec(rsapass, srsa)
        Decryptzip(myencpass, EmailID)
        Exit Sub
    End Sub

    ''' <summary>
    ''' TimeAuthenticator.CheckCode validates the typed time-based code against the secret unwrapped
    ''' in Button2_Click.
    ''' </summary>
    Private Sub TFAbutton_Click(sender As System.Object, e As System.EventArgs) Handles TFAbutton.Click
        Dim TFAcodeStr As String = TextBox2.Text

        Dim tfadect As TimeAuthenticator = New TimeAuthenticator()
        Dim success As Boolean

        success = tfadect.CheckCode(receivedtfaserverkey, TFAcodeStr)
        If success = True Then
            Decryptzip(receivedpassword, EmailID)
        Else
            ridreport.errdisplay("AlroRia error 208: Invalid TFA Code ")
        End If
    End Sub

    ''' <summary>
    ''' Called from the channel callback: mobverify checks the phone's code against rkdmkey and
    ''' apppublickey, and only on success is the password RSA-unwrapped.
    ''' </summary>
    Private Sub decrypt(ByVal myrealtimecode As String)
        Dim cRsa As New rsakeys

        Dim hw As New HardwareKeyProvider
        Dim realverify As Boolean
        realverify = cRsa.mobverify(rkdmkey, apppublickey, myrealtimecode)
        If realverify = True Then

            Dim srsa As String = hw.dectext(My.Settings.pkey)
            Dim mycurrentpassword As String = cRsa.rsadec(receivedpassword, srsa)
            Decryptzip(mycurrentpassword, EmailID)
            Exit Sub
        Else
            ridreport.errdisplay("AlroRia error 209: Invalid RealAxs code ")

        End If


    End Sub

    ''' <summary>
    ''' The channel message argument is not read here; the stored password is RSA-unwrapped and the
    ''' zip decrypted.
    ''' </summary>
    Private Sub shdecrypt(ByVal myrealtimecode As String)
        Dim cRsa As New rsakeys
        Dim hw As New HardwareKeyProvider
        Dim srsa As String = hw.dectext(My.Settings.pkey)
        Dim mycurrentpassword As String = cRsa.rsadec(receivedpassword, srsa)
        Decryptzip(mycurrentpassword, EmailID)
        Exit Sub


    End Sub

    ''' <summary>
    ''' Encodes with error-correction level L, 5-pixel modules and a two-module quiet zone into an
    ''' in-memory PNG, rewinding the stream because WriteToStream leaves it at the end;
    ''' Image.FromStream needs the stream kept open for the image's lifetime.
    ''' </summary>
    Private Function bigQRCode(ByVal URL As String) As Image
        Dim encoder As New QrEncoder(ErrorCorrectionLevel.L)
        Dim qrCode As QrCode = encoder.Encode(URL)
        Dim myrender As ISizeCalculation = New FixedModuleSize(5, QuietZoneModules.Two)
        Dim renderer As New GraphicsRenderer(myrender, Brushes.Black, Brushes.White)
        Dim myimg As MemoryStream = New MemoryStream
        renderer.WriteToStream(qrCode.Matrix, ImageFormat.Png, myimg)
        myimg.Position = 0
        Return Image.FromStream(myimg)
    End Function

    ''' <summary>
    ''' Reached through Invoke from the channel callback so the window is hidden on its own UI
    ''' thread.
    ''' </summary>
    Private Sub Display()
        rtwin.Hide()

    End Sub
    Private Sub shdisplay()
        paciwin.Hide()

    End Sub

    ''' <summary>
    ''' Both windows are hidden, and the channel unsubscribed, only when a realtime mode opened a
    ''' channel.
    ''' </summary>
    Private Sub ssldecrypt_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If mychannel IsNot Nothing Then
            mychannel.Unsubscribe()
            rtwin.Hide()
            paciwin.Hide()
        End If
    End Sub

    Private Sub AgsesButton_Click(sender As System.Object, e As System.EventArgs) Handles AgsesButton.Click

    End Sub
End Class
