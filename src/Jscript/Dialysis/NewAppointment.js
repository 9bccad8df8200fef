// Client script of Dialysis/NewAppointment.aspx. It loads before jQuery, so nothing here runs at load time;
// what touches the page waits for the document ($(fn)), since scripts of a full postback run before the form's controls.

function keyOf(e) {
    return e.which || e.keyCode;
}

// Text boxes: no quotes or angle brackets.
function ValidAlphabet(e) {
    var key = keyOf(e);
    return key < 32 || "'\"<>`".indexOf(String.fromCharCode(key)) < 0;
}

// Phone numbers: digits and +.
function numPlusOnly(e) {
    var key = keyOf(e);
    return key < 32 || /[0-9+]/.test(String.fromCharCode(key));
}

function NumbersOnly(e) {
    var key = keyOf(e);
    return key < 32 || /[0-9]/.test(String.fromCharCode(key));
}

// The reference doctor and hospital lists can be chosen only while the reference box is ticked.
function ChangeDisable(chk) {
    $(function () {
        var on = $('#chkreference').is(':checked');
        $('#cmbRefDoctor, #cmbRefHospital').prop('disabled', !on);
    });
}

// The confirmation remarks box shows while the confirmation box is ticked.
function showreftxt() {
    $(function () {
        $('#txtconfirmationremarks').toggle($('#chkConfirm').is(':checked'));
    });
}

function ShowRemarksPopup(chk) {
    showreftxt();
    if (chk.checked) {
        $('#txtconfirmationremarks').focus();
    }
}

function ShowError(kind, message) {
    $(function () {
        var color = kind == 'Info' ? '#2a7a2a' : kind == 'Warning' ? '#b36b00' : '#c00';
        $('#divMessage').stop(true, true).text(kind + ': ' + message).css('color', color).show();
    });
}

function ConfirmAppDuplication() {
    var text = $.trim($('#divConfirmAppDuplication').text().replace(/\s+/g, ' '));
    if (confirm(text)) {
        $('#btnConfirmAppDuplication').click();
    }
}

function Datepicker() {
    $('#txtSearchDOB').datepicker({
        dateFormat: 'dd/mm/yy', changeMonth: true, changeYear: true, yearRange: '-110:+0', maxDate: 0,
        beforeShow: function () { $('#ui-datepicker-div').addClass('myPatientclass'); }
    });
}

// ASP.NET AJAX calls pageLoad after the page loads and after each partial postback, which renders the search box anew.
// A server button of type submit posts back by its onclick (__doPostBack); its default, submitting the form, would post back again.
function pageLoad() {
    Datepicker();
    showreftxt();
    ChangeDisable($('#chkreference'));
    $('button[type=submit]').off('click.postback').on('click.postback', function (e) { e.preventDefault(); });
}
