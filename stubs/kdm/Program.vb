' Stand-in for the maker's KDM server: its command line (serve, outbox, mode, phone).
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("kdm serve PORT DATADIR | outbox DATADIR | mode DATADIR EMAIL MODE | phone DATADIR PNG EMAIL")
            Return 2
        End If
        Dim s As New Server(args(If(args(0) = "serve", 2, 1)))
        Select Case args(0)
            Case "serve"
                s.Start(CInt(args(1)))
                Console.WriteLine("KDM stand-in on http://127.0.0.1:" & args(1) & "/")
                If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
                s.Stop()
            Case "outbox"
                Console.Write(s.Outbox())
            Case "mode"
                Dim secret = s.SetMode(args(2), args(3))
                If secret <> "" Then Console.WriteLine(secret)
            Case "phone"
                Dim ok = s.Phone(args(2), args(3))
                Console.WriteLine(If(ok, "signed and sent", "no readable QR for this phone"))
                Return If(ok, 0, 1)
        End Select
        Return 0
    End Function
End Module
