Namespace Cylaza.Sysatro.CAS.Core

    Public Class DialysisBLL

        ''' <summary>Per machine of the comma list whose schedule covers FromDate: its hours, break and slot minutes as on that date, in machine-code order.</summary>
        Public Function GetScheduleForMachine(ByVal Machines As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
            ' Each time column adds the schedule's time of day to FromDate (@p1), so a from_time
            ' of 08:00 on the 10th gives the 10th at 08:00. A schedule starting after FromDate but
            ' by ToDate also matches, yet is still dated FromDate. The list is split on commas
            ' with no trimming.
            Return DBHelper.FillTable("SELECT m.eq_code AS MachineCode, m.eq_name AS MachineName, @p1::date + s.from_time AS FromTime, @p1::date + s.to_time AS ToTime, " &
                "@p1::date + s.break_start AS BreakStartTime, @p1::date + s.break_end AS BreakEndTime, s.slot_minutes AS SlotDuation " &
                "FROM machine_schedules s JOIN machines m ON m.eq_code = s.eq_code " &
                "WHERE s.eq_code = ANY(@p0) AND s.from_date <= @p2::date AND s.to_date >= @p1::date ORDER BY m.eq_code", Machines.Split(","c), FromDate, ToDate)
        End Function

        ''' <summary>The bookings on the machines between the dates, cancelled ones too; ApBk_AppNFrom and ApBk_AppNTo are HHmm numbers.</summary>
        Public Function GetAppointmentForMachine(ByVal Machines As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
            ' Rows are sorted by time of day only, so bookings of several dates or machines
            ' interleave. DBD_BOOKFRMTIME and DBD_BOOKTOTIME add the booking date to the time.
            Return DBHelper.FillTable("SELECT b.*, to_char(b.from_time, 'HH24MI')::int AS ApBk_AppNFrom, to_char(b.to_time, 'HH24MI')::int AS ApBk_AppNTo, " &
                "b.book_date + b.from_time AS DBD_BOOKFRMTIME, b.book_date + b.to_time AS DBD_BOOKTOTIME " &
                "FROM bookings b WHERE b.eq_code = ANY(@p0) AND b.book_date BETWEEN @p1::date AND @p2::date ORDER BY b.from_time", Machines.Split(","c), FromDate, ToDate)
        End Function

        ''' <summary>
        ''' Has the same shape as the booking query, but over slot_blocks. Unlike
        ''' GetAppSlotBlockingForDoctor, neither block_cancel nor hospital is filtered, so cancelled
        ''' blocks come back too.
        ''' </summary>
        Public Function GetAppSlotBlockingForMachine(ByVal Machines As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
            Return DBHelper.FillTable("SELECT k.*, to_char(k.from_time, 'HH24MI')::int AS ApBk_AppNFrom, to_char(k.to_time, 'HH24MI')::int AS ApBk_AppNTo, " &
                "k.block_date + k.from_time AS EQ_BLOCKFROMTIME, k.block_date + k.to_time AS EQ_BLOCKTOTIME " &
                "FROM slot_blocks k WHERE k.eq_code = ANY(@p0) AND k.block_date BETWEEN @p1::date AND @p2::date ORDER BY k.from_time", Machines.Split(","c), FromDate, ToDate)
        End Function

        Public Function GetDialysisVisits(ByVal VisitNo As String, ByVal PatientNo As String) As DataTable
            ' VisitNo is sent as text and cast to int by the database, so non-numeric text makes
            ' the query throw.
            Return DBHelper.FillTable("SELECT * FROM dialysis_visits WHERE dv_slno = @p0::int", VisitNo)
        End Function

    End Class

End Namespace
