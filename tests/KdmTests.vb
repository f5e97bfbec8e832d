Imports System.IO
Imports Xunit

' The jobs that talk to the KDM alone, against the KDM stand-in.
Public Class KdmTests
    Public Sub New()
        Become(Alice)
    End Sub

    <Fact> Public Sub ActivationStoresSettingsAndRefusesWrongPassword()
        ' Bob's first Become activates him, so his stored settings are checked here: active set, a
        ' positive uid, and the password kept sealed by the hardware key.
        Become(Bob)
        Assert.True(CBool(Settings.active))
        Assert.True(CInt(Settings.uid) > 0)
        Assert.Equal("Pw-" & Bob, New Alroria.HardwareKeyProvider().dectext(Settings.password))
        ' The uid and keys are saved so the failed activation below can be shown to leave them
        ' untouched.
        Dim uid As String = Settings.uid, pkey As String = Settings.pkey, pukey As String = Settings.pukey
        Dim ok As Boolean = True
        ' activate must return False on a wrong password and show a dialog saying so, rather than
        ' throw.
        OnUi(Sub() ok = New Alroria.activation().activate(Bob, "wrong"))
        Assert.False(ok)
        Assert.Equal(uid, Settings.uid)
        Assert.Equal(pkey, Settings.pkey)
        Assert.Equal(pukey, Settings.pukey)
        Assert.Contains(Dialogs, Function(d) d.Contains("wrong password"))
    End Sub

    ' The renewal retires the old token, so it runs as an identity of its own.
    <Fact> Public Sub TokenrenewKeepsNewTokenForLaterRequests()
        ' Dave is not carol, so Become activates him at the test KDM with his own token; retiring
        ' it cannot disturb the tokens saved for alice and bob.
        Become("dave@example.com")
        Dim old As String = New Alroria.HardwareKeyProvider().dectext(Settings.Sbtoken)
        Dim reply As New Chilkat.JsonObject
        ' Tokenrenew returns JSON text whose status must be "True" and whose token must differ
        ' from the old one.
        reply.Load(New Alroria.restapi().Tokenrenew())
        Assert.Equal("True", reply.StringOf("status"))
        Assert.NotEqual(old, reply.StringOf("token"))
        Settings.polID = "1"
        Dim policy As New Chilkat.JsonObject
        ' A policy request made afterwards must succeed, which holds only if the renewed token was
        ' kept in the settings.
        policy.Load(New Alroria.restapi().PolicyUpdatecore())
        Assert.Equal("True", policy.StringOf("status"))
    End Sub

    <Fact> Public Sub PolicyUpdatecoreGivesCompanyPolicy()
        Settings.polID = "1"
        Dim reply As New Chilkat.JsonObject
        reply.Load(New Alroria.restapi().PolicyUpdatecore())
        Assert.Equal("True", reply.StringOf("status"))
        Assert.Equal("1", reply.StringOf("PID"))
    End Sub

    <Fact> Public Sub ErrorReportReachesKdmWithValidRechmac()
        Dim reports As String = Path.Combine(Root, "kdm", "reports")
        ' Files are counted before the report so exactly one new one can be required; the newest
        ' is taken as the last by name.
        Dim before As Integer = Directory.GetFiles(reports).Length
        Host()
        Dim reply As String = New Alroria.erroreport().SendErrorReport("Unisend", "Single", "a test", "details")
        Assert.Contains("report kept", reply)
        Dim report As String = File.ReadAllText(Directory.GetFiles(reports).OrderBy(Function(f) f).Last())
        Assert.Equal(before + 1, Directory.GetFiles(reports).Length)
        Assert.Matches("""rechmacValid"":\s*true", report)
        Assert.Contains("details", report)
    End Sub

    <Fact> Public Sub ErrdisplayShowsMessage()
        OnUi(Sub() Call New Alroria.erroreport().errdisplay("shown to the user"))
        Assert.Contains("shown to the user", Dialogs)
    End Sub

    <Fact> Public Sub AIrequestAnswersFromMessage()
        Assert.Contains("how are keys kept", New Alroria.restapi().AIrequest("how are keys kept"))
        Settings.aiurl = "http://127.0.0.1:1/v1/chat/completions"
        ' Nothing listens on loopback port 1, so the request fails and AIrequest must return this
        ' exact text, spaces included.
        Assert.Equal("Error: Network error , No AI response ", New Alroria.restapi().AIrequest("unanswered"))
    End Sub

    <Fact> Public Sub CertificatePinRefusesOtherCertificate()
        Dim dir As String = Path.Combine(Root, "tls")
        Directory.CreateDirectory(dir)
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -days 2 -subj /CN=127.0.0.1", dir).WaitForExit()
        Dim server = Run("openssl", "s_server -accept 443 -cert c.pem -key k.pem -quiet", dir)
        Try
            ' The pause gives s_server time to start listening; the certificate fetch then proves
            ' the server is up, so verify fails on the certificate itself.
            Threading.Thread.Sleep(1000)
            Dim http As New Chilkat.Http
            Assert.NotNull(http.GetServerSslCert("127.0.0.1", 443))
            Assert.False(New Alroria.KdmCertVerifier().verify())
        Finally
            server.Kill()
        End Try
        Assert.False(New Alroria.KdmCertVerifier().verify())
    End Sub

    Private Function Run(ByVal exe As String, ByVal args As String, ByVal dir As String) As Process
        ' Redirecting the output keeps openssl's text off the test console, and redirection needs
        ' UseShellExecute off.
        Return Process.Start(New ProcessStartInfo(exe, args) With {.WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
    End Function

    <Fact> Public Sub WrongTokenAndNoServerGiveCheckapiresponseTexts()
        Dim token As String = Settings.Sbtoken
        ' The wrong token is sealed with enctext like the stored one, so decreqcore can read it
        ' and the KDM refuses it.
        Settings.Sbtoken = New Alroria.HardwareKeyProvider().enctext("not a token")
        Assert.Equal("Error: Invalid KDM Authorization Token, relogin to KDM server", New Alroria.restapi().decreqcore("x", ""))
        Settings.Sbtoken = token
        Settings.kdmurl = "http://127.0.0.1:1/api/"
        ' kdmurl is left pointing at port 1; the next Become calls Start, which points it back at
        ' the test KDM.
        Assert.Equal("Error: Network error , No KDM response ", New Alroria.restapi().PolicyUpdatecore())
    End Sub
End Class
