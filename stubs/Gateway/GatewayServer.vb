' Stand-in for the sales-tax gateways' servers, for runs and tests on this machine: the real ones can't be reached here.
' It listens on 127.0.0.1 and the port given on its command line, and works out each answer from the request:
' AvaTax's /api/v2/transactions/create and /api/v2/addresses/resolve, and AccurateTax's /service.php.
' Point JaltaTor at it with the environment variable GATEWAY_URL=http://127.0.0.1:<port>.

Public Module GatewayServer

    ' A small table of state sales-tax rates; other states are taxed at 0.
    Private ReadOnly StateRates As New Dictionary(Of String, Decimal) From {
        {"CA", 0.0725D}, {"FL", 0.06D}, {"NY", 0.04D}, {"TX", 0.0625D}, {"WA", 0.065D}}

    ' AccurateTax's items whose matrix_sku is FOOD are taxed at this rate, in every state.
    Private Const FoodRate As Decimal = 0.01D

    Sub Main(ByVal args As String())
        Start(CInt(args(0)))
        Console.WriteLine("Gateway stand-in listening on http://127.0.0.1:" + args(0) + "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(ByVal Port As Integer) As Net.HttpListener
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" + CStr(Port) + "/")
        Listener.Start()

        Dim Worker As New Threading.Thread(Sub() Serve(Listener))
        Worker.IsBackground = True
        Worker.Start()
        Return Listener
    End Function

    ' Runs until the listener is stopped.
    Private Sub Serve(ByVal Listener As Net.HttpListener)
        Do
            Dim Context As Net.HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try

            Try
                Dim Body As String
                Using Reader As New IO.StreamReader(Context.Request.InputStream)
                    Body = Reader.ReadToEnd()
                End Using
                If Context.Request.Url.AbsolutePath = "/service.php" Then
                    Reply(Context, 200, "text/xml", AccurateTaxAnswer(XElement.Parse(Body)).ToString(SaveOptions.DisableFormatting))
                Else
                    AnswerAvaTax(Context, Body)
                End If
            Catch ex As Exception
                Reply(Context, 400, "text/plain", ex.Message)
            End Try
        Loop
    End Sub

    Private Function Rate(ByVal State As String) As Decimal
        Dim StateRate As Decimal = 0D
        StateRates.TryGetValue(Normalised(State), StateRate)
        Return StateRate
    End Function

    Private Function Cents(ByVal Amount As Decimal) As Decimal
        Return Math.Round(Amount, 2, MidpointRounding.AwayFromZero)
    End Function

    Private Function Normalised(ByVal Field As String) As String
        Return Field.Trim().ToUpperInvariant()
    End Function

    Private Sub AnswerAvaTax(ByVal Context As Net.HttpListenerContext, ByVal Body As String)
        ' Basic authentication: the company's AccountID and LicenseKey.
        Dim Authorization As String = If(Context.Request.Headers("Authorization"), "")
        Dim Credentials As String() = {"", ""}
        If Authorization.StartsWith("Basic ") Then
            Credentials = Text.Encoding.ASCII.GetString(Convert.FromBase64String(Authorization.Substring(6))).Split(":"c)
        End If
        ' Any two non-empty credentials pass here, and a GET on transactions/create then reports
        ' them as authenticated. Real AvaTax checks the account ID and license key and answers 401
        ' when they don't match an account.
        If Credentials.Length < 2 OrElse Credentials(0) = "" OrElse Credentials(1) = "" Then
            ReplyJson(Context, 401, New JObject From {
                {"error", New JObject From {{"code", "AuthenticationIncomplete"}, {"message", "Account and license key are required."}}}})
            Return
        End If

        Select Case Context.Request.HttpMethod + " " + Context.Request.Url.AbsolutePath
            Case "GET /api/v2/transactions/create"
                ReplyJson(Context, 200, New JObject From {{"authenticated", True}, {"accountId", Credentials(0)}})

            Case "POST /api/v2/transactions/create"
                Dim Transaction As JObject = JObject.Parse(Body)
                Dim Amount As Decimal = Transaction("lines").Sum(Function(Line) CDec(Line("amount"))) - CDec(Transaction("discount"))
                ' The tax here is one rate from the five-state table, chosen only by the ship-to
                ' region, times the summed line amounts less the discount; for example, 30.00 to
                ' NY gives 1.20. Real AvaTax works tax out per jurisdiction and per line's tax
                ' code.
                Dim TotalTax As Decimal = Cents(Rate(CStr(Transaction("addresses")("shipTo")("region"))) * Amount)
                ReplyJson(Context, 201, New JObject From {{"code", Transaction("code")}, {"type", Transaction("type")}, {"totalTax", TotalTax}})

            Case "POST /api/v2/addresses/resolve"
                Dim Address As JObject = JObject.Parse(Body)
                Dim Validated As New JObject
                ' Resolving here only trims and upper-cases each field, so " 1 Main St " comes
                ' back as "1 MAIN ST". Real AvaTax looks the address up and can correct it.
                For Each Field As String In {"line1", "line2", "city", "region", "country", "postalCode"}
                    Validated(Field) = Normalised(CStr(Address(Field)))
                Next
                ReplyJson(Context, 200, New JObject From {{"validatedAddresses", New JArray(Validated)}})

            Case Else
                ReplyJson(Context, 404, New JObject From {{"error", "No such resource."}})
        End Select
    End Sub

    ' The licensekey and checksum are the company's AccurateTax account.
    Private Function AccurateTaxAnswer(ByVal Request As XElement) As XElement
        If Request.<auth>.<licensekey>.Value = "" OrElse Request.<auth>.<checksum>.Value = "" Then
            Return <response><errors><error>A license key and checksum are required.</error></errors></response>
        End If

        Select Case Request.Name.LocalName
            Case "taxrequest"
                Dim Order As XElement = Request.<order>.First()
                Dim Items As IEnumerable(Of XElement) = Order.<items>.<item>
                Dim FoodTotal As Decimal = Items.Where(Function(Item) Item.<taxType>.<matrix_sku>.Value = "FOOD").Sum(Function(Item) CDec(Item.<line_total>.Value))
                Dim GeneralTotal As Decimal = Items.Sum(Function(Item) CDec(Item.<line_total>.Value)) - FoodTotal +
                    Order.<basketCharges>.<charge>.Sum(Function(Charge) CDec(Charge.<price>.Value)) + CDec(Order.<shipping>.<price>.Value)
                Return <response><taxes>
                           <general><amount><%= Cents(Rate(Order.<shipto>.<state>.Value) * GeneralTotal).ToString("0.00") %></amount></general>
                           <food><amount><%= Cents(FoodRate * FoodTotal).ToString("0.00") %></amount></food>
                       </taxes></response>

            Case "AddressRequest"
                Dim Address As XElement = Request.<address>.First()
                ' A zipcode such as 32000-1234 is answered as zipcode 32000 and zip4 1234.
                Dim Zip As String() = Address.<zipcode>.Value.Trim().Split("-"c)
                Return <response><addresses><address>
                           <addressline1><%= Normalised(Address.<addressline1>.Value) %></addressline1>
                           <addressline2><%= Normalised(Address.<addressline2>.Value) %></addressline2>
                           <city><%= Normalised(Address.<city>.Value) %></city>
                           <state><%= Normalised(Address.<state>.Value) %></state>
                           <zipcode><%= Zip(0) %></zipcode>
                           <zip4><%= If(Zip.Length > 1, Zip(1), "") %></zip4>
                       </address></addresses></response>

            Case Else
                Return <response><errors><error>Unknown request.</error></errors></response>
        End Select
    End Function

    Private Sub ReplyJson(ByVal Context As Net.HttpListenerContext, ByVal Status As Integer, ByVal Answer As JObject)
        Reply(Context, Status, "application/json", Answer.ToString(Newtonsoft.Json.Formatting.None))
    End Sub

    Private Sub Reply(ByVal Context As Net.HttpListenerContext, ByVal Status As Integer, ByVal ContentType As String, ByVal Body As String)
        Dim Data As Byte() = Text.Encoding.UTF8.GetBytes(Body)
        Context.Response.StatusCode = Status
        Context.Response.ContentType = ContentType
        Context.Response.ContentLength64 = Data.Length
        Context.Response.OutputStream.Write(Data, 0, Data.Length)
        Context.Response.Close()
    End Sub

End Module
