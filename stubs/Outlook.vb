' Stand-in for the Outlook object model (Microsoft.Office.Interop.Outlook) and Office's task panes
' (Microsoft.Office.Tools). Outlook does not run here, so a mailbox is a plain folder tree on disk:
'   MAILBOX_ROOT/<address>/Inbox | Sent Items | Drafts [/<subfolder>...]/<EntryID>/item.json + attachment files
' A folder holding item.json is an item, any other folder is a subfolder. EntryIDs sort in arrival order.
' The identity is MAILBOX_USER, read (with MAILBOX_ROOT) by every New Application.
Imports System.IO
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Enum OlImportance
        olImportanceLow = 0
        olImportanceNormal = 1
        olImportanceHigh = 2
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlAddressEntryUserType
        olExchangeUserAddressEntry = 0
        olExchangeRemoteUserAddressEntry = 5
        olOutlookContactAddressEntry = 10
        olSmtpAddressEntry = 30
    End Enum

    Public Class Application
        Public Event ItemSend(Item As Object, ByRef Cancel As Boolean)
        Friend ReadOnly User As String = Environment.GetEnvironmentVariable("MAILBOX_USER")
        Friend ReadOnly Root As String = If(Environment.GetEnvironmentVariable("MAILBOX_ROOT"), Path.Combine(Path.GetTempPath(), "mailboxes"))
        ''' <summary>
        ''' Fixed here, whereas real Outlook reports the version that is installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0.0.0"
        Public ReadOnly Property Inspectors As New Inspectors
        Public ReadOnly Property Session As [NameSpace]

        Public Sub New()
            Session = New [NameSpace] With {.App = Me}
        End Sub

        ''' <summary>
        ''' The Type argument is ignored here; real Outlook supports only "MAPI".
        ''' </summary>
        Public Function GetNamespace(Type As String) As [NameSpace]
            Return Session
        End Function

        ''' <summary>
        ''' ItemType is ignored and a MailItem is always returned, whereas Outlook creates an item
        ''' of the requested type.
        ''' </summary>
        Public Function CreateItem(ItemType As OlItemType) As Object
            Return New MailItem With {.App = Me}
        End Function

        ' The most recently displayed inspector that is still open.
        Public ReadOnly Property ActiveInspector As Inspector
            Get
                Return Inspectors.List.LastOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Each read gives a new Explorer on the user's Inbox, whereas Outlook returns the topmost
        ''' open explorer window and its current folder, or Nothing if none is open.
        ''' </summary>
        Public ReadOnly Property ActiveExplorer As Explorer
            Get
                Return New Explorer With {.CurrentFolder = Folder(OlDefaultFolders.olFolderInbox)}
            End Get
        End Property

        Friend Function Box(address As String) As String
            Return Path.Combine(Root, address.Trim().ToLowerInvariant())
        End Function

        Friend Function Folder(kind As OlDefaultFolders) As MAPIFolder
            Dim name = If(kind = OlDefaultFolders.olFolderInbox, "Inbox", If(kind = OlDefaultFolders.olFolderSentMail, "Sent Items", "Drafts"))
            Return New MAPIFolder(Me, Path.Combine(Box(User), name))
        End Function

        Friend Function Cancelled(item As MailItem) As Boolean
            Dim cancel As Boolean
            RaiseEvent ItemSend(item, cancel)
            Return cancel
        End Function
    End Class

    Public Class [NameSpace]
        Friend App As Application

        ''' <summary>
        ''' A fresh List holding one account for MAILBOX_USER, indexed from 0, unlike Outlook's
        ''' Accounts collection, which is indexed from 1.
        ''' </summary>
        Public ReadOnly Property Accounts As List(Of Account)
            Get
                Return New List(Of Account) From {New Account With {.SmtpAddress = App.User}}
            End Get
        End Property

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return App.Folder(FolderType)
        End Function
    End Class

    Public Class Account
        Public Property SmtpAddress As String
    End Class

    Public Class Explorer
        Public Property CurrentFolder As MAPIFolder
    End Class

    ' Base of the 1-based collections. For Each walks a snapshot, so a loop may remove.
    Public Class ItemList(Of T)
        Implements IEnumerable
        Friend ReadOnly List As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As T
            Get
                Return List(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class MAPIFolder
        Friend ReadOnly App As Application
        Friend ReadOnly Dir As String

        Friend Sub New(app As Application, dir As String)
            Me.App = app
            Me.Dir = dir
            Directory.CreateDirectory(dir)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileName(Dir)
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders With {.Parent = Me}
            End Get
        End Property

        ' Read from disk on each call, in arrival order.
        Public ReadOnly Property Items As Items
            Get
                Dim r As New Items
                For Each d In Directory.GetDirectories(Dir).OrderBy(Function(x) x, StringComparer.Ordinal)
                    If File.Exists(Path.Combine(d, "item.json")) Then r.List.Add(MailItem.Load(Me, d))
                Next
                Return r
            End Get
        End Property
    End Class

    Public Class Folders
        Friend Parent As MAPIFolder

        ' An unknown name throws (savecopy relies on it).
        Default Public ReadOnly Property Item(Name As String) As MAPIFolder
            Get
                Dim d = Path.Combine(Parent.Dir, Name)
                If Not Directory.Exists(d) OrElse File.Exists(Path.Combine(d, "item.json")) Then
                    Throw New System.Runtime.InteropServices.COMException("The folder " & Name & " does not exist.")
                End If
                Return New MAPIFolder(Parent.App, d)
            End Get
        End Property

        ' Creates the folder; a name that exists throws, as in Outlook.
        Public Function Add(Name As String, Optional Type As Object = Nothing) As MAPIFolder
            If Directory.Exists(Path.Combine(Parent.Dir, Name)) Then Throw New System.Runtime.InteropServices.COMException("Cannot create the folder " & Name & ".")
            Return New MAPIFolder(Parent.App, Path.Combine(Parent.Dir, Name))
        End Function
    End Class

    Public Class Items
        Inherits ItemList(Of MailItem)

        Public Function GetFirst() As MailItem
            Return List.FirstOrDefault()
        End Function

        Public Sub Remove(Index As Integer)
            Dim m = List(Index - 1)
            List.RemoveAt(Index - 1)
            m.Delete()
        End Sub

        ' Only the add-in's filter: @SQL="http://schemas.microsoft.com/mapi/proptag/0x0037001f" ='subject'
        ' (0x0037001f is the subject; '' stands for '). Gives a snapshot of the matching items.
        Public Function Restrict(Filter As String) As Items
            Dim i = Filter.IndexOf("='")
            Dim subject = Filter.Substring(i + 2, Filter.Length - i - 3).Replace("''", "'")
            Dim r As New Items
            r.List.AddRange(List.Where(Function(m) m.Subject = subject))
            Return r
        End Function
    End Class

    Public Class MailItem
        Public Property Subject As String = ""
        Public Property HTMLBody As String = ""
        Public Property [To] As String = ""
        Public Property CC As String = ""
        Public Property BCC As String = ""
        Public Property UnRead As Boolean
        Public Property Importance As OlImportance = OlImportance.olImportanceNormal
        Friend Atts As New Attachments
        Friend App As Application
        Friend Folder As MAPIFolder
        Friend Id As String
        Friend Insp As Inspector
        Private Shared LastTicks As Long

        Public ReadOnly Property Attachments As Attachments
            Get
                Return Atts
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return Id
            End Get
        End Property

        ' Its folder, Nothing while not saved.
        Public ReadOnly Property Parent As MAPIFolder
            Get
                Return Folder
            End Get
        End Property

        Public ReadOnly Property Recipients As Recipients
            Get
                Dim r As New Recipients
                For Each a In (Me.To & ";" & CC & ";" & BCC).Split(";"c)
                    If a.Trim() <> "" Then r.List.Add(New Recipient(a.Trim()))
                Next
                Return r
            End Get
        End Property

        Private ReadOnly Property Dir As String
            Get
                Return Path.Combine(Folder.Dir, Id)
            End Get
        End Property

        Private Shared Function NewId() As String
            LastTicks = Math.Max(LastTicks + 1, DateTime.UtcNow.Ticks)
            Return LastTicks.ToString("D19") & "-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        End Function

        ' An item in no folder goes to Drafts.
        Public Sub Save()
            If Folder Is Nothing Then
                Folder = App.Folder(OlDefaultFolders.olFolderDrafts)
                Id = NewId()
            End If
            Write(Dir, UnRead)
        End Sub

        ' ItemSend first (Cancel stops all), then a copy to each recipient's Inbox and one to Sent Items;
        ' the item leaves Drafts and becomes the Sent Items copy.
        Public Sub Send()
            If App.Cancelled(Me) Then Return
            For Each r As Recipient In Recipients
                Write(Path.Combine(App.Box(r.Address), "Inbox", NewId()), True)
            Next
            If Folder IsNot Nothing AndAlso Folder.Dir = App.Folder(OlDefaultFolders.olFolderDrafts).Dir Then Delete()
            Folder = App.Folder(OlDefaultFolders.olFolderSentMail)
            Id = NewId()
            UnRead = False
            Write(Dir, False)
            If Insp IsNot Nothing Then Insp.Form.Close()
        End Sub

        ' A copy in the same folder, or unsaved when this one is unsaved.
        Public Function Copy() As MailItem
            Dim c As MailItem = MemberwiseClone()
            c.Atts = New Attachments
            c.Insp = Nothing
            For Each a In Atts.List
                c.Atts.List.Add(New Attachment(a.FileName, a.Data) With {.Cid = a.Cid})
            Next
            If Folder IsNot Nothing Then
                c.Id = NewId()
                c.Write(c.Dir, UnRead)
            End If
            Return c
        End Function

        Public Function Move(DestFldr As MAPIFolder) As MailItem
            Dim old = If(Folder Is Nothing, Nothing, Dir)
            Folder = DestFldr
            Id = NewId()
            Write(Dir, UnRead)
            If old IsNot Nothing AndAlso Directory.Exists(old) Then Directory.Delete(old, True)
            Return Me
        End Function

        Public Sub Delete()
            If Folder IsNot Nothing AndAlso Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        End Sub

        ' Closes its inspector window; olSave saves first.
        Public Sub Close(SaveMode As OlInspectorClose)
            If SaveMode = OlInspectorClose.olSave Then Save()
            If Insp IsNot Nothing Then Insp.Form.Close()
        End Sub

        ' Makes the inspector (raising NewInspector, where task panes are added), then shows its window.
        Public Sub Display(Optional Modal As Object = False)
            If Insp Is Nothing Then
                Insp = New Inspector(Me)
                App.Inspectors.Open(Insp)
            End If
            If CBool(Modal) Then Insp.Form.ShowDialog() Else Insp.Form.Show()
        End Sub

        Friend Sub Write(d As String, unread As Boolean)
            If Directory.Exists(d) Then Directory.Delete(d, True)
            Directory.CreateDirectory(d)
            Dim files As New JArray
            For Each a In Atts.List
                Dim f = a.FileName
                If f = "item.json" OrElse File.Exists(Path.Combine(d, f)) Then f = files.Count + 1 & "-" & f
                File.WriteAllBytes(Path.Combine(d, f), a.Data)
                files.Add(New JObject From {{"File", f}, {"FileName", a.FileName}, {"ContentId", a.Cid}})
            Next
            Dim j As New JObject From {{"Subject", Subject}, {"To", [To]}, {"CC", CC}, {"BCC", BCC}, {"UnRead", unread},
                {"Importance", CInt(Importance)}, {"HTMLBody", HTMLBody}, {"Attachments", files}}
            File.WriteAllText(Path.Combine(d, "item.json"), j.ToString())
        End Sub

        Friend Shared Function Load(f As MAPIFolder, d As String) As MailItem
            Dim reader As New JsonTextReader(New StringReader(File.ReadAllText(Path.Combine(d, "item.json")))) With {.DateParseHandling = DateParseHandling.None}
            Dim j = JObject.Load(reader)
            Dim m As New MailItem With {.App = f.App, .Folder = f, .Id = Path.GetFileName(d),
                .Subject = j.Value(Of String)("Subject"), .To = j.Value(Of String)("To"), .CC = j.Value(Of String)("CC"),
                .BCC = j.Value(Of String)("BCC"), .UnRead = j.Value(Of Boolean)("UnRead"),
                .Importance = j.Value(Of Integer)("Importance"), .HTMLBody = j.Value(Of String)("HTMLBody")}
            For Each a As JObject In j("Attachments")
                Dim data = File.ReadAllBytes(Path.Combine(d, a.Value(Of String)("File")))
                m.Atts.List.Add(New Attachment(a.Value(Of String)("FileName"), data) With {.Cid = a.Value(Of String)("ContentId")})
            Next
            Return m
        End Function
    End Class

    Public Class Recipients
        Inherits ItemList(Of Recipient)
    End Class

    Public Class Recipient
        Public ReadOnly Property Name As String
        Public ReadOnly Property Address As String
        Public ReadOnly Property AddressEntry As AddressEntry

        Friend Sub New(a As String)
            Name = a
            Address = a
            AddressEntry = New AddressEntry With {.Address = a}
        End Sub

        ''' <summary>
        ''' Always True here, whereas Outlook checks the name against the address book and can
        ''' return False.
        ''' </summary>
        Public Function Resolve() As Boolean
            Return True
        End Function
    End Class

    Public Class AddressEntry
        Public Property Address As String
        Public ReadOnly Property AddressEntryUserType As OlAddressEntryUserType = OlAddressEntryUserType.olSmtpAddressEntry

        ''' <summary>
        ''' Returns an ExchangeUser even for an SMTP entry, whereas Outlook gives Nothing when the
        ''' entry is not an Exchange user.
        ''' </summary>
        Public Function GetExchangeUser() As ExchangeUser
            Return New ExchangeUser With {.PrimarySmtpAddress = Address}
        End Function
    End Class

    Public Class ExchangeUser
        Public Property PrimarySmtpAddress As String
    End Class

    Public Class Attachments
        Inherits ItemList(Of Attachment)

        ' Reads the file in at once (callers delete it right after).
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            Dim s = CStr(Source)
            Dim a As New Attachment(s.Substring(s.LastIndexOfAny({"/"c, "\"c}) + 1), File.ReadAllBytes(s))
            List.Add(a)
            Return a
        End Function

        Public Sub Remove(Index As Integer)
            List.RemoveAt(Index - 1)
        End Sub
    End Class

    Public Class Attachment
        Public ReadOnly Property FileName As String
        Friend ReadOnly Data As Byte()
        Friend Cid As String

        Friend Sub New(name As String, bytes As Byte())
            FileName = name
            Data = bytes
        End Sub

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return New PropertyAccessor With {.Att = Me}
            End Get
        End Property

        Public Sub SaveAsFile(Path As String)
            File.WriteAllBytes(Path, Data)
        End Sub
    End Class

    ' Keeps only the content id (http://schemas.microsoft.com/mapi/proptag/0x3712001F), whatever name is given.
    Public Class PropertyAccessor
        Friend Att As Attachment

        ''' <summary>
        ''' Outlook raises an error for a property that is not set; this stub returns an empty
        ''' string instead.
        ''' </summary>
        Public Function GetProperty(SchemaName As String) As Object
            If String.IsNullOrEmpty(Att.Cid) Then Return "" ' the literal: unisend tests it with IsNot ""
            Return Att.Cid
        End Function

        Public Sub SetProperty(SchemaName As String, Value As Object)
            Att.Cid = CStr(Value)
        End Sub
    End Class

    Public Class Inspectors
        Inherits ItemList(Of Inspector)
        Public Event NewInspector(Inspector As Inspector)

        Friend Sub Open(i As Inspector)
            List.Add(i)
            RaiseEvent NewInspector(i)
        End Sub
    End Class

    ' A plain window with the item's Subject, To, attachment names and body, re-read twice a second.
    Public Class Inspector
        Public ReadOnly Property CurrentItem As Object
        Friend ReadOnly Form As New Form With {.Width = 1000, .Height = 650}
        Private ReadOnly Head As New TextBox With {.Dock = DockStyle.Top, .Multiline = True, .ReadOnly = True, .Height = 60}
        Private ReadOnly Body As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
        Private WithEvents Tick As New Timer With {.Interval = 500, .Enabled = True}
        Private Shown As String

        Friend Sub New(item As MailItem)
            CurrentItem = item
            Form.Controls.Add(Body)
            Form.Controls.Add(Head)
            Refresh()
            AddHandler Form.FormClosed, Sub()
                                            Tick.Dispose()
                                            item.App.Inspectors.List.Remove(Me)
                                            item.Insp = Nothing
                                        End Sub
        End Sub

        Private Sub Refresh() Handles Tick.Tick
            Dim m As MailItem = CurrentItem
            Dim h = "Subject: " & m.Subject & vbCrLf & "To: " & m.To & vbCrLf & "Attachments: " &
                String.Join("; ", m.Atts.List.Select(Function(a) a.FileName))
            If h & vbLf & m.HTMLBody = Shown Then Return
            Shown = h & vbLf & m.HTMLBody
            Form.Text = m.Subject
            Head.Text = h
            Body.Text = (m.HTMLBody & "").Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools

    Public Class CustomTaskPaneCollection
        ''' <summary>
        ''' The pane is not kept in this collection, and window must be an Inspector, whereas Office
        ''' also accepts an Outlook Explorer window.
        ''' </summary>
        Public Function Add(control As UserControl, title As String, window As Object) As CustomTaskPane
            Return New CustomTaskPane(control, title, window)
        End Function
    End Class

    ' A titled panel that Visible = True docks on the right of the inspector's window.
    Public Class CustomTaskPane
        Public ReadOnly Property Control As UserControl
        Private ReadOnly Pane As New Panel With {.Dock = DockStyle.Right, .Visible = False}
        Private ReadOnly Host As Form
        Private Shown As Boolean

        Friend Sub New(c As UserControl, title As String, window As Interop.Outlook.Inspector)
            Control = c
            Host = window.Form
            Pane.Width = c.Width
            c.Dock = DockStyle.Fill
            Pane.Controls.Add(c)
            Pane.Controls.Add(New Label With {.Text = title, .Dock = DockStyle.Top})
        End Sub

        Public Property Visible As Boolean
            Get
                Return Shown
            End Get
            Set(value As Boolean)
                If value AndAlso Pane.Parent Is Nothing Then Host.Controls.Add(Pane)
                Shown = value
                Pane.Visible = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return Pane.Width
            End Get
            Set(value As Integer)
                Pane.Width = value
            End Set
        End Property
    End Class

End Namespace
