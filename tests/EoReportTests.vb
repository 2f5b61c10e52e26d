''' <summary>
''' Checks the EOREPORT print of PrintPreview.aspx: a signed-in hospital sees its own stored
''' eorecord HTML in the print area, while another hospital's record or an unknown id leaves the
''' area empty and logs a load error with the request path.
''' </summary>
Public Class EoReportTests
    <Fact>
    Public Async Function EoReport_ShowsTheStoredHtml() As Task
        Dim HoCode As String = NewHospital()
        Dim Id As Long = Exec("INSERT INTO eorecord (HO_CODE, HTMLDATA) VALUES (@p0, '<p>E.O. record</p>')", HoCode)
        Dim Client As HttpClient = Await SignIn(HoCode)
        Assert.Equal("<p>E.O. record</p>", PrintArea(Await Client.GetStringAsync(PrintUrl & "Page=EOREPORT&ReportID=" & Id)))
    End Function

    <Fact>
    Public Async Function EoReport_OfAnotherHospitalOrUnknown_LeavesThePrintEmpty_AndLogs() As Task
        Dim Id As Long = Exec("INSERT INTO eorecord (HO_CODE, HTMLDATA) VALUES (@p0, '<p>Other</p>')", NewHospital())
        Dim Client As HttpClient = Await SignIn(NewHospital())
        For Each ReportId As String In {Id.ToString, "0"}
            ' The random marker makes each logged path unique, because LogText reads every log
            ' file the site has written.
            Dim Marker As String = NewCode("&x=")
            Assert.Equal("", PrintArea(Await Client.GetStringAsync(PrintUrl & "Page=EOREPORT&ReportID=" & ReportId & Marker)))
            Assert.Contains("Print Page Load Error Exception Path : /Common/PrintPreview.aspx?Page=EOREPORT&ReportID=" & ReportId & Marker, LogText())
        Next
    End Function
End Class
