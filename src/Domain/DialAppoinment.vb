Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>A dialysis machine booking: one row of dial_booking, plus what the page hands on for saving it.</summary>
    Public Class DialAppoinment
        ''' <summary>
        ''' SaveDialBooking uses this serial to leave the booking out of its own clash check, and to
        ''' find the row to update when EditMode is E.
        ''' </summary>
        Public Property DBN_SLNO As Long
        ''' <summary>
        ''' Every property named in BookingColumns must keep that exact spelling, because saving
        ''' looks properties up by name.
        ''' </summary>
        Public Property PT_NO As String = ""
        Public Property DV_SLNO As String = ""
        Public Property SA_CODE As String = ""
        Public Property EQ_CODE As String = ""
        Public Property EQ_TYPE_CODE As String = ""
        Public Property RH_CODE As String = ""
        Public Property DBC_REFDOCODE As String = ""
        Public Property DBC_PTNAME As String = ""
        Public Property DBC_PTADD1 As String = ""
        Public Property DBC_PTADD2 As String = ""
        Public Property DBD_PTDOB As DateTime
        Public Property DBN_PTDAYAGE As Integer
        Public Property DBN_PTMONTHAGE As Integer
        Public Property DBN_PTYEARAGE As Integer
        Public Property DBC_PTSEX As String = ""
        Public Property DBC_PTMOBILE As String = ""
        Public Property DBC_PTEMAIL As String = ""
        Public Property DBC_REMARKS As String = ""
        Public Property DBC_CONFIRM As String = ""
        Public Property DBC_CONFIRMREMARKS As String = ""
        Public Property DBC_EMERGENCYMARK As String = ""
        Public Property DBC_MARK As String = ""
        ''' <summary>
        ''' Defaults to N, the value every booking query treats as not cancelled.
        ''' </summary>
        Public Property DBC_BOOKCANCEL As String = "N"
        Public Property DBD_BOOKDATE As DateTime
        ''' <summary>
        ''' Holds a full date and time. The clash check compares these values, so they must carry
        ''' the booking date as well as the time.
        ''' </summary>
        Public Property DBD_BOOKFRMTIME As DateTime
        Public Property DBD_BOOKTOTIME As DateTime
        Public Property UserCode As String = ""
        Public Property MultiHospitalCode As String = ""
        ''' <summary>
        ''' Not among the columns that SaveDialBooking writes.
        ''' </summary>
        Public Property OldToTime As DateTime
        ''' <summary>
        ''' E makes SaveDialBooking update row DBN_SLNO; any other value inserts a new row.
        ''' </summary>
        Public Property EditMode As String = ""
    End Class
End Namespace
