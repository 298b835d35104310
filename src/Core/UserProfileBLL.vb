Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Has no members, so it offers only its default constructor.
    ''' </summary>
    Public Class UserProfileBLL
    End Class

End Namespace
