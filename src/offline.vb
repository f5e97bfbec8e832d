''' <summary>
''' Builds a key.xml with a MessageData root holding the key, type, message ID and serverID setting,
''' and appends it to the existing zipname archive with QuickAppend. The in-memory dummy.zip serves
''' only to hold that entry. Returns True on success, and False if NewZip or QuickAppend fails.
''' </summary>
Public Class offline

    Public Function addkey(ByVal messID As String, ByVal mtype As String, ByVal key As String, ByVal zipname As String) As Boolean
        Dim keyzip As New Chilkat.Zip
        keyzip.OemCodePage = 65001
        Dim success As Boolean

        success = keyzip.NewZip("dummy.zip")
        If (success <> True) Then
            Exit Function
        End If

        'key.xml file is created
        Dim keyxml As New Chilkat.Xml
        keyxml.Tag = "MessageData"
        Dim xmlData As String

        ' Add a child with content
        keyxml.NewChild2("key", key)
        keyxml.NewChild2("Type", mtype)
        keyxml.NewChild2("MID", messID)
        keyxml.NewChild2("ServerID", My.Settings.serverID)
        xmlData = keyxml.GetXml
        keyzip.AppendString("key.xml", xmlData)

        success = keyzip.QuickAppend(zipname)
        If (success <> True) Then
            addkey = False
            Exit Function
        Else
            addkey = True
            Exit Function
        End If
    End Function

End Class
