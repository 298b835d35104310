Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Carries one Boolean right, Delete, which defaults to False.
    ''' </summary>
    Public Class UserRightsDto
        Public Property Delete As Boolean
    End Class

End Namespace
