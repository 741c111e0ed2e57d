Namespace Cylaza.Mediware.CAS.Domain

    Public Class PatientBLL

        ''' <summary>
        ''' The patient's row; the age parts are 0 where unknown.
        ''' </summary>
        Public Function GetPatientById(ByVal PatientNo As String, ByVal Extra1 As String, ByVal Extra2 As String, ByVal Extra3 As String, ByVal Extra4 As String) As DataTable
            Return GetTable("SELECT PT_NO, PTC_PTNAME, PTC_SEX, NVL(PTN_YEARAGE, 0) PTN_YEARAGE, NVL(PTN_MONTHAGE, 0) PTN_MONTHAGE, NVL(PTN_DAYAGE, 0) PTN_DAYAGE, PTC_MOBILE, PTC_PHOTO PatientPhoto FROM PATIENT WHERE PT_NO = @PtNo", "@PtNo", PatientNo)
        End Function

        ''' <summary>
        ''' The patient number as it is stored: trimmed, in upper case.
        ''' </summary>
        Public Function PatientNumberConvert(ByVal PatientNo As String) As String
            Return PatientNo.Trim().ToUpper()
        End Function

    End Class

End Namespace
