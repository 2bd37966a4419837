' Stores print rules in the book named by m_BookNamePrefix. Each rule has one header row holding
' its name, printer, template, copies, order and priority, plus detail rows of field name/value
' pairs that share its num_doc. Reads look up the real header and detail table names through
' CLS_MAESTRA on every call, query those tables, and map the rows into CLS_RuleInfo objects
' through GetHeaderInfo and GetDetailInfo. Writes flatten a CLS_RuleInfo into CLS_FieldValues
' lists and pass them to Functions.InsertinBook or Functions.UpdateinBook. GetPrintRule runs its
' queries on CONFIG.SystemConnectionString, while the list methods use the inherited
' ConnectionString.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums

Public Class CLS_PrintRuleDAO
    Inherits CLS_BaseDataObject
    ''' <summary>
    ''' Book key that CLS_MAESTRA resolves to the header and detail table names, and that
    ''' InsertinBook and UpdateinBook receive, so changing it points every method at another book.
    ''' </summary>
    Public Const m_BookNamePrefix As String = "eFact_PrintRules"

    ''' <summary>
    ''' Shared, so callers can read the book name without creating an instance.
    ''' </summary>
    Public Shared ReadOnly Property BookName
        Get
            Return m_BookNamePrefix
        End Get
    End Property

    ''' <summary>
    ''' Loads one rule by num_doc. The first header row fills the object, and every detail row with
    ''' the same num_doc becomes an entry in Rules. It returns Nothing when no header row matches,
    ''' even if detail rows exist. It throws when either table name cannot be resolved.
    ''' </summary>
    Public Function GetPrintRule(ByVal Id As Integer) As CLS_RuleInfo
        Dim l_RuleInfo As CLS_RuleInfo = Nothing
        Try
            Dim l_MaestraDataLayer As New CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            Dim l_HeaderTable As String = l_MaestraDataLayer.GetHeaderTableName(m_BookNamePrefix)
            Dim l_DetailTable As String = l_MaestraDataLayer.GetDetailTableName(m_BookNamePrefix)

            If (Not String.IsNullOrEmpty(l_HeaderTable)) AndAlso (Not String.IsNullOrEmpty(l_DetailTable)) Then
                Dim l_Sql As String = String.Format("Select * from {0} where num_doc = {1}", l_HeaderTable, Id)
                Dim l_Header = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(l_Sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                l_Sql = String.Format("Select * from {0} where num_doc = {1}", l_DetailTable, Id)
                Dim l_Detail = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(l_Sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                If (l_Header IsNot Nothing) AndAlso (l_Header.Rows.Count > 0) Then
                    l_RuleInfo = New CLS_RuleInfo
                    GetHeaderInfo(l_RuleInfo, l_Header.Rows(0))

                    If (l_Detail IsNot Nothing) AndAlso (l_Detail.Rows.Count > 0) Then
                        For Each l_Row As DataRow In l_Detail.Rows
                            Dim l_Detail2 As New CLS_RuleInfo.CLS_RuleFieldsInfo()
                            GetDetailInfo(l_Detail2, l_Row)
                            l_RuleInfo.Rules.Add(l_Detail2)
                        Next
                    End If
                End If
            Else
                ' This throw is caught by the Catch below, so the caller sees the message with the
                ' "CLS_PrintRuleDAO.GetPrintRule:" prefix, after it has been written to the
                ' console.
                Throw New Exception(String.Format("No fue posible encontrar la tablas del book {0}", m_BookNamePrefix))
            End If
        Catch ex As Exception
            Dim l_msg As String = String.Format("CLS_PrintRuleDAO.GetPrintRule: {0}", ex.Message)
            Console.WriteLine(l_msg)
            Throw New Exception(l_msg)
        End Try
        Return l_RuleInfo
    End Function

    ''' <summary>
    ''' Column names here must match those that GetHeaderInfo and GetDetailInfo read back. Detail
    ''' rows are built in the order of RuleInfo.Rules, and whatever Functions.InsertinBook returns
    ''' is passed through.
    ''' </summary>
    Public Function Insert(ByVal RuleInfo As CLS_RuleInfo) As Integer
        Try
            Dim l_FieldValues As New List(Of CLS_FieldValues)
            With RuleInfo
                l_FieldValues.Add(New CLS_FieldValues("RuleName", .Nombre, FieldType.stringType))
                l_FieldValues.Add(New CLS_FieldValues("PrinterName", .PrinterName, FieldType.stringType))
                l_FieldValues.Add(New CLS_FieldValues("TemplateId", .TemplateId, FieldType.numericType))
                l_FieldValues.Add(New CLS_FieldValues("Copies", .Copias, FieldType.numericType))
                l_FieldValues.Add(New CLS_FieldValues("OrderRule", .Orden, FieldType.numericType))
                l_FieldValues.Add(New CLS_FieldValues("Prioridad", .Prioridad, FieldType.numericType))
            End With

            Dim l_DetailRows As New List(Of List(Of CLS_FieldValues))
            For Each Rule As CLS_RuleInfo.CLS_RuleFieldsInfo In RuleInfo.Rules
                Dim l_RuleDetail As New List(Of CLS_FieldValues)
                With Rule
                    l_RuleDetail.Add(New CLS_FieldValues("FieldName", .RuleFieldName, FieldType.stringType))
                    l_RuleDetail.Add(New CLS_FieldValues("FieldValue", .RuleFieldValue, FieldType.stringType))
                End With
                l_DetailRows.Add(l_RuleDetail)
            Next
            Return Functions.InsertinBook(m_BookNamePrefix, l_FieldValues, l_DetailRows)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Builds the same header and detail lists as Insert, so a column renamed in one must be
    ''' renamed in both. RuleInfo.Id tells Functions.UpdateinBook which document to change.
    ''' </summary>
    Public Function Update(ByVal RuleInfo As CLS_RuleInfo) As Integer
        Try
            Dim l_FieldValues As New List(Of CLS_FieldValues)
            With RuleInfo
                l_FieldValues.Add(New CLS_FieldValues("RuleName", .Nombre, FieldType.stringType))
                l_FieldValues.Add(New CLS_FieldValues("PrinterName", .PrinterName, FieldType.stringType))
                l_FieldValues.Add(New CLS_FieldValues("TemplateId", .TemplateId, FieldType.numericType))
                l_FieldValues.Add(New CLS_FieldValues("Copies", .Copias, FieldType.numericType))
                l_FieldValues.Add(New CLS_FieldValues("OrderRule", .Orden, FieldType.numericType))
                l_FieldValues.Add(New CLS_FieldValues("Prioridad", .Prioridad, FieldType.numericType))
            End With

            Dim l_DetailRows As New List(Of List(Of CLS_FieldValues))
            For Each Rule As CLS_RuleInfo.CLS_RuleFieldsInfo In RuleInfo.Rules
                Dim l_RuleDetail As New List(Of CLS_FieldValues)
                With Rule
                    l_RuleDetail.Add(New CLS_FieldValues("FieldName", .RuleFieldName, FieldType.stringType))
                    l_RuleDetail.Add(New CLS_FieldValues("FieldValue", .RuleFieldValue, FieldType.stringType))
                End With
                l_DetailRows.Add(l_RuleDetail)
            Next

            Return Functions.UpdateinBook(m_BookNamePrefix, l_FieldValues, l_DetailRows, RuleInfo.Id)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function Delete(ByVal RuleInfo As CLS_RuleInfo) As Integer

    End Function

    ''' <summary>
    ''' Returns the raw header rows only, ordered by Prioridad, through the inherited
    ''' ExecuteDatatable. The num_doc&gt;0 filter leaves out rows numbered 0 or lower.
    ''' </summary>
    Public Function GetPrintRuleTable() As DataTable
        Dim l_sql As String, l_Result As DataTable
        Try
            Dim l_MaestraDataLayer As New CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            Dim l_HeaderTable As String = l_MaestraDataLayer.GetHeaderTableName(m_BookNamePrefix)
            l_sql = String.Format("select * from {0} where (num_doc>0) order by Prioridad;", l_HeaderTable)
            l_Result = ExecuteDatatable(l_sql, Nothing, Nothing)
        Catch ex As Exception
            Throw ex
        End Try
        Return l_Result
    End Function
    ''' <summary>
    ''' Reads all headers and all details in two queries, then matches details to each header in
    ''' memory instead of querying once per rule. The list follows Prioridad order. It returns
    ''' Nothing, not an empty list, when a table name is missing or no header rows exist. A header
    ''' with no details gives a rule whose Rules stays empty.
    ''' </summary>
    Public Function GetPrintRuleList() As List(Of CLS_RuleInfo)
        Dim l_result As List(Of CLS_RuleInfo) = Nothing
        Try
            Dim l_MaestraDataLayer As New CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            Dim l_HeaderTable As String = l_MaestraDataLayer.GetHeaderTableName(m_BookNamePrefix)
            Dim l_DetailTable As String = l_MaestraDataLayer.GetDetailTableName(m_BookNamePrefix)

            If (Not String.IsNullOrEmpty(l_HeaderTable)) AndAlso (Not String.IsNullOrEmpty(l_DetailTable)) Then
                Dim l_Sql As String = String.Format("select * from {0} where (NUM_DOC>0) order by Prioridad;", l_HeaderTable)
                Dim l_HeaderDataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(l_Sql, ConnectionString)
                l_Sql = String.Format("select * from {0} where (NUM_DOC>0);", l_DetailTable)
                Dim l_DetailDataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(l_Sql, ConnectionString)

                If (l_HeaderDataTable IsNot Nothing) AndAlso (l_HeaderDataTable.Rows.Count > 0) Then
                    l_result = New List(Of CLS_RuleInfo)
                    For Each row As DataRow In l_HeaderDataTable.Rows
                        Dim PrintRuleInfo As New CLS_RuleInfo
                        GetHeaderInfo(PrintRuleInfo, row)

                        ' Filters the detail rows already loaded; for example, a header with
                        ' num_doc 3 takes the rows whose num_doc = 3. An empty array means no
                        ' detail rows are added.
                        Dim l_DetailRows As DataRow() = l_DetailDataTable.Select(String.Format("num_doc = {0}", PrintRuleInfo.Id), "", DataViewRowState.CurrentRows)
                        If (l_DetailRows IsNot Nothing) AndAlso (l_DetailRows.Length > 0) Then
                            For Each l_Row As DataRow In l_DetailRows
                                Dim l_Detail2 As New CLS_RuleInfo.CLS_RuleFieldsInfo()
                                GetDetailInfo(l_Detail2, l_Row)
                                PrintRuleInfo.Rules.Add(l_Detail2)
                            Next
                        End If
                        l_result.Add(PrintRuleInfo)
                    Next
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return l_result
    End Function

    ''' <summary>
    ''' Writes into the CLS_RuleInfo the caller passes. Integer columns are set only when they are
    ''' not DBNull, and text columns become "" for DBNull through ToString. Of the text columns,
    ''' only RuleName is trimmed.
    ''' </summary>
    Private Sub GetHeaderInfo(ByVal RuleInfo As CLS_RuleInfo, ByVal Row As DataRow)
        Try
            If (Row IsNot Nothing) Then
                If (RuleInfo Is Nothing) Then RuleInfo = New CLS_RuleInfo
                With RuleInfo
                    If (Not IsDBNull(Row("num_doc"))) Then .Id = CType(Row("num_doc"), Integer)
                    If (Not IsDBNull(Row("Copies"))) Then .Copias = CType(Row("Copies"), Integer)
                    If (Not IsDBNull(Row("OrderRule"))) Then .Orden = CType(Row("OrderRule"), Integer)
                    .Nombre = Row("RuleName").ToString.Trim
                    .PrinterName = Row("PrinterName").ToString
                    .TemplateId = Row("TemplateId").ToString
                    If (Not IsDBNull(Row("Prioridad"))) Then .Prioridad = CType(Row("Prioridad"), Integer)
                End With
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta funcion.")
            End If
        Catch ex As Exception
            ' Errors are wrapped here and again by the calling method. A Nothing row read through
            ' GetPrintRule therefore reaches the caller as "CLS_PrintRuleDAO.GetPrintRule:
            ' CLS_PrintRuleDAO.GetHeaderInfo: …" and is written to the console twice.
            Dim l_msg As String = String.Format("CLS_PrintRuleDAO.GetHeaderInfo: {0}", ex.Message)
            Console.WriteLine(l_msg)
            Throw New Exception(l_msg)
        End Try
    End Sub
    ''' <summary>
    ''' Copies FieldName and FieldValue into the CLS_RuleFieldsInfo the caller passes, trimmed, with
    ''' DBNull becoming "". A Nothing row is reported and wrapped the same way as in GetHeaderInfo.
    ''' </summary>
    Private Sub GetDetailInfo(ByVal RuleDetail As CLS_RuleInfo.CLS_RuleFieldsInfo, ByVal Row As DataRow)
        Try
            If (Row IsNot Nothing) Then
                If (RuleDetail Is Nothing) Then RuleDetail = New CLS_RuleInfo.CLS_RuleFieldsInfo
                With RuleDetail
                    .RuleFieldName = Row("FieldName").ToString.Trim
                    .RuleFieldValue = Row("FieldValue").ToString.Trim
                End With
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
            End If
        Catch ex As Exception
            Dim l_msg As String = String.Format("CLS_PrintRuleDAO.GetDetailInfo: {0}", ex.Message)
            Console.WriteLine(l_msg)
            Throw New Exception(l_msg)
        End Try
    End Sub

End Class
