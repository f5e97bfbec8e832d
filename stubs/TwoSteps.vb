' Stand-in for TwoStepsAuthenticator (not served here): TOTP checked by Otp.NET
' (Base32 secret, 30 s, 6 digits, SHA-1, one step of drift either side).
Namespace TwoStepsAuthenticator
    Public Class TimeAuthenticator
        Public Function CheckCode(secret As String, code As String) As Boolean
            Dim totp As New OtpNet.Totp(OtpNet.Base32Encoding.ToBytes(secret))
            Return totp.VerifyTotp(code, 0, New OtpNet.VerificationWindow(1, 1))
        End Function
    End Class
End Namespace
