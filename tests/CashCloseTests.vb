''' <summary>
''' Checks the cash close pages. Each test inserts a verified cash close with a cashier, a verifier
''' and per-currency denominations, then signs in and fetches a print page. Two pages come back as
''' PDFs. Each PDF is checked for its headers, its file name and its trailer, and its text is then
''' extracted. The receipt page comes back as HTML and is checked for its visible text, or for a log
''' entry when its dates are bad.
''' </summary>
Public Class CashCloseTests
    ''' <summary>
    ''' A verified cash close of a new hospital and user, 10 March 2026, with the given amounts per
    ''' currency (two denominations each); returns its serial.
    ''' </summary>
    Private Function NewCashClose(ByVal HoCode As String, ByVal UserCode As String, ByVal ParamArray Totals() As Decimal) As Long
        ' The verifier's code is the user code plus "V", and it is used as CMC_VERIFIEDBY below.
        Exec("INSERT INTO users VALUES (@p0, 'anna cashier'), (@p1, 'Victor Verifier')", UserCode, UserCode & "V")
        Dim Serial As Long = Exec("INSERT INTO cashclose (HO_CODE, USC_CODE, CMD_STARTDATE, CMD_DATE, CMC_RECEIPTNO, CMC_VERIFIEDBY, CMC_VERIFIEDDATE, " &
                                  "CMC_CASHAMOUNT, CMC_DIFFERENCE, CMC_CARDAMOUNT, CMC_CHEQUEAMOUNT, CMC_BANKAMOUNT, CMC_CREDITAMOUNT, CMC_REMARKS) " &
                                  "VALUES (@p0, @p1, '2026-03-10 08:00', '2026-03-10 18:00', @p2, @p3, '2026-03-10 19:30', 1350, -5.5, 210, 320, 430, 540, 'Short at close')",
                                  HoCode, UserCode, "RC-" & UserCode, UserCode & "V")
        For I As Integer = 0 To Totals.Length - 1
            ' The codes "A"+code, "B"+code and so on keep the currencies distinct. Ordering by
            ' CR_CODE prints them in the order their totals were given.
            Dim CurrencyCode As String = Chr(65 + I) & UserCode
            Exec("INSERT INTO currency VALUES (@p0, @p1, 'N')", CurrencyCode, "Currency" & Chr(65 + I) & UserCode)
            ' One denomination is fixed at 1000 and the other makes up the rest. A total of 1350
            ' is split as 1000 + 350.
            Exec("INSERT INTO cashclose_denomination (CMD_SERIAL, CR_CODE, CDC_DESC, NCURRENCY, NCOIN, CDN_TOTALAMOUNT) VALUES " &
                 "(@p0, @p1, 'Note 500', 2, 0, 1000), (@p0, @p1, 'Note 10', 5, 3, @p2)", Serial, CurrencyCode, Totals(I) - 1000)
        Next
        Return Serial
    End Function

    Private Async Function GetPdf(ByVal Client As HttpClient, ByVal Query As String, ByVal FileName As String) As Task(Of String)
        Dim Reply As HttpResponseMessage = Await Client.GetAsync(PrintUrl & Query)
        Assert.Equal("application/pdf", Reply.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment", Reply.Content.Headers.ContentDisposition.DispositionType)
        Assert.Equal(FileName, Reply.Content.Headers.ContentDisposition.FileName.Trim(""""c))
        Dim Pdf As Byte() = Await Reply.Content.ReadAsByteArrayAsync()
        ' A complete PDF ends with the %%EOF trailer.
        Assert.EndsWith("%%EOF", Text.Encoding.ASCII.GetString(Pdf).TrimEnd())
        Return PdfText(Pdf)
    End Function

    <Fact>
    Public Async Function CashCloseSheet_TotalsEachCurrency_AndWritesTheLastTotalInWords() As Task
        EnsureBaseCurrency()
        Dim UserCode As String = NewCode("U")
        Dim Serial As Long = NewCashClose(NewHospital(), UserCode, 1350D, 1234D)
        ' The sheet names the signed-in user in title case, not the cash close's cashier.
        Dim Client As HttpClient = Await SignIn("H", "mary nurse")
        ' The value pt_no=7 becomes part of the file name, CashClose7.pdf.
        Dim Text As String = Await GetPdf(Client, "Page=CASHCLOSE&pt_no=7&Serial=" & Serial, "CashClose7.pdf")
        Assert.Contains("Start Date : 10/03/2026 08:00:00 AM", Text)
        Assert.Contains("User : Mary Nurse", Text)
        Assert.Contains("CurrencyA" & UserCode & " Note 500 2 0 1000.00 Note 10 5 3 350.00 Total 1350.00 CurrencyB" & UserCode & " Note 500 2 0 1000.00 Note 10 5 3 234.00 Total 1234.00", Text)
        ' Only the last currency's total, 1234, is written in words. It is preceded by the base
        ' currency name set up by EnsureBaseCurrency.
        Assert.Contains("In Words: Rupees One Thousand Two Hundred Thirty Four Only", Text)
    End Function

    <Fact>
    Public Async Function UserCashClose_NamesTheClosingUser_AndWritesSixDigitsInWords() As Task
        EnsureBaseCurrency()
        Dim Serial As Long = NewCashClose(NewHospital(), NewCode("U"), 123456D)
        Dim Client As HttpClient = Await SignIn("H")
        Dim Text As String = Await GetPdf(Client, "Page=USERCASHCLOSE&Serial=" & Serial, "UserCashClose.pdf")
        Assert.Contains("Closed By : Anna Cashier", Text)
        Assert.Contains("Total 123456.00", Text)
        ' The figure 123456 is grouped as 1,23,456, which reads as one lakh, twenty-three
        ' thousand, four hundred fifty-six.
        Assert.Contains("In Words: Rupees One Lakh Twenty Three Thousand Four Hundred Fifty Six Only", Text)
    End Function

    <Fact>
    Public Async Function CashCloseSheet_ForAnUnknownSerial_SaysNoDataFound() As Task
        Dim Client As HttpClient = Await SignIn("H")
        Dim Text As String = Await GetPdf(Client, "Page=CASHCLOSE&pt_no=7&Serial=0", "CashClose7.pdf")
        Assert.Contains("No Data Found..", Text)
        Assert.DoesNotContain("In Words", Text)
    End Function

    <Fact>
    Public Async Function Receipt_ShowsTheVerifiedCashClose() As Task
        Dim HoCode As String = NewHospital()
        Dim UserCode As String = NewCode("U")
        Dim Serial As Long = NewCashClose(HoCode, UserCode, 1350D)
        Dim Client As HttpClient = Await SignIn(HoCode)
        ' Both dates are day/month/year. The range 1–31 March takes in the close of 10 March at
        ' 18:00.
        Dim Text As String = PrintText(Await Client.GetStringAsync(PrintUrl & "Page=RECEIPTCASHCLOSE&startDate=01/03/2026&EndDate=31/03/2026&UserCode=" & UserCode & "&SerialNo=" & Serial))
        Assert.Contains("Hospital " & HoCode, Text)
        Assert.Contains("Receipt No : RC-" & UserCode, Text)
        Assert.Contains("Cashier : Anna Cashier", Text)
        ' A verification time of 19:30 is shown on the 12-hour clock as 07:30:00 PM.
        Assert.Contains("Verified By : Victor Verifier on 10/03/2026 07:30:00 PM", Text)
        Assert.Contains("Note 10 5 3 350.00", Text)
        Assert.Contains("Total 1350.00 Total Cash Amount 1350.00 Variance -5.50 Card Amount 210.00 Cheque Amount 320.00 Bank Amount 430.00 Credit Amount 540.00 Short at close", Text)
    End Function

    <Fact>
    Public Async Function Receipt_WithAnImpossibleFromDate_LeavesThePrintEmpty_AndLogs() As Task
        Dim Client As HttpClient = Await SignIn(NewHospital())
        Dim Marker As String = NewCode("S")
        ' The date 31/02/2026 does not exist, so the exact-format parse fails. The fresh serial
        ' marks which log entry belongs to this request.
        Dim Html As String = Await Client.GetStringAsync(PrintUrl & "Page=RECEIPTCASHCLOSE&startDate=31/02/2026&EndDate=31/03/2026&UserCode=U&SerialNo=" & Marker)
        Assert.Equal("", PrintArea(Html))
        Assert.Matches("Invalid From Date! Exception Path : \S+SerialNo=" & Marker, LogText())
    End Function
End Class
