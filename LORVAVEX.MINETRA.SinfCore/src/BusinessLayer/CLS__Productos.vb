' Business-layer pass-through that returns the data layer's cxc_ObtenProductosSinCuenta DataTable
' unchanged, with no checks of its own.
Imports System.Data.SqlTypes
Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data

Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace BusinessLayer
Public Class CLS__Productos

    Public Shared Function cxc_ObtenProductosSinCuenta() As DataTable
        Return DataLayer.CLS__Productos.cxc_ObtenProductosSinCuenta()
    End Function

End Class
End Namespace
