''' <summary>
''' Runs handleClient's messages against the AvaTax side of the gateway server that GatewayFixture
''' starts once for the class. The constructor runs before every test, choosing Avalara AvaTax and
''' rewriting AvaTaxSettings.xml, so each test starts from the same accounts.
''' </summary>
Public Class AvaTaxTests
    Implements IClassFixture(Of GatewayFixture)

    ' COMP has the gateway account's credentials, SHOP has none.
    Public Sub New()
        GatewayFixture.UseGateway("Avalara AvaTax", "AvaTaxSettings.xml",
            "<AvaTaxData><AvaTaxSettings><CompanyID>COMP</CompanyID><AccountID>1100</AccountID><LicenseKey>KEY</LicenseKey><NoInvoice>N</NoInvoice></AvaTaxSettings>" +
            "<AvaTaxSettings><CompanyID>SHOP</CompanyID><AccountID></AccountID><LicenseKey></LicenseKey><NoInvoice>N</NoInvoice></AvaTaxSettings></AvaTaxData>")
    End Sub

    <Fact>
    Public Sub PingAnswersWhetherTheCompanyHasCredentials()
        Assert.StartsWith("0~200~", GatewayFixture.Send(New handleClient, "COMP~PING~"))
        Assert.StartsWith("-1~401~", GatewayFixture.Send(New handleClient, "SHOP~PING~"))
        Assert.Equal("-1~0~", GatewayFixture.SendUnreachable("COMP~PING~"))
    End Sub

    ' Ships from FL (6%) to NY (4%).
    <Theory>
    <InlineData("19.99", "15.01", "5", "", "0~1.2")>
    <InlineData("19.99", "15.01", "", "", "0~1.4")>
    <InlineData("-19.99", "-15.01", "0", "", "0~-1.4")>
    <InlineData("19.99", "15.01", "5", "STORE1", "0~1.8")>
    Public Sub SaleAnswersTheGatewaysTax(ByVal Amount1 As String, ByVal Amount2 As String, ByVal Discount As String, ByVal ReportingLocation As String, ByVal Expected As String)
        ' The reporting location is read from a file named after the company in the working
        ' folder, and Finally deletes it so the next case runs without one.
        Dim ReportingLocationFile As String = IO.Path.Combine(IO.Directory.GetCurrentDirectory(), "COMPReportingLocation.txt")
        If ReportingLocation <> "" Then IO.File.WriteAllText(ReportingLocationFile, ReportingLocation)
        Try
            Dim Session As New handleClient
            Assert.Equal("0", GatewayFixture.Send(Session, "COMP~HEADER~C1~PO1~1 Main St~~Tampa~FL~33601~US~2 Elm St~~Albany~NY~12207~US~SalesInvoice~Sale~INV1~~"))
            Assert.Equal("0", GatewayFixture.Send(Session, "COMP~LINE~1~" + Amount1 + "~P0000000~SKU1~Widget~Y~"))
            Assert.Equal("0", GatewayFixture.Send(Session, "COMP~LINE~1~" + Amount2 + "~P0000000~SKU2~Gadget~Y~"))
            ' Both amounts add up to 35.00 at NY's 4%. A 5 discount gives 30.00 × 0.04 = 1.20; an
            ' empty discount counts as 0 and gives 1.40; negative amounts give -1.40. With STORE1
            ' the answer 1.80 is 30.00 × 6%, FL's rate, so the reporting location makes FL's rate
            ' the one applied.
            Assert.Equal(Expected, GatewayFixture.Send(Session, "COMP~COMMIT~" + Discount + "~"))
        Finally
            IO.File.Delete(ReportingLocationFile)
        End Try
    End Sub

    <Fact>
    Public Sub SaleTheGatewayRefusesAnswersFailure()
        Dim Session As New handleClient
        Assert.Equal("0", GatewayFixture.Send(Session, "SHOP~HEADER~C1~PO1~1 Main St~~Tampa~FL~33601~US~2 Elm St~~Albany~NY~12207~US~SalesInvoice~Sale~INV1~~"))
        Assert.Equal("0", GatewayFixture.Send(Session, "SHOP~LINE~1~19.99~P0000000~SKU1~Widget~Y~"))
        ' SHOP's empty account ID and license key get a 401 from the gateway, and a refused COMMIT
        ' answers -1 with a tax of 0.0.
        Assert.Equal("-1~0.0", GatewayFixture.Send(Session, "SHOP~COMMIT~0~"))
    End Sub

    <Fact>
    Public Sub AddressAnswersTheNormalisedAddress()
        ' The country comes back upper-cased too ("us" becomes "US"), since the gateway trims and
        ' upper-cases every field it resolves.
        Assert.Equal("0~1 MAIN ST~APT 2~TAMPA~FL~33601~US~", GatewayFixture.Send(New handleClient, "COMP~ADDRESS~~ 1 Main St ~Apt 2~tampa ~fl~33601~us~"))
    End Sub

End Class
