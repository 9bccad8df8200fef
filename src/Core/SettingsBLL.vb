Namespace Cylaza.Mediware.CAS.Core
    Public Class SettingsBLL
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim dt As DataTable = GetTable("SELECT appointment_mode FROM hospital_settings")
            ' Reads only the first row, and throws when the table is empty. The stored value is
            ' converted to AppointmentModes.
            Return New HospitalSettingsDto With {.AppointmentMode = dt.Rows(0).Item("appointment_mode")}
        End Function
    End Class
End Namespace
