Imports System.Drawing
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

''' <summary>
''' Code-behind for the appointment dialog that books, edits or moves a slot on one machine. It
''' reads its inputs from the query string: AppSerial, Equipment, Date, Time, Ecode, AE, CopyMode
''' and From. In add mode it shows a patient search grid. Picking a row, after an optional
''' duplicate-booking confirmation, fills the form through SelectPatient. In edit mode the stored
''' booking is loaded straight into the form. Saving validates the form, copies it into _DialDTO and
''' passes that to DialysisBLL.
''' </summary>
Public Class NewAppointmentPage
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager2 As System.Web.UI.ScriptManager
    Protected WithEvents txtSearchPatientID As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchFullName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchGender As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchDOB As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSearchMobile As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnSearch As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnClear As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents AppSearch As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Holds the visit serial of the grid row last picked, so the duplicate-confirmation postback
    ''' can pass it to SelectPatient.
    ''' </summary>
    Protected WithEvents hdnVisitSlNo As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblMachine As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel1 As System.Web.UI.UpdatePanel
    Protected WithEvents divLoadMessage As System.Web.UI.UpdateProgress
    Protected WithEvents btnConfirmAppDuplication As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents grdDialList As System.Web.UI.WebControls.GridView
    Protected WithEvents SearchListDiv As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblPatientID As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Carries the visit serial of the chosen or edited booking across postbacks. SaveAppoinment
    ''' copies it into DV_SLNO and uses it to look up the visit status.
    ''' </summary>
    Protected WithEvents Hid_DV_SLNO As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cmbSalutation As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblPatientType As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtFirstName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtMobile As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEmail As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents chkreference As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cmbRefDoctor As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmbRefHospital As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkConfirm As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtconfirmationremarks As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents ChkEmergency As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtDOB As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtAgeYears As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtAgeMonths As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtAgeDays As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents DdlGender As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtAddress As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtRemarks As System.Web.UI.HtmlControls.HtmlTextArea
    ''' <summary>
    ''' Patient number of the selected or edited patient. When it is filled, SaveAppoinment copies
    ''' it into PT_NO; when it is empty, the DTO's own PT_NO is kept.
    ''' </summary>
    Protected WithEvents txtPatientId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtArrived As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set to "E" on the edit path in Page_Load; SaveAppoinment copies its value into EditMode.
    ''' </summary>
    Protected WithEvents hdnMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents chkupdcontact As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents spnupdcont As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnSaveAppointment As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents AppContentDiv As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents AppHistoryGrid As System.Web.UI.WebControls.GridView
    Protected WithEvents AppHistoryDiv As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel2 As System.Web.UI.UpdatePanel
    Protected WithEvents hidmonthage As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hiddayage As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidyearage As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hiddob As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidSex As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' End time ("HH:mm") the booking had when it was loaded for editing; SaveAppoinment joins it
    ''' to the appointment date to fill OldToTime.
    ''' </summary>
    Protected WithEvents hidoldtotime As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblAppDate As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAppStartTimeCaption As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAppStartTime As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAppEndTimeCaption As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmbSlotTimeTo As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblStotDurCaption As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAppDuration As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMachineName As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMachineType As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Shows "E" or "A" depending on whether Page_Load took the edit path or the add path.
    ''' </summary>
    Protected WithEvents lblAE As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Machine code taken from the first row GetMachines returns for the Equipment parameter;
    ''' SaveAppoinment copies it into EQ_CODE.
    ''' </summary>
    Protected WithEvents hdnMachineCode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnEqTypeCode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UpdatePanel3 As System.Web.UI.UpdatePanel
    Protected WithEvents AppRightDiv As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents NewAppointment As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Page-level business object shared by FillSheduleList, grdDialList_RowCommand and
    ''' SaveAppoinment.
    ''' </summary>
    Dim _DialBLL As New DialysisBLL
    Private _Salutation As New SalutationBLL
    Private nScheduleDuration As Integer
    Private _genFun As New GenFunction
    ''' <summary>
    ''' Filled from SettingsBLL only on the first request; on postbacks this is a new, unfilled
    ''' instance because the page object is rebuilt on each request.
    ''' </summary>
    Private _HospitalSettingDto As New HospitalSettingsDto
    Private _SettingBll As New SettingsBLL()
    ''' <summary>
    ''' Recreated with each page instance, so the booking loaded in edit mode is gone by the save
    ''' postback; SaveAppoinment fills this fresh instance from the form and hidden fields.
    ''' </summary>
    Dim _DialDTO As New DialAppoinment

    ''' <summary>
    ''' Runs on every request. It resets panel visibility first, then does all data binding on the
    ''' first request only, and on postbacks only re-runs client scripts.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objGenFun As New GenFunction
        Dim sAppSerNumber As String
        sAppSerNumber = ""
        ' The form panel starts hidden on every request; the AppSerial check below or DivDisplay
        ' in later handlers decides whether it is shown.
        AppContentDiv.Visible = False

        ' A non-blank AppSerial opens the form at once and hides the search list. Whether the
        ' booking is actually loaded depends separately on AE = "E" further down.
        If Not IsNothing(Request("AppSerial")) AndAlso Request("AppSerial").Trim.Length > 0 Then
            'Edit Mode
            sAppSerNumber = Request("AppSerial").Trim
            AppContentDiv.Visible = True
            SearchListDiv.Visible = False
        End If

        objGenFun.CheckSession()
        ' History panel is hidden by default on every request; later code shows it only when the
        ' history grid has rows.
        AppHistoryDiv.Visible = False

        If Not IsPostBack Then
            Dim _DoctorBLL As New DoctorBLL
            Dim _AppBLL As New AppointmentBLL
            Dim _ScheduleBLL As New ScheduleBLL
            Dim _dtSalutation As New DataTable
            Dim _dtAppSchedules As New DataTable
            Dim _SpecialityBll As New SpecialityBLL
            Dim _criteria As New Criteria
            Dim _DialysisBLL As New DialysisBLL
            Dim _PhysioBLL As New PhysioBLL
            Try

                ' Combos must be bound before the edit path sets cmbRefHospital and cmbRefDoctor
                ' selections, because SelectedValue can only pick an item that already exists.
                LoadComboboxes()
                _HospitalSettingDto = _SettingBll.GetHospitalSettings
                _criteria.Clear()
                ' Only salutations whose Active column equals "Y" are offered here; SelectPatient
                ' rebinds with an empty criteria instead.
                _criteria.Add("Active", "=", "Y", "")
                _dtSalutation = _Salutation.RetrieveAsDt(_criteria)

                cmbSalutation.DataSource = _dtSalutation
                cmbSalutation.DataTextField = "SaAlias"
                cmbSalutation.DataValueField = "SaCode"
                cmbSalutation.DataBind()
                ' Placeholder item at index 0 with value 0; ValidatePage rejects the form while
                ' this item is selected.
                cmbSalutation.Items.Insert(0, New ListItem("--Select--", 0))
                cmbSalutation.SelectedIndex = 0

                ' The salutation table variable is reused to hold machine rows for the Equipment
                ' parameter; the Finally block disposes whichever table it refers to at that
                ' point. Only the first returned row is used below.
                _dtSalutation = _PhysioBLL.GetMachines("D", Request("Equipment").Trim)

                lblAppDate.InnerText = Request("Date")

                ' Time is read as "HH:mm" followed by one separator character and a duration. For
                ' "09:30-60", Substring(0, 5) gives "09:30" here and Substring(6) gives "60"
                ' below. cmbSlotTimeTo_SelectedIndexChanged splits on "-" and depends on the same
                ' layout.
                lblAppStartTime.InnerText = Request("Time").Trim.Substring(0, 5)

                hdnMachineCode.Value = _dtSalutation.Rows(0).Item("EQ_CODE").ToString
                lblMachineName.InnerHtml = StrConv(_dtSalutation.Rows(0).Item("EQ_NAME").ToString, VbStrConv.ProperCase)
                lblMachineType.InnerHtml = _dtSalutation.Rows(0).Item("EQ_TYPE").ToString
                hdnEqTypeCode.Value = _dtSalutation.Rows(0).Item("EQ_TYPE_CODE").ToString
                ' Provisional text only; it is overwritten with a computed "N Minutes" value once
                ' the end-time list has a selection.
                lblAppDuration.InnerText = Request("Time").Trim.Substring(6)

                ' Binds the search grid for the requested date; on the first request all search
                ' boxes are empty, so only the date and the fixed status condition filter it.
                FillSheduleList()

                If _HospitalSettingDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.DialysisMachineType Then
                    ' Val takes the leading number of the text after the separator, so "09:30-60"
                    ' gives 60.
                    nScheduleDuration = Val(Request("Time").Trim.Substring(6))
                End If

                ' AE = "E" loads an existing booking for editing; any other value goes to the add
                ' path.
                If Request("AE") = "E" Then
                    lblAE.InnerText = "E"
                    AppSearch.Visible = False
                    ' Salutation, name and address are locked so an existing booking's identity
                    ' fields cannot be typed over; ValidatePage re-enables the salutation only
                    ' when it has to report a missing title.
                    ControlLock(True)
                    ' Loads the stored booking by its serial; every field below comes from this
                    ' DTO.
                    _DialDTO = _DialysisBLL.GetAppoinmentDTO(Request("AppSerial"))

                    If _DialDTO.PT_NO.Length > 0 Then
                        lblPatientID.InnerText = "Patient ID: " + _DialDTO.PT_NO.Trim
                        lblPatientID.Visible = True
                        txtPatientId.Value = _DialDTO.PT_NO
                        spnupdcont.Visible = True
                        If _DialDTO.PT_NO.Trim.Length > 0 Then
                            Dim selDate As DateTime
                            Dim chkDate As DateTime
                            _genFun.ConvertToDate(lblAppDate.InnerText, selDate, "dd/MM/yyyy")
                            _genFun.ConvertToDate(Request("Date"), chkDate, "dd/MM/yyyy")
                            Dim dt As DataTable
                            ' The appointment history is fetched for the patient relative to the
                            ' appointment date and bound straight to AppHistoryGrid.
                            dt = _DialysisBLL.GetMachineAppointmentHistory(_DialDTO.PT_NO, selDate, 500, False)

                            AppHistoryGrid.DataSource = dt
                            AppHistoryGrid.DataBind()
                            Hid_DV_SLNO.Value = _DialDTO.DV_SLNO.Trim()
                            ' Must come after DataBind, because it walks the grid rows that
                            ' DataBind has just created.
                            BindGridColor()

                            If dt.Rows.Count > 0 Then
                                AppHistoryDiv.Visible = True
                            Else
                                AppHistoryDiv.Visible = False
                            End If

                            Dim _PatientBLL As New PatientBLL
                            Dim _strCode As String = ""
                            Dim _dtPtType As New DataTable
                            Dim dtdetails As New DataTable
                            ' Patient number gives the patient code (PTCODE), which then gives the
                            ' patient type description shown in lblPatientType.
                            dtdetails = _PatientBLL.GetPatientById(_DialDTO.PT_NO.Trim(), "", "", "", "")
                            If Not IsNothing(dtdetails) Then
                                _strCode = dtdetails.Rows(0).Item("PTCODE").ToString
                            End If
                            If _strCode.Trim.Length > 0 Then
                                _dtPtType = _PatientBLL.GetPatientType("", _strCode)
                                If Not IsNothing(_dtPtType) Then
                                    lblPatientType.InnerText = _dtPtType.Rows(0).Item("PTC_DESC").ToString
                                End If
                            Else
                                lblPatientType.InnerText = ""
                            End If
                        Else
                            AppHistoryDiv.Visible = False
                        End If
                    Else
                        ' lblPatientID is given text on both branches; DivDisplay treats any text
                        ' in it as "a patient is chosen" and shows the form.
                        lblPatientID.InnerText = "New Patient"
                        lblPatientID.Visible = True

                    End If

                    If Not IsDBNull(_DialDTO.SA_CODE) Then
                        cmbSalutation.SelectedValue = _DialDTO.SA_CODE
                    Else
                        cmbSalutation.SelectedIndex = 0
                    End If

                    txtFirstName.Value = _DialDTO.DBC_PTNAME.Trim
                    txtMobile.Value = _DialDTO.DBC_PTMOBILE
                    txtEmail.Value = _DialDTO.DBC_PTEMAIL

                    txtAddress.Value = _DialDTO.DBC_PTADD1
                    txtRemarks.Value = _DialDTO.DBC_REMARKS
                    ' Years, months and days are derived from the stored date of birth. Example:
                    ' born 20 November of year Y, today 15 March of Y+24. DateDiff in years gives
                    ' 24. Months from 20 November Y+24 to today gives -8; that anniversary would
                    ' fall after today, so months become -9. The negative count is folded into 23
                    ' years and 3 months. Days from 20 February Y+24 to 15 March gives 24 in a
                    ' leap year.
                    txtDOB.Value = _DialDTO.DBD_PTDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    Dim DOB As DateTime = If(IsDBNull(_DialDTO.DBD_PTDOB), DateTime.Today, _DialDTO.DBD_PTDOB)
                    ' When the date of birth is today, the age boxes are left as they are.
                    If DateDiff(DateInterval.Day, DOB, Date.Today) <> 0 Then
                        Dim recentYear = DateDiff(DateInterval.Year, DOB, Date.Today)
                        Dim recentMonth = DateDiff(DateInterval.Month, DOB.AddYears(recentYear), Date.Today)
                        If DOB.AddYears(recentYear).AddMonths(recentMonth) > Date.Today Then recentMonth = recentMonth - 1

                        'It may happen that months are negative
                        'In this case we need to make adjustments
                        If (recentMonth < 0) Then
                            recentYear = recentYear - 1
                            recentMonth = 12 + recentMonth
                        End If

                        Dim recentDay = DateDiff(DateInterval.Day, DOB.AddYears(recentYear).AddMonths(recentMonth), Date.Today)
                        txtAgeDays.Value = recentDay.ToString()
                        txtAgeMonths.Value = recentMonth.ToString()
                        txtAgeYears.Value = recentYear.ToString()
                    End If
                    DdlGender.SelectedValue = _DialDTO.DBC_PTSEX
                    If _DialDTO.DBC_CONFIRM.Trim = "Y" Then
                        chkConfirm.Checked = True
                    Else
                        chkConfirm.Checked = False
                    End If
                    If _DialDTO.DBC_REFDOCODE.Trim.Length > 0 Then
                        chkreference.Checked = True
                    Else
                        chkreference.Checked = False
                    End If
                    If _DialDTO.DBC_EMERGENCYMARK = "Y" Then
                        ChkEmergency.Checked = True
                    Else
                        ChkEmergency.Checked = False
                    End If
                    txtconfirmationremarks.Value = _DialDTO.DBC_CONFIRMREMARKS

                    ' "0" selects the blank item LoadComboboxes inserts, meaning no reference
                    ' hospital.
                    If Not IsDBNull(_DialDTO.RH_CODE) AndAlso _DialDTO.RH_CODE <> "" Then
                        cmbRefHospital.SelectedValue = _DialDTO.RH_CODE
                    Else
                        cmbRefHospital.SelectedValue = "0"
                    End If

                    ' "0" again selects the blank item, meaning no reference doctor.
                    If Not IsDBNull(_DialDTO.DBC_REFDOCODE) AndAlso _DialDTO.DBC_REFDOCODE <> "" Then
                        cmbRefDoctor.SelectedValue = _DialDTO.DBC_REFDOCODE
                    Else
                        cmbRefDoctor.SelectedValue = "0"
                    End If


                    ' In edit mode FillFreeSlots leaves this booking's own row (DBN_SLNO =
                    ' AppSerial) out of the clash check, so the slots it already occupies can
                    ' still be offered as end times.
                    FillFreeSlots(Request("Date"), Request("Ecode"), Request("Time"), Request("AE"), Request("AppSerial"))

                    ' Selects the stored end time; this needs FillFreeSlots to have added that
                    ' time to the list first.
                    cmbSlotTimeTo.SelectedValue = _DialDTO.DBD_BOOKTOTIME.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                    ' Saves the original end time so SaveAppoinment can send it as OldToTime next
                    ' to the newly chosen one.
                    hidoldtotime.Value = _DialDTO.DBD_BOOKTOTIME.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                    If Request("CopyMode") Is Nothing AndAlso Request("CopyMode") = "" Then
                        hdnMode.Value = "E"
                    End If

                Else

                    ' Add path: the end-time list is built from the requested start time and the
                    ' search panel stays usable.
                    FillFreeSlots(Request("Date"), Request("Ecode"), Request("Time"), Request("AE"), Request("AppSerial"))
                    lblAE.InnerText = "A"
                    AppSearch.Visible = True
                    ControlLock(False)

                    txtSearchPatientID.Focus()

                End If

                ' DropDownList reports index 0 whenever it has items, so this only skips the
                ' update when FillFreeSlots offered no end time. Example: start "09:30" and
                ' selected "10:30" give "60 Minutes".
                If cmbSlotTimeTo.SelectedIndex >= 0 Then
                    Dim tmToTime As DateTime, tmFromTime As DateTime
                    _genFun.ConvertToTime(Request("Time").Substring(0, 5), tmFromTime, "HH:mm")
                    _genFun.ConvertToTime(cmbSlotTimeTo.SelectedItem.ToString, tmToTime, "HH:mm")

                    lblAppDuration.InnerHtml = DateDiff(DateInterval.Minute, tmFromTime, tmToTime) & " Minutes"
                End If
            Catch ex As Exception
                ' Any failure during the first load is logged, and the user is sent to the error
                ' page instead of seeing a half-filled form.
                _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & "", ex, "", "")
                Response.Redirect("ErrorForm.aspx?Message=Failed to Load Appointment Details.")
            Finally
                ' Disposes the local tables on both the success and the failure path.
                _dtSalutation.Dispose()
                _dtAppSchedules.Dispose()
            End Try
        End If

        If IsPostBack Then

            ' On every postback these client functions are re-run, so the reference-doctor and
            ' reference-hospital fields get their client-side state back after the panel
            ' re-renders.
            _genFun.RunScript(Me, "var $chk = $('#chkreference');ChangeDisable($chk);", False)
            _genFun.RunScript(Me, "showreftxt();", False)
        End If

    End Sub

    Protected Sub btnSearch_ServerClick(sender As Object, e As System.EventArgs) Handles btnSearch.ServerClick
        ' Clears any earlier message before re-running the search with the current search boxes.
        Me.ShowMessage("")
        FillSheduleList()
    End Sub

    Protected Sub grdDialList_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdDialList.PageIndexChanging
        ' The new page index must be set before rebinding, since FillSheduleList re-queries and
        ' rebinds the whole list.
        grdDialList.PageIndex = e.NewPageIndex
        FillSheduleList()
    End Sub

    ''' <summary>
    ''' Recomputes the duration label whenever a different end time is picked, then restores the
    ''' panel layout.
    ''' </summary>
    Protected Sub cmbSlotTimeTo_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbSlotTimeTo.SelectedIndexChanged
        Dim _genFun As New GenFunction
        If cmbSlotTimeTo.SelectedIndex >= 0 Then

            Dim tmToTime As DateTime, tmFromTime As DateTime
            Dim FromTimeArr As String()
            ' The start time is the part of the Time parameter before "-"; "09:30-60" gives
            ' "09:30".
            FromTimeArr = Request("Time").Split("-")

            _genFun.ConvertToTime(FromTimeArr(0), tmFromTime, "HH:mm")
            _genFun.ConvertToTime(cmbSlotTimeTo.SelectedItem.ToString, tmToTime, "HH:mm")

            lblAppDuration.InnerHtml = DateDiff(DateInterval.Minute, tmFromTime, tmToTime) & " Minutes"
            ' Page_Load hides the history panel on every request, so it is shown again here if the
            ' grid still holds rows.
            If AppHistoryGrid.Rows.Count > 0 Then
                AppHistoryDiv.Visible = True
            End If

        End If

        cmbSlotTimeTo.Focus()
        DivDisplay()
    End Sub

    ''' <summary>
    ''' Switches between the form and the search panels. A non-blank lblPatientID, set once a
    ''' patient is chosen or a booking is loaded, shows the form; otherwise the search list and
    ''' search box are shown.
    ''' </summary>
    Private Sub DivDisplay()
        If lblPatientID.InnerText.Trim.Length > 0 Then
            AppContentDiv.Visible = True
            SearchListDiv.Visible = False
            AppSearch.Visible = False
        Else
            SearchListDiv.Visible = True
            AppContentDiv.Visible = False
            AppSearch.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' cmbSlotTimeTo.Text is the selected value, which is empty only when FillFreeSlots offered no
    ''' end time. In that case the save is refused with a warning.
    ''' </summary>
    Protected Sub btnSaveAppointment_ServerClick(sender As Object, e As System.EventArgs) Handles btnSaveAppointment.ServerClick
        If cmbSlotTimeTo.Text = "" Then
            _genFun.RunScript(Me, "ShowError('Warning','Machine scheduled time is over')", False)
            DivDisplay()
            Exit Sub
        Else
            SaveAppoinment()
        End If

    End Sub

    ''' <summary>
    ''' Empties every search box and re-runs the search with no patient filter. The form is hidden
    ''' both by client script and on the server. Datepicker() is re-run so the date picker works
    ''' again after the panel is re-rendered.
    ''' </summary>
    Protected Sub btnClear_ServerClick(sender As Object, e As System.EventArgs) Handles btnClear.ServerClick
        txtSearchDOB.Value = ""
        _genFun.RunScript(Me, "$('#AppContentDiv').hide();", False)
        txtSearchFullName.Value = ""
        txtSearchGender.Value = ""
        txtSearchMobile.Value = ""
        txtSearchPatientID.Value = ""
        SearchListDiv.Visible = True
        SearchListDiv.Style("Display") = "block"
        txtPatientId.Focus()
        FillSheduleList()
        _genFun.RunScript(Me, "Datepicker();", True)
        AppContentDiv.Style("Display") = "none"
        AppContentDiv.Visible = False
    End Sub


    ''' <summary>
    ''' Fills cmbSlotTimeTo with the end times that can follow sStartTime on the machine for the
    ''' given day. The data comes from three tables: schedule rows, blocks and bookings. Callers use
    ''' only the list this fills. On any exception the failure is logged and an error script is
    ''' shown.
    ''' </summary>
    Private Function FillFreeSlots(ByVal sDate As String, ByVal sMachines As String, ByVal sStartTime As String, sMode As String, Optional ByVal nAppSerial As Long = 0) As IEnumerable

        Dim _genFun As New GenFunction
        Dim _ScheduleBLL As New ScheduleBLL
        Dim _DialBLL As New DialysisBLL
        Dim _AppointmentBLL As New AppointmentBLL
        Dim dtSchedule As New DataTable
        Dim dtAppoinments As New DataTable
        Dim _AppBlockBLL As New AppBlockBLL
        Dim dtAppBlocks As New DataTable
        Try
            Dim objReturn As New List(Of String)
            Dim bReturnFlag, bMatchFound As Boolean
            Dim tmCurrentTime, tmCheckDate As DateTime
            Dim drSchedule As DataRow

            ' Only "HH:mm" is kept, so a full Time parameter such as "09:30-60" can be passed in
            ' directly.
            sStartTime = sStartTime.Substring(0, 5)

            ' An empty or unparsable date falls back to today.
            If sDate = "" Then
                tmCheckDate = Date.Today
            Else
                If _genFun.ConvertToDate(sDate, tmCheckDate, "dd/MM/yyyy") = False Then
                    tmCheckDate = Date.Today
                End If
            End If

            ' The list is rebuilt from scratch on each call, so earlier choices never carry over.
            cmbSlotTimeTo.Items.Clear()
            dtSchedule = _DialBLL.GetScheduleForMachine(sMachines, tmCheckDate, tmCheckDate)
            dtAppoinments = _DialBLL.GetAppointmentForMachine(sMachines, tmCheckDate, tmCheckDate)
            dtAppBlocks = _DialBLL.GetAppSlotBlockingForMachine(sMachines, tmCheckDate, tmCheckDate)

            ' Each schedule row is walked from FromTime to ToTime in steps of SlotDuation minutes.
            ' bReturnFlag is declared outside the loop, so once the walk reaches the start time it
            ' stays set across later schedule rows.
            For Each drSchedule In dtSchedule.Rows
                bMatchFound = False
                tmCurrentTime = drSchedule("FromTime")
                Do While tmCurrentTime <= drSchedule("ToTime")
                    Dim sFilter As String = ""
                    ' A step inside the break [BreakStartTime, BreakEndTime) ends the walk if the
                    ' start time has already been reached; before that it is simply skipped.
                    If tmCurrentTime >= drSchedule("BreakStartTime") And tmCurrentTime < drSchedule("BreakEndTime") Then
                        If bReturnFlag = True Then
                            bMatchFound = True
                            Exit Do
                        End If
                    Else
                        Dim drAppBlock As DataRow()
                        Dim drAppointment As DataRow()

                        ' Times are compared as HHmm numbers: 09:30 becomes 930. A step is blocked
                        ' when From <= 930 < To, so a block ending exactly at 930 does not cover
                        ' the 930 step.
                        sFilter = Val(tmCurrentTime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                        sFilter = sFilter & Val(tmCurrentTime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " < [ApBk_AppNTo] "
                        sFilter = sFilter & " and [BLOCK_CANCEL]='N' "

                        drAppBlock = dtAppBlocks.Select(sFilter)
                        If drAppBlock.Count > 0 Then
                            If bReturnFlag = True Then
                                bMatchFound = True
                                Exit Do
                            End If
                        Else

                            ' Bookings are matched on the machine code plus the same half-open
                            ' time test. Rows where DBC_BOOKCANCEL is 'N' are the ones that count
                            ' as occupying the step.
                            sFilter = "[EQ_CODE]='" & sMachines & "' and "
                            sFilter = sFilter & Val(tmCurrentTime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                            sFilter = sFilter & Val(tmCurrentTime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " < [ApBk_AppNTo] "
                            sFilter = sFilter & " and [DBC_BOOKCANCEL]='N' "

                            ' In edit mode the booking being edited is excluded, so it does not
                            ' clash with itself.
                            If sMode = "E" AndAlso nAppSerial > 0 Then
                                sFilter = sFilter & " and [DBN_SLNO]<>" & nAppSerial
                            End If

                            drAppointment = dtAppoinments.Select(sFilter)

                            If drAppointment.Count > 0 Then
                                If bReturnFlag = True Then
                                    bMatchFound = True
                                    Exit Do
                                End If
                            Else
                                ' The first free step at or after the start time sets bReturnFlag.
                                ' Only free steps strictly after the start are added as end times,
                                ' so the start itself is never offered.
                                If Val(Replace(sStartTime, ":", "")) <= Val(tmCurrentTime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) Then
                                    bReturnFlag = True
                                End If
                                If bReturnFlag = True Then
                                    If Val(Replace(sStartTime, ":", "")) < Val(tmCurrentTime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) Then
                                        cmbSlotTimeTo.Items.Add(tmCurrentTime.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture))
                                    End If
                                End If
                            End If
                        End If

                    End If
                    ' Steps forward by the schedule row's slot length.
                    tmCurrentTime = tmCurrentTime.AddMinutes(drSchedule("SlotDuation"))

                Loop
                ' tmCurrentTime equals ToTime only when Exit Do stopped the walk on that last
                ' step, because a normal loop exit leaves it past ToTime. The schedule end is then
                ' offered as an end time.
                If tmCurrentTime = drSchedule("ToTime") Then
                    cmbSlotTimeTo.Items.Add(tmCurrentTime.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture))
                End If

                ' Once a clash stops the walk, no later schedule row is examined. Example: start
                ' 09:00 with 30-minute slots and a booking from 09:30. 09:00 is free and sets the
                ' flag but is not added; 09:30 clashes and stops the walk with the list still
                ' empty, so 09:30 is added here as the only end time.
                If bMatchFound = True Then
                    If cmbSlotTimeTo.Items.Count = 0 Then
                        cmbSlotTimeTo.Items.Add(tmCurrentTime.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture))
                    End If
                    Exit For
                End If

            Next

            Return objReturn
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & "", ex, "", "")
            _genFun.RunScript(Me, "ShowError('Error','Failed to Display FillFreeSlots.')", False)
            Return "Failed to Display FillFreeSlots."
        End Try
    End Function

    ''' <summary>
    ''' Registers a script block to run after the response. The key joins the current second to a
    ''' random number, so successive calls in one request normally get different keys; ScriptManager
    ''' keeps only one block per type and key.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String)
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' An empty message clears and hides #divMessage. Any other text is placed into it and shown,
    ''' then faded out after 6000 ms (six seconds) unless bAutoHide is False.
    ''' </summary>
    Private Sub ShowMessage(ByVal sMessage As String, Optional ByVal bAutoHide As Boolean = True)
        Dim sCode As String
        If sMessage = "" Then
            sCode = "$('#divMessage').html('').hide();"
        Else
            sCode = "$('#divMessage').html('" & sMessage & "');$('#divMessage').show();"
            If bAutoHide Then
                sCode += "$('#divMessage').delay(6000).fadeOut('slow');"
            End If
        End If
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(500), sCode, True)
    End Sub

    ''' <summary>
    ''' True disables salutation, name and address; False enables them. Edit mode and SelectPatient
    ''' lock them, and the add path unlocks them.
    ''' </summary>
    Private Sub ControlLock(ByVal Disabled As Boolean)
        cmbSalutation.Enabled = Not Disabled
        txtFirstName.Disabled = Disabled
        txtAddress.Disabled = Disabled
    End Sub

    ''' <summary>
    ''' Case-insensitive pattern check on the email text. ValidatePage calls it only when the email
    ''' box is not blank.
    ''' </summary>
    Public Function IsEmail([email] As String) As Boolean
        ' A Static local is built on the first call and reused on later calls through the same
        ' page instance.
        Static emailRegex As New System.Text.RegularExpressions.Regex("^[_a-z0-9-]+(.[a-z0-9-]+)@[a-z0-9-]+(.[a-z0-9-]+)*(.[a-z]{2,4})$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return emailRegex.IsMatch([email])
    End Function

    Protected Function SetRowColor(sRowType As String) As Color

        ' "R" maps to light yellow; every other value maps to white.
        Return IIf(sRowType = "R", Color.LightYellow, Color.White)
    End Function

    ''' <summary>
    ''' Column index 4 of AppHistoryGrid holds the status text. Rows reading "Reserved" get their
    ''' first five cells tinted, and column 4 is made visible on every row. Errors are logged and
    ''' not rethrown, so callers continue.
    ''' </summary>
    Public Sub BindGridColor()

        Try

            For intLoop As Integer = 0 To AppHistoryGrid.Rows.Count - 1
                If AppHistoryGrid.Rows(intLoop).Cells(4).Text.Trim = "Reserved" Then
                    AppHistoryGrid.Rows(intLoop).Cells(0).BackColor = System.Drawing.Color.LightGoldenrodYellow
                    AppHistoryGrid.Rows(intLoop).Cells(1).BackColor = System.Drawing.Color.LightGoldenrodYellow
                    AppHistoryGrid.Rows(intLoop).Cells(2).BackColor = System.Drawing.Color.LightGoldenrodYellow
                    AppHistoryGrid.Rows(intLoop).Cells(3).BackColor = System.Drawing.Color.LightGoldenrodYellow
                    AppHistoryGrid.Rows(intLoop).Cells(4).BackColor = System.Drawing.Color.LightGoldenrodYellow
                End If
                AppHistoryGrid.Rows(intLoop).Cells(4).Visible = True

            Next

            ' HeaderRow is only created when the grid has bound rows, hence the row-count check.
            If AppHistoryGrid.Rows.Count > 0 Then
                AppHistoryGrid.HeaderRow.Cells(4).Visible = True
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Binds the reference hospital and doctor lists and puts a blank item with value "0" at index
    ''' 0 of each. SaveAppoinment copies a selection only when its index is above 0, and edit mode
    ''' selects "0" to mean none.
    ''' </summary>
    Private Sub LoadComboboxes()
        Dim _dtComboSource As New DataTable
        Dim _PhysioBLL As New PhysioBLL
        _dtComboSource = _PhysioBLL.GetReferenceHospitals
        cmbRefHospital.DataSource = _dtComboSource
        cmbRefHospital.DataTextField = "RHC_DESC"
        cmbRefHospital.DataValueField = "RH_CODE"
        cmbRefHospital.DataBind()
        cmbRefHospital.Items.Insert(0, New ListItem("", "0"))
        _dtComboSource = _PhysioBLL.GetReferenceDoctors
        cmbRefDoctor.DataSource = _dtComboSource
        cmbRefDoctor.DataTextField = "DOC_NAME"
        cmbRefDoctor.DataValueField = "DO_CODE"
        cmbRefDoctor.DataBind()
        cmbRefDoctor.Items.Insert(0, New ListItem("", "0"))
    End Sub

    ''' <summary>
    ''' Does nothing unless ValidatePage passes. It fills _DialDTO from the form, hidden fields,
    ''' labels and session. It adjusts the mark and confirm remarks from the visit status,
    ''' optionally updates contact details, then saves. A save with CopyMode "X" also cancels the
    ''' source booking. On success the parent dialog is closed.
    ''' </summary>
    Sub SaveAppoinment()

        Dim Patient As New PatientDto
        Dim _criteria As New Criteria
        Dim _PatientBLL As New PatientBLL
        If ValidatePage() Then
            Try
                With _DialDTO

                    If txtPatientId.Value = "" Then
                        'no over ride
                    Else
                        .PT_NO = txtPatientId.Value
                    End If

                    ' The first patient returned for PT_NO supplies the stored address below.
                    _criteria.Add("PtNo", "=", _DialDTO.PT_NO.Trim, "")
                    Patient = _PatientBLL.Retrieve(_criteria)(0)

                    .EQ_CODE = hdnMachineCode.Value
                    .EQ_TYPE_CODE = hdnEqTypeCode.Value

                    If cmbRefDoctor.SelectedIndex > 0 Then
                        .DBC_REFDOCODE = cmbRefDoctor.SelectedValue.Trim
                    End If

                    If cmbRefHospital.SelectedIndex > 0 Then
                        .RH_CODE = cmbRefHospital.SelectedValue
                    End If

                    .DBC_PTNAME = txtFirstName.Value

                    Dim aryAddress() As String
                    ' Used only when no patient record was found. "A, B, C" gives ADD1 "A" and
                    ' ADD2 " B"; a third part is dropped, and one part alone leaves both address
                    ' fields untouched.
                    aryAddress = txtAddress.Value.Split(",")

                    If Patient IsNot Nothing Then

                        .DBC_PTADD1 = Patient.PrAdd1
                        .DBC_PTADD2 = Patient.PrAdd2
                    ElseIf aryAddress IsNot Nothing And aryAddress.Length > 1 Then

                        .DBC_PTADD1 = aryAddress(0)
                        .DBC_PTADD2 = aryAddress(1)

                    End If

                    ' Date of birth and the three age parts are taken from the text boxes as they
                    ' stand, whether filled by Page_Load, by SelectPatient or by the user.
                    _genFun.ConvertToDate(txtDOB.Value, .DBD_PTDOB, "dd/MM/yyyy")
                    .DBN_PTDAYAGE = txtAgeDays.Value
                    .DBN_PTMONTHAGE = txtAgeMonths.Value
                    .DBN_PTYEARAGE = txtAgeYears.Value

                    .DBC_PTSEX = DdlGender.SelectedValue()
                    .DBC_PTMOBILE = txtMobile.Value
                    .DBC_PTEMAIL = txtEmail.Value
                    .DV_SLNO = Hid_DV_SLNO.Value.Trim()
                    .DBC_REMARKS = txtRemarks.Value
                    ' The salutation code comes from the combo; ValidatePage has already ruled out
                    ' the placeholder.
                    .SA_CODE = cmbSalutation.SelectedValue


                    If chkConfirm.Checked Then
                        .DBC_CONFIRM = "Y" ' Confirm:yes
                        ' Confirmation remarks are kept only when the confirm box is checked and
                        ' cleared otherwise. The visit-status check below can still replace them.
                        .DBC_CONFIRMREMARKS = txtconfirmationremarks.Value
                    Else
                        .DBC_CONFIRM = "N" 'Confirm:no
                        .DBC_CONFIRMREMARKS = String.Empty
                    End If
                    Dim strAppStartTime, strAppEndTime, strAppOldEndTime As String
                    ' Date and times are joined into one text and parsed as "dd/MM/yyyy HH:mm". A
                    ' label date of "dd/MM/yyyy" plus "09:30" gives "dd/MM/yyyy 09:30".
                    strAppStartTime = lblAppDate.InnerText & " " & lblAppStartTime.InnerText
                    strAppEndTime = lblAppDate.InnerText & " " & cmbSlotTimeTo.SelectedItem.Text
                    _genFun.ConvertToDate(lblAppDate.InnerText, .DBD_BOOKDATE, "dd/MM/yyyy")
                    _genFun.ConvertToDate(strAppStartTime, .DBD_BOOKFRMTIME, "dd/MM/yyyy HH:mm")
                    _genFun.ConvertToTime(strAppEndTime, .DBD_BOOKTOTIME, "dd/MM/yyyy HH:mm")
                    ' User and hospital codes come from session; CheckSession ran earlier in the
                    ' request.
                    .UserCode = Session("UserCode")
                    .EditMode = hdnMode.Value
                    .MultiHospitalCode = Session("HoCode").ToString()
                    ' In add mode hidoldtotime is empty, so only the date and a trailing space are
                    ' parsed for OldToTime.
                    strAppOldEndTime = lblAppDate.InnerText & " " & hidoldtotime.Value
                    _genFun.ConvertToDate(strAppOldEndTime, .OldToTime, "dd/MM/yyyy HH:mm")
                    ' With AppSerial present, the save targets that serial; the cut branch below
                    ' reuses the same serial for the cancel.
                    If Request("AppSerial") <> "" AndAlso Request("AppSerial") IsNot Nothing Then
                        .DBN_SLNO = Request("AppSerial").Trim()
                    End If

                    Dim DtDialVisits As DataTable
                    Dim SaveResult As Object
                    Dim bCancelled As Boolean

                    DtDialVisits = _DialBLL.GetDialysisVisits(Hid_DV_SLNO.Value, "")

                    If DtDialVisits.Rows.Count > 0 Then
                        ' A visit with status "A" sets DBC_MARK to "N" when From is "P" and to "Y"
                        ' when From is absent; other From values leave it unchanged. Both this
                        ' branch and DVC_CONFIRM = "Y" replace the confirm remarks with a fixed
                        ' text.
                        If DtDialVisits.Rows(0).Item("DVC_STATUS") = "A" Then

                            If Not IsNothing(Request("From")) Then

                                If Request("From") = "P" Then

                                    .DBC_MARK = "N"
                                End If

                            Else

                                .DBC_MARK = "Y"
                            End If
                            .DBC_CONFIRMREMARKS = "Confirmed At The Time Of Appointment"

                        ElseIf DtDialVisits.Rows(0).Item("DVC_CONFIRM") = "Y" Then
                            .DBC_CONFIRMREMARKS = "Confirmed At The Time Of Appointment"
                        End If
                    End If

                    'update contact number here
                    If chkupdcontact.Checked = True Then
                        ' Contact details are updated before the booking is saved. A failure here
                        ' only shows an error; the save still goes ahead.
                        If Not _DialBLL.UpdateContactInfo(_DialDTO) Then
                            _genFun.RunScript(Me, "ShowError('Error','Error on updating contact info')", False)
                        End If
                    End If

                    If ChkEmergency.Checked = True Then
                        ' Only a checked box sets the mark; an unchecked box leaves whatever value
                        ' the DTO already holds.
                        .DBC_EMERGENCYMARK = "Y"
                    End If

                    SaveResult = _DialBLL.SaveDialBooking(_DialDTO)
                    ' The business layer reports success with the exact string "Success"; any
                    ' other value is shown to the user as the error text.
                    If SaveResult = "Success" Then

                        ' CopyMode "X" moves a booking. After the new booking is saved, the same
                        ' DTO is marked cancelled and pointed at the source serial, then passed to
                        ' the cancel call.
                        If Not Request("CopyMode") Is Nothing AndAlso Request("CopyMode") = "X" Then
                            .DBC_BOOKCANCEL = "Y"
                            .DBN_SLNO = Request("AppSerial").Trim
                            .DBC_REMARKS = "Cancelled From Cut operation"
                            bCancelled = _DialBLL.CancelAppoinmentShedule(_DialDTO)
                            If Not bCancelled Then
                                _genFun.RunScript(Me, "ShowError('Error','Saved, but the appointment that was cut is not cancelled')", False)
                                ' If the cancel fails, the success message and dialog close are
                                ' skipped; the Finally block still restores the panels.
                                Exit Sub
                            End If

                        End If
                        _genFun.RunScript(Me, "ShowError('Info','Data saved successfully')", False)
                        ' Closes the host page's #AppointmentDiv dialog, which this page is shown
                        ' inside.
                        _genFun.RunScript(Me, "window.parent.$('#AppointmentDiv').dialog('close');", False)
                    Else
                        _genFun.RunScript(Me, "ShowError('Error','" + SaveResult + "')", False)

                    End If

                End With
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & "", ex, "", "")
                _genFun.RunScript(Me, "ShowError('Error','Failed to Save Appointment Details.')", False)
            Finally

                ' Runs after every validated save attempt, successful or not, so the correct panel
                ' stays visible after the postback.
                DivDisplay()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Checks title, name, mobile and then the optional email, in that order. The first failure
    ''' shows a warning, focuses the field, restores the panels and returns False.
    ''' </summary>
    Function ValidatePage() As Boolean

        If cmbSalutation.SelectedIndex = 0 Then
            _genFun.RunScript(Me, "ShowError('Warning','Please select title')", False)
            ' The salutation may have been locked by ControlLock, so it is re-enabled to let the
            ' user pick a title.
            cmbSalutation.Enabled = True
            cmbSalutation.Focus()
            DivDisplay()
            Return False
        End If

        If txtFirstName.Value.Trim.ToUpper.Length = 0 Then
            _genFun.RunScript(Me, "ShowError('Warning','Please enter patient name')", False)
            txtFirstName.Focus()
            DivDisplay()
            Return False
        End If

        If txtMobile.Value.Trim.ToUpper.Length = 0 Then
            _genFun.RunScript(Me, "ShowError('Warning','Please enter mobile number')", False)
            txtMobile.Focus()
            DivDisplay()
            Return False
        End If

        If txtEmail.Value.Trim() <> "" Then
            If IsEmail(txtEmail.Value) = False Then
                _genFun.RunScript(Me, "ShowError('Warning','Please enter a valid email ID')", False)
                txtEmail.Focus()
                DivDisplay()
                Return False


            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' Searches patients with appointments or visits on the requested date and binds grdDialList.
    ''' Errors, including the invalid date-of-birth exception thrown below, are caught here and
    ''' logged, leaving the grid as it was.
    ''' </summary>
    Private Sub FillSheduleList()
        Dim lblAppointmentStatus As Label
        Dim dtDialySheduleList As DataTable
        Dim WhereClause As String
        Dim _PatientBLL As PatientBLL

        Try
            Dim selectedAppDate As DateTime

            dtDialySheduleList = New DataTable
            WhereClause = ""
            _PatientBLL = New PatientBLL
            _genFun.CheckSession()
            Dim nRowCount As Integer

            ' The Date query parameter must parse as dd/MM/yyyy; otherwise a warning is shown and
            ' nothing is searched.
            If Not _genFun.ConvertToDate(Request("Date"), selectedAppDate, "dd/MM/yyyy") Then
                _genFun.RunScript(Me, "ShowError('Warning','Invalid date ')", False)
                DivDisplay()
                Exit Sub
            End If
            If txtSearchDOB.Value.Trim.Length > 0 Then
                Dim sDOB As DateTime
                If Not _genFun.ConvertToDate(txtSearchDOB.Value.Trim(), sDOB, "dd/MM/yyyy") Then
                    _genFun.RunScript(Me, "ShowError('Warning','Invalid date of birth ')", False)
                    DivDisplay()
                    Throw New Exception("Invalid date of birth entered")
                End If
                ' Each filter starts with " and ", so fragments can be chained in any combination;
                ' Trim only removes the leading space before the list is passed on.
                WhereClause = WhereClause & " and P.PTD_DOB=to_date('" & sDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "

            End If


            If txtSearchFullName.Value.Trim.Length > 0 Then
                ' Name filter is a contains match on the upper-cased text. Embedded single quotes
                ' are doubled.
                WhereClause = WhereClause & " and P.PTC_PTNAME like '%" & txtSearchFullName.Value.Trim.ToUpper().Replace("'", "''") & "%' "
            End If
            If txtSearchGender.Value.Trim.Length > 0 Then
                WhereClause = WhereClause & " and P.PTC_SEX='" & txtSearchGender.Value.Trim.ToUpper().Replace("'", "''") & "'"
            End If
            If txtSearchMobile.Value.Trim.Length > 0 Then
                WhereClause = WhereClause & " and P.PTC_MOBILE='" & txtSearchMobile.Value.Trim.ToUpper().Replace("'", "''") & "'"
            End If
            If txtSearchPatientID.Value.Trim.Length > 0 Then
                ' The typed patient ID is normalised by PatientNumberConvert and written back into
                ' the search box before it is used as an exact match.
                txtSearchPatientID.Value = _PatientBLL.PatientNumberConvert(txtSearchPatientID.Value.Trim())
                WhereClause = WhereClause & " and D.PT_NO='" & txtSearchPatientID.Value.Trim.ToUpper().Replace("'", "''") & "' "
            End If
            ' Always appended, so the clause is never empty and visits with status 'D' are always
            ' excluded.
            WhereClause = WhereClause + " AND D.DVC_STATUS<>'D' "

            dtDialySheduleList = _DialBLL.GetAllDialysisPatientsWithAppoinment(selectedAppDate, WhereClause.Trim())
            If dtDialySheduleList.Rows.Count > 0 Then
                grdDialList.DataSource = dtDialySheduleList
                grdDialList.DataBind()

                With grdDialList
                    For nRowCount = 0 To .Rows.Count - 1
                        ' Each row's lblAppStatus template label showing "Taken" or "Cancelled"
                        ' gets the completed legend style.
                        lblAppointmentStatus = .Rows(nRowCount).FindControl("lblAppStatus")
                        If lblAppointmentStatus.Text = "Taken" Or lblAppointmentStatus.Text = "Cancelled" Then
                            lblAppointmentStatus.Attributes("class") = "Completed Legend LGShadow"
                        End If
                    Next
                End With
            Else
                ' With no rows, the grid is cleared and the client-side #infodiv notice is shown.
                grdDialList.DataSource = Nothing
                grdDialList.DataBind()
                _genFun.RunScript(Me, "$('#infodiv').show();", True)

            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns a visit serial into a filled form. It rebinds the combos, reads the visit, loads the
    ''' patient by the visit's PT_NO and copies name, contact, address, age, gender and type into
    ''' the form. It then binds the history, locks identity fields, switches panels and shows any
    ''' patient message.
    ''' </summary>
    Public Sub SelectPatient(visitSlNo As String)
        Dim _PatientBLL As New PatientBLL
        Dim _criteria As New Criteria
        Dim _dtSalutation As DataTable
        Dim dtAppHistory As New DataTable
        Dim dtPatientType As New DataTable
        Dim _DialBLL As New DialysisBLL
        Dim Patient As New PatientDto
        Dim _genFun As New GenFunction
        Dim _PhysioBLL As New PhysioBLL
        Dim dtDialVisit As New DataTable

        Try
            LoadComboboxes()
            ' _criteria is still empty here, so every salutation is bound, not only the active
            ' ones Page_Load shows.
            _dtSalutation = _Salutation.RetrieveAsDt(_criteria)

            cmbSalutation.DataSource = _dtSalutation
            cmbSalutation.DataTextField = "SaAlias"
            cmbSalutation.DataValueField = "SaCode"
            cmbSalutation.DataBind()
            cmbSalutation.Items.Insert(0, New ListItem("--Select--", 0))
            dtDialVisit = _DialBLL.GetDialysisVisits(visitSlNo, "")

            ' An unknown visit serial stops here with a warning and leaves the form unfilled.
            If dtDialVisit.Rows.Count <= 0 Then
                _genFun.RunScript(Me, "ShowError('Warning','No visit found ')", False)
                Exit Sub
            End If
            ' A visit with status "A" pre-ticks the confirm box.
            If dtDialVisit.Rows(0).Item("DVC_STATUS") = "A" Then
                chkConfirm.Checked = True
            End If
            Hid_DV_SLNO.Value = visitSlNo
            _criteria.Add("PtNo", "=", dtDialVisit.Rows(0).Item("PT_NO"), "")
            Patient = _PatientBLL.Retrieve(_criteria)(0)

            AppContentDiv.Visible = False
            AppContentDiv.Style("Display") = "block"
            SearchListDiv.Visible = True
            SearchListDiv.Style("Display") = "none"
            txtFirstName.Value = Patient.PtFullName
            txtMobile.Value = Patient.PtMobile
            txtEmail.Value = Patient.PtEmail
            txtPatientId.Value = Patient.PtNo
            lblPatientID.InnerText = "Patient ID: " + Patient.PtNo
            txtPatientId.Value = Patient.PtNo

            If Patient.PatientType.Trim.Length > 0 Then
                dtPatientType = _PatientBLL.GetPatientType("", Patient.PatientType)
                If Not IsNothing(dtPatientType) Then
                    lblPatientType.InnerText = dtPatientType.Rows(0).Item("PTC_DESC").ToString
                End If

            Else
                lblPatientType.InnerText = ""
            End If

            lblPatientID.Visible = True
            cmbSalutation.SelectedValue = Patient.SalutationCode

            Dim sAddress As String
            sAddress = ""
            If Patient.PtAddress1.Trim.Length > 0 Then
                sAddress = Patient.PtAddress1.Trim()
            End If
            If Patient.PtAddress2.Trim.Length > 0 Then
                If sAddress.Length > 0 Then
                    sAddress = sAddress & ", " & Patient.PtAddress2.Trim
                Else
                    sAddress = Patient.PtAddress2.Trim
                End If
            End If
            If Patient.PtAddress3.Trim.Length > 0 Then
                If sAddress.Length > 0 Then
                    sAddress = sAddress & ", " & Patient.PtAddress3.Trim
                Else
                    sAddress = Patient.PtAddress3.Trim
                End If
            End If
            If Patient.PtAddress4.Trim.Length > 0 Then
                If sAddress.Length > 0 Then
                    sAddress = sAddress & ", " & Patient.PtAddress4.Trim
                Else
                    sAddress = Patient.PtAddress4.Trim
                End If
            End If
            txtAddress.Value = sAddress

            txtDOB.Value = Patient.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

            ' Same years/months/days calculation as the edit path in Page_Load.
            Dim DOB As DateTime = If(IsDBNull(Patient.PtDOB), DateTime.Today, Patient.PtDOB)
            If DateDiff(DateInterval.Day, DOB, Date.Today) <> 0 Then

                Dim recentYear = DateDiff(DateInterval.Year, DOB, Date.Today)
                Dim recentMonth = DateDiff(DateInterval.Month, DOB.AddYears(recentYear), Date.Today)
                If DOB.AddYears(recentYear).AddMonths(recentMonth) > Date.Today Then recentMonth = recentMonth - 1

                'It may happen that months are negative
                'In this case we need to make adjustments
                If (recentMonth < 0) Then
                    recentYear = recentYear - 1
                    recentMonth = 12 + recentMonth
                End If

                Dim recentDay = DateDiff(DateInterval.Day, DOB.AddYears(recentYear).AddMonths(recentMonth), Date.Today)
                txtAgeDays.Value = recentDay.ToString()
                txtAgeMonths.Value = recentMonth.ToString()
                txtAgeYears.Value = recentYear.ToString()
            End If

            DdlGender.SelectedValue = Patient.PtGender

            If Patient.PtNo.Trim.Length > 0 Then
                Dim chkdate As Date
                _genFun.ConvertToDate(lblAppDate.InnerText, chkdate, "dd/MM/yyyy")
                ' History is fetched relative to the appointment date shown in lblAppDate. This
                ' path uses PhysioBLL, whereas Page_Load's edit path uses DialysisBLL.
                dtAppHistory = _PhysioBLL.GetMachineAppointmentHistory(Patient.PtNo, chkdate, 500, False)

                AppHistoryGrid.DataSource = dtAppHistory
                AppHistoryGrid.DataBind()
                BindGridColor()
                If dtAppHistory.Rows.Count > 0 Then
                    AppHistoryDiv.Visible = True
                Else
                    AppHistoryDiv.Visible = False
                End If

            Else
                AppHistoryDiv.Visible = False
            End If

            ' Both server visibility and inline display style are set. Earlier lines in this
            ' method set them the other way, and the last assignment wins.
            ControlLock(True)
            AppSearch.Visible = False
            AppSearch.Style("Display") = "none"
            SearchListDiv.Visible = False
            SearchListDiv.Style("Display") = "none"
            AppContentDiv.Visible = True
            AppContentDiv.Style("Display") = "block"

            Dim msg As String

            If Patient.PtNo.Trim.Length > 0 Then
                spnupdcont.Visible = True
                msg = ""
                ' When the call returns True with a non-empty message, the save button is hidden
                ' and only Close is offered. When it returns False with a message, saving stays
                ' available and OK is offered. The message is HTML-encoded and then
                ' JavaScript-encoded before it goes into the script.
                If _PatientBLL.GetPatientMessage(Patient.PtNo.Trim, msg) Then
                    If msg.Trim.Length > 0 Then
                        btnSaveAppointment.Visible = False
                        RunScript("$('#divPMessage').html('" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(StrConv(msg, VbStrConv.ProperCase))) & "');")
                        RunScript("$('#divPatientMessage').show();")
                        RunScript("$('#btnMsgOK').hide();")
                        RunScript("$('#btnMsgClose').show();")
                        RunScript("$('#btnMsgClose').focus();")
                    End If
                Else
                    If msg.Trim.Length > 0 Then
                        btnSaveAppointment.Visible = True
                        RunScript("$('#divPMessage').html('" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(StrConv(msg, VbStrConv.ProperCase))) & "').show();")
                        RunScript("$('#divPatientMessage').show();")
                        RunScript("$('#btnMsgOK').show();")
                        RunScript("$('#btnMsgClose').hide();")
                        RunScript("$('#btnMsgOK').focus();")
                    End If
                End If
            End If

            ' lblPatientID now has text, so DivDisplay shows the form panel.
            DivDisplay()

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & "", ex, "", "")
            _genFun.RunScript(Me, "ShowError('Error','Something Wrong Happens ')", False)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the "SelectItem" command from a search row. The visit serial is saved for the
    ''' confirm postback, then the patient is checked for existing bookings on the appointment date.
    ''' </summary>
    Protected Sub grdDialList_RowCommand(sender As Object, e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grdDialList.RowCommand
        Dim dtDialVisit As New DataTable
        Dim dtduplication As New DataTable
        If e.CommandName = "SelectItem" Then
            hdnVisitSlNo.Value = e.CommandArgument
            dtDialVisit = _DialBLL.GetDialysisVisits(e.CommandArgument, "")

            If dtDialVisit.Rows.Count <= 0 Then
                _genFun.RunScript(Me, "ShowError('Warning','No visit found ')", False)
                Exit Sub
            End If
            Dim chkDate As Date
            _genFun.ConvertToDate(lblAppDate.InnerText, chkDate, "dd/MM/yyyy")
            Dim dialbll As New DialysisBLL
            dtduplication = dialbll.CheckAppointmentDuplication(dtDialVisit.Rows(0).Item("PT_NO"), chkDate)

            If dtduplication.Rows.Count <> 0 Then
                Dim eqname As String = ""
                ' Builds the list of machines already booked for the patient. One row gives its
                ' name as it is. For several rows, each name not already contained in the text is
                ' put in front with a comma: rows A, B, A give "A," and then "B,A,".
                For i As Integer = 0 To dtduplication.Rows.Count - 1


                    If dtduplication.Rows.Count = 1 Then
                        eqname = dtduplication.Rows(i).Item("EQ_NAME")
                    Else
                        If eqname.Contains(dtduplication.Rows(i).Item("EQ_NAME")) = False Then


                            eqname = dtduplication.Rows(i).Item("EQ_NAME") & "," & eqname
                        End If
                    End If
                Next
                lblMachine.InnerText = eqname


                ' The client-side confirm is expected to post back through
                ' btnConfirmAppDuplication, which then continues with the saved visit serial.
                _genFun.RunScript(Me, "ConfirmAppDuplication();", True)
            Else

                SelectPatient(e.CommandArgument)
            End If

        End If
    End Sub

    Protected Sub btnConfirmAppDuplication_ServerClick(sender As Object, e As System.EventArgs) Handles btnConfirmAppDuplication.ServerClick
        ' Continues the selection interrupted by the duplicate warning, using the visit serial
        ' kept in hdnVisitSlNo.
        SelectPatient(hdnVisitSlNo.Value)
    End Sub
End Class
