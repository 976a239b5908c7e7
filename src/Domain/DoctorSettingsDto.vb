Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Carries no members; GetDoctorSettings returns a new, empty instance.
    ''' </summary>
    Public Class DoctorSettingsDto
    End Class

End Namespace
