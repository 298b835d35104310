Partial Public Class DL_DialysisAppoinmentHome

    '''<summary>
    '''txtSelectedDate control.
    '''</summary>
    Protected WithEvents txtSelectedDate As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''grdMachines control.
    '''</summary>
    Protected WithEvents grdMachines As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''UpdatePanel1 control.
    '''</summary>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
End Class
