Imports System.Text
Public Class HtmlBodyBuilder

    ''' <summary>
    ''' Fills the notice template's three placeholders. [id] gets the email ID, [kdm] gets the fixed
    ''' download address, and [kdmname] gets the serverID setting, which becomes the visible link
    ''' text.
    ''' </summary>
    Public Function BuildHtmlBody(ByVal emailid As String) As String

        ' The CDATA keeps the markup unparsed. Its .Value is the raw text, including the newline
        ' and indentation before the doctype.
        Dim html As String = <a><![CDATA[
        <!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
<style type="text/css">.tabletitle {font-size: 20px;text-align: center;color: #FFF}.tablefooter {font-size: 16px;color: #FFF;text-align: center;font-weight: bold;}</style>
</head>
<body bgcolor="#e4e4e4">
<table width="80%" border="1" align="center">
<tr bgcolor="#0abee3"><th height="65" class="tabletitle" scope="col">AlroRia Encrypted E-mail</th></tr>
<tr bgcolor="#606060" class="tabletitle" scope="col"><td height="26">Email ID : [id]</td></tr>
<tr><td height="150" bgcolor="#ffffff"> You have received AlroRia encrypted e-mail, to decrypt your e-mail please open this email (not in preview mode) and use right side window for further  instructions, or click <a href="[kdm]">[kdmname]</a> to download and install AlroRia Outlook software.</td></tr>
<tr bgcolor="#707070" class="tablefooter" scope="col"><td height="26">"A Solution Designed For Business People"</td></tr>
</table></body></html>

        ]]></a>.Value

        Dim strBuilder As New StringBuilder(html)
        ' StringBuilder.Replace swaps every occurrence. Replacing [kdm] first does not disturb
        ' [kdmname], because the closing bracket keeps [kdm] from matching inside it.
        strBuilder.Replace("[id]", emailid)
        strBuilder.Replace("[kdm]", "https://www.securemail.example/")
        strBuilder.Replace("[kdmname]", My.Settings.serverID)
        Return strBuilder.ToString
    End Function
    ''' <summary>
    ''' Uses the same template as BuildHtmlBody. The only difference is that [id] receives the email
    ''' ID followed by an hr rule and an instruction to open the attached HTML file, all inside the
    ''' ID row.
    ''' </summary>
    Public Function BuildWebHtmlBody(ByVal emailid As String) As String

        ' This template is a copy of the other two, so a change to the layout must be repeated in
        ' all three methods.
        Dim html As String = <a><![CDATA[
        <!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
<style type="text/css">.tabletitle {font-size: 20px;text-align: center;color: #FFF}.tablefooter {font-size: 16px;color: #FFF;text-align: center;font-weight: bold;}</style>
</head>
<body bgcolor="#e4e4e4">
<table width="80%" border="1" align="center">
<tr bgcolor="#0abee3"><th height="65" class="tabletitle" scope="col">AlroRia Encrypted E-mail</th></tr>
<tr bgcolor="#606060" class="tabletitle" scope="col"><td height="26">Email ID : [id]</td></tr>
<tr><td height="150" bgcolor="#ffffff"> You have received AlroRia encrypted e-mail, to decrypt your e-mail please open this email (not in preview mode) and use right side window for further  instructions, or click <a href="[kdm]">[kdmname]</a> to download and install AlroRia Outlook software.</td></tr>
<tr bgcolor="#707070" class="tablefooter" scope="col"><td height="26">"A Solution Designed For Business People"</td></tr>
</table></body></html>

        ]]></a>.Value

        Dim strBuilder As New StringBuilder(html)
        Dim emailwhtml As String = emailid + "<hr> Please Open the attached html file and input your AlroRia password to decrypt your message  "
        strBuilder.Replace("[id]", emailwhtml)
        strBuilder.Replace("[kdm]", "https://www.securemail.example/")
        strBuilder.Replace("[kdmname]", My.Settings.serverID)
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Labels one part of a message split across several mails.
    ''' </summary>
    Public Function htmlmultibody(ByVal emailid As String, ByVal partnum As String, ByVal totalparts As String) As String

        Dim html As String = <a><![CDATA[
        <!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
<style type="text/css">.tabletitle {font-size: 20px;text-align: center;color: #FFF}.tablefooter {font-size: 16px;color: #FFF;text-align: center;font-weight: bold;}</style>
</head>
<body bgcolor="#e4e4e4">
<table width="80%" border="1" align="center">
<tr bgcolor="#0abee3"><th height="65" class="tabletitle" scope="col">AlroRia Encrypted E-mail</th></tr>
<tr bgcolor="#606060" class="tabletitle" scope="col"><td height="26">Email ID : [id]</td></tr>
<tr><td height="150" bgcolor="#ffffff"> You have received AlroRia encrypted e-mail, to decrypt your e-mail please open this email (not in preview mode) and use right side window for further  instructions, or click <a href="[kdm]">[kdmname]</a> to download and install AlroRia Outlook software.</td></tr>
<tr bgcolor="#707070" class="tablefooter" scope="col"><td height="26">"A Solution Designed For Business People"</td></tr>
</table></body></html>

        ]]></a>.Value

        Dim strBuilder As New StringBuilder(html)
        ' For emailid ABC, partnum 2 and totalparts 5, the ID row reads "ABC - Part Number: 2 /
        ' from: 5 Parts".
        Dim emailwhtml As String = emailid + " - Part Number: " + partnum + " / from: " + totalparts + " Parts"
        strBuilder.Replace("[id]", emailwhtml)
        strBuilder.Replace("[kdm]", "https://www.securemail.example/")
        strBuilder.Replace("[kdmname]", My.Settings.serverID)
        Return strBuilder.ToString
    End Function

End Class
