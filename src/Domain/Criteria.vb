Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Conditions on a DTO's properties (field, operator, value, and the word that joins it to the one before: AND when empty).</summary>
    Public Class Criteria
        Friend ReadOnly Items As New List(Of Object())

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Sub Add(ByVal sField As String, ByVal sOperator As String, ByVal oValue As Object, ByVal sJoin As String)
            Items.Add({sField, sOperator, oValue, sJoin})
        End Sub
    End Class
End Namespace
