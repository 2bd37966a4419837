' Passes straight through to the data layer's cxc_ObtenProductosSinCuenta and returns its
' DataTable as it comes.
Imports System.Data
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Public Class CLS__Productos

#Region "Methods"

    Public Shared Function cxc_ObtenProductosSinCuenta() As DataTable
        Return DataLayer.CLS__Productos.cxc_ObtenProductosSinCuenta()
    End Function

#End Region

End Class
