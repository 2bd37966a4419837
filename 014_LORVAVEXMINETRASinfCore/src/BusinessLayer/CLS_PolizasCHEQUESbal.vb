' Forwards invoice-payable queries to the data layer: one overload filters by account, process
' month, process year and cut-off date, the other by account only.
Namespace BusinessLayer
Public Class CLS_PolizasCHEQUESbal

    Public Function GetFacturasPorPagar(ByVal CveCtaContable As String, ByVal MesProceso As String, ByVal AnioProceso As String, ByVal FhaCorte As DateTime) As DataTable

        'Ejecuto y Retorno la consulta;
        Return DataLayer.CLS_PolizasCHEQUESdal.GetFacturasPorPagar(CveCtaContable, MesProceso, AnioProceso, FhaCorte)

    End Function

    Public Function GetFacturasPorPagar(ByVal CveCtaContable As String) As DataTable

        'Ejecuto y Retorno la consulta;
        Return DataLayer.CLS_PolizasCHEQUESdal.GetFacturasPorPagar(CveCtaContable)

    End Function

End Class
End Namespace
