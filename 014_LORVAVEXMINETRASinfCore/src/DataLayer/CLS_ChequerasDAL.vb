' Reads and updates chequera configuration rows stored in the header table of the "cxpTab20" book.
' Every method first resolves the physical table name through GetHeaderTableName on the system
' connection, then builds SQL that keeps only rows with num_doc above zero. The two public
' GetChequeraInfo lookups fetch rows and pass the first row to the private DataRow overload, which
' copies its columns into a CLS_ChequeraInfo. Each catch writes a message prefixed with a method
' name to the console and throws a new Exception carrying that text.
Namespace DataLayer
Public Class CLS_ChequerasDAL

    ''' <summary>
    ''' BookName is the key passed to GetHeaderTableName. The table behind it is looked up on every
    ''' call, not cached.
    ''' </summary>
    Public Const BookName As String = "cxpTab20"
    Public Const SubSetName As String = "SubSet-CxP_ConfigChequera"

    ''' <summary>
    ''' Returns all rows whose num_doc is above zero, with every column, as they come back from
    ''' SqlHelper.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable
        Try
            Dim tableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Dim sql As String = String.Format("Select * FROM {0} WHERE num_doc > 0;", tableName)
            Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' With no As clause, the function returns Object, which is whatever ExecuteScalar yields for
    ''' the UPDATE. Passing an idChequera of 0 or less matches no rows, because of the num_doc &gt;
    ''' 0 filter.
    ''' </summary>
    Public Shared Function GrabaFolioCheque(ByVal NumCheque As Integer, ByVal CveCtaChequera As String, ByVal idChequera As Integer)
        Try
            Dim tableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Dim cveCuenta As Decimal
            ' Only a parsed number reaches the UPDATE text. For example, "1,120,501" parses under
            ' NumberStyles.Number and InvariantCulture to 1120501 and is written unquoted as
            ' 1120501. Text that does not parse, such as "A12", throws before any SQL is built.
            If Not Decimal.TryParse(CveCtaChequera, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, cveCuenta) Then
                Throw New Exception("La clave de la cuenta de chequera no es numérica.")
            End If
            Dim sql As String = ""
            sql = "UPDATE " & tableName
            sql &= " SET FolChe20 = " & NumCheque
            sql &= " WHERE CveCon20 = " & cveCuenta.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND num_Doc=" & idChequera
            sql = sql & " AND num_doc >0"
            Return PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' A null key becomes an empty string, and each single quote is doubled, so O'Brien is written
    ''' as 'O''Brien'. When several rows share the key, only the first row returned is mapped. When
    ''' no row matches, the result is Nothing.
    ''' </summary>
    Public Function GetChequeraInfo(ByVal CveCuentaChequera As String) As EntityObjects.CLS_ChequeraInfo
        Dim info As EntityObjects.CLS_ChequeraInfo = Nothing

        Try
            Dim tableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1} = '{2}' and num_doc > 0;", tableName, "CveCon20", If(CveCuentaChequera, "").Replace("'", "''"))
            Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                info = GetChequeraInfo(dt.Rows(0))
            End If

        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetChequeraInfo: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return info
    End Function

    ''' <summary>
    ''' Narrows the lookup to one num_doc. For example, with key "1120501" and idChequera 3, it
    ''' returns the row where CveCon20 = '1120501' and num_doc = 3. An idChequera of 0 or less
    ''' always gives Nothing.
    ''' </summary>
    Public Function GetChequeraInfo(ByVal CveCuentaChequera As String, ByVal idChequera As Integer) As EntityObjects.CLS_ChequeraInfo
        Dim info As EntityObjects.CLS_ChequeraInfo = Nothing

        Try
            Dim tableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1} = '{2}' AND {3} = {4} AND num_doc > 0;", tableName, "CveCon20", If(CveCuentaChequera, "").Replace("'", "''"), "num_doc", idChequera)
            Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                info = GetChequeraInfo(dt.Rows(0))
            End If

        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetChequeraInfo: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return info
    End Function

    ''' <summary>
    ''' Called with a DataRow, which selects this overload. Columns holding DBNull are skipped, so
    ''' those properties keep the defaults of a new CLS_ChequeraInfo. A non-null value that cannot
    ''' be converted, such as text in FolChe20, throws.
    ''' </summary>
    Private Function GetChequeraInfo(ByVal Row As DataRow) As EntityObjects.CLS_ChequeraInfo
        Try
            If Row IsNot Nothing Then
                Dim info As New EntityObjects.CLS_ChequeraInfo

                If Not IsDBNull(Row("num_doc")) Then info.Id = CInt(Row("num_doc"))
                If Not IsDBNull(Row("CveCon20")) Then info.CveCon20 = CStr(Row("CveCon20"))
                If Not IsDBNull(Row("NumCta20")) Then info.NumCta20 = CStr(Row("NumCta20"))
                If Not IsDBNull(Row("NomBan20")) Then info.NomBan20 = CStr(Row("NomBan20"))
                If Not IsDBNull(Row("FolChe20")) Then info.FolChe20 = CInt(Row("FolChe20"))
                If Not IsDBNull(Row("Sucurs20")) Then info.Sucurs20 = CStr(Row("Sucurs20"))
                If Not IsDBNull(Row("CveBusqDefault")) Then info.CveBusqDefault = CStr(Row("CveBusqDefault"))
                If Not IsDBNull(Row("idReportCheque")) Then info.idReportCheque = CInt(Row("idReportCheque"))
                If Not IsDBNull(Row("esTransferencia")) Then info.esTransferencia = CBool(Row("esTransferencia"))
                If Not IsDBNull(Row("TipoTransferencia")) Then info.TipoTransferencia = CStr(Row("TipoTransferencia"))
                Return info
            Else
                ' This exception is caught by the catch below and rethrown with the method prefix.
                ' If a public overload then catches it, the prefix is added a second time.
                Throw New Exception("No recibí el renglon para poder leer la información.")
            End If

        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetChequeraInfo: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function


End Class
End Namespace
