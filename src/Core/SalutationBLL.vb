Namespace Cylaza.Mediware.CAS.Core
    Public Class SalutationBLL
        ''' <summary>
        ''' Active is the only field a Criteria may name here.
        ''' </summary>
        Private Shared ReadOnly Columns As New Dictionary(Of String, String) From {{"Active", "active"}}

        Public Function RetrieveAsDt(ByVal _criteria As Criteria) As DataTable
            Dim args As New List(Of Object)
            Dim sWhere As String = WhereOf(_criteria, Columns, args)
            ' The quoted aliases keep their mixed case, so the result columns are SaCode and
            ' SaAlias.
            Return GetTable("SELECT sa_code AS ""SaCode"", sa_alias AS ""SaAlias"" FROM salutation" & sWhere & " ORDER BY sa_code", args.ToArray())
        End Function
    End Class
End Namespace
