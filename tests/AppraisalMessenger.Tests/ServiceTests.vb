' Each timer pass of the program's own service against the database, mail and offer servers.
Public Class ServiceTests

    Private ReadOnly service As New AppraisalMessenger()
    Private Shared ReadOnly Created As Date = Date.Now.AddHours(-1)

    Public Sub New()
        Servers.EmptyTables()
        ' As Timer_Elapsed does before each pass.
        service.SetServiceParams()
    End Sub

    Private Shared Function Id(name As String) As String
        Return "T" & Servers.RunId & name
    End Function

    Private Shared Sub AddDealer(code As String, ParamArray extra() As Object)
        Servers.Insert("dealers", New Object() {"dealercode", code, "dname", "Sunshine Motors", "daddress1", "1 Main St",
            "dcity", "Miami", "dstate", "FL", "dzip", "33101", "dphone", "305-555-0100", "dsalescontact1", "Bob",
            "dsalescontact3", "Carla", "dendoklink", "http://dealer.example/"}.Concat(extra).ToArray())
        Servers.Insert("dealeremail", "dealercode", code, "emailtocertificate", "sales@dealer.example;manager@dealer.example",
            "emailfromcertificate", "certs@dealer.example", "emailbcccertificate", "repo@appraisal.example",
            "emailcertificatesubject", "Your appraisal")
        ' One line a part, as HTML templates are written: SMTP refuses lines over 1000 characters.
        Dim parts = {"<h1>{#LCDEALERNAME#}</h1><p>{#LCDEALERADDRESS#}{#LCDEALERCITY#}{#LCDEALERSTATE#}{#LCDEALERZIP#} {#LCDEALERPHONE#}</p><p>{#LCDEALERSALESCONTACT#}</p>",
            "<p>{#LCNAME1#} {#LCNAME2#}, {#LCADDRESS#}, {#LCPHONE1#} / {#LCPHONE2#}, {#LCEMAIL#}</p>",
            "<p>{#LCYEAR#}|{#LCMAKE#}|{#LCMODEL#}|{#LCCOLOR#}|{#LCMILES#}</p><p>{#LCNEWYEAR#}|{#LCNEWMAKE#}|{#LCNEWMODEL#}</p>",
            "<p>Value {#LCPRICE#} - {#LCHIGHERPRICE#} until {#LCOFFEREXPIRES#}; created {#LCCREATEDATE#}; {#LCTRANSID#}</p>",
            "<p>{#LCEQUIP#}</p><table>{#LCCONDREP#}</table>", "{#URLSEARCHINVENTORY#}{#URLCREDITAPPLICATION#}",
            "<p>*** This estimate is good only at the Internet Department of {#LCDEALERNAME#} ***</p>",
            "<p>** Take this appraisal to the dealership to receive a firm offer for your trade. **</p>",
            "<p>A sales person will contact you to make an appointment</p>{#APPOINTMENT#}", "<div>{#PROMO_MESSAGE#}</div>"}
        For i = 0 To parts.Length - 1
            Servers.Insert("pageconfig", "dealercode", code, "page", "CERTIFICATE", "seq", i, "caption", parts(i) & vbCrLf)
        Next
    End Sub

    ''' <summary>A pending trade of the dealer; pairs of column and value replace the defaults.</summary>
    Private Shared Sub AddTrade(transid As String, dealer As String, ParamArray changes() As Object)
        Dim row As New Dictionary(Of String, Object) From {
            {"transid", transid}, {"dealercode", dealer}, {"origdealercode", dealer}, {"createddate", Created},
            {"expires", New Date(2027, 1, 31)}, {"cartype", "1"}, {"kickout2", "0"}, {"zip", "33101"},
            {"price", 12345.6D}, {"higherprice", 13999.4D}, {"name", "Ana"}, {"lastname", "Lopez"},
            {"staddress", "12 Palm St & 3rd"}, {"phone", "5551234567"}, {"phoneext", "12"}, {"phone1", "5557654321"},
            {"email", "ana@example.com"}, {"year", "2019"}, {"make", "Toyota"}, {"model", "Camry"}, {"style", "LE"},
            {"color", "silver"}, {"miles", "45000"}, {"bbgroup", "SEDAN"}, {"newyear", "2024"}, {"newmake", "FORD"},
            {"newmodel", "F-150"}, {"newstyle", "XLT"}, {"newcolor", "blue"}, {"certifno", "C-77"}}
        For i = 0 To changes.Length - 1 Step 2
            row(CStr(changes(i))) = changes(i + 1)
        Next
        Servers.Insert("trades", row.SelectMany(Function(p) New Object() {p.Key, p.Value}).ToArray())
    End Sub

    Private Shared Function Body(transid As String) As String
        Return Assert.Single(Servers.MailsFor(transid)).Body
    End Function

    Private Shared Function Column(transid As String, name As String) As Object
        Return Servers.Db("SELECT " & name & " FROM trades WHERE transid = @p0", transid)
    End Function

    <Fact>
    Public Sub EachPendingTradeIsMailedOnceAndFlagged()
        AddDealer("7000001")
        Dim valid = Id("A"), invalid = Id("B")
        AddTrade(valid, "7000001")
        AddTrade(invalid, "7000001", "invalidstatus", 1)
        For Each item In {"Air Conditioning", "Power Windows"}
            Servers.Insert("tradeequipment", "transid", valid, "seq", 1, "name", item)
        Next
        Servers.Insert("standardoptions", "year", "2019", "bbgroup", "SEDAN", "name", "Air Conditioning")
        Servers.Insert("condreports", "transid", valid, "seq", 1, "area", "Body", "part", "Hood", "description", "Dent")
        Servers.Insert("condreports", "transid", valid, "seq", 2, "area", "Body", "part", "Door", "description", "Scratch")
        Servers.Insert("condreports", "transid", valid, "seq", 3, "area", "Tires", "part", "Front", "description", "Worn")
        Servers.Insert("dealerweblinks", "dealercode", "7000001", "linktype", 1, "linkurl", "http://dealer.example/inventory")
        Servers.Insert("dealerlinkcontrols", "dealercode", "7000001", "linktype", 1, "caption", "<a href='{#URLSEARCHINVENTORY#}'>Inventory</a>")
        Servers.Insert("dealerweblinks", "dealercode", "7000001", "linktype", 3, "linkurl", "http://dealer.example/credit")
        Servers.Insert("dealerlinkcontrols", "dealercode", "7000001", "linktype", 3, "caption", "<a href='{#URLCREDITAPPLICATION#}'>Credit</a>")

        service.sub_ProcessAppraisals()

        Dim mail = Assert.Single(Servers.MailsFor(valid))
        Assert.Equal("Your appraisal [" & valid & "]", mail.Header("Subject"))
        Assert.Equal("certs@dealer.example", mail.Header("From"))
        Assert.Equal("sales@dealer.example, manager@dealer.example", mail.Header("To"))
        Assert.Equal("sales@dealer.example, manager@dealer.example, repo@appraisal.example", mail.Header("X-RcptTo"))
        Assert.Contains("text/html", mail.Header("Content-Type"))
        Dim spaces = String.Concat(Enumerable.Repeat("&nbsp;", 14))
        For Each part In {"<h1>Sunshine Motors</h1><p>1 Main St - Miami, FL  33101 Phone: 305-555-0100</p><p>Contact: Bob - Carla</p>",
                          "<p>Ana Lopez, 12 Palm St &amp; 3rd, (555) 123-4567 Ext.12 / (555) 765-4321, ana@example.com</p>",
                          "<p>2019" & spaces & "|Toyota" & spaces & "|Camry" & spaces & "|SILVER" & spaces & "|45000</p><p>2024" & spaces & "|FORD" & spaces & "|F-150" & spaces & "</p>",
                          "<p>Value $12,346 - $13,999 until January 31, 2027; created " & Created.ToString("MMMM dd, yyyy") & "; " & valid & "</p>",
                          "<p>Air Conditioning,&nbsp;Power Windows,&nbsp&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;(Variance from standard options)</p>",
                          "<b>Body&nbsp;</b></font></TD><TD><font face=""Arial Narrow"" size=2>Hood:<b>Dent</b>,&nbsp;Door:<b>Scratch</b>,&nbsp;</font></TD></TR>",
                          "<b>Tires&nbsp;</b></font></TD><TD><font face=""Arial Narrow"" size=2>Front:<b>Worn</b>,&nbsp;</font></TD></TR></table>",
                          "<a href='http://dealer.example/inventory'>Inventory</a><a href='http://dealer.example/credit'>Credit</a>",
                          "Internet Department of Sunshine Motors ***", "<div></div>"}
            Assert.Contains(part, mail.Body)
        Next
        Assert.Single(Servers.MailsFor(invalid))
        Assert.Equal(1, Column(valid, "appraisalsent"))
        Assert.Equal(1, Column(invalid, "appraisalsent"))
        Assert.Equal(0, Column(valid, "leadcopystatus"))
        Assert.Equal(3, Column(invalid, "leadcopystatus"))
        Assert.Equal(0, Column(valid, "promoted"))
        Assert.Equal("Appraisal for these transactions have been emailed:" & vbCr & "-" & valid & "-" & invalid, Servers.LogEntries().Last().Message)

        service.sub_ProcessAppraisals()
        Assert.Single(Servers.MailsFor(valid))
        Assert.Single(Servers.MailsFor(invalid))
    End Sub

    <Fact>
    Public Sub DealerWithoutMailFieldsAndTradeWithoutRecordAreNotSent()
        AddDealer("7000003")
        Servers.Db("DELETE FROM dealeremail")
        Dim noFields = Id("E"), noRecord = Id("X")
        AddTrade(noFields, "7000003")
        AddTrade(noRecord, "7999999")

        service.sub_ProcessAppraisals()

        Assert.Empty(Servers.MailsFor(noFields))
        Assert.Empty(Servers.MailsFor(noRecord))
        Assert.Equal(0, Column(noFields, "appraisalsent"))
        Assert.Equal(0, Column(noRecord, "appraisalsent"))
        Dim entry = Servers.LogEntries().Last()
        Assert.Equal(EventLogEntryType.Error, entry.EntryType)
        ' Err.Raise is given the text "Unable to read EMAILTO fields" as the error's source, not its
        ' description, so the entry carries the standard description.
        Assert.StartsWith("fnc_GenerateAppraisals() Transid: " & noFields & " ", entry.Message)
    End Sub

End Class
