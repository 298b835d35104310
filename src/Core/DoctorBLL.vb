Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class DoctorBLL

        Public Function Retrieve(ByVal objCriteria As Criteria) As List(Of DoctorDto)
            Dim lDoctors As New List(Of DoctorDto)
            ' Criteria.ToString becomes the whole WHERE condition, so at least one condition must
            ' have been added. Each row maps to one DoctorDto in docode order.
            For Each dr As DataRow In DBHelper.FillTable("SELECT docode, docname, speciality FROM doctors WHERE " & objCriteria.ToString & " ORDER BY docode").Rows
                lDoctors.Add(New DoctorDto With {.DoCode = dr("docode").ToString, .DocName = dr("docname").ToString, .Speciality = dr("speciality").ToString})
            Next
            Return lDoctors
        End Function

    End Class

End Namespace
