''' <summary>
''' Reads key.xml out of a zip archive and returns its contents as a lone key string, a dictionary
''' or an array. Each method opens the zip, extracts key.xml into destination, loads it from
''' destination plus "\key.xml", and reads child elements by tag. Failures come back inside the
''' return value rather than as exceptions, and a zip that cannot be opened also shows a message
''' box.
''' </summary>
Public Class readkey
    Public Function ReadKeyFromZip(ByVal zipname As String, ByVal destination As String) As String

        Dim zip As New Chilkat.Zip()
        Dim success As Boolean
        success = zip.OpenZip(zipname)
        If (success <> True) Then
            MsgBox("Can't open the encrypted file")
            ' Callers tell failure from a real key by comparing the result to "error open zip" or
            ' "error".
            ReadKeyFromZip = "error open zip"
            Exit Function
        End If

        ' Examine the contents..
        Dim e As Chilkat.ZipEntry
        'key.xml is retrieved
        e = zip.GetEntryByName("key.xml")
        If (e IsNot Nothing) Then
            success = e.ExtractInto(destination)
        Else
            success = False
        End If

        If (success = True) Then
            'key.xml is extracted
            Dim xml1 As New Chilkat.Xml
            ' Load an XML file into the XML object...
            success = xml1.LoadXmlFile(destination + "\key.xml")
            Dim newkey As String = xml1.GetChildContent("key")
            zip.CloseZip()
            ' The key text is read before success is checked, but it is returned only when the XML
            ' loaded.
            ReadKeyFromZip = If(success, newkey, "error")
        Else
            zip.CloseZip()
            ReadKeyFromZip = "error"
        End If
        Return ReadKeyFromZip
    End Function
    Public Function xmlimport(ByVal zipname As String, ByVal destination As String) As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)

        Dim zip As New Chilkat.Zip()
        Dim success As Boolean
        success = zip.OpenZip(zipname)
        If (success <> True) Then
            MsgBox("Can't open the encrypted file")
            dic.Add("error", "error")
            Return dic
        End If

        ' Examine the contents..
        Dim e As Chilkat.ZipEntry
        'key.xml is retrieved
        e = zip.GetEntryByName("key.xml")
        If (e IsNot Nothing) Then
            success = e.ExtractInto(destination)
        Else
            success = False
        End If

        If (success = True) Then
            'key.xml is extracted
            Dim xml1 As New Chilkat.Xml
            ' Load an XML file into the XML object...
            success = xml1.LoadXmlFile(destination + "\key.xml")
            ' The "error" entry is present on every path, empty on success and "error" otherwise.
            ' Key and Type exist only when extraction succeeded.
            dic.Add("error", If(success, "", "error"))
            dic.Add("Key", xml1.GetChildContent("key"))
            dic.Add("Type", xml1.GetChildContent("Type"))

            zip.CloseZip()
        Else
            zip.CloseZip()
            dic.Add("error", "error")
        End If
        Return dic
    End Function

    Public Function ReadKeyArray(ByVal zipname As String, ByVal destination As String) As Array

        ' Indices 0 to 6 give seven slots. Slot 0 holds the status, and slots 1 to 5 take MID,
        ' ServerID, Serverwcf, Type and key.
        Dim aKey(6) As String
        Dim zip As New Chilkat.Zip()
        Dim success As Boolean
        success = zip.OpenZip(zipname)
        If (success <> True) Then
            MsgBox("Can't open the encrypted file")
            ' On open failure only slot 0 is set, and the other slots stay Nothing.
            aKey(0) = "error: Can't open the encrypted file"
            Return aKey
        End If

        ' Examine the contents..
        Dim e As Chilkat.ZipEntry
        'key.xml is retrieved
        e = zip.GetEntryByName("key.xml")
        If (e IsNot Nothing) Then
            success = e.ExtractInto(destination)
        Else
            success = False
        End If

        If (success = True) Then
            'key.xml is extracted
            Dim xml1 As New Chilkat.Xml
            ' Load an XML file into the XML object...
            success = xml1.LoadXmlFile(destination + "\key.xml")
            ' Slot 0 begins with "error" on every failure path, so callers can test that prefix.
            aKey(0) = If(success, "success", "error: can't read key data")
            aKey(1) = xml1.GetChildContent("MID")
            aKey(2) = xml1.GetChildContent("ServerID")

            aKey(3) = xml1.GetChildContent("Serverwcf")
            aKey(4) = xml1.GetChildContent("Type")
            aKey(5) = xml1.GetChildContent("key")
            zip.CloseZip()

        Else
            aKey(0) = "error: can't read key data"

            zip.CloseZip()

            Return aKey
        End If
        Return aKey
    End Function

End Class
