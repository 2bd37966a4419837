' Installs database objects: a function, an index on ePoliza, and stored procedures whose SQL
' comes from embedded resources. The function and index are created only when a lookup finds them
' absent. The procedures are dropped when present and then recreated on every call, so the
' resource text becomes the live definition. Apart from SystemConnectionString the methods share
' no state and can run in any order.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG
Imports System.Data
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer

Public Class CLS__ScriptsSINFdal

#Region "ScriptsSINF"

    Public Sub ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO()
        Try
            Dim strSQL As String
            Dim dt As DataTable

            dt = Nothing
            ' The script runs only when this returns zero rows; a Nothing result runs nothing.
            strSQL = "Select name From sysobjects Where name = 'fnt_SaldoInicial_CveCtaContable_ESALDO'"
            dt = SqlHelper.ExecuteDatatable(strSQL, SystemConnectionString)

            If (Not dt Is Nothing AndAlso dt.Rows.Count = 0) Then
                Dim strArchivo As String = My.Resources.fnt_SaldoInicial_CveCtaContable_ESALDO
                SqlHelper.ExecuteNonQuery(strArchivo, SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsSINFdal.ExecuteScript_fnt_SaldoInicial_CveCtaContable_ESALDO: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    Public Sub Execute_createIndex_Poliza_CveCtaContableNumReferencia()
        Try
            Dim strSQL As String
            Dim dt As DataTable

            dt = Nothing
            strSQL = "EXECUTE sp_helpindex N'ePoliza'"
            dt = SqlHelper.ExecuteDatatable(strSQL, SystemConnectionString)
            ' The index is created when ePoliza has no index yet or none is named
            ' CveCtaContable_NumReferencia.
            If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
                ' sp_helpindex returns one row per existing index. The index is created only when
                ' no row has exactly this name, so calling again does nothing.
                Dim rowArray() As DataRow = dt.Select("index_Name = 'CveCtaContable_NumReferencia'")
                If (Not rowArray Is Nothing AndAlso rowArray.Count = 0) Then

                    strSQL = "CREATE INDEX CveCtaContable_NumReferencia ON ePoliza (CveCtaContable,NumReferencia)"
                    SqlHelper.ExecuteNonQuery(strSQL, SystemConnectionString)
                End If
            Else
                SqlHelper.ExecuteNonQuery("CREATE INDEX CveCtaContable_NumReferencia ON ePoliza (CveCtaContable,NumReferencia)", SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsSINFdal.Execute_createIndex_Poliza_CveCtaContableNumReferencia: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    ''' <summary>
    ''' This method has no Try block, so drop or create failures reach the caller unwrapped.
    ''' </summary>
    Public Sub CreateStoredProcedures()
        ' Valida si existe y si es así elimínalo
        If SqlHelper.StoreProcedureExists("usp_SINF_ActualizaNivelesCuenta") Then
            SqlHelper.DropProcedure("usp_SINF_ActualizaNivelesCuenta")
        End If

        Dim strSQL As String = My.Resources.usp_SINF_ActualizaNivelesCuenta
        SqlHelper.ExecuteNonQuery(strSQL, SystemConnectionString)
    End Sub

        Public Sub CreateStoredProcedureGeneraEdosCta()
        ' Valida si existe y si es así elimínalo
        If SqlHelper.StoreProcedureExists("SP_CXC_GENERAEDOSCTA ") Then
            SqlHelper.DropProcedure("SP_CXC_GENERAEDOSCTA ")
        End If
        Dim strSQL As String = My.Resources.SP_CXC_GENERAEDOSCTA
        ' The logical names are turned into the real header table names. Every occurrence of the
        ' case-sensitive placeholders ECLIENT, then ECONFIGGRAL, is replaced in the script before
        ' it runs.
        Dim eClient As String = Functions.GetHeaderTableName("eClient", SystemConnectionString) 'Nombre de Tabla Encabezado
        Dim eConfigGral As String = Functions.GetHeaderTableName("eConfigGral", SystemConnectionString) 'Nombre de Tabla Encabezado
        strSQL = strSQL.Replace("ECLIENT", eClient)
        strSQL = strSQL.Replace("ECONFIGGRAL", eConfigGral)
        SqlHelper.ExecuteNonQuery(strSQL, SystemConnectionString)

    End Sub

    #End Region

End Class
End Namespace
