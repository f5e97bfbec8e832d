' Encrypts an outgoing Outlook mail item before it is sent, using passwords fetched from a key
' service through restapi. unisendemail is the entry point. It resolves each recipient's address
' and asks the service for a password (one recipient) or a token list (two to ten recipients). It
' then either packs the item's data and attachments into a password-protected zip or passes the
' work to senduniweb or sendmultiweb, which encrypt the HTML body into a standalone .htm page. All
' three work in a folder under LocalApplicationData\RIDSMStemp, rewrite the item's attachments,
' subject and HTML body, and report failures through the shared ridreport. Each returns True when
' it stopped on an error and False when the item, and any extra mails, were prepared.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.Interaction
Imports System.IO

Public Class unisend
    ''' <summary>
    ''' Shared by all three functions: errdisplay shows a message, and SendErrorReport is given the
    ''' exception text together with labels for class, route and stage.
    ''' </summary>
    Dim ridreport As erroreport = New erroreport
    ''' <summary>
    ''' Returns True when the item was not prepared, either because an error was shown or because
    ''' the feature is switched off, and False once the item has been rewritten or split. item and
    ''' application are late-bound: item is used as an Outlook mail item, and application must
    ''' support CreateItem.
    ''' </summary>
    Function unisendemail(item As Object, application As Object) As Boolean
        Dim status As Boolean
        Dim subject As String = ""
        Dim sendtype As String = "single"
        ' With the feature inactive, nothing is touched and True is returned, which is the same
        ' signal as a failure.
        If My.Settings.active = False Then
            ridreport.errdisplay("AlroRia error: AlroRia outlook functions are not activated")
            status = True
            Return status
        End If

        Dim cursub As String = CStr(item.subject)
        ' subject is the text after the last colon of item's subject, e.g. "Plan: x:abc" gives "abc".
        ' With no colon LastIndexOf gives -1, so the whole subject is used.
        subject = cursub.Substring(cursub.LastIndexOf(":") + 1)
        ' allr is read once here and used both for the count and for the resolve loops further
        ' down.
        Dim allr As Outlook.Recipients = item.Recipients

        ' The recipient count picks the route: exactly 1 gives single, 2 to 10 gives multi, and
        ' anything else gives error 100 and True. That includes 0. For example, 11 recipients stop
        ' here before any key request is made.
        If allr.Count = 1 Then
            sendtype = "single"
        ElseIf allr.Count >= 2 And allr.Count <= 10 Then
            sendtype = "multi"
        Else
            ridreport.errdisplay("AlroRia error 100:  sending encrypted message is not allowed for more than 10 recipients")
            status = True
            Return status
        End If
        ' rand supplies every random identifier, folder name and derived password on both routes.
        Dim rand As randgen = New randgen
        Select Case sendtype
            Case Is = "single"
                Dim email As String = ""
                Dim tokenpath As String = ""
                Dim directorypath As String = ""
                Dim cellocal As Outlook.Recipient

                Dim celAdEntry As Outlook.AddressEntry
                Try
                    ' Only one recipient reaches this loop, so email ends up holding that
                    ' recipient's address. getcontact signals failure with a result starting with
                    ' "error". Only the "error:Invalid" kind shows a message, but every error kind
                    ' returns True.
                    For Each cellocal In allr
                        cellocal.Resolve()
                        celAdEntry = cellocal.AddressEntry
                        Dim usmail As String
                        Dim contact As getcontact = New getcontact
                        usmail = contact.getemail(cellocal.Name, CStr(cellocal.Address), celAdEntry)
                        If Not usmail.StartsWith("error") Then
                            email = usmail
                        Else
                            If usmail.StartsWith("error:Invalid") Then
                                ridreport.errdisplay("AlroRia error:   couldn't get Email Address for this email recipient")
                            End If
                            status = True

                            Return status
                        End If
                    Next
                Catch ex As Exception
                    ' Any exception while resolving aborts the send before a key is requested.
                    ridreport.errdisplay("AlroRia error 101:   couldn't get Email Address for email recipient")
                    ridreport.SendErrorReport("Unisend", "Single", "resolving user email failed single SSL message", ex.Message)
                    status = True
                    Return status
                End Try
                Dim randst As String = ""
                ' randst identifies this send throughout: it is the id sent with the key request,
                ' the temp folder name, the zip name, the key id given to addkey and the id given
                ' to BuildHtmlBody.
                randst = rand.newrand
                Dim statusget As String = ""
                Dim finalpass As String = ""
                Dim resstring As String
                Dim extrastr As String
                Dim restapikdm As restapi = New restapi
                Try
                    ' encreqcore returns either text starting with "Error" or a JSON reply
                    ' carrying status, mess and extra, and pass on success.
                    statusget = restapikdm.encreqcore(randst, email)
                    If statusget.StartsWith("Error") = True Then
                        ridreport.errdisplay("AlroRia error: " + statusget)
                        Return True
                    End If
                    Dim json As Chilkat.JsonObject
                    json = New Chilkat.JsonObject
                    Dim hd As HardwareKeyProvider
                    hd = New HardwareKeyProvider
                    Dim rk As rsakeys
                    rk = New rsakeys
                    json.Load(statusget)
                    json.EmitCompact = False
                    Dim reqstatus As String
                    reqstatus = json.StringOf("status")
                    resstring = json.StringOf("mess")
                    extrastr = json.StringOf("extra")
                    ' On status "True", the stored private key in My.Settings.pkey is first
                    ' decoded by hd.dectext and then used by rsadec to decrypt pass. The resulting
                    ' finalpass feeds the zip password, or on the web route becomes the
                    ' ";"-separated pair that senduniweb splits.
                    If reqstatus = "True" Then
                        Dim passenc As String
                        passenc = json.StringOf("pass")
                        Dim privtext As String
                        privtext = hd.dectext(My.Settings.pkey)
                        finalpass = rk.rsadec(passenc, privtext)

                    Else
                        Dim messering As String
                        messering = json.StringOf("Mess")
                        ' Any other status shows the mess field and returns True without touching
                        ' the item.
                        ridreport.errdisplay("AlroRia error: " + resstring)
                        Return True


                    End If
                Catch ex As Exception
                    ridreport.errdisplay("AlroRia error 102:   Invalid KDM Request")
                    ridreport.SendErrorReport("Unisend", "Single", "Error in receiving Valid KDM reply in single SSL message", ex.Message)
                    Return True
                End Try
                ' A mess value of "web" switches to the web route. randst becomes that route's
                ' folder and file id, extra is passed on as sendwebguid, and the route's result is
                ' returned as is.
                If resstring = "web" Then
                    status = senduniweb(item, application, email, finalpass, randst, extrastr)
                    Return status
                End If
                Dim hashpass As String
                ' hashpass holds the decrypted key-service password and is the only input to
                ' zippass below.
                hashpass = finalpass
                Dim file As Outlook.Attachment = Nothing
                Dim getfiles As Outlook.Attachments = Nothing
                ' attachmentlist, relist and hashlist are always added to together, so one index
                ' in each refers to one attachment: its original name, its saved .pdf name, and
                ' the hash of the saved file.
                Dim attachmentlist As New Microsoft.VisualBasic.Collection
                Dim relist As New Microsoft.VisualBasic.Collection
                Dim hashlist As New Microsoft.VisualBasic.Collection
                Dim cryp As HashHelper = New HashHelper
                Dim tempdir As String = ""
                Try
                    ' Attachments and unixml output go into RIDSMStemp\randst\, which is later
                    ' zipped whole. The zip itself is written one level up, in RIDSMStemp, so it
                    ' is not part of its own contents.
                    tempdir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\RIDSMStemp\"
                    directorypath = tempdir + randst + "\"
                    System.IO.Directory.CreateDirectory(directorypath)
                    item.save()
                    If item.Attachments.Count > 0 Then
                        getfiles = item.Attachments
                        For Each file In getfiles
                            Dim tempfilename As String
                            tempfilename = file.FileName
                            Dim propval As Object
                            ' A MAPI property, read by its proptag address, decides how each
                            ' attachment is handled. On the first branch the file keeps its name
                            ' behind an embd_ prefix plus the property value with dots turned into
                            ' "#"; for example, value "a.b" and file "x.png" give
                            ' "embd_a#b_x.png". These files are not added to the lists. The others
                            ' are saved under a random .pdf name and listed with their hash.
                            propval = file.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001F")
                            If propval IsNot "" Then

                                Dim valst As String = CStr(propval)
                                tempfilename = "embd_" + valst.Replace(".", "#") + "_" + tempfilename
                                file.SaveAsFile(directorypath + tempfilename)
                            Else
                                attachmentlist.Add(tempfilename)
                                Dim convf As String = rand.newname() + ".pdf"
                                relist.Add(convf)
                                file.SaveAsFile(directorypath + convf)
                                Dim hash As String = cryp.chash(directorypath + convf)
                                hashlist.Add(hash)

                            End If
                        Next

                        ' Outlook collections are 1-based and shift down on each Remove, and a VB
                        ' For loop fixes its upper bound when it starts. So removing item 1 Count
                        ' times empties the list: with 3 attachments, item 1 is removed three
                        ' times.
                        For i As Integer = 1 To item.Attachments.Count

                            item.Attachments.Remove(1)
                        Next
                    End If
                    Dim xmlobj As xmlwrite = New xmlwrite
                    ' unixml writes into directorypath, using the subject text after the last
                    ' colon, the item and the three parallel lists.
                    xmlobj.unixml(subject, item, directorypath, attachmentlist, relist, hashlist)
                Catch ex As Exception
                    ridreport.errdisplay("AlroRia Error 103:   Couldn't read email data, be sure that outlook work in administrator mode")
                    ridreport.SendErrorReport("Unisend", "Single", "directory, xml and save attachments failed in single SSL message", ex.Message)
                    ' Cleanup removes only the per-run folder before returning True.
                    System.IO.Directory.Delete(directorypath, True)
                    status = True
                    Return status
                End Try
                Try
                    Dim zipo As Chilkat.Zip
                    zipo = New Chilkat.Zip
                    Dim authobj As offline
                    authobj = New offline
                    ' 65001 is the UTF-8 code page, so file names with non-ASCII characters are
                    ' stored as UTF-8 in the archive.
                    zipo.OemCodePage = 65001

                    tokenpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RIDSMStemp\" & randst & ".zip"


                    zipo.NewZip(tokenpath)
                    ' Encryption mode 4 with a 256-bit key length. The password is zippass applied
                    ' to the decrypted key-service password, so the same derivation of that
                    ' password is needed to open the archive.
                    zipo.Encryption = 4
                    zipo.EncryptKeyLength = 256
                    Dim pass As String = rand.zippass(hashpass)

                    zipo.SetPassword(pass)
                    zipo.AppendFromDir = directorypath
                    ' The "*" pattern with recursion adds every file under directorypath,
                    ' including the embd_ files and whatever unixml wrote. A False result here, or
                    ' from WriteZipAndClose, removes the per-run folder and returns True.
                    Dim success = zipo.AppendFiles("*", True)
                    If (success <> True) Then
                        ridreport.errdisplay("AlroRia error 105: adding files to zip failed, be sure that outlook work in administrator mode ")
                        System.IO.Directory.Delete(directorypath, True)
                        status = True
                        Return status
                    End If
                    success = zipo.WriteZipAndClose()
                    If (success <> True) Then
                        ridreport.errdisplay("AlroRia error 106:  insufficient outlook rights , be sure that outlook work in administrator mode")
                        System.IO.Directory.Delete(directorypath, True)
                        status = True
                        Return status
                    End If
                    ' addkey records randst against the zip path with type "SSL". It runs before
                    ' the size check, so the key is recorded for both split and unsplit sends.
                    authobj.addkey(randst, "SSL", randst, tokenpath)

                    ' My.Settings.part is the split threshold, compared below against the archive
                    ' size in kilobytes.
                    Dim initialLength As Integer = CInt(My.Settings.part)

                    Dim fi As New System.IO.FileInfo(tokenpath)
                    Dim fs As New FileStream(tokenpath, FileMode.Open, FileAccess.Read)
                    Dim fileLength As Long
                    ' Length / 1024 gives a Double, which is rounded to whole kilobytes when
                    ' stored in the Long. For example, 5,000,000 bytes gives 4882.8 and so 4883.
                    fileLength = fs.Length / 1024
                    fs.Close()
                    ' Splitting happens only when the archive reaches the threshold and the
                    ' splitter setting is exactly "Enable"; with part = 4000, for example, a 4883
                    ' KB archive is split. filesplit receives the zip path, the threshold, the
                    ' address, application, randst and item. On success RIDSMStemp is deleted and
                    ' False is returned, skipping the subject and body steps below.
                    If (fileLength >= initialLength And My.Settings.splitter = "Enable") Then

                        Dim mimesplit As zipsplitter = New zipsplitter
                        Dim spval As Boolean
                        spval = mimesplit.filesplit("ml:", tokenpath, initialLength, email, application, randst, item)
                        If spval = True Then
                            System.IO.Directory.Delete(tempdir, True)
                            status = False
                            Return status
                        Else

                            ridreport.errdisplay("AlroRia error 127:  Email Splitting Error ")
                            System.IO.Directory.Delete(directorypath, True)
                            status = True
                            Return status

                        End If

                    End If

                    ' On the unsplit route, the zip becomes the item's only attachment, because
                    ' the originals were removed above.
                    item.Attachments.Add(tokenpath)

                    Dim filehash As String = cryp.chash(tokenpath)
                    ' The subject suffix is hashpass of the zip's hash, so it depends on the exact
                    ' archive bytes.
                    Dim filepass As String = rand.hashpass(filehash)

                    ' Deleting tempdir removes the whole RIDSMStemp folder, including the per-run
                    ' folder and the zip on disk, and it happens after the zip has been attached.
                    System.IO.Directory.Delete(tempdir, True)
                    item.subject = "SSL:" + filepass
                    Dim htmlmes As HtmlBodyBuilder = New HtmlBodyBuilder
                    ' The new HTML body replaces the original. The original's content now travels
                    ' only inside the zip, through whatever unixml wrote.
                    item.HTMLBody = htmlmes.BuildHtmlBody(randst)
                    status = False
                Catch ex As Exception
                    ridreport.errdisplay("AlroRia error 107:  insufficient outlook rights , be sure that outlook work in administrator mode")
                    ridreport.SendErrorReport("Unisend", "Single", "final stage sending single SSL message", ex.Message)
                    If System.IO.Directory.Exists(tempdir) = True Then
                        System.IO.Directory.Delete(tempdir, True)
                    End If

                    status = True
                    ' Exit Try leaves status at True, and the Return at the end of the function
                    ' hands it back.
                    Exit Try
                End Try
            Case Is = "multi"

                ' finemail and rlist are filled together, with one fresh randst per resolved
                ' recipient, so entry n of each belongs to the same recipient.
                Dim emaillist As New Microsoft.VisualBasic.Collection
                Dim rlist As New Microsoft.VisualBasic.Collection
                Dim finemail As New Microsoft.VisualBasic.Collection
                Dim fintoken As New Microsoft.VisualBasic.Collection
                Dim relist As New Microsoft.VisualBasic.Collection
                Dim attachmentlist As New Microsoft.VisualBasic.Collection
                Dim hashlist As New Microsoft.VisualBasic.Collection
                Dim relist1 As New Microsoft.VisualBasic.Collection
                Dim attachmentlist1 As New Microsoft.VisualBasic.Collection
                Dim hashlist1 As New Microsoft.VisualBasic.Collection
                Dim randst As String
                Try
                    randst = ""
                    Dim cellocal As Outlook.Recipient
                    For Each cellocal In allr
                        randst = rand.newrand
                        cellocal.Resolve()
                        Dim celAdEntry As Outlook.AddressEntry = cellocal.AddressEntry
                        Dim usmail As String
                        Dim contact As getcontact = New getcontact
                        usmail = contact.getemail(cellocal.Name, CStr(cellocal.Address), celAdEntry)
                        If Not usmail.StartsWith("error") Then
                            finemail.Add(usmail)
                            rlist.Add(randst)

                        Else
                            ' Any recipient whose lookup fails stops the whole send before a key
                            ' request is made. The message shows the lookup result and the
                            ' recipient's name.
                            ridreport.errdisplay("AlroRia error 108:   couldn't get Email Address for this email recipient: " + usmail + " / " + cellocal.Name)
                            status = True
                            Return status
                        End If
                    Next
                Catch ex As Exception
                    ridreport.errdisplay("AlroRia error 109:   couldn't get Email Address for email recipient")
                    ridreport.SendErrorReport("Unisend", "Single", "resolving user email failed single SSL message", ex.Message)
                    status = True
                    Return status

                End Try
                Dim fintokenjson As Chilkat.JsonObject
                fintokenjson = New Chilkat.JsonObject
                Dim tokenpath As String = ""
                Try
                    Dim restapikdm As restapi = New restapi
                    Dim statusget As String
                    ' encmultireqcore sends all ids and addresses in one request. Any reply whose
                    ' status field is not "True" shows its Mess field and returns True.
                    statusget = restapikdm.encmultireqcore(rlist, finemail)

                    Dim json As Chilkat.JsonObject
                    json = New Chilkat.JsonObject
                    Dim hd As HardwareKeyProvider
                    hd = New HardwareKeyProvider
                    Dim rk As rsakeys
                    rk = New rsakeys
                    Dim fintext As String
                    json.Load(statusget)
                    json.EmitCompact = False
                    Dim reqstatus As String
                    reqstatus = json.StringOf("status")
                    If reqstatus = "True" Then
                        Dim passenc As String
                        passenc = json.StringOf("pass")
                        Dim privtext As String
                        privtext = hd.dectext(My.Settings.pkey)
                        fintext = rk.rsadec(passenc, privtext)
                        ' On success the decrypted pass is itself JSON. It is loaded into
                        ' fintokenjson, and its Tokens array drives the per-recipient loop below.
                        fintokenjson.Load(fintext)
                    Else
                        Dim messering As String
                        messering = json.StringOf("Mess")
                        ridreport.errdisplay("AlroRia error:" + messering)
                        Return True


                    End If
                Catch ex As Exception
                    ridreport.errdisplay("AlroRia error 110:   Invalid KDM Request")
                    ridreport.SendErrorReport("Unisend", "Multiple", "Error in receiving Valid KDM reply in single SSL message", ex.Message)
                    Return True
                End Try
                Dim file As Outlook.Attachment = Nothing
                Dim getfiles As Outlook.Attachments = Nothing
                Dim attachmentlist2 As New Microsoft.VisualBasic.Collection
                Dim relist2 As New Microsoft.VisualBasic.Collection
                Dim hashlist2 As New Microsoft.VisualBasic.Collection
                Dim cryp1 As HashHelper = New HashHelper
                Dim directorypath1 As String
                Dim tempdir As String = ""
                ' sharedname names one shared extraction folder that every zip recipient's archive is
                ' built from. It must survive the whole token loop and is removed only after it.
                Dim sharedname As String = rand.newrand
                ' Unlike the single route, attachments stay on the item here. They are removed
                ' only when the last recipient's copy is built, so web tokens handled earlier can
                ' still read them from the item.
                Try
                    tempdir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\RIDSMStemp\"
                    directorypath1 = tempdir + sharedname + "\"
                    System.IO.Directory.CreateDirectory(directorypath1)
                    item.save()
                    If item.Attachments.Count > 0 Then
                        getfiles = item.Attachments
                        For Each file In getfiles
                            Dim tempfilename As String
                            tempfilename = file.FileName
                            Dim propval As Object
                            propval = file.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001F")
                            If propval IsNot "" Then

                                Dim valst As String = CStr(propval)
                                tempfilename = "embd_" + valst.Replace(".", "#") + "_" + tempfilename
                                file.SaveAsFile(directorypath1 + tempfilename)
                            Else
                                attachmentlist2.Add(tempfilename)
                                Dim convf As String = rand.newrand + ".pdf"
                                relist2.Add(convf)
                                file.SaveAsFile(directorypath1 + convf)
                                Dim hash As String = cryp1.chash(directorypath1 + convf)
                                hashlist2.Add(hash)

                            End If
                        Next


                    End If
                    Dim xmlobj As xmlwrite = New xmlwrite
                    xmlobj.unixml(subject, item, directorypath1, attachmentlist2, relist2, hashlist2)

                Catch ex As Exception
                    ridreport.errdisplay("AlroRia Error 111:   Couldn't read email data, be sure that outlook work in administrator mode")
                    ridreport.SendErrorReport("Unisend", "Multiple", "directory, xml and save attachments single SSL message", ex.Message)
                    System.IO.Directory.Delete(directorypath1, True)
                    status = True
                    Return status
                End Try
                ' Each token gives the recipient address, an emailID used as folder, file and key
                ' id, a password, a Type and a swguid. Tokens are handled in array order, and
                ' index numfound - 1 is the last one, whose copy reuses the original item; all
                ' earlier tokens go out as new mails. With no tokens the loop is skipped, the
                ' shared folder is removed and False is returned.
                Dim tokens As Chilkat.JsonArray = fintokenjson.ArrayOf("Tokens")
                Dim numfound As Integer = tokens.Size
                Dim email As String = ""
                Dim emailid As String = ""
                Dim valpass As String = ""
                Dim sendMethod As String = ""
                Dim sendwebguid As String = ""
                For i As Integer = 0 To numfound - 1

                    Dim token As Chilkat.JsonObject = tokens.ObjectAt(i)
                    email = token.StringOf("email")
                    emailid = token.StringOf("emailID")
                    valpass = token.StringOf("password")
                    sendMethod = token.StringOf("Type")
                    sendwebguid = token.StringOf("swguid")
                    ' A failed web recipient other than the last is only reported and the loop
                    ' goes on. A failure of the last, or on the zip route below, returns True at
                    ' once, after earlier recipients have already been sent their copies.
                    If sendMethod = "web" Then
                        ' lastweb tells sendmultiweb whether to send a new mail of its own (False)
                        ' or to rewrite item for this recipient (True).
                        Dim lastweb As Boolean = False
                        If i = numfound - 1 Then
                            lastweb = True
                        End If
                        Dim systate As Boolean = sendmultiweb(item, application, email, valpass, emailid, sendwebguid, lastweb)
                        If systate = True Then
                            ridreport.errdisplay("AlroRia Error 112:   Couldn't send encrypted email to:  " + email)
                            If lastweb = True Then
                                System.IO.Directory.Delete(directorypath1, True)
                                status = True
                                Return status
                            End If
                        End If
                    Else
                        Try
                            Dim zipo As Chilkat.Zip
                            zipo = New Chilkat.Zip
                            Dim authobj As offline
                            authobj = New offline
                            zipo.OemCodePage = 65001



                            ' Each zip recipient gets an archive named by its emailID. All
                            ' archives are built from the same shared folder, so their contents
                            ' match while the passwords, from zippass of each token's password,
                            ' differ.
                            tokenpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RIDSMStemp\" & emailid & ".zip"

                            zipo.NewZip(tokenpath)

                            zipo.Encryption = 4
                            zipo.EncryptKeyLength = 256
                            Dim pass As String = rand.zippass(valpass)
                            zipo.SetPassword(pass)
                            zipo.AppendFromDir = directorypath1
                            Dim success = zipo.AppendFiles("*", True)
                            If (success <> True) Then
                                ridreport.errdisplay("AlroRia error 114: adding files to zip failed, be sure that outlook work in administrator mode ")
                                System.IO.Directory.Delete(directorypath1, True)
                                status = True
                                Return status
                            End If
                            success = zipo.WriteZipAndClose()
                            If (success <> True) Then
                                ridreport.errdisplay("AlroRia error 115:  insufficient outlook rights , be sure that outlook work in administrator mode")
                                System.IO.Directory.Delete(directorypath1, True)
                                status = True
                                Return status
                            End If
                            ' The key is recorded under emailID with type "SSL" before the mail
                            ' for this token is built.
                            authobj.addkey(emailid, "SSL", emailid, tokenpath)
                            Dim filehash As String
                            Dim filepass As String
                            ' The last token reuses item. Its attachments are replaced by this
                            ' archive and To is overwritten with this one address, so earlier
                            ' recipients no longer appear on it. The recipients read at the start
                            ' are then resolved.
                            If i = numfound - 1 Then
                                For j As Integer = 1 To item.Attachments.Count

                                    item.Attachments.Remove(1)
                                Next
                                item.Attachments.Add(tokenpath)
                                item.To = email

                                Dim recipient As Outlook.Recipient
                                For Each recipient In allr
                                    recipient.Resolve()
                                Next
                                filehash = cryp1.chash(tokenpath)
                                filepass = rand.hashpass(filehash)
                                item.subject = "SSL:" + filepass
                                Dim htmlmes As HtmlBodyBuilder = New HtmlBodyBuilder
                                item.HTMLBody = htmlmes.BuildHtmlBody(emailid)
                            Else
                                ' Earlier tokens each get a new mail created through application.
                                ' It is marked high importance and sent immediately with its own
                                ' archive, subject and body.
                                Dim htmlmes As HtmlBodyBuilder = New HtmlBodyBuilder
                                Dim Second As Outlook.MailItem = TryCast(application.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)

                                Second.To = email
                                Second.HTMLBody = htmlmes.BuildHtmlBody(emailid)
                                Second.Importance = Outlook.OlImportance.olImportanceHigh
                                filehash = cryp1.chash(tokenpath)
                                filepass = rand.hashpass(filehash)
                                Second.Attachments.Add(tokenpath)
                                Second.Subject = "SSL:" + filepass
                                Second.Send()


                            End If

                        Catch ex As Exception
                            ridreport.errdisplay("AlroRia error 116:  insufficient outlook rights , be sure that outlook work in administrator mode")
                            ridreport.SendErrorReport("Unisend", "Multiple", "final stage sending single SSL message", ex.Message)
                            ' A failure deletes all of RIDSMStemp, including the shared folder,
                            ' and returns True. Mails already sent for earlier tokens stay sent.
                            If System.IO.Directory.Exists(tempdir) = True Then
                                System.IO.Directory.Delete(tempdir, True)
                            End If

                            status = True
                            Return status
                        End Try

                    End If
                Next

                ' This point is reached once every token has been handled, and also when a
                ' non-last web token failed and was only reported. The shared folder is removed
                ' and False is returned.
                System.IO.Directory.Delete(directorypath1, True)
                status = False
            Case Else

                status = True
        End Select
        Return status
    End Function
    ''' <summary>
    ''' Builds the web form of a single-recipient message: the HTML body is encrypted into a
    ''' standalone .htm page, and any attachments go into a separate zip. receivedemailid names the
    ''' folder and files and is given to BuildDecryptPage and BuildWebHtmlBody. Returns True on
    ''' failure and False once item has been rewritten.
    ''' </summary>
    Function senduniweb(item As Object, application As Object, emailtoaddr As String, receivedpass As String, receivedemailid As String, sendwebguid As String) As Boolean
        Dim status As Boolean
        Dim subject As String = ""
        Dim email As String = ""
        Dim wpass As String = ""
        Dim htmlsig As String = ""
        Dim candidate As String = ""
        Dim attach As Boolean = False
        Dim directorypath As String = ""
        Dim tempdir As String = ""

        Dim rand As randgen = New randgen
        Dim newhtml As WebHtmlBuilder = New WebHtmlBuilder
        Dim myFileAccess As New Chilkat.FileAccess

        Dim cursub As String = CStr(item.subject)
        subject = cursub.Substring(cursub.LastIndexOf(":") + 1)
        email = emailtoaddr
        candidate = receivedemailid
        Dim reskeys As rsakeys = New rsakeys
        ' receivedpass must contain a ";". The part before it is the AES password and the part
        ' after it is passed to Aes256enc as htmlsig, so "a;b" gives wpass "a" and htmlsig "b".
        ' Without a ";", passar(1) throws, and this happens outside any Try here.
        Dim passar() As String = receivedpass.Split(";"c)
        wpass = passar(0)
        htmlsig = passar(1)
        Dim htmlfin As String
        ' The same randst is given to cleanhtmlwithattach and used as the zip password below.
        Dim randst As String = rand.newrand
        Dim att As Outlook.Attachment = Nothing
        Dim getfilesembeded As Outlook.Attachments = Nothing
        Try

            tempdir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\RIDSMStemp\"
            directorypath = tempdir + candidate + "\"
            System.IO.Directory.CreateDirectory(directorypath)
            item.save()

            If item.Attachments.Count > 0 Then
                attach = True
                ' Attachments are saved in an attachments subfolder of the per-call folder. The
                ' zip below is built recursively from that whole folder.
                System.IO.Directory.CreateDirectory(directorypath + "/attachments/")

                getfilesembeded = item.Attachments
                ' cleanhtmlwithattach reads the attachments while they are still on the item; they
                ' are removed only after being saved to disk.
                htmlfin = newhtml.cleanhtmlwithattach(CStr(item.HTMLBody), subject, getfilesembeded, randst, sendwebguid)
                For Each att In getfilesembeded
                    att.SaveAsFile(directorypath + "/attachments/" + att.FileName)
                Next
                For i As Integer = 1 To item.Attachments.Count

                    item.Attachments.Remove(1)
                Next
            Else
                ' With no attachments, no zip is made and attach stays False.
                htmlfin = newhtml.cleanhtml(CStr(item.HTMLBody), subject, sendwebguid)
            End If

        Catch ex As Exception
            ridreport.errdisplay("AlroRia error 117:   Couldn't read email data, be sure that outlook work in administrator mode")

            ridreport.SendErrorReport("unisend", "senduniweb", "directory, XML and save attachments web message", ex.Message)
            System.IO.Directory.Delete(directorypath, True)

            status = True
            Return status
        End Try
        Dim zippath As String = ""
        Try
            Dim zipo As Chilkat.Zip


            If attach = True Then
                zipo = New Chilkat.Zip
                Dim authobj As offline
                authobj = New offline
                zipo.OemCodePage = 65001
                ' The .htm page and the archive are both written in RIDSMStemp, outside
                ' directorypath, so neither ends up in the archive.
                zippath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RIDSMStemp\" & candidate & ".zip"
                zipo.NewZip(zippath)

                zipo.Encryption = 4
                zipo.EncryptKeyLength = 256
                zipo.SetPassword(randst)
                zipo.AppendFromDir = directorypath
                Dim success = zipo.AppendFiles("*", True)
                If (success <> True) Then
                    ridreport.errdisplay("AlroRia error 119: adding files to zip failed, be sure that outlook work in administrator mode ")
                    System.IO.Directory.Delete(directorypath, True)
                    status = True
                    Return status
                End If
                success = zipo.WriteZipAndClose()
                If (success <> True) Then
                    ridreport.errdisplay("AlroRia error 120:  insufficient outlook rights , be sure that outlook work in administrator mode")
                    System.IO.Directory.Delete(directorypath, True)
                    status = True
                    Return status
                End If
            End If

            Dim AESobj As AESenc = New AESenc
            Dim AESres As String
            Dim docp As String = ""
            Dim webpage As String
            Dim cryp As HashHelper = New HashHelper
            ' The cleaned HTML is encrypted with wpass and htmlsig, and the result is wrapped by
            ' BuildDecryptPage together with the address and the id.
            AESres = AESobj.Aes256enc(htmlfin, wpass, htmlsig)
            webpage = newhtml.BuildDecryptPage(email, candidate, AESres, candidate)

            Dim htmfile As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RIDSMStemp\" & candidate & ".htm"
            myFileAccess.WriteEntireTextFile(htmfile, webpage, "utf-8", False)

            ' The .htm page is always attached, and the zip only when there were attachments. docp
            ' becomes the zip's hash when a zip exists and otherwise keeps its initial value.
            item.Attachments.Add(htmfile)
            If attach = True Then
                item.Attachments.Add(zippath)
                docp = cryp.chash(zippath)
            End If
            Dim filepass As String = rand.hashpass(docp)
            ' Deleting tempdir removes all of RIDSMStemp, including the folder, the page and the
            ' zip, after both have been attached.
            System.IO.Directory.Delete(tempdir, True)
            ' "SW:" marks the web form, just as "SSL:" marks the zip form in unisendemail.
            item.subject = "SW:" + filepass
            Dim htmlmes As HtmlBodyBuilder = New HtmlBodyBuilder
            item.HTMLBody = htmlmes.BuildWebHtmlBody(candidate)
            status = False
        Catch ex As Exception
            ridreport.errdisplay("AlroRia error 121:  insufficient outlook rights , be sure that outlook work in administrator mode")
            ridreport.SendErrorReport("unisend", "senduniweb", "final stage sending web message", ex.Message)
            If System.IO.Directory.Exists(tempdir) = True Then
                System.IO.Directory.Delete(tempdir, True)
            End If
            status = True
            Return status
        End Try
        Return status
    End Function

    ''' <summary>
    ''' Does the same page-and-zip build as senduniweb, for one web token of a multi-recipient send.
    ''' With lastweb False it sends a new mail of its own; with lastweb True it rewrites item for
    ''' this recipient. Only its own folder is deleted, so the caller's shared folder in RIDSMStemp
    ''' is kept for later tokens.
    ''' </summary>
    Function sendmultiweb(item As Object, application As Object, emailtoaddr As String, receivedpass As String, receivedemailid As String, sendwebguid As String, lastweb As Boolean) As Boolean
        Dim status As Boolean
        Dim subject As String = ""
        Dim email As String = ""
        Dim wpass As String = ""
        Dim htmlsig As String = ""
        Dim candidate As String = ""
        Dim attach As Boolean = False
        Dim directorypath As String = ""
        Dim tempdir As String = ""

        Dim rand As randgen = New randgen
        Dim newhtml As WebHtmlBuilder = New WebHtmlBuilder
        Dim myFileAccess As New Chilkat.FileAccess

        Dim cursub As String = CStr(item.subject)
        subject = cursub.Substring(cursub.LastIndexOf(":") + 1)
        email = emailtoaddr
        candidate = receivedemailid
        Dim reskeys As rsakeys = New rsakeys
        ' The same ";" rule as in senduniweb applies: without it, passar(1) throws before any Try.
        Dim passar() As String = receivedpass.Split(";"c)
        wpass = passar(0)
        htmlsig = passar(1)
        Dim htmlfin As String
        Dim randst As String = rand.newrand
        Dim att As Outlook.Attachment = Nothing
        Dim getfilesembeded As Outlook.Attachments = Nothing

        Try
            tempdir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\RIDSMStemp\"
            directorypath = tempdir + candidate + "\"
            System.IO.Directory.CreateDirectory(directorypath)
            item.save()
            ' Attachments are read from item on every call and left on it, so each later token
            ' still finds them there.
            If item.Attachments.Count > 0 Then
                attach = True
                System.IO.Directory.CreateDirectory(directorypath + "/attachments/")
                getfilesembeded = item.Attachments
                htmlfin = newhtml.cleanhtmlwithattach(CStr(item.HTMLBody), subject, getfilesembeded, randst, sendwebguid)
                For Each att In getfilesembeded
                    att.SaveAsFile(directorypath + "/attachments/" + att.FileName)
                Next
                For i As Integer = 1 To item.Attachments.Count
                Next
            Else
                htmlfin = newhtml.cleanhtml(CStr(item.HTMLBody), subject, sendwebguid)
            End If
        Catch ex As Exception
            ridreport.errdisplay("AlroRia error 122:   Couldn't read email data, be sure that outlook work in administrator mode")

            ridreport.SendErrorReport("unisend", "sendmultiweb", "directory, XML and save attachments web message", ex.Message)
            System.IO.Directory.Delete(directorypath, True)
            status = True
            Return status
        End Try
        Dim zippath As String = ""
        Try
            Dim zipo As Chilkat.Zip


            If attach = True Then
                zipo = New Chilkat.Zip
                Dim authobj As offline
                authobj = New offline
                zipo.OemCodePage = 65001
                ' Each token's zip and page are named by its own candidate id, so files from
                ' earlier tokens in RIDSMStemp are not overwritten.
                zippath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RIDSMStemp\" & candidate & ".zip"
                zipo.NewZip(zippath)

                zipo.Encryption = 4
                zipo.EncryptKeyLength = 256
                zipo.SetPassword(randst)
                zipo.AppendFromDir = directorypath
                Dim success = zipo.AppendFiles("*", True)
                If (success <> True) Then
                    ridreport.errdisplay("AlroRia error 124: adding files to zip failed, be sure that outlook work in administrator mode ")
                    System.IO.Directory.Delete(directorypath, True)
                    status = True
                    Return status
                End If
                success = zipo.WriteZipAndClose()
                If (success <> True) Then
                    ridreport.errdisplay("AlroRia error 125:  insufficient outlook rights , be sure that outlook work in administrator mode")
                    System.IO.Directory.Delete(directorypath, True)
                    status = True
                    Return status
                End If
            End If

            Dim AESobj As AESenc = New AESenc
            Dim AESres As String
            Dim docp As String = ""
            Dim webpage As String
            Dim cryp As HashHelper = New HashHelper
            AESres = AESobj.Aes256enc(htmlfin, wpass, htmlsig)
            webpage = newhtml.BuildDecryptPage(email, candidate, AESres, candidate)

            Dim htmfile As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RIDSMStemp\" & candidate & ".htm"
            myFileAccess.WriteEntireTextFile(htmfile, webpage, "utf-8", False)
            ' For a token that is not the last, a separate mail carrying the page and any zip is
            ' built and sent now, and item is left unchanged for later tokens.
            If lastweb = False Then
                Dim secondhtml As HtmlBodyBuilder = New HtmlBodyBuilder
                Dim Second As Outlook.MailItem = TryCast(application.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
                Second.To = email
                Second.HTMLBody = secondhtml.BuildWebHtmlBody(candidate)
                Second.Attachments.Add(htmfile)
                If attach = True Then
                    Second.Attachments.Add(zippath)
                    docp = cryp.chash(zippath)
                End If
                Dim secondpass As String = rand.hashpass(docp)
                Second.Subject = "SW:" + secondpass
                Second.Send()
                Second = Nothing
                ' Only this token's folder is removed. tempdir also holds the caller's shared
                ' folder, which later zip tokens still pack.
                System.IO.Directory.Delete(directorypath, True)
                status = False
                Return status
            End If
            ' For the last token, all attachments are cleared with the same 1-based removal as
            ' elsewhere. The page and zip are then added, and To is replaced by this single
            ' address.
            For i As Integer = 1 To item.Attachments.Count

                item.Attachments.Remove(1)
            Next
            item.Attachments.Add(htmfile)
            If attach = True Then
                item.Attachments.Add(zippath)
                docp = cryp.chash(zippath)
            End If
            item.To = email
            ' Recipients are read again after the To change, and each one is resolved.
            Dim recipients As Outlook.Recipients = item.Recipients

            Dim recipient As Object
            For Each recipient In recipients
                recipient.Resolve()
            Next
            Dim filepass As String = rand.hashpass(docp)
            item.subject = "SW:" + filepass
            Dim htmlmes As HtmlBodyBuilder = New HtmlBodyBuilder
            item.HTMLBody = htmlmes.BuildWebHtmlBody(candidate)
            System.IO.Directory.Delete(directorypath, True)
            status = False
        Catch ex As Exception
            ridreport.errdisplay("AlroRia error 126:  insufficient outlook rights , be sure that outlook work in administrator mode")
            ridreport.SendErrorReport("unisend", "sendmultiweb", "final stage sending web message", ex.Message)
            ' Only this recipient's folder is removed; the caller's shared folder stays.
            If System.IO.Directory.Exists(directorypath) = True Then
                System.IO.Directory.Delete(directorypath, True)
            End If
            status = True
            Return status
        End Try
        Return status
    End Function
End Class
