Public Class HashHelper
    Public Function chash(ByVal zipname As String) As String

        Dim crypt67 As New Chilkat.Crypt2
        Dim hashMessage As String

        crypt67.HashAlgorithm = "sha1"
        crypt67.EncodingMode = "hex"
        hashMessage = crypt67.HashFileENC(zipname)
        Return hashMessage
    End Function

    Public Function stringhash(ByVal message As String) As String

        Dim crypto As New Chilkat.Crypt2
        Dim hashMessage As String

        crypto.HashAlgorithm = "sha1"
        crypto.EncodingMode = "hex"
        hashMessage = crypto.HashStringENC(message)
        Return hashMessage

    End Function
    Public Function VerifyFileHash(ByVal zipname As String, ByVal ohash As String) As Boolean
        Dim crypt As New Chilkat.Crypt2
        Dim hashMessage, serial, ohashMessage As String
        crypt.HashAlgorithm = "sha1"
        crypt.EncodingMode = "hex"
        hashMessage = crypt.HashFileENC(zipname)
        serial = My.Settings.serial
        Dim hash As New randgen
        ohashMessage = hash.hashpass(hashMessage)
        If ohashMessage = ohash Then
            VerifyFileHash = True
            Exit Function
        End If
        VerifyFileHash = False

    End Function

End Class
