' Runs the Balanza report stored procedures against the system connection string. Each method puts
' month and year, plus any fixed or caller-given options, into a Hashtable keyed by parameter
' name, and returns the procedure's result set. The methods keep no state and can be called in any
' order. The two BalanzaDeComprobacionAgrupSAT overloads call different procedures.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess

Namespace DataLayer

Public Class CLS_SaldoDAL
    Public Const BookName As String = "eSaldo"
    Public Const HeaderTableName As String = "eSaldo"

#Region " Methods "

    Public Function BalanzaDeComprobacion(ByVal Mes As Integer, ByVal Anio As Integer) As DataTable
        Dim params As New Hashtable
        params.Add("@MES", Mes)
        params.Add("@ANIO", Anio)
        ' Fixed defaults are an empty account, department 0 and level 0, and empty strings for
        ' both the grouping option and the zero-removal option, so every call sends the same
        ' option set.
        params.Add("@CUENTACONTABLE", "")
        params.Add("@DEPTO", 0)
        params.Add("@NIVEL", 0)
        params.Add("@AGRUPAR_COLECTIVAS", "")
        params.Add("@QUITAR_CEROS", "")

        Return SqlHelper.GetTableFromStoredProcedure("usp_RPT_CXCBALANZADECOMPROBACION", params, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Function

    Public Function BalanzaDeComprobacionCierre(ByVal Mes As Integer, ByVal Anio As Integer) As DataTable
        Dim params As New Hashtable
        params.Add("@MES", Mes)
        params.Add("@ANIO", Anio)
        Return SqlHelper.GetTableFromStoredProcedure("usp_RPT_CXCBALANZADECOMPROBACIONCIERRE", params, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Function

    Public Function BalanzaDeComprobacionAgrupSAT(ByVal Mes As Integer, ByVal Anio As Integer) As DataTable
        Dim params As New Hashtable
        params.Add("@MES", Mes)
        params.Add("@ANIO", Anio)
        params.Add("@CUENTACONTABLE", "")
        params.Add("@DEPTO", 0)
        Return SqlHelper.GetTableFromStoredProcedure("usp_RPT_cxcBalanzaAgrupadaSAT", params, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Function

    Public Function BalanzaDeComprobacionAgrupxNivSAT(ByVal Mes As Integer, ByVal Anio As Integer, ByVal Nivel As Integer) As DataTable
        Dim params As New Hashtable
        params.Add("@MES", Mes)
        params.Add("@ANIO", Anio)
        params.Add("@NIVEL", Nivel)
        Return SqlHelper.GetTableFromStoredProcedure("usp_RPT_CXCBALANZAAGRUPADASATSUMARIZADANIVELX", params, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Function

    Public Function BalanzaDeComprobacionAgrupSAT(ByVal Mes As Integer, ByVal Anio As Integer, ByVal OmitirColectivas As String) As DataTable
        Dim params As New Hashtable
        params.Add("@MES", Mes)
        params.Add("@ANIO", Anio)
        params.Add("@CUENTACONTABLE", "")
        params.Add("@DEPTO", 0)
        params.Add("@AGRUPAR_COLECTIVAS", OmitirColectivas)
        Return SqlHelper.GetTableFromStoredProcedure("usp_RPT_cxcBalanzaAgrupadaSAT2", params, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Function
#End Region

End Class

End Namespace
