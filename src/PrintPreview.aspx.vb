Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator

Partial Class Common_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Entry point of the print-preview page. It runs only on the first request, checks the
    ''' session, loads the currency label, then uses the "Page" request value to choose one report
    ''' builder. Each builder fills PrintAreaDiv with HTML. Some builders also emit a PDF download
    ''' or send jQuery snippets that adjust the close button and the parent dialog.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Postbacks skip all loading. Whatever was put into PrintAreaDiv on the first request is
        ' kept by view state, and nothing is rebuilt later.
        If Not IsPostBack Then
            Dim CommonFunction As New GenFunction
            ' The session check runs before any data access, so every report branch below depends
            ' on it succeeding.
            CommonFunction.CheckSession()

            Dim blObjOPbill As New OPBillBLL

            ' The currency label is stored in a hidden field before any report is built.
            ' GetInWords reads hdncurrency.Value when it prefixes the amount in words, so this
            ' assignment must happen before LoadCashClose or LoaduSERCashClose run.
            hdncurrency.Value = blObjOPbill.GetCurrency()
            ' The "Page" value is upper-cased before matching, so "cashclose" and "CashClose" both
            ' pick the first branch. A value that matches no case falls through, and the print
            ' area stays empty.
            Select Case Request("Page").ToUpper
                Case Is = "CASHCLOSE"
                    LoadCashClose()
                Case Is = "RECEIPTCASHCLOSE"
                    ' The close-image cursor script is wrapped in a document-ready handler by
                    ' RunScript, so it runs after the element exists in the page.
                    RunScript("$('#imgbtnclose').css('cursor','pointer');", True)
                    ' All four receipt parameters are trimmed here. startDate and EndDate must be
                    ' dd/MM/yyyy strings, because LoadReceiptCashClose rejects any other format.
                    LoadReceiptCashClose(Request("startDate").Trim(), Request("EndDate").Trim(), Request("UserCode").Trim, Request("SerialNo").Trim)
                Case Is = "BLOODREQUEST"
                    RunScript("$('#imgbtnclose').css('cursor','pointer');", True)
                    LoadBloodRequest(Request("RequestCode").Trim())
                Case Is = "BBMONTHLYINPUTS"
                    ' The blood bank, surgery and report branches hide the close image. The report
                    ' builders then send their own scripts to show the title bar and close button
                    ' of the parent dialog.
                    RunScript("$('#imgbtnclose').css('display','none');", True)
                    LoadMonthlyInputs(Trim(Request("ActionType")), Trim(Request("ReportID")))
                Case Is = "BBSTOCKREPORT"
                    RunScript("$('#imgbtnclose').css('display','none');", True)
                    LOADBBSTOCKREPORT()
                Case Is = "PENDSURGREOPRT"
                    RunScript("$('#imgbtnclose').css('display','none');", True)
                    ' This branch passes the same two request values, ActionType and ReportID, as
                    ' the monthly-inputs branch.
                    LOADPENDINGSURGERYREPORTDATA(Trim(Request("ActionType")), Trim(Request("ReportID")))
                Case Is = "LOADBLOODSTATISTICS"
                    RunScript("$('#imgbtnclose').css('display','none');", True)
                    LOADBLOODStatistics()
                Case Is = "EOREPORT"
                    RunScript("$('#imgbtnclose').css('display','none');", True)
                    LoadEoReports(Trim(Request("ReportID")))
                ' The user cash close uses the same HTML template as the CASHCLOSE branch. It
                ' reads its rows through CashClosePrintDup, and the entry user's name comes from
                ' the data, not from the session.
                Case Is = "USERCASHCLOSE"
                    LoaduSERCashClose()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Builds the cash-close denomination sheet from CashClose.html for the serial given in the
    ''' request. It shows the sheet in PrintAreaDiv and also streams it as a PDF. Rows are grouped
    ''' by currency, with a bold heading and a subtotal for each group. The last currency's total is
    ''' also written in words. Any failure, including a PDF error, is logged and not rethrown, so
    ''' the page still renders.
    ''' </summary>
    Private Sub LoadCashClose()
        Dim CmdDetails As New DataTable
        Dim StrHTML As String = ""
        Dim StrItemHeader As New System.Text.StringBuilder
        Dim objclose As New CashCloseBLL
        Dim CRTcur As String = ""
        Dim CommonFunction As New GenFunction
        Dim StrReader As StreamReader
        StrItemHeader.Append("")
        Try
            ' The page title bar is hidden on the client because the template carries its own
            ' heading.
            RunScript("$('.TitleDisplay').css('display', 'none');", True)
            ' The template is read from the html folder under the application root. A missing file
            ' makes OpenText throw, which is handled by the Catch at the end of the method.
            Dim FilePath As String = Server.MapPath("~") + "\html\"
            Dim FI As New FileInfo(FilePath + "CashClose.html")
            StrReader = FI.OpenText
            ' The template text is HTML-decoded after reading, so any entities in the file become
            ' literal characters before the placeholders are replaced.
            StrHTML = Server.HtmlDecode(StrReader.ReadToEnd)
            StrReader.Close()
            ' The "Serial" request value selects the cash-close record. Each returned row is one
            ' denomination line and carries its currency name and code.
            CmdDetails = objclose.CashClosePrint(Request("Serial"))
            ' StrItemHeader collects the whole [Details] block. It opens an outer table here, and
            ' the matching close tags are appended after the loop whether or not any rows came
            ' back.
            StrItemHeader.AppendLine(" <table class='TableData' style='width:100%;'>")
            ' The header placeholders are filled only when rows exist. With no rows, [StartDate],
            ' [EntryDate], [UserName], [EDUserName] and [PrintDate] stay in the output as literal
            ' text, and a "No Data Found.." row is added instead.
            If CmdDetails.Rows.Count > 0 Then
                ' Dates use the invariant culture with a 12-hour clock and an AM/PM marker. The
                ' day/month order therefore stays dd/MM/yyyy whatever the server culture is.
                StrHTML = StrHTML.Replace("[StartDate]", CType(CmdDetails.Rows(0)("CMD_STARTDATE"), Date).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                StrHTML = StrHTML.Replace("[EntryDate]", CType(CmdDetails.Rows(0)("CMD_DATE"), Date).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                ' Both the user name and the entry user name come from the logged-in session user,
                ' in proper case. The data's own user column is not used in this method.
                StrHTML = StrHTML.Replace("[UserName]", StrConv(CStr(Session("UserName")), VbStrConv.ProperCase))
                StrHTML = StrHTML.Replace("[EDUserName]", StrConv(CStr(Session("UserName")), VbStrConv.ProperCase))
                StrHTML = StrHTML.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            Else
                StrItemHeader.AppendLine("<tr><td>No Data Found..</td></tr>")
            End If
            StrItemHeader.AppendLine("<tr><td colspan='2' style='width:100%;'>")
            StrItemHeader.AppendLine("<table class='TableData' style='width:100%;' align='center'>")
            StrItemHeader.AppendLine("<tr>")
            StrItemHeader.AppendLine("<th class='TableHead' align='left' >Denomination</th>")
            StrItemHeader.AppendLine("<th class='TableHead' align='left' >No Of Currencies</th>")
            StrItemHeader.AppendLine("<th class='TableHead' align='left' >No Of Coins</th>")
            StrItemHeader.AppendLine("<th class='TableHead' align='right' >Amount</th>")
            StrItemHeader.AppendLine("</tr>")
            ' A single pass prints the rows in the order returned. It relies on rows of the same
            ' currency being adjacent: a currency heading is added whenever CR_NAME differs from
            ' the previous row's.
            For I = 0 To CmdDetails.Rows.Count - 1
                ' CRTcur starts empty, so the first row always opens a heading. If a currency
                ' reappears later in the result, it gets a second heading and a second subtotal.
                If CRTcur <> CmdDetails.Rows(I).Item("CR_NAME") Then
                    CRTcur = CmdDetails.Rows(I).Item("CR_NAME")
                    ' When a new currency starts after the first row, the subtotal for the group
                    ' just finished is written first. It is keyed by the previous row's CR_CODE.
                    If I <> 0 Then
                        StrItemHeader.AppendLine("<tr>")
                        StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;text-align:right;'>")
                        ' The subtotal is computed with DataTable.Compute over every row with that
                        ' CR_CODE, not only the adjacent ones. For example, rows of 500.00 and
                        ' 200.00 under one code give "Total 700.00".
                        StrItemHeader.AppendLine("Total " & Format(CmdDetails.Compute("SUM(CDN_TOTALAMOUNT)", "CR_CODE='" & CmdDetails.Rows(I - 1)("CR_CODE") & "'"), "0.00"))
                        StrItemHeader.AppendLine("</td>")
                        StrItemHeader.AppendLine("</tr>")
                    End If
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;'>" & HtmlText(CmdDetails.Rows(I).Item("CR_NAME")) & "</td>")
                    StrItemHeader.AppendLine("</tr>")
                End If
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td class='TableData' >" & HtmlText(CmdDetails.Rows(I).Item("CDC_DESC")) & "</td>")
                StrItemHeader.AppendLine("<td class='TableData' >" & CmdDetails.Rows(I).Item("NCURRENCY") & "</td>")
                StrItemHeader.AppendLine("<td class='TableData' >" & CmdDetails.Rows(I).Item("NCOIN") & "</td>")
                ' Val turns the amount to a number, and a non-numeric or empty value becomes 0.
                ' Format with "0.00" then shows two decimals, so 50 prints as "50.00".
                StrItemHeader.AppendLine("<td class='TableData' align='right' >" & Format(Val(CmdDetails.Rows(I).Item("CDN_TOTALAMOUNT")), "0.00") & "</td>")
                StrItemHeader.AppendLine("</tr>")
            Next
            ' The last group's subtotal cannot be emitted inside the loop, because there is no
            ' later currency change to trigger it. It is written here from the last row's CR_CODE.
            If CmdDetails.Rows.Count > 0 Then
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;text-align:right;'>")
                StrItemHeader.AppendLine("Total " & Format(CmdDetails.Compute("SUM(CDN_TOTALAMOUNT)", "CR_CODE='" & CmdDetails.Rows(CmdDetails.Rows.Count - 1)("CR_CODE") & "'"), "0.00"))
                StrItemHeader.AppendLine("</td>")
                StrItemHeader.AppendLine("</tr>")
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;text-align:right;'>")
                ' The amount in words covers only the last currency's total. The sum is formatted
                ' to two decimals and then converted with CLng, which rounds to the nearest whole
                ' number, so 1250.75 becomes 1251 before GetInWords spells it.
                Dim Amount As String = GetInWords(CLng(Format(CmdDetails.Compute("SUM(CDN_TOTALAMOUNT)", "CR_CODE='" & CmdDetails.Rows(CmdDetails.Rows.Count - 1)("CR_CODE") & "'"), "0.00")))
                StrItemHeader.AppendLine("In Words: " & Amount)
                StrItemHeader.AppendLine("</td>")
                StrItemHeader.AppendLine("</tr>")
            End If
            StrItemHeader.AppendLine("</table>")
            StrItemHeader.AppendLine("</td></tr>")
            StrItemHeader.AppendLine(" </table>")
            ' The built table replaces [Details]. String.Replace swaps every occurrence, so a
            ' template that repeats the placeholder gets the table at each spot.
            StrHTML = StrHTML.Replace("[Details]", StrItemHeader.ToString)
            ' The footer placeholder receives a fixed credit line.
            StrHTML = StrHTML.Replace("[PoweredBy]", "Powered By Brarenor")
            StrItemHeader.Clear()
            ' The same HTML string goes both to the on-page print area and to the PDF generator,
            ' so the preview and the PDF match.
            PrintAreaDiv.InnerHtml = StrHTML
            Dim objPDFGen As New PDFGenerator()
            objPDFGen.SourceHtmlString = StrHTML
            ' The PDF file name appends the "pt_no" request value. When that value is absent, the
            ' concatenation adds nothing and the name becomes "CashClose.pdf".
            Dim OutputFileName As String = ("CashClose" & Request("pt_no") & ".pdf")
            objPDFGen.GenerateAndDownloadPdf(OutputFileName, False, False)
            Dim ErrorMessage As String = objPDFGen.ErrorString
            ' The generator reports failure through ErrorString and does not throw. An empty or
            ' whitespace-only string counts as success.
            If Trim(ErrorMessage).Length > 0 Then
                CommonFunction.AddToLogFile("LoadCashClose:" & ErrorMessage, Nothing, "", "")
                ' This exception is caught by the Catch of the same Try, so a PDF error is logged
                ' twice: once with the method tag and again with the request URL.
                Throw New Exception(ErrorMessage)
            End If
        Catch x As Exception
            ' All errors end here. They are written to the log with the method name and the raw
            ' URL and are not rethrown, so the page still renders whatever was assigned before the
            ' failure.
            CommonFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & x.Message & _
                                            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, x, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Registers a client script on the page. With addScriptTag set, the script is wrapped in a
    ''' jQuery document-ready handler. The registration key is the current second plus a value from
    ''' Rnd(1500). Script blocks with the same type and key are emitted only once, so the random
    ''' part lets several calls in the same request all be emitted. The final True argument makes
    ''' ASP.NET add the script tags itself.
    ''' </summary>
    Private Sub RunScript(Script As String, Optional addScriptTag As Boolean = False)
        ' Add a script tag if desired.
        If (addScriptTag = True) Then
            ' The wrapper delays the snippet until the DOM is ready, so selectors such as
            ' #imgbtnclose find their elements even though the block is emitted before them.
            Script = "$(document).ready(function() {   " + Script + "});"
        End If

        ' Register the client script.
        ClientScript.RegisterClientScriptBlock([GetType](), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' Fills the patient placeholders in a template string passed ByRef, so the caller's string is
    ''' changed in place. The patient comes from the "PT_NO" request value. When no patient row is
    ''' found, the string is left unchanged. The function returns True in both cases.
    ''' </summary>
    Private Function PatientDetails(ByRef _FileData As String) As Boolean
        Dim PatientID As New PatientBLL()
        Dim dt As New DataTable
        Dim PatientSearch As New Criteria
        ' Only the patient number is passed; the four other search arguments are empty strings.
        ' Only the first returned row is used.
        dt = PatientID.GetPatientById(Request("PT_NO"), "", "", "", "")
        If dt.Rows.Count > 0 Then
            ' [CurDate] gets today's date without a time part, in invariant dd/MM/yyyy form.
            _FileData = _FileData.Replace("[CurDate]", Today.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) 'Date
            _FileData = _FileData.Replace("[PatientID]", HtmlText(dt.Rows(0).Item("PT_NO"))) 'PatientID
            ' Dots are stripped from the title before ". " is added back, so the name is joined
            ' with exactly one dot. For example, title "MR." and name "ABC XYZ" give "MR. ABC
            ' XYZ", which proper case turns into "Mr. Abc Xyz" before HTML encoding.
            _FileData = _FileData.Replace("[PatientName]", HtmlText(StrConv(CStr(dt.Rows(0).Item("PTC_TITLE").ToString().Replace(".", "") & ". " & dt.Rows(0).Item("PTC_PTNAME")), VbStrConv.ProperCase))) 'Name
            ' A comma is placed between the two address lines only when both are non-null.
            ' Otherwise the values are joined without a separator, and a null becomes empty
            ' through ToString.
            If Not IsDBNull(dt.Rows(0).Item("PTC_LOADD1")) And Not IsDBNull(dt.Rows(0).Item("PTC_LOADD2")) Then
                _FileData = _FileData.Replace("[Address1]", HtmlText(dt.Rows(0).Item("PTC_LOADD1").ToString & "," & dt.Rows(0).Item("PTC_LOADD2").ToString)) 'Address
            Else
                _FileData = _FileData.Replace("[Address1]", HtmlText(dt.Rows(0).Item("PTC_LOADD1").ToString & dt.Rows(0).Item("PTC_LOADD2").ToString))
            End If
            If Not IsDBNull(dt.Rows(0).Item("PTC_LOADD3")) And Not IsDBNull(dt.Rows(0).Item("PTC_LOADD4")) Then
                _FileData = _FileData.Replace("[Address2]", HtmlText(dt.Rows(0).Item("PTC_LOADD3").ToString & "," & dt.Rows(0).Item("PTC_LOADD4").ToString)) 'Address 2
            Else
                _FileData = _FileData.Replace("[Address2]", HtmlText(dt.Rows(0).Item("PTC_LOADD3").ToString & dt.Rows(0).Item("PTC_LOADD4").ToString)) 'Address
            End If

            ' The sex code is mapped to a word by GetGender. Any code other than M, F or T prints
            ' as "Other".
            _FileData = _FileData.Replace("[Sex]", GetGender(dt.Rows(0).Item("PTC_SEX"))) 'Gender
            _FileData = _FileData.Replace("[Age]", HtmlText(dt.Rows(0).Item("PtAge").ToString))
            Dim DOb As String
            ' A null date of birth leaves [DOB] blank; otherwise the date is formatted as
            ' dd/MM/yyyy.
            If IsDBNull(dt.Rows(0).Item("PTD_DOB")) Then
                DOb = ""
            Else
                DOb = CType(dt.Rows(0).Item("PTD_DOB"), Date).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            End If
            _FileData = _FileData.Replace("[DOB]", DOb)
            _FileData = _FileData.Replace("[Home]", HtmlText(dt.Rows(0).Item("PTC_LOPHONE").ToString))
            ' [Work] is filled with the patient number, the same value as [PatientID].
            _FileData = _FileData.Replace("[Work]", HtmlText(dt.Rows(0).Item("PT_NO")))
            _FileData = _FileData.Replace("[Email]", HtmlText(dt.Rows(0).Item("PTC_EMAIL").ToString))
            _FileData = _FileData.Replace("[Mobile]", HtmlText(dt.Rows(0).Item("PTC_MOBILE").ToString))
            _FileData = _FileData.Replace("[Occupation]", HtmlText(dt.Rows(0).Item("Occupation").ToString))
            _FileData = _FileData.Replace("[MStatus]", HtmlText(dt.Rows(0).Item("MarritalStatus").ToString))
            _FileData = _FileData.Replace("[Religion]", HtmlText(dt.Rows(0).Item("Religion").ToString))
            _FileData = _FileData.Replace("[Nationality]", HtmlText(dt.Rows(0).Item("PTC_Nationality").ToString))
            _FileData = _FileData.Replace("[NextKin]", HtmlText(dt.Rows(0).Item("NextOfKin").ToString))
            ' The relation is prefixed with ", " only when both the next-of-kin name and the
            ' relation are present. This makes the pair read as "name, relation" in the template.
            If dt.Rows(0).Item("NextOfKin").ToString <> "" And dt.Rows(0).Item("KinRelation").ToString <> "" Then
                _FileData = _FileData.Replace("[Relation]", ", " & HtmlText(dt.Rows(0).Item("KinRelation").ToString))
            Else
                _FileData = _FileData.Replace("[Relation]", HtmlText(dt.Rows(0).Item("KinRelation").ToString))
            End If

            ' The registration date prints blank when null, otherwise as dd/MM/yyyy.
            _FileData = _FileData.Replace("[RegDate]", IIf(IsDBNull(dt.Rows(0).Item("PTD_DATE")), "", CDate(dt.Rows(0).Item("PTD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)))
            _FileData = _FileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            ' The printing user comes from the session and is shown in proper case.
            _FileData = _FileData.Replace("[UserName]", StrConv(CStr(Session("UserName")), VbStrConv.ProperCase))

        End If
        ' The result is always True, so callers cannot use it to tell whether a patient was found.
        Return True
    End Function
    ''' <summary>
    ''' Overriding this with an empty body stops ASP.NET from throwing when a server control is
    ''' rendered outside a runat=server form, for example when a control's HTML is rendered into a
    ''' string by hand.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub
    ''' <summary>
    ''' Builds the cash-close receipt from ReceiptCashClose.htm. The header values and the
    ''' payment-mode totals come from GetReceiptInfo for the date range, user and serial. The
    ''' denomination rows come from CashClosePrintDup for the serial. The layout uses the same
    ''' currency grouping as LoadCashClose with a fifth, borderless column for the remarks. It fills
    ''' PrintAreaDiv only and produces no PDF.
    ''' </summary>
    Private Sub LoadReceiptCashClose(ByVal startDate As String, ByVal endDate As String, ByVal UserName As String, ByVal SerialNo As String)
        Dim CmdDetails As New DataTable
        Dim CRTcur As String = ""
        Dim dtReceipt As New DataTable
        Dim StrHTML As String = ""
        Dim StrItemHeader As New System.Text.StringBuilder
        Dim objclose As New CashCloseBLL
        Dim CurrName As String = ""
        Dim CommonFunction As New GenFunction
        Dim StrReader As StreamReader
        StrItemHeader.Append("")
        Try
            ' This method sets the visible page title instead of hiding the title bar as
            ' LoadCashClose does.
            spTitle.InnerText = "Cash Close Receipt"
            Dim FilePath As String = Server.MapPath("~") & "\html\"
            Dim FI As New FileInfo(FilePath & "ReceiptCashClose.htm")
            StrReader = FI.OpenText
            StrHTML = Server.HtmlDecode(StrReader.ReadToEnd)
            StrReader.Close()
            ' The shared helper receives the template before any receipt placeholder is replaced,
            ' so its changes are kept in the string that later placeholders are applied to.
            CommonFunction.HospitalInformation(StrHTML, "")
            Dim StDate As New DateTime
            Dim EndTime As New DateTime

            Dim ldftCurCult As System.Globalization.DateTimeFormatInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat
            ' Both dates must parse with the dd/MM/yyyy pattern. A bad value throws, the Catch
            ' below logs it, and the print area is never assigned.
            If Not CommonFunction.ConvertToDate(startDate, StDate, "dd/MM/yyyy") Then
                Throw New Exception("Invalid From Date!")
            End If
            If Not CommonFunction.ConvertToDate(endDate, EndTime, "dd/MM/yyyy") Then
                Throw New Exception("Invalid To Date!")
            End If

            ' The receipt header is looked up for the given range, the session's HoCode, the user
            ' code and the serial. Only its first row is read.
            dtReceipt = objclose.GetReceiptInfo(StDate, EndTime, Session("HoCode"), UserName, SerialNo)
            StrItemHeader.AppendLine(" <table class='TableData' style='width:100%;'>")
            ' With a receipt row, the header placeholders are filled. Without one, a "No Data
            ' Found.." row is added and the header placeholders stay as literal text.
            If dtReceipt.Rows.Count > 0 Then

                StrHTML = StrHTML.Replace("[UserName]", StrConv(CStr(Session("UserName")), VbStrConv.ProperCase))
                StrHTML = StrHTML.Replace("[PrintDate]", CommonFunction.GetDateString(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt"))

                ' The cash-close and verification times are cast to Date and formatted through
                ' GetDateString with a 12-hour clock.
                StrHTML = StrHTML.Replace("[CashCloseTime]", CommonFunction.GetDateString(CType(dtReceipt.Rows(0)("CashCloseDate"), Date), "dd/MM/yyyy hh:mm:ss tt"))
                StrHTML = StrHTML.Replace("[VerifiedUserName]", HtmlText(CStr(dtReceipt.Rows(0)("VerifiedUser"))))
                ' The cashier name is put in proper case and then HTML-encoded. The verified user
                ' name is encoded as it stands.
                StrHTML = StrHTML.Replace("[Cashier]", HtmlText(StrConv(CStr(dtReceipt.Rows(0)("CashCloseUser")), VbStrConv.ProperCase)))
                StrHTML = StrHTML.Replace("[VerifiedTime]", CommonFunction.GetDateString(CType(dtReceipt.Rows(0)("VerifiedDate"), Date), "dd/MM/yyyy hh:mm:ss tt"))
            Else
                StrItemHeader.AppendLine("<tr><td>No Data Found..</td></tr>")
            End If
            CmdDetails.Clear()
            ' The denomination rows are loaded by serial alone, separately from the receipt
            ' header. The two sources can therefore disagree in row count, and each block checks
            ' its own table.
            CmdDetails = objclose.CashClosePrintDup(SerialNo)
            ' The inner table header is opened only when denomination rows exist. Its fifth, empty
            ' header cell keeps a column free for the remarks label placed in the totals row.
            If CmdDetails.Rows.Count > 0 Then
                StrItemHeader.AppendLine("<tr><td colspan='2' style='width:100%;border-bottom:none;'>")
                StrItemHeader.AppendLine("<table class='TableData' style='width:80%;margin-top:10px;' align='center'>")
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<th class='TableHead' align='right' >Denomination</th>")
                StrItemHeader.AppendLine("<th class='TableHead' align='right' >No Of Currencies</th>")
                StrItemHeader.AppendLine("<th class='TableHead' align='right' >No Of Coins</th>")
                StrItemHeader.AppendLine("<th class='TableHead' align='right' >Amount</th>")
                StrItemHeader.AppendLine("<th align='right' ></th>")
                StrItemHeader.AppendLine("</tr>")
                ' The receipt number is taken from the first denomination row, so [ReceiptNo]
                ' stays unreplaced when there are no denomination rows.
                StrHTML = StrHTML.Replace("[ReceiptNo]", HtmlText(CStr(CmdDetails.Rows(0)("CMC_RECEIPTNO"))))
            End If

            ' This uses the same grouping rule as LoadCashClose: rows of one currency must be
            ' adjacent, and each currency change emits the previous group's subtotal, computed
            ' over all rows with that CR_CODE.
            For I = 0 To CmdDetails.Rows.Count - 1
                If CurrName <> CmdDetails.Rows(I).Item("CR_NAME") Then
                    CurrName = CmdDetails.Rows(I).Item("CR_NAME")
                    If I <> 0 Then
                        StrItemHeader.AppendLine("<tr>")
                        StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;text-align:right;'>")
                        StrItemHeader.AppendLine("Total " & Format(CmdDetails.Compute("SUM(CDN_TOTALAMOUNT)", "CR_CODE='" & CmdDetails.Rows(I - 1)("CR_CODE") & "'"), "0.00"))
                        StrItemHeader.AppendLine("</td>")
                        StrItemHeader.AppendLine("</tr>")
                    End If
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td class='TableData'  colspan='4' style='font-size:14px;font-weight:bold;'>" & HtmlText(CmdDetails.Rows(I).Item("CR_NAME")) & "</td>")
                    StrItemHeader.AppendLine("</tr>")
                End If
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td class='TableData' align='right'>" & HtmlText(CmdDetails.Rows(I).Item("CDC_DESC")) & "</td>")
                StrItemHeader.AppendLine("<td class='TableData' align='right'>" & CmdDetails.Rows(I).Item("NCURRENCY") & "</td>")
                StrItemHeader.AppendLine("<td class='TableData' align='right'>" & CmdDetails.Rows(I).Item("NCOIN") & "</td>")
                StrItemHeader.AppendLine("<td class='TableData' align='right' >" & Format(Val(CmdDetails.Rows(I).Item("CDN_TOTALAMOUNT")), "0.00") & "</td>")
                ' Each data row ends with a borderless empty cell so the rows line up with the
                ' five-column header.
                StrItemHeader.AppendLine("<td style='border-bottom:none;' ></td>")
                StrItemHeader.AppendLine("</tr>")
            Next
            ' The totals block is nested in the first four columns as a floated table. It holds
            ' the last currency's subtotal and, when a receipt row exists, the payment-mode lines.
            If CmdDetails.Rows.Count > 0 Then
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;text-align:right;border-bottom:none;'>")
                StrItemHeader.AppendLine("<table style='float:right;'>")
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td  align='left'>")
                StrItemHeader.AppendLine("Total")
                StrItemHeader.AppendLine("</td>")
                StrItemHeader.AppendLine("<td  align='right'>")
                ' Only the last currency group's sum appears here. Earlier groups got their
                ' subtotal inside the loop.
                StrItemHeader.AppendLine(Format(CmdDetails.Compute("SUM(CDN_TOTALAMOUNT)", "CR_CODE='" & CmdDetails.Rows(CmdDetails.Rows.Count - 1)("CR_CODE") & "'"), "0.00"))
                StrItemHeader.AppendLine("</td>")
                StrItemHeader.AppendLine("</tr>")
                ' The payment breakdown needs the receipt header row. Without it, only the
                ' denomination total is shown.
                If dtReceipt.Rows.Count > 0 Then
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td width='120px' align='left'>")
                    StrItemHeader.AppendLine("Total Cash Amount")
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("<td align='right'>")
                    ' "{0:F2}" prints the value with exactly two decimals, so 1500 shows as
                    ' "1500.00".
                    StrItemHeader.AppendLine(String.Format("{0:F2}", dtReceipt.Rows(0)("CashAmount")))
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("</tr>")

                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td align='left'>")
                    StrItemHeader.AppendLine("Variance")
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("<td align='right'>")
                    ' The variance is printed as stored in the receipt row's Difference column;
                    ' nothing is computed here.
                    StrItemHeader.AppendLine(String.Format("{0:F2}", dtReceipt.Rows(0)("Difference")))
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("</tr>")
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td width='120px' align='left'>")
                    StrItemHeader.AppendLine("Card Amount")
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("<td align='right'>")
                    StrItemHeader.AppendLine(String.Format("{0:F2}", dtReceipt.Rows(0)("CardAmount")))
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("</tr>")
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td width='120px' align='left'>")
                    StrItemHeader.AppendLine("Cheque Amount")
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("<td align='right'>")
                    StrItemHeader.AppendLine(String.Format("{0:F2}", dtReceipt.Rows(0)("ChequeAmount")))
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("</tr>")
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td width='120px' align='left'>")
                    StrItemHeader.AppendLine("Bank Amount")
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("<td align='right'>")
                    StrItemHeader.AppendLine(String.Format("{0:F2}", dtReceipt.Rows(0)("BankAmount")))
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("</tr>")
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td width='120px' align='left'>")
                    StrItemHeader.AppendLine("Credit Amount")
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("<td align='right'>")
                    StrItemHeader.AppendLine(String.Format("{0:F2}", dtReceipt.Rows(0)("CreditAmount")))
                    StrItemHeader.AppendLine("</td>")
                    StrItemHeader.AppendLine("</tr>")
                End If
                StrItemHeader.AppendLine("</table>")
                StrItemHeader.AppendLine("</td>")
                ' The remarks label sits in the fifth column and is pulled upward by a negative
                ' margin so it lines up beside the totals. The If returns an empty string when
                ' there is no receipt row, and HtmlText also turns a database null into an empty
                ' string.
                StrItemHeader.AppendLine("<td class='TableData'   style='border-bottom:none;vertical-align: bottom;' ><label style='font-weight:bold;float:left;margin-top:-95px;margin-left:10px;'>" & HtmlText(If(dtReceipt.Rows.Count > 0, dtReceipt.Rows(0)("Remarks"), "")) & "</label></td>")
                StrItemHeader.AppendLine("</tr>")
            End If
            StrItemHeader.AppendLine("</table>")
            StrItemHeader.AppendLine("</td></tr>")
            StrItemHeader.AppendLine(" </table>")

            ' The template carries one [Details] slot that receives the whole nested table built
            ' above.
            StrHTML = StrHTML.Replace("[Details]", StrItemHeader.ToString)
            StrItemHeader.Clear()
            PrintAreaDiv.InnerHtml = StrHTML

        Catch x As Exception
            CommonFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & x.Message & _
                                            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, x, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds a blood request form from BloodBankRequest.htm for one request code within the
    ''' session's HoCode. It maps the stored one-letter codes to words, splits the blood group into
    ''' group and Rh parts, and joins the component flags into a list. It shows the result in
    ''' PrintAreaDiv. It also downloads a PDF only when the template contains the PDF marker
    ''' comment.
    ''' </summary>
    Private Sub LoadBloodRequest(ByVal RequestCode As String)
        Dim dtBloodReq As New DataTable
        Dim StrHTML As String
        Dim objCommon As GenFunction
        Dim dtPatientDetails As New DataTable
        StrHTML = ""
        Dim StrItemHeader As New System.Text.StringBuilder
        Dim CommonFunction As New GenFunction
        Dim objclose As New CashCloseBLL
        Dim CurrName As String = ""
        Dim StrReader As StreamReader
        objCommon = New GenFunction
        StrItemHeader.Append("")
        Try
            spTitle.InnerText = "Blood Request"
            Dim FilePath As String = Server.MapPath("~") & "\html\"
            Dim FI As New FileInfo(FilePath & "BloodBankRequest.htm")
            StrReader = FI.OpenText
            StrHTML = Server.HtmlDecode(StrReader.ReadToEnd)
            StrReader.Close()
            CommonFunction.HospitalInformation(StrHTML, "")
            Dim StDate As New DateTime
            Dim EndTime As New DateTime
            Dim ldftCurCult As System.Globalization.DateTimeFormatInfo = _
                              System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat

            Dim blObjBloodBank As New Cylaza.Mediware.CAS.Domain.BloodBankBLL

            ' Both the request code and the session HoCode are trimmed before the lookup, and only
            ' the first returned row is used.
            dtBloodReq = blObjBloodBank.GetBloodRequests(RequestCode.Trim(), Trim(Session("HoCode")))

            If dtBloodReq.Rows.Count > 0 Then
                ' The emergency code is trimmed and upper-cased before mapping, so lower-case or
                ' padded codes still match.
                Dim Requirement As String = dtBloodReq.Rows(0).Item("BR_EMERGENCY").ToString.Trim.ToUpper
                Dim BRequirement, RhValue, BloodGroup, GroupTestLab As String
                ' R maps to "Routine", E to "Emergency" and P to "Pre-OP"; any other code,
                ' including empty, gives an empty string.
                If Requirement = "R" Then Requirement = "Routine" Else If Requirement = "E" Then Requirement = "Emergency" Else If Requirement = "P" Then Requirement = "Pre-OP" Else Requirement = ""
                StrHTML = StrHTML.Replace("[Requirement]", Requirement)
                ' The request time is shown to the minute, with no seconds, in 12-hour form.
                StrHTML = StrHTML.Replace("[RequestDate]", objCommon.GetDateString(CType(dtBloodReq.Rows(0).Item("RequestedAT"), Date), "dd/MM/yyyy hh:mm tt"))
                StrHTML = StrHTML.Replace("[Name]", HtmlText(dtBloodReq.Rows(0).Item("PatientName").ToString())) 'Name
                StrHTML = StrHTML.Replace("[Age]", HtmlText(dtBloodReq.Rows(0).Item("Age").ToString))
                StrHTML = StrHTML.Replace("[Sex]", HtmlText(dtBloodReq.Rows(0).Item("Gender").ToString()))
                ' The address lines are proper-cased before encoding. A comma is placed between a
                ' pair only when both lines are non-null.
                If Not IsDBNull(dtBloodReq.Rows(0).Item("PTC_LOADD1")) And Not IsDBNull(dtBloodReq.Rows(0).Item("PTC_LOADD2")) Then
                    StrHTML = StrHTML.Replace("[Address1]", HtmlText(StrConv(CStr(dtBloodReq.Rows(0).Item("PTC_LOADD1").ToString), VbStrConv.ProperCase) & "," & StrConv(CStr(dtBloodReq.Rows(0).Item("PTC_LOADD2").ToString), VbStrConv.ProperCase))) 'Address
                Else
                    StrHTML = StrHTML.Replace("[Address1]", HtmlText(StrConv(CStr(dtBloodReq.Rows(0).Item("PTC_LOADD1").ToString), VbStrConv.ProperCase) & StrConv(CStr(dtBloodReq.Rows(0).Item("PTC_LOADD2").ToString), VbStrConv.ProperCase)))
                End If
                If Not IsDBNull(dtBloodReq.Rows(0).Item("PTC_LOADD3")) And Not IsDBNull(dtBloodReq.Rows(0).Item("PTC_LOADD4")) Then
                    StrHTML = StrHTML.Replace("[Address2]", HtmlText(StrConv(CStr(dtBloodReq.Rows(0).Item("PTC_LOADD3").ToString), VbStrConv.ProperCase) & "," & StrConv(CStr(dtBloodReq.Rows(0).Item("PTC_LOADD4").ToString), VbStrConv.ProperCase))) 'Address 2
                Else
                    StrHTML = StrHTML.Replace("[Address2]", HtmlText(StrConv(CStr(dtBloodReq.Rows(0).Item("PTC_LOADD3").ToString), VbStrConv.ProperCase) & StrConv(CStr(dtBloodReq.Rows(0).Item("PTC_LOADD4").ToString), VbStrConv.ProperCase))) 'Address 2
                End If
                StrHTML = StrHTML.Replace("[Consultant]", HtmlText(dtBloodReq.Rows(0).Item("Doctor").ToString))
                StrHTML = StrHTML.Replace("[IP #]", HtmlText(dtBloodReq.Rows(0).Item("IPNO").ToString))
                StrHTML = StrHTML.Replace("[RBNo]", HtmlText(dtBloodReq.Rows(0).Item("BedNo").ToString))
                StrHTML = StrHTML.Replace("[Indication]", HtmlText(dtBloodReq.Rows(0).Item("Indication").ToString))
                StrHTML = StrHTML.Replace("[HB]", HtmlText(dtBloodReq.Rows(0).Item("brc_hb").ToString))
                ' ToString never returns a null, so this test always takes the first branch, and
                ' [Ptno] receives the encoded patient ID text.
                If Not IsDBNull(dtBloodReq.Rows(0).Item("PatientID").ToString) Then
                    StrHTML = StrHTML.Replace("[Ptno]", HtmlText(dtBloodReq.Rows(0).Item("PatientID").ToString))
                Else
                    StrHTML = StrHTML.Replace("[Ptno]", " ")
                End If
                ' The stored blood group is expected to end with its Rh sign.
                BRequirement = dtBloodReq.Rows(0).Item("BloodGroup").ToString.Trim()
                BloodGroup = ""
                RhValue = ""
                If Len(BRequirement) > 0 Then
                    ' The last character is split off as the Rh value. For example, "AB+" gives
                    ' group "AB" and Rh "+", and "O-" gives "O" and "-". An empty value leaves
                    ' both blank.
                    BloodGroup = Strings.Left(BRequirement, Len(BRequirement) - 1)
                    RhValue = Strings.Right(BRequirement, 1)
                End If
                GroupTestLab = dtBloodReq.Rows(0).Item("BR_GROUPTESTLAB").ToString.Trim.ToUpper
                If GroupTestLab = "I" Then
                    If Len(RhValue) > 0 Then
                        RhValue = RhValue & Space(15) & "(Inhome Test)"
                    End If
                ElseIf GroupTestLab = "O" Then
                    If Len(RhValue) > 0 Then
                        RhValue = RhValue & Space(15) & " (Outside Test)"
                    End If
                ElseIf GroupTestLab = "T" Then
                    If Len(RhValue) > 0 Then
                        RhValue = RhValue & Space(15) & " (Test to be done)"
                    End If
                Else
                    ' For any other lab code, the spaces are still appended, even when the Rh
                    ' value is empty.
                    RhValue = RhValue & Space(15) & ""
                End If

                StrHTML = StrHTML.Replace("[Bgroup]", HtmlText(BloodGroup))
                StrHTML = StrHTML.Replace("[RH]", HtmlText(RhValue))
                StrHTML = StrHTML.Replace("[Requirement]", HtmlText(RhValue))
                ' The three history fields are shown as stored, with HTML encoding, and no code
                ' mapping.
                StrHTML = StrHTML.Replace("[PreTranfuse]", HtmlText(dtBloodReq.Rows(0).Item("PreTransfuse").ToString))
                StrHTML = StrHTML.Replace("[TransfuseReactions]", HtmlText(dtBloodReq.Rows(0).Item("PreTransfuseReaction").ToString))
                StrHTML = StrHTML.Replace("[PrePregnant]", HtmlText(dtBloodReq.Rows(0).Item("HOpregnancy").ToString))
                ' A null remark becomes a single space, so the template slot is never left
                ' completely empty.
                StrHTML = StrHTML.Replace("[Remarks]", If(IsDBNull(dtBloodReq.Rows(0).Item("REMARKS")), " ", HtmlText(dtBloodReq.Rows(0).Item("REMARKS").ToString)))

                ' R fills both request-type placeholders with the reserve wording, and A fills
                ' them with the cross-match wording. Any other code leaves [RequestType] and
                ' [RequestTypeOnly] as literal text.
                If dtBloodReq.Rows(0).Item("BR_REQUESTTYPE").ToString.Trim.ToUpper = "R" Then
                    StrHTML = StrHTML.Replace("[RequestType]", "Save patient's serum (Reserve)")
                    StrHTML = StrHTML.Replace("[RequestTypeOnly]", "Reserve")
                ElseIf dtBloodReq.Rows(0).Item("BR_REQUESTTYPE").ToString.Trim.ToUpper = "A" Then
                    StrHTML = StrHTML.Replace("[RequestType]", "Cross match & Issue (Arrange)")
                    StrHTML = StrHTML.Replace("[RequestTypeOnly]", "Arrange")
                End If
                ' The component list is HTML-encoded first, and only then are "-nbsp-" tokens
                ' turned into non-breaking-space entities. Doing it in this order keeps the
                ' ampersands in "&nbsp;" from being escaped into visible text.
                StrHTML = StrHTML.Replace("[ComponentsRequired]", HtmlText(dtBloodReq.Rows(0).Item("RequstedComponents").ToString.Trim).Replace("-nbsp-", "&nbsp;-&nbsp;"))
                StrHTML = StrHTML.Replace("[Diagnosis]", HtmlText(dtBloodReq.Rows(0).Item("brc_diagnosis").ToString))
                ' Y prints "Yes", N prints "No", and anything else leaves [BloodBorn] empty.
                Dim BloodBorn As String = dtBloodReq.Rows(0).Item("brc_bloodborn").ToString.Trim.ToUpper
                If BloodBorn = "Y" Then
                    StrHTML = StrHTML.Replace("[BloodBorn]", "Yes")
                ElseIf BloodBorn = "N" Then
                    StrHTML = StrHTML.Replace("[BloodBorn]", "No")
                Else
                    StrHTML = StrHTML.Replace("[BloodBorn]", "")
                End If
                ' The ", " prefix is added even when the remark is empty, so the output then shows
                ' a trailing comma after the Yes/No.
                StrHTML = StrHTML.Replace("[BloodBornRemarks]", ", " & HtmlText(dtBloodReq.Rows(0).Item("brc_bloodbornrem").ToString))
                ' BRequirement is reused to build a comma-separated list of the requested
                ' products.
                BRequirement = ""
                ' Each product flag equal to "Y" adds its name, with a comma before every name
                ' except the first. For example, whole blood and platelet flags give "Whole
                ' blood,Platelet". The comparison is case-sensitive and untrimmed.
                If dtBloodReq.Rows(0).Item("BRC_Wholeblood").ToString() = "Y" Then
                    If BRequirement <> "" Then
                        BRequirement = BRequirement & ","
                    End If
                    BRequirement = BRequirement & "Whole blood"
                End If
                If dtBloodReq.Rows(0).Item("BRC_Packedred").ToString() = "Y" Then
                    If BRequirement <> "" Then
                        BRequirement = BRequirement & ","
                    End If
                    BRequirement = BRequirement & "Packed red blood cell"
                End If
                If dtBloodReq.Rows(0).Item("BRC_Freshfrozen").ToString() = "Y" Then
                    If BRequirement <> "" Then
                        BRequirement = BRequirement & ","
                    End If
                    BRequirement = BRequirement & "Fresh frozen plasma"
                End If
                If dtBloodReq.Rows(0).Item("BRC_Platelet").ToString() = "Y" Then
                    If BRequirement <> "" Then
                        BRequirement = BRequirement & ","
                    End If
                    BRequirement = BRequirement & "Platelet"
                End If
                If dtBloodReq.Rows(0).Item("BRC_Cryoprecipitate").ToString() = "Y" Then
                    If BRequirement <> "" Then
                        BRequirement = BRequirement & ","
                    End If
                    BRequirement = BRequirement & "Cryoprecipitate"
                End If
                ' The "Others" flag adds the word "Others", followed by the free-text detail in
                ' square brackets when that detail is non-blank. For example, detail "X" gives
                ' "Others[X]".
                If dtBloodReq.Rows(0).Item("brc_required").ToString() = "Y" Then
                    If BRequirement <> "" Then
                        BRequirement = BRequirement & ","
                    End If
                    BRequirement = BRequirement & "Others"
                    If dtBloodReq.Rows(0).Item("BRC_REQOTHERS").ToString.Trim <> "" Then
                        BRequirement = BRequirement & "[" & dtBloodReq.Rows(0).Item("BRC_REQOTHERS").ToString & "]"
                    End If
                End If
                ' The finished product list is encoded as a whole, so names and the bracketed free
                ' text are escaped together.
                StrHTML = StrHTML.Replace("[BloodRequirement]", HtmlText(BRequirement))
                StrHTML = StrHTML.Replace("[HDNB]", HtmlText(dtBloodReq.Rows(0).Item("brc_hdnb").ToString))
                ' Y prints "Yes", N prints "No", and anything else leaves [StillBirth] empty.
                Dim StillBirth As String = dtBloodReq.Rows(0).Item("brc_stillbirth").ToString.Trim.ToUpper
                If StillBirth = "Y" Then
                    StrHTML = StrHTML.Replace("[StillBirth]", "Yes")
                ElseIf StillBirth = "N" Then
                    StrHTML = StrHTML.Replace("[StillBirth]", "No")
                Else
                    StrHTML = StrHTML.Replace("[StillBirth]", "")
                End If
            End If
            ' The print time and the user are filled even when no request row was found. In that
            ' case all the patient placeholders stay as literal text.
            StrHTML = StrHTML.Replace("[PrintDate]", CommonFunction.GetDateString(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt"))
            StrHTML = StrHTML.Replace("[UserName]", StrConv(CStr(Session("UserName")), VbStrConv.ProperCase))
            ' StrItemHeader holds only the empty string appended at the start, so [Details] is
            ' replaced with nothing.
            StrHTML = StrHTML.Replace("[Details]", StrItemHeader.ToString)
            StrItemHeader.Clear()
            ' PDF output is off by default.
            Dim PdfPrint As String = "N"

            PrintAreaDiv.InnerHtml = StrHTML

            ' PDF output is turned on by the template itself: only a template containing the exact
            ' comment "<!--[PdfPrint=Y]-->" triggers the download.
            If StrHTML.Contains("<!--[PdfPrint=Y]-->") Then
                PdfPrint = "Y"
            End If

            If PdfPrint = "Y" Then
                Dim objPDFGen As New PDFGenerator()
                objPDFGen.SourceHtmlString = StrHTML
                ' The file name uses the "pt_no" request value, not the patient ID from the data.
                ' When the value is absent, the name is "BloodRequest_.pdf".
                Dim OutputFileName As String = ("BloodRequest_" & Request("pt_no") & ".pdf")
                objPDFGen.GenerateAndDownloadPdf(OutputFileName, False, False)
                Dim ErrorMessage As String = objPDFGen.ErrorString
                ' A non-blank ErrorString is logged and then thrown into this method's own Catch,
                ' so it is logged a second time together with the request URL.
                If Trim(ErrorMessage).Length > 0 Then
                    CommonFunction.AddToLogFile("BloodRequest :" & ErrorMessage, Nothing, "", "")
                    Throw New Exception(ErrorMessage)
                End If
            End If
        Catch x As Exception
            CommonFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & x.Message & _
                                            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, x, "", "")
        End Try
    End Sub
    'Print Monthly Inputs
    Sub LoadMonthlyInputs(ByVal ActionType As String, ByVal ReportID As String)
        ' Shows a saved monthly-input report. The stored HTML for the report ID is copied into the
        ' print area as-is, and the page title is built from the record's month and year. Scripts
        ' then show the parent dialog's title bar and close button and copy the title into it. A
        ' missing record is thrown and logged, which leaves the print area empty.
        Dim CommonFunction As New GenFunction
        Try
            Dim obj As New BloodBankBLL
            Dim dtMonthlyInputs As New DataTable
            Dim TempString As Object = Nothing

            ' ReportID goes through Val, so any non-numeric text becomes 0 and a numeric prefix
            ' such as "12a" becomes 12. The two Nothing arguments leave the other filters of the
            ' lookup unset.
            dtMonthlyInputs = obj.GetExistingMIs(Nothing, Nothing, Val(ReportID), Trim(Session("HoCode")))
            If dtMonthlyInputs.Rows.Count > 0 Then
                ' The stored HTML is inserted as-is, without encoding, because it is a complete
                ' report body.
                TempString = dtMonthlyInputs.Rows(0).Item("CMC_HTMLDATA")
                PrintAreaDiv.InnerHtml = TempString.ToString
                ' MonthName turns the stored month number into its full name (3 gives "March"),
                ' and a comma and the year follow it.
                spTitle.InnerText = "Monthly Input for the month " & MonthName(CInt(dtMonthlyInputs.Rows(0)("CMN_MONTH")), False) & ", " & dtMonthlyInputs.Rows(0)("CMN_YEAR")
                RunScript("$('#divTools').css('margin-bottom','10px');", True)
                RunScript("$('#spTitle').css('width','50%');", True)
                ' View mode "V" hides the print button, so the report can only be read.
                If ActionType = "V" Then
                    RunScript("$('#imgPrint').css('display','none');", True)
                End If
            Else
                ' A missing record raises an exception that goes straight to this method's Catch.
                ' It is logged, and the parent dialog scripts below are skipped.
                Throw New Exception("Print Page Load Error")
            End If

            ' These calls go through GenFunction.RunScript with the page passed in, not through
            ' this page's own RunScript. The window.parent prefix targets the dialog that hosts
            ' this page in an iframe.
            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar').css('display', 'block');", True)
            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar-close').css('display', 'block');", True)
            ' The parent dialog title is set from spTitle's text, so the title must be assigned
            ' before this call.
            CommonFunction.RunScript(Me, "window.parent.$('#ui-id-1').text('" & Trim(spTitle.InnerText) & "');", True)
            CommonFunction.RunScript(Me, "$('.TitleDisplay').css('display', 'none');", True)
            CommonFunction.RunScript(Me, "$('#divTools').css('margin-top', '-35px');", True)
        Catch ex As Exception
            CommonFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                           " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    'Loard E.O.reports
    Sub LoadEoReports(ByVal RepID As String)
        ' Shows a stored report whose HTML comes from the CssdBLL lookup for the report ID and
        ' session HoCode. It follows the same show-or-throw pattern as LoadMonthlyInputs but sets
        ' no title of its own. The parent dialog therefore receives spTitle's text from the page
        ' markup.
        Dim CommonFunction As New GenFunction
        Try
            Dim obj As New CssdBLL
            Dim dtMonthlyInputs As New DataTable
            Dim TempString As Object = Nothing

            ' RepID is passed as text, not through Val as in the monthly-input lookup.
            dtMonthlyInputs = obj.GetEoREcordPrint(RepID, Trim(Session("HoCode")))
            If dtMonthlyInputs.Rows.Count > 0 Then
                TempString = dtMonthlyInputs.Rows(0).Item("HTMLDATA")
                PrintAreaDiv.InnerHtml = TempString.ToString
            Else
                Throw New Exception("Print Page Load Error")
            End If

            ' These scripts run only after a record was found, because the throw above skips
            ' straight to the Catch.
            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar').css('display', 'block');", True)
            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar-close').css('display', 'block');", True)
            CommonFunction.RunScript(Me, "window.parent.$('#ui-id-1').text('" & Trim(spTitle.InnerText) & "');", True)
            CommonFunction.RunScript(Me, "$('.TitleDisplay').css('display', 'none');", True)
            CommonFunction.RunScript(Me, "$('#divTools').css('margin-top', '-35px');", True)
        Catch ex As Exception
            CommonFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                           " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    'Print pending surgery report
    Sub LOADPENDINGSURGERYREPORTDATA(ByVal ActionType As String, ByVal ReportID As String)
        ' Reads the same monthly-input record source as LoadMonthlyInputs, through GetExistingMIs
        ' with the report ID. It produces the same month-and-year title and the same view-mode
        ' handling, so both request types render identically for a given ID.
        Dim CommonFunction As New GenFunction
        Try
            Dim obj As New BloodBankBLL
            Dim dtMonthlyInputs As New DataTable
            Dim TempString As Object = Nothing

            ' Val turns ReportID into a number, so a non-numeric value becomes 0.
            dtMonthlyInputs = obj.GetExistingMIs(Nothing, Nothing, Val(ReportID), Trim(Session("HoCode")))
            If dtMonthlyInputs.Rows.Count > 0 Then
                TempString = dtMonthlyInputs.Rows(0).Item("CMC_HTMLDATA")
                PrintAreaDiv.InnerHtml = TempString.ToString
                ' The title is built from CMN_MONTH and CMN_YEAR exactly as for monthly inputs.
                spTitle.InnerText = "Monthly Input for the month " & MonthName(CInt(dtMonthlyInputs.Rows(0)("CMN_MONTH")), False) & ", " & dtMonthlyInputs.Rows(0)("CMN_YEAR")
                RunScript("$('#divTools').css('margin-bottom','10px');", True)
                RunScript("$('#spTitle').css('width','50%');", True)
                If ActionType = "V" Then
                    RunScript("$('#imgPrint').css('display','none');", True)
                End If
            Else
                Throw New Exception("Print Page Load Error")
            End If

            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar').css('display', 'block');", True)
            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar-close').css('display', 'block');", True)
            CommonFunction.RunScript(Me, "window.parent.$('#ui-id-1').text('" & Trim(spTitle.InnerText) & "');", True)
            CommonFunction.RunScript(Me, "$('.TitleDisplay').css('display', 'none');", True)
            CommonFunction.RunScript(Me, "$('#divTools').css('margin-top', '-35px');", True)
        Catch ex As Exception
            CommonFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                           " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Builds a blood component statistics page from BloodBankComponentBloodStatistics.htm. It
    ''' creates a matrix of bag counts with components as rows and blood groups as columns, plus a
    ''' total column. When an RBC component exists, a second matrix splits RBC into the statuses "N"
    ''' and "A", labelled Reserved and Unresurved. Both tables are passed by id to the client-side
    ''' calculateTotal function.
    ''' </summary>
    Sub LOADBLOODStatistics()
        Dim CmdDetails As New DataTable

        Dim dtStock As New DataTable
        Dim StrHTML As String
        Dim dtPatientDetails As New DataTable
        StrHTML = ""
        Dim StrItemHeader As System.Text.StringBuilder
        Dim CommonFunction As New GenFunction
        Dim objclose As New CashCloseBLL
        Dim CurrName As String = ""
        Dim StrReader As StreamReader
        Try
            ' The page title doubles as the header; the same text is sent to the parent dialog
            ' later.
            spTitle.InnerText = "Blood Bank Blood Component Statistics"

            Dim FilePath As String = Server.MapPath("~") & "\html\"
            Dim FI As New FileInfo(FilePath & "BloodBankComponentBloodStatistics.htm")
            StrReader = FI.OpenText
            StrHTML = Server.HtmlDecode(StrReader.ReadToEnd)
            StrReader.Close()
            CommonFunction.HospitalInformation(StrHTML, "")
            ' The time stamp uses the long month-name pattern with a 12-hour clock, prefixed with
            ' "As on".
            StrHTML = StrHTML.Replace("[RequestDate]", "As on " & CommonFunction.GetDateString(DateTime.Now, "dd MMMM yyyy hh:mm:ss tt"))

            Dim objBloodBank As New BloodBankBLL
            Dim dtBloodgroups As DataTable

            ' The component list comes from the stock summary for the session's HoCode, and the
            ' column list from all blood groups, fetched with empty filters.
            dtStock = objBloodBank.GetAsOnStockSummary(Trim(Session("HoCode")))
            dtBloodgroups = objBloodBank.GetBloodGroups("", "")

            StrItemHeader = New System.Text.StringBuilder
            Dim Total As Integer = 0
            Dim Stock As Integer = 0
            ' The header row has one empty corner cell, one cell for each blood group alias in the
            ' order returned, and a "Total" cell. Each body row must emit cells in that same
            ' order.
            StrItemHeader.Append("<table id='tblRbc'  cellpadding='0' cellspacing='0'><thead>")
            StrItemHeader.AppendLine("<tr>")
            StrItemHeader.AppendLine("<th></th>")
            For Each dr1 As DataRow In dtBloodgroups.Rows
                StrItemHeader.AppendLine("<th>" & HtmlText(dr1("BGC_ALIAS")) & "</th>")
            Next
            StrItemHeader.AppendLine("<th>Total</th>")
            StrItemHeader.AppendLine("</tr>")
            StrItemHeader.AppendLine("</thead>")
            StrItemHeader.AppendLine("<tbody>")
            ' Each stock-summary row becomes one matrix row, labelled with its component name.
            For Each dr As DataRow In dtStock.Rows
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td>" & HtmlText(dr("COMPONENT")) & "</td>")
                For Each dr1 As DataRow In dtBloodgroups.Rows
                    Stock = Stock + 1
                    ' The component's bag list is fetched again for every blood group cell. With C
                    ' components and G groups, this makes C×G database calls.
                    CmdDetails = objBloodBank.GetAsOnComponentSummary(UCase(Trim(Session("HoCode"))), UCase(Trim(dr("COMPONENT").ToString)))
                    ' The bags are filtered by the group alias, and each matching row counts as
                    ' one bag.
                    Dim rowResult() As DataRow = CmdDetails.Select("Bloodgroup='" & dr1("BGC_ALIAS") & "'")
                    ' CopyToDataTable throws when the sequence has no rows, so it is called only
                    ' when Select found at least one match; otherwise the cell shows 0.
                    Dim drGroup As DataTable = If(rowResult.Length > 0, rowResult.CopyToDataTable(), Nothing)
                    If Not IsNothing(drGroup) Then
                        StrItemHeader.AppendLine("<td>" & drGroup.Rows.Count & "</td>")
                        ' The row total adds up the per-group counts. For example, 3 A+ bags and 2
                        ' B+ bags with no others give a Total cell of 5.
                        Total = Total + drGroup.Rows.Count
                    Else
                        StrItemHeader.AppendLine("<td>0</td>")
                    End If
                Next
                ' The total is reset after each row, so every component's Total covers only its
                ' own row.
                StrItemHeader.AppendLine("<td>" & Total & "</td>")
                Total = 0
                StrItemHeader.AppendLine("</tr>")
            Next
            StrItemHeader.AppendLine("</tbody>")
            StrItemHeader.Append("</table>")

            ' [ComponentStock] receives the matrix; the builder is then cleared and reused for the
            ' RBC table.
            StrHTML = StrHTML.Replace("[ComponentStock]", StrItemHeader.ToString)
            StrItemHeader.Clear()
            ' The reservation table is built only when the stock summary has a component named
            ' exactly "RBC". Otherwise [SummaryStock] is left unreplaced.
            Dim dataResult() As DataRow = dtStock.Select("COMPONENT='RBC'")
            Dim rbcTable As DataTable = If(dataResult.Length > 0, dataResult.CopyToDataTable(), Nothing)
            If Not IsNothing(rbcTable) Then
                Dim Total1 As Integer = 0
                Dim Stock1 As Integer = 0
                StrItemHeader.Append("<table id='tblRbcRes'  cellpadding='0' cellspacing='0'><thead>")
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<th></th>")
                For Each dr1 As DataRow In dtBloodgroups.Rows
                    StrItemHeader.AppendLine("<th>" & HtmlText(dr1("BGC_ALIAS")) & "</th>")
                Next
                StrItemHeader.AppendLine("<th>Total</th>")
                StrItemHeader.AppendLine("</tr>")
                StrItemHeader.AppendLine("</thead>")
                StrItemHeader.AppendLine("<tbody>")
                For Each dr As DataRow In rbcTable.Rows
                    StrItemHeader.AppendLine("<tr>")
                    ' The "Reserved" row passes status "N" to the statistics query for each blood
                    ' group, and counts the matching bags the same way as the first matrix.
                    StrItemHeader.AppendLine("<td>Reserved</td>")
                    For Each dr1 As DataRow In dtBloodgroups.Rows
                        Stock1 = Stock1 + 1
                        CmdDetails = objBloodBank.GetAsOnComponentSummaryForStatisticsReport(UCase(Trim(Session("HoCode"))), UCase(Trim(dr("COMPONENT").ToString)), "N")
                        Dim rowResult() As DataRow = CmdDetails.Select("Bloodgroup='" & dr1("BGC_ALIAS") & "'")
                        Dim drGroup As DataTable = If(rowResult.Length > 0, rowResult.CopyToDataTable(), Nothing)
                        If Not IsNothing(drGroup) Then
                            StrItemHeader.AppendLine("<td>" & drGroup.Rows.Count & "</td>")
                            Total1 = Total1 + drGroup.Rows.Count
                        Else
                            StrItemHeader.AppendLine("<td>0</td>")
                        End If
                    Next
                    StrItemHeader.AppendLine("<td>" & Total1 & "</td>")
                    Total1 = 0
                    StrItemHeader.AppendLine("</tr>")
                    StrItemHeader.AppendLine("<tr>")
                    ' The second row passes status "A" to the same query; its running total was
                    ' reset after the previous row.
                    StrItemHeader.AppendLine("<td>Unresurved</td>")
                    For Each dr1 As DataRow In dtBloodgroups.Rows
                        Stock1 = Stock1 + 1
                        CmdDetails = objBloodBank.GetAsOnComponentSummaryForStatisticsReport(UCase(Trim(Session("HoCode"))), UCase(Trim(dr("COMPONENT").ToString)), "A")
                        Dim rowResult() As DataRow = CmdDetails.Select("Bloodgroup='" & dr1("BGC_ALIAS") & "'")
                        Dim drGroup As DataTable = If(rowResult.Length > 0, rowResult.CopyToDataTable(), Nothing)
                        If Not IsNothing(drGroup) Then
                            StrItemHeader.AppendLine("<td>" & drGroup.Rows.Count & "</td>")
                            Total1 = Total1 + drGroup.Rows.Count
                        Else
                            StrItemHeader.AppendLine("<td>0</td>")
                        End If
                    Next
                    StrItemHeader.AppendLine("<td>" & Total1 & "</td>")
                    Total1 = 0
                    StrItemHeader.AppendLine("</tr>")
                Next
                StrItemHeader.AppendLine("</tbody>")
                StrItemHeader.Append("</table>")
                ' [SummaryStock] is filled only inside the RBC branch.
                StrHTML = StrHTML.Replace("[SummaryStock]", StrItemHeader.ToString)
            End If
            PrintAreaDiv.InnerHtml = StrHTML
            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar').css('display', 'block');", True)
            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar-close').css('display', 'block');", True)
            CommonFunction.RunScript(Me, "window.parent.$('#ui-id-1').text('Blood Bank Blood Component Statistics');", True)
            CommonFunction.RunScript(Me, "$('.TitleDisplay').css('display', 'none');", True)
            CommonFunction.RunScript(Me, "$('#divTools').css('margin-top', '-35px');", True)
            ' The last script calls the client-side calculateTotal for both tables by id, once the
            ' document is ready.
            CommonFunction.RunScript(Me, "calculateTotal('#tblRbc'); calculateTotal('#tblRbcRes');", True)
        Catch x As Exception
            CommonFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & x.Message & _
                                            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, x, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the blood bank stock report from BloodBankStockReport.htm. It produces a summary
    ''' table of bag counts per component with a grand total and a note about bags waiting after
    ''' cross match. It then adds a detail table for each component, listing each bag with its
    ''' group, dates, type, days to expiry and rack. Every component's bags are fetched separately,
    ''' so the query count grows with the number of components.
    ''' </summary>
    Sub LOADBBSTOCKREPORT()
        Dim CmdDetails As New DataTable

        Dim dtStock As New DataTable
        Dim StrHTML As String
        Dim dtPatientDetails As New DataTable
        StrHTML = ""
        Dim StrItemHeader As System.Text.StringBuilder
        Dim CommonFunction As New GenFunction
        Dim objclose As New CashCloseBLL
        Dim CurrName As String = ""
        Dim StrReader As StreamReader
        Try
            spTitle.InnerText = "Blood Bank Stock Report"

            Dim FilePath As String = Server.MapPath("~") & "\html\"
            Dim FI As New FileInfo(FilePath & "BloodBankStockReport.htm")
            StrReader = FI.OpenText
            StrHTML = Server.HtmlDecode(StrReader.ReadToEnd)
            StrReader.Close()
            CommonFunction.HospitalInformation(StrHTML, "")
            StrHTML = StrHTML.Replace("[RequestDate]", "As on " & CommonFunction.GetDateString(DateTime.Now, "dd MMMM yyyy hh:mm:ss tt"))

            Dim objBloodBank As New BloodBankBLL

            ' The summary rows come from the stock summary for the session's HoCode; each row has
            ' COMPONENT and STOCK.
            dtStock = objBloodBank.GetAsOnStockSummary(Trim(Session("HoCode")))
            StrItemHeader = New System.Text.StringBuilder
            StrItemHeader.AppendLine("<table id='tblSummary' cellpadding='2' cellspacing='0' style='width: 30%;'>")
            StrItemHeader.AppendLine("<tr>")
            StrItemHeader.AppendLine("<th style='width:80%;'>Component</th>")
            StrItemHeader.AppendLine("<th style='text-align:center;border-left:none !important;'>Stock(Bags)</th>")
            StrItemHeader.AppendLine("</tr>")
            ' With no stock rows, a single "No stock exists" row replaces the list, and
            ' [ComponentStock] is later cleared to empty.
            If dtStock.Rows.Count > 0 Then
                For i As Integer = 0 To dtStock.Rows.Count - 1
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td style='border-top:none !important'>" & HtmlText(Trim(dtStock.Rows(i)("COMPONENT").ToString)) & "</td>")
                    StrItemHeader.AppendLine("<td style='text-align:center;border-top:none !important;border-left:none !important'>" & HtmlText(Trim(dtStock.Rows(i)("STOCK").ToString)) & "</td>")
                    StrItemHeader.AppendLine("</tr>")
                Next
                Dim Res As New Object
                ' Compute sums the STOCK column over all rows, using an empty filter. For example,
                ' stocks of 4 and 6 print a Total of 10.
                Res = dtStock.Compute("Sum(STOCK)", "")
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td style='border-top:none !important;font-weight:bold;text-align:right;padding-right:50px;'>Total</td>")
                StrItemHeader.AppendLine("<td style='text-align:center;border-top:none !important;border-left:none !important;font-weight:bold;'>" & Res.ToString & "</td>")
                StrItemHeader.AppendLine("</tr>")

                Dim WaitingPat As Integer = 0
                ' The waiting count is asked for every component, which is why an empty component
                ' code is passed. The note appears only when the count is positive.
                WaitingPat = objBloodBank.GetStockCount(Trim(Session("HoCode")), "")
                If WaitingPat > 0 Then
                    Dim dtWaitingStock As New DataTable
                    Dim WaitingStock As String = ""

                    ' The per-component descriptions of the waiting bags are joined into one
                    ' bracketed list after the count.
                    dtWaitingStock = objBloodBank.GetStockDescCount(Trim(Session("HoCode")), "")
                    If dtWaitingStock.Rows.Count > 0 Then
                        For i As Integer = 0 To dtWaitingStock.Rows.Count - 1
                            ' Each value is followed by ", ". With values "2 RBC" and "1 FFP", the
                            ' string becomes "2 RBC, 1 FFP, ".
                            WaitingStock = WaitingStock & "" & Trim(dtWaitingStock.Rows(i)("STOCK").ToString) & ", "
                        Next
                        ' Trim removes the trailing space, and Left drops the final comma, so the
                        ' example ends as "2 RBC, 1 FFP". When no rows came back, this step is
                        ' skipped and the brackets print empty.
                        WaitingStock = Strings.Left(Trim(WaitingStock), Len(Trim(WaitingStock)) - 1)
                    End If
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td style='text-align:left;border:none;' colspan='2'>* Waiting for issue after cross match : " & WaitingPat.ToString & " Bag(s) [" & HtmlText(WaitingStock) & "]</td>")
                    StrItemHeader.AppendLine("</tr>")
                End If
            Else
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td style='text-align:center;' colspan='2'>No stock exists</td>")
                StrItemHeader.AppendLine("</tr>")
            End If

            StrItemHeader.AppendLine("</table>")
            ' The summary table replaces [SummaryStock] before the detail tables are built.
            StrHTML = StrHTML.Replace("[SummaryStock]", StrItemHeader.ToString)
            ' A fresh builder collects one heading and one table for each component in stock.
            If dtStock.Rows.Count > 0 Then
                StrItemHeader = New System.Text.StringBuilder
                For j As Integer = 0 To dtStock.Rows.Count - 1
                    Dim dtStockDetails As DataTable = New DataTable
                    ' The component code is trimmed and upper-cased before the lookup. A component
                    ' that returns no bags gets no heading and no table.
                    dtStockDetails = objBloodBank.GetAsOnComponentSummary(UCase(Trim(Session("HoCode"))), UCase(Trim(dtStock.Rows(j)("COMPONENT").ToString)))
                    If dtStockDetails.Rows.Count > 0 Then
                        StrItemHeader.AppendLine("<h2 style='margin-bottom: 10px;margin-top: 10px;'>")
                        StrItemHeader.AppendLine("Component : " & HtmlText(UCase(Trim(dtStock.Rows(j)("COMPONENT").ToString))))
                        StrItemHeader.AppendLine("</h2 >")
                        StrItemHeader.AppendLine("<table id='tblComponentSummary' cellpadding='2' cellspacing='0' style='width: 30%;'>")
                        StrItemHeader.AppendLine("<tr>")
                        StrItemHeader.AppendLine("<th style=''>Sl#</th>")
                        StrItemHeader.AppendLine("<th style='text-align:center;border-left:none !important;'>Bag#</th>")
                        StrItemHeader.AppendLine("<th style='text-align:center;border-left:none !important;'>Blood Group</th>")
                        StrItemHeader.AppendLine("<th style='text-align:center;border-left:none !important;'>Bleeded on</th>")
                        StrItemHeader.AppendLine("<th style='text-align:center;border-left:none !important;'>Type</th>")
                        StrItemHeader.AppendLine("<th style='text-align:center;border-left:none !important;'>Expiry date</th>")
                        StrItemHeader.AppendLine("<th style='text-align:center;border-left:none !important;'>Days left for expiry</th>")
                        StrItemHeader.AppendLine("<th style='text-align:center;border-left:none !important;'>Rack</th>")
                        StrItemHeader.AppendLine("</tr>")
                        For k As Integer = 0 To dtStockDetails.Rows.Count - 1
                            StrItemHeader.AppendLine("<tr>")
                            ' The serial number restarts at 1 for each component table.
                            StrItemHeader.AppendLine("<td style='border-top:none !important;'>" & k + 1 & "</td>")
                            StrItemHeader.AppendLine("<td style='border-top:none !important;border-left:none !important;'>" & HtmlText(Trim(dtStockDetails.Rows(k)("BCSD_FINALBAGNO").ToString)) & "</td>")
                            StrItemHeader.AppendLine("<td style='border-top:none !important;border-left:none !important;'>" & HtmlText(Trim(dtStockDetails.Rows(k)("Bloodgroup"))) & "</td>")
                            ' The bleeding and expiry dates must be non-null dates; each is cast
                            ' and formatted as dd/MM/yyyy.
                            StrItemHeader.AppendLine("<td style='border-top:none !important;border-left:none !important;'>" & Trim(CommonFunction.GetDateString(CType(dtStockDetails.Rows(k)("BLEEDEDON"), Date), "dd/MM/yyyy")) & "</td>")
                            StrItemHeader.AppendLine("<td style='border-top:none !important;border-left:none !important;'>" & HtmlText(Trim(dtStockDetails.Rows(k)("STOCKTYPE").ToString)) & "</td>")
                            StrItemHeader.AppendLine("<td style='border-top:none !important;border-left:none !important;'>" & Trim(CommonFunction.GetDateString(CType(dtStockDetails.Rows(k)("EXPIRYDATE"), Date), "dd/MM/yyyy")) & "</td>")
                            StrItemHeader.AppendLine("<td style='border-top:none !important;border-left:none !important;'>" & HtmlText(Trim(dtStockDetails.Rows(k)("DAYSLEFTFOREXPIRY").ToString)) & "</td>")
                            StrItemHeader.AppendLine("<td style='border-top:none !important;border-left:none !important;'>" & HtmlText(Trim(dtStockDetails.Rows(k)("RACK").ToString)) & "</td>")
                            StrItemHeader.AppendLine("</tr>")
                        Next

                        Dim WaitingPat As Integer = 0
                        ' The waiting-for-issue note here is per component: the same count query
                        ' as the summary, filtered by this component's code.
                        WaitingPat = objBloodBank.GetStockCount(Trim(Session("HoCode")), UCase(Trim(dtStock.Rows(j)("COMPONENT").ToString)))
                        If WaitingPat > 0 Then
                            StrItemHeader.AppendLine("<tr>")
                            StrItemHeader.AppendLine("<td style='text-align:left;border:none;' colspan='7'>* Waiting for issue after cross match : " & WaitingPat.ToString & " Bag(s)</td>")
                            StrItemHeader.AppendLine("</tr>")
                        End If

                        StrItemHeader.AppendLine("</table>")
                    End If
                Next
                ' All component tables are concatenated into [ComponentStock].
                StrHTML = StrHTML.Replace("[ComponentStock]", StrItemHeader.ToString)
            Else
                StrHTML = StrHTML.Replace("[ComponentStock]", "")
            End If
            ' Only the print area is filled; this report produces no PDF.
            PrintAreaDiv.InnerHtml = StrHTML

            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar').css('display', 'block');", True)
            CommonFunction.RunScript(Me, "window.parent.$('.ui-dialog-titlebar-close').css('display', 'block');", True)
            CommonFunction.RunScript(Me, "window.parent.$('#ui-id-1').text('Blood Bank Stock Report');", True)
            CommonFunction.RunScript(Me, "$('.TitleDisplay').css('display', 'none');", True)
            CommonFunction.RunScript(Me, "$('#divTools').css('margin-top', '-35px');", True)
        Catch x As Exception
            CommonFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & x.Message & _
                                            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, x, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same CashClose.html sheet as LoadCashClose, with the same currency grouping,
    ''' totals and amount in words, and the same PDF download. The rows come from CashClosePrintDup
    ''' for the "Serial" request value. The entry user name is read from the data's USC_NAME column,
    ''' not from the session.
    ''' </summary>
    Private Sub LoaduSERCashClose()
        Dim CmdDetails As New DataTable
        Dim StrHTML As String = ""
        Dim StrItemHeader As New System.Text.StringBuilder
        Dim objclose As New CashCloseBLL
        Dim CRTcur As String = ""
        Dim CommonFunction As New GenFunction
        Dim StrReader As StreamReader
        StrItemHeader.Append("")
        Try
            ' The title control is hidden on the server, and the title bar is also hidden on the
            ' client.
            spTitle.Visible = False
            RunScript("$('.TitleDisplay').css('display', 'none');", True)
            Dim FilePath As String = Server.MapPath("~") + "\html\"
            Dim FI As New FileInfo(FilePath + "CashClose.html")
            StrReader = FI.OpenText
            StrHTML = Server.HtmlDecode(StrReader.ReadToEnd)
            StrReader.Close()
            ' Unlike LoadCashClose, the rows come from CashClosePrintDup. The same call is used by
            ' the receipt view with a serial number.
            CmdDetails = objclose.CashClosePrintDup(Request("Serial"))
            StrItemHeader.AppendLine(" <table class='TableData' style='width:100%;'>")
            If CmdDetails.Rows.Count > 0 Then
                StrHTML = StrHTML.Replace("[StartDate]", CType(CmdDetails.Rows(0)("CMD_STARTDATE"), Date).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                StrHTML = StrHTML.Replace("[EntryDate]", CType(CmdDetails.Rows(0)("CMD_DATE"), Date).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                StrHTML = StrHTML.Replace("[UserName]", StrConv(CStr(Session("UserName")), VbStrConv.ProperCase))
                ' [EDUserName] shows the user stored with the record, while [UserName] still shows
                ' the session user who is printing.
                StrHTML = StrHTML.Replace("[EDUserName]", HtmlText(StrConv(CStr(CmdDetails.Rows(0)("USC_NAME")), VbStrConv.ProperCase)))
                StrHTML = StrHTML.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            Else
                StrItemHeader.AppendLine("<tr><td>No Data Found..</td></tr>")
            End If
            StrItemHeader.AppendLine("<tr><td colspan='2' style='width:100%;'>")
            StrItemHeader.AppendLine("<table class='TableData' style='width:100%;' align='center'>")
            StrItemHeader.AppendLine("<tr>")
            StrItemHeader.AppendLine("<th class='TableHead' align='left' >Denomination</th>")
            StrItemHeader.AppendLine("<th class='TableHead' align='left' >No Of Currencies</th>")
            StrItemHeader.AppendLine("<th class='TableHead' align='left' >No Of Coins</th>")
            StrItemHeader.AppendLine("<th class='TableHead' align='right' >Amount</th>")
            StrItemHeader.AppendLine("</tr>")
            For I = 0 To CmdDetails.Rows.Count - 1
                If CRTcur <> CmdDetails.Rows(I).Item("CR_NAME") Then
                    CRTcur = CmdDetails.Rows(I).Item("CR_NAME")
                    If I <> 0 Then
                        StrItemHeader.AppendLine("<tr>")
                        StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;text-align:right;'>")
                        StrItemHeader.AppendLine("Total " & Format(CmdDetails.Compute("SUM(CDN_TOTALAMOUNT)", "CR_CODE='" & CmdDetails.Rows(I - 1)("CR_CODE") & "'"), "0.00"))
                        StrItemHeader.AppendLine("</td>")
                        StrItemHeader.AppendLine("</tr>")
                    End If
                    StrItemHeader.AppendLine("<tr>")
                    StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;'>" & HtmlText(CmdDetails.Rows(I).Item("CR_NAME")) & "</td>")
                    StrItemHeader.AppendLine("</tr>")
                End If
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td class='TableData' >" & HtmlText(CmdDetails.Rows(I).Item("CDC_DESC")) & "</td>")
                StrItemHeader.AppendLine("<td class='TableData' >" & CmdDetails.Rows(I).Item("NCURRENCY") & "</td>")
                StrItemHeader.AppendLine("<td class='TableData' >" & CmdDetails.Rows(I).Item("NCOIN") & "</td>")
                StrItemHeader.AppendLine("<td class='TableData' align='right' >" & Format(Val(CmdDetails.Rows(I).Item("CDN_TOTALAMOUNT")), "0.00") & "</td>")
                StrItemHeader.AppendLine("</tr>")
            Next
            If CmdDetails.Rows.Count > 0 Then
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;text-align:right;'>")
                StrItemHeader.AppendLine("Total " & Format(CmdDetails.Compute("SUM(CDN_TOTALAMOUNT)", "CR_CODE='" & CmdDetails.Rows(CmdDetails.Rows.Count - 1)("CR_CODE") & "'"), "0.00"))
                StrItemHeader.AppendLine("</td>")
                StrItemHeader.AppendLine("</tr>")
                StrItemHeader.AppendLine("<tr>")
                StrItemHeader.AppendLine("<td class='TableData' colspan='4' style='font-size:14px;font-weight:bold;text-align:right;'>")
                Dim Amount As String = GetInWords(CLng(Format(CmdDetails.Compute("SUM(CDN_TOTALAMOUNT)", "CR_CODE='" & CmdDetails.Rows(CmdDetails.Rows.Count - 1)("CR_CODE") & "'"), "0.00")))
                StrItemHeader.AppendLine("In Words: " & Amount)
                StrItemHeader.AppendLine("</td>")
                StrItemHeader.AppendLine("</tr>")
            End If
            StrItemHeader.AppendLine("</table>")
            StrItemHeader.AppendLine("</td></tr>")
            StrItemHeader.AppendLine(" </table>")
            StrHTML = StrHTML.Replace("[Details]", StrItemHeader.ToString)
            StrHTML = StrHTML.Replace("[PoweredBy]", "Powered By Brarenor")
            StrItemHeader.Clear()

            PrintAreaDiv.InnerHtml = StrHTML
            Dim objPDFGen As New PDFGenerator()
            objPDFGen.SourceHtmlString = StrHTML
            ' The file name prefix differs from LoadCashClose, so both downloads can be told
            ' apart; "pt_no" is appended in the same way.
            Dim OutputFileName As String = ("UserCashClose" & Request("pt_no") & ".pdf")
            objPDFGen.GenerateAndDownloadPdf(OutputFileName, False, False)
            Dim ErrorMessage As String = objPDFGen.ErrorString
            If Trim(ErrorMessage).Length > 0 Then
                CommonFunction.AddToLogFile("LoadUserCashClose:" & ErrorMessage, Nothing, "", "")
                Throw New Exception(ErrorMessage)
            End If
        Catch x As Exception
            CommonFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & x.Message & _
                                            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, x, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Maps a one-letter sex code to a word. Matching is exact and case-sensitive, so "m" or " M"
    ''' fall to the Case Else and print "Other".
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Dim Gender As String
        Select Case GenderCode
            Case Is = "M"
                Gender = "Male"
            Case Is = "F"
                Gender = "Female"
            Case Is = "T"
                Gender = "Transgender"
            Case Is = "O"
                Gender = "Other"
            Case Else
                Gender = "Other"
        End Select
        Return Gender
    End Function

    ''' <summary>
    ''' Converts any value to encoded HTML text. Convert.ToString turns Nothing and DBNull into an
    ''' empty string, and HtmlEncode then escapes characters such as &lt;, &gt;, &amp; and quotes.
    ''' Every data value inserted into markup goes through this helper, except the numeric cells and
    ''' the stored report HTML.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        Return System.Web.HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Spells out a whole amount in words using Indian grouping (lakhs, crores), with the currency
    ''' label from hdncurrency in front and "Only" at the end. The number's digit count picks one
    ''' fixed branch, which slices the digit string into groups of two, two, one and two. Each group
    ''' is spoken with GetTwenty for the tens and GetTens for the units. For example, 1234 gives the
    ''' currency plus "  One Thousand Two Hundred Thirty Four  Only ".
    ''' </summary>
    Public Function GetInWords(ByVal num As Int64) As String
        ' With On Error Resume Next, any failing statement is skipped and the function returns
        ' whatever text was built so far.
        On Error Resume Next
        ' The TextBox only holds the digit string; its Text is read and reassigned like a plain
        ' string variable.
        Dim stringValue As New TextBox
        Dim SmallNum As Int64
        Dim strTemp As String = ""
        stringValue.Text = num.ToString

        ' More than 11 digits: everything except the last 9 digits is spelled by GetSubInWords.
        ' The text is cut to those last 9 digits, so the 9-digit branch below finishes the number.
        If Len(stringValue.Text) > 11 Then
            strTemp = GetSubInWords(CLng(Mid(stringValue.Text, 1, Len(stringValue.Text) - 9)))
            stringValue.Text = Mid(stringValue.Text, Len(stringValue.Text) - 9 + 1, 9)
        End If

        ' An 11-digit number is read as 2 + 2 + 2 + 2 + 1 + 2 digits. The groups are labelled
        ' Billion, Crores, Lakhs, Thousand, Hundred and the final units, in that order.
        If Len(stringValue.Text) = 11 Then
            strTemp = strTemp & hdncurrency.Value & "  "
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            ' A group of 20 or more is split into a tens word and a units word. For 45,
            ' GetTwenty(4) gives "Forty" and GetTens(5) gives "Five", so the output is "Forty
            ' Five". For 10 to 19, GetTens gives the single word, and 0 adds nothing, not even the
            ' label.
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Billion "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Billion "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Crores "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Crores "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 5, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakhs "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakhs "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 7, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            ' The hundreds group is a single digit, so only the 1-to-9 path through GetTens can
            ' apply here.
            SmallNum = CLng(Mid$(stringValue.Text, 9, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            ' The last two digits carry no label. For 30, GetTens(0) adds nothing, so "Thirty "
            ' remains.
            SmallNum = CLng(Mid$(stringValue.Text, 10, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Only "
        End If

        ' A 10-digit number is read as 1 + 2 + 2 + 2 + 1 + 2 digits. For example, 1234567890 gives
        ' "One Billion Twenty Three Crores Forty Five Lakhs Sixty Seven Thousand Eight Hundred
        ' Ninety".
        If Len(stringValue.Text) = 10 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            strTemp = strTemp & hdncurrency.Value & "  "
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Billion "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Billion "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Crores "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Crores "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 4, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakhs "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakhs "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 6, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 8, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 9, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & "  Only "
        End If

        ' A 9-digit number is read as 2 + 2 + 2 + 1 + 2 digits (crores, lakhs, thousand, hundred,
        ' units). This branch also finishes numbers longer than 11 digits after they are cut to 9.
        If Len(stringValue.Text) = 9 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            strTemp = strTemp & hdncurrency.Value & "  "
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Crores "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Crores "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakhs "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakhs "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 5, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 7, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 8, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & "  Only "
        End If

        ' An 8-digit number is read as 1 + 2 + 2 + 1 + 2 digits. This branch uses the singular
        ' "Lakh", where the 9-digit branch uses "Lakhs".
        If Len(stringValue.Text) = 8 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            strTemp = strTemp & hdncurrency.Value & "  "
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Crores "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Crores "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakh "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakh "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 4, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 6, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 7, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Only "
        End If

        ' A 7-digit number is read as 2 + 2 + 1 + 2 digits. For example, 1234567 gives "Twelve
        ' Lakh Thirty Four Thousand Five Hundred Sixty Seven".
        If Len(stringValue.Text) = 7 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            strTemp = strTemp & hdncurrency.Value & "  "
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakh "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakh "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 5, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 6, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Only "
        End If

        ' A 6-digit number is read as 1 + 2 + 1 + 2 digits. For example, 100500 gives "One Lakh
        ' Five Hundred", since the zero thousand group adds nothing.
        If Len(stringValue.Text) = 6 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            strTemp = strTemp & hdncurrency.Value & "  "
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakh "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakh "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 4, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 5, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & "  Only "
        End If

        ' A 5-digit number is read as 2 + 1 + 2 digits. For example, 45005 gives "Forty Five
        ' Thousand Five".
        If Len(stringValue.Text) = 5 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            strTemp = strTemp & hdncurrency.Value & "  "
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 4, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & "  Only "
        End If

        ' A 4-digit number is read as 1 + 1 + 2 digits. For example, 1234 gives "One Thousand",
        ' then "Two Hundred", then 34, spoken as "Thirty Four".
        If Len(stringValue.Text) = 4 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            strTemp = strTemp & hdncurrency.Value & "  "
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & "  Only "
        End If

        ' A 3-digit number is read as 1 + 2 digits. For example, 705 gives "Seven Hundred Five".
        If Len(stringValue.Text) = 3 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            strTemp = strTemp & hdncurrency.Value & "  "
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Only "
        End If

        ' One or two digits are spoken directly. Zero gives "0", so only the currency label and "
        ' Only " are written, with no number words.
        If Len(stringValue.Text) = 2 Or Len(stringValue.Text) = 1 Then
            strTemp = strTemp & hdncurrency.Value & "  "
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & "  Only "
        End If

        ' An empty digit string clears the result. Int64.ToString never yields an empty string, so
        ' this applies only if the text was emptied on the way.
        If Len(stringValue.Text) = 0 Then
            strTemp = ""
        End If
        ' Every branch closes with "Only", with one or two leading spaces depending on the branch.
        ' The result keeps the double spaces and the trailing space.
        GetInWords = strTemp

    End Function

    ''' <summary>
    ''' Returns the word for 0 to 19. Zero and any value outside that range return an empty string,
    ''' so callers can append the result without checking.
    ''' </summary>
    Public Function GetTens(ByVal num As Integer) As String
        On Error Resume Next
        Select Case num
            Case 0
                GetTens = ""
            Case 1
                GetTens = "One"
            Case 2
                GetTens = "Two"
            Case 3
                GetTens = "Three"
            Case 4
                GetTens = "Four"
            Case 5
                GetTens = "Five"
            Case 6
                GetTens = "Six"
            Case 7
                GetTens = "Seven"
            Case 8
                GetTens = "Eight"
            Case 9
                GetTens = "Nine"
            Case 10
                GetTens = "Ten"
            Case 11
                GetTens = "Eleven"
            Case 12
                GetTens = "Twelve"
            Case 13
                GetTens = "Thirteen"
            Case 14
                GetTens = "Fourteen"
            Case 15
                GetTens = "Fifteen"
            Case 16
                GetTens = "Sixteen"
            Case 17
                GetTens = "Seventeen"
            Case 18
                GetTens = "Eighteen"
            Case 19
                GetTens = "Nineteen"
            Case Else
                GetTens = ""
        End Select
    End Function
    ''' <summary>
    ''' Returns the tens word for a tens digit: 2 gives "Twenty" up to 9 for "Ninety". 0 and
    ''' out-of-range values give an empty string, and 1 gives "One". Callers pass SmallNum \ 10 only
    ''' when the group is 20 or more, so the digit is 2 to 9.
    ''' </summary>
    Public Function GetTwenty(ByVal num As Integer) As String
        On Error Resume Next
        Select Case num
            Case 0
                GetTwenty = ""
            Case 1
                GetTwenty = "One"
            Case 2
                GetTwenty = "Twenty"
            Case 3
                GetTwenty = "Thirty"
            Case 4
                GetTwenty = "Forty"
            Case 5
                GetTwenty = "Fifty"
            Case 6
                GetTwenty = "Sixty"
            Case 7
                GetTwenty = "Seventy"
            Case 8
                GetTwenty = "Eighty"
            Case 9
                GetTwenty = "Ninety"
            Case Else
                GetTwenty = ""
        End Select

    End Function
    ''' <summary>
    ''' Spells the leading digits of a number longer than 11 digits, using the same digit-count
    ''' branches and group labels as GetInWords. It adds no currency label. Each branch ends with "
    ''' Billions And " so the text can be followed by the rest of the amount. For example,
    ''' 123456789012 sends 123 here, giving "One Hundred Twenty Three Billions And ", and GetInWords
    ''' then spells 456789012 as "Forty Five Crores Sixty Seven Lakhs Eighty Nine Thousand Twelve".
    ''' </summary>
    Public Function GetSubInWords(ByVal num As Int64) As String
        On Error Resume Next
        Dim stringValue As New TextBox
        Dim SmallNum As Int64
        Dim strTemp As String = ""
        stringValue.Text = num.ToString

        ' The branches mirror GetInWords. Digits above the last 9 can reach 11 digits only for
        ' values far beyond Int64, so in practice the shorter branches carry the work.
        If Len(stringValue.Text) = 11 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Billion "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Billion "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Crores "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Crores "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 5, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakhs "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakhs "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 7, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 9, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 10, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            ' Every branch ends with the same suffix, so any leading part, from one digit upward,
            ' reads as a count of billions joined to the rest of the amount.
            strTemp = strTemp & " Billions And "
        End If

        If Len(stringValue.Text) = 10 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Billion "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Billion "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Crores "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Crores "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 4, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakhs "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakhs "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 6, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 8, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 9, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Billions And "
        End If

        If Len(stringValue.Text) = 9 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Crores "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Crores "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakhs "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakhs "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 5, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 7, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 8, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Billions And "
        End If

        If Len(stringValue.Text) = 8 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Crores "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Crores "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakh "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakh "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 4, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 6, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 7, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Billions And "
        End If

        If Len(stringValue.Text) = 7 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakh "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakh "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 5, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 6, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Billions And "
        End If

        If Len(stringValue.Text) = 6 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Lakh "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Lakh "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 4, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 5, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Billions And "
        End If

        If Len(stringValue.Text) = 5 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 4, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Billions And "
        End If

        If Len(stringValue.Text) = 4 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Thousand "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Thousand "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 3, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Billions And "
        End If

        If Len(stringValue.Text) = 3 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 1))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
                strTemp = strTemp & " Hundred "
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
                strTemp = strTemp & " Hundred "
            End If
            SmallNum = CLng(Mid$(stringValue.Text, 2, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Billions And "
        End If

        ' One or two leading digits are spoken directly. A leading part of 0 would produce only "
        ' Billions And ", but GetInWords never passes one because it calls this only for numbers
        ' with more than 11 digits.
        If Len(stringValue.Text) = 2 Or Len(stringValue.Text) = 1 Then
            SmallNum = CLng(Mid$(stringValue.Text, 1, 2))
            If SmallNum >= 20 Then
                strTemp = strTemp & GetTwenty(CInt(SmallNum \ 10))
                strTemp = strTemp & " " & GetTens(CInt(SmallNum Mod 10))
            ElseIf SmallNum > 0 Then
                strTemp = strTemp & GetTens(CInt(SmallNum))
            End If
            strTemp = strTemp & " Billions And "
        End If

        If Len(stringValue.Text) = 0 Then
            strTemp = ""
        End If
        ' The result is returned through the function name, as in GetInWords. Under On Error
        ' Resume Next, a failure partway returns the words built so far.
        GetSubInWords = strTemp

    End Function
End Class
