' The appraisal PDF service client, wsJALNEVIA.PDFAPI, against its stand-in.
Public Class PdfServiceTests

    <Fact>
    Public Sub GetADFPDFAndDealerWebServiceSendTheirArgumentsWithTheHeader()
        Dim pdf As New wsJALNEVIA.PDFAPI With {.Url = "http://localhost:8081/PDFAPI.asmx"}
        pdf.AppraisalWebServiceHeader = New wsJALNEVIA.AppraisalWebServiceParameters With {.UserName = "dealer7", .Password = "secret", .accessLevel = "1"}
        Assert.Equal("http://localhost:8081/appraisals/dealer7/nbsTANDEM/T42.pdf",
                     pdf.GetADFPDF("nbsTANDEM", "T42", "PDF", "0", "SearchInventoryURL", "910", "1"))

        ' The asynchronous DealerWebService call hands its completion handler the service's answer.
        Dim answer As New Threading.Tasks.TaskCompletionSource(Of String)
        AddHandler pdf.DealerWebServiceCompleted, Sub(sender, e) answer.SetResult(e.Result)
        pdf.DealerWebServiceAsync("nbsTANDEM", "T43", "HTML", "0", "SearchInventoryURL", "910", "1")
        Assert.True(answer.Task.Wait(30000))
        Assert.Equal("http://localhost:8081/appraisals/dealer7/nbsTANDEM/T43.html", answer.Task.Result)
    End Sub

End Class
