' Reads rows of the ePoliza header table that match one account code, policy number and reference
' series, and returns them as a DataTable to the caller.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer

Public Class CLS_PolizaDAL

    Public Const BookName As String = "ePoliza"
    Public Const HeaderTableName As String = "ePoliza"

#Region "Shared Methods"
    ''' <summary>
    ''' Returns the matching CveCtaContable, Cargo and Credito rows one by one; no sum is computed
    ''' in this query.
    ''' </summary>
    Public Shared Function GetTotalIVA(ByVal CveCtaIva As String, ByVal num_poliza As String, ByVal serieReferencia As String) As DataTable

        Try

            Dim tableName As String
            Dim strSqlCmd As String

            tableName = HeaderTableName
            ' Each value goes into a quoted SQL literal after its single quotes are doubled, so
            ' A'B becomes A''B; only rows with num_doc above zero are returned.
            strSqlCmd = "Select CveCtaContable,Cargo,Credito FROM " & tableName & " WHERE CveCtaContable='" & Replace(CveCtaIva, "'", "''") & "' and NumPoliza='" & Replace(num_poliza, "'", "''") & "' and SerieReferencia='" & Replace(serieReferencia, "'", "''") & "'" & " and num_doc" & " > 0" & ";"
            Return SqlHelper.ExecuteDatatable(strSqlCmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS_PolizaDAL.GetTotalIVA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try

    End Function
#End Region


End Class

End Namespace
