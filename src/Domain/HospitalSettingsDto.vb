Namespace Cylaza.Mediware.CAS.Domain
    Public Class HospitalSettingsDto
        Public Enum AppointmentModes
            DialysisMachineType = 1
        End Enum

        ''' <summary>
        ''' Read from appointment_mode, where 1 stands for DialysisMachineType.
        ''' </summary>
        Public Property AppointmentMode As AppointmentModes
    End Class
End Namespace
