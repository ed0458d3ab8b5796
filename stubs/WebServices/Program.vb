' Plain stand-ins for two outside SOAP services that can't be had here, on one small HTTP
' listener on localhost (port 8081 unless given):
' - the promotional-offer service that OfferManager.OfferManager calls: GetOfferByDealerkeyID
'   answers with the content of the first offer in offers.txt whose dealer id equals the profile's
'   DealerID and whose lead make, where the line gives one, equals the Offer's LeadMake;
' - the appraisal PDF service that wsJALNEVIA.PDFAPI calls: GetADFPDF and DealerWebService answer
'   with the address of the document for the call's transaction, destination and format, made
'   under the header's user name.
' Usage: WebServices [port]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Module Program

    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly OfferNamespace As XNamespace = "http://Miveren.ProductServices.OnlineOffer.ServiceContracts/2010/02"
    Private ReadOnly PdfNamespace As XNamespace = "http://www.appraisal-services.example/services"

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:" & If(args.Length > 0, args(0), "8081") & "/")
        listener.Start()
        Console.WriteLine("Offer and PDF service stand-ins listening on " & listener.Prefixes.First())
        Do
            Dim context = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request As XDocument
        Using reader As New StreamReader(context.Request.InputStream)
            request = XDocument.Parse(reader.ReadToEnd())
        End Using
        Dim action = If(context.Request.Headers("SOAPAction"), "").Trim(""""c)
        Dim result As XElement
        Dim name = action.Substring(action.LastIndexOf("/"c) + 1)
        Select Case name
            Case "GetOffer"
                result = New XElement(OfferNamespace + "GetOfferResult", FindOffer(request))
            Case "GetADFPDF", "DealerWebService"
                result = New XElement(PdfNamespace + (name & "Response"),
                                      New XElement(PdfNamespace + (name & "Result"), DocumentAddress(context, request)))
            Case Else
                context.Response.StatusCode = 500
                result = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"),
                                      New XElement("faultstring", "Unknown SOAPAction " & action))
        End Select
        Dim body = Encoding.UTF8.GetBytes(New XDocument(New XElement(Soap + "Envelope",
            New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName), New XElement(Soap + "Body", result))).ToString())
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.OutputStream.Write(body, 0, body.Length)
    End Sub

    Private Function Field(request As XDocument, name As String) As String
        Dim element = request.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = name)
        Return If(element Is Nothing, "", element.Value.Trim())
    End Function

    Private Function FindOffer(request As XDocument) As String
        Dim dealerId = Field(request, "DealerID"), leadMake = Field(request, "LeadMake")
        For Each line In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "offers.txt"))
            Dim parts = line.Split("|"c, 3)
            If line.StartsWith("#") OrElse parts.Length < 3 Then Continue For
            If parts(0).Trim() = dealerId AndAlso (parts(1).Trim() = "" OrElse String.Equals(parts(1).Trim(), leadMake, StringComparison.OrdinalIgnoreCase)) Then
                Return parts(2)
            End If
        Next
        Return ""
    End Function

    Private Function DocumentAddress(context As HttpListenerContext, request As XDocument) As String
        Dim header = request.Root.Element(Soap + "Header")
        Dim user = If(header Is Nothing, "", Field(New XDocument(header), "UserName"))
        Return context.Request.Url.GetLeftPart(UriPartial.Authority) & "/appraisals/" &
            Uri.EscapeDataString(user) & "/" & Uri.EscapeDataString(Field(request, "destinationCode")) & "/" &
            Uri.EscapeDataString(Field(request, "transactionid")) & "." & Field(request, "DestinationFormat").ToLowerInvariant()
    End Function

End Module
