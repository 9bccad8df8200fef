''' <summary>Saving a booking for visit 1006 (JOSEPH VARGHESE, row 6 of the list, whose title is the first one).</summary>
Public Class SaveTests
    Public Sub New()
        Db.Reset()
    End Sub

    Private Shared Function JosephAt(ByVal time As String) As WebForm
        ' ctl07 is the grid's sixth data row, counting ctl02 as the first, and that row holds
        ' visit 1006.
        Return WebForm.SignIn(ScreenTests.Slot & time).Click("grdDialList$ctl07$imgEdit")
    End Function

    <Fact>
    Public Sub SavesTheFormAndTheSlotIsTaken()
        ' Posts with the reference and emergency boxes ticked, so every optional field reaches the
        ' stored row checked below.
        Dim page As WebForm = JosephAt("09:30-30").Post("btnSaveAppointment", "chkreference", "on", "cmbRefDoctor", "D02", "cmbRefHospital", "RH2",
                                                       "txtRemarks", "needs wheelchair", "ChkEmergency", "on")
        Assert.Contains("ShowError('Info','Data saved successfully')", page.Html)
        ' The expected values are joined by |, in the same order as the concat_ws columns.
        Assert.Equal("0000000106|1006|MR|JOSEPH VARGHESE|21 Main Road|1955-09-01|M|9876500106|15/01/2027 09:30-10:00|DM01|HD|D02|RH2|Y|needs wheelchair|ADMIN|H1",
                     Db.Scalar("SELECT concat_ws('|', pt_no, dv_slno, sa_code, dbc_ptname, dbc_ptadd1, dbd_ptdob, dbc_ptsex, dbc_ptmobile, " &
                               "to_char(dbd_bookfrmtime, 'DD/MM/YYYY HH24:MI') || to_char(dbd_booktotime, '-HH24:MI'), eq_code, eq_type_code, " &
                               "dbc_refdocode, rh_code, dbc_emergencymark, dbc_remarks, usercode, multihospitalcode) FROM dial_booking WHERE dv_slno = '1006'"))
        ' With 09:30-10:00 now booked, a slot that starts at 08:30 can only end at 09:00.
        Assert.Equal({"09:00"}, WebForm.SignIn(ScreenTests.Slot & "08:30-30").Options("cmbSlotTimeTo"))
    End Sub

    <Fact>
    Public Sub ChangingTheEndTimeShowsTheDuration()
        Dim page As WebForm = WebForm.SignIn(ScreenTests.Slot & "08:30-30").Post("cmbSlotTimeTo", "cmbSlotTimeTo", "10:00")
        ' 08:30 to 10:00 is 90 minutes.
        Assert.Equal("90 Minutes", page.Text("lblAppDuration"))
    End Sub

    <Fact>
    Public Sub RefusesAnIncompleteFormAndAFullMachine()
        ' An empty mobile number is refused first. The next post supplies it and sends an e-mail
        ' address with no @.
        Dim page As WebForm = JosephAt("09:30-30").Post("btnSaveAppointment", "txtMobile", "")
        Assert.Contains("ShowError('Warning','Please enter mobile number')", page.Html)
        page.Post("btnSaveAppointment", "txtMobile", "9876500106", "txtEmail", "joseph.example.com")
        Assert.Contains("ShowError('Warning','Please enter a valid email ID')", page.Html)
        ' The machine's schedule ends at 14:00, so a slot that starts there is refused.
        page = JosephAt("14:00-30").Post("btnSaveAppointment")
        Assert.Contains("ShowError('Warning','Machine scheduled time is over')", page.Html)
        ' None of the refused posts stored a booking.
        Assert.Equal("0", Db.Scalar("SELECT count(*) FROM dial_booking WHERE dv_slno = '1006'"))
    End Sub

    <Fact>
    Public Sub UpdatesThePatientsContact()
        JosephAt("09:30-30").Post("btnSaveAppointment", "chkupdcontact", "on", "txtMobile", "9000000006", "txtEmail", "joseph@example.com")
        ' With chkupdcontact ticked, the patient row takes the new mobile number and e-mail
        ' address.
        Assert.Equal("9000000006 joseph@example.com", Db.Scalar("SELECT ptc_mobile || ' ' || ptc_email FROM patient WHERE pt_no = '0000000106'"))
    End Sub
End Class
