' Each timer pass of the program's own service against the database, mail and offer servers.
Public Class ServiceTests

    ''' <summary>
    ''' A single service instance is used for every pass the test makes. Its parameters are loaded
    ''' by the constructor below.
    ''' </summary>
    Private ReadOnly service As New AppraisalMessenger()
    ''' <summary>
    ''' Shared, so it is computed once, and every trade row and every expected "created" date in the
    ''' class uses the same value. The body shows it formatted as "MMMM dd, yyyy".
    ''' </summary>
    Private Shared ReadOnly Created As Date = Date.Now.AddHours(-1)

    ''' <summary>
    ''' xUnit creates a new instance for each Fact, so this runs before every test. The tables are
    ''' emptied first, so rows from an earlier test cannot enter the pass. The Maildir and event log
    ''' are not cleared, so tests match mails by transid and read only the last log entry.
    ''' </summary>
    Public Sub New()
        Servers.EmptyTables()
        ' As Timer_Elapsed does before each pass.
        service.SetServiceParams()
    End Sub

    ''' <summary>
    ''' Transids are unique to the run: "T", then the six-digit RunId, then the letter, e.g. RunId
    ''' 042137 with "A" gives "T042137A". MailsFor matches the "[transid]" subject suffix, so mails
    ''' left from earlier runs do not change the counts.
    ''' </summary>
    Private Shared Function Id(name As String) As String
        Return "T" & Servers.RunId & name
    End Function

    ''' <summary>
    ''' Extra column and value pairs are appended after the defaults, e.g. "blackgold", 1. The
    ''' fixture writes one dealers row, one dealeremail row and ten CERTIFICATE parts, and each
    ''' part's placeholders can be checked separately in the body.
    ''' </summary>
    Private Shared Sub AddDealer(code As String, ParamArray extra() As Object)
        Servers.Insert("dealers", New Object() {"dealercode", code, "dname", "Sunshine Motors", "daddress1", "1 Main St",
            "dcity", "Miami", "dstate", "FL", "dzip", "33101", "dphone", "305-555-0100", "dsalescontact1", "Bob",
            "dsalescontact3", "Carla", "dendoklink", "http://dealer.example/"}.Concat(extra).ToArray())
        ' The two To addresses are separated by ";". The mail is expected to show them joined by
        ' ", ". The bcc address is expected only in X-RcptTo, after them.
        Servers.Insert("dealeremail", "dealercode", code, "emailtocertificate", "sales@dealer.example;manager@dealer.example",
            "emailfromcertificate", "certs@dealer.example", "emailbcccertificate", "repo@appraisal.example",
            "emailcertificatesubject", "Your appraisal")
        Dim parts = {"<h1>{#LCDEALERNAME#}</h1><p>{#LCDEALERADDRESS#}{#LCDEALERCITY#}{#LCDEALERSTATE#}{#LCDEALERZIP#} {#LCDEALERPHONE#}</p><p>{#LCDEALERSALESCONTACT#}</p>",
            "<p>{#LCNAME1#} {#LCNAME2#}, {#LCADDRESS#}, {#LCPHONE1#} / {#LCPHONE2#}, {#LCEMAIL#}</p>",
            "<p>{#LCYEAR#}|{#LCMAKE#}|{#LCMODEL#}|{#LCCOLOR#}|{#LCMILES#}</p><p>{#LCNEWYEAR#}|{#LCNEWMAKE#}|{#LCNEWMODEL#}</p>",
            "<p>Value {#LCPRICE#} - {#LCHIGHERPRICE#} until {#LCOFFEREXPIRES#}; created {#LCCREATEDATE#}; {#LCTRANSID#}</p>",
            "<p>{#LCEQUIP#}</p><table>{#LCCONDREP#}</table>", "{#URLSEARCHINVENTORY#}{#URLCREDITAPPLICATION#}",
            "<p>*** This estimate is good only at the Internet Department of {#LCDEALERNAME#} ***</p>",
            "<p>** Take this appraisal to the dealership to receive a firm offer for your trade. **</p>",
            "<p>A sales person will contact you to make an appointment</p>{#APPOINTMENT#}", "<div>{#PROMO_MESSAGE#}</div>"}
        ' seq is the array index, so the ten parts are stored with seq 0 to 9.
        For i = 0 To parts.Length - 1
            Servers.Insert("pageconfig", "dealercode", code, "page", "CERTIFICATE", "seq", i, "caption", parts(i))
        Next
    End Sub

    ''' <summary>A pending trade of the dealer; pairs of column and value replace the defaults.</summary>
    Private Shared Sub AddTrade(transid As String, dealer As String, ParamArray changes() As Object)
        ' Defaults for a pending trade, with expected renderings. Price 12345.6 becomes "$12,346"
        ' and higherprice 13999.4 becomes "$13,999". Expires becomes "January 31, 2027", "silver"
        ' becomes "SILVER", and phone "5551234567" with ext "12" becomes "(555) 123-4567 Ext.12".
        ' The "&" in staddress shows HTML encoding as "&amp;".
        Dim row As New Dictionary(Of String, Object) From {
            {"transid", transid}, {"dealercode", dealer}, {"origdealercode", dealer}, {"createddate", Created},
            {"expires", New Date(2027, 1, 31)}, {"cartype", "1"}, {"kickout2", "0"}, {"zip", "33101"},
            {"price", 12345.6D}, {"higherprice", 13999.4D}, {"name", "Ana"}, {"lastname", "Lopez"},
            {"staddress", "12 Palm St & 3rd"}, {"phone", "5551234567"}, {"phoneext", "12"}, {"phone1", "5557654321"},
            {"email", "ana@example.com"}, {"year", "2019"}, {"make", "Toyota"}, {"model", "Camry"}, {"style", "LE"},
            {"color", "silver"}, {"miles", "45000"}, {"bbgroup", "SEDAN"}, {"newyear", "2024"}, {"newmake", "FORD"},
            {"newmodel", "F-150"}, {"newstyle", "XLT"}, {"newcolor", "blue"}, {"certifno", "C-77"}}
        ' A pair overwrites a default of the same name or adds a new column. If the number of
        ' items is odd, changes(i + 1) throws IndexOutOfRangeException.
        For i = 0 To changes.Length - 1 Step 2
            row(CStr(changes(i))) = changes(i + 1)
        Next
        ' The dictionary is flattened back into name, value pairs, so every key becomes a column
        ' of the INSERT.
        Servers.Insert("trades", row.SelectMany(Function(p) New Object() {p.Key, p.Value}).ToArray())
    End Sub

    ''' <summary>
    ''' Fails unless exactly one delivered mail carries this transid, then returns its decoded body.
    ''' </summary>
    Private Shared Function Body(transid As String) As String
        Return Assert.Single(Servers.MailsFor(transid)).Body
    End Function

    ''' <summary>
    ''' The name is concatenated into the SQL rather than bound, so it must be a plain column name;
    ''' only the transid is a parameter. The result is the first row's value, or Nothing when no
    ''' trade matches.
    ''' </summary>
    Private Shared Function Column(transid As String, name As String) As Object
        Return Servers.Db("SELECT " & name & " FROM trades WHERE transid = @p0", transid)
    End Function

    ''' <summary>
    ''' A trade with invalidstatus 1 is still mailed and flagged sent, but its leadcopystatus is
    ''' expected to be 3, against 0 for the valid one. The second pass shows that appraisalsent = 1
    ''' prevents a resend.
    ''' </summary>
    <Fact>
    Public Sub EachPendingTradeIsMailedOnceAndFlagged()
        AddDealer("7000001")
        Dim valid = Id("A"), invalid = Id("B")
        AddTrade(valid, "7000001")
        AddTrade(invalid, "7000001", "invalidstatus", 1)
        Servers.Insert("tradeequipment", "transid", valid, "seq", 1, "name", "Air Conditioning")
        Servers.Insert("tradeequipment", "transid", valid, "seq", 2, "name", "Power Windows")
        ' Air Conditioning is a 2019 SEDAN standard option. The expected equipment line still
        ' lists both items, followed by five &nbsp; and "(Variance from standard options)".
        Servers.Insert("standardoptions", "year", "2019", "bbgroup", "SEDAN", "name", "Air Conditioning")
        ' Three condition rows in two areas. One table row is expected per area, each part shown
        ' as "part:<b>description</b>,&nbsp;".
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
        ' Fourteen &nbsp; follow each vehicle field in the expected text, e.g. "2019", the spaces,
        ' then "|Toyota".
        Dim spaces = String.Concat(Enumerable.Repeat("&nbsp;", 14))
        ' The dealer line joins its fields with " - ", ", ", two spaces and "Phone: ", and
        ' contacts 1 and 3 become "Contact: Bob - Carla". Both link placeholders are filled from
        ' dealerweblinks through the matching dealerlinkcontrols caption. With no offer or promo,
        ' PROMO_MESSAGE is empty.
        For Each part In {"<h1>Sunshine Motors</h1><p>1 Main St - Miami, FL  33101 Phone: 305-555-0100</p><p>Contact: Bob - Carla</p>",
                          "<p>Ana Lopez, 12 Palm St &amp; 3rd, (555) 123-4567 Ext.12 / (555) 765-4321, ana@example.com</p>",
                          "<p>2019" & spaces & "|Toyota" & spaces & "|Camry" & spaces & "|SILVER" & spaces & "|45000</p><p>2024" & spaces & "|FORD" & spaces & "|F-150" & spaces & "</p>",
                          "<p>Value $12,346 - $13,999 until January 31, 2027; created " & Created.ToString("MMMM dd, yyyy") & "; " & valid & "</p>",
                          "<p>Air Conditioning,&nbsp;Power Windows&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;(Variance from standard options)</p>",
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
        ' The message lists every sent transid after a vbCr, each preceded by "-", in the order
        ' valid, then invalid.
        Assert.Equal("Appraisal for these transactions have been emailed:" & vbCr & "-" & valid & "-" & invalid, Servers.LogEntries().Last().Message)

        ' Both trades are now flagged, so the second pass must add no mail and Single still holds.
        service.sub_ProcessAppraisals()
        Assert.Single(Servers.MailsFor(valid))
        Assert.Single(Servers.MailsFor(invalid))
    End Sub

    <Fact>
    Public Sub DealerWithoutMailFieldsAndTradeWithoutRecordAreNotSent()
        AddDealer("7000003")
        ' This removes the dealeremail row that AddDealer wrote, leaving dealer 7000003 without
        ' mail fields.
        Servers.Db("DELETE FROM dealeremail")
        Dim noFields = Id("E"), noRecord = Id("X")
        AddTrade(noFields, "7000003")
        ' 7999999 has no dealers row.
        AddTrade(noRecord, "7999999")

        service.sub_ProcessAppraisals()

        Assert.Empty(Servers.MailsFor(noFields))
        Assert.Empty(Servers.MailsFor(noRecord))
        Assert.Equal(0, Column(noFields, "appraisalsent"))
        Assert.Equal(0, Column(noRecord, "appraisalsent"))
        ' Neither trade is sent or flagged. The last entry is an Error that names only the trade
        ' without mail fields.
        Dim entry = Servers.LogEntries().Last()
        Assert.Equal(EventLogEntryType.Error, entry.EntryType)
        Assert.Equal("fnc_GenerateAppraisals() Transid: " & noFields & " fnc_GenerateAppraisal() Transid: " & noFields & " Unable to read EMAILTO fields", entry.Message)
    End Sub

    <Fact>
    Public Sub KickedOutTradeIsDealerProvidedAndUnpricedTradeIsNotPriced()
        AddDealer("7000001")
        Dim kicked = Id("K"), unpriced = Id("N")
        ' kickout2 "2" is expected to give "Dealer Provided" with an empty upper price and "N/A"
        ' as expiry. The Internet Department sentence is replaced by the "Take this report" line.
        AddTrade(kicked, "7000001", "kickout2", "2")
        ' Price 0 gives "Not Priced" but keeps the Internet Department sentence.
        AddTrade(unpriced, "7000001", "price", 0D)

        service.sub_ProcessAppraisals()

        Dim body = Me.Body(kicked)
        Assert.Contains("<p>Value Dealer Provided -   until N/A;", body)
        Assert.Contains("<p>Take this report with you when you visit the dealership. Ask to speak with the Internet Sales Manager</p>", body)
        Assert.DoesNotContain("Internet Department", body)
        body = Me.Body(unpriced)
        Assert.Contains("<p>Value Not Priced -   until N/A;", body)
        Assert.Contains("Internet Department of Sunshine Motors", body)
    End Sub

    <Fact>
    Public Sub SpanishLeadTakesTheSpanishProfileAndTexts()
        AddDealer("7000001")
        Dim spanish = Id("S")
        ' With spanish set, From and the subject come from spanishprofiles. Price 0 gives "Precio
        ' no disponible". The template labels stay English because the same CERTIFICATE parts are
        ' used.
        AddTrade(spanish, "7000001", "spanish", True, "price", 0D)
        Servers.Insert("spanishprofiles", "dealercode", "7000001", "appraisalfromaddress", "citas@dealer.example",
                       "appraisalsubject", "Su tasacion")
        ' The trade has no tradeequipment rows. The expected equipment text begins with "Ninguna"
        ' and uses the Spanish variance label.
        Servers.Insert("standardoptions", "year", "2019", "bbgroup", "SEDAN", "name", "Aire")
        ' Only the condition row flagged spanish is expected in the body, so "Hood" must be
        ' absent.
        Servers.Insert("condreports", "transid", spanish, "spanish", False, "area", "Body", "part", "Hood", "description", "Dent")
        Servers.Insert("condreports", "transid", spanish, "spanish", True, "area", "Carrocería", "part", "Capó", "description", "Abollado")

        service.sub_ProcessAppraisals()

        Dim mail = Assert.Single(Servers.MailsFor(spanish))
        Assert.Equal("citas@dealer.example", mail.Header("From"))
        Assert.Equal("Su tasacion [" & spanish & "]", mail.Header("Subject"))
        Assert.Contains("<p>Value Precio no disponible -   until N/A;", mail.Body)
        Assert.Contains("<p>Ninguna &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;(Variación de las opciones estándares)</p>", mail.Body)
        Assert.Contains("<b>Carrocería&nbsp;</b></font></TD><TD><font face=""Arial Narrow"" size=2>Capó:<b>Abollado</b>,&nbsp;", mail.Body)
        Assert.DoesNotContain("Hood", mail.Body)
    End Sub

    <Fact>
    Public Sub AppointmentReplacesTheClosingSentencesAndFillsTheDealersBlock()
        AddDealer("7000001")
        Dim booked = Id("P")
        AddTrade(booked, "7000001")
        ' With an appointment, the subject becomes the fixed confirmation text plus "[transid]"
        ' instead of the dealeremail subject. 2027-01-15 10:30 is expected as "Friday, January 15,
        ' 2027  at 10:30:00 AM", with two spaces before "at".
        Servers.Insert("appointments", "transid", booked, "selecteddate", New DateTime(2027, 1, 15, 10, 30, 0))
        ' This languageid 1 caption is expected to be filled through {#APPOINTMENTINFO#} with the
        ' same date text.
        Servers.Insert("appointmentcontrols", "dealercode", "7000001", "languageid", 1, "caption", "<div>See you {#APPOINTMENTINFO#}</div>")

        service.sub_ProcessAppraisals()

        Dim mail = Assert.Single(Servers.MailsFor(booked))
        Assert.Equal("Vehicle Appraisal Appointment Confirmation. [" & booked & "]", mail.Header("Subject"))
        Assert.Contains("<p> The dealership will contact you to confirm your appointment</p>", mail.Body)
        Assert.Contains("<p>   for Friday, January 15, 2027  at 10:30:00 AM</p><div>See you Friday, January 15, 2027  at 10:30:00 AM</div>", mail.Body)
    End Sub

    <Fact>
    Public Sub BlackGoldDealerTakesItsTemplateFromThePageControls()
        ' The pair "blackgold", 1 and the dealerid BG7 link this dealer to the pageuicontrols rows
        ' below.
        AddDealer("7000002", "blackgold", 1, "dealerid", "BG7")
        Servers.Insert("pageuicontrols", "dealerid", "BG7", "page", "APPRAISAL", "languageid", 1, "seq", 1, "caption", "<p>BlackGold {#LCDEALERNAME#}</p>")
        Servers.Insert("pageuicontrols", "dealerid", "BG7", "page", "APPRAISAL", "languageid", 1, "seq", 2, "caption", "<p>{#LCTRANSID#}</p>")
        Servers.Insert("pageuicontrols", "dealerid", "BG7", "page", "APPRAISAL", "languageid", 2, "seq", 1, "caption", "<p>Spanish</p>")
        Dim trade = Id("G")
        AddTrade(trade, "7000002")

        service.sub_ProcessAppraisals()

        ' The whole body is expected to be just the two languageid 1 APPRAISAL captions. The
        ' CERTIFICATE parts and the languageid 2 caption do not appear.
        Assert.Equal("<p>BlackGold Sunshine Motors</p><p>" & trade & "</p>", Body(trade).Trim())
    End Sub

    <Fact>
    Public Sub ListedGmDealerWaitsUntilTheTradeIsOldEnough()
        AddDealer("3045001")
        Dim trade = Id("W")
        ' For dealer 3045001, a trade created 5 minutes ago is skipped and left unflagged. Once
        ' createddate is moved back to 20 minutes, the next pass sends it.
        AddTrade(trade, "3045001", "createddate", Date.Now.AddMinutes(-5))

        service.sub_ProcessAppraisals()
        Assert.Empty(Servers.MailsFor(trade))
        Assert.Equal(0, Column(trade, "appraisalsent"))

        Servers.Db("UPDATE trades SET createddate = @p0 WHERE transid = @p1", Date.Now.AddMinutes(-20), trade)
        service.sub_ProcessAppraisals()
        Assert.Single(Servers.MailsFor(trade))
    End Sub

    ''' <summary>
    ''' Takes the value of "name=" up to the next "&amp;" or quote and turns "MINUS" back into "+".
    ''' It then decrypts with the pass phrase, salt, hash, iterations, IV and key size from the same
    ''' settings the service reads.
    ''' </summary>
    Private Shared Function Decrypted(body As String, name As String) As String
        Dim s = Servers.Settings
        Dim value = Text.RegularExpressions.Regex.Match(body, name & "=([^&""]+)").Groups(1).Value
        Return Utility.Decrypt(value.Replace("MINUS", "+"), s.PassPhrase, s.SaltValue, s.HashAlgorithm, CInt(s.PasswordIterations), s.InitVector, CInt(s.KeySize))
    End Function

    <Fact>
    Public Sub OfferFromTheOfferServiceFillsThePromotionWithEncryptedIds()
        AddDealer("1200001")
        AddDealer("9851003")
        Dim direct = Id("O"), viaOriginal = Id("Q"), otherMake = Id("R")
        AddTrade(direct, "1200001")
        ' The encrypted form of 9851003 holds a "+".
        AddTrade(viaOriginal, "9851003", "origdealercode", "1200001")
        AddTrade(otherMake, "1200001", "newmake", "HONDA")

        service.sub_ProcessAppraisals()

        ' For both trades, the ids appear only encrypted: no plain 1200001, no "+" and no unfilled
        ' placeholder. "&" is written as "&amp;".
        For Each trade In {direct, viaOriginal}
            Dim body = Me.Body(trade)
            Assert.Contains("<div><p>Trade-in bonus at dealer ", body)
            Assert.DoesNotContain("{", body)
            Assert.DoesNotContain("1200001", body)
            Assert.DoesNotContain("+", body)
            Assert.Contains("server=1&amp;", body)
            ' lead decrypts to the transid and dealer to the trade's own dealercode. code decrypts
            ' to 1200001 for both trades, which is viaOriginal's origdealercode.
            Assert.Equal(trade, Decrypted(body, "lead"))
            Assert.Equal(Servers.Db("SELECT dealercode FROM trades WHERE transid = @p0", trade), Decrypted(body, "dealer"))
            Assert.Equal("1200001", Decrypted(body, "code"))
            Assert.Equal(1, Column(trade, "promoted"))
        Next
        Assert.Contains("MINUS", Body(viaOriginal))
        ' A trade whose newmake is HONDA gets an empty promotion and stays unpromoted.
        Assert.Contains("<div></div>", Body(otherMake))
        Assert.Equal(0, Column(otherMake, "promoted"))
    End Sub

    <Fact>
    Public Sub WithoutAnOfferTheOemOrFirstMatchingDealerPromotionIsUsed()
        AddDealer("3045100")
        AddDealer("4001000")
        AddDealer("910123")
        Dim gm = Id("M"), oem = Id("U"), ford = Id("F")
        AddTrade(gm, "3045100")
        AddTrade(oem, "4001000")
        AddTrade(ford, "910123")
        ' For the dealer 3045100 trade, the test expects the oem "3045" row with gm True, not the
        ' one with gm False.
        Servers.Insert("oempromos", "oem", "3045", "gm", True, "promohtml", "<b>GM bonus</b>")
        Servers.Insert("oempromos", "oem", "3045", "gm", False, "promohtml", "<b>not GM</b>")
        Servers.Insert("oempromos", "oem", "4001", "gm", False, "promohtml", "<b>OEM bonus</b>")
        ' Promo 1 requires trade-in make HONDA, but the trade is a Toyota, and it is not expected
        ' in the body.
        Servers.Insert("dealerpromos", "promoid", 1, "dealercode", "910123", "TradeinMake", "HONDA", "promohtml", "<p>Honda promo</p>")
        ' An inactive promo, one that has ended and one that has not begun are passed over.
        Servers.Insert("dealerpromos", "promoid", 2, "dealercode", "910123", "active", False, "promohtml", "<p>inactive promo</p>")
        Servers.Insert("dealerpromos", "promoid", 3, "dealercode", "910123", "promodateto", Date.Today.AddDays(-1), "promohtml", "<p>ended promo</p>")
        Servers.Insert("dealerpromos", "promoid", 4, "dealercode", "910123", "promodatefrom", Date.Today.AddDays(1), "promohtml", "<p>coming promo</p>")
        ' Promo 5 matches trade year 2019 from a comma list, and NewMake "ford" against newmake
        ' FORD. Its date range is today on both ends. It is expected ahead of promo 6.
        Servers.Insert("dealerpromos", "promoid", 5, "dealercode", "910123", "TradeinYear", "2018,2019", "NewMake", "ford",
                       "promodatefrom", Date.Today, "promodateto", Date.Today,
                       "promohtml", "<p>{#PROMO_SECTION_1#}{#PROMO_SECTION_2#}<a href='{#URL1#}'>a</a><a href='{#URL2#}'>b</a></p>", "DynamicURLs", 2)
        Servers.Insert("dealerpromos", "promoid", 6, "dealercode", "910123", "promohtml", "<p>later promo</p>")
        Servers.Insert("promosections", "promoid", 5, "seq", 2, "sectionhtml", "<i>two</i>")
        ' The sections are inserted with seq 2 before seq 1, yet the expected HTML has "one"
        ' before "two". URL1 and URL2 come from the FORD F-150 modelurls row.
        Servers.Insert("promosections", "promoid", 5, "seq", 1, "sectionhtml", "<i>one</i>")
        Servers.Insert("modelurls", "brand", "FORD", "model", "F-150", "URL1", "http://ford.example/f150", "URL2", "http://ford.example/f150/offers")

        service.sub_ProcessAppraisals()

        Assert.Contains("<div><b>GM bonus</b></div>", Body(gm))
        Assert.Contains("<div><b>OEM bonus</b></div>", Body(oem))
        Assert.Contains("<div><p><i>one</i><i>two</i><a href='http://ford.example/f150'>a</a><a href='http://ford.example/f150/offers'>b</a></p></div>", Body(ford))
        For Each trade In {gm, oem, ford}
            Assert.Equal(1, Column(trade, "promoted"))
        Next
    End Sub

End Class
