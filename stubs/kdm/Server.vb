' Stand-in for the maker's KDM key server (not reachable here) and the services around it: the SMS
' gateway and web-password mail (both write to outbox.txt), the recipient's phone (RealAXS), the
' partner civil-ID lookup and the AI chat service. State is plain JSON files in the data folder.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OtpNet

Public Class Server
    Private ReadOnly dir As String
    Private ReadOnly gate As New Object
    Private listener As HttpListener

    Private Class Refused
        Inherits Exception
        Public Code As Integer
        Public Sub New(code As Integer, why As String)
            MyBase.New(why)
            Me.Code = code
        End Sub
    End Class

    Public Sub New(dataDir As String)
        dir = dataDir
        Directory.CreateDirectory(Path.Combine(dir, "reports"))
        If Not File.Exists(Path.Combine(dir, "policies.json")) Then
            Save("policies", JObject.Parse("{""1"":{""Pver"":1,""policy"":{""name"":""Default company policy""," &
                 """splitter"":""Enable"",""part"":5120,""keep"":true,""maxrecipients"":10}}}"))
        End If
    End Sub

    Public Sub Start(port As Integer)
        listener = New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim ctx As HttpListenerContext
                                    Try
                                        ctx = listener.GetContext()
                                    Catch
                                        Exit Do
                                    End Try
                                    ThreadPool.QueueUserWorkItem(Sub(o) Handle(ctx))
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Public Function Outbox() As String
        Dim f = Path.Combine(dir, "outbox.txt")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    ' The recipient's delivery mode; tfa keeps a TOTP secret (returned), RealAXS a phone key pair.
    Public Function SetMode(email As String, mode As String) As String
        SyncLock gate
            Dim modes = Load("modes"), md = If(CType(modes(email.ToLowerInvariant()), JObject), New JObject)
            md("mode") = mode
            If mode = "tfa" AndAlso md("totp") Is Nothing Then md("totp") = Base32Encoding.ToString(KeyGeneration.GenerateRandomKey(20))
            If mode = "RealAXS" AndAlso md("phonekey") Is Nothing Then
                Using rsa As New RSACryptoServiceProvider(2048)
                    md("phonekey") = rsa.ToXmlString(True)
                    md("phonepub") = rsa.ToXmlString(False)
                End Using
            End If
            modes(email.ToLowerInvariant()) = md
            Save("modes", modes)
            Return If(mode = "tfa", CStr(md("totp")), "")
        End SyncLock
    End Function

    ' The recipient's phone: reads the QR, decrypts {"UID","Key"}, signs Key and sends it back on Ably.
    Public Function Phone(pngPath As String, email As String) As Boolean
        Try
            Dim md As JToken
            SyncLock gate
                md = Load("modes")(email.ToLowerInvariant())
            End SyncLock
            Dim res As ZXing.Result
            Using bmp As New Bitmap(pngPath)
                Dim reader As New ZXing.BarcodeReader
                reader.Options.TryHarder = True
                reader.Options.PossibleFormats = {ZXing.BarcodeFormat.QR_CODE}
                res = reader.Decode(bmp)
            End Using
            If res Is Nothing OrElse md Is Nothing OrElse md("phonekey") Is Nothing Then Return False
            Dim key = CStr(md("phonekey")), j = ParseJson(RsaDec(res.Text, key))
            Publish("Rid00" & CStr(j("UID")), "realaxs", RsaSign(CStr(j("Key")), key))
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Dim code = 200, reply As JObject
        Try
            Dim body = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
            SyncLock gate
                reply = Route(ctx.Request.Url.AbsolutePath.ToLowerInvariant().TrimEnd("/"c), ctx.Request.QueryString,
                              body, If(ctx.Request.Headers("Authorization"), ""))
            End SyncLock
        Catch ex As Refused
            code = ex.Code
            reply = Fail(ex.Message)
        Catch ex As Exception
            code = 500
            reply = Fail(ex.Message)
        End Try
        Dim b = Encoding.UTF8.GetBytes(reply.ToString(Formatting.None))
        ctx.Response.StatusCode = code
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = b.Length
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub

    Private Function Route(p As String, q As Specialized.NameValueCollection, body As String, auth As String) As JObject
        If p.EndsWith("/lookup") Then
            Publish(q("Chid"), "approval", "approved:" & q("Cid"))
            Return New JObject From {{"status", "True"}}
        End If
        Dim req = ParseJson(body)
        ' A real chat-completions service generates text. This reply only echoes the last
        ' message's content with its word count, and ignores earlier messages and any model
        ' settings.
        If p.EndsWith("/chat/completions") Then
            Dim text = CStr(req("messages").Last()("content"))
            Dim n = text.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Length
            Dim msg As New JObject From {{"role", "assistant"}, {"content", "Stand-in AI reply (" & n & " words received): " & text}}
            Return New JObject From {{"choices", New JArray(New JObject From {{"message", msg}})}}
        End If
        Dim users = Load("users")
        If p.EndsWith("/activation/activateoutlook") Then Return Activate(req, users)
        If p.EndsWith("/auth/verifyjwt") Then
            For Each u As JObject In users.PropertyValues()
                If CStr(req("Token")) = CStr(u("token")) AndAlso CStr(req("RefreshToken")) = CStr(u("refresh")) Then
                    u("token") = RandText(32, "0123456789ABCDEF")
                    u("refresh") = RandText(32, "0123456789ABCDEF")
                    Save("users", users)
                    Return New JObject From {{"status", "True"}, {"token", u("token")}, {"refresh", u("refresh")}}
                End If
            Next
            Throw New Refused(401, "unknown token")
        End If

        ' Everything below needs the bearer token of a registered user, its uid and its rechmac.
        Dim user As JObject = Nothing, tok = If(auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase), auth.Substring(7).Trim(), "")
        For Each u As JObject In users.PropertyValues()
            If tok <> "" AndAlso CStr(u("token")) = tok Then user = u
        Next
        If user Is Nothing Then Throw New Refused(401, "invalid token")
        Dim e = CType(req("encreq"), JObject), email = CStr(user("email")), pub = CStr(user("pupkey"))
        If CStr(If(e("uid"), e("Uid"))) <> CStr(user("uid")) Then Throw New Refused(401, "uid is not the token's user")
        Dim ok = MacOk(req, CStr(user("pass")))
        If p.EndsWith("/report/errorrep") Then
            Dim r As New JObject From {{"encreq", e}, {"rechmacValid", ok}}
            File.WriteAllText(Path.Combine(dir, "reports", DateTime.UtcNow.Ticks & "-" & Guid.NewGuid().ToString("N") & ".json"), r.ToString())
            Return If(ok, Reply("report kept"), Fail("invalid rechmac"))
        End If
        If Not ok Then Return Fail("invalid rechmac")

        Dim msgs = Load("messages")
        If p.EndsWith("/encrypt/unienc") Then
            Dim t = NewMessage(msgs, users, user, CStr(e("EID")), CStr(e("remail")))
            Dim r = Reply(If(CStr(t("Type")) = "web", "web", "ssl key"))
            r("pass") = RsaEnc(CStr(t("password")), pub)
            r("extra") = t("swguid")
            Return r
        End If
        If p.EndsWith("/encrypt/multienc") Then
            Dim arr As New JArray
            For Each tk In e("Tokens")
                arr.Add(NewMessage(msgs, users, user, CStr(tk("emailID")), CStr(tk("email"))))
            Next
            Dim r = Reply("multi")
            r("pass") = RsaEnc(New JObject From {{"Tokens", arr}}.ToString(Formatting.None), pub)
            Return r
        End If
        If p.EndsWith("/decrypt/unicdec") OrElse p.EndsWith("/report/donereport") Then
            Dim eid = CStr(e("EID")), m = msgs(eid)
            If m Is Nothing Then Return Fail("unknown message")
            If Not String.Equals(CStr(m("recipient")), email, StringComparison.OrdinalIgnoreCase) Then Return Fail("not the recipient of this message")
            If p.EndsWith("/report/donereport") Then
                m("read") = True
                Save("messages", msgs)
                Return Reply("done")
            End If
            Dim md = Load("modes")(email.ToLowerInvariant())
            Dim mode = If(md Is Nothing, "ssl", CStr(md("mode"))), r = Reply(mode & " key")
            r("pass") = RsaEnc(CStr(m("password")), pub)
            r("extra") = ""
            Select Case mode
                Case "sms"
                    Dim c = RandText(6, "0123456789")
                    AddOutbox("sms", email, eid, c)
                    r("pass") = AesEnc(CStr(r("pass")), c)
                Case "tfa" : r("extra") = RsaEnc(CStr(md("totp")), pub)
                Case "RealAXS" : r("extra") = md("phonepub")
            End Select
            Return r
        End If
        If p.EndsWith("/corp/corppol") Then
            Dim pol = Load("policies")(CStr(e("PID")))
            If pol Is Nothing Then Return Fail("unknown policy")
            Dim r = Reply(If(CStr(pol("Pver")) = CStr(e("Pver")), "current", "updated"))
            r("PID") = e("PID")
            r("Pver") = pol("Pver")
            r("policy") = pol("policy")
            Return r
        End If
        Throw New Refused(404, "no such route")
    End Function

    Private Function Activate(req As JObject, users As JObject) As JObject
        Dim e = CType(req("encreq"), JObject), pw = CStr(e("recpass")), k = CStr(e("recemail")).ToLowerInvariant()
        If Not MacOk(req, pw) Then Return Fail("invalid rechmac")
        Dim u = CType(users(k), JObject)
        If u Is Nothing Then
            u = New JObject From {{"uid", users.Count + 1}, {"email", e("recemail")}, {"pass", pw}}
            users(k) = u
        ElseIf CStr(u("pass")) <> pw Then
            Return Fail("wrong password")
        End If
        For Each f In {"recpupkey", "rectype", "recname", "recguid", "recdevice"}
            u(f.Substring(3)) = e(f)
        Next
        u("token") = RandText(32, "0123456789ABCDEF")
        u("refresh") = RandText(32, "0123456789ABCDEF")
        Save("users", users)
        Dim r = Reply("activated")
        r("uid") = u("uid")
        r("token") = u("token")
        r("refresh") = u("refresh")
        Return r
    End Function

    ' One recipient: a registered one gets an archive password (ssl), any other a web password W sent by mail.
    Private Function NewMessage(msgs As JObject, users As JObject, sender As JObject, eid As String, remail As String) As JObject
        Dim m As New JObject From {{"sender", sender("uid")}, {"recipient", remail}, {"read", False}}
        Dim t As New JObject From {{"email", remail}, {"emailID", eid}}
        If users(remail.ToLowerInvariant()) IsNot Nothing Then
            m("route") = "ssl"
            m("password") = RandText(20, "abcdefghijklmnopqrstuvwxyz0123456789")
            t("password") = m("password")
            t("Type") = "ssl"
            t("swguid") = ""
        Else
            Dim w = RandText(12, "abcdefghijkmnpqrstuvwxyz23456789"), g = Guid.NewGuid().ToString()
            m("route") = "web"
            m("password") = w
            m("webguid") = g
            AddOutbox("web", remail, eid, w)
            t("password") = ToHex(Sha(w)) & ";" & ToHex(Sha(eid)).Substring(0, 32)
            t("Type") = "web"
            t("swguid") = g
        End If
        msgs(eid) = m
        Save("messages", msgs)
        Return t
    End Function

    Private Function Load(name As String) As JObject
        Dim f = Path.Combine(dir, name & ".json")
        Return If(File.Exists(f), ParseJson(File.ReadAllText(f)), New JObject)
    End Function

    Private Sub Save(name As String, o As JObject)
        Dim f = Path.Combine(dir, name & ".json")
        File.WriteAllText(f & ".tmp", o.ToString())
        If File.Exists(f) Then File.Replace(f & ".tmp", f, Nothing) Else File.Move(f & ".tmp", f)
    End Sub

    Private Sub AddOutbox(kind As String, email As String, eid As String, secret As String)
        File.AppendAllText(Path.Combine(dir, "outbox.txt"), String.Join(vbTab, kind, email, eid, secret) & vbLf)
    End Sub

    ''' <summary>
    ''' This does not publish to Ably: each message becomes a file in a temp folder, one folder per
    ''' channel. It is written as .tmp and then moved, so a reader that looks for .msg files never
    ''' sees a half-written one.
    ''' </summary>
    Private Shared Sub Publish(channel As String, name As String, data As String)
        Dim d = Path.Combine(Path.GetTempPath(), "ably-standin", channel)
        Directory.CreateDirectory(d)
        Dim f = Path.Combine(d, DateTime.UtcNow.Ticks & "-" & Guid.NewGuid().ToString())
        File.WriteAllText(f & ".tmp", name & vbLf & data)
        File.Move(f & ".tmp", f & ".msg")
    End Sub

    Private Shared Function Reply(mess As String) As JObject
        Return New JObject From {{"status", "True"}, {"mess", mess}}
    End Function

    Private Shared Function Fail(why As String) As JObject
        Return New JObject From {{"status", "False"}, {"mess", why}, {"Mess", why}}
    End Function

    Private Shared Function ParseJson(text As String) As JObject
        Using r As New JsonTextReader(New StringReader(text)) With {.DateParseHandling = DateParseHandling.None}
            Return JObject.Load(r)
        End Using
    End Function

    Private Shared Function MacOk(req As JObject, pw As String) As Boolean
        If pw Is Nothing OrElse req("encreq") Is Nothing Then Return False
        Using h As New HMACSHA256(Encoding.UTF8.GetBytes(pw))
            Dim mac = h.ComputeHash(Encoding.UTF8.GetBytes(req("encreq").ToString(Formatting.None)))
            Return String.Equals(ToHex(mac), CStr(req("rechmac")), StringComparison.OrdinalIgnoreCase)
        End Using
    End Function

    Private Shared Function RandText(n As Integer, chars As String) As String
        Dim b(n - 1) As Byte, sb As New StringBuilder
        Using rng As New RNGCryptoServiceProvider
            rng.GetBytes(b)
        End Using
        For Each x In b
            sb.Append(chars(x Mod chars.Length))
        Next
        Return sb.ToString()
    End Function

    Private Shared Function Sha(text As String) As Byte()
        Using s = SHA256.Create()
            Return s.ComputeHash(Encoding.UTF8.GetBytes(text))
        End Using
    End Function

    Private Shared Function ToHex(b As Byte()) As String
        Return BitConverter.ToString(b).Replace("-", "")
    End Function

    Private Shared Function FromHex(h As String) As Byte()
        Return Enumerable.Range(0, h.Length \ 2).Select(Function(i) Convert.ToByte(h.Substring(i * 2, 2), 16)).ToArray()
    End Function

    ' RSA PKCS#1 v1.5 on UTF-8 text in blocks of (modulus bytes - 11), hex out.
    Private Shared Function RsaEnc(text As String, keyXml As String) As String
        Using rsa As New RSACryptoServiceProvider
            rsa.FromXmlString(keyXml)
            Dim data = Encoding.UTF8.GetBytes(text), n = rsa.KeySize \ 8 - 11, sb As New StringBuilder
            For i = 0 To data.Length - 1 Step n
                sb.Append(ToHex(rsa.Encrypt(data.Skip(i).Take(n).ToArray(), False)))
            Next
            Return sb.ToString()
        End Using
    End Function

    Private Shared Function RsaDec(hex As String, keyXml As String) As String
        Using rsa As New RSACryptoServiceProvider, ms As New MemoryStream
            rsa.FromXmlString(keyXml)
            Dim data = FromHex(hex), n = rsa.KeySize \ 8
            For i = 0 To data.Length - 1 Step n
                Dim b = rsa.Decrypt(data.Skip(i).Take(n).ToArray(), False)
                ms.Write(b, 0, b.Length)
            Next
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

    Private Shared Function RsaSign(text As String, keyXml As String) As String
        Using rsa As New RSACryptoServiceProvider
            rsa.FromXmlString(keyXml)
            Return ToHex(rsa.SignData(Encoding.UTF8.GetBytes(text), "SHA256"))
        End Using
    End Function

    ' The SMS form: AES-256-CBC, key SHA-256(code), IV 00..0F, PKCS#7, hex (as rsakeys.passAESenc).
    Private Shared Function AesEnc(text As String, code As String) As String
        Using aes As New AesCryptoServiceProvider With {.Key = Sha(code), .IV = Enumerable.Range(0, 16).Select(Function(i) CByte(i)).ToArray(),
                                                        .Mode = CipherMode.CBC, .Padding = PaddingMode.PKCS7}
            Dim b = Encoding.UTF8.GetBytes(text)
            Return ToHex(aes.CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function
End Class
