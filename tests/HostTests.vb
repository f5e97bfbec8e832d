Imports System.IO
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The add-in's start in the host, and the jobs that lean on the host alone.
Public Class HostTests
    Public Sub New()
        Become(Alice)
    End Sub

    ' A message the user sends passes through ItemSend into unisend; one of the add-in's own does not.
    <Fact> Public Sub ItemSendHandsUserMessagesToUnisend()
        ' The sends run through OnUi, where the add-in's dialogs are answered and their texts
        ' collected in Dialogs.
        OnUi(Sub()
                 Dim app = Host()
                 Dim mine As Outlook.MailItem = app.CreateItem(Outlook.OlItemType.olMailItem)
                 mine.To = "nobody@example.com"
                 ' The "SSL:" prefix marks the message as the add-in's own, so ItemSend lets it go
                 ' out unchanged.
                 mine.Subject = "SSL:already"
                 mine.HTMLBody = "<p>kept</p>"
                 mine.Send()
                 ' With the add-in inactive, sending to bob must show the not-activated error and
                 ' deliver nothing; active is set back at once.
                 Settings.active = False
                 Compose(app, Bob, "Start").Send()
                 Settings.active = True
             End Sub)
        ' Only MAILBOX_USER changes, not Become, so the settings stay alice's while other inboxes
        ' are read.
        Environment.SetEnvironmentVariable("MAILBOX_USER", "nobody@example.com")
        Dim got = Inbox(New Outlook.Application)
        Assert.Equal(1, got.Count)
        Assert.Equal("<p>kept</p>", got(1).HTMLBody)
        Assert.Contains("AlroRia error: AlroRia outlook functions are not activated", Dialogs)
        Environment.SetEnvironmentVariable("MAILBOX_USER", Bob)
        Assert.DoesNotContain(Inbox(New Outlook.Application).Cast(Of Outlook.MailItem), Function(m) m.Subject = "Start")
    End Sub

    <Fact> Public Sub SavecopyKeepsPlainCopy()
        Settings.Savefolder = "Plain copies"
        Dim app = Host()
        Dim item = Compose(app, Bob, "Project: Budget")
        Assert.True(New Alroria.savecopy().emailsave(item, app))
        Dim copies = app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Folders("Plain copies").Items
        ' Outlook collections count from 1, so copies(copies.Count) is the last item.
        Dim copy As Outlook.MailItem = copies(copies.Count)
        ' For "Project: Budget" the copy is named "Copy: budget" and must keep both attachments.
        Assert.Equal("Copy: budget", copy.Subject)
        Assert.Equal(2, copy.Attachments.Count)
    End Sub

    ' A second opening finds the folder that the first made.
    <Fact> Public Sub OpenvaultMakesRidVault()
        Dim app = Host()
        Assert.True(New Alroria.ridvault().openvault(app))
        Assert.True(New Alroria.ridvault().openvault(app))
        Assert.Equal("RidVault", app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Folders("RidVault").Name)
    End Sub

    <Fact> Public Sub ValidateKnowsOwnAccountOnly()
        Dim accounts As New Alroria.accounts
        Assert.True(accounts.validate(Alice))
        ' validate accepts the current identity's address and refuses bob's.
        Assert.False(accounts.validate(Bob))
    End Sub
End Class
