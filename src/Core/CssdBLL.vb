Namespace Cylaza.Sysatro.CAS.Core

    Public Class CssdBLL

        ''' <summary>The machines of type MachineType ("D": dialysis), one or (MachineCode "") all, in code order.</summary>
        Public Function GetMachines(ByVal MachineType As String, ByVal MachineCode As String) As DataTable
            ' An empty MachineCode makes the second test true for every row, so only the type
            ' filters.
            Return DBHelper.FillTable("SELECT eq_code, eq_name, eq_type, ho_code FROM machines WHERE eq_type = @p0 AND (@p1 = '' OR eq_code = @p1) ORDER BY eq_code", MachineType, MachineCode)
        End Function

        Public Function GetScheduleForMachine(ByVal Machines As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal Hospital As String) As DataTable
            Return DBHelper.FillTable("SELECT m.eq_code AS DocCode, m.eq_name AS DocName, m.eq_type AS Speciality, s.sch_code AS ScheduleCode, s.title AS ScheduleTitle, " &
                "@p1::date + s.from_time AS FromTime, @p1::date + s.to_time AS ToTime, s.slot_minutes AS SlotDuation, to_char(@p1::date, 'DD/MM/YYYY') AS datestring " &
                "FROM machine_schedules s JOIN machines m ON m.eq_code = s.eq_code " &
                "WHERE s.eq_code = ANY(@p0) AND m.ho_code = @p3 AND s.from_date <= @p2::date AND s.to_date >= @p1::date ORDER BY m.eq_code", Machines.Split(","c), FromDate, ToDate, Hospital)
        End Function

    End Class

End Namespace
