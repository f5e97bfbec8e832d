Imports System.IO

Public Class xmlwrite
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Every writer saves to "s4smessage.xml" appended directly to path, so path needs its trailing
    ''' separator, and all writers use the same file name.
    ''' </summary>
    Function WriteMessageXml(ByVal subject As String, ByVal body As String, ByVal path As String) As Boolean
        Dim xml As New Chilkat.Xml
        xml.Tag = "MessageData"
        xml.NewChild2("subject", subject)
        xml.NewChild2("body", body)
        xml.NewChild2("sname", My.Settings.name)
        xml.NewChild2("semail", My.Settings.email)
        xml.NewChild2("sID", My.Settings.uid)
        ' DateTime.Now is turned into text using the current culture's date format.
        xml.NewChild2("stime", System.DateTime.Now)
        If (xml.SaveXml(path & "s4smessage.xml") = False) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns subject and body joined by "&lt;;&gt;". If the file cannot be loaded, the Boolean
    ''' False comes back as the string "False".
    ''' </summary>
    Public Function readxml(ByVal path As String) As String
        Dim xml As New Chilkat.Xml
        If (xml.LoadXmlFile(path & "s4smessage.xml")) = False Then
            Return False
        End If

        Dim subject As String
        subject = xml.GetChildContent("subject")
        Dim body As String
        body = xml.GetChildContent("body")
        Return subject & "<;>" & body
    End Function

    ''' <summary>
    ''' Adds a "multi" marker element and the To, CC and BCC lines alongside subject and body.
    ''' </summary>
    Function WriteMultiMessageXml(ByVal subject As String, ByVal eto As String, ByVal ecc As String, ByVal ebcc As String, ByVal body As String, ByVal path As String) As Boolean
        Dim xml As New Chilkat.Xml
        xml.Tag = "MessageData"
        xml.NewChild2("multi", "multi")
        xml.NewChild2("sname", My.Settings.name)
        xml.NewChild2("semail", My.Settings.email)
        xml.NewChild2("sID", My.Settings.uid)
        xml.NewChild2("stime", System.DateTime.Now)
        xml.NewChild2("eto", eto)
        xml.NewChild2("ecc", ecc)
        xml.NewChild2("ebcc", ebcc)
        xml.NewChild2("subject", subject)
        xml.NewChild2("body", body)

        If (xml.SaveXml(path & "s4smessage.xml") = False) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Records the message fields from the late-bound item, then one pair of elements per
    ''' attachment: an element named by newname(k) holding orgname(k), and a newname(k)_hash element
    ''' holding filehash(k).
    ''' </summary>
    Function unixml(ByVal subject As String, ByVal item As Object, ByVal path As String, ByVal orgname As Collection, ByVal newname As Collection, ByVal filehash As Collection) As Boolean
        Dim xml As New Chilkat.Xml
        xml.Tag = "MessageData"
        xml.NewChild2("client", "outlook")
        xml.NewChild2("subject", subject)
        xml.NewChild2("body", item.HTMLBody)
        xml.NewChild2("sname", My.Settings.name)
        xml.NewChild2("semail", My.Settings.email)
        xml.NewChild2("eto", item.To)
        xml.NewChild2("ecc", item.CC)
        xml.NewChild2("ebcc", item.BCC)
        xml.NewChild2("sID", My.Settings.uid)
        xml.NewChild2("stime", System.DateTime.Now)

        xml.NewChild2("attcount", orgname.Count)
        If (orgname.Count <> 0) Then
            Dim k As Integer = 1
            With orgname
                ' All three collections are read at the same 1-based index up to orgname.Count, so
                ' newname and filehash need at least that many items, and each newname must be a
                ' usable XML tag name.
                For k = 1 To .Count
                    xml.NewChild2(newname(k), orgname(k))
                    xml.NewChild2(newname(k) & "_hash", filehash(k))
                Next
            End With

        End If


        If (xml.SaveXml(path & "s4smessage.xml") = False) Then
            Return False
        End If
        Return True
    End Function
    
End Class
