Namespace wsJALNEVIA

    ''' <summary>
    ''' The binding that SoapHttpClientProtocol requires of every proxy class: without it, creating a
    ''' PDFAPI throws InvalidOperationException.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="PDFAPISoap", [Namespace]:="http://www.appraisal-services.example/services")>
    Partial Public Class PDFAPI
    End Class

End Namespace
