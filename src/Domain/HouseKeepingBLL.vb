Namespace Cylaza.Mediware.CAS.Domain

    Public Class HouseKeepingBLL

        ''' <summary>
        ''' Employees where Filter (a text that starts with AND) holds; for module "PF" only those
        ''' who hold a feedback group right.
        ''' </summary>
        Public Function GetEmployee(ByVal ModuleName As String, ByVal EmpCode As String, ByVal Filter As String) As DataTable
            Dim sSql As String = "SELECT EM_CODE EMPCODE, EMC_NAME EMPNAME FROM EMPMASTER WHERE 1 = 1"
            If ModuleName = "PF" Then sSql &= " AND EMPMASTER.EM_CODE IN (SELECT EM_CODE FROM PFGROUPRIGHTS)"
            If EmpCode <> "" Then sSql &= " AND EMPMASTER.EM_CODE = @EmCode"
            Return GetTable(sSql & " " & Filter & " ORDER BY EMC_NAME", "@EmCode", EmpCode)
        End Function

    End Class

End Namespace
