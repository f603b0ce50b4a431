' Stand-in for the buyer's cXML invoice endpoint, which cannot be had here. It listens on
' http://127.0.0.1:<port>/cxml/invoices/ only and answers each posted invoice with a cXML Status:
' 400 when the body is no cXML InvoiceDetailRequest, 401 when the Sender credential differs from
' the one it was started with, else 200, printing the invoice's ID, line count and due amount.
Public Class InvoiceEndpoint
    Implements IDisposable

    Private ReadOnly _Listener As New HttpListener()
    Private ReadOnly _Identity As String
    Private ReadOnly _SharedSecret As String

    Public Sub New(intPort As Integer, strIdentity As String, strSharedSecret As String)
        _Identity = strIdentity
        _SharedSecret = strSharedSecret
        _Listener.Prefixes.Add("http://127.0.0.1:" & intPort & "/cxml/invoices/")
        _Listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = _Listener.GetContext()
            Catch ex As Exception When Not _Listener.IsListening
                Return
            End Try
            Dim strBody As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                strBody = reader.ReadToEnd()
            End Using
            Dim byteReply As Byte() = Encoding.UTF8.GetBytes(Answer(strBody))
            context.Response.StatusCode = 200
            context.Response.ContentType = "application/xml"
            context.Response.OutputStream.Write(byteReply, 0, byteReply.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(strBody As String) As String
        Dim xInvoice As XDocument
        Try
            Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}
            Using reader As XmlReader = XmlReader.Create(New StringReader(strBody), settings)
                xInvoice = XDocument.Load(reader)
            End Using
        Catch ex As XmlException
            Return Reply(400, "Bad Request", "The body is not XML.")
        End Try
        Dim xeRequest As XElement = xInvoice.XPathSelectElement("cXML/Request/InvoiceDetailRequest")
        If xeRequest Is Nothing Then Return Reply(400, "Bad Request", "No InvoiceDetailRequest.")

        Dim xeIdentity As XElement = xInvoice.XPathSelectElement("cXML/Header/Sender/Credential/Identity")
        Dim xeSecret As XElement = xInvoice.XPathSelectElement("cXML/Header/Sender/Credential/SharedSecret")
        If xeIdentity?.Value <> _Identity OrElse xeSecret?.Value <> _SharedSecret Then
            Return Reply(401, "Unauthorized", "Sender identity or shared secret refused.")
        End If

        Dim xeDue As XElement = xeRequest.XPathSelectElement("InvoiceDetailSummary/DueAmount/Money")
        Console.WriteLine("Invoice {0}: {1} lines, due {2} {3}",
                          xeRequest.XPathSelectElement("InvoiceDetailRequestHeader")?.Attribute("invoiceID")?.Value,
                          xeRequest.XPathSelectElements("InvoiceDetailOrder/InvoiceDetailItem").Count(),
                          xeDue?.Value, xeDue?.Attribute("currency")?.Value)
        Return Reply(200, "OK", "Invoice accepted.")
    End Function

    Private Shared Function Reply(intCode As Integer, strText As String, strDescription As String) As String
        Dim xReply As New XDocument(New XDocumentType("cXML", Nothing, "http://xml.cxml.org/schemas/cXML/1.2.020/cXML.dtd", Nothing),
            New XElement("cXML", New XAttribute("payloadID", Guid.NewGuid().ToString("N") & "@invoice-endpoint"),
                New XAttribute("timestamp", Date.Now.ToString("yyyy-MM-dd\THH:mm:ssK")),
                New XElement("Response", New XElement("Status", New XAttribute("code", intCode), New XAttribute("text", strText), strDescription))))
        Return xReply.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Close()
    End Sub
End Class

Module Program
    ' dotnet run --project stubs/InvoiceEndpoint -- <port> <supplierIdentity> <sharedSecret>
    Sub Main(args As String())
        Using endpoint As New InvoiceEndpoint(CInt(args(0)), args(1), args(2))
            Console.WriteLine("Listening on http://127.0.0.1:{0}/cxml/invoices/", args(0))
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
