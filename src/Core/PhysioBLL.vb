Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Provides the machine lookup, the reference hospital and doctor lists, and a patient's
    ''' machine booking history. Each method is a single query.
    ''' </summary>
    Public Class PhysioBLL
        ''' <summary>The machine of that code in the category (D: dialysis), with its type.</summary>
        Public Function GetMachines(ByVal sCategory As String, ByVal sEqCode As String) As DataTable
            ' Both filters must hold, so nothing comes back when the code belongs to another
            ' category.
            Return GetTable("SELECT E.eq_code, E.eq_name, T.eq_type, E.eq_type_code FROM equipment E JOIN equipment_type T ON T.eq_type_code = E.eq_type_code " &
                            "WHERE E.eq_category = @p0 AND E.eq_code = @p1", sCategory, sEqCode)
        End Function

        Public Function GetReferenceHospitals() As DataTable
            Return GetTable("SELECT rh_code, rhc_desc FROM ref_hospital ORDER BY rhc_desc")
        End Function

        Public Function GetReferenceDoctors() As DataTable
            Return GetTable("SELECT do_code, doc_name FROM doctor ORDER BY doc_name")
        End Function

        ''' <summary>The patient's machine bookings, newest first: those from dtDate on are Reserved, only those when bReservedOnly.</summary>
        Public Function GetMachineAppointmentHistory(ByVal sPtNo As String, ByVal dtDate As DateTime, ByVal nMaxRows As Integer, ByVal bReservedOnly As Boolean) As DataTable
            ' Cancellation is tested first, so a cancelled future booking reads Cancelled, not
            ' Reserved. Other bookings dated dtDate or later read Reserved, and earlier ones
            ' Completed. When bReservedOnly is False, NOT @p3 is true and every booking passes the
            ' filter. LIMIT @p2 keeps the newest nMaxRows.
            Return GetTable("SELECT B.dbd_bookfrmtime AS ptd_datetime, E.eq_name AS doc_name, " &
                            "CASE B.dbc_confirm WHEN 'Y' THEN 'Confirmed' ELSE 'Not Confirmed' END AS status, B.dbn_slno AS val, " &
                            "CASE WHEN B.dbc_bookcancel = 'Y' THEN 'Cancelled' WHEN B.dbd_bookdate >= @p1::date THEN 'Reserved' ELSE 'Completed' END AS ""AppStatus"" " &
                            "FROM dial_booking B JOIN equipment E ON E.eq_code = B.eq_code " &
                            "WHERE B.pt_no = @p0 AND (NOT @p3 OR B.dbd_bookdate >= @p1::date) ORDER BY B.dbd_bookfrmtime DESC LIMIT @p2",
                            sPtNo, dtDate, nMaxRows, bReservedOnly)
        End Function
    End Class
End Namespace
