Namespace Cylaza.Sysatro.CAS.Core

    Public Class MenuBLL

        ''' <summary>The menu rights (CMENU_UNIQUEID) granted to the user of the hospital in the module.</summary>
        Public Function GetUserMenuData(ByVal Hospital As String, ByVal UserCode As String, ByVal UserName As String, ByVal ModuleCode As String, ByVal MenuType As String, ByVal ParentMenu As String) As DataTable
            Return DBHelper.FillTable("SELECT cmenu_uniqueid FROM user_menu_rights WHERE ho_code = @p0 AND user_code = @p1 AND module = @p2", Hospital, UserCode, ModuleCode)
        End Function

    End Class

End Namespace
