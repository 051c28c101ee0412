Imports System.IO

''' <summary>
''' Turns tilde-delimited requests into calls to one of two sales tax gateways and returns
''' tilde-delimited replies. A tax quote is built across several calls on the same instance. A
''' HEADER request starts the body in strJSONBody and resets the running totals, each LINE request
''' appends one item, and COMMIT closes the body, sends it and returns the tax. ADDRESS requests,
''' and PING requests for the second gateway, also overwrite strJSONBody, so they must not fall
''' between a HEADER and its COMMIT on the same instance.
''' </summary>
Public Class handleClient

    ''' <summary>
    ''' Refilled through AppConfig.GetAvaTaxDataSet before each use. In table 0, column 0 is matched
    ''' against the company code, columns 1 and 2 give the user name and password for basic
    ''' authentication, and column 3 is the sandbox flag that AvaTaxBuildHeader reads.
    ''' </summary>
    Dim AvaTaxDataSet As New DataSet
    ''' <summary>
    ''' Refilled through AppConfig.GetAcurateTaxDataSet before each use. In table 0, column 0 is
    ''' matched against the company code, and columns 1 and 2 give the license key and checksum
    ''' written into the auth element of each XML request.
    ''' </summary>
    Dim AcurateTaxDataSet As New DataSet
    Dim PiConnectDataSet As New DataSet
    Dim ChargeItProDataSet As New DataSet

    ''' <summary>
    ''' Holds the outgoing request body between calls. Despite the name, it holds JSON for the
    ''' AvaTax methods and XML for the AcurateTax methods. A header method starts it, line methods
    ''' append to it, and the commit methods close and send it.
    ''' </summary>
    Dim strJSONBody As String
    ''' <summary>
    ''' Counts the lines added since the last header. AvaTaxBuildLine uses it as the line number it
    ''' sends and to decide whether a comma must come before the next line object.
    ''' </summary>
    Dim LineNumber As Integer
    ''' <summary>
    ''' Running sum of line amounts since the last header. A negative total makes both commit
    ''' methods report negative tax, and in AvaTaxCommit it also turns a SalesInvoice into a
    ''' ReturnInvoice. For the second gateway it leaves out freight and includes the negated
    ''' discount.
    ''' </summary>
    Dim TotalAmount As Double
    ''' <summary>
    ''' Raw amount text of the last freight line seen by AcurateTaxBuildLine. AcurateTaxBuildHeader
    ''' resets it to "0.00", so an order without freight still sends a numeric shipping price.
    ''' </summary>
    Dim FreightAmount As String
    ''' <summary>
    ''' Tax code of that freight line, sent as the shipping matrix_sku. It stays empty when no
    ''' freight line arrives.
    ''' </summary>
    Dim FreightCode As String

    ''' <summary>
    ''' Class-level counter shared by both header methods, for the entity-code space search and the
    ''' configuration scan. The methods that need their own counter declare a local one instead.
    ''' </summary>
    Dim iLoop As Integer
    ''' <summary>
    ''' Base hosts for the first gateway. AvaTaxCommit, AvaTaxAddress and AvaTaxPing choose the
    ''' sandbox host when SandboxStatus is true and append the API path.
    ''' </summary>
    Dim AvaTaxSandboxURL = "https://sandbox-rest.avatax.com"
    Dim AvaTaxLiveURL = "https://rest.avatax.com"
    ''' <summary>
    ''' The second gateway has a single endpoint. Every AcurateTax request posts here whatever
    ''' SandboxStatus is; SandboxStatus only changes the commit flag in AcurateTaxBuildHeader.
    ''' </summary>
    Dim AcurateTaxLiveURL = "https://us1.accuratetax.com/service.php"
    ''' <summary>
    ''' Dispatches one framed request. Field 1 of the body selects the operation by a
    ''' case-insensitive match on PING, HEADER, LINE, COMMIT or ADDRESS. The configured gateway name
    ''' selects which family of methods handles it. An unrecognised gateway or operation leaves the
    ''' default cancellation reply in place, so the caller still gets a framed string.
    ''' </summary>
    Public Function ProcessClient(ByVal MsgStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        ' A new AppConfig is created and loaded for every request, and its gateway name is
        ' compared case-insensitively against the two names below.
        Dim TaxConfig As New AppConfig
        TaxConfig.GetSettings()
        Dim SalesTaxGateway As String = TaxConfig.GetSalesTaxGateway()

        Dim ReplyStr As String = ""
        Dim ReplyLength As String

        Dim MessageCode As String
        Dim MessageBody As String
        Dim RequestMessageCode As String

        ' Skips the first five characters. In what remains, fields are separated by "~": field 0
        ' is the company code and field 1 the operation, so "12345ABC~PING" yields the body
        ' "ABC~PING". A message of five characters or fewer gives an empty body, which matches no
        ' operation.
        MessageBody = Mid(MsgStr, 6, MsgStr.Length)
        ' This is the reply sent when neither gateway block below handles the request.
        ReplyStr = "cancelled~~error~Communication Error~"
        RequestMessageCode = DPGetResult(MessageBody, 1)

        ' The two gateway blocks are separate Ifs, but a single gateway name can match at most one
        ' of them, so at most one handler runs.
        If StrComp(SalesTaxGateway, "Avalara AvaTax", vbTextCompare) = 0 Then
            If StrComp(RequestMessageCode, "PING", vbTextCompare) = 0 Then
                ' A ping carries only the company code in field 0, which selects the credentials
                ' to test.
                ReplyStr = AvaTaxPing(MessageBody, LogStatus, SandboxStatus)
            ElseIf StrComp(RequestMessageCode, "HEADER", vbTextCompare) = 0 Then
                ReplyStr = AvaTaxBuildHeader(MessageBody, LogStatus, SandboxStatus)
            ElseIf StrComp(RequestMessageCode, "LINE", vbTextCompare) = 0 Then
                ReplyStr = AvaTaxBuildLine(MessageBody, LogStatus, SandboxStatus)
            ElseIf StrComp(RequestMessageCode, "COMMIT", vbTextCompare) = 0 Then
                ReplyStr = AvaTaxCommit(MessageBody, LogStatus, SandboxStatus)
            ElseIf StrComp(RequestMessageCode, "ADDRESS", vbTextCompare) = 0 Then
                ReplyStr = AvaTaxAddress(MessageBody, LogStatus, SandboxStatus)
            End If
        End If

        If StrComp(SalesTaxGateway, "AccurateTax", vbTextCompare) = 0 Then
            If StrComp(RequestMessageCode, "PING", vbTextCompare) = 0 Then
                ReplyStr = AcurateTaxPing(MessageBody, LogStatus, SandboxStatus)
            ElseIf StrComp(RequestMessageCode, "HEADER", vbTextCompare) = 0 Then
                ReplyStr = AcurateTaxBuildHeader(MessageBody, LogStatus, SandboxStatus)
            ElseIf StrComp(RequestMessageCode, "LINE", vbTextCompare) = 0 Then
                ReplyStr = AcurateTaxBuildLine(MessageBody, LogStatus, SandboxStatus)
            ElseIf StrComp(RequestMessageCode, "COMMIT", vbTextCompare) = 0 Then
                ReplyStr = AcurateTaxCommit(MessageBody, LogStatus, SandboxStatus)
            ElseIf StrComp(RequestMessageCode, "ADDRESS", vbTextCompare) = 0 Then
                ReplyStr = AcurateTaxAddress(MessageBody, LogStatus, SandboxStatus)
            End If
        End If

        ' Frames the reply as "1", then the reply length padded to at least four digits, then the
        ' reply itself. For example, "0~1.25" (6 characters) goes out as "100060~1.25". A reply
        ' longer than 9999 characters gets a wider length field.
        ReplyLength = ReplyStr.Length.ToString("D4")
        ReplyStr = "1" + ReplyLength + ReplyStr

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Starts an AvaTax transaction body from a HEADER message. Fields: 0 company code, 2 customer,
    ''' 3 purchase order, 4-9 ship-from line1, line2, city, state, zip and country, 10-15 the same
    ''' for ship-to, 16 document type, 17 description, 18 document code, 19 entity use code, 20
    ''' order date. The body is left open at the lines array for AvaTaxBuildLine and AvaTaxCommit to
    ''' finish. The method returns "0" when it completes.
    ''' </summary>
    Public Function AvaTaxBuildHeader(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        Dim TodaysDate As Date = Date.Now
        Dim CurrentLocalDateString As String = TodaysDate.ToString("yyyy-MM-dd")

        Dim CompanyCode As String
        Dim CustomerNumber As String
        Dim PurchaseOrderNo As String
        Dim ShipFromLine1 As String
        Dim ShipFromLine2 As String
        Dim ShipFromCity As String
        Dim ShipFromState As String
        Dim ShipFromZip As String
        Dim ShipFromCountry As String
        Dim ShipToLine1 As String
        Dim ShipToLine2 As String
        Dim ShipToCity As String
        Dim ShipToState As String
        Dim ShipToZip As String
        Dim ShipToCountry As String
        Dim SalesType As String
        Dim OrderNo As String
        Dim Description As String
        Dim EntityUseCode As String
        Dim OrderDateString As String

        Dim TaxConfig As New AppConfig

        CompanyCode = DPGetResult(MessageStr, 0)
        CustomerNumber = DPGetResult(MessageStr, 2)
        PurchaseOrderNo = DPGetResult(MessageStr, 3)
        ' Double quotes are removed from the free-text fields because each value is placed between
        ' JSON quotes by plain concatenation. State, zip, country, customer, document code and
        ' entity code are inserted exactly as received.
        PurchaseOrderNo = PurchaseOrderNo.Replace(Chr(34), "")
        ShipFromLine1 = DPGetResult(MessageStr, 4)
        ShipFromLine1 = ShipFromLine1.Replace(Chr(34), "")
        ShipFromLine2 = DPGetResult(MessageStr, 5)
        ShipFromLine2 = ShipFromLine2.Replace(Chr(34), "")
        ShipFromCity = DPGetResult(MessageStr, 6)
        ShipFromCity = ShipFromCity.Replace(Chr(34), "")

        ShipFromState = DPGetResult(MessageStr, 7)
        ShipFromZip = DPGetResult(MessageStr, 8)
        ShipFromCountry = DPGetResult(MessageStr, 9)
        ShipToLine1 = DPGetResult(MessageStr, 10)
        ShipToLine1 = ShipToLine1.Replace(Chr(34), "")
        ShipToLine2 = DPGetResult(MessageStr, 11)
        ShipToLine2 = ShipToLine2.Replace(Chr(34), "")
        ShipToCity = DPGetResult(MessageStr, 12)
        ShipToCity = ShipToCity.Replace(Chr(34), "")
        ShipToState = DPGetResult(MessageStr, 13)
        ShipToZip = DPGetResult(MessageStr, 14)
        ShipToCountry = DPGetResult(MessageStr, 15)
        SalesType = DPGetResult(MessageStr, 16)
        Description = DPGetResult(MessageStr, 17)
        Description = Description.Replace(Chr(34), "")
        OrderNo = DPGetResult(MessageStr, 18)
        EntityUseCode = DPGetResult(MessageStr, 19)
        OrderDateString = DPGetResult(MessageStr, 20)

        ' The order date is read with the month at positions 1-2, the day at 4-5 and the year at
        ' 7-10, as in MM/DD/YYYY, and is rearranged to YYYY-MM-DD. Positions 3 and 6 are ignored,
        ' so any separator character works. An empty field uses today's local date.
        If Len(OrderDateString) > 0 Then
            OrderDateString = Mid(OrderDateString, 7, 4) + "-" + Mid(OrderDateString, 1, 2) + "-" + Mid(OrderDateString, 4, 2)
        Else
            OrderDateString = CurrentLocalDateString
        End If

        ' Keeps only the text before the first space, so "AB some label" sends the entity use code
        ' "AB".
        If Len(EntityUseCode) > 0 Then
            iLoop = InStr(EntityUseCode, " ")
            If iLoop > 0 Then
                EntityUseCode = Mid(EntityUseCode, 1, iLoop - 1)
            End If
        End If

        ' These defaults are applied after parsing. A DEFAULT company code also decides which
        ' address files and configuration row are used below.
        If Len(CompanyCode) = 0 Then CompanyCode = "DEFAULT"
        If Len(ShipFromCountry) = 0 Then ShipFromCountry = "US"
        If Len(ShipToCountry) = 0 Then ShipToCountry = "US"

        Dim FromAddressesFilePath As String
        Dim FromAddressesLine As String
        Dim AddressBookArray As String()

        ' The file name is the company code followed by a fixed suffix, resolved against the
        ' current directory. The file is read only when that path stays inside the directory.
        FromAddressesFilePath = CompanyCode + "FromAddresses.txt"

        If IsInsideWorkingFolder(FromAddressesFilePath) AndAlso File.Exists(FromAddressesFilePath) Then

            ' Each line holds state,line1,line2,city,state,zip,country. When column 0 matches the
            ' ship-to state (ignoring case), the ship-from address is replaced. The loop does not
            ' stop at a match, so the last matching line wins. A matching line needs at least
            ' seven fields, or indexing it fails.
            For Each FromAddressesLine In File.ReadLines(FromAddressesFilePath)
                AddressBookArray = Split(FromAddressesLine, ",")
                If StrComp(AddressBookArray(0), ShipToState, vbTextCompare) = 0 Then
                    ShipFromLine1 = AddressBookArray(1)
                    ShipFromLine2 = AddressBookArray(2)
                    ShipFromCity = AddressBookArray(3)
                    ShipFromState = AddressBookArray(4)
                    ShipFromZip = AddressBookArray(5)
                    ShipFromCountry = AddressBookArray(6)
                End If
            Next

        End If

        Dim ReportingLocationFilePath As String
        Dim ReportingLocationCode As String
        Dim ReportingLocationLine As String

        ReportingLocationCode = ""

        ReportingLocationFilePath = CompanyCode + "ReportingLocation.txt"

        ' A non-empty reporting location code copies the ship-from address (after the address-book
        ' replacement above) over the ship-to address, and the code is added to the body. The file
        ' text is used without trimming.
        If IsInsideWorkingFolder(ReportingLocationFilePath) AndAlso File.Exists(ReportingLocationFilePath) Then

            ReportingLocationCode = File.ReadAllText(ReportingLocationFilePath)
            If Len(ReportingLocationCode) > 0 Then
                ShipToLine1 = ShipFromLine1
                ShipToLine2 = ShipFromLine2
                ShipToCity = ShipFromCity
                ShipToState = ShipFromState
                ShipToZip = ShipFromZip
                ShipToCountry = ShipFromCountry
            End If

        End If

        Dim SandboxFileContents As String
        Dim SandboxFlag As String

        SandboxFlag = "N"

        ' Scans every configuration row. The sandbox flag comes from column 3 of the last row
        ' whose trimmed column 0 equals the company code, ignoring case. With no matching row the
        ' flag stays "N".
        TaxConfig.GetAvaTaxDataSet(AvaTaxDataSet)
        For iLoop = 0 To AvaTaxDataSet.Tables(0).Rows.Count - 1
            If StrComp(CompanyCode, AvaTaxDataSet.Tables(0).Rows(iLoop).Item(0).TrimEnd, vbTextCompare) = 0 Then
                SandboxFlag = AvaTaxDataSet.Tables(0).Rows(iLoop).Item(3)
            End If
        Next

        ' A company flagged for sandbox always sends a SalesOrder, whatever field 16 says, and the
        ' commit flag below then makes it uncommitted. This check uses the configured flag, not
        ' the SandboxStatus argument.
        If StrComp(SandboxFlag, "Y", vbTextCompare) = 0 Then SalesType = "SalesOrder"

        ' The JSON is assembled by concatenation in a fixed key order. The date is the YYYY-MM-DD
        ' value produced above.
        strJSONBody = "{" + Chr(34) + "companyCode" + Chr(34) + ":" + Chr(34) + CompanyCode + Chr(34) + "," + Chr(34) + "date" + Chr(34) + ":" + Chr(34) + OrderDateString + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "customerCode" + Chr(34) + ":" + Chr(34) + CustomerNumber + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "entityUseCode" + Chr(34) + ":" + Chr(34) + EntityUseCode + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "purchaseOrderNo" + Chr(34) + ":" + Chr(34) + PurchaseOrderNo + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "addresses" + Chr(34) + ":" + "{" + Chr(34) + "shipFrom" + Chr(34) + ":" + "{" + Chr(34) + "line1" + Chr(34) + ":" + Chr(34) + ShipFromLine1 + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "line2" + Chr(34) + ":" + Chr(34) + ShipFromLine2 + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "city" + Chr(34) + ":" + Chr(34) + ShipFromCity + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "region" + Chr(34) + ":" + Chr(34) + ShipFromState + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "country" + Chr(34) + ":" + Chr(34) + ShipFromCountry + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "postalCode" + Chr(34) + ":" + Chr(34) + ShipFromZip + Chr(34) + "}" + ","

        strJSONBody = strJSONBody + Chr(34) + "shipTo" + Chr(34) + ":" + "{" + Chr(34) + "line1" + Chr(34) + ":" + Chr(34) + ShipToLine1 + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "line2" + Chr(34) + ":" + Chr(34) + ShipToLine2 + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "city" + Chr(34) + ":" + Chr(34) + ShipToCity + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "region" + Chr(34) + ":" + Chr(34) + ShipToState + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "country" + Chr(34) + ":" + Chr(34) + ShipToCountry + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "postalCode" + Chr(34) + ":" + Chr(34) + ShipToZip + Chr(34) + "}" + "}" + ","

        strJSONBody = strJSONBody + Chr(34) + "type" + Chr(34) + ":" + Chr(34) + SalesType + Chr(34) + ","

        ' reportingLocationCode is written only when the reporting location file supplied one.
        If Len(ReportingLocationCode) > 0 Then
            strJSONBody = strJSONBody + Chr(34) + "reportingLocationCode" + Chr(34) + ":" + Chr(34) + ReportingLocationCode + Chr(34) + ","
        End If

        ' A SalesOrder goes out with commit false. Every other document type, including an empty
        ' one, goes out with commit true.
        If StrComp(SalesType, "SalesOrder", vbTextCompare) = 0 Then
            strJSONBody = strJSONBody + Chr(34) + "commit" + Chr(34) + ":" + "false" + ","
        Else
            strJSONBody = strJSONBody + Chr(34) + "commit" + Chr(34) + ":" + "true" + ","
        End If

        ' The currency is always USD; no message field changes it.
        strJSONBody = strJSONBody + Chr(34) + "currencyCode" + Chr(34) + ":" + Chr(34) + "USD" + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "description" + Chr(34) + ":" + Chr(34) + Description + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "code" + Chr(34) + ":" + Chr(34) + OrderNo + Chr(34) + ","

        ' The body ends with an open lines array. AvaTaxBuildLine appends line objects, and
        ' AvaTaxCommit adds "]", the discount and the closing brace.
        strJSONBody = strJSONBody + Chr(34) + "lines" + Chr(34) + ":" + "["

        ' Reset here so that line numbering and the negative-total test in AvaTaxCommit count only
        ' the lines of this transaction.
        LineNumber = 0
        TotalAmount = 0.0

        Dim ReplyStr As String

        ReplyStr = "0"

        ' The JSON carries no credentials, because authentication travels in a request header, so
        ' it is logged without masking, unlike the XML bodies.
        If LogStatus Then WriteLog(MessageStr, strJSONBody)

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Appends one line object for a LINE message. Fields: 3 amount, 4 tax code, 5 item code, 6
    ''' description, 7 taxable flag (empty means "Y"). It must follow AvaTaxBuildHeader on the same
    ''' instance, because it extends the strJSONBody and LineNumber that the header set up.
    ''' </summary>
    Public Function AvaTaxBuildLine(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        Dim MessageReserved As String
        Dim MessageAmount As String
        Dim TaxCode As String
        Dim ProductID As String
        Dim Description As String
        Dim TaxableFlag As String

        MessageReserved = DPGetResult(MessageStr, 2)
        MessageAmount = DPGetResult(MessageStr, 3)
        TaxCode = DPGetResult(MessageStr, 4)
        ProductID = DPGetResult(MessageStr, 5)
        Description = DPGetResult(MessageStr, 6)
        Description = Description.Replace(Chr(34), "")
        TaxableFlag = DPGetResult(MessageStr, 7)
        If Len(TaxableFlag) = 0 Then
            TaxableFlag = "Y"
        End If

        ' A comma goes before every line object except the first, so the array stays valid JSON
        ' when lines arrive one call at a time.
        If LineNumber > 0 Then strJSONBody = strJSONBody + ","

        LineNumber = LineNumber + 1

        ' The parsed amount feeds only TotalAmount, and text that CDbl cannot parse counts as
        ' zero. For example, lines of 40 and -55 leave TotalAmount at -15, which AvaTaxCommit then
        ' treats as a return.
        Dim ItemAmount As String = ""
        Try
            ItemAmount = CDbl(MessageAmount)
        Catch ex As System.InvalidCastException
            ItemAmount = 0.0
        End Try

        ' The text held in ItemAmount is converted back to a number by VB when it is added to the
        ' Double total.
        TotalAmount += ItemAmount

        If StrComp(Description, "Freight", vbTextCompare) = 0 Then
            ItemAmount = CDbl(ItemAmount)
        End If

        ' Line numbers are sent as quoted strings: "1", "2" and so on.
        strJSONBody = strJSONBody + "{" + Chr(34) + "number" + Chr(34) + ":" + Chr(34) + CStr(LineNumber) + Chr(34) + ","

        ' The amount is inserted unquoted, straight from the raw field text. The body therefore
        ' carries the digits exactly as the caller sent them, not the parsed value.
        strJSONBody = strJSONBody + Chr(34) + "amount" + Chr(34) + ":" + MessageAmount + ","

        strJSONBody = strJSONBody + Chr(34) + "taxCode" + Chr(34) + ":" + Chr(34) + TaxCode + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "itemCode" + Chr(34) + ":" + Chr(34) + ProductID + Chr(34) + ","

        strJSONBody = strJSONBody + Chr(34) + "description" + Chr(34) + ":" + Chr(34) + Description + Chr(34) + ","

        ' Only an explicit "N" (any case) sends discounted false. "Y", an empty flag or any other
        ' value sends true.
        If StrComp(TaxableFlag, "N", vbTextCompare) = 0 Then
            strJSONBody = strJSONBody + Chr(34) + "discounted" + Chr(34) + ":" + "false" + "}"
        Else
            strJSONBody = strJSONBody + Chr(34) + "discounted" + Chr(34) + ":" + "true" + "}"
        End If

        Dim ReplyStr As String = "0"

        If LogStatus Then WriteLog(MessageStr, strJSONBody)

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Closes and sends the body built by AvaTaxBuildHeader and AvaTaxBuildLine. Field 2 of the
    ''' message is the document discount, and field 0 is the company code used to find credentials.
    ''' Returns "0~" plus the response's totalTax. Returns "-1~0.0" when the request fails, the
    ''' response is not a JSON object, or totalTax is missing.
    ''' </summary>
    Public Function AvaTaxCommit(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        Dim TaxConfig As New AppConfig

        Dim MessageAmount As String

        ' A negative running total turns an invoice into a return. The presence test ignores case,
        ' but Replace is case-sensitive and rewrites every occurrence of the exact text anywhere
        ' in the body.
        If InStr(strJSONBody, "SalesInvoice", vbTextCompare) > 0 Then
            If TotalAmount < 0 Then
                strJSONBody = strJSONBody.Replace("SalesInvoice", "ReturnInvoice")
            End If
        End If

        MessageAmount = DPGetResult(MessageStr, 2)
        ' An empty discount becomes 0, so the JSON number after "discount" is never blank.
        If Len(MessageAmount) = 0 Then MessageAmount = "0"

        ' Closes the lines array and appends the discount as an unquoted number before the final
        ' brace. A discount field of 5 produces ],"discount":5}.
        strJSONBody = strJSONBody + "]" + "," + Chr(34) + "discount" + Chr(34) + ":" + MessageAmount + "}"

        If LogStatus Then
            WriteLog(MessageStr, strJSONBody)
        End If

        Dim UserName As String
        Dim Password As String

        Dim AuthenticateString As String

        Dim RequestString As String

        Dim CompanyCode As String

        Dim ReplyTax As String
        Dim ReplyStr As String
        Dim ID As Integer

        ' The code is cut at the first NUL character and trailing spaces are trimmed. Unlike the
        ' header, an empty code is not replaced by DEFAULT here, so the lookup uses whatever
        ' arrived.
        CompanyCode = DPGetResult(MessageStr, 0)
        CompanyCode = TrimField(CompanyCode)

        ' get the user auth info from the xml
        UserName = ""
        Password = ""
        ' The last matching row supplies the user name and password. With no match both stay
        ' empty, and the encoded credential is just ":".
        TaxConfig.GetAvaTaxDataSet(AvaTaxDataSet)
        For ID = 0 To AvaTaxDataSet.Tables(0).Rows.Count - 1
            If StrComp(CompanyCode, AvaTaxDataSet.Tables(0).Rows(ID).Item(0).TrimEnd, vbTextCompare) = 0 Then
                UserName = AvaTaxDataSet.Tables(0).Rows(ID).Item(1)
                Password = AvaTaxDataSet.Tables(0).Rows(ID).Item(2)
            End If
        Next

        Dim ServerURL As String
        Dim AuthenticateKey As String
        Dim ws As Object
        Dim rs As Object

        Dim AvaTaxReplyStr As String
        Dim ReplyStatus As String

        ' SandboxStatus chooses only the host. The document type and commit flag were already
        ' fixed when the header was built.
        If SandboxStatus Then
            ServerURL = AvaTaxSandboxURL + "/api/v2/transactions/create"
        Else
            ServerURL = AvaTaxLiveURL + "/api/v2/transactions/create"
        End If

        Try

            ' Builds the basic authentication value by Base64-encoding the ASCII bytes of
            ' "user:password". For user "u" and password "p" the header is "Basic dTpw".
            AuthenticateKey = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(UserName + ":" + Password))

            ws = CreateObject("MSXML2.ServerXMLHTTP.6.0")
            ' MSXML timeouts, in milliseconds, for name resolution, connection, sending and
            ' receiving: 5, 5, 10 and 10 seconds. The False argument to Open makes send block
            ' until the response arrives.
            ws.setTimeouts(5000, 5000, 10000, 10000)
            ws.Open("POST", ServerURL, False)
            ws.setRequestHeader("Accept", "application/json")
            ws.setRequestHeader("Authorization", "Basic " + AuthenticateKey)
            ws.setRequestHeader("App-Name", "Sample Accounting")
            ws.setRequestHeader("App-Version", "7.63")
            ws.setRequestHeader("Adapter-Name", "YOUR_AVALARA_ADAPTER_ID")
            ws.setRequestHeader("X-Avalara-Client", "YOUR_AVALARA_ADAPTER_ID; Sample Accounting; 7.63")
            ' Sends whatever strJSONBody holds, so a HEADER and its LINE calls must have run on
            ' this instance first.
            ws.send(strJSONBody)

            ' Success is decided by whether totalTax is found in the response, not by the HTTP
            ' status.
            ReplyStatus = ws.status
            AvaTaxReplyStr = ws.responseText

            If LogStatus Then
                WriteLog("AvaTax Response", AvaTaxReplyStr)
            End If

            ' GetJSONResult throws on a reply that is not a JSON object and returns empty when the
            ' field is missing. Both cases end in the catch below, the second through the explicit
            ' throw.
            ReplyTax = GetJSONResult(AvaTaxReplyStr, "totalTax")
            If Len(ReplyTax) = 0 Then Throw New InvalidDataException(AvaTaxReplyStr)

            ' A return reports negative tax. With TotalAmount -15 and totalTax "1.2" the reply is
            ' "0~-1.2". A value that already starts with "-" is left unchanged.
            If TotalAmount < 0 Then
                If Not Mid(ReplyTax, 1, 1) = "-" Then
                    ReplyTax = "-" + ReplyTax
                End If
            End If

            ReplyStr = "0" + "~"

            ReplyStr = ReplyStr + ReplyTax

        Catch ex As Exception
            ' Only a fixed label is logged, not the exception text, and the caller gets the
            ' generic failure reply.
            ReplyStr = "-1~0.0"
            If LogStatus Then
                WriteLog("Commit Exception", "")
            End If
        End Try

        If LogStatus Then
            WriteLog(MessageStr, ReplyStr)
        End If

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Resolves one address. Fields 3-8 are line1, line2, city, region, postal code and country. On
    ''' success it replies "0~line1~line2~city~region~postal~country~" using the first validated
    ''' address. If no validated address text is found, the input values are echoed back. On failure
    ''' it replies "-1~0.0".
    ''' </summary>
    Public Function AvaTaxAddress(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String


        Dim TaxConfig As New AppConfig

        Dim UserName As String
        Dim Password As String
        Dim AuthenticateString As String
        Dim RequestString As String
        Dim ReplyAddress As String
        Dim ReplyStr As String
        Dim ValidAddress1 As String
        Dim ValidAddress2 As String
        Dim ValidCity As String
        Dim ValidState As String
        Dim ValidPostalCode As String
        Dim ValidCountry As String

        Dim MessageReserved As String
        Dim Address1 As String
        Dim Address2 As String
        Dim City As String
        Dim State As String
        Dim PostalCode As String
        Dim Country As String

        Dim CompanyCode As String
        Dim iLoop As Integer

        Dim ServerURL As String
        Dim AuthenticateKey As String
        Dim ws As Object
        Dim rs As Object
        Dim AvaTaxReplyStr As String
        Dim ReplyStatus As String

        MessageReserved = DPGetResult(MessageStr, 2)
        Address1 = DPGetResult(MessageStr, 3)
        Address2 = DPGetResult(MessageStr, 4)
        City = DPGetResult(MessageStr, 5)
        State = DPGetResult(MessageStr, 6)
        PostalCode = DPGetResult(MessageStr, 7)
        Country = DPGetResult(MessageStr, 8)

        ' JsonConvert.ToString wraps each value in quotes and escapes it, so address text needs no
        ' quote stripping here. This also overwrites any pending transaction body in strJSONBody.
        strJSONBody = "{" + Chr(34) + "line1" + Chr(34) + ":" + Newtonsoft.Json.JsonConvert.ToString(Address1) + ","

        strJSONBody = strJSONBody + Chr(34) + "line2" + Chr(34) + ":" + Newtonsoft.Json.JsonConvert.ToString(Address2) + ","

        strJSONBody = strJSONBody + Chr(34) + "city" + Chr(34) + ":" + Newtonsoft.Json.JsonConvert.ToString(City) + ","

        strJSONBody = strJSONBody + Chr(34) + "region" + Chr(34) + ":" + Newtonsoft.Json.JsonConvert.ToString(State) + ","

        strJSONBody = strJSONBody + Chr(34) + "country" + Chr(34) + ":" + Newtonsoft.Json.JsonConvert.ToString(Country) + ","

        strJSONBody = strJSONBody + Chr(34) + "postalCode" + Chr(34) + ":" + Newtonsoft.Json.JsonConvert.ToString(PostalCode) + "}"

        If LogStatus Then WriteLog(MessageStr, strJSONBody)


        ' The company code is taken from field 0 and trimmed the same way as in AvaTaxCommit
        ' before the credential lookup.
        CompanyCode = DPGetResult(MessageStr, 0)
        CompanyCode = TrimField(CompanyCode)

        ' get the user auth info from the xml
        UserName = ""
        Password = ""
        TaxConfig.GetAvaTaxDataSet(AvaTaxDataSet)
        For iLoop = 0 To AvaTaxDataSet.Tables(0).Rows.Count - 1
            If StrComp(CompanyCode, AvaTaxDataSet.Tables(0).Rows(iLoop).Item(0).TrimEnd, vbTextCompare) = 0 Then
                UserName = AvaTaxDataSet.Tables(0).Rows(iLoop).Item(1)
                Password = AvaTaxDataSet.Tables(0).Rows(iLoop).Item(2)
            End If
        Next

        ' The same host selection as the commit, with the address resolution path appended.
        If SandboxStatus Then
            ServerURL = AvaTaxSandboxURL + "/api/v2/addresses/resolve"
        Else
            ServerURL = AvaTaxLiveURL + "/api/v2/addresses/resolve"
        End If


        Try

            AuthenticateKey = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(UserName + ":" + Password))

            ws = CreateObject("MSXML2.ServerXMLHTTP.6.0")
            ws.setTimeouts(5000, 5000, 10000, 10000)
            ws.Open("POST", ServerURL, False)
            ws.setRequestHeader("Accept", "application/json")
            ws.setRequestHeader("Authorization", "Basic " + AuthenticateKey)
            ws.setRequestHeader("App-Name", "Sample Accounting")
            ws.setRequestHeader("App-Version", "7.6")
            ws.setRequestHeader("Adapter-Name", "YOUR_AVALARA_ADAPTER_ID")
            ws.setRequestHeader("X-Avalara-Client", "YOUR_AVALARA_ADAPTER_ID; Sample Accounting; 7.63")
            ws.send(strJSONBody)

            ReplyStatus = ws.status
            AvaTaxReplyStr = ws.responseText

            If LogStatus Then
                WriteLog("AvaTax Response", AvaTaxReplyStr)
            End If

            ReplyAddress = ""
            ' Cuts the validated address out by text search: from the first "validatedAddresses",
            ' past its first "[", up to the next "]". The slice is then parsed as a single JSON
            ' object, so it must hold exactly one address object with no "]" inside it.
            iLoop = InStr(AvaTaxReplyStr, "validatedAddresses", vbTextCompare)
            If iLoop > 0 Then
                RequestString = Mid(AvaTaxReplyStr, iLoop, Len(AvaTaxReplyStr))
                iLoop = InStr(RequestString, "[", vbTextCompare)
                If iLoop > 0 Then
                    RequestString = Mid(RequestString, iLoop + 1, Len(RequestString))
                    iLoop = InStr(RequestString, "]", vbTextCompare)
                    If iLoop > 0 Then
                        ReplyAddress = Mid(RequestString, 1, iLoop - 1)
                    End If
                End If
            End If

            ' When no slice was found, the caller's own values go back unchanged with status 0.
            If Len(ReplyAddress) > 0 Then
                Address1 = GetJSONResult(ReplyAddress, "line1")
                Address2 = GetJSONResult(ReplyAddress, "line2")
                City = GetJSONResult(ReplyAddress, "city")
                State = GetJSONResult(ReplyAddress, "region")
                PostalCode = GetJSONResult(ReplyAddress, "postalCode")
                Country = GetJSONResult(ReplyAddress, "country")
            End If

            ' The reply order is line1, line2, city, region, postal code, country, followed by a
            ' trailing "~".
            ReplyStr = "0" + "~" + Address1 + "~" + Address2 + "~" + City + "~" + State + "~" + PostalCode + "~" + Country + "~"

        Catch ex As Exception
            ' The failure reply has the same "-1~0.0" shape as the tax commit, not address fields.
            ReplyStr = "-1~0.0"
            If LogStatus Then
                WriteLog("Commit Exception", "")
            End If
        End Try

        If LogStatus Then
            WriteLog(MessageStr, ReplyStr)
        End If

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Checks connectivity and credentials for the company in field 0. Replies "0~200~body" when
    ''' the HTTP status is exactly 200, otherwise "-1~status~body". The status is "0" when send
    ''' throws. Only send is inside the try, so a failure to create or open the request object
    ''' propagates out of ProcessClient.
    ''' </summary>
    Public Function AvaTaxPing(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        Dim TaxConfig As New AppConfig
        Dim CompanyCode As String
        Dim iLoop As Integer
        Dim UserName As String
        Dim Password As String


        Dim ReplyStr As String

        Dim ServerURL As String
        Dim AuthenticateKey As String
        Dim StatusCode As String
        Dim StatusDescription As String

        Dim ws As Object
        Dim ResponseStr As String

        Dim AvaTaxReplyStr As String
        Dim ReplyStatus As String

        CompanyCode = DPGetResult(MessageStr, 0)
        CompanyCode = TrimField(CompanyCode)

        ' get the user auth info from the xml
        UserName = ""
        Password = ""
        TaxConfig.GetAvaTaxDataSet(AvaTaxDataSet)
        For iLoop = 0 To AvaTaxDataSet.Tables(0).Rows.Count - 1
            If StrComp(CompanyCode, AvaTaxDataSet.Tables(0).Rows(iLoop).Item(0).TrimEnd, vbTextCompare) = 0 Then
                UserName = AvaTaxDataSet.Tables(0).Rows(iLoop).Item(1)
                Password = AvaTaxDataSet.Tables(0).Rows(iLoop).Item(2)
            End If
        Next

        If SandboxStatus Then
            ServerURL = AvaTaxSandboxURL + "/api/v2/transactions/create"
        Else
            ServerURL = AvaTaxLiveURL + "/api/v2/transactions/create"
        End If

        ' The same basic authentication value that the commit and address requests use.
        AuthenticateKey = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(UserName + ":" + Password))

        ws = CreateObject("MSXML2.ServerXMLHTTP.6.0")
        ws.setTimeouts(5000, 5000, 10000, 10000)
        ' The empty user and password arguments to Open leave authentication to the Authorization
        ' header set below.
        ws.Open("GET", ServerURL, False, "", "")
        ws.setRequestHeader("Accept", "application/json")
        ws.setRequestHeader("Authorization", "Basic " + AuthenticateKey)
        ws.setRequestHeader("App-Name", "Sample Accounting")
        ws.setRequestHeader("App-Version", "7.6")
        ws.setRequestHeader("Adapter-Name", "YOUR_AVALARA_ADAPTER_ID")
        ws.setRequestHeader("X-Avalara-Client", "YOUR_AVALARA_ADAPTER_ID; Sample Accounting; 7.63")

        ResponseStr = ""
        Try
            ' A GET sends an empty body. If send throws, AvaTaxReplyStr stays unset and joins the
            ' reply as empty text.
            ws.send(ResponseStr)

            ReplyStatus = ws.status
            AvaTaxReplyStr = ws.responseText
        Catch ex As Exception
            ReplyStatus = "0"
        End Try

        ws = Nothing

        ' The status is compared as text, so only the exact code 200 counts as success.
        If ReplyStatus = "200" Then
            ReplyStr = "0" + "~" + ReplyStatus + "~" + AvaTaxReplyStr
        Else
            ReplyStr = "-1" + "~" + ReplyStatus + "~" + AvaTaxReplyStr
        End If

        If LogStatus Then
            WriteLog(MessageStr, ReplyStr)
        End If

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Starts an XML tax request for the second gateway from a HEADER message, using the same field
    ''' layout as AvaTaxBuildHeader. The body is left open inside the items element for
    ''' AcurateTaxBuildLine and AcurateTaxCommit. Ship-from fields are parsed and can be replaced
    ''' from the address file, but only the ship-to address, order number, date, commit flag and
    ''' entity use code go into the XML.
    ''' </summary>
    Public Function AcurateTaxBuildHeader(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        Dim TodaysDate As Date = Date.Now
        Dim CurrentLocalDateString As String = TodaysDate.ToString("yyyy-MM-dd")

        Dim CompanyCode As String
        Dim CustomerNumber As String
        Dim PurchaseOrderNo As String
        Dim ShipFromLine1 As String
        Dim ShipFromLine2 As String
        Dim ShipFromCity As String
        Dim ShipFromState As String
        Dim ShipFromZip As String
        Dim ShipFromCountry As String
        Dim ShipToLine1 As String
        Dim ShipToLine2 As String
        Dim ShipToCity As String
        Dim ShipToState As String
        Dim ShipToZip As String
        Dim ShipToCountry As String
        Dim SalesType As String
        Dim OrderNo As String
        Dim Description As String
        Dim EntityUseCode As String
        Dim OrderDateString As String

        Dim TaxConfig As New AppConfig

        CompanyCode = DPGetResult(MessageStr, 0)
        CustomerNumber = DPGetResult(MessageStr, 2)
        PurchaseOrderNo = DPGetResult(MessageStr, 3)
        PurchaseOrderNo = PurchaseOrderNo.Replace(Chr(34), "")
        ShipFromLine1 = DPGetResult(MessageStr, 4)
        ShipFromLine1 = ShipFromLine1.Replace(Chr(34), "")
        ShipFromLine2 = DPGetResult(MessageStr, 5)
        ShipFromLine2 = ShipFromLine2.Replace(Chr(34), "")
        ShipFromCity = DPGetResult(MessageStr, 6)
        ShipFromCity = ShipFromCity.Replace(Chr(34), "")

        ShipFromState = DPGetResult(MessageStr, 7)
        ShipFromZip = DPGetResult(MessageStr, 8)
        ShipFromCountry = DPGetResult(MessageStr, 9)
        ShipToLine1 = DPGetResult(MessageStr, 10)
        ShipToLine1 = ShipToLine1.Replace(Chr(34), "")
        ShipToLine2 = DPGetResult(MessageStr, 11)
        ShipToLine2 = ShipToLine2.Replace(Chr(34), "")
        ShipToCity = DPGetResult(MessageStr, 12)
        ShipToCity = ShipToCity.Replace(Chr(34), "")
        ShipToState = DPGetResult(MessageStr, 13)
        ShipToZip = DPGetResult(MessageStr, 14)
        ShipToCountry = DPGetResult(MessageStr, 15)
        SalesType = DPGetResult(MessageStr, 16)
        Description = DPGetResult(MessageStr, 17)
        Description = Description.Replace(Chr(34), "")
        OrderNo = DPGetResult(MessageStr, 18)
        EntityUseCode = DPGetResult(MessageStr, 19)
        OrderDateString = DPGetResult(MessageStr, 20)

        ' The same MM/DD/YYYY-to-YYYY-MM-DD step as the AvaTax header; the result is parsed again
        ' just below.
        If Len(OrderDateString) > 0 Then
            OrderDateString = Mid(OrderDateString, 7, 4) + "-" + Mid(OrderDateString, 1, 2) + "-" + Mid(OrderDateString, 4, 2)
        Else
            OrderDateString = CurrentLocalDateString
        End If

        Dim DateObject As Date

        ' The date is rebuilt from the YYYY-MM-DD text, so non-digit month, day or year parts make
        ' CInt throw. Formatting with zzz gives a midnight time and the local UTC offset.
        DateObject = DateSerial(CInt(Mid(OrderDateString, 1, 4)), CInt(Mid(OrderDateString, 6, 2)), CInt(Mid(OrderDateString, 9, 2)))

        OrderDateString = DateObject.ToString("yyyy-MM-ddTHH:mm:sszzz")

        ' Replace the time in the location date with the time in the Local Time zone
        Dim TodaysDateTime As Date = Now
        Dim LocalTimeString As String = TodaysDateTime.ToString("yyyy-MM-ddTHH:mm:sszzz")

        Dim LocalTimeDivider As Integer

        ' Replaces the time after "T" with the current local time. "YYYY-MM-DDT00:00:00+hh:mm"
        ' becomes "YYYY-MM-DDT14:30:05+hh:mm" when run at 14:30:05, and the offset also comes from
        ' now. Mid up to the divider keeps the "T" itself.
        LocalTimeDivider = InStr(LocalTimeString, "T", vbTextCompare)

        If LocalTimeDivider > 0 Then
            LocalTimeString = Mid(LocalTimeString, LocalTimeDivider + 1, Len(LocalTimeString))
            LocalTimeDivider = InStr(OrderDateString, "T", vbTextCompare)
            If LocalTimeDivider > 0 Then
                OrderDateString = Mid(OrderDateString, 1, LocalTimeDivider)
                OrderDateString = OrderDateString + LocalTimeString
            End If
        End If
        ' Only the text before the first space is kept, as in the AvaTax header.
        If Len(EntityUseCode) > 0 Then
            iLoop = InStr(EntityUseCode, " ")
            If iLoop > 0 Then
                EntityUseCode = Mid(EntityUseCode, 1, iLoop - 1)
            End If
        End If

        ' Defaults are applied before the company code is used for the file name and configuration
        ' lookups.
        If Len(CompanyCode) = 0 Then CompanyCode = "DEFAULT"
        If Len(ShipFromCountry) = 0 Then ShipFromCountry = "US"
        If Len(ShipToCountry) = 0 Then ShipToCountry = "US"

        Dim FromAddressesFilePath As String
        Dim FromAddressesLine As String
        Dim AddressBookArray As String()

        FromAddressesFilePath = CompanyCode + "FromAddresses.txt"

        If IsInsideWorkingFolder(FromAddressesFilePath) AndAlso File.Exists(FromAddressesFilePath) Then

            ' Same address-book rule: the last line whose state column matches the ship-to state
            ' replaces the ship-from address, and each matching line needs seven fields.
            For Each FromAddressesLine In File.ReadLines(FromAddressesFilePath)
                AddressBookArray = Split(FromAddressesLine, ",")
                If StrComp(AddressBookArray(0), ShipToState, vbTextCompare) = 0 Then
                    ShipFromLine1 = AddressBookArray(1)
                    ShipFromLine2 = AddressBookArray(2)
                    ShipFromCity = AddressBookArray(3)
                    ShipFromState = AddressBookArray(4)
                    ShipFromZip = AddressBookArray(5)
                    ShipFromCountry = AddressBookArray(6)
                End If
            Next

        End If

        Dim ReportingLocation As String

        Dim SandboxFileContents As String
        Dim SandboxFlag As String

        SandboxFlag = "N"

        Dim LicenseKey As String = ""
        Dim Checksum As String = ""

        ' The last row whose trimmed column 0 matches the company code supplies the license key
        ' and checksum. With no match both stay empty.
        TaxConfig.GetAcurateTaxDataSet(AcurateTaxDataSet)
        For iLoop = 0 To AcurateTaxDataSet.Tables(0).Rows.Count - 1
            If StrComp(CompanyCode, AcurateTaxDataSet.Tables(0).Rows(iLoop).Item(0).TrimEnd, vbTextCompare) = 0 Then
                LicenseKey = AcurateTaxDataSet.Tables(0).Rows(iLoop).Item(1)
                Checksum = AcurateTaxDataSet.Tables(0).Rows(iLoop).Item(2)
            End If
        Next

        ' Here the SandboxStatus argument, not a configuration column, forces a SalesOrder and
        ' therefore commit N. The endpoint does not change.
        If SandboxStatus Then SandboxFlag = "Y"

        If StrComp(SandboxFlag, "Y", vbTextCompare) = 0 Then SalesType = "SalesOrder"

        ' The XML is assembled by concatenation. Only ship-to values go through
        ' SecurityElement.Escape, which turns &, <, >, double quote and apostrophe into entities.
        ' The encoding attribute is written as "UTF8".
        strJSONBody = "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "UTF8" + Chr(34) + "?>"

        strJSONBody = strJSONBody + "<taxrequest><auth>"

        strJSONBody = strJSONBody + "<licensekey>" + LicenseKey + "</licensekey>"

        strJSONBody = strJSONBody + "<checksum>" + Checksum + "</checksum>"

        strJSONBody = strJSONBody + "</auth>"

        strJSONBody = strJSONBody + "<breakdown>false</breakdown>"

        strJSONBody = strJSONBody + "<item_breakdown>false</item_breakdown>"

        ' SalesOrder sends commit N; any other type sends Y.
        If StrComp(SalesType, "SalesOrder", vbTextCompare) = 0 Then
            strJSONBody = strJSONBody + "<commit>N</commit>"
        Else
            strJSONBody = strJSONBody + "<commit>Y</commit>"
        End If

        strJSONBody = strJSONBody + "<order>"

        strJSONBody = strJSONBody + "<ordernum>" + OrderNo + "</ordernum>"

        strJSONBody = strJSONBody + "<create_date>" + OrderDateString + "</create_date>"

        ' The entity use code, already cut at its first space, fills customer_id; field 2's
        ' customer number is not written to this XML.
        strJSONBody = strJSONBody + "<customer_id>" + EntityUseCode + "</customer_id>"

        strJSONBody = strJSONBody + "<shipto>"

        strJSONBody = strJSONBody + "<address_line1>" + System.Security.SecurityElement.Escape(ShipToLine1) + "</address_line1>"

        strJSONBody = strJSONBody + "<address_line2>" + System.Security.SecurityElement.Escape(ShipToLine2) + "</address_line2>"

        strJSONBody = strJSONBody + "<city>" + System.Security.SecurityElement.Escape(ShipToCity) + "</city>"

        strJSONBody = strJSONBody + "<state>" + System.Security.SecurityElement.Escape(ShipToState) + "</state>"

        strJSONBody = strJSONBody + "<zip>" + System.Security.SecurityElement.Escape(ShipToZip) + "</zip>"

        strJSONBody = strJSONBody + "<plus4></plus4>"

        strJSONBody = strJSONBody + "</shipto>"

        ' The body stays open inside items until AcurateTaxCommit closes it.
        strJSONBody = strJSONBody + "<items>"

        ' Per-order reset. FreightAmount starts at "0.00" so the shipping price is never empty
        ' when no freight line arrives, and TotalAmount restarts the subtotal.
        LineNumber = 0
        TotalAmount = 0.0
        FreightAmount = "0.00"
        FreightCode = ""

        Dim ReplyStr As String

        ReplyStr = "0"

        ' Masking changes only the logged copy. strJSONBody keeps the real license key and
        ' checksum for sending.
        If LogStatus Then WriteLog(MessageStr, MaskLogCredentials(strJSONBody))

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Appends one item for a LINE message. Fields: 2 quantity, 3 line total, 4 tax code, 5 SKU, 6
    ''' description, 7 taxable flag. A line whose description is exactly "Freight" (any case) is
    ''' held for the shipping element instead of becoming an item. Returns "0".
    ''' </summary>
    Public Function AcurateTaxBuildLine(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        Dim MessageQty As String
        Dim MessageAmount As String
        Dim MessageUnitPrice As String
        Dim TaxCode As String
        Dim ProductID As String
        Dim Description As String
        Dim TaxableFlag As String

        Dim ReplyStr As String

        MessageQty = DPGetResult(MessageStr, 2)
        ' Val gives 0 for empty, zero or non-numeric text, and any such quantity becomes 1.00, so
        ' the unit price division below never divides by zero.
        If Val(MessageQty) = 0 Then MessageQty = "1.00"
        MessageAmount = DPGetResult(MessageStr, 3)
        TaxCode = DPGetResult(MessageStr, 4)
        ProductID = DPGetResult(MessageStr, 5)
        Description = DPGetResult(MessageStr, 6)
        Description = Description.Replace(Chr(34), "")
        TaxableFlag = DPGetResult(MessageStr, 7)
        If Len(TaxableFlag) = 0 Then
            TaxableFlag = "Y"
        End If

        ' Counts every line, freight included; the XML itself carries no line number.
        LineNumber = LineNumber + 1

        Dim ItemAmount As String = ""
        Try
            ItemAmount = CDbl(MessageAmount)
        Catch ex As System.InvalidCastException
            ItemAmount = 0.0
        End Try

        ' The unit price is the line total divided by the quantity, so 30 over 4 gives 7.5. A zero
        ' or unparseable total sends 0.00 without dividing. The result is stored as text in the
        ' current culture's number format.
        If CDbl(ItemAmount) <> 0.0 Then
            MessageUnitPrice = CDbl(ItemAmount) / CDbl(MessageQty)
        Else
            MessageUnitPrice = "0.00"
        End If


        ' Freight stays out of TotalAmount because it is sent separately as shipping. The subtotal
        ' sent at commit covers only items and the discount.
        If StrComp(Description, "Freight", vbTextCompare) <> 0 Then
            TotalAmount += ItemAmount
        End If

        If StrComp(Description, "Freight", vbTextCompare) = 0 Then
            If CDbl(ItemAmount) < 0.0 Then
                MessageQty = "1.00"
            Else
                MessageQty = "1.00"
            End If
        End If

        ' A later freight line replaces an earlier one, so only the last freight amount and tax
        ' code reach the commit.
        If StrComp(Description, "Freight", vbTextCompare) = 0 Then
            FreightAmount = MessageAmount
            FreightCode = TaxCode
        Else
            ' SKU, tax code, price, quantity and line total are inserted without XML escaping.
            strJSONBody = strJSONBody + "<item>"

            strJSONBody = strJSONBody + "<sku>" + ProductID + "</sku>"

            strJSONBody = strJSONBody + "<taxType><matrix_sku>" + TaxCode + "</matrix_sku></taxType>"

            strJSONBody = strJSONBody + "<price>" + MessageUnitPrice + "</price>"

            strJSONBody = strJSONBody + "<qty>" + MessageQty + "</qty>"

            strJSONBody = strJSONBody + "<line_total>" + MessageAmount + "</line_total>"

            strJSONBody = strJSONBody + "</item>"
        End If

        ReplyStr = "0"

        If LogStatus Then WriteLog(MessageStr, MaskLogCredentials(strJSONBody))

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Finishes and posts the XML built by the header and line calls. Field 2 is the order
    ''' discount, applied as a basket charge. The tax is the sum of the general and food amounts in
    ''' the response, rounded to cents. Replies "0~tax", negated for a negative subtotal, or
    ''' "-1~0.0" when posting or reading the response fails.
    ''' </summary>
    Public Function AcurateTaxCommit(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        Dim TaxConfig As New AppConfig
        Dim MessageAmount As String

        MessageAmount = DPGetResult(MessageStr, 2)

        ' The basketCharges element is always written, and it is empty when there is no discount.
        strJSONBody = strJSONBody + "</items>"

        strJSONBody = strJSONBody + "<basketCharges>"
        ' A non-zero discount goes out as a negative charge and lowers the subtotal. Items
        ' totalling 100 with a discount of 5 give price -5 and subtotal 95. These CDbl calls run
        ' before the try, so a non-numeric discount raises to the caller instead of producing
        ' "-1~0.0".
        If Len(MessageAmount) > 0 Then
            If CDbl(MessageAmount) <> 0.0 Then
                MessageAmount = CDbl(MessageAmount) * -1
                TotalAmount = TotalAmount + CDbl(MessageAmount)
                strJSONBody = strJSONBody + "<charge>"
                strJSONBody = strJSONBody + "<name>Discount</name>"
                strJSONBody = strJSONBody + "<type>99999</type>"
                strJSONBody = strJSONBody + "<price>" + MessageAmount + "</price>"
                strJSONBody = strJSONBody + "</charge>"
            End If
        End If
        strJSONBody = strJSONBody + "</basketCharges>"

        ' CStr formats with the current culture, so the subtotal's decimal separator follows the
        ' machine settings.
        strJSONBody = strJSONBody + "<subtotal>" + CStr(TotalAmount) + "</subtotal>"

        strJSONBody = strJSONBody + "<shipping>"
        ' The price comes from the last freight line, or "0.00" when none was sent.
        strJSONBody = strJSONBody + "<price>" + FreightAmount + "</price>"
        strJSONBody = strJSONBody + "<includes_handling>N</includes_handling>"
        strJSONBody = strJSONBody + "<taxType><matrix_sku>" + FreightCode + "</matrix_sku></taxType>"
        strJSONBody = strJSONBody + "</shipping>"

        strJSONBody = strJSONBody + "</order>"

        strJSONBody = strJSONBody + "</taxrequest>"


        If LogStatus Then
            WriteLog(MessageStr, MaskLogCredentials(strJSONBody))
        End If

        Dim UserName As String
        Dim Password As String
        Dim AuthenticateString As String
        Dim RequestString As String
        Dim LicenseKey As String
        Dim Checksum As String
        Dim ReplyTax As String
        Dim ReplyStr As String
        Dim ID As Integer
        Dim CompanyCode As String


        CompanyCode = DPGetResult(MessageStr, 0)
        CompanyCode = TrimField(CompanyCode)

        TaxConfig.GetAcurateTaxDataSet(AcurateTaxDataSet)
        For ID = 0 To AcurateTaxDataSet.Tables(0).Rows.Count - 1
            If StrComp(CompanyCode, AcurateTaxDataSet.Tables(0).Rows(ID).Item(0).TrimEnd, vbTextCompare) = 0 Then
                LicenseKey = AcurateTaxDataSet.Tables(0).Rows(ID).Item(1)
                Checksum = AcurateTaxDataSet.Tables(0).Rows(ID).Item(2)
            End If
        Next

        Dim ServerURL As String
        ' Always the live endpoint; SandboxStatus is not consulted when posting.
        ServerURL = AcurateTaxLiveURL
        Dim ReplyStatus As String
        Dim AcurateTaxReplyStr As String

        Try
            Dim ws As Object
            Dim rs As Object
            ws = CreateObject("MSXML2.ServerXMLHTTP.6.0")
            ws.Open("POST", ServerURL, False)
            ws.setTimeouts(5000, 5000, 10000, 10000)
            ws.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
            ws.setRequestHeader("referrer", "www.sample-vendor.example")
            ws.send(strJSONBody)
            ' The response is loaded as XML without resolving external definitions. A missing
            ' general or food amount node leaves Nothing, so reading .Text fails and control goes
            ' to the catch.
            rs = CreateObject("Msxml2.DOMDocument")
            rs.resolveExternals = False
            rs.LoadXML(ws.responseText)
            Dim ReplyAmount As String
            Dim ReplyAmountObject
            ReplyAmountObject = rs.selectSingleNode("//response/taxes/general/amount")
            ReplyAmount = ReplyAmountObject.Text
            ReplyAmountObject = rs.selectSingleNode("//response/taxes/food/amount")
            ReplyAmount = CDbl(ReplyAmount) + CDbl(ReplyAmountObject.Text)
            ' Rounds half to even at two places: 0.125 becomes 0.12 and 0.375 becomes 0.38. The
            ' result is stored as text, so trailing zeros drop and 7.50 reads "7.5".
            ReplyAmount = Math.Round(CDbl(ReplyAmount), 2, MidpointRounding.ToEven)
            ReplyStatus = ws.status
            AcurateTaxReplyStr = ws.responseText
            If LogStatus Then
                WriteLog("AccurateTax Response", AcurateTaxReplyStr)
            End If
            ' The same sign rule as AvaTaxCommit. A negative subtotal, after freight is excluded
            ' and the discount applied, prefixes "-" unless one is already there.
            If TotalAmount < 0 Then
                If Not Mid(ReplyAmount, 1, 1) = "-" Then
                    ReplyAmount = "-" + ReplyAmount
                End If
            End If

            ReplyStr = "0" + "~"

            ReplyStr = ReplyStr + ReplyAmount
        Catch ex As Exception
            ReplyStr = "-1~0.0"
            If LogStatus Then
                WriteLog("Commit Exception", "")
            End If
        End Try

        If LogStatus Then
            WriteLog(MessageStr, ReplyStr)
        End If

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Validates an address with the second gateway, using fields 3-8 as in AvaTaxAddress. Replies
    ''' with the corrected address parts plus the caller's own country, because the request carries
    ''' no country and the reply's country is not read. Any missing response node gives "-1~Invalid
    ''' Address". It also overwrites strJSONBody.
    ''' </summary>
    Public Function AcurateTaxAddress(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        Dim TaxConfig As New AppConfig
        Dim MessageReserved As String
        Dim Address1 As String
        Dim Address2 As String
        Dim City As String
        Dim State As String
        Dim PostalCode As String
        Dim Country As String

        MessageReserved = DPGetResult(MessageStr, 2)
        Address1 = DPGetResult(MessageStr, 3)
        Address2 = DPGetResult(MessageStr, 4)
        City = DPGetResult(MessageStr, 5)
        State = DPGetResult(MessageStr, 6)
        PostalCode = DPGetResult(MessageStr, 7)
        Country = DPGetResult(MessageStr, 8)

        Dim CompanyCode As String
        Dim UserName As String
        Dim Password As String
        Dim LicenseKey As String = ""
        Dim Checksum As String = ""
        Dim ID As Integer

        CompanyCode = DPGetResult(MessageStr, 0)
        CompanyCode = TrimField(CompanyCode)

        TaxConfig.GetAcurateTaxDataSet(AcurateTaxDataSet)
        For ID = 0 To AcurateTaxDataSet.Tables(0).Rows.Count - 1
            If StrComp(CompanyCode, AcurateTaxDataSet.Tables(0).Rows(ID).Item(0).TrimEnd, vbTextCompare) = 0 Then
                LicenseKey = AcurateTaxDataSet.Tables(0).Rows(ID).Item(1)
                Checksum = AcurateTaxDataSet.Tables(0).Rows(ID).Item(2)
            End If
        Next

        Dim ServerURL As String

        ServerURL = AcurateTaxLiveURL

        ' A separate AddressRequest document that reuses the license key and checksum from
        ' configuration.
        strJSONBody = "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "utf-8" + Chr(34) + "?>"

        strJSONBody = strJSONBody + "<AddressRequest><auth>"

        strJSONBody = strJSONBody + "<licensekey>" + LicenseKey + "</licensekey>"

        strJSONBody = strJSONBody + "<checksum>" + Checksum + "</checksum>"

        strJSONBody = strJSONBody + "</auth>"

        strJSONBody = strJSONBody + "<address>"

        strJSONBody = strJSONBody + "<addressline1>" + System.Security.SecurityElement.Escape(Address1) + "</addressline1>"

        strJSONBody = strJSONBody + "<addressline2>" + System.Security.SecurityElement.Escape(Address2) + "</addressline2>"

        strJSONBody = strJSONBody + "<city>" + System.Security.SecurityElement.Escape(City) + "</city>"

        strJSONBody = strJSONBody + "<state>" + System.Security.SecurityElement.Escape(State) + "</state>"

        strJSONBody = strJSONBody + "<zipcode>" + System.Security.SecurityElement.Escape(PostalCode) + "</zipcode>"

        ' The request has no country element; the input country only comes back in the reply.
        strJSONBody = strJSONBody + "</address></AddressRequest>"

        If LogStatus Then WriteLog(MessageStr, MaskLogCredentials(strJSONBody))


        Dim ReplyStr As String

        Try
            Dim ws As Object
            Dim rs As Object
            ws = CreateObject("MSXML2.ServerXMLHTTP.6.0")
            ws.Open("POST", ServerURL, False)
            ws.setTimeouts(5000, 5000, 10000, 10000)
            ws.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
            ws.setRequestHeader("referrer", "www.sample-vendor.example")
            ws.send(strJSONBody)
            Dim ReplyStatus As String
            Dim AcurateTaxReplyStr As String

            ReplyStatus = ws.status
            AcurateTaxReplyStr = ws.responseText

            rs = CreateObject("Msxml2.DOMDocument")
            rs.resolveExternals = False
            rs.LoadXML(ws.responseText)

            Dim ReplyAddress1 As String
            Dim ReplyAddress2 As String
            Dim ReplyCity As String
            Dim ReplyState As String
            Dim ReplyPostalCode As String
            Dim ReplyCountry As String

            ' Each path is read with selectSingleNode. A missing node returns Nothing, and reading
            ' its .Text throws into the catch below.
            ReplyAddress1 = rs.selectSingleNode("//response/addresses/address/addressline1").Text
            ReplyAddress2 = rs.selectSingleNode("//response/addresses/address/addressline2").Text
            ReplyCity = rs.selectSingleNode("//response/addresses/address/city").Text
            ReplyState = rs.selectSingleNode("//response/addresses/address/state").Text
            ReplyPostalCode = rs.selectSingleNode("//response/addresses/address/zipcode").Text
            ' A non-empty ZIP+4 extension is joined with a hyphen, so 12345 and 6789 give
            ' "12345-6789".
            Dim ReplyPlus4 As String = rs.selectSingleNode("//response/addresses/address/zip4").Text
            If Len(ReplyPlus4) > 0 Then
                ReplyPostalCode = ReplyPostalCode + "-" + ReplyPlus4
            End If
            If LogStatus Then
                WriteLog("AccurateTax Response", AcurateTaxReplyStr)
            End If
            ReplyStr = "0" + "~" + ReplyAddress1 + "~" + ReplyAddress2 + "~" + ReplyCity + "~" + ReplyState + "~" + ReplyPostalCode + "~" + Country + "~"
        Catch ex As Exception
            ReplyStr = "-1~" + "Invalid Address"
            If LogStatus Then
                WriteLog("Commit Exception", "")
            End If
        End Try

        If LogStatus Then
            WriteLog(MessageStr, ReplyStr)
        End If

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Tests the second gateway by sending an address request for a fixed address with the
    ''' company's license key and checksum. Replies "0~True~" when the check below sets True,
    ''' otherwise "-1~False~". The reply is logged only when the request itself did not throw. It
    ''' also overwrites strJSONBody.
    ''' </summary>
    Public Function AcurateTaxPing(ByVal MessageStr As String, ByVal LogStatus As Boolean, ByVal SandboxStatus As Boolean) As String

        Dim TaxConfig As New AppConfig
        Dim CompanyCode As String
        Dim iLoop As Integer
        Dim LicenseKey As String
        Dim Checksum As String
        Dim ReplyStr As String
        Dim ServerURL As String
        Dim StatusCode As String
        Dim StatusDescription As String

        Dim ws As Object

        CompanyCode = DPGetResult(MessageStr, 0)
        CompanyCode = TrimField(CompanyCode)

        LicenseKey = ""
        Checksum = ""
        TaxConfig.GetAcurateTaxDataSet(AcurateTaxDataSet)
        For iLoop = 0 To AcurateTaxDataSet.Tables(0).Rows.Count - 1
            If StrComp(CompanyCode, AcurateTaxDataSet.Tables(0).Rows(iLoop).Item(0).TrimEnd, vbTextCompare) = 0 Then
                LicenseKey = AcurateTaxDataSet.Tables(0).Rows(iLoop).Item(1)
                Checksum = AcurateTaxDataSet.Tables(0).Rows(iLoop).Item(2)
            End If
        Next

        ' Same single endpoint as the tax and address requests.
        ServerURL = AcurateTaxLiveURL

        Try
            Dim rs As Object
            ws = CreateObject("MSXML2.ServerXMLHTTP.6.0")
            ws.Open("POST", ServerURL, False)
            ws.setTimeouts(5000, 5000, 10000, 10000)
            ws.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
            ws.setRequestHeader("referrer", "www.sample-vendor.example")
            Dim ReplyStatus As String
            Dim AcurateTaxReplyStr As String
            strJSONBody = "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "utf-8" + Chr(34) + "?>"
            strJSONBody = strJSONBody + "<AddressRequest><auth>"
            strJSONBody = strJSONBody + "<licensekey>" + LicenseKey + "</licensekey>"
            strJSONBody = strJSONBody + "<checksum>" + Checksum + "</checksum>"
            strJSONBody = strJSONBody + "</auth>"
            strJSONBody = strJSONBody + "<address>"
            strJSONBody = strJSONBody + "<addressline1>" + "100 Example Street" + "</addressline1>"
            strJSONBody = strJSONBody + "<addressline2>" + "Suite 100" + "</addressline2>"
            strJSONBody = strJSONBody + "<city>" + "Sampleville" + "</city>"
            strJSONBody = strJSONBody + "<state>" + "FL" + "</state>"
            strJSONBody = strJSONBody + "<zipcode>" + "32000" + "</zipcode>"
            strJSONBody = strJSONBody + "</address></AddressRequest>"
            ws.send(strJSONBody)
            rs = CreateObject("Msxml2.DOMDocument")
            rs.resolveExternals = False
            rs.LoadXML(ws.responseText)
            ReplyStatus = "False"
            Try
                ' Tests for an errors/error node. Any exception while evaluating the test is
                ' swallowed and leaves ReplyStatus at "False".
                If Not rs.selectSingleNode("//response/errors/error") Then ReplyStatus = "True"
            Catch Ex As Exception
            End Try

            ws = Nothing

            If StrComp(ReplyStatus, "True") = 0 Then
                ReplyStr = "0" + "~" + ReplyStatus + "~"
            Else
                ReplyStr = "-1" + "~" + ReplyStatus + "~"
            End If

            If LogStatus Then
                WriteLog(MessageStr, ReplyStr)
            End If
        Catch ex As Exception
            ' A failure to create, open, send or parse lands here and is not logged.
            ReplyStr = "-1~False~"
        End Try

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Posts RequestStr as UTF-8 JSON to URL and returns the response body as text. ContentLength
    ''' is set from the encoded byte count before the request stream is opened and written.
    ''' GetResponse throws WebException for error statuses, and nothing here catches it.
    ''' </summary>
    Public Function SendJSONRequest(ByVal URL As String, ByVal RequestStr As String) As String

        Dim request As System.Net.HttpWebRequest
        Dim respon As System.Net.HttpWebResponse
        Dim encoding As New System.Text.UTF8Encoding
        Dim data As Byte() = encoding.GetBytes(RequestStr)
        Dim stream As System.IO.Stream
        Dim streamreader As System.IO.StreamReader
        Dim m_encoding As System.Text.UTF8Encoding
        Dim responseStr As String

        request = System.Net.WebRequest.Create(URL)
        request.Method = "POST"
        request.KeepAlive = True
        request.ContentType = "application/json"
        request.ContentLength = data.Length
        stream = request.GetRequestStream()
        stream.Write(data, 0, data.Length)
        stream.Close()
        respon = request.GetResponse()
        streamreader = New System.IO.StreamReader(respon.GetResponseStream())
        responseStr = streamreader.ReadToEnd()
        respon.Close()

        Return responseStr

    End Function
    ''' <summary>
    ''' The GET counterpart of SendJSONRequest: no body is written, and error statuses likewise
    ''' raise WebException to the caller.
    ''' </summary>
    Public Function SendJSONGet(ByVal URL As String) As String

        Dim request As System.Net.HttpWebRequest
        Dim respon As System.Net.HttpWebResponse
        Dim encoding As New System.Text.UTF8Encoding
        Dim streamreader As System.IO.StreamReader
        Dim responseStr As String

        request = System.Net.WebRequest.Create(URL)
        request.Method = "GET"
        request.KeepAlive = True
        request.ContentType = "application/json"
        respon = request.GetResponse()
        streamreader = New System.IO.StreamReader(respon.GetResponseStream())
        responseStr = streamreader.ReadToEnd()
        respon.Close()

        Return responseStr

    End Function
    ''' <summary>
    ''' Deserializes ResultStr as one JSON object and returns the named top-level field as text.
    ''' Only the lookup is guarded. A missing field, or a document that is JSON null, returns an
    ''' empty string, while text that is not a JSON object throws to the caller. Nested objects are
    ''' not searched.
    ''' </summary>
    Public Function GetJSONResult(ByVal ResultStr As String, ByVal ResultField As String) As String

        Dim JSObj As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(ResultStr)
        Dim Result As String

        Try
            Result = JSObj.Item(ResultField)
        Catch ex As Exception
            Result = ""
        End Try

        Return Result

    End Function
    ''' <summary>
    ''' Appends two timestamped lines, request then response, to a log file in the application base
    ''' directory, creating the file if needed. The timestamp uses the current culture's general "G"
    ''' format. The function has no Return, so it yields 0.
    ''' </summary>
    Public Function WriteLog(ByVal RequestStr As String, ByVal ResponseStr As String) As Integer

        Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "JaltaTor.log")

            Dim DateTime As Date = Date.Now

            Dim DateTimeString As String = DateTime.ToString("G")

            w.WriteLine(DateTimeString + ": " + RequestStr)
            w.WriteLine(DateTimeString + ": " + ResponseStr)
            w.Flush()
            w.Close()
        End Using

    End Function
    ''' <summary>
    ''' Hides license key and checksum values in XML before logging, so
    ''' "&lt;checksum&gt;abc&lt;/checksum&gt;" becomes "&lt;checksum&gt;****&lt;/checksum&gt;". The
    ''' backreference makes the closing tag match the opening one, and Nothing passes through
    ''' unchanged.
    ''' </summary>
    Private Function MaskLogCredentials(ByVal RequestStr As String) As String
        If RequestStr Is Nothing Then Return RequestStr
        Return System.Text.RegularExpressions.Regex.Replace(RequestStr, "<(licensekey|checksum)>[^<]*</\1>", "<$1>****</$1>")
    End Function
    ''' <summary>
    ''' Returns True when FilePath resolves inside the current directory. A separator is appended to
    ''' the base first so a sibling folder with the same prefix does not pass: "C:\work" becomes
    ''' "C:\work\", and "C:\work2\x.txt" no longer starts with it. Paths that GetFullPath rejects
    ''' return False, and the comparison ignores case.
    ''' </summary>
    Private Function IsInsideWorkingFolder(ByVal FilePath As String) As Boolean
        Dim BaseFolder As String
        Dim FullPath As String
        Try
            BaseFolder = Path.GetFullPath(Directory.GetCurrentDirectory())
            FullPath = Path.GetFullPath(FilePath)
        Catch ex As Exception
            Return False
        End Try
        If Not BaseFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            BaseFolder = BaseFolder + Path.DirectorySeparatorChar
        End If
        Return FullPath.StartsWith(BaseFolder, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Cuts MessageField at the first NUL character, then trims trailing whitespace. "ABC  "
    ''' followed by a NUL and "xyz" becomes "ABC". Company codes pass through this before
    ''' configuration lookups.
    ''' </summary>
    Public Function TrimField(ByVal MessageField As String) As String

        Dim ReplyStr As String = MessageField

        For iLoop As Integer = 0 To ReplyStr.Length - 1
            If Convert.ToInt32(ReplyStr(iLoop)) = 0 Then
                ReplyStr = ReplyStr.Substring(0, iLoop)
                Exit For
            End If
        Next

        ReplyStr = ReplyStr.TrimEnd()

        Return ReplyStr

    End Function
    ''' <summary>
    ''' Inside this class, unqualified IsNumeric calls reach this method rather than the VB runtime
    ''' one. It parses with en-US rules and NumberStyles.Any, so "$1,234.50", "(5)" and " 7 " all
    ''' count as numeric. Nothing and empty strings return False.
    ''' </summary>
    Public Function IsNumeric(ByVal anyString As String) As Boolean
        If anyString Is Nothing Then
            anyString = ""
        End If

        If anyString.Length > 0 Then

            Dim dummyOut As New Double()

            Dim cultureInfo As Globalization.CultureInfo = New Globalization.CultureInfo("en-US", True)

            Return Double.TryParse(anyString, Globalization.NumberStyles.Any, cultureInfo.NumberFormat, dummyOut)

        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns the zero-based field ParamNum of a "~"-separated string, or an empty string past the
    ''' last field. For "ABC~LINE~2~19.99", field 3 is "19.99" and field 9 is "". A field value
    ''' cannot itself contain "~".
    ''' </summary>
    Public Function DPGetResult(ByVal ResponseStr As String, ByVal ParamNum As Integer) As String
        Dim ParamList() As String = ResponseStr.Split("~"c)
        If ParamNum <= (ParamList.Length - 1) Then
            DPGetResult = ParamList(ParamNum)
        Else
            DPGetResult = ""
        End If
    End Function
    ''' <summary>
    ''' Raises each character code by one in place on the local copy, so "abc" becomes "bcd";
    ''' DPDecrypt reverses it.
    ''' </summary>
    Public Function DPCrypt(ByVal MessageStr As String) As String

        Dim iLoop As Integer
        Dim NextChar As String

        For iLoop = 1 To MessageStr.Length
            NextChar = Asc(Mid(MessageStr, iLoop, 1)) + 1
            Mid(MessageStr, iLoop, 1) = Chr(NextChar)
        Next
        Return MessageStr
    End Function
    ''' <summary>
    ''' Lowers each character code by one, so DPCrypt output such as "bcd" returns to "abc".
    ''' </summary>
    Public Function DPDecrypt(ByVal MessageStr As String) As String

        Dim iLoop As Integer
        Dim NextChar As String

        For iLoop = 1 To MessageStr.Length
            NextChar = Asc(Mid(MessageStr, iLoop, 1)) - 1
            Mid(MessageStr, iLoop, 1) = Chr(NextChar)
        Next
        Return MessageStr
    End Function
End Class
