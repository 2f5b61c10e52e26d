Namespace Cylaza.Mediware.CAS.Domain
    Public Class BloodBankBLL
        ''' <summary>
        ''' The blood request of that hospital with its patient.
        ''' </summary>
        Public Function GetBloodRequests(ByVal RequestCode As String, ByVal HoCode As String) As DataTable
            Return GetTable("SELECT r.BR_EMERGENCY, r.BR_DATE AS RequestedAT, CONCAT_WS(' ', p.PTC_TITLE, p.PTC_PTNAME) AS PatientName, " & _
                            "TIMESTAMPDIFF(YEAR, p.PTD_DOB, CURDATE()) AS Age, " & _
                            "CASE p.PTC_SEX WHEN 'M' THEN 'Male' WHEN 'F' THEN 'Female' WHEN 'T' THEN 'Transgender' ELSE 'Other' END AS Gender, " & _
                            "p.PTC_LOADD1, p.PTC_LOADD2, p.PTC_LOADD3, p.PTC_LOADD4, r.Doctor, r.IPNO, r.BedNo, r.Indication, r.brc_hb, " & _
                            "p.PT_NO AS PatientID, r.BloodGroup, r.BR_GROUPTESTLAB, r.PreTransfuse, r.PreTransfuseReaction, r.HOpregnancy, " & _
                            "r.REMARKS, r.BR_REQUESTTYPE, r.RequstedComponents, r.brc_diagnosis, r.brc_bloodborn, r.brc_bloodbornrem, " & _
                            "r.BRC_Wholeblood, r.BRC_Packedred, r.BRC_Freshfrozen, r.BRC_Platelet, r.BRC_Cryoprecipitate, r.brc_required, " & _
                            "r.BRC_REQOTHERS, r.brc_hdnb, r.brc_stillbirth FROM bloodrequest r JOIN patient p ON p.PT_NO = r.PT_NO " & _
                            "WHERE r.BR_CODE = @p0 AND r.HO_CODE = @p1", RequestCode, HoCode)
        End Function

        ''' <summary>
        ''' Stored monthly-input reports; Nothing for the month or the year means any.
        ''' </summary>
        Public Function GetExistingMIs(ByVal Month As Object, ByVal Year As Object, ByVal ReportId As Double, ByVal HoCode As String) As DataTable
            Return GetTable("SELECT CMC_HTMLDATA, CMN_MONTH, CMN_YEAR FROM monthlyinput WHERE CMN_ID = @p0 AND HO_CODE = @p1 " & _
                            "AND (@p2 IS NULL OR CMN_MONTH = @p2) AND (@p3 IS NULL OR CMN_YEAR = @p3)", ReportId, HoCode, Month, Year)
        End Function

        ''' <summary>
        ''' The number of bags of each component in stock now, that is not issued.
        ''' </summary>
        Public Function GetAsOnStockSummary(ByVal HoCode As String) As DataTable
            Return GetTable("SELECT COMPONENT, COUNT(*) AS STOCK FROM bloodstock WHERE HO_CODE = @p0 AND BS_ISSUED = 'N' " & _
                            "GROUP BY COMPONENT ORDER BY COMPONENT", HoCode)
        End Function

        ''' <summary>
        ''' One row per bag of that component in stock, with the days left to its expiry from today.
        ''' </summary>
        Public Function GetAsOnComponentSummary(ByVal HoCode As String, ByVal Component As String) As DataTable
            Return GetAsOnComponentSummaryForStatisticsReport(HoCode, Component, Nothing)
        End Function

        ''' <summary>
        ''' The bags of GetAsOnComponentSummary whose reservation status is that code; Nothing means any.
        ''' </summary>
        Public Function GetAsOnComponentSummaryForStatisticsReport(ByVal HoCode As String, ByVal Component As String, ByVal Status As String) As DataTable
            Return GetTable("SELECT BCSD_FINALBAGNO, Bloodgroup, BLEEDEDON, STOCKTYPE, EXPIRYDATE, DATEDIFF(EXPIRYDATE, CURDATE()) AS DAYSLEFTFOREXPIRY, " & _
                            "RACK FROM bloodstock WHERE HO_CODE = @p0 AND COMPONENT = @p1 AND BS_ISSUED = 'N' AND (@p2 IS NULL OR BS_STATUS = @p2) " & _
                            "ORDER BY EXPIRYDATE, BCSD_FINALBAGNO", HoCode, Component, Status)
        End Function

        ''' <summary>
        ''' The blood groups; an empty code or alias means any.
        ''' </summary>
        Public Function GetBloodGroups(ByVal Code As String, ByVal BloodGroupAlias As String) As DataTable
            Return GetTable("SELECT BGC_CODE, BGC_ALIAS FROM bloodgroup WHERE (@p0 = '' OR BGC_CODE = @p0) AND (@p1 = '' OR BGC_ALIAS = @p1) " & _
                            "ORDER BY BGC_CODE", Code, BloodGroupAlias)
        End Function

        ''' <summary>
        ''' Bags cross-matched and waiting for issue, of that component, or of all where it is empty.
        ''' </summary>
        Public Function GetStockCount(ByVal HoCode As String, ByVal Component As String) As Integer
            Return CInt(GetTable("SELECT COUNT(*) FROM bloodstock WHERE HO_CODE = @p0 AND BS_ISSUED = 'N' AND BS_CROSSMATCHED = 'Y' " & _
                                 "AND (@p1 = '' OR COMPONENT = @p1)", HoCode, Component).Rows(0)(0))
        End Function

        ''' <summary>
        ''' One row per component with bags waiting for issue, STOCK saying the component and its count.
        ''' </summary>
        Public Function GetStockDescCount(ByVal HoCode As String, ByVal Component As String) As DataTable
            Return GetTable("SELECT CONCAT(COMPONENT, ' - ', COUNT(*)) AS STOCK FROM bloodstock WHERE HO_CODE = @p0 AND BS_ISSUED = 'N' " & _
                            "AND BS_CROSSMATCHED = 'Y' AND (@p1 = '' OR COMPONENT = @p1) GROUP BY COMPONENT ORDER BY COMPONENT", HoCode, Component)
        End Function
    End Class
End Namespace
