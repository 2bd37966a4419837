' Reads and soft-deletes rows of the back-office configuration book. Each call looks up the
' physical table from BookName through Functions.GetHeaderTableName. Readers see only rows with
' num_doc above zero. GetEntityObject() takes the one with the highest num_doc and hands it to the
' DataRow overload, which copies the non-null columns onto a CLS_ConfigBackOffice_ConfigInfo.
' Delete hides rows by negating num_doc, which drops them out of both readers. Each failure is
' written to the console and rethrown as a new exception that carries only the prefixed message.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA

Namespace DataLayer
Public Class CLS_ConfigBackOffice_ConfigDAL
    ''' <summary>
    ''' Key given to Functions.GetHeaderTableName to find the table, so every method here works on
    ''' whatever table this name resolves to.
    ''' </summary>
    Public Const BookName As String = "BackOffice_Config"
    Private m_ConnectionString As String
    Public Property ConnectionString As String
        Get
            Return m_ConnectionString
        End Get
        Set(value As String)
            m_ConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' Copies the global system connection string only when a config exists and the string is
    ''' non-empty; otherwise ConnectionString stays Nothing. The shared methods here read
    ''' [GLOBAL].CONFIG.SystemConnectionString on every call, so this property does not affect them.
    ''' </summary>
    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub


    ''' <summary>
    ''' Returns only the two catalogue columns of the active rows. These rows lack the other twelve
    ''' mapped columns, so they cannot be fed to GetEntityObject(Row).
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable
        Try
            Dim TableName As String = Functions.GetHeaderTableName(CLS_ConfigBackOffice_ConfigDAL.BookName, [GLOBAL].CONFIG.SystemConnectionString)
            Dim sqlQuery As String = String.Format("Select BkCatMesesFormu, BkCatEmpresas FROM {0} WHERE num_doc > 0;", TableName)

            Dim dtx As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sqlQuery, [GLOBAL].CONFIG.SystemConnectionString)
            Return dtx
        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try
    End Function
    ''' <summary>
    ''' Treats the book as holding one current configuration: among the active rows the largest
    ''' num_doc wins, so rows 3, 7 and -9 give row 7. No active row gives a fresh object with
    ''' default values rather than Nothing. A missing table name throws, and the catch rethrows it
    ''' with the method prefix.
    ''' </summary>
    Public Shared Function GetEntityObject() As CLS_ConfigBackOffice_ConfigInfo
        Dim objResult As CLS_ConfigBackOffice_ConfigInfo = Nothing
        Try

            Dim TableName As String = Functions.GetHeaderTableName(CLS_ConfigBackOffice_ConfigDAL.BookName)
            If Not String.IsNullOrEmpty(TableName) Then
                Dim sqlQuery As String = String.Format("select top 1 * from {0} where num_doc > 0 order by num_doc desc", TableName)
                Dim dtx As DataTable = SQLDisconectedSchema.ExecuteDatatable(sqlQuery, [GLOBAL].CONFIG.SystemConnectionString)

                If dtx IsNot Nothing AndAlso dtx.Rows.Count > 0 Then

                    Return GetEntityObject(dtx.Rows(0))
                Else
                    Return New CLS_ConfigBackOffice_ConfigInfo()
                End If
            Else
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", CLS_ConfigBackOffice_ConfigDAL.BookName))
            End If

        Catch ex As System.Exception
            Dim Message As String = String.Format("BackOfficeCore.Classes.DataLayer.CLS_BackOfficeConfig_DAO.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Fills a new info object column by column, and a DBNull column leaves that property at its
    ''' default. The row must carry all thirteen columns, because indexing a missing name throws.
    ''' Each Object value is converted to the property type at run time, so a type mismatch also
    ''' ends in the wrapped exception.
    ''' </summary>
    Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfigBackOffice_ConfigInfo
        Try
            If Row IsNot Nothing Then
                Dim ConfiguracionBackOfficeObj As New CLS_ConfigBackOffice_ConfigInfo()

                With ConfiguracionBackOfficeObj
                    If Not IsDBNull(Row("BkCatMesesFormu")) Then .BkCatMesesFormu = Row("BkCatMesesFormu")
                    If Not IsDBNull(Row("BkCatEmpresas")) Then .BkCatempresas = Row("BkCatEmpresas")
                    If Not IsDBNull(Row("CodNumPlantilla")) Then .CodNumPlantilla = Row("CodNumPlantilla")
                    If Not IsDBNull(Row("BkCatUENS")) Then .BkCatUENS = Row("BkCatUENS")
                    If Not IsDBNull(Row("BkTendenciasTem")) Then .BktendenciasTem = Row("BkTendenciasTem")
                    If Not IsDBNull(Row("BkCatCompara")) Then .BkCatcompara = Row("BkCatCompara")
                    If Not IsDBNull(Row("idDashbordMenuT")) Then .idDashbordMenuT = Row("idDashbordMenuT")
                    If Not IsDBNull(Row("idDashbordMnSuc")) Then .idDashbordMnSuc = Row("idDashbordMnSuc")
                    If Not IsDBNull(Row("ctaestadhabdisp")) Then .ctaestadhabdisp = Row("ctaestadhabdisp")
                    If Not IsDBNull(Row("ctaestadhabocup")) Then .ctaestadhabocup = Row("ctaestadhabocup")
                    If Not IsDBNull(Row("bktmpVariation")) Then .bktmpvariation = Row("bktmpVariation")
                    If Not IsDBNull(Row("idDashMnConsej")) Then .idDashMnconsej = Row("idDashMnConsej")

                    If Not IsDBNull(Row("ctasEstadistic")) Then .ctasEstadistic = Row("ctasEstadistic")

                End With
                Return ConfiguracionBackOfficeObj
            Else
                Throw New System.Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try

    End Function

    ''' <summary>
    ''' idProceso is matched against the Cuenta column. When the table name comes back empty no
    ''' statement runs and the function returns Integer's default of 0, the same value as when no
    ''' row matched.
    ''' </summary>
    Public Shared Function Delete(ByVal idProceso As Integer) As Integer
        Try

            Dim TableName As String = Functions.GetHeaderTableName(CLS_ConfigBackOffice_ConfigDAL.BookName)
            If Not String.IsNullOrEmpty(TableName) Then
                ' Soft delete: negating num_doc hides the row from every reader here, since they
                ' all filter on num_doc > 0. For example, 42 becomes -42. A second call on the
                ' same row leaves it at -42, and a row with num_doc 0 stays 0. The scalar
                ' returned is the count of rows touched.
                Dim sqlQuery As String = String.Format("UPDATE {0} SET num_doc = (num_Doc * -1) WHERE {1} = {2} AND num_doc > 0; select @@RowCount;", TableName, "Cuenta", idProceso)
                Return PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sqlQuery, [GLOBAL].CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("CLS_ConfigBackOffice_ConfigDAL.Delete: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try
    End Function

End Class
End Namespace
