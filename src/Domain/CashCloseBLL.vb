Namespace Cylaza.Mediware.CAS.Domain
    Public Class CashCloseBLL
        ''' <summary>
        ''' One row per denomination counted in the cash close, ordered by currency.
        ''' </summary>
        Public Function CashClosePrint(ByVal Serial As String) As DataTable
            Return CashClosePrintDup(Serial)
        End Function

        ''' <summary>
        ''' The rows of CashClosePrint with the receipt number and the name of the user who closed the cash.
        ''' </summary>
        Public Function CashClosePrintDup(ByVal Serial As String) As DataTable
            Return GetTable("SELECT m.CMD_STARTDATE, m.CMD_DATE, d.CR_CODE, c.CR_NAME, d.CDC_DESC, d.NCURRENCY, d.NCOIN, d.CDN_TOTALAMOUNT, " & _
                            "m.CMC_RECEIPTNO, u.USC_NAME FROM cashclose m JOIN cashclose_denomination d ON d.CMD_SERIAL = m.CMD_SERIAL " & _
                            "JOIN currency c ON c.CR_CODE = d.CR_CODE LEFT JOIN users u ON u.USC_CODE = m.USC_CODE " & _
                            "WHERE m.CMD_SERIAL = @p0 ORDER BY d.CR_CODE, d.CDN_ID", Serial)
        End Function

        ''' <summary>
        ''' The verified cash close of that hospital, user and serial, closed between the two dates (both whole days).
        ''' </summary>
        Public Function GetReceiptInfo(ByVal FromDate As Date, ByVal ToDate As Date, ByVal HoCode As String, ByVal UserCode As String, ByVal Serial As String) As DataTable
            Return GetTable("SELECT m.CMD_DATE AS CashCloseDate, u.USC_NAME AS CashCloseUser, v.USC_NAME AS VerifiedUser, " & _
                            "m.CMC_VERIFIEDDATE AS VerifiedDate, m.CMC_CASHAMOUNT AS CashAmount, m.CMC_DIFFERENCE AS Difference, " & _
                            "m.CMC_CARDAMOUNT AS CardAmount, m.CMC_CHEQUEAMOUNT AS ChequeAmount, m.CMC_BANKAMOUNT AS BankAmount, " & _
                            "m.CMC_CREDITAMOUNT AS CreditAmount, m.CMC_REMARKS AS Remarks FROM cashclose m " & _
                            "JOIN users u ON u.USC_CODE = m.USC_CODE JOIN users v ON v.USC_CODE = m.CMC_VERIFIEDBY " & _
                            "WHERE m.HO_CODE = @p0 AND m.USC_CODE = @p1 AND m.CMD_SERIAL = @p2 AND m.CMC_VERIFIEDDATE IS NOT NULL " & _
                            "AND m.CMD_DATE >= @p3 AND m.CMD_DATE < @p4", HoCode, UserCode, Serial, FromDate.Date, ToDate.Date.AddDays(1))
        End Function
    End Class
End Namespace
