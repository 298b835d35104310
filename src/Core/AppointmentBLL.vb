' Loads one hospital's bookings for the listed machines over an inclusive date range, handing the
' values to DBHelper.FillTable as positional parameters.
Namespace Cylaza.Sysatro.CAS.Core

    Public Class AppointmentBLL

        Public Function GetAppointmentAsDt(ByVal Machines As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal Hospital As String) As DataTable
            ' Parameters are numbered by argument order, so the array from Machines is @p0 and
            ' Hospital is @p3. "M1,M2" splits into {"M1","M2"}, and spaces are kept, so "M1, M2"
            ' gives " M2".
            Return DBHelper.FillTable("SELECT b.* FROM bookings b JOIN machines m ON m.eq_code = b.eq_code " &
                "WHERE b.eq_code = ANY(@p0) AND m.ho_code = @p3 AND b.book_date BETWEEN @p1::date AND @p2::date", Machines.Split(","c), FromDate, ToDate, Hospital)
        End Function

    End Class

End Namespace
