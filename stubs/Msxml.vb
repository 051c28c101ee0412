' Stand-in for the two MSXML COM objects that handleClient creates with CreateObject, which don't exist here:
' ServerXMLHTTP hands its requests on to System.Net.HttpWebRequest, DOMDocument hands on to System.Xml.
' When the environment variable GATEWAY_URL is set (e.g. http://127.0.0.1:9780), every request goes there instead
' of the address given, keeping the request's path and query.
Namespace Msxml

    <Runtime.InteropServices.ProgId("MSXML2.ServerXMLHTTP.6.0")>
    Public Class ServerXMLHTTP

        Private Request As Net.HttpWebRequest
        Private TotalTimeout As Integer = Threading.Timeout.Infinite
        Private ReceiveTimeout As Integer = Threading.Timeout.Infinite

        Public ReadOnly Property status As Integer
        Public ReadOnly Property responseText As String

        ' Milliseconds; may come before or after Open.
        Public Sub setTimeouts(ByVal resolveTimeout As Integer, ByVal connectTimeout As Integer, ByVal sendTimeout As Integer, ByVal receiveTimeout As Integer)
            TotalTimeout = resolveTimeout + connectTimeout + sendTimeout + receiveTimeout
            Me.ReceiveTimeout = receiveTimeout
        End Sub

        Public Sub Open(ByVal method As String, ByVal url As String, ByVal async As Boolean, Optional ByVal user As String = "", Optional ByVal password As String = "")
            Dim Target As New Uri(url)
            Dim GatewayUrl As String = Environment.GetEnvironmentVariable("GATEWAY_URL")
            If Not String.IsNullOrEmpty(GatewayUrl) Then Target = New Uri(New Uri(GatewayUrl), Target.PathAndQuery)

            Request = CType(Net.WebRequest.Create(Target), Net.HttpWebRequest)
            Request.Method = method
            If Not String.IsNullOrEmpty(user) Then Request.Credentials = New Net.NetworkCredential(user, password)
        End Sub

        Public Sub setRequestHeader(ByVal header As String, ByVal value As String)
            ' HttpWebRequest takes these two through properties only.
            Select Case header.ToLowerInvariant()
                Case "accept"
                    Request.Accept = value
                Case "content-type"
                    Request.ContentType = value
                Case Else
                    Request.Headers.Add(header, value)
            End Select
        End Sub

        ' An error status (401, 404, 500) sets status and responseText; only a failed connection throws.
        Public Sub send(Optional ByVal body As String = "")
            Request.Timeout = TotalTimeout
            Request.ReadWriteTimeout = ReceiveTimeout

            If Not String.IsNullOrEmpty(body) Then
                Dim Data As Byte() = Text.Encoding.UTF8.GetBytes(body)
                Request.ContentLength = Data.Length
                Using Stream As IO.Stream = Request.GetRequestStream()
                    Stream.Write(Data, 0, Data.Length)
                End Using
            End If

            Dim Response As Net.HttpWebResponse
            Try
                Response = CType(Request.GetResponse(), Net.HttpWebResponse)
            Catch ex As Net.WebException When ex.Response IsNot Nothing
                Response = CType(ex.Response, Net.HttpWebResponse)
            End Try

            Using Response
                _status = CInt(Response.StatusCode)
                Using Reader As New IO.StreamReader(Response.GetResponseStream())
                    _responseText = Reader.ReadToEnd()
                End Using
            End Using
        End Sub

    End Class

    <Runtime.InteropServices.ProgId("Msxml2.DOMDocument")>
    Public Class DOMDocument

        Private ReadOnly Document As New Xml.XmlDocument

        Public WriteOnly Property resolveExternals As Boolean
            Set(ByVal value As Boolean)
                Document.XmlResolver = If(value, New Xml.XmlUrlResolver(), Nothing)
            End Set
        End Property

        ' As MSXML does, a document that doesn't parse gives False rather than an exception.
        Public Function LoadXML(ByVal xml As String) As Boolean
            Try
                Document.LoadXml(xml)
                Return True
            Catch ex As Xml.XmlException
                Return False
            End Try
        End Function

        ' Nothing when no node fits.
        Public Function selectSingleNode(ByVal xpath As String) As DOMNode
            Dim Node As Xml.XmlNode = Document.SelectSingleNode(xpath)
            If Node Is Nothing Then Return Nothing
            Return New DOMNode(Node)
        End Function

    End Class

    Public Class DOMNode

        Private ReadOnly Node As Xml.XmlNode

        Public Sub New(ByVal Node As Xml.XmlNode)
            Me.Node = Node
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return Node.InnerText
            End Get
        End Property

    End Class

End Namespace
