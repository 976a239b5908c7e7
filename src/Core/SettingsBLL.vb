Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class SettingsBLL

        ''' <summary>
        ''' The screen reads no doctor setting, so the settings carry none.
        ''' </summary>
        Public Function GetDoctorSettings(ByVal DoCode As String) As DoctorSettingsDto
            Return New DoctorSettingsDto
        End Function

    End Class

End Namespace
