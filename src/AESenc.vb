''' <summary>
''' Encrypts a string with AES-256 in CBC mode using a hex key and IV, reading the text as UTF-8 and
''' returning the encoded ciphertext.
''' </summary>
Public Class AESenc

    Public Function Aes256enc(ByVal outlookhtml As String, ByVal hexKey As String, ByVal hexiv As String) As String
        Dim crypt As New Chilkat.Crypt2

        crypt.CryptAlgorithm = "aes"
        crypt.CipherMode = "cbc"
        crypt.KeyLength = 256
        crypt.SetEncodedKey(hexKey, "hex")
        crypt.SetEncodedIV(hexiv, "hex")
        crypt.Charset = "utf-8"


        Return crypt.EncryptStringENC(outlookhtml)
    End Function

End Class
