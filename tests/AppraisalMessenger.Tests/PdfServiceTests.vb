' The appraisal PDF service client, wsJALNEVIA.PDFAPI, against its stand-in.
Public Class PdfServiceTests

    <Fact>
    Public Sub GetADFPDFSendsItsArgumentsWithTheHeader()
        Dim pdf As New wsJALNEVIA.PDFAPI With {.Url = "http://localhost:8081/PDFAPI.asmx"}
        pdf.AppraisalWebServiceHeader = New wsJALNEVIA.AppraisalWebServiceParameters With {.UserName = "dealer7", .Password = "secret", .accessLevel = "1"}
        Assert.Equal("http://localhost:8081/appraisals/dealer7/nbsTANDEM/T42.pdf",
                     pdf.GetADFPDF("nbsTANDEM", "T42", "PDF", "0", "SearchInventoryURL", "910", "1"))
    End Sub

End Class
