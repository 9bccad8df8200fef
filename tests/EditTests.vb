''' <summary>Opening sample booking 1 (JOHN MATHEW, 07:30-08:30) to edit it, or to cut it to another slot.</summary>
Public Class EditTests
    ''' <summary>
    ''' Opens booking serial 1 for editing (AE=E). Each test appends the Time value, which is the
    ''' start time and length in minutes, such as 07:30-60.
    ''' </summary>
    Private Const Booking As String = "/Dialysis/NewAppointment.aspx?Date=15/01/2027&Equipment=DM01&Ecode=DM01&AE=E&AppSerial=1&Time="

    Public Sub New()
        Db.Reset()
    End Sub

    <Fact>
    Public Sub EditsTheBookingInPlace()
        ' The birth date falls one day short of forty years ago, so the age shown should still be
        ' 39.
        Dim dob As DateTime = DateTime.Today.AddYears(-40).AddDays(1)
        Db.Scalar("UPDATE dial_booking SET dbd_ptdob = @p0 WHERE dbn_slno = 1", dob)
        Dim page As WebForm = WebForm.SignIn(Booking & "07:30-60")
        page.AssertAge(dob)
        Assert.Equal("JOHN MATHEW", page.Value("txtFirstName"))
        Assert.Equal("First session", page.Value("txtRemarks"))
        Assert.Contains("<option selected=""selected"" value=""D02"">", page.Html)
        Assert.Equal("08:30", page.Fields()("cmbSlotTimeTo"))
        ' Moving the end to 09:00 should update the same row. The check below expects 07:30-09:00
        ' and still two bookings in total.
        page.Post("cmbSlotTimeTo", "cmbSlotTimeTo", "09:00").Post("btnSaveAppointment")
        Assert.Contains("ShowError('Info','Data saved successfully')", page.Html)
        Assert.Equal("07:30-09:00 2", Db.Scalar("SELECT to_char(dbd_bookfrmtime, 'HH24:MI') || to_char(dbd_booktotime, '-HH24:MI ') || " &
                                               "(SELECT count(*) FROM dial_booking) FROM dial_booking WHERE dbn_slno = 1"))
    End Sub

    <Fact>
    Public Sub CutsTheBookingToAnotherSlot()
        ' CopyMode=X cuts the booking: the original row is expected to be cancelled with the
        ' remark below, and a new row from 11:30 to 12:00 should get a serial above 2.
        WebForm.SignIn(Booking & "11:30-30&CopyMode=X").Post("btnSaveAppointment")
        Assert.Equal("Y Cancelled From Cut operation", Db.Scalar("SELECT dbc_bookcancel || ' ' || dbc_remarks FROM dial_booking WHERE dbn_slno = 1"))
        Assert.Equal("0000000101 11:30-12:00 N", Db.Scalar("SELECT pt_no || to_char(dbd_bookfrmtime, ' HH24:MI') || to_char(dbd_booktotime, '-HH24:MI ') || dbc_bookcancel " &
                                                          "FROM dial_booking WHERE dbn_slno > 2"))
    End Sub
End Class
