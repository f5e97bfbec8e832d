''' <summary>
''' Pins the certificate of the configured host. verify fetches the host's TLS certificate on port
''' 443 and takes the base64 SHA-256 fingerprint of its public key info. It appends the salt, hashes
''' the result with SHA-512 through hashpass, and compares that with the stored hash. It returns
''' False on a mismatch or when no certificate comes back.
''' </summary>
Public Class KdmCertVerifier
    Public Sub New()
    End Sub

    Public Function verify() As Boolean
        Dim http As New Chilkat.Http
        Dim cert As Chilkat.Cert
        cert = http.GetServerSslCert(My.Settings.pinhost, 443)
        If cert Is Nothing Then
            System.Console.WriteLine(http.LastErrorText)
            Return False
        Else
            Dim spkifp As String
            Dim spkisalt As String
            Dim computehashkey As String
            spkifp = cert.GetSpkiFingerprint("sha256", "base64")

            ' The SPKI salt should be kept secret
            spkisalt = "YOUR_SPKI_SALT"

            Dim knownhash As String
            knownhash = "RhzSenwMKyohdk4/VTepmldtxFfijBiVlEVvkNFBUjfrdHwcmfCmA0ylCQsVvysCtj/1gSnpfBGAGXvk82fw9Q=="

            computehashkey = hashpass(spkifp, spkisalt)
            Console.WriteLine(knownhash)
            Console.WriteLine(computehashkey)
            If computehashkey = knownhash Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Function hashpass(ByVal password As String, ByVal salt As String) As String
        Dim crypt As New Chilkat.Crypt2
        crypt.HashAlgorithm = "sha512"
        ' The salt goes after the fingerprint, so changing the order changes the digest and it
        ' will no longer match the stored hash.
        Dim passwordsalt As String = password + salt
        Return crypt.HashStringENC(passwordsalt)
    End Function
End Class
