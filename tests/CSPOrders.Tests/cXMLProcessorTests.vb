''' <summary>
''' Exercises cXMLProcessor against a sample order request copied next to the test assembly. xUnit
''' builds a new instance for each fact, so each test gets its own temporary root holding an orders
''' and an errors folder, and Dispose deletes that root. RetrieveSample writes the sample into the
''' orders folder and reads it back as a DataSet, which then feeds CreateInvoice and SendOrder. The
''' SendOrder tests post to a local InvoiceEndpoint on a free loopback port. That endpoint is
''' started with the same identity and secret the processor gets by default, so only a processor
''' built with another secret is refused with a 401 and leaves error files behind.
''' </summary>
Public Class cXMLProcessorTests
    Implements IDisposable

    Private Const SampleFile As String = "OrderRequest.xml"
    ''' <summary>
    ''' A fresh GUID per instance keeps tests from seeing one another's files.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "csporders-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _orders As String = Path.Combine(_root, "orders")
    Private ReadOnly _errors As String = Path.Combine(_root, "errors")
    ''' <summary>
    ''' The expected values asserted below (PO-1001, BUYER-42, a total of 65) all come from this
    ''' sample.
    ''' </summary>
    Private ReadOnly _sample As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, SampleFile))
    ''' <summary>
    ''' Only StartEndpoint sets this, so it stays Nothing in tests that never post; Dispose uses ?.
    ''' for that reason.
    ''' </summary>
    Private _endpoint As InvoiceEndpoint.InvoiceEndpoint

    ''' <summary>
    ''' The empty URL suits tests that never send. The secret "s3cret" matches the endpoint's
    ''' credential, so passing any other secret is how a refused invoice is produced.
    ''' </summary>
    Private Function NewProcessor(Optional strURL As String = "", Optional strSecret As String = "s3cret") As CSPOrders.cXMLProcessor
        Return New CSPOrders.cXMLProcessor(strURL, _orders, _errors, "NetworkID", "SUPPLIER-7", strSecret)
    End Function

    Private Function RetrieveSample(processor As CSPOrders.cXMLProcessor) As DataSet
        ' RetrieveOrder looks the name up in the orders folder, so the sample must be written
        ' there first.
        processor.WriteCXMLFile(SampleFile, _sample)
        Return processor.RetrieveOrder(SampleFile)
    End Function

    ' Starts the stand-in invoice endpoint on a free loopback port and returns its URL.
    Private Function StartEndpoint() As String
        ' Port 0 makes the OS choose a free port. The probe is stopped so that HttpListener can
        ' bind that port itself.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim intPort As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        ' These credentials equal NewProcessor's supplier ID and default secret, so an unchanged
        ' processor's invoice is accepted.
        _endpoint = New InvoiceEndpoint.InvoiceEndpoint(intPort, "SUPPLIER-7", "s3cret")
        Return "http://127.0.0.1:" & intPort & "/cxml/invoices/"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _endpoint?.Dispose()
        ' A test that wrote nothing may have no root, hence the Exists check. The recursive delete
        ' removes both folders with their files.
        If Directory.Exists(_root) Then Directory.Delete(_root, True)
    End Sub

    <Fact>
    Public Sub RetrieveOrder_ReadsEveryTableOfTheSampleOrder()
        Dim dsData As DataSet = RetrieveSample(NewProcessor())

        ' Names are compared as an ordered array, so RetrieveOrder must add the tables in exactly
        ' this order.
        Assert.Equal({"File", "Header", "OrderRequestHeader", "ShipTo", "BillTo", "ItemOut"}, dsData.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).ToArray())
        Assert.Equal(SampleFile, CStr(dsData.Tables("File").Rows(0)("Filename")))
        Dim drHeader As DataRow = dsData.Tables("Header").Rows(0)
        Assert.Equal("1765800000.4711@buyer.example", CStr(drHeader("PayloadID")))
        Assert.Equal("BUYER-42", CStr(drHeader("FromIdentity")))
        Assert.Equal("s3cret", CStr(drHeader("SharedSecret")))
        Dim drOrder As DataRow = dsData.Tables("OrderRequestHeader").Rows(0)
        Assert.Equal("PO-1001", CStr(drOrder("OrderID")))
        ' The order total of 65 equals the two line amounts, 25.00 and 40.00, that CreateInvoice
        ' produces below.
        Assert.Equal(65D, CDec(drOrder("Total")))
        Assert.Equal("Road freight", CStr(drOrder("ShippingDescription")))
        Assert.Equal("CC-300", CStr(drOrder("CostCentre")))
        ' The two street lines are expected joined by vbCrLf, and CreateInvoice must carry that
        ' break unchanged into the invoice.
        Assert.Equal("Level 2" & vbCrLf & "10 Main St", CStr(dsData.Tables("ShipTo").Rows(0)("Street")))
        Assert.Equal("Jane Doe", CStr(dsData.Tables("ShipTo").Rows(0)("DeliverTo")))
        Assert.Equal("Buyer Accounts", CStr(dsData.Tables("BillTo").Rows(0)("Name")))
        Dim dtItems As DataTable = dsData.Tables("ItemOut")
        Assert.Equal(2, dtItems.Rows.Count)
        Assert.Equal("PART-B", CStr(dtItems.Rows(1)("ItemID")))
        Assert.Equal(2D, CDec(dtItems.Rows(0)("Quantity")))
        Assert.Equal(25D, CDec(dtItems.Rows(0)("Charge")))
        Assert.Equal("44121600", CStr(dtItems.Rows(0)("Classification")))
    End Sub

    <Fact>
    Public Sub RetrieveOrder_MissingFileGivesNoTables()
        ' A missing file gives an empty DataSet rather than an exception.
        Assert.Empty(NewProcessor().RetrieveOrder("absent.xml").Tables)
    End Sub

    <Fact>
    Public Sub CreateInvoice_TurnsTheOrderIntoAnInvoiceFromTheSupplier()
        Dim processor = NewProcessor()
        ' The roles are swapped in the invoice: the buyer from the order's From becomes To, and
        ' the processor's supplier ID and secret fill From and Sender.
        Dim xInvoice As XDocument = processor.CreateInvoice("payload-1", RetrieveSample(processor))

        Assert.Equal("payload-1", xInvoice.Root.Attribute("payloadID").Value)
        Assert.Equal("BUYER-42", xInvoice.XPathSelectElement("cXML/Header/To/Credential/Identity").Value)
        ' The To domain is expected to be DUNS, not the "NetworkID" domain the processor was built
        ' with.
        Assert.Equal("DUNS", xInvoice.XPathSelectElement("cXML/Header/To/Credential").Attribute("domain").Value)
        Assert.Equal("SUPPLIER-7", xInvoice.XPathSelectElement("cXML/Header/From/Credential/Identity").Value)
        Assert.Equal("SUPPLIER-7", xInvoice.XPathSelectElement("cXML/Header/Sender/Credential/Identity").Value)
        Assert.Equal("s3cret", xInvoice.XPathSelectElement("cXML/Header/Sender/Credential/SharedSecret").Value)
        Dim xeHeader As XElement = xInvoice.XPathSelectElement("cXML/Request/InvoiceDetailRequest/InvoiceDetailRequestHeader")
        ' The invoice ID reuses the order ID.
        Assert.Equal("PO-1001", xeHeader.Attribute("invoiceID").Value)
        Dim xeSoldTo As XElement = xeHeader.XPathSelectElement("InvoicePartner/Contact[@role='soldTo']")
        ' The soldTo partner is built from the ShipTo row: its address ID and its DeliverTo name.
        Assert.Equal("SHIP-1", xeSoldTo.Attribute("addressID").Value)
        Assert.Equal("Jane Doe", xeSoldTo.Element("Name").Value)
        Assert.Equal("Level 2" & vbCrLf & "10 Main St", xeSoldTo.XPathSelectElement("PostalAddress/Street").Value)
        Dim xeBillTo As XElement = xeHeader.XPathSelectElement("InvoicePartner/Contact[@role='billTo']")
        Assert.Equal("Buyer Accounts", xeBillTo.Element("Name").Value)
        Assert.Equal("Sydney", xeBillTo.XPathSelectElement("PostalAddress/City").Value)
        Dim xeItems = xInvoice.XPathSelectElements("cXML/Request/InvoiceDetailRequest/InvoiceDetailOrder/InvoiceDetailItem").ToList()
        Assert.Equal(2, xeItems.Count)
        Assert.Equal("PART-B", xeItems(1).XPathSelectElement("InvoiceDetailItemReference/ItemID/SupplierPartID").Value)
        ' Amounts are written with two decimals, so the charge of 25 becomes "25.00".
        Assert.Equal("25.00", xeItems(0).XPathSelectElement("SubtotalAmount/Money").Value)
        Assert.Equal("25.00", xeItems(0).XPathSelectElement("GrossAmount/Money").Value)
        Assert.Equal("40.00", xeItems(1).XPathSelectElement("GrossAmount/Money").Value)
        Dim xeSummary As XElement = xInvoice.XPathSelectElement("cXML/Request/InvoiceDetailRequest/InvoiceDetailSummary")
        ' Subtotal, net and due are all 65.00 = 25.00 + 40.00, so no tax or discount is applied
        ' between them.
        For Each strAmount In {"SubtotalAmount", "NetAmount", "DueAmount"}
            Assert.Equal("65.00", xeSummary.Element(strAmount).Element("Money").Value)
        Next
    End Sub

    <Fact>
    Public Sub AuthenticateCXML_ChecksSenderIdentityAndSecret()
        Dim processor = NewProcessor()
        Assert.True(processor.AuthenticateCXML(_sample, "SUPPLIER-7", "s3cret"))
        ' Identity and secret must both match; a wrong value in either one fails.
        Assert.False(processor.AuthenticateCXML(_sample, "SUPPLIER-7", "wrong"))
        Assert.False(processor.AuthenticateCXML(_sample, "BUYER-42", "s3cret"))
    End Sub

    <Fact>
    Public Sub XMLResponse_WritesTheStatusInTextAndDocumentForm()
        Dim processor = NewProcessor()
        ' XMLResponse takes an integer code and returns text, while XMLResponseObject takes the
        ' code as a string and returns an XDocument. The loop checks that both give the same
        ' payload ID, code, text and description.
        For Each xReply In {XDocument.Parse(processor.XMLResponse("p-1", "OK", "Accepted", 200)), processor.XMLResponseObject("p-1", "OK", "Accepted", "200")}
            Assert.Equal("p-1", xReply.Root.Attribute("payloadID").Value)
            Dim xeStatus As XElement = xReply.XPathSelectElement("cXML/Response/Status")
            Assert.Equal("200", xeStatus.Attribute("code").Value)
            Assert.Equal("OK", xeStatus.Attribute("text").Value)
            Assert.Equal("Accepted", xeStatus.Value)
        Next
    End Sub

    <Fact>
    Public Sub WriteFiles_LandInTheirFolderAndReplaceTheSameName()
        Dim processor = NewProcessor()
        Dim xFirst As New XDocument(New XElement("first"))
        Dim xSecond As New XDocument(New XElement("second"))

        ' The call returns the full path it wrote. A second write under the same name replaces the
        ' content, for both the string and the XDocument overloads.
        Assert.Equal(Path.Combine(_orders, "a.xml"), processor.WriteCXMLFile("a.xml", "one"))
        processor.WriteCXMLFile("a.xml", "two")
        Assert.Equal("two", File.ReadAllText(Path.Combine(_orders, "a.xml")))
        processor.WriteCXMLFile("b.xml", xFirst)
        processor.WriteCXMLFile("b.xml", xSecond)
        Assert.Equal("second", XDocument.Load(Path.Combine(_orders, "b.xml")).Root.Name.LocalName)

        ' The error folder follows the same contract as the orders folder.
        Assert.Equal(Path.Combine(_errors, "a.xml"), processor.WriteErrorXMLFile("a.xml", "one"))
        processor.WriteErrorXMLFile("a.xml", "two")
        Assert.Equal("two", File.ReadAllText(Path.Combine(_errors, "a.xml")))
        processor.WriteErrorXMLFile("b.xml", xFirst)
        processor.WriteErrorXMLFile("b.xml", xSecond)
        Assert.Equal("second", XDocument.Load(Path.Combine(_errors, "b.xml")).Root.Name.LocalName)
    End Sub

    <Fact>
    Public Sub SendOrder_AcceptedInvoiceGivesOK()
        Dim processor = NewProcessor(StartEndpoint())
        ' An invoice the endpoint accepts gives "OK" and leaves the errors folder empty.
        Assert.Equal("OK", processor.SendOrder(RetrieveSample(processor)))
        Assert.Empty(Directory.GetFiles(_errors))
    End Sub

    <Fact>
    Public Sub SendOrder_RefusedInvoiceWritesErrorFilesWithTheSecretMasked()
        ' The secret "wrong" travels in the invoice's Sender credential, so the endpoint, which
        ' expects "s3cret", answers 401.
        Dim processor = NewProcessor(StartEndpoint(), "wrong")
        ' A refusal comes back as the status code followed by ": ".
        Assert.StartsWith("401: ", processor.SendOrder(RetrieveSample(processor)))

        ' A refusal leaves two files: the reply under ERROR_ plus the order file name, and the
        ' invoice sent under ERROR_CXML_ plus that name.
        Dim xReply As XDocument = XDocument.Load(Path.Combine(_errors, "ERROR_" & SampleFile))
        Assert.Equal("401", xReply.XPathSelectElement("cXML/Response/Status").Attribute("code").Value)
        Dim xInvoice As XDocument = XDocument.Load(Path.Combine(_errors, "ERROR_CXML_" & SampleFile))
        ' The saved invoice has its shared secret replaced by eight asterisks, so the error file
        ' holds no credential.
        Assert.Equal("********", xInvoice.XPathSelectElement("cXML/Header/Sender/Credential/SharedSecret").Value)
        Assert.Equal("PO-1001", xInvoice.XPathSelectElement("cXML/Request/InvoiceDetailRequest/InvoiceDetailRequestHeader").Attribute("invoiceID").Value)
    End Sub
End Class
