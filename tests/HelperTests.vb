Imports System.IO
Imports System.Security.Cryptography
Imports Xunit

' The public helpers that every job rests on, through the add-in's own classes.
Public Class HelperTests
    ''' <summary>
    ''' Each test starts as alice; Become activates her at the test KDM only the first time and
    ''' later just restores her saved settings.
    ''' </summary>
    Public Sub New()
        Become(Alice)
    End Sub

    Private Shared Function NewDir() As String
        ' The trailing backslash lets callers append a file name with &, as in NewDir() & "a.zip";
        ' a new GUID makes each folder fresh and empty.
        Dim dir As String = Path.Combine(Root, "helpers", Guid.NewGuid().ToString("N")) & "\"
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact> Public Sub KnownValuesOfCalcHmacAndAesenc()
        ' Both expected values are fixed outputs of fixed inputs, so any change to algorithm, key
        ' handling or output encoding breaks this test.
        Assert.Equal("F7BC83F430538424B13298E6AA6FB143EF4D59A14946175997479DBC2D1A3CD8", New Alroria.restapi().calcHMAC("The quick brown fox jumps over the lazy dog", "key"))
        ' The key is 64 hex digits (32 bytes) and the IV 32 hex digits (16 bytes); the result is
        ' compared as Base64 text.
        Assert.Equal("25y/v2rWl+6G7andstHxYA==", New Alroria.AESenc().Aes256enc("AlroRia", "00CF3BA3E3CC6CC2887CA4115725F521101112131415161718191A1B1C1D1E1F", "00CF3BA3E3CC6CC2887CA4115725F521"))
    End Sub

    ' getpublic's pair (kept in the settings) decrypts what is encrypted under its public key.
    <Fact> Public Sub RsaKeysRoundTrip()
        Dim rk As New Alroria.rsakeys
        ' Forty copies of the 27-character phrase plus 39 spaces make 1,119 characters, more than
        ' one RSA block holds at common key sizes, so the text must be split and rejoined.
        Dim text As String = String.Join(" ", Enumerable.Repeat("long text across RSA blocks", 40))
        Assert.Equal(text, rk.dectoken(rk.mobenc(text, Settings.pukey)))
        ' rsadec must read the same ciphertext when given the private key unsealed from
        ' Settings.pkey by dectext, so that setting stays sealed and must pair with
        ' Settings.pukey.
        Assert.Equal(text, rk.rsadec(rk.mobenc(text, Settings.pukey), New Alroria.HardwareKeyProvider().dectext(Settings.pkey)))
        Assert.Equal("ünïcode", rk.decode(rk.encode("ünïcode")))
    End Sub

    <Fact> Public Sub PasswordFormsRoundTripOnlyWithTheirCode()
        Dim rk As New Alroria.rsakeys
        Assert.Equal("secret text", rk.passAESdec(rk.passAESenc("secret text", "123456"), "123456"))
        ' With the wrong code the result must differ from the text, and decryption must not throw,
        ' since an exception would fail the test.
        Assert.NotEqual("secret text", rk.passAESdec(rk.passAESenc("secret text", "123456"), "654321"))
        Assert.Equal("secret text", rk.passdec(rk.passenc("secret text", "pw"), "pw"))
        Assert.NotEqual("secret text", rk.passdec(rk.passenc("secret text", "pw"), "other"))
    End Sub

    <Fact> Public Sub MobverifyAcceptsOnlyTheSignedText()
        Dim phone As New RSACryptoServiceProvider(2048)
        ' The signature is SHA-256 RSA over the UTF-8 bytes, as uppercase hex with the dashes
        ' removed; ToXmlString(False) gives mobverify the public key only.
        Dim signature As String = BitConverter.ToString(phone.SignData(Text.Encoding.UTF8.GetBytes("key one"), "SHA256")).Replace("-", "")
        Dim rk As New Alroria.rsakeys
        Assert.True(rk.mobverify("key one", phone.ToXmlString(False), signature))
        Assert.False(rk.mobverify("key two", phone.ToXmlString(False), signature))
    End Sub

    <Fact> Public Sub HardwareKeySealsAndIsStable()
        Dim hw As New Alroria.HardwareKeyProvider
        Assert.Equal(hw.GetHardwareId(), hw.GetHardwareId())
        Assert.Equal("token text", hw.dectext(hw.enctext("token text")))
        Assert.Matches("^[0-9A-F]+$", hw.encpupkey("public key"))
        Assert.Contains(";", hw.getosname())
        Assert.NotEmpty(hw.getserial())
    End Sub

    <Fact> Public Sub VerifyFileHashFailsOnceAByteChanges()
        Dim zipfile As String = NewDir() & "a.zip"
        File.WriteAllBytes(zipfile, {1, 2, 3, 4})
        Dim hash As New Alroria.HashHelper
        ' The expected hash is hashpass over chash of the file, the form SendTests reads from a
        ' message subject; changing the last byte from 4 to 5 must break it.
        Dim subjecthash As String = New Alroria.randgen().hashpass(hash.chash(zipfile))
        Assert.True(hash.VerifyFileHash(zipfile, subjecthash))
        File.WriteAllBytes(zipfile, {1, 2, 3, 5})
        Assert.False(hash.VerifyFileHash(zipfile, subjecthash))
    End Sub

    ' offline.addkey puts key.xml into an encrypted archive made as unisend makes it; readkey reads it back.
    <Fact> Public Sub AddkeyThenReadkeysThreeReaders()
        Dim dir As String = NewDir()
        File.WriteAllText(dir & "payload.txt", "payload")
        Dim archive As String = Path.Combine(Root, "helpers", Guid.NewGuid().ToString("N") & ".zip")
        Dim zip As New Chilkat.Zip With {.OemCodePage = 65001}
        zip.NewZip(archive)
        zip.Encryption = 4
        zip.EncryptKeyLength = 256
        zip.SetPassword("zip password")
        zip.AppendFromDir = dir
        Assert.True(zip.AppendFiles("*", True))
        Assert.True(zip.WriteZipAndClose())
        Assert.True(New Alroria.offline().addkey("MID42", "SSL", "KEY42", archive))
        Dim out As String = NewDir()
        Dim rk As New Alroria.readkey
        Assert.Equal("KEY42", rk.ReadKeyFromZip(archive, out))
        Dim dic = rk.xmlimport(archive, out)
        Assert.Equal("SSL", dic("Type"))
        Dim keyarray = rk.ReadKeyArray(archive, out)
        ' The first six entries are a status, the message ID, Settings.serverID, an empty slot,
        ' the type and the key.
        Assert.Equal({"success", "MID42", Settings.serverID, Nothing, "SSL", "KEY42"}, keyarray.Cast(Of String).Take(6))
        Dim check As New Chilkat.Zip
        check.OpenZip(archive)
        check.SetPassword("zip password")
        Assert.True(check.VerifyPassword())
        ' payload.txt and key.xml must both extract with the original password, so addkey keeps
        ' the existing entry and the encryption.
        Assert.Equal(2, check.Unzip(out & "all"))
        check.CloseZip()
    End Sub

    <Fact> Public Sub XmlWritersAndReadxml()
        Dim xml As New Alroria.xmlwrite
        Dim dir As String = NewDir()
        Assert.True(xml.WriteMessageXml("Subject <1>", "<p>body & more</p>", dir))
        ' readxml joins subject and body with "<;>" and gives the markup characters back as
        ' written; for the multi form it still gives only those two.
        Assert.Equal("Subject <1><;><p>body & more</p>", xml.readxml(dir))
        Assert.True(xml.WriteMultiMessageXml("Multi", "a@x", "b@x", "c@x", "<p>m</p>", dir))
        Assert.Equal("Multi<;><p>m</p>", xml.readxml(dir))
        Dim item As New With {.HTMLBody = "<p>u</p>", .To = "a@x", .CC = "", .BCC = ""}
        ' The three collections run in parallel, one entry each: original name, stored name, hash.
        Dim orgname As New Collection From {"report.pdf"}
        Dim newname As New Collection From {"9abc.pdf"}
        Dim hashes As New Collection From {"ABCD"}
        Assert.True(xml.unixml("Uni", item, dir, orgname, newname, hashes))
        Dim read As New Chilkat.Xml
        Assert.True(read.LoadXmlFile(dir & "s4smessage.xml"))
        ' The stored name is the element holding the original name, and the same name plus "_hash"
        ' holds the hash.
        Assert.Equal("report.pdf", read.GetChildContent("9abc.pdf"))
        Assert.Equal("ABCD", read.GetChildContent("9abc.pdf_hash"))
        Assert.Equal("1", read.GetChildContent("attcount"))
    End Sub

    <Fact> Public Sub ValidatepassNeedsLengthUpperDigitAndSign()
        Dim rand As New Alroria.randgen
        Assert.True(rand.validatepass("Abcdefg1!"))
        ' Seven characters fail while nine pass, so the length limit lies at eight or nine; each
        ' later case drops upper case, digit or sign.
        Assert.False(rand.validatepass("Abcde1!"))
        Assert.False(rand.validatepass("abcdefg1!"))
        Assert.False(rand.validatepass("Abcdefgh!"))
        Assert.False(rand.validatepass("Abcdefgh1"))
    End Sub
End Class
