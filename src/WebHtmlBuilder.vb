Imports System.Net
Imports System.Text
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Builds the web form of a message for a recipient without the add-in: the HTML that the page shows
''' once decrypted, and the self-contained .htm page that decrypts it in the browser. The page takes
''' the web password W from its reader: the key is SHA-256(W) and the IV the first 16 bytes of
''' SHA-256(email ID), as the KDM derives "wpass;htmlsig" for the sender.
''' </summary>
Public Class WebHtmlBuilder
    Const cidprop As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001F"

    Public Function cleanhtml(ByVal html As String, ByVal subject As String, ByVal webguid As String) As String
        Return cleanpage(html, subject, "", webguid)
    End Function

    ' Inline images (attachments with a content id) are shown in place; the other attachments are
    ' listed with the password of the archive that carries them all.
    Public Function cleanhtmlwithattach(ByVal html As String, ByVal subject As String, ByVal attachments As Outlook.Attachments, ByVal zippass As String, ByVal webguid As String) As String
        Dim names As New StringBuilder
        For Each att As Outlook.Attachment In attachments
            Dim cid As String = CStr(att.PropertyAccessor.GetProperty(cidprop))
            If cid <> "" Then
                Dim temp As String = System.IO.Path.GetTempFileName()
                att.SaveAsFile(temp)
                Dim ext As String = System.IO.Path.GetExtension(att.FileName).TrimStart("."c)
                html = html.Replace("cid:" & cid, "data:image/" & ext & ";base64," & Convert.ToBase64String(System.IO.File.ReadAllBytes(temp)))
                System.IO.File.Delete(temp)
            Else
                names.Append("<li>" & WebUtility.HtmlEncode(att.FileName) & "</li>")
            End If
        Next
        Dim attachpart As String = "<hr /><p>The attachments are in the attached archive, password: <b>" & WebUtility.HtmlEncode(zippass) & "</b></p><ul>" & names.ToString & "</ul>"
        Return cleanpage(html, subject, attachpart, webguid)
    End Function

    Private Function cleanpage(ByVal html As String, ByVal subject As String, ByVal attachpart As String, ByVal webguid As String) As String
        Return "<h2>" & WebUtility.HtmlEncode(subject) & "</h2><div>" & html & "</div>" & attachpart &
            "<hr /><p><a href=""https://www.securemail.example/reply/" & WebUtility.UrlEncode(webguid) & """>Reply securely</a></p>"
    End Function

    Public Function BuildDecryptPage(ByVal email As String, ByVal emailid As String, ByVal aesres As String, ByVal ivid As String) As String
        Dim html As String = <a><![CDATA[<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title>AlroRia Encrypted E-mail</title>
</head>
<body style="font-family: Arial; background: #e4e4e4">
<h2>AlroRia Encrypted E-mail</h2>
<p>To: [email]<br />Email ID: [id]</p>
<p><input type="password" id="pass" placeholder="AlroRia password" /> <button id="go" onclick="decrypt()">Decrypt</button></p>
<p id="note"></p>
<div id="message" style="background: #ffffff"></div>
<script>
var data = "[data]", ivid = "[ivid]";
async function decrypt() {
  var enc = new TextEncoder(), s = crypto.subtle;
  document.getElementById("message").innerHTML = "";
  try {
    var key = await s.importKey("raw", await s.digest("SHA-256", enc.encode(document.getElementById("pass").value)), "AES-CBC", false, ["decrypt"]);
    var iv = (await s.digest("SHA-256", enc.encode(ivid))).slice(0, 16);
    var bytes = Uint8Array.from(atob(data), function (c) { return c.charCodeAt(0); });
    var text = new TextDecoder("utf-8", { fatal: true }).decode(await s.decrypt({ name: "AES-CBC", iv: iv }, key, bytes));
    document.getElementById("note").textContent = "";
    document.getElementById("message").innerHTML = text;
  } catch (e) {
    document.getElementById("note").textContent = "Wrong password: the message could not be decrypted.";
  }
}
</script>
</body>
</html>
]]></a>.Value
        Dim strBuilder As New StringBuilder(html)
        strBuilder.Replace("[email]", WebUtility.HtmlEncode(email))
        strBuilder.Replace("[id]", WebUtility.HtmlEncode(emailid))
        strBuilder.Replace("[data]", aesres)
        strBuilder.Replace("[ivid]", ivid)
        Return strBuilder.ToString
    End Function
End Class
