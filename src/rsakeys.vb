''' <summary>
''' Key and string transforms built on Chilkat. getpublic creates a 2048-bit RSA pair, stores the
''' private key in the pkey setting after HardwareKeyProvider.enctext and the public key in pukey,
''' and returns the public key. dectoken later reads pkey back through dectext to decrypt hex
''' ciphertext. rsadec, mobenc and mobverify use keys passed in, all with hex data. passenc/passdec
''' and passAESenc/passAESdec are password-keyed symmetric pairs, and encode/decode hex-encode text
''' without encrypting it. Each method builds its own Chilkat object, so calls share no state.
''' </summary>
Public Class rsakeys
    ' Functions To Create A Private And Public Key For The Rsa Encryption And Decryption
    Public Sub New()
    End Sub
    Public Function getpublic() As String
        Dim rsa As New Chilkat.Rsa
        ' On failure the error comes back as a string rather than an exception and the settings
        ' stay unchanged, so callers must check for the "error:" prefix.
        If rsa.GenerateKey(2048) = False Then
            Return "error: Generate key faild"
        Else
            Dim hw As New HardwareKeyProvider
            Dim privatekey As String = rsa.ExportPrivateKey()
            Dim encprivatekey As String
            encprivatekey = hw.enctext(privatekey)
            My.Settings.pkey = encprivatekey
            Dim publickey As String
            publickey = rsa.ExportPublicKey()
            My.Settings.pukey = publickey
            My.Settings.Save()
            Return publickey
        End If
    End Function

    'Decryption Function to Decrypt The Text Using The Private Key
    Public Function rsadec(ByVal orgtext As String, ByVal privateKey As String) As String
        Dim rsa As New Chilkat.Rsa
        rsa.EncodingMode = "hex"
        rsa.ImportPrivateKey(privateKey)
        Dim usePrivateKey As Boolean
        usePrivateKey = True
        Return rsa.DecryptStringENC(orgtext, usePrivateKey)
    End Function
    'Encryption Function For Mobile Device, Function Built On Java, Difference Is Paddling
    Public Function mobenc(ByVal orgtext As String, ByVal publickey As String) As String
        Dim rsa As New Chilkat.Rsa
        rsa.EncodingMode = "hex"
        rsa.ImportPublicKey(publickey)
        Dim usePrivateKey As Boolean
        usePrivateKey = False
        Return rsa.EncryptStringENC(orgtext, usePrivateKey)
    End Function
    Public Function mobverify(ByVal orgtext As String, ByVal publickey As String, ByVal hashkey As String) As Boolean
        Dim rsa As New Chilkat.Rsa
        rsa.EncodingMode = "hex"
        rsa.ImportPublicKey(publickey)
        ' hashkey is the hex signature; the result is True only if it verifies over orgtext with
        ' SHA-256 and the given public key.
        Return rsa.VerifyStringENC(orgtext, "sha256", hashkey)
    End Function
    'Decryption Function to Decrypt The Text Using The Private Key on my Saved Key
    Public Function dectoken(ByVal orgtext As String) As String
        Dim rsa As New Chilkat.Rsa
        rsa.EncodingMode = "hex"
        Dim hw As New HardwareKeyProvider
        Dim pkey As String

        ' The private key is the one stored by getpublic, so getpublic must have run first.
        pkey = hw.dectext(My.Settings.pkey)
        rsa.ImportPrivateKey(pkey)
        Dim usePrivateKey As Boolean
        usePrivateKey = True
        Return rsa.DecryptStringENC(orgtext, usePrivateKey)
    End Function

    ' Functions To Decrypt And Encrypt The Private Key Using The User Password As Salt
    Public Function passdec(ByVal orgtext As String, ByVal password As String) As String
        ' Reverses passenc only when every setting matches it: PBES2 with RC2, 128-bit key, the
        ' same IV and salt, 1024 iterations and SHA-1. A different password or any changed value
        ' makes decryption fail.
        Dim crypt As New Chilkat.Crypt2
        crypt.CryptAlgorithm = "pbes2"
        crypt.PbesPassword = password
        crypt.PbesAlgorithm = "rc2"
        crypt.KeyLength = 128
        crypt.Rc2EffectiveKeyLength = 128
        crypt.SetEncodedIV("0011223344556600", "hex")
        crypt.SetEncodedSalt("0102030405060708", "hex")
        crypt.IterationCount = 1024
        crypt.HashAlgorithm = "sha1"
        crypt.EncodingMode = "hex"
        Return crypt.DecryptStringENC(orgtext)
    End Function
    Public Function passAESenc(ByVal orgtext As String, ByVal password As String) As String
        Dim crypt As New Chilkat.Crypt2
        crypt.CryptAlgorithm = "aes"
        crypt.CipherMode = "cbc"
        crypt.KeyLength = 256
        crypt.PaddingScheme = 0
        crypt.EncodingMode = "hex"
        Dim ivHex As String
        ivHex = "000102030405060708090A0B0C0D0E0F"
        crypt.SetEncodedIV(ivHex, "hex")
        crypt.HashAlgorithm = "SHA256"
        crypt.EncodingMode = "hex"
        ' The key is the SHA-256 digest of the password in hex: 32 bytes, which matches the
        ' 256-bit key length, so any password string yields a full key.
        Dim hash As String = crypt.HashStringENC(password)
        crypt.SetEncodedKey(hash, "hex")
        Return crypt.EncryptStringENC(orgtext)

    End Function
    Public Function passAESdec(ByVal orgtext As String, ByVal password As String) As String
        Dim crypt As New Chilkat.Crypt2
        crypt.CryptAlgorithm = "aes"
        crypt.CipherMode = "cbc"
        crypt.KeyLength = 256
        crypt.PaddingScheme = 0
        crypt.EncodingMode = "hex"
        Dim ivHex As String
        ivHex = "000102030405060708090A0B0C0D0E0F"
        crypt.SetEncodedIV(ivHex, "hex")
        crypt.HashAlgorithm = "SHA256"
        crypt.EncodingMode = "hex"
        ' Same key derivation and IV as passAESenc, which this reverses.
        Dim hash As String = crypt.HashStringENC(password)
        crypt.SetEncodedKey(hash, "hex")
        Return crypt.DecryptStringENC(orgtext)

    End Function
    Public Function passenc(ByVal orgtext As String, ByVal password As String) As String
        Dim crypt As New Chilkat.Crypt2
        crypt.CryptAlgorithm = "pbes2"
        crypt.PbesPassword = password
        crypt.PbesAlgorithm = "rc2"
        crypt.KeyLength = 128
        crypt.Rc2EffectiveKeyLength = 128
        crypt.SetEncodedIV("0011223344556600", "hex")
        crypt.SetEncodedSalt("0102030405060708", "hex")
        crypt.IterationCount = 1024
        crypt.HashAlgorithm = "sha1"
        crypt.EncodingMode = "hex"
        Return crypt.EncryptStringENC(orgtext)
    End Function

    Public Function encode(ByVal orgtext As String) As String
        Dim crypt As New Chilkat.Crypt2
        ' Algorithm "none" only converts: the text becomes UTF-16 bytes shown as hex, so
        ' encode("A") gives "4100", and decode reverses it.
        crypt.CryptAlgorithm = "none"
        crypt.EncodingMode = "hex"
        crypt.Charset = "unicode"
        Return crypt.EncryptStringENC(orgtext)
    End Function
    Public Function decode(ByVal orgtext As String) As String
        Dim crypt As New Chilkat.Crypt2
        crypt.CryptAlgorithm = "none"
        crypt.EncodingMode = "hex"
        crypt.Charset = "unicode"
        Return crypt.DecryptStringENC(orgtext)
    End Function
End Class
