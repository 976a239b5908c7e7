Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class SettingsBLL

        Public Function GetDoctorSettings(ByVal DoCode As String) As DoctorSettingsDto
            DBHelper.GetDataTable("SELECT * FROM EMR_DOCTORSETTINGS WHERE DSC_DOCODE = @p0", DoCode)
            Return New DoctorSettingsDto
        End Function

    End Class

End Namespace
