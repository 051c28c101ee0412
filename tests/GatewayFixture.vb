' Starts the gateway stand-in once in the test process, on a free port, and points the MSXML stand-in at it.
Public Class GatewayFixture
    Implements IDisposable

    Private ReadOnly Listener As Net.HttpListener

    Public Sub New()
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, Net.IPEndPoint).Port
        Probe.Stop()

        Listener = Gateway.GatewayServer.Start(Port)
        Environment.SetEnvironmentVariable("GATEWAY_URL", "http://127.0.0.1:" + CStr(Port))
    End Sub

    ' Frames the body as the service does, and returns the reply's body.
    Public Shared Function Send(ByVal Session As handleClient, ByVal Body As String, Optional ByVal LogStatus As Boolean = False) As String
        Return Mid(Session.ProcessClient("1" + Body.Length.ToString("D4") + Body, LogStatus, False), 6)
    End Function

    ' Sends the body while the gateway can't be reached: nothing listens on port 1.
    Public Shared Function SendUnreachable(ByVal Body As String) As String
        Dim GatewayURL As String = Environment.GetEnvironmentVariable("GATEWAY_URL")
        Environment.SetEnvironmentVariable("GATEWAY_URL", "http://127.0.0.1:1")
        Try
            Return Send(New handleClient, Body)
        Finally
            Environment.SetEnvironmentVariable("GATEWAY_URL", GatewayURL)
        End Try
    End Function

    Public Shared Sub UseGateway(ByVal SalesTaxGateway As String, ByVal SettingsFile As String, ByVal Settings As String)
        Dim TaxConfig As New AppConfig
        TaxConfig.SetSalesTaxGateway(SalesTaxGateway)
        TaxConfig.SetPortnumber("9700")
        TaxConfig.SaveSettings()
        IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + SettingsFile, Settings)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub

End Class
