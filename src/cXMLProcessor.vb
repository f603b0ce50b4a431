' Reads cXML purchase order files from a folder into a DataSet, builds a cXML invoice from that
' DataSet, posts it over HTTP and reports the status that comes back. It also builds cXML status
' responses and checks a sender's credentials. RetrieveOrder loads a file through ProcessXML and
' ToDataSet, which map the header, order header, ship-to, bill-to and line items into named
' tables. SendOrder hands that DataSet to CreateInvoice, which assembles the document from the XML
' Generators region, then serialises it with XMLToString and sends it with Post. All methods share
' the configuration properties: the input and error folders, the endpoint, the supplier
' credentials and the deployment mode. SendOrder needs a DataSet shaped by RetrieveOrder, because
' it and CreateInvoice look up tables by those names.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Every public method reads the properties below when it is called, so changing a property affects
''' only later calls.
''' </summary>
Public Class cXMLProcessor
#Region "Properties"

    Private _CoupaURL As String = "https://brareria-test.coupahost.com/cxml/invoices"
    ''' <summary>
    ''' The URL for the Coupa instance
    ''' </summary>
    Public Property CoupaURL() As String
        Get
            Return Me._CoupaURL
        End Get
        Set(ByVal value As String)
            Me._CoupaURL = value
        End Set
    End Property

    Private _XMLFilePath As String = "C:\Temp\PurchaseOrders"
    ''' <summary>
    ''' Folder path to the cXML files
    ''' </summary>
    Public Property XMLFilePath As String
        Get
            Return Me._XMLFilePath
        End Get
        Set(ByVal value As String)
            Me._XMLFilePath = value
        End Set
    End Property

    Private _ErrorLogPath As String = "C:\Temp\Error_Logs"
    ''' <summary>
    ''' Folder path to the Error files
    ''' </summary>
    Public Property ErrorLogPath As String
        Get
            Return Me._ErrorLogPath
        End Get
        Set(ByVal value As String)
            Me._ErrorLogPath = value
        End Set
    End Property

    Private _SupplierDomain As String = "SupplierDomain"
    ''' <summary>
    ''' The domain of the Supplier
    ''' </summary>
    Public Property SupplierDomain() As String
        Get
            Return Me._SupplierDomain
        End Get
        Set(ByVal value As String)
            Me._SupplierDomain = value
        End Set
    End Property

    Private _SupplierID As String = "SupplierIdentity"
    ''' <summary>
    ''' The site ID of the Supplier
    ''' </summary>
    Public Property SupplierID() As String
        Get
            Return Me._SupplierID
        End Get
        Set(ByVal value As String)
            Me._SupplierID = value
        End Set
    End Property

    ''' <summary>
    ''' Written into the Sender credential of each outgoing header. SendOrder replaces it with
    ''' asterisks before it writes any invoice copy to the error folder.
    ''' </summary>
    Private _SupplierSharedSecret As String = "secretpwd"
    ''' <summary>
    ''' The shared secret for the Supplier
    ''' </summary>
    Public Property SupplierSharedSecret() As String
        Get
            Return Me._SupplierSharedSecret
        End Get
        Set(ByVal value As String)
            Me._SupplierSharedSecret = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor does not set this, so it stays "test" unless assigned. CreateInvoiceRequest
    ''' copies it into the deploymentMode attribute of the Request element.
    ''' </summary>
    Private _Mode As String = "test"
    ''' <summary>
    ''' The deployment mode for the cXML
    ''' "production" or "test"
    ''' </summary>
    Public Property Mode() As String
        Get
            Return Me._Mode
        End Get
        Set(ByVal value As String)
            Me._Mode = value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of the cXMLProcessor class.
    ''' </summary>
    Public Sub New(strCoupaURL As String, strXMLFilePath As String, strErrorLogPath As String, strSupplierDomain As String, strSupplierID As String, strSupplierSharedSecret As String)
        Me.CoupaURL = strCoupaURL

        ' Directory.CreateDirectory also builds any missing parent folders, so a nested path works
        ' on first use. The later writes through Path.Combine and File.Create assume these folders
        ' exist.
        If Not Directory.Exists(strXMLFilePath) Then
            Directory.CreateDirectory(strXMLFilePath)
        End If
        Me.XMLFilePath = strXMLFilePath

        If Not Directory.Exists(strErrorLogPath) Then
            Directory.CreateDirectory(strErrorLogPath)
        End If
        Me.ErrorLogPath = strErrorLogPath

        ' Mode is not among the constructor parameters and keeps its default value.
        Me.SupplierDomain = strSupplierDomain
        Me.SupplierID = strSupplierID
        Me.SupplierSharedSecret = strSupplierSharedSecret
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Retrieves the Purchase Order from the XML file, processes the cXML and 
    ''' returns an populated DataSet
    ''' </summary>
    ''' <param name="strFilename">The filename of the XML file to be retrieved</param>
    ''' <returns>System.Data.DataSet</returns>
    Public Function RetrieveOrder(strFilename As String) As DataSet
        ' A bare name such as PO1.xml resolves inside XMLFilePath. Path.Combine returns a rooted
        ' strFilename unchanged, which would ignore the folder.
        Dim strPath = Path.Combine(XMLFilePath, strFilename)
        Dim strCXML As String
        Dim xDoc As XDocument
        Dim dsData As New DataSet
        ' When the file is missing, the DataSet comes back with no tables. SendOrder cannot use
        ' such a DataSet, because it reads the File and Header tables directly.
        If IO.File.Exists(strPath) Then
            strCXML = File.ReadAllText(strPath)
            xDoc = ProcessXML(strCXML)
            dsData = ToDataSet(xDoc, strPath)
        End If

        Return dsData
    End Function

    ''' <summary>
    ''' Sends the Order to Coupa
    ''' </summary>
    ''' <returns>Returns the Result string</returns>
    Public Function SendOrder(ByVal dsData As DataSet) As String
        Dim strResult As String = ""
        Dim strFilename As String = ""
        Dim strOrderID As String = ""
        Dim strReply As String = ""

        ' Filename is used only to name the error files. The PayloadID of the incoming order
        ' becomes the payloadID of the invoice document.
        If dsData.Tables("File").Rows.Count > 0 Then
            strFilename = CType(dsData.Tables("File").Rows(0).Item("Filename"), String)
        End If

        If dsData.Tables("Header").Rows.Count > 0 Then
            strOrderID = CType(dsData.Tables("Header").Rows(0).Item("PayloadID"), String)
        End If

        Dim xInvoice As XDocument = CreateInvoice(strOrderID, dsData)
        ' The invoice is serialised with a utf-8 declaration and posted to CoupaURL. Post returns
        ' the raw response body, which is parsed here as cXML.
        strReply = Post(Me.CoupaURL, XMLToString(xInvoice, Encoding.UTF8))
        Dim xReply As XDocument = XDocument.Parse(strReply)

        If xReply Is Nothing Then
            strResult = "No Response!"
            WriteErrorXMLFile("ERROR_" & strFilename, "No Response!")
        Else
            ' Success requires the code attribute to equal the text "200" exactly. Any other code
            ' yields a result such as "400: Bad Request", built from the code, a colon and the
            ' Status text.
            Dim xeResult As XElement = xReply.XPathSelectElement("cXML/Response/Status")
            If xeResult.Attribute("code").Value.Equals("200") Then
                strResult = "OK"
            Else
                strResult = xeResult.Attribute("code").Value & ": " & xeResult.Value
                ' For a source file PO1.xml, the reply goes to ERROR_PO1.xml and the masked
                ' invoice goes to ERROR_CXML_PO1.xml, both in ErrorLogPath. A repeated failure
                ' overwrites both files.
                WriteErrorXMLFile("ERROR_" & strFilename, xReply)
                ' The invoice is copied before masking, so xInvoice keeps its SharedSecret and
                ' only the logged copy shows asterisks.
                Dim xLogInvoice As New XDocument(xInvoice)
                Dim xeSecret As XElement = xLogInvoice.XPathSelectElement("cXML/Header/Sender/Credential/SharedSecret")
                If xeSecret IsNot Nothing Then xeSecret.Value = "********"
                WriteErrorXMLFile("ERROR_CXML_" & strFilename, xLogInvoice)
            End If
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Creates a Coupa compatible cXML Invoice from the dataset
    ''' </summary>
    ''' <param name="strPayloadID">The unique payload ID for the PO message</param>
    ''' <param name="dsData">The dataset containing the PO details</param>
    ''' <returns>cXML Invoice</returns>
    Public Function CreateInvoice(strPayloadID As String, dsData As DataSet) As XDocument
        Dim xInvoice As New XDocument
        Dim xns As XNamespace = XNamespace.Xml
        Dim decTotal As Decimal = 0D
        Dim strOrderID As String = ""
        ' Total and OrderID come from the order header table. Without a row there, the invoice ID
        ' is empty and every summary amount is 0.
        If dsData.Tables("OrderRequestHeader").Rows.Count > 0 Then
            decTotal = Convert.ToDecimal(dsData.Tables("OrderRequestHeader").Rows(0).Item("Total"))
            strOrderID = CType(dsData.Tables("OrderRequestHeader").Rows(0).Item("OrderID"), String)
        End If
        ' The root is built first, because every later Add and XPath lookup starts from this cXML
        ' element.
        xInvoice = CreateCXML(strPayloadID)
        If dsData.Tables("Header").Rows.Count > 0 Then
            Dim drHeader As DataRow = dsData.Tables("Header").Rows(0)
            ' The roles are swapped here. The supplier becomes From and Sender, and the order's
            ' From credential becomes To, so the invoice addresses the party that sent the order.
            ' Null columns become empty strings.
            xInvoice.Element("cXML").Add(CreateHeader(Me.SupplierDomain, Me.SupplierID, If(drHeader.IsNull("FromDomain"), "", drHeader("FromDomain")), If(drHeader.IsNull("FromIdentity"), "", drHeader("FromIdentity")), Me.SupplierDomain, Me.SupplierID, Me.SupplierSharedSecret))
        End If

        ' invoiceID is the order's OrderID. This Request must be added before the partners,
        ' because they are placed by an XPath into its InvoiceDetailRequestHeader.
        xInvoice.Element("cXML").Add(CreateInvoiceRequest(Me.Mode, strOrderID))

        If dsData.Tables("ShipTo").Rows.Count > 0 Then
            Dim drShipTo As DataRow = dsData.Tables("ShipTo").Rows(0)
            ' ShipTo is written with the role soldTo and uses the DeliverTo column as the contact
            ' name, while the BillTo block below uses its Name column.
            Dim xeShipTo As XElement = CreateInvoicePartner("soldTo", If(drShipTo.IsNull("AddressID"), "", drShipTo("AddressID")), If(drShipTo.IsNull("DeliverTo"), "", drShipTo("DeliverTo")), If(drShipTo.IsNull("Street"), "", drShipTo("Street")), If(drShipTo.IsNull("City"), "", drShipTo("City")), If(drShipTo.IsNull("State"), "", drShipTo("State")), If(drShipTo.IsNull("Postcode"), "", drShipTo("Postcode")), If(drShipTo.IsNull("Country"), "", drShipTo("Country")), If(drShipTo.IsNull("IsoCountryCode"), "", drShipTo("IsoCountryCode")), xns)
            xInvoice.XPathSelectElement("cXML/Request/InvoiceDetailRequest/InvoiceDetailRequestHeader").Add(xeShipTo)
        End If
        If dsData.Tables("BillTo").Rows.Count > 0 Then
            Dim drBillTo As DataRow = dsData.Tables("BillTo").Rows(0)
            Dim xeBillTo As XElement = CreateInvoicePartner("billTo", If(drBillTo.IsNull("AddressID"), "", drBillTo("AddressID")), If(drBillTo.IsNull("Name"), "", drBillTo("Name")), If(drBillTo.IsNull("Street"), "", drBillTo("Street")), If(drBillTo.IsNull("City"), "", drBillTo("City")), If(drBillTo.IsNull("State"), "", drBillTo("State")), If(drBillTo.IsNull("Postcode"), "", drBillTo("Postcode")), If(drBillTo.IsNull("Country"), "", drBillTo("Country")), If(drBillTo.IsNull("IsoCountryCode"), "", drBillTo("IsoCountryCode")), xns)
            xInvoice.XPathSelectElement("cXML/Request/InvoiceDetailRequest/InvoiceDetailRequestHeader").Add(xeBillTo)
        End If

        ' InvoiceDetailOrder must exist before the item loop, which appends each line to it by
        ' XPath. Its DocumentReference payloadID carries the OrderID, not the document payload ID.
        xInvoice.XPathSelectElement("cXML/Request/InvoiceDetailRequest").Add(CreateInvoiceDetailOrder(strOrderID))

        For Each drItem As DataRow In dsData.Tables("ItemOut").Rows
            ' The order line number fills both invoiceLineNumber and the item reference
            ' lineNumber. The line's Charge fills both its subtotal and gross amounts (the line tax is
            ' 0), and a null Charge becomes 0.0. Null text columns become empty strings, which
            ' then produce empty attributes or elements.
            xInvoice.XPathSelectElement("cXML/Request/InvoiceDetailRequest/InvoiceDetailOrder").Add(CreateInvoiceDetailItem(If(drItem.IsNull("Quantity"), "", drItem("Quantity")), If(drItem.IsNull("LineNumber"), "", drItem("LineNumber")), If(drItem.IsNull("UnitOfMeasure"), "", drItem("UnitOfMeasure")), If(drItem.IsNull("ChargeCurrency"), "", drItem("ChargeCurrency")), If(drItem.IsNull("UnitPrice"), "", drItem("UnitPrice")), If(drItem.IsNull("LineNumber"), "", drItem("LineNumber")), If(drItem.IsNull("ItemID"), "", drItem("ItemID")), If(drItem.IsNull("Description"), "", drItem("Description")), If(drItem.IsNull("Charge"), 0.0, drItem("Charge")), If(drItem.IsNull("Charge"), 0.0, drItem("Charge")), xns))
        Next

        ' The summary uses the order Total as the subtotal, net and due amounts, with zero tax and
        ' the fixed currency AUD. For a Total of 125.50, all three Money elements carry the same
        ' CStr text of that decimal, formatted under the current culture.
        xInvoice.XPathSelectElement("cXML/Request/InvoiceDetailRequest").Add(CreateInvoiceDetailSummary(CStr(decTotal), "", "", CStr(decTotal), CStr(decTotal), "AUD", xns))
        Return xInvoice
    End Function

    ''' <summary>
    ''' Builds a cXML status response that points at the general cXML DTD and returns it as a string
    ''' with a utf-8 declaration. The description becomes the Status element text, and the code and
    ''' text become attributes; for example, code 200 with text OK gives code="200" and text="OK".
    ''' </summary>
    Public Function XMLResponse(strPayloadID As String, strStatusText As String, strStatusDesc As String, intStatusCode As Integer) As String
        Dim xResponse As XDocument = CreateCXML(strPayloadID, "http://xml.cxml.org/schemas/cXML//cXML.dtd")
        xResponse.Element("cXML").Add(
            New XElement("Response",
                    New XElement("Status", strStatusDesc, New XAttribute("text", strStatusText), New XAttribute("code", intStatusCode))
                )
            )
        Dim strXML As String = XMLToString(xResponse, Encoding.UTF8)
        Return strXML
    End Function

    ''' <summary>
    ''' Builds the same document as XMLResponse but returns it unserialised, so the caller can
    ''' extend or save it. The code arrives as a string and is written exactly as given.
    ''' </summary>
    Public Function XMLResponseObject(strPayloadID As String, strStatusText As String, strStatusDesc As String, intStatusCode As String) As XDocument
        Dim xResponse As XDocument = CreateCXML(strPayloadID, "http://xml.cxml.org/schemas/cXML//cXML.dtd")
        xResponse.Element("cXML").Add(
            New XElement("Response",
                    New XElement("Status", strStatusDesc, New XAttribute("text", strStatusText), New XAttribute("code", intStatusCode))
                )
            )
        Return xResponse
    End Function

    ''' <summary>
    ''' Authenticate the Supplier Identity and Shared Secret against the passed parameters.
    ''' </summary>
    ''' <param name="strIdentity">The expected Supplier Identity (Site ID)</param>
    ''' <param name="strSharedSecret">The expected Shared Secret</param>
    ''' <returns>True or False</returns>
    Public Function AuthenticateCXML(strXML As String, strIdentity As String, strSharedSecret As String) As Boolean
        ' ProcessXML skips the DOCTYPE. Both the Identity and the SharedSecret elements under
        ' Sender/Credential must be present, because their values are read directly.
        Dim xDoc As XDocument = ProcessXML(strXML)
        Dim returnValue As Boolean

        Dim strSenderIdentity As String = xDoc.XPathSelectElement("cXML/Header/Sender/Credential/Identity").Value
        Dim strSenderSharedSecret As String = xDoc.XPathSelectElement("cXML/Header/Sender/Credential/SharedSecret").Value

        ' Both comparisons are exact, ordinal and case sensitive, and both must match for the
        ' method to return True.
        If strSenderIdentity.Equals(strIdentity) And strSenderSharedSecret.Equals(strSharedSecret) Then
            returnValue = True
        Else
            returnValue = False
        End If
        Return returnValue
    End Function

#End Region

#Region "XML Generators"

    ''' <summary>
    ''' Creates the cXML element
    ''' </summary>
    ''' <param name="strPayLoadID">The workOrder number for the package</param>
    ''' <returns>cXML XDocument</returns>
    Private Function CreateCXML(strPayLoadID As String) As XDocument
        ' The timestamp is local time: the date, a literal T, the hours, minutes and seconds, then
        ' the UTC offset from K, such as +10:00. The version is fixed, and the DOCTYPE points at
        ' the InvoiceDetail DTD.
        Dim xNewCXML As New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
            New XDocumentType("cXML", Nothing, "http://xml.cXML.org/schemas/cXML/1.2.020/InvoiceDetail.dtd", Nothing),
            New XElement("cXML",
                New XAttribute("timestamp", Date.Now.ToString("yyyy-MM-dd\THH:mm:ssK")),
                New XAttribute("payloadID", strPayLoadID),
                New XAttribute("version", "1.2.020")
            )
        )
        Return xNewCXML
    End Function

    ''' <summary>
    ''' Builds the same root as the overload above, but the DOCTYPE system URL comes from the
    ''' caller; the status responses use this overload.
    ''' </summary>
    Private Function CreateCXML(strPayLoadID As String, strDocTypeUrl As String) As XDocument
        Dim xNewCXML As New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
            New XDocumentType("cXML", Nothing, strDocTypeUrl, Nothing),
            New XElement("cXML",
                New XAttribute("timestamp", Date.Now.ToString("yyyy-MM-dd\THH:mm:ssK")),
                New XAttribute("payloadID", strPayLoadID),
                New XAttribute("version", "1.2.020")
            )
        )
        Return xNewCXML
    End Function

    ''' <summary>
    ''' Creates the header information of the cXML
    ''' </summary>
    ''' <param name="strFromDomain">The domain of the sending site</param>
    ''' <param name="strFromIdentity">The unique identity to be returned in invoices etc.</param>
    ''' <param name="strToDomain">The domain of the receiving site</param>
    ''' <param name="strToIdentity">The unique identity of the receiving site</param>
    ''' <returns>XElement</returns>
    Private Function CreateHeader(strFromDomain As String, strFromIdentity As String, strToDomain As String, strToIdentity As String, strSenderDomain As String, strSenderIdentity As String, strSharedSecret As String) As XElement
        ' Only Sender carries a SharedSecret. From and To each hold just a domain attribute and an
        ' Identity. The UserAgent text is fixed.
        Dim xeHeader As New XElement("Header",
                                     New XElement("From",
                                                  New XElement("Credential", New XAttribute("domain", strFromDomain),
                                                               New XElement("Identity", strFromIdentity)
                                                               )
                                                  ),
                                    New XElement("To",
                                                  New XElement("Credential", New XAttribute("domain", strToDomain),
                                                               New XElement("Identity", strToIdentity)
                                                               )
                                                  ),
                                                New XElement("Sender",
                                                         New XElement("Credential", New XAttribute("domain", strSenderDomain),
                                                              New XElement("Identity", strSenderIdentity),
                                                              New XElement("SharedSecret", strSharedSecret)
                                                              ),
                                                         New XElement("UserAgent", "Valtatia SMS Invoice Generator v1.0")
                                                      )
                                        )
        Return xeHeader
    End Function

    Private Function CreateInvoiceRequest(strDeploymentMode As String, strInvoiceID As String) As XElement
        ' invoiceDate is stamped with the current local time in the same format as the root
        ' timestamp. isTaxInLine is set to yes, and CreateInvoiceDetailItem adds a Tax element to
        ' every line.
        Dim xeInvoiceRequest As New XElement("Request",
                                           New XAttribute("deploymentMode", strDeploymentMode),
                                           New XElement("InvoiceDetailRequest",
                                               New XElement("InvoiceDetailRequestHeader",
                                                    New XAttribute("invoiceDate", Date.Now.ToString("yyyy-MM-dd\THH:mm:ssK")),
                                                    New XAttribute("invoiceID", strInvoiceID),
                                                    New XElement("InvoiceDetailHeaderIndicator"),
                                                    New XElement("InvoiceDetailLineIndicator", New XAttribute("isTaxInLine", "yes"))
                                                )
                                            )
                                        )
        Return xeInvoiceRequest
    End Function

    Private Function CreateInvoicePartner(strRole As String, strAddressID As String, strName As String, strStreet As String, strCity As String, strState As String, strPostalCode As String, strCountry As String, strIsoCountryCode As String, xnNamespace As XNamespace) As XElement
        ' Adding the xml namespace turns lang into an xml:lang attribute on Name. The address
        ' parts are built by CreatePostalAddress.
        Dim xeInvoicePartner As New XElement("InvoicePartner", New XElement("Contact", New XAttribute("role", strRole), New XAttribute("addressID", strAddressID),
            New XElement("Name", New XAttribute(xnNamespace + "lang", "en"), strName),
            CreatePostalAddress(strStreet, strCity, strState, strPostalCode, strCountry, strIsoCountryCode)
        ))
        Return xeInvoicePartner
    End Function

    Private Function CreateTelephoneNumber(strType As String, strCountryCode As String, strAreaOrCityCode As String, strNumber As String, strIsoCountryCode As String) As XElement
        ' strType becomes the name of the wrapper element around TelephoneNumber, so a value such
        ' as Phone yields a Phone element holding the country code, area code and number.
        Dim xeTelephoneNumber As New XElement(strType,
            New XElement("TelephoneNumber",
                New XElement("CountryCode", New XAttribute("isoCountryCode", strIsoCountryCode), strCountryCode),
                New XElement("AreaOrCityCode", strAreaOrCityCode),
                New XElement("Number", strNumber)
            )
        )
        Return xeTelephoneNumber
    End Function

    Private Function CreatePostalAddress(strStreet As String, strCity As String, strState As String, strPostalCode As String, strCountry As String, strIsoCountryCode As String) As XElement
        ' Street is a single element, so a street joined from several lines by GetElementsValue
        ' keeps its line breaks inside one Street.
        Dim xePostalAddress As New XElement("PostalAddress",
            New XElement("Street", strStreet),
            New XElement("City", strCity),
            New XElement("State", strState),
            New XElement("PostalCode", strPostalCode),
            New XElement("Country", New XAttribute("isoCountryCode", strIsoCountryCode), strCountry)
        )
        Return xePostalAddress
    End Function

    Private Function CreateInvoiceDetailOrder(strOrderID As String) As XElement
        ' Nests the order ID three levels deep as the payloadID attribute of DocumentReference.
        Dim xeInvoiceDetailOrder As New XElement("InvoiceDetailOrder",
                                                    New XElement("InvoiceDetailOrderInfo",
                                                        New XElement("OrderReference",
                                                                    New XElement("DocumentReference", New XAttribute("payloadID", strOrderID))
                                                                    )
                                                    )
                                        )
        Return xeInvoiceDetailOrder
    End Function


    Private Function CreateInvoiceDetailItem(strQuantity As String, strInvoiceLineNumber As String, strUnitOfMeasure As String, strCurrency As String, strUnitPrice As String, strLineNumber As String,
                                             strSupplierPartID As String, strDescription As String, strSubtotalAmount As String, strGrossAmount As String, xns As XNamespace) As XElement
        ' UnitPrice, SubtotalAmount, GrossAmount and the Tax all use the line's currency. The Tax
        ' sits between the subtotal and the gross amount, at a fixed 0 percent with zero amounts.
        Dim xeLineItem As New XElement("InvoiceDetailItem",
                            New XAttribute("quantity", strQuantity),
                            New XAttribute("invoiceLineNumber", strInvoiceLineNumber),
                            New XElement("UnitOfMeasure", strUnitOfMeasure),
                            New XElement("UnitPrice",
                                New XElement("Money", New XAttribute("currency", strCurrency), strUnitPrice)
                            ),
                            New XElement("InvoiceDetailItemReference",
                                             New XAttribute("lineNumber", strLineNumber),
                                                New XElement("ItemID",
                                                    New XElement("SupplierPartID", strSupplierPartID)
                                                ),
                                                New XElement("Description", New XAttribute(xns + "lang", "en"), strDescription)
                                                ),
                            New XElement("SubtotalAmount",
                                New XElement("Money", New XAttribute("currency", strCurrency), strSubtotalAmount)
                            ),
                            CreateTax(strCurrency, "GST", "0", "gst free", "tax", "0", "0", "", xns),
                            New XElement("GrossAmount",
                                New XElement("Money", New XAttribute("currency", strCurrency), strGrossAmount)
                            )
                        )
        Return xeLineItem
    End Function

    Private Function CreateInvoiceDetailSummary(strSubTotal As String, strSpecialHandlingAmount As String, strShippingAmount As String, strNetAmount As String, strDueAmount As String, strCurrency As String, xns As XNamespace) As XElement
        ' The children come in this order: subtotal, tax, net and due. All of them use one
        ' currency, and the tax is fixed at zero.
        Dim xeDetailSummary As New XElement("InvoiceDetailSummary",
                                New XElement("SubtotalAmount",
                                    New XElement("Money", New XAttribute("currency", strCurrency), strSubTotal)
                                ),
                            CreateTax(strCurrency, "GST", "0", "gst free", "tax", "0", "0", "", xns),
                                New XElement("NetAmount",
                                    New XElement("Money", New XAttribute("currency", strCurrency), strNetAmount)
                                ),
                                New XElement("DueAmount",
                                    New XElement("Money", New XAttribute("currency", strCurrency), strDueAmount)
                                )
                    )
        Return xeDetailSummary
    End Function

    Private Function CreateTax(strCurrency As String, strDescription As String, strTaxPercentage As String, strCategory As String, strPurpose As String, strTaxableAmount As String, strTaxAmount As String, strTaxLocation As String, xns As XNamespace) As XElement
        ' strTaxAmount fills both the Tax Money element and the TaxDetail TaxAmount, so the two
        ' always agree. Adding xns to lang gives xml:lang on Description and TaxLocation.
        Dim xeTax As New XElement("Tax",
                      New XElement("Money", New XAttribute("currency", strCurrency), strTaxAmount),
                      New XElement("Description", New XAttribute(xns + "lang", "en"), strDescription),
                      New XElement("TaxDetail", New XAttribute("percentageRate", strTaxPercentage), New XAttribute("category", strCategory), New XAttribute("purpose", strPurpose),
                          New XElement("TaxableAmount", New XElement("Money", New XAttribute("currency", strCurrency), strTaxableAmount)),
                          New XElement("TaxAmount", New XElement("Money", New XAttribute("currency", strCurrency), strTaxAmount)),
                          New XElement("TaxLocation", New XAttribute(xns + "lang", "en"), strTaxLocation)
                      )
          )
        Return xeTax
    End Function

#End Region

#Region "DataSet Generation"

    Private Function ToDataSet(xDocument As XDocument, strPath As String) As DataSet
        Dim dsResult As New DataSet
        ' The File and Header tables are always added. GetHeaderTable throws if any Header element
        ' it reads is missing.
        dsResult.Tables.Add(GetFileDetails(strPath))
        dsResult.Tables.Add(GetHeaderTable(xDocument))

        Dim xeElement As XElement
        ' Each table is named after its element's local name, so these become OrderRequestHeader,
        ' ShipTo and BillTo, the names CreateInvoice looks up. ShipTo and BillTo are found only
        ' under OrderRequestHeader.
        xeElement = xDocument.XPathSelectElement("cXML/Request/OrderRequest/OrderRequestHeader")
        If xeElement IsNot Nothing Then
            dsResult.Tables.Add(GetOrderRequestHeaderTable(xeElement))
        End If

        xeElement = xDocument.XPathSelectElement("cXML/Request/OrderRequest/OrderRequestHeader/ShipTo")
        If xeElement IsNot Nothing Then
            dsResult.Tables.Add(GetAddressTable(xeElement))
        End If

        xeElement = xDocument.XPathSelectElement("cXML/Request/OrderRequest/OrderRequestHeader/BillTo")
        If xeElement IsNot Nothing Then
            dsResult.Tables.Add(GetAddressTable(xeElement))
        End If

        Dim ieElements As IEnumerable(Of XElement)
        ' XPathSelectElements returns an empty sequence rather than Nothing when no ItemOut
        ' matches, so in that case ItemOut is added with zero rows.
        ieElements = xDocument.XPathSelectElements("cXML/Request/OrderRequest/ItemOut")
        If ieElements IsNot Nothing Then
            dsResult.Tables.Add(GetItemOutTable(ieElements))
        End If

        Return dsResult
    End Function

    Private Function GetFileDetails(strPath As String) As DataTable
        ' Filename keeps only the last path segment; for example, a path ending in
        ' PurchaseOrders\PO1.xml gives PO1.xml. SendOrder uses this name for the error files.
        Dim dtFile As DataTable = New DataTable("File")
        dtFile.Columns.Add("Path", GetType(String))
        dtFile.Columns.Add("Filename", GetType(String))

        Dim drNewRow As DataRow = dtFile.NewRow
        drNewRow("Path") = strPath
        drNewRow("Filename") = IO.Path.GetFileName(strPath)
        dtFile.Rows.Add(drNewRow)

        Return dtFile
    End Function

    Private Function GetHeaderTable(xDocument As XDocument) As DataTable
        Dim dtHeader As DataTable = New DataTable("Header")
        dtHeader.Columns.Add("PayloadID", GetType(String))
        dtHeader.Columns.Add("Timestamp", GetType(Date))
        dtHeader.Columns.Add("FromDomain", GetType(String))
        dtHeader.Columns.Add("FromIdentity", GetType(String))
        dtHeader.Columns.Add("ToDomain", GetType(String))
        dtHeader.Columns.Add("ToIdentity", GetType(String))
        dtHeader.Columns.Add("SenderDomain", GetType(String))
        dtHeader.Columns.Add("SenderIdentity", GetType(String))
        dtHeader.Columns.Add("SharedSecret", GetType(String))

        ' Each element and attribute is read through .Value directly, so a missing one throws. The
        ' DataRow converts the timestamp text to the Date column type, so the text must parse as a
        ' date.
        Dim drNewRow As DataRow = dtHeader.NewRow
        drNewRow("PayloadID") = xDocument.Element("cXML").Attribute("payloadID").Value
        drNewRow("Timestamp") = xDocument.Element("cXML").Attribute("timestamp").Value
        drNewRow("FromDomain") = xDocument.XPathSelectElement("cXML/Header/From/Credential").Attribute("domain").Value
        drNewRow("FromIdentity") = xDocument.XPathSelectElement("cXML/Header/From/Credential/Identity").Value
        drNewRow("ToDomain") = xDocument.XPathSelectElement("cXML/Header/To/Credential").Attribute("domain").Value
        drNewRow("ToIdentity") = xDocument.XPathSelectElement("cXML/Header/To/Credential/Identity").Value
        drNewRow("SenderDomain") = xDocument.XPathSelectElement("cXML/Header/Sender/Credential").Attribute("domain").Value
        drNewRow("SenderIdentity") = xDocument.XPathSelectElement("cXML/Header/Sender/Credential/Identity").Value
        drNewRow("SharedSecret") = xDocument.XPathSelectElement("cXML/Header/Sender/Credential/SharedSecret").Value

        dtHeader.Rows.Add(drNewRow)

        Return dtHeader
    End Function

    Private Function GetOrderRequestHeaderTable(xeElement As XElement) As DataTable
        'OrderRequestHeader;OrderID,OrderDate,Currency,Total,ShippingCurrency,ShippingAmount,ShippingDescription,ContactName,ContactEmail
        Dim dtOrderHeader As DataTable = New DataTable(xeElement.Name.LocalName)
        dtOrderHeader.Columns.Add("OrderID", GetType(String))
        dtOrderHeader.Columns.Add("OrderDate", GetType(Date))
        dtOrderHeader.Columns.Add("Currency", GetType(String))
        dtOrderHeader.Columns.Add("Total", GetType(Decimal))
        dtOrderHeader.Columns.Add("ShippingCurrency", GetType(String))
        dtOrderHeader.Columns.Add("ShippingAmount", GetType(Decimal))
        dtOrderHeader.Columns.Add("ShippingDescription", GetType(String))
        dtOrderHeader.Columns.Add("ContactName", GetType(String))
        dtOrderHeader.Columns.Add("ContactEmail", GetType(String))

        ' OrderDate, Total and ShippingAmount are assigned as text, and the column types convert
        ' them to Date and Decimal; for example, Total text 125.50 becomes a decimal, which
        ' CreateInvoice reads back with Convert.ToDecimal.
        Dim drNewRow As DataRow = dtOrderHeader.NewRow
        drNewRow("OrderID") = xeElement.Attribute("orderID").Value
        drNewRow("OrderDate") = xeElement.Attribute("orderDate").Value
        drNewRow("Currency") = xeElement.XPathSelectElement("./Total/Money").Attribute("currency").Value
        drNewRow("Total") = xeElement.XPathSelectElement("./Total/Money").Value
        drNewRow("ShippingCurrency") = xeElement.XPathSelectElement("./Shipping/Money").Attribute("currency").Value
        drNewRow("ShippingAmount") = xeElement.XPathSelectElement("./Shipping/Money").Value
        drNewRow("ShippingDescription") = xeElement.XPathSelectElement("./Shipping/Description").Value
        drNewRow("ContactName") = xeElement.XPathSelectElement("./Contact/Name").Value
        drNewRow("ContactEmail") = xeElement.XPathSelectElement("./Contact/Email").Value

        ' Each Extrinsic adds a String column named by its first attribute's value; for example,
        ' name="CostCentre" gives a CostCentre column. Blank names are skipped, and a repeated
        ' name overwrites the earlier value in this single row.
        For Each xeExtrinsic As XElement In xeElement.XPathSelectElements("./Extrinsic")
            If Not String.IsNullOrWhiteSpace(xeExtrinsic.FirstAttribute.Value) Then
                If Not dtOrderHeader.Columns.Contains(xeExtrinsic.FirstAttribute.Value) Then
                    dtOrderHeader.Columns.Add(xeExtrinsic.FirstAttribute.Value, GetType(String))
                End If
                drNewRow(xeExtrinsic.FirstAttribute.Value) = xeExtrinsic.Value
            End If
        Next

        dtOrderHeader.Rows.Add(drNewRow)

        Return dtOrderHeader
    End Function

    Private Function GetAddressTable(xeElement As XElement) As DataTable
        'AddressTable;AddressID,Name,DeliverTo,Street,City,State,Postcode,Country,IsoCountryCode,EmailName,Email
        Dim dtAddress As DataTable = New DataTable(xeElement.Name.LocalName)
        dtAddress.Columns.Add("AddressID", GetType(String))
        dtAddress.Columns.Add("Name", GetType(String))
        dtAddress.Columns.Add("DeliverTo", GetType(String))
        dtAddress.Columns.Add("Street", GetType(String))
        dtAddress.Columns.Add("City", GetType(String))
        dtAddress.Columns.Add("State", GetType(String))
        dtAddress.Columns.Add("Postcode", GetType(String))
        dtAddress.Columns.Add("Country", GetType(String))
        dtAddress.Columns.Add("IsoCountryCode", GetType(String))
        dtAddress.Columns.Add("EmailName", GetType(String))
        dtAddress.Columns.Add("Email", GetType(String))

        Dim drNewRow As DataRow = dtAddress.NewRow()

        ' All of these paths sit under Address, and each read throws if its element or attribute
        ' is absent. That includes DeliverTo and Email, even though CreateInvoice reads only some
        ' of these columns.
        drNewRow("AddressID") = xeElement.XPathSelectElement("./Address").Attribute("addressID").Value
        drNewRow("Name") = xeElement.XPathSelectElement("./Address/Name").Value
        drNewRow("DeliverTo") = xeElement.XPathSelectElement("./Address/PostalAddress/DeliverTo").Value
        ' All Street lines are joined, so two Street elements give one value with CRLF between
        ' them.
        drNewRow("Street") = GetElementsValue(xeElement.XPathSelectElements("./Address/PostalAddress/Street"))
        drNewRow("City") = xeElement.XPathSelectElement("./Address/PostalAddress/City").Value
        drNewRow("State") = xeElement.XPathSelectElement("./Address/PostalAddress/State").Value
        drNewRow("Postcode") = xeElement.XPathSelectElement("./Address/PostalAddress/PostalCode").Value
        drNewRow("Country") = xeElement.XPathSelectElement("./Address/PostalAddress/Country").Value
        drNewRow("IsoCountryCode") = xeElement.XPathSelectElement("./Address/PostalAddress/Country").Attribute("isoCountryCode").Value
        drNewRow("EmailName") = xeElement.XPathSelectElement("./Address/Email").Attribute("name").Value
        drNewRow("Email") = xeElement.XPathSelectElement("./Address/Email").Value

        dtAddress.Rows.Add(drNewRow)

        Return dtAddress
    End Function

    Private Function GetItemOutTable(ieElements As IEnumerable(Of XElement)) As DataTable
        Dim dtLineItems As DataTable = New DataTable("ItemOut")
        dtLineItems.Columns.Add("ItemID", GetType(String))
        dtLineItems.Columns.Add("LineNumber", GetType(String))
        ' Quantity, UnitPrice and Charge are Decimal, and RequestedDeliveryDate is Date. The
        ' attribute and element text must therefore convert to those types, or the assignment
        ' throws.
        dtLineItems.Columns.Add("Quantity", GetType(Decimal))
        dtLineItems.Columns.Add("RequestedDeliveryDate", GetType(Date))
        dtLineItems.Columns.Add("UnitPrice", GetType(Decimal))
        dtLineItems.Columns.Add("Description", GetType(String))
        dtLineItems.Columns.Add("UnitOfMeasure", GetType(String))
        dtLineItems.Columns.Add("ClassificationDomain", GetType(String))
        dtLineItems.Columns.Add("Classification", GetType(String))
        dtLineItems.Columns.Add("ChargeCurrency", GetType(String))
        dtLineItems.Columns.Add("Charge", GetType(Decimal))

        For Each xeLineItem As XElement In ieElements
            Dim drNewRow As DataRow = dtLineItems.NewRow()

            ' ItemID
            drNewRow("ItemID") = xeLineItem.XPathSelectElement("./ItemID/SupplierPartID").Value
            ' LineNumber
            drNewRow("LineNumber") = xeLineItem.Attribute("lineNumber").Value
            ' Quantity
            drNewRow("Quantity") = xeLineItem.Attribute("quantity").Value
            ' RequestedDeliveryDate
            drNewRow("RequestedDeliveryDate") = xeLineItem.Attribute("requestedDeliveryDate").Value
            ' UnitPrice
            drNewRow("UnitPrice") = xeLineItem.XPathSelectElement("./ItemDetail/UnitPrice/Money").Value
            ' Description
            drNewRow("Description") = xeLineItem.XPathSelectElement("./ItemDetail/Description").Value
            ' UnitOfMeasure
            drNewRow("UnitOfMeasure") = xeLineItem.XPathSelectElement("./ItemDetail/UnitOfMeasure").Value
            ' ClassificationDomain
            drNewRow("ClassificationDomain") = xeLineItem.XPathSelectElement("./ItemDetail/Classification").Attribute("domain").Value
            ' Classification
            drNewRow("Classification") = xeLineItem.XPathSelectElement("./ItemDetail/Classification").Value

            ' Extrinsic columns are added when a name first appears, so rows added earlier hold
            ' DBNull in those columns.
            For Each xeExtrinsic As XElement In xeLineItem.XPathSelectElements("./Extrinsic")
                If Not String.IsNullOrWhiteSpace(xeExtrinsic.FirstAttribute.Value) Then
                    If Not dtLineItems.Columns.Contains(xeExtrinsic.FirstAttribute.Value) Then
                        dtLineItems.Columns.Add(xeExtrinsic.FirstAttribute.Value, GetType(String))
                    End If
                    drNewRow(xeExtrinsic.FirstAttribute.Value) = xeExtrinsic.Value
                End If
            Next

            ' ChargeCurrency
            drNewRow("ChargeCurrency") = xeLineItem.XPathSelectElement("./Distribution/Charge/Money").Attribute("currency").Value
            ' Charge
            drNewRow("Charge") = xeLineItem.XPathSelectElement("./Distribution/Charge/Money").Value

            dtLineItems.Rows.Add(drNewRow)
        Next
        Return dtLineItems
    End Function

    Private Function GetElementsValue(ieElements As IEnumerable(Of XElement)) As String
        ' Empty input gives an empty string, and a single element gives its text unchanged.
        Dim lstResult As New List(Of String)
        For Each xeElement As XElement In ieElements
            lstResult.Add(xeElement.Value)
        Next
        Return String.Join(vbCrLf, lstResult)
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Loads and processes the XML string into an XDocument
    ''' </summary>
    ''' <param name="strCXML">The XML sting contained the cxml file</param>
    ''' <returns>Returns an XDocument object</returns>
    Private Function ProcessXML(strCXML As String) As XDocument
        Dim sr As StringReader = New StringReader(strCXML)
        Dim settings As XmlReaderSettings = New XmlReaderSettings()
        Dim xDoc As New XDocument

        ' With the default Prohibit setting, XmlReader throws on the DOCTYPE that cXML files
        ' carry. Ignore skips it, and with no resolver the referenced DTD is never fetched, so no
        ' defaults from it are applied.
        settings.XmlResolver = Nothing
        settings.DtdProcessing = DtdProcessing.Ignore

        Using reader As XmlReader = XmlReader.Create(sr, settings)
            xDoc = XDocument.Load(reader)
        End Using

        Return xDoc
    End Function

    Private Function Post(ByVal strBaseUri As String, Optional ByVal strData As String = Nothing) As String
        Try
            Dim uri As Uri = New Uri(strBaseUri)
            ' ContentLength is the UTF-8 byte count, not the character count, so multi-byte
            ' characters are counted in full. strData must not be Nothing, because GetBytes
            ' rejects a null string.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(strData)
            Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(uri), System.Net.HttpWebRequest)
            request.AutomaticDecompression = System.Net.DecompressionMethods.Deflate Or System.Net.DecompressionMethods.GZip
            request.ContentLength = byteArray.Length()
            request.ContentType = "application/xml"
            request.Method = "POST"
            ' Timeout is in milliseconds, so the request gives up after 10 seconds.
            request.Timeout = 10000

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' A non-success HTTP status makes GetResponse throw a WebException, which leaves
            ' through the Catch. SendOrder therefore only parses bodies from successful responses.
            Using response As System.Net.HttpWebResponse = CType(request.GetResponse, System.Net.HttpWebResponse)
                Using responseStream As Stream = response.GetResponseStream()
                    ' StreamReader reads UTF-8 by default unless the body starts with a byte order
                    ' mark for another encoding.
                    Using responseReader As StreamReader = New StreamReader(responseStream)
                        Dim responseFromServer As String = responseReader.ReadToEnd
                        Return responseFromServer
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' File.Create replaces any existing file of the same name in XMLFilePath. The method returns
    ''' the full path it wrote.
    ''' </summary>
    Public Function WriteCXMLFile(strFilename As String, strData As String) As String
        Dim strPath As String = Path.Combine(XMLFilePath, strFilename)
        Using fs As FileStream = File.Create(strPath)
            Dim info As Byte() = New UTF8Encoding(True).GetBytes(strData)
            fs.Write(info, 0, info.Length)
            fs.Close()
        End Using
        Return strPath
    End Function

    ''' <summary>
    ''' XDocument.Save writes the document's own declaration and indented formatting, replacing any
    ''' existing file.
    ''' </summary>
    Public Function WriteCXMLFile(strFilename As String, xDocument As XDocument) As String
        Dim strPath As String = Path.Combine(XMLFilePath, strFilename)
        xDocument.Save(strPath)
        Return strPath
    End Function

    ''' <summary>
    ''' Same write as WriteCXMLFile, but into ErrorLogPath; SendOrder calls it with plain text such
    ''' as "No Response!".
    ''' </summary>
    Public Function WriteErrorXMLFile(strFilename As String, strData As String) As String
        Dim strPath As String = Path.Combine(ErrorLogPath, strFilename)

        Using fs As FileStream = File.Create(strPath)
            Dim info As Byte() = New UTF8Encoding(True).GetBytes(strData)
            fs.Write(info, 0, info.Length)
            fs.Close()
        End Using
        Return strPath
    End Function

    ''' <summary>
    ''' SendOrder uses this overload to store the reply and the masked invoice copy.
    ''' </summary>
    Public Function WriteErrorXMLFile(strFilename As String, xDocument As XDocument) As String
        Dim strPath As String = Path.Combine(ErrorLogPath, strFilename)
        xDocument.Save(strPath)
        Return strPath
    End Function

    Private Function XMLToString(xDocument As XDocument, eEncoding As Encoding) As String
        ' The declaration is replaced on the document passed in, so the caller's XDocument keeps
        ' the utf-8 declaration afterwards.
        xDocument.Declaration = New XDeclaration("1.0", "utf-8", Nothing)
        ' A plain StringWriter reports UTF-16, which XDocument.Save would write into the
        ' declaration. This writer reports UTF-8, so the returned string declares utf-8.
        Using utf8Writer As New UTF8StringWriter()
            xDocument.Save(utf8Writer, SaveOptions.None)
            Return utf8Writer.ToString()
        End Using
    End Function

    ''' <summary>
    ''' A StringWriter whose only change is the Encoding it reports, which Save reads when writing
    ''' the declaration.
    ''' </summary>
    Private Class UTF8StringWriter
        Inherits StringWriter

        Public Overrides ReadOnly Property Encoding() As Encoding
            Get
                Return System.Text.Encoding.UTF8
            End Get
        End Property
    End Class
#End Region

End Class
