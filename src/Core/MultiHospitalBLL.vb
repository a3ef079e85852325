Namespace Cylaza.Mediware.CAS.Core
    Public Class MultiHospitalBLL
        Public Function RetrieveAsDt(ByVal _Criteria As Criteria) As DataTable
            ' WHERE is added only when the criteria hold a value, so empty criteria return every
            ' row, with mh_name renamed MultiHospitalName.
            Return DataAccess.GetDataTable("SELECT mh_code, mh_name AS MultiHospitalName FROM multi_hospital" & If(_Criteria.Values.Count > 0, " WHERE " & _Criteria.WhereClause, ""), _Criteria.Values.ToArray())
        End Function
    End Class
End Namespace
