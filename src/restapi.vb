Imports System.Text
Imports System.Web.Script.Serialization

Public Class restapi
    ''' <summary>
    ''' Read from settings once per instance. Each endpoint is appended directly, so kdmurl must end
    ''' with its separator: "X/" plus "Encrypt/unienc" gives "X/Encrypt/unienc".
    ''' </summary>
    Dim sbapiurl As String = My.Settings.kdmurl
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sends chid and cid as query parameters of a GET to the partnerurl setting and returns the
    ''' fixed string "done" whatever the reply.
    ''' </summary>
    Public Function shapireq(ByVal chid As String, ByVal cid As String) As String
        Dim http As New Chilkat.Http
        http.SetRequestHeader("Content-type", "application/json")

        ' for debugging 
        http.SessionLogFilename = "d:/http/httpLog.txt"
        ' Headers and the session log apply only to this Http object, which is created per call
        ' here as in every method of the class.
        http.Accept = "application/json"

        Dim url1 As String = My.Settings.partnerurl & "?Chid=" & chid & "&Cid=" & cid

        Dim resp1 As String = http.QuickGetStr(url1)
        If (http.LastMethodSuccess <> True) Then
        End If

        Return "done"
    End Function
    ''' <summary>
    ''' Builds the signed envelope also used by donereport, decreqcore and PolicyUpdatecore. An
    ''' inner "encreq" object holds uid, client name, email ID, recipient and client GUID. A
    ''' "rechmac" sibling holds the hex HMAC-SHA256 of the inner object's compact JSON, keyed by the
    ''' stored password after HardwareKeyProvider.dectext. The stored token is decrypted the same
    ''' way and set as the auth token, and the reply goes through checkapiresponse.
    ''' </summary>
    Public Function encreqcore(ByVal emailID As String, remail As String) As String
        Dim http As New Chilkat.Http
        Dim req As New Chilkat.HttpRequest
        Dim json As New Chilkat.JsonObject

        Dim json2 As Chilkat.JsonObject = json.AppendObject("encreq")
        ' CInt throws if the uid setting is not numeric, before any request is sent.
        json2.AppendInt("uid", CInt(My.Settings.uid))
        json2.AppendString("Client", "Outlook")
        json2.AppendString("EID", emailID)
        json2.AppendString("remail", remail)
        json2.AppendString("clientguid", My.Settings.clientguid)

        ' The MAC covers exactly this compact text, so every inner field must be appended before
        ' Emit and none after, or the signed text and the sent object differ.
        json2.EmitCompact = True
        Dim jsonStr As String = json2.Emit()
        Dim crypt As New Chilkat.Crypt2
        crypt.EncodingMode = "hex"
        crypt.HashAlgorithm = "sha256"
        crypt.MacAlgorithm = "hmac"
        ' Hash the inner JSON using HMAC-SHA256.
        Dim hw As New HardwareKeyProvider
        Dim saltpass = hw.dectext(My.Settings.password)
        Dim token As String = hw.dectext(My.Settings.Sbtoken)
        http.AuthToken = token
        crypt.SetMacKeyString(saltpass)

        Dim hmachex As String = crypt.MacStringENC(jsonStr)

        ' Add the "rechmac" to the outer JSON...
        json.AppendString("rechmac", hmachex)

        ' Only the outer body is pretty-printed; the rechmac value is already fixed from the
        ' compact inner text.
        json.EmitCompact = False
        Dim jsonVal As String = json.Emit()
        ' API (unified Encryption )
        http.SetRequestHeader("Content-type", "application/json")
        http.Accept = "application/json"
        Dim url1 As String = sbapiurl & "Encrypt/unienc"
        Dim resp As Chilkat.HttpResponse = http.PostJson2(url1, "application/json", jsonVal)
        Return checkapiresponse(resp)


    End Function

    ''' <summary>
    ''' Same envelope, key and token handling as encreqcore, posted to Report/Donereport instead.
    ''' </summary>
    Public Function donereport(ByVal emailID As String, remail As String) As String
        Dim http As New Chilkat.Http
        Dim req As New Chilkat.HttpRequest
        Dim json As New Chilkat.JsonObject
        Dim json2 As Chilkat.JsonObject = json.AppendObject("encreq")
        json2.AppendInt("uid", CInt(My.Settings.uid))
        json2.AppendString("Client", "Outlook")
        json2.AppendString("EID", emailID)
        json2.AppendString("remail", remail)
        json2.AppendString("clientguid", My.Settings.clientguid)
        json2.EmitCompact = True
        Dim jsonStr As String = json2.Emit()
        Dim crypt As New Chilkat.Crypt2
        crypt.EncodingMode = "hex"
        crypt.HashAlgorithm = "sha256"
        crypt.MacAlgorithm = "hmac"
        Dim hw As New HardwareKeyProvider
        Dim saltpass = hw.dectext(My.Settings.password)
        Dim token As String = hw.dectext(My.Settings.Sbtoken)
        http.AuthToken = token
        crypt.SetMacKeyString(saltpass)
        Dim hmachex As String = crypt.MacStringENC(jsonStr)
        json.AppendString("rechmac", hmachex)
        json.EmitCompact = False
        Dim jsonVal As String = json.Emit()
        http.SetRequestHeader("Content-type", "application/json")
        http.Accept = "application/json"
        Dim url1 As String = sbapiurl & "Report/Donereport"
        Dim resp As Chilkat.HttpResponse = http.PostJson2(url1, "application/json", jsonVal)
        Return checkapiresponse(resp)
    End Function

    ''' <summary>
    ''' Posts one user message as a chat-style JSON request to the aiurl setting and returns the
    ''' text at choices[0].message.content of the reply. A missing response yields an error string
    ''' starting "Error:".
    ''' </summary>
    Public Function AIrequest(ByVal message As String) As String
        Dim http As New Chilkat.Http
        Dim json As New Chilkat.JsonObject
        ' Paths such as "messages[0].role" create the messages array and its first object as
        ' needed.
        json.UpdateString("model", "nvidia/llama-3.1-nemotron-70b-instruct")
        json.UpdateString("messages[0].role", "user")
        json.UpdateString("messages[0].content", message)
        ' UpdateNumber writes 0.5 as a JSON number, not a quoted string.
        json.UpdateNumber("temperature", "0.5")
        http.AuthToken = "YOUR_NVIDIA_API_KEY"
        http.SetRequestHeader("Content-Type", "application/json")
        http.Accept = "application/json"
        Dim resp As Chilkat.HttpResponse = Nothing
        ' PostJson3 takes the JsonObject itself and serializes it as the body.
        resp = http.PostJson3(My.Settings.aiurl, "application/json", json)
        If resp Is Nothing Then
            Return "Error: Network error , No AI response "
        End If
        Dim sb As New Chilkat.StringBuilder
        resp.GetBodySb(sb)
        Dim json2 As New Chilkat.JsonObject
        json2.LoadSb(sb)
        json2.EmitCompact = False
        Return json2.StringOf("choices[0].message.content")
    End Function

    ''' <summary>
    ''' Posts the current token and refresh token to auth/VerifyJWT. Only when the reply's status
    ''' field is exactly the string "True" are the new token and refresh values re-encrypted with
    ''' HardwareKeyProvider.enctext and saved, so that later calls decrypt the new ones. The raw
    ''' reply is returned either way.
    ''' </summary>
    Public Function Tokenrenew() As String
        Dim http As New Chilkat.Http
        Dim json As New Chilkat.JsonObject
        Dim hw As New HardwareKeyProvider
        Dim token As String = hw.dectext(My.Settings.Sbtoken)
        Dim refreshtoken As String = hw.dectext(My.Settings.Sbrfresh)
        http.AuthToken = token
        json.AppendString("Token", token)
        json.AppendString("RefreshToken", refreshtoken)
        json.EmitCompact = False
        Dim jsonVal As String = json.Emit()
        http.SetRequestHeader("Content-type", "application/json")
        http.Accept = "application/json"
        Dim url1 As String = sbapiurl & "auth/VerifyJWT"
        Dim resp As Chilkat.HttpResponse = http.PostJson2(url1, "application/json", jsonVal)
        Dim reply As String = checkapiresponse(resp)
        ' The error strings from checkapiresponse are not JSON and carry no status field, so in
        ' those cases the settings stay unchanged.
        json.Load(reply)
        If json.StringOf("status") = "True" Then
            My.Settings.Sbtoken = hw.enctext(json.StringOf("token"))
            My.Settings.Sbrfresh = hw.enctext(json.StringOf("refresh"))
            My.Settings.Save()
        End If
        Return reply

    End Function

    ''' <summary>
    ''' ErrReport is posted unchanged as the body, so it must already be JSON. Unlike the other KDM
    ''' calls, it carries no HMAC.
    ''' </summary>
    Public Function Errrep(ByVal ErrReport As String) As String
        Dim http As New Chilkat.Http
        Dim hw As New HardwareKeyProvider
        Dim token As String = hw.dectext(My.Settings.Sbtoken)

        http.AuthToken = token
        Dim jsonVal As String = ErrReport
        http.SetRequestHeader("Content-type", "application/json")
        http.Accept = "application/json"
        Dim url1 As String = sbapiurl & "Report/Errorrep"
        Dim resp As Chilkat.HttpResponse = http.PostJson2(url1, "application/json", jsonVal)
        Return checkapiresponse(resp)

    End Function

    ''' <summary>
    ''' Same envelope as encreqcore, sent to Decrypt/unicdec, with the inner remail field always
    ''' empty.
    ''' </summary>
    Public Function decreqcore(ByVal emailID As String, remail As String) As String
        Dim http As New Chilkat.Http
        Dim req As New Chilkat.HttpRequest
        Dim json As New Chilkat.JsonObject
        Dim json2 As Chilkat.JsonObject = json.AppendObject("encreq")
        json2.AppendInt("uid", CInt(My.Settings.uid))
        json2.AppendString("Client", "Outlook")
        json2.AppendString("EID", emailID)
        json2.AppendString("remail", "")
        json2.AppendString("clientguid", My.Settings.clientguid)
        json2.EmitCompact = True
        Dim jsonStr As String = json2.Emit()
        Dim crypt As New Chilkat.Crypt2
        crypt.EncodingMode = "hex"
        crypt.HashAlgorithm = "sha256"
        crypt.MacAlgorithm = "hmac"
        ' Hash the inner JSON using HMAC-SHA256.

        Dim hw As New HardwareKeyProvider
        Dim saltpass = hw.dectext(My.Settings.password)
        Dim token As String = hw.dectext(My.Settings.Sbtoken)
        http.AuthToken = token
        crypt.SetMacKeyString(saltpass)

        Dim hmachex As String = crypt.MacStringENC(jsonStr)

        ' Add the "rechmac" to the outer JSON...
        json.AppendString("rechmac", hmachex)

        json.EmitCompact = False
        Dim jsonVal As String = json.Emit()
        ' API (unified Encryption )
        http.SetRequestHeader("Content-type", "application/json")
        http.Accept = "application/json"
        Dim url1 As String = sbapiurl & "Decrypt/unicdec"
        Dim resp As Chilkat.HttpResponse = http.PostJson2(url1, "application/json", jsonVal)
        Return checkapiresponse(resp)


    End Function
    ''' <summary>
    ''' Multi-recipient variant: the inner object carries a Tokens array of email and emailID pairs
    ''' instead of single EID and remail fields. The HMAC, token and post to Encrypt/multienc follow
    ''' encreqcore.
    ''' </summary>
    Public Function encmultireqcore(ByVal emailIDs As Collection, ByVal emails As Collection) As String
        Dim http As New Chilkat.Http
        Dim req As New Chilkat.HttpRequest
        Dim json As New Chilkat.JsonObject
        Dim json2 As Chilkat.JsonObject = json.AppendObject("encreq")
        json2.AppendInt("uid", CInt(My.Settings.uid))
        json2.AppendString("Client", "Outlook")
        json2.AppendString("clientguid", My.Settings.clientguid)

        ' Index -1 appends at the end, so the new array is the last member and ArrayAt(Size - 1)
        ' retrieves it.
        json2.AddArrayAt(-1, "Tokens")
        Dim email As Chilkat.JsonArray
        email = json2.ArrayAt(json2.Size - 1)
        With emails
            Dim i As Integer
            ' VB Collections are 1-based, and emailIDs is read at the same index, so it needs at
            ' least as many items as emails. Two emails give two Tokens entries in collection
            ' order; an empty emails collection sends an empty array.
            For i = 1 To emails.Count
                email.AddObjectAt(-1)
                Dim json3 As Chilkat.JsonObject
                json3 = email.ObjectAt(email.Size - 1)
                json3.AddStringAt(-1, "email", emails(i))
                json3.AddStringAt(-1, "emailID", emailIDs(i))
            Next
        End With
        json2.EmitCompact = True
        Dim jsonStr As String = json2.Emit()
        Dim crypt As New Chilkat.Crypt2
        crypt.EncodingMode = "hex"
        crypt.HashAlgorithm = "sha256"
        crypt.MacAlgorithm = "hmac"
        ' Hash the inner JSON using HMAC-SHA256.
        Dim hw As New HardwareKeyProvider
        Dim saltpass = hw.dectext(My.Settings.password)
        Dim token As String = hw.dectext(My.Settings.Sbtoken)
        http.AuthToken = token
        crypt.SetMacKeyString(saltpass)
        Dim hmachex As String = crypt.MacStringENC(jsonStr)
        json.AppendString("rechmac", hmachex)
        json.EmitCompact = False
        Dim jsonVal As String = json.Emit()
        ' API (unified Encryption )
        http.SetRequestHeader("Content-type", "application/json")
        http.Accept = "application/json"
        Dim url1 As String = sbapiurl & "Encrypt/multienc"
        Dim resp As Chilkat.HttpResponse = http.PostJson2(url1, "application/json", jsonVal)
        Return checkapiresponse(resp)
    End Function
    ''' <summary>
    ''' Activation call made without any stored token or password: no auth token is set, and the
    ''' HMAC key is the password the caller passes. The inner object also carries the device's OS
    ''' name and serial from HardwareKeyProvider and the caller's public key.
    ''' </summary>
    Public Function outlookregister(ByVal uemail As String, ByVal upassword As String, ByVal upublic As String, clientGuid As String) As String

        Dim http As New Chilkat.Http
        Dim req As New Chilkat.HttpRequest
        Dim json As New Chilkat.JsonObject
        Dim json2 As Chilkat.JsonObject = json.AppendObject("encreq")
        Dim hw As New HardwareKeyProvider
        Dim name As String = hw.getosname()
        Dim serial As String = hw.getserial()
        json2.AppendString("recemail", uemail)
        json2.AppendString("recpass", upassword)
        json2.AppendString("recpupkey", upublic)
        json2.AppendString("rectype", "Outlook")
        json2.AppendString("recname", name)
        json2.AppendString("recguid", clientGuid)
        json2.AppendString("recdevice", serial)
        json2.EmitCompact = True
        Dim jsonStr As String = json2.Emit()
        Dim crypt As New Chilkat.Crypt2
        crypt.EncodingMode = "hex"
        crypt.HashAlgorithm = "sha256"
        crypt.MacAlgorithm = "hmac"
        ' Hash the inner JSON using HMAC-SHA256.

        crypt.SetMacKeyString(upassword)
        Dim hmachex As String = crypt.MacStringENC(jsonStr)
        json.AppendString("rechmac", hmachex)
        json.EmitCompact = False
        Dim jsonVal As String = json.Emit()
        http.SetRequestHeader("Content-type", "application/json")
        http.Accept = "application/json"
        Dim url1 As String = sbapiurl & "Activation/Activateoutlook"
        Dim resp As Chilkat.HttpResponse = http.PostJson2(url1, "application/json", jsonVal)
        Return checkapiresponse(resp)


    End Function

    ''' <summary>
    ''' Sends the stored policy ID and version with uid and client GUID to Corp/CorpPol, in the same
    ''' signed envelope as encreqcore.
    ''' </summary>
    Public Function PolicyUpdatecore() As String
        Dim http As New Chilkat.Http
        Dim json As New Chilkat.JsonObject
        Dim json2 As Chilkat.JsonObject = json.AppendObject("encreq")
        ' polID and polver must parse as integers, or CInt throws before anything is sent.
        Dim polid As Integer = CInt(My.Settings.polID)
        Dim polver As Integer = CInt(My.Settings.polver)
        json2.AppendInt("uid", CInt(My.Settings.uid))
        json2.AppendString("Client", "Outlook")
        json2.AppendInt("PID", polid)
        json2.AppendInt("Pver", polver)
        json2.AppendString("clientguid", My.Settings.clientguid)

        json2.EmitCompact = True
        Dim jsonStr As String = json2.Emit()
        Dim crypt As New Chilkat.Crypt2
        crypt.EncodingMode = "hex"
        crypt.HashAlgorithm = "sha256"
        crypt.MacAlgorithm = "hmac"
        ' Hash the inner JSON using HMAC-SHA256.
        Dim keys As New rsakeys
        keys.encode(jsonStr)
        Dim hw As New HardwareKeyProvider
        Dim saltpass = hw.dectext(My.Settings.password)
        Dim token As String = hw.dectext(My.Settings.Sbtoken)
        http.AuthToken = token
        crypt.SetMacKeyString(saltpass)

        Dim hmachex As String = crypt.MacStringENC(jsonStr)

        ' Add the "rechmac" to the outer JSON...
        json.AppendString("rechmac", hmachex)

        json.EmitCompact = False
        Dim jsonVal As String = json.Emit()
        ' API (unified Encryption )
        http.SetRequestHeader("Content-type", "application/json")
        http.Accept = "application/json"
        Dim url1 As String = sbapiurl & "Corp/CorpPol"
        Dim resp As Chilkat.HttpResponse = http.PostJson2(url1, "application/json", jsonVal)
        Return checkapiresponse(resp)

    End Function
    ''' <summary>
    ''' Maps a response to the string callers return: Nothing becomes a network error, HTTP 401 a
    ''' token error, and any other status, including other 4xx and 5xx codes, the raw body. Both
    ''' error strings start with "Error:", which is the only marker of those two cases.
    ''' </summary>
    Public Function checkapiresponse(ByVal apiresponse As Chilkat.HttpResponse) As String

        If (apiresponse Is Nothing) Then
            Return "Error: Network error , No KDM response "

        ElseIf (apiresponse.StatusCode = System.Net.HttpStatusCode.Unauthorized) Then
            Return "Error: Invalid KDM Authorization Token, relogin to KDM server"
        Else
            Return apiresponse.BodyStr
        End If
    End Function

    ''' <summary>
    ''' Standalone form of the inline HMAC step: hex HMAC-SHA256 of message keyed by passcode, so it
    ''' matches a rechmac computed from the same text and key.
    ''' </summary>
    Public Function calcHMAC(ByVal message As String, ByVal passcode As String) As String
        Dim crypt As New Chilkat.Crypt2
        crypt.EncodingMode = "hex"
        crypt.HashAlgorithm = "sha256"
        crypt.MacAlgorithm = "hmac"
        crypt.SetMacKeyString(passcode)

        Dim hmachex As String = crypt.MacStringENC(message)
        Return hmachex

    End Function

End Class
