Namespace Cylaza.Mediware.CAS.Domain
    Public Class Criteria
    End Class

    Public Class PatientBLL
        ''' <summary>
        ''' The patient with that number, with the columns the patient details print reads. The other
        ''' arguments narrow nothing.
        ''' </summary>
        Public Function GetPatientById(ByVal PtNo As String, ByVal HoCode As String, ByVal IpNo As String, ByVal OpNo As String, ByVal UserCode As String) As DataTable
            Return GetTable("SELECT PT_NO, PTC_TITLE, PTC_PTNAME, PTC_LOADD1, PTC_LOADD2, PTC_LOADD3, PTC_LOADD4, PTC_SEX, " & _
                            "TIMESTAMPDIFF(YEAR, PTD_DOB, CURDATE()) AS PtAge, PTD_DOB, PTC_LOPHONE, PTC_EMAIL, PTC_MOBILE, Occupation, " & _
                            "MarritalStatus, Religion, PTC_Nationality, NextOfKin, KinRelation, PTD_DATE FROM patient WHERE PT_NO = @p0", PtNo)
        End Function
    End Class
End Namespace
