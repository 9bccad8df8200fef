Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Formats patient numbers and looks up patients, patient types and booking messages. Retrieve
    ''' builds its filter from a Criteria through WhereOf and the Columns map.
    ''' </summary>
    Public Class PatientBLL
        ''' <summary>
        ''' The Criteria field names that Retrieve accepts, mapped to patient columns. Any other
        ''' field name makes WhereOf throw.
        ''' </summary>
        Private Shared ReadOnly Columns As New Dictionary(Of String, String) From {{"PtNo", "pt_no"}}

        ''' <summary>A typed patient ID in its stored form: digits padded with zeros to ten places, letters upper case.</summary>
        Public Function PatientNumberConvert(ByVal sPtNo As String) As String
            ' "103" becomes "0000000103". Numeric text of ten or more characters, and any text
            ' that is not numeric, is only upper-cased, so "p103" becomes "P103".
            If IsNumeric(sPtNo) AndAlso sPtNo.Length < 10 Then Return sPtNo.PadLeft(10, "0"c)
            Return sPtNo.ToUpper()
        End Function

        ''' <summary>The patient (PT_NO, PTC_PTNAME, PTCODE), or Nothing.</summary>
        Public Function GetPatientById(ByVal sPtNo As String, ByVal sPtName As String, ByVal sMobile As String, ByVal sDOB As String, ByVal sGender As String) As DataTable
            ' Returns Nothing rather than an empty table when no patient has that number.
            Dim dt As DataTable = GetTable("SELECT pt_no, ptc_ptname, ptcode FROM patient WHERE pt_no = @p0", sPtNo)
            Return If(dt.Rows.Count > 0, dt, Nothing)
        End Function

        ''' <summary>The patient type (PTC_DESC) of the code, or of the patient; Nothing when there is none.</summary>
        Public Function GetPatientType(ByVal sPtNo As String, ByVal sTypeCode As String) As DataTable
            ' The values bind as @p0 = sPtNo and @p1 = sTypeCode. A row matches either the given
            ' code or the patient's own type code, so up to two rows can come back.
            Dim dt As DataTable = GetTable("SELECT ptcode, ptc_desc FROM patient_type WHERE ptcode = @p1 OR ptcode = (SELECT ptcode FROM patient WHERE pt_no = @p0)", sPtNo, sTypeCode)
            Return If(dt.Rows.Count > 0, dt, Nothing)
        End Function

        Public Function Retrieve(ByVal _criteria As Criteria) As List(Of PatientDto)
            Dim args As New List(Of Object)
            Dim sWhere As String = WhereOf(_criteria, Columns, args)
            Dim list As New List(Of PatientDto)
            ' sWhere is empty when the Criteria has no items, which gives every patient in pt_no
            ' order.
            For Each dr As DataRow In GetTable("SELECT * FROM patient" & sWhere & " ORDER BY pt_no", args.ToArray()).Rows
                Dim Patient As New PatientDto With {
                    .PtNo = dr("pt_no").ToString, .SalutationCode = dr("sa_code").ToString, .PtFullName = dr("ptc_ptname").ToString,
                    .PtGender = dr("ptc_sex").ToString, .PtMobile = dr("ptc_mobile").ToString, .PtEmail = dr("ptc_email").ToString,
                    .PtAddress1 = dr("ptc_add1").ToString, .PtAddress2 = dr("ptc_add2").ToString, .PtAddress3 = dr("ptc_add3").ToString,
                    .PtAddress4 = dr("ptc_add4").ToString, .PrAdd1 = dr("ptc_add1").ToString, .PrAdd2 = dr("ptc_add2").ToString,
                    .PatientType = dr("ptcode").ToString}
                ' A NULL birth date leaves PtDOB at the DateTime default.
                If Not IsDBNull(dr("ptd_dob")) Then Patient.PtDOB = dr("ptd_dob")
                list.Add(Patient)
            Next
            Return list
        End Function

        ''' <summary>The patient's message in sMessage; True when it blocks booking.</summary>
        Public Function GetPatientMessage(ByVal sPtNo As String, ByRef sMessage As String) As Boolean
            Dim dt As DataTable = GetTable("SELECT ptc_message, ptc_msgblock FROM patient WHERE pt_no = @p0", sPtNo)
            ' When no patient matches, sMessage keeps the value the caller passed in, and booking
            ' is not blocked.
            If dt.Rows.Count = 0 Then Return False
            sMessage = dt.Rows(0).Item("ptc_message").ToString
            ' Only the exact text Y blocks booking. A NULL reads as an empty string and does not
            ' block.
            Return dt.Rows(0).Item("ptc_msgblock").ToString = "Y"
        End Function
    End Class
End Namespace
