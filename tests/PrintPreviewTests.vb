''' <summary>
''' Checks PrintPreview.aspx end to end over HTTP: a signed-out request goes to sign-in and back to
''' the PDF, the head script encodes query values and keeps only a local tmpurl, and a hidden field
''' carries the database's base currency.
''' </summary>
Public Class PrintPreviewTests
    <Fact>
    Public Async Function SessionCheck_SendsToSignIn_AndBackToThePrintAfterSigningIn() As Task
        ' Redirects are left unfollowed so the 302 and its Location can be read, while the cookie
        ' container keeps the sign-in cookie for later requests.
        Dim Client As HttpClient = NewClient(False)
        Dim Reply As HttpResponseMessage = Await Client.GetAsync(PrintUrl & "Page=CASHCLOSE&Serial=1")
        Assert.Equal(HttpStatusCode.Found, Reply.StatusCode)
        Dim SignInAddress As String = Reply.Headers.Location.OriginalString
        Assert.StartsWith("/Common/SignIn.aspx?ReturnUrl=", SignInAddress)

        ' Everything after the first "=" is the encoded ReturnUrl, which decodes to
        ' "/Common/PrintPreview.aspx?Page=CASHCLOSE&Serial=1".
        Dim ReturnUrl As String = WebUtility.UrlDecode(SignInAddress.Substring(SignInAddress.IndexOf("=") + 1))
        Assert.Equal("/Common/PrintPreview.aspx?Page=CASHCLOSE&Serial=1", ReturnUrl)
        Dim Form As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"UserName", "nurse"}, {"HoCode", NewHospital()}, {"ReturnUrl", ReturnUrl}})
        Reply = Await Client.PostAsync(BaseUrl & "/Common/SignIn.aspx", Form)
        Assert.Equal(ReturnUrl, Reply.Headers.Location.OriginalString)
        Reply = Await Client.GetAsync(BaseUrl & ReturnUrl)
        Assert.Equal(HttpStatusCode.OK, Reply.StatusCode)
        Assert.Equal("application/pdf", Reply.Content.Headers.ContentType.MediaType)
    End Function

    <Fact>
    Public Async Function HeadScript_EncodesEachQueryValue_AndKeepsOnlyLocalTmpurl() As Task
        Dim Client As HttpClient = Await SignIn(NewHospital())
        ' backto carries an apostrophe, and tmpurl carries a javascript: address.
        Dim Html As String = Head(Await Client.GetStringAsync(PrintUrl & "Page=NOSUCH&frm=BB&backto=" & WebUtility.UrlEncode("x'y") & "&tmpurl=" & WebUtility.UrlEncode("javascript:alert(1)")))
        Assert.Contains("if ('x\u0027y' == ""pending"")", Html)
        ' The non-local tmpurl becomes an empty string, while frm is still appended.
        Assert.Contains("var tmpurl=('' + '&frm=BB');", Html)
        Assert.DoesNotContain("alert(1)", Html)

        Html = Head(Await Client.GetStringAsync(PrintUrl & "Page=NOSUCH&frm=BB&tmpurl=" & WebUtility.UrlEncode("BloodIssue.aspx?id=5")))
        Assert.Contains("var tmpurl=('BloodIssue.aspx?id=5' + '&frm=BB');", Html)
    End Function

    <Fact>
    Public Async Function HiddenCurrency_HoldsTheBaseCurrencyFromTheDatabase() As Task
        ' A known base currency gives the hidden field an expected value.
        EnsureBaseCurrency()
        Dim Client As HttpClient = Await SignIn(NewHospital())
        Dim Html As String = Await Client.GetStringAsync(PrintUrl & "Page=NOSUCH")
        Assert.Contains("id=""hdncurrency"" type=""hidden"" value=""" & BaseCurrency & """", Html)
    End Function
End Class
