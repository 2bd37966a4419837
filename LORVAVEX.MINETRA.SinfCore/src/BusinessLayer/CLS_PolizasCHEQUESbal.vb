Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace BusinessLayer


''' <summary>
''' A pass-through to CLS_PolizasCHEQUESdal with no logic of its own.
''' </summary>
Public Class CLS_PolizasCHEQUESbal

    ''' <summary>
    ''' This overload narrows the invoices by process month, year and cut-off date. The one-argument
    ''' overload takes only the account.
    ''' </summary>
    Public Function GetFacturasPorPagar(ByVal CveCtaContable As String, ByVal MesProceso As String, ByVal AnioProceso As String, ByVal FhaCorte As Date) As DataTable
        Return CLS_PolizasCHEQUESdal.GetFacturasPorPagar(CveCtaContable, MesProceso, AnioProceso, FhaCorte)
    End Function

    'devuelve todas las facturas de CxP-LIQ o PR-QN de una cta contable
    Public Function GetFacturasPorPagar(ByVal CveCtaContable As String) As DataTable
        Return CLS_PolizasCHEQUESdal.GetFacturasPorPagar(CveCtaContable)
    End Function

    'Devuelve un datatable con las clave de flujo (con los que se puede contabilizar pagos en BAJA) ya depuradas
    Public Function GetCvesFlujo() As DataTable
        Return CLS_PolizasCHEQUESdal.GetCvesFlujo
    End Function


End Class

End Namespace
