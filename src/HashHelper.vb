''' <summary>
''' Computes SHA-1 hex digests of files and strings. VerifyFileHash hashes the file, passes the
''' digest through randgen.hashpass, and compares the result to ohash. Callers must therefore supply
''' ohash in hashpass's transformed form, not as the raw digest.
''' </summary>
Public Class HashHelper
    Public Function chash(ByVal zipname As String) As String

        Dim crypt As New Chilkat.Crypt2

        crypt.HashAlgorithm = "sha1"
        crypt.EncodingMode = "hex"
        Return crypt.HashFileENC(zipname)
    End Function

    Public Function stringhash(ByVal message As String) As String

        Dim crypto As New Chilkat.Crypt2

        crypto.HashAlgorithm = "sha1"
        crypto.EncodingMode = "hex"
        Return crypto.HashStringENC(message)

    End Function
    Public Function VerifyFileHash(ByVal zipname As String, ByVal ohash As String) As Boolean
        Dim crypt As New Chilkat.Crypt2
        Dim hashMessage, ohashMessage As String
        crypt.HashAlgorithm = "sha1"
        crypt.EncodingMode = "hex"
        hashMessage = crypt.HashFileENC(zipname)
        Dim hash As New randgen
        ohashMessage = hash.hashpass(hashMessage)
        If ohashMessage = ohash Then
            VerifyFileHash = True
            Exit Function
        End If
        VerifyFileHash = False

    End Function

End Class
