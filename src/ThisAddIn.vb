Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The add-in's start. Outlook (here its stand-in, see README.md) makes one ThisAddIn with its Application;
''' from then on every message sent passes through unisend, and every opened AlroRia message gets its pane.
''' </summary>
Public Class ThisAddIn
    Friend WithEvents Application As Outlook.Application
    Private WithEvents inspectors As Outlook.Inspectors
    Friend CustomTaskPanes As New Microsoft.Office.Tools.CustomTaskPaneCollection

    Public Sub New(ByVal host As Outlook.Application)
        Application = host
        inspectors = host.Inspectors
        Globals.ThisAddIn = Me
    End Sub

    ' unisend sends the add-in's own messages (SSL:, SW:, ml:) itself, so they pass untouched.
    Private Sub Application_ItemSend(ByVal Item As Object, ByRef Cancel As Boolean) Handles Application.ItemSend
        If Not TypeOf Item Is Outlook.MailItem Then Exit Sub
        Dim subject As String = CStr(Item.Subject)
        If subject.StartsWith("SSL:") Or subject.StartsWith("SW:") Or subject.StartsWith("ml:") Then Exit Sub
        Dim copy As New savecopy
        copy.emailsave(Item, Application)
        Cancel = New unisend().unisendemail(Item, Application)
    End Sub

    Private Sub inspectors_NewInspector(ByVal Inspector As Outlook.Inspector) Handles inspectors.NewInspector
        Dim subject As String = CStr(Inspector.CurrentItem.Subject)
        If subject.StartsWith("SSL:") Then
            CustomTaskPanes.Add(New ssldecrypt, "AlroRia", Inspector).Visible = True
        ElseIf subject.StartsWith("ml:") Then
            CustomTaskPanes.Add(New splitjoin, "AlroRia", Inspector).Visible = True
        End If
    End Sub
End Class

Friend NotInheritable Class Globals
    Friend Shared ThisAddIn As ThisAddIn
End Class
