Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Public Class randgen
    Public Function newrand() As String
        Dim strRandom As String = String.Empty
        Dim strEmail As String = String.Empty
        'The length of the password (20)
        Dim intLength As Integer = 20

        'The different characters that can be used in building up a password.
        Dim chars As String = "abcdefghijkmnopqrstuvwxyz0123456789"


        Dim rng As RNGCryptoServiceProvider = New RNGCryptoServiceProvider()

        Dim data(intLength) As Byte
        ' The fill_block function accepts a byref array of data which we set
        ' as the variable data.
        rng.GetBytes(data)
        Dim intMaxSize As Integer = chars.Length

        ' Build the actual password so loop through data
        ' from first (0) to intLength (Max Size you requested)
        For i As Integer = 0 To intLength - 1
            ' Goes to the data.(i) place (ie the next slot)
            ' Divides it by the Max size possible (above)
            ' Takes the remainder and picks that character from the 'chars' string.
            strRandom += chars.Substring(data(i) Mod intMaxSize, 1)
        Next

        ' take care of building the random 6 character email address
        Dim loopCount As Integer = 0
        Do Until loopCount = 6

            strEmail += chars.Substring(data(loopCount) Mod intMaxSize, 1)
            loopCount = loopCount + 1
        Loop

        Return strRandom.Replace(".", strEmail)
    End Function
    Public Function zippass(ByVal password As String) As String
        Dim crypto As New Chilkat.Crypt2
        Dim secretKeyHex As String

        crypto.KeyLength = 256
        secretKeyHex = crypto.GenEncodedSecretKey(password, "")
        Return secretKeyHex.Replace("A", "@").Replace("1", "!").Replace("4", "$").Replace("2", "?").Replace("8", "&")
    End Function

    Public Function hashpass(ByVal password As String) As String
        Dim crypto As New Chilkat.Crypt2

        crypto.KeyLength = 128
        Return crypto.GenEncodedSecretKey(password, "hex")
    End Function

    Public Function validatepass(ByVal pwd As String) As Boolean
        Dim minimumChars As Integer = 8
        Dim minimumUpperCaseRequired As Integer = 1
        Dim minimumNumberRequired As Integer = 1
        Dim minimumSpecialCharacter As Integer = 1

        Dim regUpperCase As Regex = New Regex("[A-Z]")
        Dim regNumber As Regex = New Regex("[0-9]")
        Dim regSpecialChar As Regex = New Regex("[^a-zA-Z0-9]")

        If Len(pwd) < minimumChars Then
            Return False
        End If
        If regUpperCase.Matches(pwd).Count < minimumUpperCaseRequired Then
            Return False
        End If
        If regNumber.Matches(pwd).Count < minimumNumberRequired Then
            Return False
        End If
        If regSpecialChar.Matches(pwd).Count < minimumSpecialCharacter Then
            Return False
        End If
        Return True
    End Function
    Public Function newname() As String
        Dim strRandom As String = String.Empty
        Dim strEmail As String = String.Empty
        'The length of the name (20)
        Dim intLength As Integer = 20

        'The different characters that can be used in building up a name.
        Dim chars As String = "abcdefghijkmnopqrstuvwxyz"


        Dim rng As RNGCryptoServiceProvider = New RNGCryptoServiceProvider()

        Dim data(intLength) As Byte
        ' The fill_block function accepts a byref array of data which we set
        ' as the variable data.
        rng.GetBytes(data)
        Dim intMaxSize As Integer = chars.Length

        ' Build the actual name so loop through data
        ' from first (0) to intLength (Max Size you requested)
        For i As Integer = 0 To intLength - 1
            ' Goes to the data.(i) place (ie the next slot)
            ' Divides it by the Max size possible (above)
            ' Takes the remainder and picks that character from the 'chars' string.
            strRandom += chars.Substring(data(i) Mod intMaxSize, 1)
        Next

        ' take care of building the random 6 character email address
        Dim loopCount As Integer = 0
        Do Until loopCount = 6

            strEmail += chars.Substring(data(loopCount) Mod intMaxSize, 1)
            loopCount = loopCount + 1
        Loop

        Return strRandom.Replace(".", strEmail)
    End Function
End Class
