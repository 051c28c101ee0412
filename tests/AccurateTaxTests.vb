''' <summary>
''' Runs handleClient's PING, HEADER/LINE/COMMIT and ADDRESS messages with AccurateTax as the
''' gateway, so its requests reach the gateway server that GatewayFixture starts once for the class.
''' xUnit builds a new instance for each test, so the constructor rewrites the gateway choice and
''' AccurateTaxSettings.xml before every test. Messages are company~command~fields, and the replies
''' are compared after GatewayFixture.Send has cut off their five-character frame head.
''' </summary>
Public Class AccurateTaxTests
    Implements IClassFixture(Of GatewayFixture)

    ' COMP has the gateway account's credentials, SHOP has none.
    Public Sub New()
        GatewayFixture.UseGateway("AccurateTax", "AccurateTaxSettings.xml",
            "<AcurateTaxData><AcurateTaxSettings><CompanyID>COMP</CompanyID><LicenseKey>SECRETKEY</LicenseKey><Checksum>SECRETSUM</Checksum></AcurateTaxSettings>" +
            "<AcurateTaxSettings><CompanyID>SHOP</CompanyID><LicenseKey></LicenseKey><Checksum></Checksum></AcurateTaxSettings></AcurateTaxData>")
    End Sub

    <Fact>
    Public Sub PingAnswersWhetherTheCompanyHasCredentials()
        Assert.Equal("0~True~", GatewayFixture.Send(New handleClient, "COMP~PING~"))
        ' SHOP's empty license key and checksum make the gateway answer an error, and an
        ' unreachable gateway gives the same -1~False~, so this reply doesn't tell the two cases
        ' apart.
        Assert.Equal("-1~False~", GatewayFixture.Send(New handleClient, "SHOP~PING~"))
        Assert.Equal("-1~False~", GatewayFixture.SendUnreachable("COMP~PING~"))
    End Sub

    ' To FL (6%): the discount and freight at the general rate, 0.30; the FOOD item at the food rate (1%), 1.00.
    <Fact>
    Public Sub SaleAnswersTheGatewaysTaxAndLogsMaskedCredentials()
        Dim LogFile As String = AppDomain.CurrentDomain.BaseDirectory + "JaltaTor.log"
        IO.File.Delete(LogFile)

        Dim Session As New handleClient
        Assert.Equal("0", GatewayFixture.Send(Session, "COMP~HEADER~C1~PO1~1 Main St~~Tampa~FL~33601~US~2 Elm St~~Miami~FL~33101~US~SalesInvoice~Sale~INV1~~", True))
        Assert.Equal("0", GatewayFixture.Send(Session, "COMP~LINE~2~100.00~FOOD~SKU1~Bread~Y~", True))
        Assert.Equal("0", GatewayFixture.Send(Session, "COMP~LINE~1~10.00~FR020100~FREIGHT~Freight~Y~", True))
        ' The COMMIT reply is the gateway's general and food amounts added, 0.30 + 1.00 = 1.30,
        ' written as 1.3; a food part of 1.00 at 1% means the two-unit line's 100.00 reached the
        ' gateway as its line total, not as a unit price.
        Assert.Equal("0~1.3", GatewayFixture.Send(Session, "COMP~COMMIT~5.00~", True))

        Dim Log As String = IO.File.ReadAllText(LogFile)
        Assert.Contains("<licensekey>****</licensekey><checksum>****</checksum>", Log)
        Assert.DoesNotContain("SECRET", Log)
    End Sub

    ' A line with an empty or zero quantity goes to the gateway as one unit at the line's amount.
    <Fact>
    Public Sub LineWithoutQuantityIsSentAsOneUnit()
        Dim LogFile As String = AppDomain.CurrentDomain.BaseDirectory + "JaltaTor.log"
        IO.File.Delete(LogFile)

        Dim Session As New handleClient
        Assert.Equal("0", GatewayFixture.Send(Session, "COMP~HEADER~C1~PO1~1 Main St~~Tampa~FL~33601~US~2 Elm St~~Miami~FL~33101~US~SalesInvoice~Sale~INV1~~"))
        Assert.Equal("0", GatewayFixture.Send(Session, "COMP~LINE~~10.00~P0000000~SKU1~Jam~Y~"))
        Assert.Equal("0", GatewayFixture.Send(Session, "COMP~LINE~0~10.00~P0000000~SKU2~Tea~Y~", True))
        ' Two 10.00 lines at FL's 6% with no discount give 20.00 × 0.06 = 1.20, answered as 1.2.
        Assert.Equal("0~1.2", GatewayFixture.Send(Session, "COMP~COMMIT~0~"))

        Assert.Contains("<sku>SKU2</sku><taxType><matrix_sku>P0000000</matrix_sku></taxType><price>10</price><qty>1.00</qty>", IO.File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub AddressAnswersTheNormalisedAddressWithZip4()
        Assert.Equal("0~1 MAIN ST~APT 2~TAMPA~FL~32000-1234~US~", GatewayFixture.Send(New handleClient, "COMP~ADDRESS~~ 1 Main St ~Apt 2~tampa ~fl~32000-1234~US~"))
    End Sub

End Class
