''' <summary>
''' Starts the tax service: listens on the port in JaltaTor.ini and gives each connection its own handleClient.
''' The words "log" and "sandbox" on the command line turn on logging and the gateway's sandbox.
''' </summary>
Public Module TaxService

    Sub Main(ByVal args As String())

        Dim Listener As Net.Sockets.TcpListener = StartService(args.Contains("log"), args.Contains("sandbox"))

        Console.WriteLine("JaltaTor listening on " + Listener.LocalEndpoint.ToString())

        Threading.Thread.Sleep(Threading.Timeout.Infinite)

    End Sub

    Public Function StartService(ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As Net.Sockets.TcpListener

        Dim TaxConfig As New AppConfig
        TaxConfig.GetSettings()

        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Any, CInt(TaxConfig.GetPortnumber()))
        Listener.Start()

        Dim Acceptor As New Threading.Thread(Sub() AcceptClients(Listener, LogStatus, SandboxStatus))
        Acceptor.IsBackground = True
        Acceptor.Start()

        Return Listener

    End Function

    ' Runs until the listener is stopped.
    Private Sub AcceptClients(ByVal Listener As Net.Sockets.TcpListener, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean)

        Do
            Dim Client As Net.Sockets.TcpClient
            Try
                Client = Listener.AcceptTcpClient()
            Catch ex As Exception
                Exit Do
            End Try

            Dim Worker As New Threading.Thread(Sub() ServeClient(Client, LogStatus, SandboxStatus))
            Worker.IsBackground = True
            Worker.Start()
        Loop

    End Sub

    ' Every message of one connection goes to the same handleClient, which keeps the sale between HEADER, LINE and COMMIT.
    Private Sub ServeClient(ByVal Client As Net.Sockets.TcpClient, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean)

        Dim Session As New handleClient

        Try
            Using Client
                Dim Stream As Net.Sockets.NetworkStream = Client.GetStream()
                Do
                    ' A frame: "1", the body's length in 4 digits, then the body.
                    Dim FrameHead As String = ReadChars(Stream, 5)
                    If FrameHead Is Nothing Then Exit Do

                    Dim FrameBody As String = ReadChars(Stream, CInt(Mid(FrameHead, 2)))
                    If FrameBody Is Nothing Then Exit Do

                    Dim Reply As Byte() = Text.Encoding.ASCII.GetBytes(Session.ProcessClient(FrameHead + FrameBody, LogStatus, SandboxStatus))
                    Stream.Write(Reply, 0, Reply.Length)
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("Connection ended: " + ex.Message)
        End Try

    End Sub

    ' Returns Nothing when the client closes before Count characters have come.
    Private Function ReadChars(ByVal Stream As IO.Stream, ByVal Count As Integer) As String

        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0

        While Done < Count
            Dim Got As Integer = Stream.Read(Buffer, Done, Count - Done)
            If Got = 0 Then Return Nothing
            Done += Got
        End While

        Return Text.Encoding.ASCII.GetString(Buffer)

    End Function

End Module
