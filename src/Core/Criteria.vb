Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Conditions for a look-up: each Add joins "Field Operator value" to the previous ones with Joiner (AND when empty); values go as parameters.</summary>
    Public Class Criteria
        Public ReadOnly Property WhereClause As String = ""
        Public ReadOnly Property Values As New List(Of Object)

        Public Sub Clear()
            _WhereClause = ""
            Values.Clear()
        End Sub

        Public Sub Add(ByVal Field As String, ByVal [Operator] As String, ByVal Value As Object, ByVal Joiner As String)
            If Values.Count > 0 Then _WhereClause &= " " & If(Joiner = "", "AND", Joiner) & " "
            _WhereClause &= Field & " " & [Operator] & " @p" & Values.Count
            Values.Add(Value)
        End Sub
    End Class
End Namespace
