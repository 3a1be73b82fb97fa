' Returns today's smart-working in/out rows joined to entita on codice and maps them to Entita,
' giving one item per matching smartinout row.
Partial Public Class FunzioniHR

    Public Function GetDipSmartWorking() As List(Of Entita) Implements IPWHrFunction.GetDipSmartWorking
        Dim sSql As String = ""
        sSql = "select * from smartinout inout left join entita e on inout.codice = e.codice where (inout.codice is not null) and convert(date, orario) = convert(date, getdate())"
        Return LINQ.EseguiSelect(Of Entita)(sSql)
    End Function

End Class
