Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook

' What the tests share: one KDM stand-in on a free loopback port, one mailbox root, the identities
' alice and bob (activated through the add-in) and carol (never activated), and one UI thread on which
' every add-in call runs. Modal dialogs on that thread are answered and their texts kept in Dialogs.
Friend Module World
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "alroria-tests-" & Guid.NewGuid().ToString("N"))
    Public Kdm As Kdm.Server
    Public Port As Integer
    Public ReadOnly Dialogs As New List(Of String)
    Private ui As Control
    Private ReadOnly saved As New Dictionary(Of String, Dictionary(Of String, Object))
    Private ReadOnly names() As String = {"uid", "password", "Sbtoken", "Sbrfresh", "pkey", "pukey", "email", "clientguid", "active"}
    Public Const Alice As String = "alice@example.com", Bob As String = "bob@example.com", Carol As String = "carol@example.com"
    Public Const CidProp As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001F"

    Public ReadOnly Property Settings As Alroria.My.MySettings
        Get
            Return Alroria.My.MySettings.Default
        End Get
    End Property

    ' Starts everything once; later calls only point the settings back at this KDM.
    Public Sub Start()
        If Kdm Is Nothing Then
            Environment.SetEnvironmentVariable("MAILBOX_ROOT", Path.Combine(Root, "mail"))
            Dim channels As String = Path.Combine(Path.GetTempPath(), "ably-standin")
            If Directory.Exists(channels) Then Directory.Delete(channels, True)
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            Kdm = New Kdm.Server(Path.Combine(Root, "kdm"))
            Kdm.Start(Port)
            Dim ready As New ManualResetEvent(False)
            Dim t As New Thread(Sub()
                                    ui = New Control
                                    ui.CreateControl()
                                    Dim h = ui.Handle
                                    Dim tick As New Windows.Forms.Timer With {.Interval = 100}
                                    AddHandler tick.Tick, AddressOf AnswerDialogs
                                    tick.Start()
                                    ready.Set()
                                    Application.Run()
                                End Sub)
            t.IsBackground = True
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            ready.WaitOne()
        End If
        Settings.kdmurl = "http://127.0.0.1:" & Port & "/api/"
        Settings.partnerurl = "http://127.0.0.1:" & Port & "/partner/lookup"
        Settings.aiurl = "http://127.0.0.1:" & Port & "/v1/chat/completions"
        Settings.pinhost = "127.0.0.1"
        Settings.keep = "No"
        Settings.splitter = "Enable"
        Settings.part = "5120"
        Dialogs.Clear()
    End Sub

    ' Runs action on the UI thread and gives back what it threw.
    Public Sub OnUi(ByVal action As Action)
        Dim err As Exception = Nothing
        ui.Invoke(New MethodInvoker(Sub()
                                        Try
                                            action()
                                        Catch ex As Exception
                                            err = ex
                                        End Try
                                    End Sub))
        If err IsNot Nothing Then Throw New Exception("on the UI thread: " & err.ToString())
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If TypeOf f Is Alroria.ErrorDialog Then
                Dialogs.Add(CType(f, Alroria.ErrorDialog).TextBox2.Text)
                f.DialogResult = DialogResult.OK
            ElseIf TypeOf f Is Alroria.encDialog Then
                Dialogs.Add(CType(f, Alroria.encDialog).TextBox2.Text)
                f.DialogResult = DialogResult.Cancel
            ElseIf f.GetType().Name.Contains("MessageBox") Then
                Dialogs.Add("MessageBox")
                f.Close()
            End If
        Next
    End Sub

    ' Waits (up to 30 s) until test holds, letting the UI thread run meanwhile.
    Public Function WaitFor(ByVal test As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 300
            Dim ok As Boolean
            OnUi(Sub() ok = test())
            If ok Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    ' Makes who the current identity: the Outlook stand-in's MAILBOX_USER and the settings kept for who.
    ' The first time alice or bob is used, the add-in activates them at the KDM.
    Public Sub Become(ByVal who As String)
        Start()
        Environment.SetEnvironmentVariable("MAILBOX_USER", who)
        If saved.ContainsKey(who) Then
            For Each n In names
                Settings(n) = saved(who)(n)
            Next
        ElseIf who <> Carol Then
            Dim ok As Boolean
            OnUi(Sub() ok = New Alroria.activation().activate(who, "Pw-" & who))
            If Not ok Then Throw New Exception("activation failed: " & String.Join("; ", Dialogs))
            saved(who) = names.ToDictionary(Function(n) n, Function(n) Settings(n))
        End If
    End Sub

    ' The host for the current identity, with the add-in started in it.
    Public Function Host() As Outlook.Application
        Dim app As New Outlook.Application
        Dim addin As New Alroria.ThisAddIn(app)
        Return app
    End Function

    Public Function Inbox(ByVal app As Outlook.Application) As Outlook.Items
        Return app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Items
    End Function

    ' A composed message from the current identity, with a file attachment and an embedded image.
    Public Function Compose(ByVal app As Outlook.Application, ByVal recipients As String, ByVal subject As String, Optional ByVal attachsize As Integer = 100) As Outlook.MailItem
        Dim item As Outlook.MailItem = app.CreateItem(Outlook.OlItemType.olMailItem)
        item.To = recipients
        item.Subject = subject
        item.HTMLBody = "<p>Body of " & subject & " <img src=""cid:logo.png""></p>"
        Dim dir As String = Path.Combine(Root, "files", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim data(attachsize - 1) As Byte
        Call New Random(attachsize).NextBytes(data)
        File.WriteAllBytes(Path.Combine(dir, "report.pdf"), data)
        File.WriteAllBytes(Path.Combine(dir, "logo.png"), {137, 80, 78, 71, 1, 2, 3})
        item.Attachments.Add(Path.Combine(dir, "report.pdf"))
        item.Attachments.Add(Path.Combine(dir, "logo.png")).PropertyAccessor.SetProperty(CidProp, "logo.png")
        Return item
    End Function

    ' The newest message in the current identity's Inbox whose subject starts with prefix.
    Public Function Latest(ByVal prefix As String, Optional ByVal app As Outlook.Application = Nothing) As Outlook.MailItem
        Return Inbox(If(app, New Outlook.Application)).Cast(Of Outlook.MailItem).LastOrDefault(Function(m) m.Subject.StartsWith(prefix))
    End Function

    ' What the KDM stand-in keeps of message eid: field is sender, recipient, read, route or password.
    Public Function KdmMessage(ByVal eid As String, ByVal field As String) As String
        Dim all As New Chilkat.JsonObject
        all.Load(File.ReadAllText(Path.Combine(Root, "kdm", "messages.json")))
        Return all.StringOf(eid & "." & field)
    End Function

    ' The last secret that the KDM stand-in's outbox holds for email (kind sms or web).
    Public Function OutboxSecret(ByVal kind As String, ByVal email As String) As String
        Return Kdm.Outbox().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split(vbTab(0))).Last(Function(p) p(0) = kind And p(1) = email)(3).Trim()
    End Function

    ' Opens item in its window as a user does; the add-in docks its pane there, and this finds it.
    Public Function Open(Of T As Control)(ByVal item As Outlook.MailItem) As T
        item.Display()
        For Each f As Form In Application.OpenForms
            Dim found = FindControl(Of T)(f)
            If found IsNot Nothing AndAlso f.Text = item.Subject Then Return found
        Next
        Return Nothing
    End Function

    Private Function FindControl(Of T As Control)(ByVal parent As Control) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then Return CType(c, T)
            Dim inner = FindControl(Of T)(c)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function
End Module
