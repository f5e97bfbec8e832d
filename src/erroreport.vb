Imports System.Management
Public Class erroreport

    ''' <summary>
    ''' Gathers OS and Outlook details and the caller's error fields into a compact "encreq" JSON
    ''' object. It signs that text with HMAC-SHA256 keyed by the stored password, and posts the
    ''' wrapper holding encreq and the tag through restapi.Errrep, returning its reply.
    ''' </summary>
    Public Function SendErrorReport(ByVal dllfile As String, ByVal funcname As String, ByVal extrainfo As String, ByVal errorDetails As String) As String

        Dim operatingSystem As String = String.Empty
        Dim productName As String = String.Empty
        Dim email As String = String.Empty
        Dim phone As String = String.Empty
        Dim outlookversion As String = String.Empty
        Dim addinversion As String = String.Empty
        Dim ver As String = String.Empty
        Dim uid As String = String.Empty
        Dim clientguid As String = String.Empty


        'Getting OS info 
        Dim search As ManagementObjectSearcher
        search = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_OperatingSystem")
        For Each info As ManagementObject In search.Get()
            operatingSystem = info("Caption") & ";" & info("Version")
        Next

        Dim biosinfo As String = String.Empty
        Dim bustype As String = String.Empty
        ' The LIKE pattern matches any process whose name contains "outlook". The last match's
        ' CreationClassName is kept, and the value stays empty when none is running.
        search = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_Process where name like '%outlook%'")
        For Each info As ManagementObject In search.Get()
            bustype = info("CreationClassName")
        Next

        outlookversion = Globals.ThisAddIn.Application.Version

        Dim json As New Chilkat.JsonObject
        Dim encJson2 As Chilkat.JsonObject
        encJson2 = json.AppendObject("encreq")
        encJson2.AppendInt("Uid", My.Settings.uid)
        encJson2.AppendString("Client", "Outlook")
        encJson2.AppendString("Clientguid", My.Settings.clientguid)
        encJson2.AppendString("uemail", My.Settings.email)
        encJson2.AppendString("Wos", operatingSystem)
        encJson2.AppendString("Bustype", bustype)
        encJson2.AppendString("Over", outlookversion)
        encJson2.AppendString("Dllfile", dllfile)
        encJson2.AppendString("Dllfunc", funcname)
        encJson2.AppendString("Extra", extrainfo)
        encJson2.AppendString("Errdetail", errorDetails)
        ' The tag covers only this compact text of encreq, not the outer object emitted later.
        encJson2.EmitCompact = True
        Dim encreq As String = encJson2.Emit

        Dim crypterr As New Chilkat.Crypt2
        crypterr.EncodingMode = "hex"
        crypterr.HashAlgorithm = "sha256"
        crypterr.MacAlgorithm = "hmac"
        Dim password As String
        Dim hw As New HardwareKeyProvider
        ' The password setting is decrypted with the hardware-derived key, so this works only on a
        ' machine whose fingerprint matches the one used to encrypt it.
        password = hw.dectext(My.Settings.password)
        crypterr.SetMacKeyString(password)
        Dim mactag As String = crypterr.MacStringENC(encreq)
        json.AppendString("rechmac", mactag)
        json.EmitCompact = False
        Dim postbody As String = json.Emit()
        Dim restapi As New restapi
        Return restapi.Errrep(postbody)

    End Function
    ''' <summary>
    ''' Puts the message into the dialog's second text box and blocks until the dialog closes.
    ''' </summary>
    Public Function errdisplay(ByVal message As String) As String
        Dim errmsg As New ErrorDialog
        errmsg.TextBox2.Text = message
        errmsg.ShowDialog()
    End Function
End Class
