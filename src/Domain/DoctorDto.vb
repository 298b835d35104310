Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' DoctorBLL.Retrieve fills each property from one doctors row.
    ''' </summary>
    Public Class DoctorDto
        Public Property DoCode As String
        Public Property DocName As String
        Public Property Speciality As String
    End Class

End Namespace
