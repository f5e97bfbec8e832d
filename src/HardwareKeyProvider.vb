Imports System.Management
Imports System.Security.Cryptography
Public Class HardwareKeyProvider
    ''' <summary>
    ''' Builds a machine fingerprint by joining the processor ID, the C: volume serial, the
    ''' baseboard serial, the BIOS serial and the OS serial, in that order. The queries run in four
    ''' Try blocks, and a block that throws appends a fixed marker string instead of aborting. The
    ''' joined text is SHA-1 hashed and passed through randgen.zippass, and that result is returned.
    ''' </summary>
    Public Function GetHardwareId() As String
        GetHardwareId = ""
        Try
            Dim processorIdStr As String = String.Empty
            Dim query As SelectQuery = New SelectQuery("Win32_processor")
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher(query)
            Dim info As ManagementObject
            ' If several processors are reported, only the last one's ID is kept, because each
            ' pass overwrites the variable.
            For Each info In search.Get()
                processorIdStr = info("processorId").ToString()
            Next
            GetHardwareId = processorIdStr
        Catch ex As Exception
            GetHardwareId = "PrOcEsSor ErRor 527"
        End Try
        Try
            Dim dsk As String = "C"
            Dim driveid As ManagementObject = New ManagementObject("win32_logicaldisk.deviceid=""" + dsk + ":""")
            driveid.Get()
            Dim volumeSerial As String = driveid("VolumeSerialNumber").ToString()
            ' The volume serial is appended before the baseboard query runs. If the baseboard
            ' query throws, the marker follows the volume serial that was already appended.
            GetHardwareId += volumeSerial
            Dim mbSerial As String = String.Empty
            Dim query As SelectQuery = New SelectQuery("Win32_BaseBoard")
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher(query)
            Dim info As ManagementObject
            For Each info In search.Get()
                mbSerial = info("SerialNumber").ToString()
            Next
            GetHardwareId += mbSerial

        Catch ex As Exception
            GetHardwareId += "MoThEr BoArD 982"
        End Try
        Try
            Dim biosinfo As String = String.Empty
            Dim search As ManagementObjectSearcher
            search = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BIOS")
            For Each info As ManagementObject In search.Get()
                biosinfo = info("SerialNumber")
            Next
            GetHardwareId += biosinfo
        Catch ex As Exception
            GetHardwareId += "BiOsSn SeRiAl 0387"
        End Try

        Try
            Dim osinfo As String = String.Empty
            Dim search As ManagementObjectSearcher
            search = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_OperatingSystem")
            For Each info As ManagementObject In search.Get()
                osinfo = info("SerialNumber")
            Next
            GetHardwareId += osinfo
        Catch ex As Exception
            GetHardwareId += "OpErAtInAg SeRiAl 734563"
        End Try
        ' Hashing fixes the length no matter which queries succeeded: a SHA-1 digest in hex is
        ' always 40 characters.
        Dim hsstr As String
        Dim crypto As New Chilkat.Crypt2

        crypto.HashAlgorithm = "sha1"
        crypto.EncodingMode = "hex"
        hsstr = crypto.HashStringENC(GetHardwareId)
        Dim rg As New randgen
        GetHardwareId = rg.zippass(hsstr)
    End Function
    Public Function enctext(ByVal etext As String) As String

        Dim crypto As New Chilkat.Crypt2
        crypto.EncodingMode = "Base64"
        crypto.CryptAlgorithm = "aes"
        crypto.CipherMode = "cbc"
        crypto.KeyLength = 256

        ' The key is derived from GetHardwareId on every call, which reruns all the WMI queries.
        ' Text encrypted here decrypts with dectext only on a machine that yields the same
        ' fingerprint.
        crypto.SecretKey = crypto.GenerateSecretKey(GetHardwareId())

        ' Encrypt a string and get the result in a Base64 encoded string.
        enctext = crypto.EncryptStringENC(etext)

    End Function
    Public Function encpupkey(ByVal etext As String) As String

        Dim crypto As New Chilkat.Crypt2
        ' This uses the same hardware-derived key as enctext, but the output is hex rather than
        ' Base64, so it does not match the Base64 input that dectext expects.
        crypto.EncodingMode = "hex"
        crypto.CryptAlgorithm = "aes"
        crypto.CipherMode = "cbc"
        crypto.KeyLength = 256

        crypto.SecretKey = crypto.GenerateSecretKey(GetHardwareId())

        ' Encrypt a string and get the result in a hex encoded string.
        encpupkey = crypto.EncryptStringENC(etext)

    End Function
    Public Function dectext(ByVal dtext As String) As String

        Dim crypto As New Chilkat.Crypt2
        crypto.EncodingMode = "Base64"
        crypto.CryptAlgorithm = "aes"
        crypto.CipherMode = "cbc"
        crypto.KeyLength = 256

        ' This is the inverse of enctext: it needs the same fingerprint and Base64 ciphertext, or
        ' decryption fails.
        crypto.SecretKey = crypto.GenerateSecretKey(GetHardwareId())

        ' Decrypt a Base64 encoded string.
        dectext = crypto.DecryptStringENC(dtext)

    End Function

    Public Function getosname() As String
        Dim operatingsystem As String = ""
        'Getting OS info
        Dim search As ManagementObjectSearcher
        search = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_OperatingSystem")
        For Each info As ManagementObject In search.Get()
            ' When several rows are returned, the last one wins. The result is the caption, a
            ' semicolon, then the version.
            operatingsystem = info("Caption") & ";" & info("Version")
        Next
        Return operatingsystem
    End Function
    Public Function getserial() As String
        Dim serialnumber As String = ""
        'Getting OS info
        Dim search As ManagementObjectSearcher
        search = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_OperatingSystem")
        For Each info As ManagementObject In search.Get()
            ' This reads the same OS serial that GetHardwareId mixes in, but unhashed and with no
            ' fallback, so a WMI failure reaches the caller.
            serialnumber = info("SerialNumber")
        Next
        Return serialnumber
    End Function

End Class
