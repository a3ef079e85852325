Namespace Cylaza.Mediware.CAS.Core
    Public Class SettingsBLL
        Public Function GetFinancialYear(ByVal OnDate As Date) As String
            ' BETWEEN includes both ends, so a date on fy_start or fy_end belongs to that year; a
            ' date outside every range gives "".
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT fy_code FROM financial_year WHERE @p0 BETWEEN fy_start AND fy_end", OnDate)
            Return If(dt.Rows.Count > 0, CStr(dt.Rows(0)("fy_code")), "")
        End Function
    End Class
End Namespace
