Namespace Cylaza.Mediware.CAS.Core
    ' The page creates these and uses none of their members.
    Public Class DoctorBLL
    End Class

    Public Class AppointmentBLL
    End Class

    Public Class ScheduleBLL
    End Class

    Public Class SpecialityBLL
    End Class

    Public Class AppBlockBLL
    End Class
End Namespace
