''' <summary>
''' Activates this client at the KDM: a new key pair, the registration, and the settings that every
''' request reads. A refusal is shown and stores nothing.
''' </summary>
Public Class activation
    Public Function activate(ByVal email As String, ByVal password As String) As Boolean
        Dim keys As New rsakeys
        Dim clientguid As String = System.Guid.NewGuid().ToString()
        Dim oldpkey As String = My.Settings.pkey, oldpukey As String = My.Settings.pukey
        Dim reply As String = New restapi().outlookregister(email, password, keys.getpublic(), clientguid)
        Dim json As New Chilkat.JsonObject
        json.Load(reply)
        If json.StringOf("status") <> "True" Then
            My.Settings.pkey = oldpkey
            My.Settings.pukey = oldpukey
            My.Settings.Save()
            Dim ridreport As New erroreport
            ridreport.errdisplay("AlroRia error: " & If(json.StringOf("mess"), reply))
            Return False
        End If
        Dim hw As New HardwareKeyProvider
        My.Settings.uid = json.StringOf("uid")
        My.Settings.password = hw.enctext(password)
        My.Settings.Sbtoken = hw.enctext(json.StringOf("token"))
        My.Settings.Sbrfresh = hw.enctext(json.StringOf("refresh"))
        My.Settings.email = email
        My.Settings.clientguid = clientguid
        My.Settings.active = True
        My.Settings.Save()
        Return True
    End Function
End Class
