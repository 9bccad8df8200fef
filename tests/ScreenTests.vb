''' <summary>Opening the booking screen for a slot of the sample machine (15/01/2027: 07:00-14:00 in 30 minutes, booked 07:30-08:30, break 11:00-11:30, blocked 12:30-13:00).</summary>
Public Class ScreenTests
    ''' <summary>
    ''' AE=A opens the screen to add a booking. The Time value appended to this query is the slot
    ''' start and its length in minutes.
    ''' </summary>
    Public Const Slot As String = "/Dialysis/NewAppointment.aspx?Date=15/01/2027&Equipment=DM01&Ecode=DM01&AE=A&Time="

    Public Sub New()
        Db.Reset()
    End Sub

    <Fact>
    Public Sub ShowsTheMachineTheFreeEndTimesAndTheVisits()
        Dim page As WebForm = WebForm.SignIn(Slot & "08:30-30")
        Assert.Equal("Dialysis Machine 1", page.Text("lblMachineName"))
        Assert.Equal("Hemodialysis", page.Text("lblMachineType"))
        ' The free end times run in 30-minute steps from 09:00 and stop at 10:30, before the 11:00
        ' break.
        Assert.Equal({"09:00", "09:30", "10:00", "10:30"}, page.Options("cmbSlotTimeTo"))
        Assert.Equal("30 Minutes", page.Text("lblAppDuration"))
        Assert.Contains(">JOHN MATHEW</td>", page.Html)
        Assert.Contains(">1006</td>", page.Html)
        ' From 11:30, after the break, only 12:00 is offered, because 12:30 starts the blocked
        ' slot.
        Assert.Equal({"12:00"}, WebForm.SignIn(Slot & "11:30-30").Options("cmbSlotTimeTo"))
    End Sub

    <Fact>
    Public Sub SendsToSignInAndBack()
        Dim page As WebForm = New WebForm().Open(Slot & "08:30-30")
        ' A request with no signed-in user goes to the sign-in page. Signing in brings it back to
        ' the same path and query.
        Assert.Equal("/stubs/SignIn.aspx", page.Url.AbsolutePath)
        page.Post("", "txtUserCode", "ADMIN", "txtHoCode", "H1", "btnSignIn", "Sign in")
        Assert.Equal("/Dialysis/NewAppointment.aspx", page.Url.AbsolutePath)
        Assert.Contains("Time=08:30-30", page.Url.Query)
        Assert.Equal("Dialysis Machine 1", page.Text("lblMachineName"))
    End Sub

    <Fact>
    Public Sub UnknownMachineLandsOnTheErrorForm()
        ' An unknown machine code sends the request to the error form.
        Dim page As WebForm = WebForm.SignIn(Slot.Replace("Equipment=DM01", "Equipment=XX99") & "08:30-30")
        Assert.Equal("/Dialysis/ErrorForm.aspx", page.Url.AbsolutePath)
        Assert.Contains("Failed to Load Appointment Details.", page.Html)
    End Sub
End Class
