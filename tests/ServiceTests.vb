' AppConfig keeps its files in the program's base folder, which all test classes share.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests the TCP service end to end, and AppConfig's settings files, each test writing the real
''' files in the base folder.
''' </summary>
Public Class ServiceTests

    Private ReadOnly BaseFolder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Reads one reply frame. Once five bytes have come, characters 2 to 5 give the body length,
    ''' and reading goes on until head and body are both in; for example, 100010 is head 10001 and
    ''' body 0.
    ''' </summary>
    Private Function ReadFrame(ByVal Stream As IO.Stream) As String
        Dim Buffer(9999) As Byte
        Dim Got As Integer = 0
        Dim Length As Integer = 0
        While Got < 5 + Length
            Got += Stream.Read(Buffer, Got, 5 + Length - Got)
            If Got >= 5 Then Length = CInt(Text.Encoding.ASCII.GetString(Buffer, 1, 4))
        End While
        Return Text.Encoding.ASCII.GetString(Buffer, 0, Got)
    End Function

    <Fact>
    Public Sub ServiceAnswersFramedMessagesOnOneConnection()
        Dim TaxConfig As New AppConfig
        TaxConfig.SetSalesTaxGateway("Avalara AvaTax")
        ' Port 0 lets the system pick a free port, which is then read back from the listener's
        ' LocalEndpoint.
        TaxConfig.SetPortnumber("0")
        TaxConfig.SaveSettings()

        Dim Listener As Net.Sockets.TcpListener = TaxService.StartService(False, False)
        Try
            Using Client As New Net.Sockets.TcpClient("127.0.0.1", CType(Listener.LocalEndpoint, Net.IPEndPoint).Port)
                Dim Stream As IO.Stream = Client.GetStream()
                ' 10029 is the frame head: 29 is the length of the body that follows it.
                Dim Header As Byte() = Text.Encoding.ASCII.GetBytes("10029COMP~HEADER~C1~PO1~1 Main St~")
                Stream.Write(Header, 0, Header.Length)
                Assert.Equal("100010", ReadFrame(Stream))

                Dim Unknown As Byte() = Text.Encoding.ASCII.GetBytes("10010COMP~NOPE~")
                Stream.Write(Unknown, 0, Unknown.Length)
                ' An unknown command sent on the same connection gets a 37-character cancelled
                ' error reply, showing that one open connection and its handleClient serve both
                ' frames.
                Assert.Equal("10037cancelled~~error~Communication Error~", ReadFrame(Stream))
            End Using
        Finally
            ' Stopping the listener makes AcceptTcpClient throw in the service's accept loop,
            ' which then exits.
            Listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenWithDefaultsAndReadBack()
        IO.File.Delete(BaseFolder + "JaltaTor.ini")

        Dim TaxConfig As New AppConfig
        TaxConfig.GetSettings()
        ' With no ini file, GetSettings writes the defaults; carriage returns are stripped so the
        ' check doesn't depend on the line endings used.
        Assert.Equal("SalesTaxGateway=Avalara AvaTax" + vbLf + "Portnumber=9700" + vbLf, IO.File.ReadAllText(BaseFolder + "JaltaTor.ini").Replace(vbCr, ""))
        Assert.Equal("9700", TaxConfig.GetPortnumber())

        TaxConfig.SetSalesTaxGateway("AccurateTax")
        TaxConfig.SetPortnumber("9800")
        TaxConfig.SaveSettings()

        Dim ReadBack As New AppConfig
        ReadBack.GetSettings()
        Assert.Equal("AccurateTax", ReadBack.GetSalesTaxGateway())
        Assert.Equal("9800", ReadBack.GetPortnumber())
    End Sub

    <Fact>
    Public Sub GatewayCredentialsAreWrittenWithDefaultsAndReadBack()
        Dim TaxConfig As New AppConfig

        For Each Gateway As String In {"AvaTax", "AccurateTax"}
            Dim FilePath As String = BaseFolder + Gateway + "Settings.xml"
            IO.File.Delete(FilePath)

            Dim Defaults As New DataSet
            ' With the file deleted, reading writes a default file holding one row.
            If Gateway = "AvaTax" Then TaxConfig.GetAvaTaxDataSet(Defaults) Else TaxConfig.GetAcurateTaxDataSet(Defaults)
            Assert.True(IO.File.Exists(FilePath))
            Assert.Equal(1, Defaults.Tables(0).Rows.Count)

            Dim Saved As New DataSet
            Saved.Tables.Add("Settings").Columns.Add("CompanyID")
            Saved.Tables(0).Columns.Add("LicenseKey")
            Saved.Tables(0).Rows.Add("COMP", "KEY1")
            Saved.Tables(0).Rows.Add("SHOP", "KEY2")
            If Gateway = "AvaTax" Then TaxConfig.SaveAvaTaxDataSet(Saved) Else TaxConfig.SaveAcurateTaxDataSet(Saved)

            Dim ReadBack As New DataSet
            If Gateway = "AvaTax" Then TaxConfig.GetAvaTaxDataSet(ReadBack) Else TaxConfig.GetAcurateTaxDataSet(ReadBack)
            Assert.Equal(2, ReadBack.Tables(0).Rows.Count)
            ' The two saved rows replace the default row and come back in the order they were
            ' added.
            Assert.Equal("KEY2", ReadBack.Tables(0).Rows(1)("LicenseKey"))
            IO.File.Delete(FilePath)
        Next
    End Sub

End Class
