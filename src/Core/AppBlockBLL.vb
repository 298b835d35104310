Namespace Cylaza.Sysatro.CAS.Core

    Public Class AppBlockBLL

        ''' <summary>
        ''' Returns only blocks not cancelled (block_cancel 'N') on the comma-listed machines of the
        ''' hospital, with both dates included. AB_AppNFrom and AB_AppNTo are HHmm integers, so
        ''' 10:30 becomes 1030.
        ''' </summary>
        Public Function GetAppSlotBlockingForDoctor(ByVal Hospital As String, ByVal Machines As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
            Return DBHelper.FillTable("SELECT k.eq_code AS AB_DoctorCode, k.eq_block_no AS APBLK_NO, k.remarks AS AB_BlockRemarks, " &
                "to_char(k.from_time, 'HH24MI')::int AS AB_AppNFrom, to_char(k.to_time, 'HH24MI')::int AS AB_AppNTo, k.block_date + k.from_time AS AB_AppFrom, k.block_date + k.to_time AS AB_AppTo " &
                "FROM slot_blocks k JOIN machines m ON m.eq_code = k.eq_code " &
                "WHERE k.eq_code = ANY(@p1) AND m.ho_code = @p0 AND k.block_cancel = 'N' AND k.block_date BETWEEN @p2::date AND @p3::date", Hospital, Machines.Split(","c), FromDate, ToDate)
        End Function

    End Class

End Namespace
