' Stand-in for Ably realtime (IO.Ably; the service can't be reached here): a channel is the folder
' <temp>/ably-standin/<channel>, a message the file <UtcTicks>-<Guid>.msg: first line the name, the rest the data.
Imports System.IO
Imports System.Threading

Namespace IO.Ably
    Public Class Message
        Public Property Name As String
        Public Property Data As Object
    End Class

    Public Class AblyRealtime
        Public ReadOnly Property Connection As New Realtime.Connection
        Public ReadOnly Property Channels As New Realtime.RealtimeChannels With {.context = SynchronizationContext.Current}
        ''' <summary>
        ''' The key is ignored and nothing connects, unlike Ably, which authenticates with the key
        ''' against its service.
        ''' </summary>
        Public Sub New(key As String)
        End Sub
    End Class
End Namespace

Namespace IO.Ably.Realtime
    Public Enum ConnectionEvent
        Connected
    End Enum

    Public Class ConnectionStateChange
    End Class

    Public Class Connection
        ' Always connected: the handler is called at once.
        Public Sub [On](connectionEvent As ConnectionEvent, handler As Action(Of ConnectionStateChange))
            handler(New ConnectionStateChange)
        End Sub
    End Class

    Public Class RealtimeChannels
        Friend context As SynchronizationContext
        Public Function [Get](name As String) As IRealtimeChannel
            Return New RealtimeChannel(name, context)
        End Function
    End Class

    Public Interface IRealtimeChannel
        Sub Subscribe(handler As Action(Of Message))
        Sub Unsubscribe()
        Sub Publish(name As String, data As Object)
    End Interface

    Friend Class RealtimeChannel
        Implements IRealtimeChannel
        Private ReadOnly folder As String, context As SynchronizationContext
        Private handler As Action(Of Message), timer As Timer, active As Boolean

        Public Sub New(name As String, context As SynchronizationContext)
            folder = Path.Combine(Path.GetTempPath(), "ably-standin", name)
            Me.context = context
        End Sub

        Public Sub Publish(name As String, data As Object) Implements IRealtimeChannel.Publish
            Dim file = Path.Combine(Directory.CreateDirectory(folder).FullName, DateTime.UtcNow.Ticks & "-" & Guid.NewGuid().ToString())
            ' Data is stored as its string form, so a subscriber always gets a String back, unlike
            ' Ably, which keeps binary and JSON data as their types.
            System.IO.File.WriteAllText(file & ".tmp", name & vbLf & Convert.ToString(data))
            System.IO.File.Move(file & ".tmp", file & ".msg")
        End Sub

        Public Sub Subscribe(handler As Action(Of Message)) Implements IRealtimeChannel.Subscribe
            ' A second Subscribe replaces the earlier handler, unlike Ably, which keeps every
            ' subscribed listener.
            Me.handler = handler
            active = True
            timer = New Timer(AddressOf Poll)
            timer.Change(0, Timeout.Infinite)
        End Sub

        Public Sub Unsubscribe() Implements IRealtimeChannel.Unsubscribe
            active = False
        End Sub

        ' Delivers oldest first, on the client's SynchronizationContext (if none, on this polling thread);
        ' the timer is armed again only after the files found have been handled.
        Private Sub Poll(state As Object)
            If Not active Then Return
            Dim files = Directory.GetFiles(Directory.CreateDirectory(folder).FullName, "*.msg")
            Array.Sort(files, StringComparer.Ordinal)
            If files.Length = 0 Then
                timer.Change(200, Timeout.Infinite)
            ElseIf context Is Nothing Then
                Deliver(files)
            Else
                context.Post(Sub(s) Deliver(files), Nothing)
            End If
        End Sub

        Private Sub Deliver(files As String())
            Try
                For Each file In files
                    If Not active Then Exit For
                    Dim text As String
                    Try
                        text = System.IO.File.ReadAllText(file)
                        System.IO.File.Delete(file)
                    Catch ex As IOException
                        Continue For
                    End Try
                    Dim i = (text & vbLf).IndexOf(vbLf)
                    handler(New Message With {.Name = text.Substring(0, i).TrimEnd(ChrW(13)), .Data = text.Substring(Math.Min(i + 1, text.Length))})
                Next
            Finally
                If active Then timer.Change(200, Timeout.Infinite)
            End Try
        End Sub
    End Class
End Namespace
