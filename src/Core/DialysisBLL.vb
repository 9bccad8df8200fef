Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Reads dialysis visits, machine schedules, blocks and bookings, and writes bookings and
    ''' patient contacts, all through the DataAccess module. Each call opens its own connection, so
    ''' the methods share no state and need no calling order.
    ''' </summary>
    Public Class DialysisBLL
        ' The columns of dial_booking that a save writes, each named as the DialAppoinment property that holds it.
        Private Shared ReadOnly BookingColumns() As String = {"PT_NO", "DV_SLNO", "SA_CODE", "EQ_CODE", "EQ_TYPE_CODE", "RH_CODE", "DBC_REFDOCODE",
            "DBC_PTNAME", "DBC_PTADD1", "DBC_PTADD2", "DBD_PTDOB", "DBN_PTDAYAGE", "DBN_PTMONTHAGE", "DBN_PTYEARAGE", "DBC_PTSEX", "DBC_PTMOBILE",
            "DBC_PTEMAIL", "DBC_REMARKS", "DBC_CONFIRM", "DBC_CONFIRMREMARKS", "DBC_EMERGENCYMARK", "DBC_MARK", "DBD_BOOKDATE", "DBD_BOOKFRMTIME",
            "DBD_BOOKTOTIME", "UserCode", "MultiHospitalCode"}

        ''' <summary>The visits of the day that match the where text (P: patient, D: visit), with their booking state.</summary>
        Public Function GetAllDialysisPatientsWithAppoinment(ByVal dtDate As DateTime, ByVal sWhere As String) As DataTable
            ' sWhere is pasted in as SQL after the date test, so it must begin with AND or another
            ' operator, and it may use the aliases D, P, O and S. APCONFIRM is Taken when the
            ' visit has any booking that is not cancelled. It is Cancelled when every booking of
            ' the visit is cancelled, and empty when the visit has no booking.
            Return GetTable("SELECT D.DV_SLNO, D.PT_NO, P.PTC_PTNAME, P.PTC_SEX, O.DOC_NAME, S.DSC_DESC, P.PTD_DOB, P.PTC_MOBILE, " &
                            "CASE WHEN EXISTS (SELECT 1 FROM dial_booking B WHERE B.dv_slno = D.dv_slno AND B.dbc_bookcancel = 'N') THEN 'Taken' " &
                            "WHEN EXISTS (SELECT 1 FROM dial_booking B WHERE B.dv_slno = D.dv_slno) THEN 'Cancelled' ELSE '' END AS APCONFIRM " &
                            "FROM dialysis_visit D JOIN patient P ON P.pt_no = D.pt_no LEFT JOIN doctor O ON O.do_code = D.do_code " &
                            "LEFT JOIN dial_session S ON S.dsc_code = D.dsc_code WHERE D.dv_date = @p0::date " & sWhere & " ORDER BY D.dv_slno", dtDate)
        End Function

        ''' <summary>The visit, of that patient when sPtNo is given.</summary>
        Public Function GetDialysisVisits(ByVal sVisitNo As String, ByVal sPtNo As String) As DataTable
            ' An empty sPtNo makes @p1 = '' true, so the visit is then found by its number alone.
            Return GetTable("SELECT dv_slno, pt_no, dvc_status, dvc_confirm FROM dialysis_visit WHERE dv_slno = @p0 AND (@p1 = '' OR pt_no = @p1)", sVisitNo, sPtNo)
        End Function

        ''' <summary>The machines (EQ_NAME) of the patient's bookings on that day that are not cancelled.</summary>
        Public Function CheckAppointmentDuplication(ByVal sPtNo As String, ByVal dtDate As DateTime) As DataTable
            ' An empty table means the patient has no active booking that day. The ::date cast
            ' drops the time part of dtDate.
            Return GetTable("SELECT E.eq_name FROM dial_booking B JOIN equipment E ON E.eq_code = B.eq_code " &
                            "WHERE B.pt_no = @p0 AND B.dbd_bookdate = @p1::date AND B.dbc_bookcancel = 'N'", sPtNo, dtDate)
        End Function

        Public Function GetMachineAppointmentHistory(ByVal sPtNo As String, ByVal dtDate As DateTime, ByVal nMaxRows As Integer, ByVal bReservedOnly As Boolean) As DataTable
            Return New PhysioBLL().GetMachineAppointmentHistory(sPtNo, dtDate, nMaxRows, bReservedOnly)
        End Function

        Public Function GetAppoinmentDTO(ByVal nAppSerial As Long) As DialAppoinment
            Dim _DialDTO As New DialAppoinment
            Dim dt As DataTable = GetTable("SELECT * FROM dial_booking WHERE dbn_slno = @p0", nAppSerial)
            ' Copies each non-null column of the first row into the property whose name matches it
            ' regardless of case, converted to the property's type. When no row has that serial,
            ' the defaults of a new DialAppoinment are returned.
            For Each col As DataColumn In dt.Columns
                Dim prop = GetType(DialAppoinment).GetProperty(col.ColumnName, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)(col)) Then prop.SetValue(_DialDTO, Convert.ChangeType(dt.Rows(0)(col), prop.PropertyType))
            Next
            Return _DialDTO
        End Function

        ''' <summary>The schedule rows of the machine between the dates: times as DateTime on their day, SlotDuation in minutes.</summary>
        Public Function GetScheduleForMachine(ByVal sEqCode As String, ByVal dtFrom As DateTime, ByVal dtTo As DateTime) As DataTable
            ' Adding a time to sch_date gives a timestamp on that day. A missing break start or
            ' end falls back to from_time, so a schedule with no break gets a zero-length break at
            ' its start. The column is spelled SlotDuation and can only be found by that exact
            ' name.
            Return GetTable("SELECT sch_date + from_time AS ""FromTime"", sch_date + to_time AS ""ToTime"", " &
                            "sch_date + COALESCE(break_start, from_time) AS ""BreakStartTime"", sch_date + COALESCE(break_end, from_time) AS ""BreakEndTime"", " &
                            "slot_duration AS ""SlotDuation"" FROM machine_schedule WHERE eq_code = @p0 AND sch_date BETWEEN @p1::date AND @p2::date " &
                            "ORDER BY sch_date, from_time", sEqCode, dtFrom, dtTo)
        End Function

        ''' <summary>The machine's bookings between the dates, their times as HHmm numbers.</summary>
        Public Function GetAppointmentForMachine(ByVal sEqCode As String, ByVal dtFrom As DateTime, ByVal dtTo As DateTime) As DataTable
            ' HH24MI and then ::int turn 07:30 into '0730' and then 730, so times compare as
            ' hour*100+minute. Cancelled bookings come back as well, and dbc_bookcancel tells them
            ' apart.
            Return GetTable("SELECT eq_code, to_char(dbd_bookfrmtime, 'HH24MI')::int AS apbk_appnfrom, to_char(dbd_booktotime, 'HH24MI')::int AS apbk_appnto, " &
                            "dbc_bookcancel, dbn_slno FROM dial_booking WHERE eq_code = @p0 AND dbd_bookdate BETWEEN @p1::date AND @p2::date", sEqCode, dtFrom, dtTo)
        End Function

        ''' <summary>The machine's blocked slots between the dates, their times as HHmm numbers.</summary>
        Public Function GetAppSlotBlockingForMachine(ByVal sEqCode As String, ByVal dtFrom As DateTime, ByVal dtTo As DateTime) As DataTable
            ' Uses the same HHmm numbers as the bookings: a block from 12:30 to 13:00 comes back
            ' as 1230 and 1300.
            Return GetTable("SELECT to_char(block_from, 'HH24MI')::int AS apbk_appnfrom, to_char(block_to, 'HH24MI')::int AS apbk_appnto, block_cancel " &
                            "FROM app_block WHERE eq_code = @p0 AND block_date BETWEEN @p1::date AND @p2::date", sEqCode, dtFrom, dtTo)
        End Function

        ''' <summary>Stores the booking (a new row, or row DBN_SLNO when EditMode is E): "Success", or why it was not stored.</summary>
        Public Function SaveDialBooking(ByVal _DialDTO As DialAppoinment) As String
            ' Values are taken in the order of BookingColumns, so args(i) belongs to the column at
            ' index i and to placeholder @pi.
            Dim args As New List(Of Object)
            For Each sColumn As String In BookingColumns
                ' GetProperty without binding flags matches names case-sensitively, so each
                ' BookingColumns entry must spell its property exactly.
                args.Add(GetType(DialAppoinment).GetProperty(sColumn).GetValue(_DialDTO))
            Next
            ' Two ranges clash when each starts before the other ends. An active booking from
            ' 07:30 to 08:30 clashes with a new one from 08:00 to 09:00. It does not clash with
            ' 08:30 to 09:00, because 08:30 < 08:30 is false. Excluding DBN_SLNO keeps an edited
            ' booking from clashing with itself. The values are full DateTimes, so the booking
            ' date is part of the comparison.
            Dim nOverlaps = GetTable("SELECT count(*) FROM dial_booking WHERE eq_code = @p0 AND dbc_bookcancel = 'N' AND dbn_slno <> @p1 " &
                                 "AND dbd_bookfrmtime < @p2 AND dbd_booktotime > @p3",
                                 _DialDTO.EQ_CODE, _DialDTO.DBN_SLNO, _DialDTO.DBD_BOOKTOTIME, _DialDTO.DBD_BOOKFRMTIME).Rows(0).Item(0)
            ' Nothing is written when a clash is found.
            If nOverlaps > 0 Then Return "The slot is already booked"
            ' For the 27 columns this builds "@p0, @p1, ..., @p26". It is built before the serial
            ' is appended, so the serial is left out of the list.
            Dim sParams As String = String.Join(", ", Enumerable.Range(0, args.Count).Select(Function(i) "@p" & i))
            If _DialDTO.EditMode = "E" Then
                ' The serial becomes the last placeholder, @p27, and is used only in the WHERE
                ' clause. The row-valued SET assigns each listed column the value at the same
                ' position.
                args.Add(_DialDTO.DBN_SLNO)
                Execute("UPDATE dial_booking SET (" & String.Join(", ", BookingColumns) & ") = (" & sParams & ") WHERE dbn_slno = @p" & (args.Count - 1), args.ToArray())
            Else
                ' dbn_slno is not in the column list, so this insert does not set it.
                Execute("INSERT INTO dial_booking (" & String.Join(", ", BookingColumns) & ") VALUES (" & sParams & ")", args.ToArray())
            End If
            Return "Success"
        End Function

        ''' <summary>Writes the booking's mobile and e-mail to its patient.</summary>
        Public Function UpdateContactInfo(ByVal _DialDTO As DialAppoinment) As Boolean
            ' Returns True only when a patient row with PT_NO was changed.
            Return Execute("UPDATE patient SET ptc_mobile = @p1, ptc_email = @p2 WHERE pt_no = @p0", _DialDTO.PT_NO, _DialDTO.DBC_PTMOBILE, _DialDTO.DBC_PTEMAIL) > 0
        End Function

        ''' <summary>Marks booking DBN_SLNO with DBC_BOOKCANCEL and DBC_REMARKS.</summary>
        Public Function CancelAppoinmentShedule(ByVal _DialDTO As DialAppoinment) As Boolean
            ' Writes whatever DBC_BOOKCANCEL holds, which is N in a new DialAppoinment. Returns
            ' True when the row with that serial was changed.
            Return Execute("UPDATE dial_booking SET dbc_bookcancel = @p1, dbc_remarks = @p2 WHERE dbn_slno = @p0", _DialDTO.DBN_SLNO, _DialDTO.DBC_BOOKCANCEL, _DialDTO.DBC_REMARKS) > 0
        End Function
    End Class
End Namespace
