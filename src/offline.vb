Public Class offline

    Public Function addkey(ByVal messID As String, ByVal mtype As String, ByVal flicker As String, ByVal zipname As String) As Boolean
        Dim KeyXML As New Chilkat.Zip
        KeyXML.OemCodePage = 65001
        Dim success As Boolean

        success = KeyXML.NewZip("dummy.zip")
        If (success <> True) Then
            Exit Function
        End If

        'key.xml file is created
        Dim KeyXML2 As New Chilkat.Xml
        KeyXML2.Tag = "MessageData"
        Dim xmlData As String

        ' Add a child with content
        KeyXML2.NewChild2("key", flicker)
        KeyXML2.NewChild2("Type", mtype)
        KeyXML2.NewChild2("MID", messID)
        KeyXML2.NewChild2("ServerID", My.Settings.serverID)
        xmlData = KeyXML2.GetXml
        KeyXML.AppendString("key.xml", xmlData)

        success = KeyXML.QuickAppend(zipname)
        If (success <> True) Then
            addkey = False
            Exit Function
        Else
            addkey = True
            Exit Function
        End If
    End Function

End Class
