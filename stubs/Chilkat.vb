' Stand-in for Chilkat (not served here): the members the add-in calls, done with .NET's own
' classes, DotNetZip (Ionic.Zip) and Newtonsoft.Json.
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports Ionic.Zip
Imports Newtonsoft.Json.Linq

Namespace Chilkat

    Friend Module Util
        ' "hex" (any case) or else base64; hex output is upper case.
        Function Enc(b As Byte(), mode As String) As String
            If LCase(mode) = "hex" Then Return BitConverter.ToString(b).Replace("-", "")
            Return Convert.ToBase64String(b)
        End Function

        Function Dec(s As String, mode As String) As Byte()
            If LCase(mode) <> "hex" Then Return Convert.FromBase64String(s)
            Dim b(s.Length \ 2 - 1) As Byte
            For i = 0 To b.Length - 1
                b(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
            Next
            Return b
        End Function

        ' The add-in writes Windows paths; on Mono turn the backslashes into slashes.
        Function P(s As String) As String
            Return If(Path.DirectorySeparatorChar = "/"c, s.Replace("\"c, "/"c), s)
        End Function
    End Module

    Public Class Crypt2
        Public Property CryptAlgorithm As String = "aes"
        Public Property CipherMode As String = "cbc"
        Public Property KeyLength As Integer = 256
        Public Property SecretKey As Byte()
        Public Property PaddingScheme As Integer
        Public Property EncodingMode As String = "base64"
        Public Property Charset As String = "utf-8"
        Public Property HashAlgorithm As String = "sha1"
        Public Property MacAlgorithm As String = "hmac"
        Public Property PbesPassword As String = ""
        Public Property PbesAlgorithm As String = "rc2"
        Public Property Rc2EffectiveKeyLength As Integer = 128
        Public Property IterationCount As Integer = 1000
        Private iv, salt, macKey As Byte()

        Public Sub SetEncodedKey(s As String, encoding As String)
            SecretKey = Dec(s, encoding)
        End Sub

        Public Sub SetEncodedIV(s As String, encoding As String)
            iv = Dec(s, encoding)
        End Sub

        Public Sub SetEncodedSalt(s As String, encoding As String)
            salt = Dec(s, encoding)
        End Sub

        Public Sub SetMacKeyString(key As String)
            macKey = Encoding.UTF8.GetBytes(key)
        End Sub

        Private Function Cs() As Encoding
            If LCase(Charset) = "unicode" Then Return Encoding.Unicode
            Return If(Charset = "", Encoding.UTF8, Encoding.GetEncoding(Charset))
        End Function

        ' The hash (or, given a key, the HMAC) named by HashAlgorithm, e.g. "sha256" or "SHA256".
        Friend Function Hasher(Optional key As Byte() = Nothing) As System.Security.Cryptography.HashAlgorithm
            If key Is Nothing Then Return System.Security.Cryptography.HashAlgorithm.Create(HashAlgorithm)
            Dim h = HMAC.Create("HMAC" & UCase(HashAlgorithm))
            h.Key = key
            Return h
        End Function

        Public Function HashStringENC(s As String) As String
            Return Enc(Hasher().ComputeHash(Cs().GetBytes(If(s, ""))), EncodingMode)
        End Function

        Public Function HashFileENC(path As String) As String
            Using f = File.OpenRead(P(path))
                Return Enc(Hasher().ComputeHash(f), EncodingMode)
            End Using
        End Function

        Public Function MacStringENC(s As String) As String
            Return Enc(Hasher(macKey).ComputeHash(Cs().GetBytes(If(s, ""))), EncodingMode)
        End Function

        ' KeyLength/8 bytes from SHA-256 of the password (cut, or padded with zeros).
        Public Function GenerateSecretKey(password As String) As Byte()
            Dim k = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(If(password, "")))
            Array.Resize(k, KeyLength \ 8)
            Return k
        End Function

        Public Function GenEncodedSecretKey(password As String, encoding As String) As String
            Return Enc(GenerateSecretKey(password), encoding)
        End Function

        Public Function EncryptStringENC(s As String) As String
            Return Enc(Run(Cs().GetBytes(If(s, "")), True), EncodingMode)
        End Function

        Public Function DecryptStringENC(s As String) As String
            Try
                Return Cs().GetString(Run(Dec(s, EncodingMode), False))
            Catch
                Return ""
            End Try
        End Function

        ' aes: CBC, PKCS#7, SecretKey, IV (zeros when unset). pbes2: key by PBKDF2 (SHA-1), then
        ' RC2 (or AES) CBC. none: the bytes as they are.
        Private Function Run(b As Byte(), encrypt As Boolean) As Byte()
            Dim alg As SymmetricAlgorithm, key As Byte()
            Select Case LCase(CryptAlgorithm)
                Case "none"
                    Return b
                Case "pbes2"
                    alg = If(LCase(PbesAlgorithm) = "rc2", CType(RC2.Create(), SymmetricAlgorithm), Aes.Create())
                    key = New Rfc2898DeriveBytes(PbesPassword, salt, IterationCount).GetBytes(KeyLength \ 8)
                ' Any CryptAlgorithm other than "none" and "pbes2", such as "blowfish" or "3des",
                ' runs as AES here, unlike Chilkat, which implements each named algorithm.
                Case Else
                    alg = Aes.Create()
                    key = If(SecretKey, New Byte() {})
                    Array.Resize(key, KeyLength \ 8)
            End Select
            ' CipherMode is ignored and CBC is always used, unlike Chilkat, where that property
            ' selects other modes such as ECB or CTR.
            alg.Mode = System.Security.Cryptography.CipherMode.CBC
            ' PaddingScheme is ignored and PKCS#7 is always used, unlike Chilkat, where nonzero
            ' values choose other paddings.
            alg.Padding = PaddingMode.PKCS7
            alg.Key = key
            If TypeOf alg Is RC2 Then CType(alg, RC2).EffectiveKeySize = Rc2EffectiveKeyLength
            Dim v = If(iv, New Byte() {})
            Array.Resize(v, alg.BlockSize \ 8)
            Using t = If(encrypt, alg.CreateEncryptor(key, v), alg.CreateDecryptor(key, v))
                Return t.TransformFinalBlock(b, 0, b.Length)
            End Using
        End Function
    End Class

    Public Class Zip
        Public Property OemCodePage As Integer = 437
        Public Property Encryption As Integer
        Public Property EncryptKeyLength As Integer = 128
        Public Property AppendFromDir As String = ""
        Private z As ZipFile, zipPath, pw As String
        ' What AppendFiles and AppendString asked for, added to an archive when it is written.
        Private ReadOnly adds As New List(Of Func(Of ZipFile, Ionic.Zip.ZipEntry))

        Public Function NewZip(path As String) As Boolean
            CloseZip()
            adds.Clear()
            zipPath = P(path)
            Return True
        End Function

        Private Function Opts() As ReadOptions
            Dim o As New ReadOptions
            If OemCodePage = 65001 Then o.Encoding = Encoding.UTF8
            Return o
        End Function

        Public Function OpenZip(path As String) As Boolean
            CloseZip()
            Try
                zipPath = P(path)
                z = ZipFile.Read(zipPath, Opts())
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Sub CloseZip()
            If z IsNot Nothing Then z.Dispose()
            z = Nothing
        End Sub

        Public Sub SetPassword(password As String)
            pw = password
        End Sub

        Public Function AppendFiles(pattern As String, recurse As Boolean) As Boolean
            Try
                Dim root = Path.GetFullPath(P(AppendFromDir)).TrimEnd("/"c, "\"c)
                For Each f In Directory.GetFiles(root, pattern, If(recurse, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                    Dim dir = Path.GetDirectoryName(f.Substring(root.Length + 1))
                    adds.Add(Function(t) t.AddFile(f, dir))
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function AppendString(name As String, text As String) As Boolean
            Dim b = Encoding.UTF8.GetBytes(text)
            adds.Add(Function(t) t.AddEntry(name, b))
            Return True
        End Function

        ' Adds the pending entries to t, under WinZip AES (Encryption 4) when a password is set.
        Private Sub AddTo(t As ZipFile)
            If OemCodePage = 65001 Then
                t.AlternateEncoding = Encoding.UTF8
                t.AlternateEncodingUsage = ZipOption.Always
            End If
            t.ParallelDeflateThreshold = -1
            For Each a In adds
                Dim e = a(t)
                ' Any nonzero Encryption turns on WinZip AES, and any key length but 128 gives
                ' AES-256, unlike Chilkat, where the Encryption value picks the method and 192 is
                ' also a valid length.
                If Encryption <> 0 AndAlso Not String.IsNullOrEmpty(pw) Then
                    e.Encryption = If(EncryptKeyLength = 128, EncryptionAlgorithm.WinZipAes128, EncryptionAlgorithm.WinZipAes256)
                    e.Password = pw
                End If
            Next
        End Sub

        Public Function WriteZipAndClose() As Boolean
            Try
                ' Only what was appended goes into a fresh archive; entries of an archive opened
                ' by OpenZip are left out and that archive stays open, unlike Chilkat, which
                ' writes the opened entries too and then closes.
                Using t As New ZipFile
                    AddTo(t)
                    t.Save(zipPath)
                End Using
                Return True
            Catch
                Return False
            Finally
                adds.Clear()
            End Try
        End Function

        ' Adds the pending entries to the archive on disk; the entries already there are copied as they are.
        Public Function QuickAppend(path As String) As Boolean
            Try
                Using t = ZipFile.Read(P(path), Opts())
                    AddTo(t)
                    t.Save()
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        ' False when the password fails on the first encrypted entry.
        Public Function VerifyPassword() As Boolean
            Try
                Dim e = z.Entries.FirstOrDefault(Function(x) x.UsesEncryption)
                If e IsNot Nothing Then e.ExtractWithPassword(Stream.Null, pw)
                Return True
            Catch
                Return False
            End Try
        End Function

        ' Extracts everything (subfolders kept); gives the count of files, or -1 on failure.
        Public Function Unzip(dir As String) As Integer
            Try
                Dim n = 0
                For Each e In z.Entries
                    If e.UsesEncryption Then
                        e.ExtractWithPassword(P(dir), ExtractExistingFileAction.OverwriteSilently, pw)
                    Else
                        e.Extract(P(dir), ExtractExistingFileAction.OverwriteSilently)
                    End If
                    If Not e.IsDirectory Then n += 1
                Next
                Return n
            Catch
                Return -1
            End Try
        End Function

        Public Function GetEntryByName(name As String) As ZipEntry
            Dim e = z(name)
            Return If(e Is Nothing, Nothing, New ZipEntry(e, pw))
        End Function
    End Class

    Public Class ZipEntry
        Private ReadOnly e As Ionic.Zip.ZipEntry, pw As String

        Friend Sub New(entry As Ionic.Zip.ZipEntry, password As String)
            e = entry
            pw = password
        End Sub

        ' Writes the entry into dir under its bare file name.
        Public Function ExtractInto(dir As String) As Boolean
            Try
                Directory.CreateDirectory(P(dir))
                Using f = File.Create(Path.Combine(P(dir), Path.GetFileName(e.FileName)))
                    If e.UsesEncryption Then e.ExtractWithPassword(f, pw) Else e.Extract(f)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

    ' Tags are kept as XML names by XmlConvert's encoding, so any file name can be a tag.
    Public Class Xml
        Private root As New XElement("root")

        Public Property Tag As String
            Get
                Return XmlConvert.DecodeName(root.Name.LocalName)
            End Get
            Set(value As String)
                root.Name = XmlConvert.EncodeLocalName(value)
            End Set
        End Property

        Public Function NewChild2(tag As String, content As String) As Boolean
            root.Add(New XElement(XmlConvert.EncodeLocalName(tag), If(content, "")))
            Return True
        End Function

        Public Function GetChildContent(tag As String) As String
            Dim c = root.Element(XmlConvert.EncodeLocalName(tag))
            Return If(c Is Nothing, Nothing, c.Value)
        End Function

        Public Function GetXml() As String
            Dim sw As New StringWriter
            Using w = XmlWriter.Create(sw, New XmlWriterSettings With {.OmitXmlDeclaration = True, .NewLineHandling = NewLineHandling.Entitize})
                root.WriteTo(w)
            End Using
            Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & sw.ToString()
        End Function

        Public Function SaveXml(path As String) As Boolean
            Try
                File.WriteAllText(P(path), GetXml())
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function LoadXmlFile(path As String) As Boolean
            Try
                root = XDocument.Load(P(path), LoadOptions.PreserveWhitespace).Root
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

    ' A view on a Newtonsoft JObject; children handed out share their tokens with the parent.
    Public Class JsonObject
        Public Property EmitCompact As Boolean = True
        Private o As JObject

        Public Sub New()
            o = New JObject
        End Sub

        Friend Sub New(obj As JObject)
            o = obj
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return o.Count
            End Get
        End Property

        Private Sub AddAt(index As Integer, name As String, v As JToken)
            If index < 0 OrElse index >= o.Count Then
                o.Add(name, v)
            Else
                o.Properties()(index).AddBeforeSelf(New JProperty(name, v))
            End If
        End Sub

        Public Function AppendObject(name As String) As JsonObject
            Dim c As New JObject
            o.Add(name, c)
            Return New JsonObject(c)
        End Function

        Public Function AppendInt(name As String, value As Integer) As Boolean
            o.Add(name, value)
            Return True
        End Function

        Public Function AppendString(name As String, value As String) As Boolean
            o.Add(name, If(value, ""))
            Return True
        End Function

        Public Function AddStringAt(index As Integer, name As String, value As String) As Boolean
            AddAt(index, name, If(value, ""))
            Return True
        End Function

        Public Function AddArrayAt(index As Integer, name As String) As Boolean
            AddAt(index, name, New JArray)
            Return True
        End Function

        Public Function ArrayAt(index As Integer) As JsonArray
            Return JsonArray.Wrap(o.Properties()(index).Value)
        End Function

        Public Function ArrayOf(path As String) As JsonArray
            Return JsonArray.Wrap(o.SelectToken(path))
        End Function

        ' Strings as they are; numbers, booleans and others as their JSON text; Nothing when absent.
        Public Function StringOf(path As String) As String
            Dim t = o.SelectToken(path)
            If t Is Nothing Then Return Nothing
            If t.Type = JTokenType.String Then Return CStr(t)
            Return t.ToString(Newtonsoft.Json.Formatting.None)
        End Function

        Public Function UpdateString(path As String, value As String) As Boolean
            Put(path, New JValue(If(value, "")))
            Return True
        End Function

        Public Function UpdateNumber(path As String, numberText As String) As Boolean
            Put(path, New JRaw(numberText))
            Return True
        End Function

        ' Sets the value at a path such as "messages[0].role", making what is missing on the way.
        Private Sub Put(path As String, v As JToken)
            Dim ps = Regex.Matches(path, "[^.\[\]]+|\[\d+\]")
            Dim cur As JToken = o
            For i = 0 To ps.Count - 1
                Dim p = ps(i).Value, last = i = ps.Count - 1
                Dim nx As JToken = If(last, v, If(ps(i + 1).Value.StartsWith("["), CType(New JArray, JToken), New JObject))
                If p.StartsWith("[") Then
                    Dim a As JArray = cur, k = CInt(p.Trim("["c, "]"c))
                    Do While a.Count < k
                        a.Add(JValue.CreateNull())
                    Loop
                    If a.Count = k Then a.Add(nx) Else If last Then a(k) = v
                    cur = a(k)
                Else
                    Dim ob As JObject = cur
                    If last OrElse ob(p) Is Nothing Then ob(p) = nx
                    cur = ob(p)
                End If
            Next
        End Sub

        Public Function Emit() As String
            Return o.ToString(If(EmitCompact, Newtonsoft.Json.Formatting.None, Newtonsoft.Json.Formatting.Indented))
        End Function

        Public Function Load(json As String) As Boolean
            Try
                Using r As New Newtonsoft.Json.JsonTextReader(New StringReader(json)) With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None}
                    o = JObject.Load(r)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function LoadSb(sb As StringBuilder) As Boolean
            Return Load(sb.GetAsString())
        End Function
    End Class

    Public Class JsonArray
        Private ReadOnly a As JArray

        Private Sub New(arr As JArray)
            a = arr
        End Sub

        Friend Shared Function Wrap(t As JToken) As JsonArray
            Return If(TypeOf t Is JArray, New JsonArray(t), Nothing)
        End Function

        Public ReadOnly Property Size As Integer
            Get
                Return a.Count
            End Get
        End Property

        Public Function AddObjectAt(index As Integer) As Boolean
            If index < 0 OrElse index >= a.Count Then a.Add(New JObject) Else a.Insert(index, New JObject)
            Return True
        End Function

        Public Function ObjectAt(index As Integer) As JsonObject
            Dim t = If(index >= 0 AndAlso index < a.Count, TryCast(a(index), JObject), Nothing)
            Return If(t Is Nothing, Nothing, New JsonObject(t))
        End Function
    End Class

    Public Class StringBuilder
        Friend Text As String = ""

        Public Function GetAsString() As String
            Return Text
        End Function
    End Class

    Public Class HttpRequest
    End Class

    Public Class HttpResponse
        Public Property StatusCode As Integer
        Public Property BodyStr As String

        Public Function GetBodySb(sb As StringBuilder) As Boolean
            sb.Text = BodyStr
            Return True
        End Function
    End Class

    Public Class Http
        Public Property Accept As String = ""
        Public Property AuthToken As String = ""
        Public Property SessionLogFilename As String = ""
        Public Property LastMethodSuccess As Boolean
        Public Property LastErrorText As String = ""
        Private ReadOnly headers As New Dictionary(Of String, String)

        Public Sub SetRequestHeader(name As String, value As String)
            headers(name) = value
        End Sub

        Private Sub Log(text As String)
            If SessionLogFilename = "" Then Return
            Try
                File.AppendAllText(P(SessionLogFilename), DateTime.Now.ToString("s") & " " & text & vbCrLf)
            Catch
            End Try
        End Sub

        ' Nothing on a network failure; an HTTP error status still gives a response.
        Private Function Send(method As String, url As String, contentType As String, body As String) As HttpResponse
            LastMethodSuccess = False
            Log(method & " " & url & vbCrLf & body)
            Try
                Dim rq = CType(WebRequest.Create(url), HttpWebRequest)
                rq.Method = method
                For Each h In headers
                    Select Case LCase(h.Key)
                        Case "content-type" : rq.ContentType = h.Value
                        Case "accept" : rq.Accept = h.Value
                        Case Else : rq.Headers(h.Key) = h.Value
                    End Select
                Next
                If Accept <> "" Then rq.Accept = Accept
                If AuthToken <> "" Then rq.Headers("Authorization") = "Bearer " & AuthToken
                If body IsNot Nothing Then
                    rq.ContentType = contentType
                    Dim b = Encoding.UTF8.GetBytes(body)
                    Using s = rq.GetRequestStream()
                        s.Write(b, 0, b.Length)
                    End Using
                End If
                Dim rs As HttpWebResponse
                Try
                    rs = rq.GetResponse()
                Catch ex As WebException When ex.Response IsNot Nothing
                    rs = ex.Response
                End Try
                Dim r As New HttpResponse With {.StatusCode = rs.StatusCode}
                Using sr As New StreamReader(rs.GetResponseStream(), Encoding.UTF8)
                    r.BodyStr = sr.ReadToEnd()
                End Using
                Log(r.StatusCode & vbCrLf & r.BodyStr)
                LastMethodSuccess = True
                Return r
            Catch ex As Exception
                LastErrorText = ex.Message
                Log(ex.Message)
                Return Nothing
            End Try
        End Function

        Public Function QuickGetStr(url As String) As String
            Dim r = Send("GET", url, Nothing, Nothing)
            If r IsNot Nothing AndAlso r.StatusCode >= 400 Then LastMethodSuccess = False
            Return If(LastMethodSuccess, r.BodyStr, Nothing)
        End Function

        Public Function PostJson2(url As String, contentType As String, body As String) As HttpResponse
            Return Send("POST", url, contentType, body)
        End Function

        Public Function PostJson3(url As String, contentType As String, json As JsonObject) As HttpResponse
            Return Send("POST", url, contentType, json.Emit())
        End Function

        ' The server's certificate from a TLS handshake that accepts any certificate.
        Public Function GetServerSslCert(host As String, port As Integer) As Cert
            Try
                Using c As New TcpClient(host, port), s As New SslStream(c.GetStream(), False, Function(a, b, d, f) True)
                    c.ReceiveTimeout = 15000
                    s.AuthenticateAsClient(host)
                    Return New Cert(s.RemoteCertificate.GetRawCertData())
                End Using
            Catch ex As Exception
                LastErrorText = ex.Message
                Return Nothing
            End Try
        End Function
    End Class

    Public Class Cert
        Private ReadOnly d As Byte()

        Friend Sub New(der As Byte())
            d = der
        End Sub

        ' End of the DER element at p; body gets where its content starts.
        Private Function Skip(p As Integer, ByRef body As Integer) As Integer
            Dim n = CInt(d(p + 1)), h = 2
            If n > 127 Then
                Dim k = n And 127
                n = 0
                For i = 1 To k
                    n = n * 256 + d(p + 1 + i)
                Next
                h += k
            End If
            body = p + h
            Return p + h + n
        End Function

        ' Hash of the DER SubjectPublicKeyInfo: the 7th field of tbsCertificate (6th without version).
        Public Function GetSpkiFingerprint(hashAlg As String, encoding As String) As String
            Dim b, x As Integer
            Skip(0, b)
            Skip(b, b)
            If d(b) = &HA0 Then b = Skip(b, x)
            For i = 1 To 5
                b = Skip(b, x)
            Next
            Dim spki(Skip(b, x) - b - 1) As Byte
            Array.Copy(d, b, spki, 0, spki.Length)
            Dim c As New Crypt2 With {.HashAlgorithm = hashAlg}
            Return Enc(c.Hasher().ComputeHash(spki), encoding)
        End Function
    End Class

    Public Class Rsa
        Public Property EncodingMode As String = "base64"
        Private k As New RSACryptoServiceProvider

        Public Function GenerateKey(bits As Integer) As Boolean
            k = New RSACryptoServiceProvider(bits)
            Return True
        End Function

        Public Function ExportPrivateKey() As String
            Return k.ToXmlString(True)
        End Function

        Public Function ExportPublicKey() As String
            Return k.ToXmlString(False)
        End Function

        ' Takes .NET key XML and keeps its public parts only.
        Public Function ImportPublicKey(xml As String) As Boolean
            Return ImportPrivateKey(xml) AndAlso ImportPrivateKey(k.ToXmlString(False))
        End Function

        Public Function ImportPrivateKey(xml As String) As Boolean
            Try
                k.FromXmlString(xml)
                Return True
            Catch
                Return False
            End Try
        End Function

        ' PKCS#1 v1.5 with the public key, in blocks of (key bytes - 11), results joined.
        Public Function EncryptStringENC(text As String, usePrivateKey As Boolean) As String
            ' usePrivateKey is ignored and encryption always uses the public key, unlike Chilkat,
            ' which encrypts with the private key when it is True.
            Dim b = Encoding.UTF8.GetBytes(text), n = k.KeySize \ 8 - 11, ms As New MemoryStream
            For i = 0 To b.Length - 1 Step n
                Dim c = k.Encrypt(b.Skip(i).Take(n).ToArray(), False)
                ms.Write(c, 0, c.Length)
            Next
            Return Enc(ms.ToArray(), EncodingMode)
        End Function

        Public Function DecryptStringENC(text As String, usePrivateKey As Boolean) As String
            Try
                ' usePrivateKey is ignored and decryption always needs the private key, unlike
                ' Chilkat, which decrypts with the public key when it is False.
                Dim b = Dec(text, EncodingMode), n = k.KeySize \ 8, ms As New MemoryStream
                For i = 0 To b.Length - 1 Step n
                    Dim c = k.Decrypt(b.Skip(i).Take(n).ToArray(), False)
                    ms.Write(c, 0, c.Length)
                Next
                Return New UTF8Encoding(False, True).GetString(ms.ToArray())
            Catch
                Return ""
            End Try
        End Function

        ' PKCS#1 v1.5 signature over the hash of the UTF-8 text.
        Public Function VerifyStringENC(text As String, hashAlg As String, sig As String) As Boolean
            Try
                Return k.VerifyData(Encoding.UTF8.GetBytes(text), (New Crypt2 With {.HashAlgorithm = hashAlg}).Hasher(), Dec(sig, EncodingMode))
            Catch
                Return False
            End Try
        End Function
    End Class

    Public Class FileAccess
        Public Function WriteEntireTextFile(path As String, text As String, charset As String, includeBom As Boolean) As Boolean
            Dim e As Encoding = If(LCase(charset) = "utf-8", New UTF8Encoding(includeBom), Encoding.GetEncoding(charset))
            File.WriteAllText(P(path), text, e)
            Return True
        End Function

        Private Shared Function Part(dir As String, prefix As String, ext As String, n As Integer) As String
            Return Path.Combine(P(dir), prefix & n & "." & ext.TrimStart("."c))
        End Function

        ' Joins dir/prefix1.ext, prefix2.ext, ... in order until one is missing.
        Public Function ReassembleFile(dir As String, prefix As String, ext As String, outPath As String) As Boolean
            Dim n = 1
            Using o = File.Create(P(outPath))
                Do While File.Exists(Part(dir, prefix, ext, n))
                    Dim b = File.ReadAllBytes(Part(dir, prefix, ext, n))
                    o.Write(b, 0, b.Length)
                    n += 1
                Loop
            End Using
            Return n > 1
        End Function

        ' Cuts a file into parts of partSize bytes named destDir/prefix1.ext, prefix2.ext, ...
        Public Function SplitFile(fileToSplit As String, partPrefix As String, partExtension As String, partSize As Integer, destDir As String) As Boolean
            Dim b = File.ReadAllBytes(P(fileToSplit)), n = 0
            Directory.CreateDirectory(P(destDir))
            Do
                Dim c(Math.Min(partSize, b.Length - n * partSize) - 1) As Byte
                Array.Copy(b, n * partSize, c, 0, c.Length)
                n += 1
                File.WriteAllBytes(Part(destDir, partPrefix, partExtension, n), c)
            Loop While n * CLng(partSize) < b.Length
            Return True
        End Function
    End Class

End Namespace
