Imports Microsoft.Office.Tools.Outlook
Imports Microsoft.Office.Tools
Imports Microsoft
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core
Imports System.Deployment.Application
Imports System.IO
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports IO.Ably
Imports IO.Ably.Realtime
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.IdentityModel.Tokens.Jwt
Imports Microsoft.IdentityModel.Tokens
Imports TwoStepsAuthenticator

Public Class splitjoin
    ''' <summary>
    ''' Holds the server-supplied password between Button2_Click and a later handler: still
    ''' AES-wrapped for the SMS path, already RSA-decrypted for the TFA path, and still
    ''' RSA-encrypted for the realtime path.
    ''' </summary>
    Dim receivedpassword As String = ""
    ''' <summary>
    ''' TFA secret that is RSA-decrypted from the server's "extra" value and checked against the
    ''' typed code in TFAbutton_Click.
    ''' </summary>
    Dim receivedtfaserverkey As String = ""
    ''' <summary>
    ''' Identifier read from the reassembled archive's key data, used for the server request and for
    ''' the done report after decryption.
    ''' </summary>
    Dim EmailID As String = ""
    ''' <summary>
    ''' Path of the reassembled archive. Button2_Click sets it and Decryptzip opens it, so
    ''' Decryptzip only works after a successful join in the same form.
    ''' </summary>
    Dim masterzip As String = ""
    ''' <summary>
    ''' Set only on the realtime path, so the Disposed handler can tell whether a subscription
    ''' exists.
    ''' </summary>
    Private mychannel As IRealtimeChannel
    Private rtwin As New Realtime
    ''' <summary>
    ''' Session key made of two random strings. It is sent inside the QR payload and later used by
    ''' decrypt to verify the mobile reply.
    ''' </summary>
    Private rkdmkey As String
    ''' <summary>
    ''' Taken from the server's "extra" field. It encrypts the QR payload and verifies the realtime
    ''' reply.
    ''' </summary>
    Private apppublickey As String
    Private ridreport As New erroreport


    ''' <summary>
    ''' Rebuilds a split archive from the multi-part emails that share the open item's subject, asks
    ''' the server for the password and unlock method, and then either decrypts at once or readies
    ''' the matching second-factor control.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim zipattachment As Microsoft.Office.Interop.Outlook.Attachment
        Dim specialfoldersubprocess As String
        Dim apptemp As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim messagesubject As String = Nothing
        Dim rando As New randgen
        Dim tempfolder As String = Nothing
        'outlook condition use only when we navigate from outlook

        Dim item As Microsoft.Office.Interop.Outlook.MailItem = Globals.ThisAddIn.Application.ActiveInspector.CurrentItem
        Dim MyEntryID = item.EntryID
        messagesubject = item.Subject
        'outlook condition part end


        Dim tempfoldername As String = rando.newrand()
        ' Each run gets its own random subfolder under RIDSMStemp. The trailing backslash lets
        ' part file names be appended directly.
        tempfolder = apptemp & "\RIDSMStemp" & "\" & tempfoldername & "\"

        Dim attachments As Microsoft.Office.Interop.Outlook.Attachments = Nothing
        Dim attachment1 As Microsoft.Office.Interop.Outlook.Attachment = Nothing
        attachments = item.Attachments
        Dim attachmentname As String = ""
        ' If several attachments contain ".zip", the last match wins.
        For Each attachment1 In attachments
            If attachment1.FileName.Contains(".zip") = True Then
                attachmentname = attachment1.FileName
                zipattachment = attachment1
            End If
        Next
        Dim attachmentname1 = zipattachment.FileName
        ' The subject is colon-separated: for "x:abc:3:report", the id is "abc", the part count is
        ' 3 and the file name is "report". GetFileName strips any directory portion from the name.
        Dim splitter As String() = messagesubject.Split(":")
        Dim numberofparts As Integer = CInt(splitter(2))
        Dim realname As String = Path.GetFileName(splitter(3))
        Dim actualmessageId As String = splitter(1)
        Dim zipfolder As Outlook.MAPIFolder
        zipfolder = TryCast(item.Parent, Outlook.MAPIFolder)
        Dim filter As String = "http://schemas.microsoft.com/mapi/proptag/0x0037001f"
        ' Single quotes in the subject are doubled so the SQL-style Restrict filter stays well
        ' formed. Only items whose property exactly equals this subject match.
        Dim sFilter = "@SQL=" & """" & filter & """" & _
            " ='" & messagesubject.Replace("'", "''") & "'"
        Dim messages As Outlook.Items
        messages = zipfolder.Items.Restrict(sFilter)
        ' Stops before any file is written unless every part is present. For example, finding 2 of
        ' 3 expected parts shows the message and exits.
        If messages.Count <> numberofparts Then
            ridreport.errdisplay("You Received " & messages.Count & " from " & numberofparts & " parts, some emails parts are missing please wait tell you receive all parts")
            Exit Sub
        End If
        If Directory.Exists(tempfolder) = False Then
            Directory.CreateDirectory(tempfolder)
        End If
        Dim mymessage As Outlook.MailItem = Nothing

        ' Outlook Items are 1-based. Only the first attachment of each part is saved, under its
        ' own file name, into the shared temp folder.
        For j As Integer = 1 To messages.Count
            mymessage = TryCast(messages(j), Outlook.MailItem)
            If mymessage IsNot Nothing Then

                zipattachment = mymessage.Attachments.Item(1)

                attachmentname = tempfolder & Path.GetFileName(zipattachment.FileName)
                zipattachment.SaveAsFile(attachmentname)
                mymessage.Save()
            End If
        Next


        Dim FileAccess As New Chilkat.FileAccess
        Dim success As Boolean
        masterzip = tempfolder & realname & ".zip"
        Try
            ' Chilkat joins the part files found in tempfolder, named from realname with the "zip"
            ' extension, into masterzip. An exception here ends the click without contacting the
            ' server.
            success = FileAccess.ReassembleFile(tempfolder, realname, "zip", masterzip)
        Catch ex As Exception
            ridreport.errdisplay("AlroRia Error 111819: insufficient outlook rights (Join failed) , be sure that outlook work in administrator mode")
            ridreport.SendErrorReport("splitjoin", "Button2_Click", "collecting parts", ex.Message)
            Exit Sub
        End Try
        Try
            Dim keyreader As New readkey
            Dim hw As New HardwareKeyProvider
            ' Element 1 of the key array becomes EmailID, which identifies the message to the
            ' server.
            Dim maintexttitle As String = keyreader.ReadKeyArray(masterzip, tempfolder)(1)
            EmailID = maintexttitle
            Dim reply As String = ""
            Dim decryptedmainstring As String = ""
            Dim closekeydialog As Boolean
            Dim rsakeyssmall As New rsakeys
            ' Hiding the button first prevents a second request. The catch block shows it again,
            ' but a pagetype that matches no case leaves it hidden.
            Button2.Visible = False
            'get the password from server 
            'project work now under restapi functions
            Dim myserverpassword As String = ""
            Dim pagetype As String = ""
            Dim api As New restapi
            ' The reply is JSON. On success it carries "pass", "mess" (the unlock method) and
            ' "extra" (a public key). On failure the error text is under "Mess" with a capital M.
            reply = api.decreqcore(maintexttitle, "")
            Dim jsonobject As New Chilkat.JsonObject
            jsonobject.Load(reply)
            jsonobject.EmitCompact = False

            If jsonobject.StringOf("status") = "True" Then
                myserverpassword = jsonobject.StringOf("pass")
                pagetype = jsonobject.StringOf("mess")
                apppublickey = jsonobject.StringOf("extra")
            Else
                myserverpassword = jsonobject.StringOf("Mess")
                ridreport.errdisplay("AlroRia error:" & myserverpassword)

                Exit Sub
            End If
            ' The unlock method decides whether decryption happens now (ssl) or waits for user
            ' input (sms, tfa) or a mobile reply (RealAXS).
            Select Case pagetype
                Case "ssl key"
                    ' The locally stored private key is first decrypted with the hardware key
                    ' provider, then used to RSA-decrypt the server password directly.
                    Dim rkey As String = hw.dectext(My.Settings.pkey)
                    decryptedmainstring = rsakeyssmall.rsadec(myserverpassword, rkey)
                    Decryptzip(decryptedmainstring, maintexttitle)
                    closekeydialog = True


                Case "sms key"
                    ridreport.errdisplay("AlroRia info: SMS was successfully sent, you will receive the password within few seconds")
                    ' Stored still wrapped; SMSbutton_Click needs the texted code to unwrap it.
                    receivedpassword = myserverpassword
                    Button2.Visible = False
                    SMSbutton.Visible = True
                    TextBox1.Visible = True
                    closekeydialog = True

                Case "tfa key"
                    Dim rkey As String = hw.dectext(My.Settings.pkey)
                    ' Both the TFA secret and the password are decrypted now, so TFAbutton_Click
                    ' only has to check the typed code.
                    receivedtfaserverkey = rsakeyssmall.rsadec(apppublickey, rkey) 'this need a id and a key
                    receivedpassword = rsakeyssmall.rsadec(myserverpassword, rkey)

                    Button2.Visible = False
                    TFAbutton.Visible = True
                    TextBox1.Visible = True
                    closekeydialog = True
                Case "RealAXS key"
                    receivedpassword = myserverpassword
                    Dim rkey1 As String = rando.newrand
                    Dim rkey2 As String = rando.newrand
                    ' The concatenated random pair becomes the secret the phone must prove
                    ' knowledge of in its realtime reply.
                    rkdmkey = rkey1 & rkey2
                    Dim tdata As New Dictionary(Of String, String)
                    Dim jser As New JavaScriptSerializer
                    tdata.Add("UID", My.Settings.uid)
                    tdata.Add("Key", rkdmkey)
                    ' Produces JSON such as {"UID":"<uid>","Key":"<rkdmkey>"}, which is encrypted
                    ' with the app key and shown as a QR code.
                    Dim data As String = jser.Serialize(tdata)
                    Dim encdata As String = rsakeyssmall.mobenc(data, apppublickey)
                    'call size and dispay function
                    Dim myBitmap As Image = bigQRCode(encdata)

                    'display the QR code to user
                    rtwin.PictureBox1.Image = myBitmap
                    rtwin.Show()
                    'connect and subscribe to real time server
                    Dim client As IO.Ably.AblyRealtime = New IO.Ably.AblyRealtime("ABLY_API_KEY_PLACEHOLDER")
                    Dim jj As String = ""
                    Dim mychannelname = "Rid00" & My.Settings.uid
                    ' The channel name is "Rid00" followed by this installation's uid, so only
                    ' replies for this user arrive here.
                    mychannel = client.Channels.Get(mychannelname)
                    ' The handler runs on the realtime library's thread, not the form's thread.
                    mychannel.Subscribe(Function(message As IO.Ably.Message)
                                            Dim sp As String = message.Name
                                            Dim data1 = message.Data
                                            jj = message.Data.ToString
                                            ' Invoke marshals hiding the QR window onto that
                                            ' window's UI thread before the reply is processed.
                                            rtwin.Invoke(New MethodInvoker(AddressOf Display))

                                            decrypt(jj)

                                            ' Unsubscribing after the first message means later
                                            ' messages on the channel are ignored.
                                            mychannel.Unsubscribe()
                                        End Function)
            End Select
        Catch ex As Exception
            ' Any failure from key reading through the unlock setup lands here, and the join
            ' button is shown again so the user can retry.
            ridreport.errdisplay("AlroRia error: " & ex.Message)
            ridreport.SendErrorReport("splitjoin", "filesplit", "zip splitter main error function", ex.Message)
            Button2.Visible = True
        End Try

    End Sub
    ''' <summary>
    ''' Encodes the text at the lowest error-correction level, which keeps the code less dense for
    ''' long payloads. Each module is drawn 5 pixels wide with a 2-module quiet zone.
    ''' </summary>
    Private Function bigQRCode(ByVal URL As String) As Image
        'Encode data - the longer the data the denser the barcode. Use a url shortner if needed
        Dim urlQRCode = New QrEncoder(ErrorCorrectionLevel.L).Encode(URL)

        'Draw it on image (FixedModuleSize for fixed scale less dense image. Use something like FixedCodeSize(400, QuietZoneModules.Zero) to fit into 400px image - the largest version fitting to the size will be generated)
        Dim onDrawingStream As ISizeCalculation = New FixedModuleSize(5, QuietZoneModules.Two)
        Dim myGraphicsDraw = New GraphicsRenderer(onDrawingStream, Brushes.Black, Brushes.White)
        Dim myMemoryStream = New MemoryStream()
        myGraphicsDraw.WriteToStream(urlQRCode.Matrix, Imaging.ImageFormat.Png, myMemoryStream)
        ' The stream is rewound so Image.FromStream reads the PNG from its start. The stream stays
        ' open because the returned image needs it.
        myMemoryStream.Position = 0

        'Image is ready for displaying
        Return Image.FromStream(myMemoryStream)
    End Function
    ''' <summary>
    ''' Called through Invoke from the realtime handler so the window is touched on its own thread.
    ''' </summary>
    Private Sub Display()

        rtwin.Hide()
    End Sub

    ''' <summary>
    ''' Cleans up only when the realtime path ran, since mychannel is set nowhere else.
    ''' </summary>
    Private Sub splitjoin_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If Not mychannel Is Nothing Then
            mychannel.Unsubscribe()
            rtwin.Hide()
        End If
    End Sub

    Private Sub TFAbutton_Click(sender As Object, e As EventArgs) Handles TFAbutton.Click
        Dim code As String = TextBox1.Text
        Dim tfalibrary As New TwoStepsAuthenticator.TimeAuthenticator()
        ' TimeAuthenticator checks the typed time-based code against the decrypted secret. Only a
        ' valid code releases the stored password to Decryptzip.
        Dim resp As Boolean = tfalibrary.CheckCode(receivedtfaserverkey, code)
        If resp = True Then
            Decryptzip(receivedpassword, EmailID)
        Else
            ridreport.errdisplay("AlroRia error: Invalid TFA Code ")
        End If
    End Sub


    ''' <summary>
    ''' The texted code is the AES key. Unwrapping receivedpassword with it yields an RSA
    ''' ciphertext, which the hardware-protected private key then decrypts.
    ''' </summary>
    Private Sub SMSbutton_Click(sender As Object, e As EventArgs) Handles SMSbutton.Click
        Dim rkey1 As New rsakeys
        Dim hw As New HardwareKeyProvider
        Dim decryptedmainstring As String = ""
        Dim smspassword As String = TextBox1.Text
        Dim rsapass As String = rkey1.passAESdec(receivedpassword, smspassword)
        Dim rkey As String = hw.dectext(My.Settings.pkey)
        decryptedmainstring = rkey1.rsadec(rsapass, rkey)
        Decryptzip(decryptedmainstring, EmailID)
    End Sub

    Private Sub AgsesButton_Click(sender As Object, e As EventArgs) Handles AgsesButton.Click

    End Sub
    ''' <summary>
    ''' Runs on the realtime thread after the phone replies.
    ''' </summary>
    Private Sub decrypt(ByVal myrealtimecode As String)
        Dim rsakeyssmall As New rsakeys
        Dim hw As New HardwareKeyProvider
        ' The reply must verify against both the session key and the app public key before the
        ' stored password is decrypted.
        Dim verified As Boolean = rsakeyssmall.mobverify(rkdmkey, apppublickey, myrealtimecode)
        If verified = False Then
            ridreport.errdisplay("AlroRia error: Invalid mobile code ")
            Exit Sub
        End If
        Dim rkey As String = hw.dectext(My.Settings.pkey)
        Dim realpass As String = rsakeyssmall.rsadec(receivedpassword, rkey)
        Decryptzip(realpass, EmailID)
    End Sub
    ''' <summary>
    ''' Opens masterzip with the derived password, checks each extracted file against the XML
    ''' manifest's hashes, rebuilds the open mail item's attachments, body and recipients from the
    ''' manifest, then deletes the temp tree and every part email with the original subject.
    ''' </summary>
    Private Sub Decryptzip(ByVal zippassword As String, ByVal emailID As String)
        Try ' Decrypt the zip file and check for errors.
            ' The activation setting is checked first, so an inactive install never opens the
            ' archive.
            If My.Settings.active = False Then
                ridreport.errdisplay("AlroRia error: AlroRia outlook functions are not activated")
                Exit Sub
            End If
            Dim apptemp As String = Nothing
            apptemp = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim messagesubject As String = Nothing
            Dim ticks As String = Nothing
            Dim tempfolder As String = Nothing
            Dim specialfoldersubprocess As String
            'outlook condition use only when we navigate from outlook

            Dim item As Microsoft.Office.Interop.Outlook.MailItem = Globals.ThisAddIn.Application.ActiveInspector.CurrentItem
            messagesubject = item.Subject


            Dim attachments As Microsoft.Office.Interop.Outlook.Attachments = Nothing
            Dim attachment1 As Microsoft.Office.Interop.Outlook.Attachment = Nothing
            attachments = item.Attachments

            For Each attachment1 In attachments
                If attachment1.FileName.Contains(".zip") = True Then
                End If
            Next

            'outlook condition part end
            Dim rando As New randgen

            Dim tempfoldername As String = rando.newrand()
            ' This folder has no trailing backslash, so later paths add "\" explicitly.
            tempfolder = apptemp & "\RIDSMStemp" & "\" & tempfoldername
            If Directory.Exists(tempfolder) = False Then
                Directory.CreateDirectory(tempfolder)
            End If

            Dim myzip As New Chilkat.Zip()
            myzip.OemCodePage = 65001
            Dim success As Boolean
            success = myzip.OpenZip(masterzip)
            If (success <> True) Then
                ridreport.errdisplay("AlroRia error 111821:  insufficient outlook rights , be sure that outlook work in administrator mode")
                Exit Sub
            End If

            ' The archive password is derived from the supplied one by randgen.zippass, not used
            ' as is.
            Dim passwordfinal As String = rando.zippass(zippassword)
            myzip.SetPassword(passwordfinal)

            ' Verifying before Unzip means a wrong password is reported without extracting
            ' anything.
            If myzip.VerifyPassword() = False Then
                ridreport.errdisplay("AlroRia error: Decryption Failed")
                myzip.CloseZip()
                Exit Sub
            End If

            myzip.Unzip(tempfolder)

            ' Call the OpenXml method which returns an object of type Chilkat.Xml.
            Dim onlinexml As Chilkat.Xml = New Chilkat.Xml
            ' s4smessage.xml is the manifest. It maps each stored file name to its original name
            ' and hash, and holds the subject, body and recipients.
            success = onlinexml.LoadXmlFile(tempfolder & "\s4smessage.xml")
            If (success <> True) Then
                ridreport.errdisplay("AlroRia error: can't read the XML data file")
                myzip.CloseZip()
                Exit Sub
            End If
            ' Count is read once, and index 1 is removed each time because the collection shifts
            ' down. For 3 attachments, Remove(1) runs three times and empties the list.
            For i As Integer = 1 To item.Attachments.Count()
                item.Attachments.Remove(1)
            Next
            Dim mydir As New DirectoryInfo(tempfolder)
            Dim ridfiles As FileInfo() = mydir.GetFiles()
            Dim myhash As New HashHelper
            For Each f As FileInfo In ridfiles
                ' The manifest and key files are never re-attached.
                If f.Name = "s4smessage.xml" Or f.Name = "key.xml" Then
                    'this should never happen but just as reminder and for debugging
                Else
                    Dim filename = f.Name
                    'here is the hash validator that will compare the hash value of the xml with the hash of the real attachment
                    If onlinexml.GetChildContent(filename) IsNot Nothing Then
                        ' A file is renamed to its original name and attached only if its hash
                        ' equals the manifest's "<name>_hash" entry. A mismatched file is silently
                        ' skipped.
                        If onlinexml.GetChildContent(filename & "_hash") = myhash.chash(f.FullName) Then
                            My.Computer.FileSystem.RenameFile(f.FullName, onlinexml.GetChildContent(filename))
                            Dim attachment = item.Attachments.Add(tempfolder & "\" & onlinexml.GetChildContent(filename),
                                                             Missing.Value, Missing.Value, Missing.Value)
                        End If
                    End If
                    ' Files prefixed "embd_" are attached separately. Their second
                    ' underscore-separated segment, with "#" turned into ".", is written to the
                    ' MAPI property. For example, "embd_logo#png" gives "logo.png".
                    If filename.StartsWith("embd_") Then

                        Dim attachment = item.Attachments.Add(f.FullName, Missing.Value, Missing.Value, Missing.Value)
                        Dim attachmentcid() = filename.Split("_")
                        Dim CID = attachmentcid(1).Replace("#", ".")
                        attachment.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001F", CID)
                    End If
                End If
            Next

            ' The item's subject is overwritten here. The part search below still uses
            ' messagesubject, captured before this line.
            item.Subject = onlinexml.GetChildContent("subject")
            item.HTMLBody = onlinexml.GetChildContent("body")
            item.To = onlinexml.GetChildContent("eto")
            item.CC = onlinexml.GetChildContent("ecc")
            item.BCC = onlinexml.GetChildContent("ebcc")
            item.Save()

            Dim api As New restapi
            ' The server is told this message id was decrypted.
            api.donereport(emailID, "")
            myzip.CloseZip()
            ' Removes the whole RIDSMStemp tree, including the join folder and masterzip from
            ' Button2_Click, so the joined archive cannot be reopened afterwards.
            Directory.Delete(apptemp & "\RIDSMStemp\", True)

            Dim zipfolder As Outlook.MAPIFolder
            zipfolder = TryCast(item.Parent, Outlook.MAPIFolder)

            'kill AlroRia messages here
            Dim filter As String = "http://schemas.microsoft.com/mapi/proptag/0x0037001f"
            Dim sFilter = "@SQL=" & """" & filter & """" & _
                " ='" & messagesubject.Replace("'", "''") & "'"
            Dim messages As Outlook.Items
            messages = zipfolder.Items.Restrict(sFilter)

            Dim more As Boolean = True
            ' Deletes every matching part email. Each pass removes the first item from both the
            ' folder and the restricted collection until none are left.
            While more = True
                If messages.Count > 1 Then
                    Dim ola As Microsoft.Office.Interop.Outlook.MailItem = TryCast(messages.GetFirst, Microsoft.Office.Interop.Outlook.MailItem)
                    ola.Delete()
                    messages.Remove(1)
                ElseIf messages.Count = 1 Then
                    'lets make sure that err message is recived but no email remained on outlook dont need them.
                    Dim ola As Microsoft.Office.Interop.Outlook.MailItem = TryCast(messages.GetFirst, Microsoft.Office.Interop.Outlook.MailItem)
                    ola.Delete()
                    more = False
                Else
                    more = False
                End If
            End While
            messages = Nothing
        Catch ex As Exception
            ' Any failure after activation, including Outlook access or file errors, is reported
            ' with the same generic message and sent to the error report.
            ridreport.errdisplay("AlroRia error 111831:  insufficient outlook rights")
            ridreport.SendErrorReport("ssldecrypt", "Button2_Click", "decrypting SSL message", ex.Message)
            Exit Sub
        End Try
    End Sub
End Class
