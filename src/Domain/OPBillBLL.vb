Namespace Cylaza.Mediware.CAS.Domain
    Public Class OPBillBLL
        ''' <summary>
        ''' The name of the base currency, which amounts in words begin with; empty when none is set.
        ''' </summary>
        Public Function GetCurrency() As String
            Dim dt As DataTable = GetTable("SELECT CR_NAME FROM currency WHERE CR_BASE = 'Y' ORDER BY CR_CODE LIMIT 1")
            If dt.Rows.Count = 0 Then Return ""
            Return dt.Rows(0)("CR_NAME").ToString
        End Function
    End Class
End Namespace
