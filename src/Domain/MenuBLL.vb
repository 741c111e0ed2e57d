Namespace Cylaza.Mediware.CAS.Domain

    Public Class MenuBLL

        ''' <summary>
        ''' CMENU_UNIQUEID of the menu items that the user holds in that hospital and module.
        ''' </summary>
        Public Function GetUserMenuData(ByVal HoCode As String, ByVal UserCode As String, ByVal UserName As String, ByVal ModuleName As String, ByVal MenuType As String, ByVal Filter As String) As DataTable
            Return GetTable("SELECT CMENU_UNIQUEID FROM USERMENURIGHTS WHERE HO_CODE = @HoCode AND US_CODE = @UsCode AND CMENU_MODULE = @Module " & Filter, "@HoCode", HoCode, "@UsCode", UserCode, "@Module", ModuleName)
        End Function

    End Class

End Namespace
