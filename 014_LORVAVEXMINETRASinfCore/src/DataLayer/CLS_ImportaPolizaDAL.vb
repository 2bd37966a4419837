' Supports póliza imports. It reads rows from an import table whose name is resolved from a book
' name the caller supplies, optionally limited to one date. It checks ePoliza, or a póliza table
' the caller names, for entries that already exist, and it loads the account equivalence catalogue
' through CLS_MAESTRA. Every query runs on [GLOBAL].CONFIG.SystemConnectionString and requires
' num_doc > 0, so soft-deleted rows are skipped.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer
Public Class CLS_ImportaPolizaDAL
#Region "Constante"
    Public Const BookName As String = "eImportaPoliza"
    Public Const HeaderTableName As String = "eImportaPoliza"
#End Region

#Region "GETS"
    ''' <summary>
    ''' The table comes from the caller's book name, so this method can read any book whose header
    ''' table has a num_doc column.
    ''' </summary>
    Public Shared Function GetRowsPolicyImport(ByVal bookNameImportacion As String) As DataTable
        Try
            Dim TableName As String = Functions.GetHeaderTableName(bookNameImportacion, [GLOBAL].CONFIG.SystemConnectionString)
            Dim sSql As String = ""

            sSql = "Select * FROM " + TableName
            sSql += " WHERE num_doc > 0;"
            GetRowsPolicyImport = SqlHelper.ExecuteDatatable(sSql, [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_ImportaPolizaDAL.GetRowsPolicyImport: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function

    Public Shared Function GetRowsPolicyImport(ByVal bookNameImportacion As String, ByVal fechaImportacion As Date) As DataTable
        Try
            Dim TableName As String = Functions.GetHeaderTableName(bookNameImportacion, [GLOBAL].CONFIG.SystemConnectionString)
            Dim sSql As String = ""

            sSql = "Select * FROM " + TableName
            ' The date is inserted as a quoted month/day/year string, so the server has to read it
            ' month first; any time of day in fechaImportacion is dropped by the format.
            sSql += " WHERE Fecha= '" + Format(fechaImportacion, "MM/dd/yyyy") + "'"
            sSql += " AND num_doc > 0;"
            GetRowsPolicyImport = SqlHelper.ExecuteDatatable(sSql, [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_ImportaPolizaDAL.GetRowsPolicyImport: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function

    ''' <summary>
    ''' Matches live ePoliza rows on document type, number and supplier together; an empty table
    ''' means no live row has that combination.
    ''' </summary>
    Public Shared Function Existe_DocumentoEnPolizas(ByVal TipoDoc As Integer, ByVal NoDoc As Integer, ByVal IdSupplier As Integer) As DataTable
        Try
            Dim sSql As String = ""

            sSql = "SELECT * FROM ePoliza"
            sSql += " WHERE INV_TipoDoc=" & TipoDoc & " AND INV_NoDoc=" & NoDoc & " AND INV_IdSupplier=" & IdSupplier
            sSql += " AND num_Doc >0"
            Existe_DocumentoEnPolizas = SqlHelper.ExecuteDatatable(sSql, [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_ImportaPolizaDAL.Existe_DocumentoEnPolizas: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function


    ''' <summary>
    ''' Returns the FolioPoliza of the first live row for the import process and date, or 0 when
    ''' there is none. A missing table name raises an exception, which the Catch wraps.
    ''' </summary>
    Public Shared Function Existe_PolizaImportada(ByVal IdProcesoImportacion As Integer, ByVal FechaPoliza As Date, ByVal PolizaTableName As String) As Integer
        Dim ExisteRegistro As Integer = 0
        Try
            Dim dtDatos As DataTable = Nothing
            Dim sSql As String = ""
            If Not String.IsNullOrEmpty(PolizaTableName) Then
                sSql = "SELECT * FROM " + PolizaTableName
                sSql += " WHERE IdProcesoImportacion=" & IdProcesoImportacion
                sSql += " AND FechaPoliza= '" + Format(FechaPoliza, "MM/dd/yyyy") + "'"
                sSql += " AND num_Doc >0"
                dtDatos = SqlHelper.ExecuteDatatable(sSql, [GLOBAL].CONFIG.SystemConnectionString)
                If dtDatos IsNot Nothing AndAlso dtDatos.Rows.Count > 0 Then
                    ' The trimmed text is converted implicitly to Integer; a non-numeric folio
                    ' makes that conversion throw, and the error is reported through the Catch.
                    ExisteRegistro = dtDatos.Rows(0)("FolioPoliza").ToString.Trim
                End If
            Else
                Throw New Exception("No recibí nombre de Tabla de Pólizas")
            End If
            Return ExisteRegistro
        Catch ex As Exception
            Dim StrError As String
            StrError = String.Format("CLS_ImportaPolizaDAL.Existe_PolizaImportada: {0}", ex.Message)
            Console.WriteLine(StrError)
            Throw New Exception(StrError)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty table, when CLS_MAESTRA cannot resolve the eCuentaEquivalencia
    ''' header table. Only four columns of live rows are read.
    ''' </summary>
    Public Shared Function GetCuentaEquivalenciaTable() As DataTable
        Dim sSql As String
        Dim dtTable As DataTable = Nothing
        Try
            Dim TableName As String
            Dim GestorMaestra As New CLS_MAESTRA

            TableName = GestorMaestra.GetHeaderTableName("eCuentaEquivalencia")

            If Not String.IsNullOrEmpty(TableName) Then
                sSql = String.Format("select NUM_DOC,CveCtaContable,Descripcion,EquivalenciaERP from {0} where (NUM_DOC>0);", TableName)
                dtTable = SqlHelper.ExecuteDatatable(sSql, [GLOBAL].CONFIG.SystemConnectionString)
            End If

            Return dtTable
        Catch ex As Exception
            ' Unlike the other methods here, this Catch adds no prefix and writes nothing to the
            ' console; Throw ex rethrows the same object with its stack trace reset to this point.
            Throw ex
        End Try
    End Function

#End Region

End Class
End Namespace
