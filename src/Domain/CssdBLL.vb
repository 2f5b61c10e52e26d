Namespace Cylaza.Mediware.CAS.Domain
    Public Class CssdBLL
        ''' <summary>
        ''' The stored E.O. record of that hospital, its HTML in HTMLDATA.
        ''' </summary>
        Public Function GetEoREcordPrint(ByVal ReportId As String, ByVal HoCode As String) As DataTable
            Return GetTable("SELECT HTMLDATA FROM eorecord WHERE EO_ID = @p0 AND HO_CODE = @p1", ReportId, HoCode)
        End Function
    End Class
End Namespace
