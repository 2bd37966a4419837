' Reads the back-office configuration book. The header table name is looked up from the book name,
' and then only live rows (num_doc > 0) are queried through the data-access helpers.
' GetEntityObject() picks the newest live row and hands it to the DataRow overload, which copies
' each non-null column into a CLS_ConfigBackOffice_ConfigInfo. Delete soft-deletes a row by
' negating its num_doc. All four methods are Shared and read the connection string from the global
' configuration. Each Catch logs to the console and rethrows a new Exception whose message starts
' with a method prefix.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer

    Public Class CLS_ConfigBackOffice_ConfigDAL
        Public Const BookName As String = "BackOffice_Config"
        Public Property ConnectionString As String

        ''' <summary>
        ''' ConnectionString stays Nothing unless the global configuration exists and holds a
        ''' non-empty system connection string; none of the Shared methods in this class read it.
        ''' </summary>
        Public Sub New()
            If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End Sub


        Public Shared Function GetSimpleHelpTable() As DataTable
            Try
                ' Unlike GetEntityObject and Delete, this lookup is given the connection string
                ' explicitly.
                Dim headerTable As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                ' Only these two columns come back, so rows from this table can't be passed to the
                ' DataRow overload of GetEntityObject, which reads thirteen columns.
                Dim strQuery As String = String.Format("Select BkCatMesesFormu, BkCatEmpresas FROM {0} WHERE num_doc > 0;", headerTable)
                Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strQuery, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.GetSimpleHelpTable: {0}", ex.Message)
                Console.WriteLine(msg)
                ' The new Exception carries only the prefixed message; the original exception is
                ' not attached as an inner exception, so its type and stack trace are lost to the
                ' caller.
                Throw New Exception(msg)
            End Try
        End Function

        Public Shared Function GetEntityObject() As CLS_ConfigBackOffice_ConfigInfo
            Dim BackOffice_ConfigInfo As CLS_ConfigBackOffice_ConfigInfo = Nothing
            Try
                Dim headerTable As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(headerTable) Then
                    ' Top 1 ordered by num_doc descending takes the live row with the largest
                    ' num_doc; with live rows 3, 7 and 12 and a deleted -15, row 12 is used.
                    Dim startupTable As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("select top 1 * from {0} where num_doc > 0 order by num_doc desc", headerTable), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                    If startupTable IsNot Nothing AndAlso startupTable.Rows.Count > 0 Then
                        BackOffice_ConfigInfo = GetEntityObject(startupTable.Rows(0))
                    Else
                        ' With no live row the caller gets a default-filled object rather than
                        ' Nothing.
                        BackOffice_ConfigInfo = New CLS_ConfigBackOffice_ConfigInfo
                    End If
                Else
                    ' Thrown inside the Try, so it reaches the Catch below and comes out behind
                    ' the method prefix.
                    Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("BackOfficeCore.Classes.DataLayer.CLS_BackOfficeConfig_DAO.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return BackOffice_ConfigInfo
        End Function

        ''' <summary>
        ''' A column is copied only when it is not DBNull, so a null leaves the property at the
        ''' value a new CLS_ConfigBackOffice_ConfigInfo starts with. The row must carry all thirteen
        ''' column names, because DataRow.Item throws for a name it doesn't have.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigBackOffice_ConfigInfo
            Try
                If Row IsNot Nothing Then
                    Dim BackOffice_ConfigInfo As New CLS_ConfigBackOffice_ConfigInfo
                    With BackOffice_ConfigInfo
                        If Not IsDBNull(Row.Item("BkCatMesesFormu")) Then .BkCatMesesFormu = CType(Row.Item("BkCatMesesFormu"), Integer)
                        If Not IsDBNull(Row.Item("BkCatEmpresas")) Then .BkCatempresas = CType(Row.Item("BkCatEmpresas"), Integer)
                        If Not IsDBNull(Row.Item("CodNumPlantilla")) Then .CodNumPlantilla = CType(Row.Item("CodNumPlantilla"), Integer)
                        If Not IsDBNull(Row.Item("BkCatUENS")) Then .BkCatUENS = CType(Row.Item("BkCatUENS"), Integer)
                        If Not IsDBNull(Row.Item("BkTendenciasTem")) Then .BktendenciasTem = CType(Row.Item("BkTendenciasTem"), Integer)
                        If Not IsDBNull(Row.Item("BkCatCompara")) Then .BkCatcompara = CType(Row.Item("BkCatCompara"), Integer)
                        If Not IsDBNull(Row.Item("idDashbordMenuT")) Then .idDashbordMenuT = CType(Row.Item("idDashbordMenuT"), Integer)
                        If Not IsDBNull(Row.Item("idDashbordMnSuc")) Then .idDashbordMnSuc = CType(Row.Item("idDashbordMnSuc"), Integer)
                        If Not IsDBNull(Row.Item("ctaestadhabdisp")) Then .ctaestadhabdisp = CType(Row.Item("ctaestadhabdisp"), Integer)
                        If Not IsDBNull(Row.Item("ctaestadhabocup")) Then .ctaestadhabocup = CType(Row.Item("ctaestadhabocup"), Integer)
                        If Not IsDBNull(Row.Item("bktmpVariation")) Then .bktmpvariation = CType(Row.Item("bktmpVariation"), Integer)
                        If Not IsDBNull(Row.Item("idDashMnConsej")) Then .idDashMnconsej = CType(Row.Item("idDashMnConsej"), Integer)
                        If Not IsDBNull(Row.Item("ctasEstadistic")) Then .ctasEstadistic = CType(Row.Item("ctasEstadistic"), String)
                    End With
                    Return BackOffice_ConfigInfo
                Else
                    ' A Nothing row throws here and is rewrapped by the Catch with the method
                    ' prefix.
                    Throw New Exception("No recibí el parámetro correctamente.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function


        ''' <summary>
        ''' Soft delete: num_doc is negated, so 12 becomes -12 and the row drops out of every
        ''' num_doc &gt; 0 query. A repeated call leaves it negative. Returns the number of
        ''' rows changed, or 0 when no header table name is found.
        ''' </summary>
        Public Shared Function Delete(ByVal idProceso As Integer) As Integer
            Try
                Dim headerTable As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(headerTable) Then
                    ' Because the WHERE also requires num_doc > 0, ABS(num_doc) equals num_doc for
                    ' every row it can match, so idProceso is compared with the record's own
                    ' num_doc; the trailing select returns the UPDATE's @@RowCount as the scalar.
                    Return CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", headerTable, "ABS(num_doc)", idProceso), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.Delete: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            ' Reached only when the header table name comes back empty.
            Return 0
        End Function


    End Class

End Namespace
