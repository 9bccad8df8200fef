''' <summary>Searching the day's visits and picking one (row 1: visit 1001 of JOHN MATHEW, booked that day; row 2: 1002 of MARY THOMAS; row 3: 1003 of ANIL KUMAR).</summary>
Public Class SearchTests
    Public Sub New()
        Db.Reset()
    End Sub

    <Fact>
    Public Sub SearchesByNameAndByPatientId()
        ' The name search ignores case, so "mary" finds the upper-case name.
        Dim page As WebForm = WebForm.SignIn(ScreenTests.Slot & "08:30-30").Post("btnSearch", "txtSearchFullName", "mary")
        Assert.Contains(">MARY THOMAS</td>", page.Html)
        Assert.DoesNotContain(">JOHN MATHEW</td>", page.Html)
        ' The typed ID 103 is padded to ten digits before the search and is shown padded in the
        ' box.
        page.Post("btnSearch", "txtSearchFullName", "", "txtSearchPatientID", "103")
        Assert.Equal("0000000103", page.Value("txtSearchPatientID"))
        Assert.Contains(">ANIL KUMAR</td>", page.Html)
        Assert.DoesNotContain(">MARY THOMAS</td>", page.Html)
    End Sub

    <Fact>
    Public Sub ClearsTheSearchAndPagesThroughTheList()
        ' Clear empties the search boxes and shows the whole list again. Its first page does not
        ' include visit 1007, so the list is paged.
        Dim page As WebForm = WebForm.SignIn(ScreenTests.Slot & "08:30-30").Post("btnSearch", "txtSearchGender", "f").Post("btnClear")
        Assert.Equal("", page.Value("txtSearchGender"))
        Assert.Contains(">JOHN MATHEW</td>", page.Html)
        Assert.DoesNotContain(">1007</td>", page.Html)
        ' Page$2 is the grid's paging argument for the second page, which holds 1007 but not 1008.
        page.Post("grdDialList", "__EVENTARGUMENT", "Page$2")
        Assert.Contains(">1007</td>", page.Html)
        Assert.DoesNotContain(">1008</td>", page.Html)
    End Sub

    <Fact>
    Public Sub WarnsOfABadBirthDateAndOfNoMatch()
        ' February has no 31st, so the date fails to parse and the search is refused with a
        ' warning.
        Dim page As WebForm = WebForm.SignIn(ScreenTests.Slot & "08:30-30").Post("btnSearch", "txtSearchDOB", "31/02/1985")
        Assert.Contains("ShowError('Warning','Invalid date of birth ')", page.Html)
        ' When nothing matches, the info panel is shown and the grid has no select buttons.
        page.Post("btnSearch", "txtSearchDOB", "", "txtSearchFullName", "NOBODY")
        Assert.Contains("$('#infodiv').show();", page.Html)
        Assert.DoesNotContain("imgEdit", page.Html)
    End Sub

    <Fact>
    Public Sub PickingAVisitFillsTheForm()
        ' The birth date falls one day short of forty years ago, which tests the age at the
        ' boundary.
        Dim dob As DateTime = DateTime.Today.AddYears(-40).AddDays(1)
        ' The doubled quote puts an apostrophe into the SQL literal. The page is expected to show
        ' the message in title case, with the apostrophe HTML-encoded as &#39;.
        Db.Scalar("UPDATE patient SET ptd_dob = @p0, ptc_message = 'allergic to heparin, see doctor''s note' WHERE pt_no = '0000000102'", dob)
        Dim page As WebForm = WebForm.SignIn(ScreenTests.Slot & "08:30-30").Click("grdDialList$ctl03$imgEdit")
        Dim form As Dictionary(Of String, String) = page.Fields()
        Assert.Equal("Patient ID: 0000000102", page.Text("lblPatientID"))
        Assert.Equal("Insurance", page.Text("lblPatientType"))
        Assert.Equal("MRS", form("cmbSalutation"))
        Assert.Equal("F", form("DdlGender"))
        Assert.Equal("MARY THOMAS", page.Value("txtFirstName"))
        Assert.Equal("9876500102", form("txtMobile"))
        Assert.Equal("4 Lake View, Aluva, Ernakulam", page.Value("txtAddress"))
        page.AssertAge(dob)
        Assert.Contains(">Completed</td>", page.Html)
        Assert.Contains("$('#divPMessage').html('Allergic To Heparin, See Doctor&#39;s Note')", page.Html)
        Assert.Contains("btnSaveAppointment", page.Html)
        ' Row 3 (ctl04) belongs to a patient whose message blocks booking, so the save button is
        ' not rendered.
        page = WebForm.SignIn(ScreenTests.Slot & "08:30-30").Click("grdDialList$ctl04$imgEdit")
        Assert.Contains("$('#divPMessage').html('Pending Bills To Be Cleared')", page.Html)
        Assert.DoesNotContain("btnSaveAppointment", page.Html)
    End Sub

    <Fact>
    Public Sub AsksBeforeASecondBookingThatDay()
        ' The patient in row 1 already has a booking that day, so the page asks before a second
        ' one and names the machine in capitals.
        Dim page As WebForm = WebForm.SignIn(ScreenTests.Slot & "08:30-30").Click("grdDialList$ctl02$imgEdit")
        Assert.Contains("ConfirmAppDuplication();", page.Html)
        Assert.Equal("DIALYSIS MACHINE 1", page.Text("lblMachine"))
        ' Confirming goes on to fill the form, and the history lists the same-day booking as
        ' Reserved.
        page.Post("btnConfirmAppDuplication")
        Assert.Equal("JOHN MATHEW", page.Value("txtFirstName"))
        Assert.Contains("background-color:LightGoldenrodYellow;"">Reserved</td>", page.Html)
    End Sub
End Class
