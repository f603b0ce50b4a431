' dotnet run --project example -- <CoupaURL> <ordersFolder> <errorFolder> <supplierDomain> <supplierID> <sharedSecret> <incomingOrderFile>
Module Program
    Sub Main(args As String())
        ' The six arguments go to the processor in the order given by the usage line above: target
        ' URL, orders folder, error folder, supplier domain, supplier ID and shared secret.
        Dim processor As New CSPOrders.cXMLProcessor(args(0), args(1), args(2), args(3), args(4), args(5))
        Dim strCXML As String = File.ReadAllText(args(6))
        ' A hyphen-free GUID joined to the supplier domain with "@" gives each reply its own
        ' payload ID.
        Dim strPayloadID As String = Guid.NewGuid().ToString("N") & "@" & args(3)

        ' A refused order is answered with a 401 status and is never saved or sent.
        If Not processor.AuthenticateCXML(strCXML, args(4), args(5)) Then
            Console.WriteLine(processor.XMLResponse(strPayloadID, "Unauthorized", "Sender identity or shared secret refused.", 401))
            Return
        End If

        Dim strFilename As String = Path.GetFileName(args(6))
        processor.WriteCXMLFile(strFilename, strCXML)
        Console.WriteLine(processor.XMLResponse(strPayloadID, "OK", "Order received.", 200))
        ' The order is read back by its bare file name from the orders folder it was just written
        ' to.
        Console.WriteLine(processor.SendOrder(processor.RetrieveOrder(strFilename)))
    End Sub
End Module
