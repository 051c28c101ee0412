' Keeps two settings, a sales-tax gateway name and a port number, in a key=value text file in the
' application's base directory, and loads or saves two tax-service settings tables as XML files in
' the same folder. GetSettings must run before the getters return anything other than Nothing,
' since it is the only code that fills the private fields from disk. SaveSettings writes those
' fields back and replaces the whole file. Each DataSet loader first creates its XML file with one
' row of empty strings if the file is missing, then fills the caller's DataSet from it.
Imports System.Collections.Specialized
Imports System.IO

Public Class AppConfig

    Private SalesTaxGateway As String

    Private Portnumber As String


    Public Sub GetSettings()

        Dim settings As New NameValueCollection

        Dim strPath As String = GetConfigFilePath()

        ' Defaults are written only when the file is absent, so an existing file is never reset
        ' here.
        If (Not IO.File.Exists(strPath)) Then

            Using sw As StreamWriter = File.CreateText(strPath)

                sw.WriteLine("SalesTaxGateway=Avalara AvaTax")

                sw.WriteLine($"Portnumber=9700")

                sw.Flush()

                sw.Close()

            End Using

        End If

        Using sr As StreamReader = File.OpenText(strPath)
            Dim strLine As String

            Dim intPostCharReached As Integer

            While sr.Peek() >= 0

                strLine = sr.ReadLine()

                ' InStr is 1-based and returns 0 when there is no "=", so lines without one are
                ' skipped.
                intPostCharReached = InStr(strLine, "=")

                If intPostCharReached > 0 Then
                    ' Splits at the first "=": for "Portnumber=9700", InStr gives 11, the key is
                    ' Mid(1, 10) = "Portnumber" and the value is Mid from 12 = "9700". Any later
                    ' "=" stays in the value. NameValueCollection.Add keeps duplicate keys, so two
                    ' Portnumber lines make Get return both values comma-joined, such as
                    ' "9700,9800".
                    settings.Add(Mid(strLine, 1, intPostCharReached - 1), Mid(strLine, intPostCharReached + 1, strLine.Length))
                End If

            End While

            sr.Close()

        End Using

        With settings

            ' A key absent from the file makes Get return Nothing, which overwrites any earlier
            ' field value.
            SalesTaxGateway = .Get("SalesTaxGateway")

            Portnumber = .Get("Portnumber")

        End With

    End Sub

    Public Sub SaveSettings()

        Dim settings As New NameValueCollection

        settings.Add("SalesTaxGateway", SalesTaxGateway)

        settings.Add("Portnumber", Portnumber)

        Dim strVal As String

        Dim intCount As Integer

        ' File.CreateText truncates an existing file, so only the two keys added above survive a
        ' save.
        Using sw As StreamWriter = File.CreateText(GetConfigFilePath())

            With settings

                For intCount = 0 To .Count - 1

                    strVal = .GetKey(intCount) + "=" + .Get(intCount)

                    sw.WriteLine(strVal)

                Next

            End With

            sw.Flush()

            sw.Close()

        End Using

    End Sub
    Private Function GetConfigFilePath() As String

        Return System.AppDomain.CurrentDomain.BaseDirectory & "JaltaTor.ini"

    End Function
    Private Function GetAvaTaxConfigFilePath() As String

        Return System.AppDomain.CurrentDomain.BaseDirectory & "AvaTaxSettings.xml"

    End Function

    Private Function GetAcurateTaxConfigFilePath() As String

        Return System.AppDomain.CurrentDomain.BaseDirectory & "AccurateTaxSettings.xml"

    End Function

    Public Function GetSalesTaxGateway() As String
        Return Me.SalesTaxGateway
    End Function

    Public Sub SetSalesTaxGateway(NewSalesTaxGateway As String)
        Me.SalesTaxGateway = NewSalesTaxGateway

    End Sub

    Public Function GetPortnumber() As String
        Return Me.Portnumber
    End Function

    Public Sub SetPortnumber(NewPortnumber As String)
        Me.Portnumber = NewPortnumber

    End Sub

    ''' <summary>
    ''' The local DataSet and table exist only to seed a missing file; the caller's DataSet is what
    ''' receives the data.
    ''' </summary>
    Public Sub GetAvaTaxDataSet(AvaTaxDataSet As DataSet)
        Dim dsAvaTaxSettings As New DataSet("AvaTaxData")

        Dim dtPOSSetting As New DataTable("AvaTaxSettings")

        Dim strPath As String

        strPath = GetAvaTaxConfigFilePath()

        If (Not IO.File.Exists(strPath)) Then

            dtPOSSetting.Columns.Add("CompanyID", Type.GetType("System.String"))
            dtPOSSetting.Columns.Add("AccountID", Type.GetType("System.String"))
            dtPOSSetting.Columns.Add("LicenseKey", Type.GetType("System.String"))
            dtPOSSetting.Columns.Add("NoInvoice", Type.GetType("System.String"))

            dsAvaTaxSettings.Tables.Add(dtPOSSetting)

            Dim drPOSSetting As DataRow

            drPOSSetting = dsAvaTaxSettings.Tables("AvaTaxSettings").NewRow()

            drPOSSetting("CompanyID") = ""
            drPOSSetting("AccountID") = ""
            drPOSSetting("LicenseKey") = ""
            drPOSSetting("NoInvoice") = ""


            dtPOSSetting.Rows.Add(drPOSSetting)

            ' IgnoreSchema means the file holds no column types, so ReadXml infers them when the
            ' file is read back.
            dsAvaTaxSettings.WriteXml(strPath, XmlWriteMode.IgnoreSchema)

        End If

        Dim avatax As IO.FileStream
        ' FileMode.Open throws if the file is absent, which the seeding step above prevents on a
        ' normal run. The Finally block closes the stream even when ReadXml throws.
        avatax = New IO.FileStream(strPath, IO.FileMode.Open)

        Try
            AvaTaxDataSet.ReadXml(avatax)
        Finally
            avatax.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Works like GetAvaTaxDataSet but seeds three columns in its own file.
    ''' </summary>
    Public Sub GetAcurateTaxDataSet(AcurateTaxDataSet As DataSet)
        Dim dsAcurateTaxSettings As New DataSet("AcurateTaxData")

        Dim dtPOSSetting As New DataTable("AcurateTaxSettings")

        Dim strPath As String

        strPath = GetAcurateTaxConfigFilePath()

        If (Not IO.File.Exists(strPath)) Then

            dtPOSSetting.Columns.Add("CompanyID", Type.GetType("System.String"))
            dtPOSSetting.Columns.Add("LicenseKey", Type.GetType("System.String"))
            dtPOSSetting.Columns.Add("Checksum", Type.GetType("System.String"))

            dsAcurateTaxSettings.Tables.Add(dtPOSSetting)

            Dim drPOSSetting As DataRow

            drPOSSetting = dsAcurateTaxSettings.Tables("AcurateTaxSettings").NewRow()

            drPOSSetting("CompanyID") = ""
            drPOSSetting("LicenseKey") = ""
            drPOSSetting("Checksum") = ""


            dtPOSSetting.Rows.Add(drPOSSetting)

            dsAcurateTaxSettings.WriteXml(strPath, XmlWriteMode.IgnoreSchema)

        End If

        Dim acuratetax As IO.FileStream
        acuratetax = New IO.FileStream(strPath, IO.FileMode.Open)

        Try
            AcurateTaxDataSet.ReadXml(acuratetax)
        Finally
            acuratetax.Close()
        End Try

    End Sub

    Public Sub SaveAvaTaxDataSet(AvaTaxDataSet As DataSet)

        Dim strPath As String

        strPath = GetAvaTaxConfigFilePath()

        ' Overwrites the file with whatever tables the caller passes, so a DataSet without the
        ' expected table replaces the stored settings.
        AvaTaxDataSet.WriteXml(strPath, XmlWriteMode.IgnoreSchema)

    End Sub

    Public Sub SaveAcurateTaxDataSet(AcurateTaxDataSet As DataSet)

        Dim strPath As String

        strPath = GetAcurateTaxConfigFilePath()

        ' Overwrites the file in the same way as SaveAvaTaxDataSet.
        AcurateTaxDataSet.WriteXml(strPath, XmlWriteMode.IgnoreSchema)

    End Sub

End Class
