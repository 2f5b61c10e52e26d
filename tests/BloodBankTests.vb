''' <summary>
''' Checks the blood bank print pages end to end: each test makes its own hospital and rows through
''' SQL, signs in as that hospital over HTTP, fetches PrintUrl with a Page name, and asserts on the
''' page's text or raw HTML. The rows are keyed by fresh codes, so tests can share one database
''' without seeing each other's data. The visible text is checked for the blood request, stored
''' reports, stock report and statistics. The page's log output is checked for records that are
''' refused.
''' </summary>
Public Class BloodBankTests
    Private Shared Function NewPatient() As String
        Dim PtNo As String = NewCode("P")
        ' The date of birth is set 46 years before today, so TIMESTAMPDIFF(YEAR, ...) always gives
        ' 46. The address lines are stored in lower case so that the test can see the page
        ' capitalise and join them.
        Exec("INSERT INTO patient (PT_NO, PTC_TITLE, PTC_PTNAME, PTC_SEX, PTD_DOB, PTC_LOADD1, PTC_LOADD2, PTC_LOADD3, PTC_LOADD4) " &
             "VALUES (@p0, 'Mr.', 'john smith', 'M', DATE_SUB(CURDATE(), INTERVAL 46 YEAR), 'lake view', 'north', 'river town', 'kerala')", PtNo)
        Return PtNo
    End Function

    Private Shared Function NewRequest(ByVal HoCode As String, ByVal Emergency As String, ByVal GroupTestLab As String) As String
        Dim Code As String = NewCode("R")
        ' The flags BRC_Wholeblood, BRC_Freshfrozen and brc_required are 'Y' and BRC_REQOTHERS is
        ' 'Washed'; the test on the next Fact expects these as the Requirement list.
        Exec("INSERT INTO bloodrequest (BR_CODE, HO_CODE, PT_NO, BR_DATE, BR_EMERGENCY, Doctor, IPNO, BedNo, Indication, brc_hb, BloodGroup, " &
             "BR_GROUPTESTLAB, PreTransfuse, REMARKS, BR_REQUESTTYPE, RequstedComponents, brc_bloodborn, brc_bloodbornrem, BRC_Wholeblood, " &
             "BRC_Freshfrozen, brc_required, BRC_REQOTHERS, brc_stillbirth) VALUES (@p0, @p1, @p2, '2026-03-05 10:30', @p3, 'Dr. Rao', " &
             "'IP-9', 'B-12', 'Surgery', '9.5', 'AB+', @p4, 'Twice', 'Urgent', 'R', 'PRBC-nbsp-2', 'Y', 'HBsAg', 'Y', 'Y', 'Y', 'Washed', 'N')",
             Code, HoCode, NewPatient(), Emergency, GroupTestLab)
        Return Code
    End Function

    <Fact>
    Public Async Function BloodRequest_ShowsTheRequestAndItsPatient() As Task
        Dim HoCode As String = NewHospital()
        Dim Code As String = NewRequest(HoCode, "E", "I")
        Dim Client As HttpClient = Await SignIn(HoCode)
        Dim Text As String = PrintText(Await Client.GetStringAsync(PrintUrl & "Page=BLOODREQUEST&RequestCode=" & Code))
        Assert.Contains("Hospital " & HoCode, Text)
        Assert.Contains("Blood Request (Emergency)", Text)
        ' BR_DATE is stored as 2026-03-05 10:30 and is expected as day/month/year with a 12-hour
        ' clock.
        Assert.Contains("Requested On : 05/03/2026 10:30 AM", Text)
        Assert.Contains("Name : Mr. john smith Age / Sex : 46 / Male", Text)
        ' The page title-cases each address line. It puts a comma after the first and third lines
        ' and a space after the second.
        Assert.Contains("Address : Lake View,North River Town,Kerala", Text)
        Assert.Contains("Consultant : Dr. Rao IP # : IP-9, Room / Bed : B-12", Text)
        Assert.Contains("Blood Group : AB Rh : + (Inhome Test)", Text)
        Assert.Contains("Request Type : Save patient's serum (Reserve) Reserve", Text)
        Assert.Contains("Components Required : PRBC&nbsp;-&nbsp;2", Text)
        Assert.Contains("Blood Borne Infection : Yes, HBsAg", Text)
        ' Each 'Y' flag adds a name, and the Others text is put in brackets after it.
        Assert.Contains("Requirement : Whole blood,Fresh frozen plasma,Others[Washed]", Text)
        Assert.Contains("Still Birth : No", Text)
    End Function

    <Theory>
    <InlineData("R", "O", "Routine", "(Outside Test)")>
    <InlineData("P", "T", "Pre-OP", "(Test to be done)")>
    <InlineData("X", "X", "", "")>
    Public Async Function BloodRequest_NamesTheRequirementAndGroupTest(ByVal Emergency As String, ByVal GroupTestLab As String, ByVal Requirement As String, ByVal GroupTest As String) As Task
        Dim HoCode As String = NewHospital()
        Dim Client As HttpClient = Await SignIn(HoCode)
        Dim Text As String = PrintText(Await Client.GetStringAsync(PrintUrl & "Page=BLOODREQUEST&RequestCode=" & NewRequest(HoCode, Emergency, GroupTestLab)))
        Assert.Contains("Blood Request (" & Requirement & ")", Text)
        ' The optional space in the pattern lets the empty GroupTest case match as well.
        Assert.Matches("Rh : \+ " & Regex.Escape(GroupTest) & " ?Previous", Text)
    End Function

    <Theory>
    <InlineData("BBMONTHLYINPUTS")>
    <InlineData("PENDSURGREOPRT")>
    Public Async Function StoredReport_ShowsItsHtmlUnderItsMonth_AndHidesPrintWhenViewed(ByVal Page As String) As Task
        Dim HoCode As String = NewHospital()
        ' Exec's result is used as the ReportID. Month 3 of 2026 should make the title "March,
        ' 2026".
        Dim Id As Long = Exec("INSERT INTO monthlyinput (HO_CODE, CMN_MONTH, CMN_YEAR, CMC_HTMLDATA) VALUES (@p0, 3, 2026, '<p>Stored report body</p>')", HoCode)
        Dim Client As HttpClient = Await SignIn(HoCode)
        Dim Html As String = Await Client.GetStringAsync(PrintUrl & "Page=" & Page & "&ActionType=E&ReportID=" & Id)
        Assert.Equal("<p>Stored report body</p>", PrintArea(Html))
        Assert.Contains("<span id=""spTitle"">Monthly Input for the month March, 2026</span>", Html)
        ' ActionType=E leaves the print image alone. ActionType=V must register the script that
        ' hides it.
        Assert.DoesNotContain("$('#imgPrint').css('display','none')", Html)
        Html = Await Client.GetStringAsync(PrintUrl & "Page=" & Page & "&ActionType=V&ReportID=" & Id)
        Assert.Contains("$('#imgPrint').css('display','none')", Html)
    End Function

    <Fact>
    Public Async Function MonthlyInputs_OfAnotherHospitalOrUnknown_LeaveThePrintEmpty_AndLog() As Task
        ' The report belongs to a different hospital, and GetExistingMIs filters on HO_CODE. The
        ' signed-in hospital therefore gets no row, and the print area stays empty.
        Dim Id As Long = Exec("INSERT INTO monthlyinput (HO_CODE, CMN_MONTH, CMN_YEAR, CMC_HTMLDATA) VALUES (@p0, 3, 2026, '<p>Other</p>')", NewHospital())
        Dim Client As HttpClient = Await SignIn(NewHospital())
        Dim Html As String = Await Client.GetStringAsync(PrintUrl & "Page=BBMONTHLYINPUTS&ActionType=E&ReportID=" & Id)
        Assert.Equal("", PrintArea(Html))
        ' The pattern ends at the ReportID and a line break, so the logged path must stop at the
        ' query string's end.
        Assert.Matches("Print Page Load Error Exception Path : \S+ReportID=" & Id & "\r?\n", LogText())
    End Function

    ''' <summary>Bags of a new hospital: RBC A+ (status N), RBC O+ cross-matched (status A), FFP A+, and an issued RBC.</summary>
    Private Shared Function NewStock() As String
        Dim HoCode As String = NewHospital()
        ' The last three columns are BS_ISSUED, BS_CROSSMATCHED and BS_STATUS. Bag 4 is issued, so
        ' every stock query leaves it out.
        Exec("INSERT INTO bloodstock VALUES (CONCAT(@p0, '1'), @p0, 'RBC', 'A+', '2026-12-01', 'Donor', DATE_ADD(CURDATE(), INTERVAL 26 DAY), 'R1', 'N', 'N', 'N'), " &
             "(CONCAT(@p0, '2'), @p0, 'RBC', 'O+', '2026-12-02', 'Donor', DATE_ADD(CURDATE(), INTERVAL 28 DAY), 'R1', 'N', 'Y', 'A'), " &
             "(CONCAT(@p0, '3'), @p0, 'FFP', 'A+', '2026-12-03', 'Donor', DATE_ADD(CURDATE(), INTERVAL 168 DAY), 'R2', 'N', 'N', 'A'), " &
             "(CONCAT(@p0, '4'), @p0, 'RBC', 'B+', '2026-12-01', 'Donor', DATE_ADD(CURDATE(), INTERVAL 26 DAY), 'R1', 'Y', 'N', 'N')", HoCode)
        Return HoCode
    End Function

    <Fact>
    Public Async Function StockReport_CountsBagsPerComponent_AndListsThemWithDaysLeft() As Task
        Dim HoCode As String = NewStock()
        Dim Client As HttpClient = Await SignIn(HoCode)
        Dim Text As String = PrintText(Await Client.GetStringAsync(PrintUrl & "Page=BBSTOCKREPORT"))
        ' Counting only bags that are not issued gives FFP 1, RBC 2 and Total 3. Only bag 2 is
        ' cross-matched, so the waiting line is "RBC - 1".
        Assert.Contains("Component Stock(Bags) FFP 1 RBC 2 Total 3 * Waiting for issue after cross match : 1 Bag(s) [RBC - 1]", Text)
        Assert.Contains("Component : FFP", Text)
        ' Bags are ordered by EXPIRYDATE. Bag 1 expires in 26 days and bag 2 in 28, so bag 1 is
        ' listed first, and DATEDIFF shows 26 for it.
        Assert.Contains("1 " & HoCode & "1 A+ 01/12/2026 Donor " & Today.AddDays(26).ToString("dd/MM/yyyy") & " 26 R1 2 " & HoCode & "2 O+", Text)
        Assert.DoesNotContain(HoCode & "4", Text)
    End Function

    <Fact>
    Public Async Function StockReport_WithNoStock_SaysSo() As Task
        Dim Client As HttpClient = Await SignIn(NewHospital())
        Dim Text As String = PrintText(Await Client.GetStringAsync(PrintUrl & "Page=BBSTOCKREPORT"))
        Assert.Contains("Component Stock(Bags) No stock exists", Text)
        Assert.DoesNotContain("Component :", Text)
    End Function

    <Fact>
    Public Async Function Statistics_CountsBagsPerComponentAndGroup_AndRbcReservation() As Task
        Dim Client As HttpClient = Await SignIn(NewStock())
        Dim Html As String = Await Client.GetStringAsync(PrintUrl & "Page=LOADBLOODSTATISTICS")
        Dim Text As String = PrintText(Html)
        Assert.Contains("A+ A- B+ B- AB+ AB- O+ O- Total FFP 1 0 0 0 0 0 0 0 1 RBC 1 0 0 0 0 0 1 0 2", Text)
        ' Bag 1 (A+, status N) is expected under Reserved, and bag 2 (O+, status A) under
        ' Unresurved.
        Assert.Contains("Reserved 1 0 0 0 0 0 0 0 1 Unresurved 0 0 0 0 0 0 1 0 1", Text)
        Assert.Contains("function calculateTotal(tableSelector)", Html)
        ' The totals are also computed in the browser, so the page must include the script
        ' function and its calls for both RBC tables.
        Assert.Contains("calculateTotal('#tblRbc'); calculateTotal('#tblRbcRes');", Html)
    End Function
End Class
