' Stores and reads email template records in the eBOOK book "eFact_EmailCfg": sender name and
' address, subject, body, attachment and delivery flags, and a report id, keyed by operation type.
' Inserts and updates go through the eBOOK InsertinBook and UpdateinBook helpers as field lists.
' Reads, the sender-address update and schema changes instead send SQL text straight to the header
' table, whose name CLS_MAESTRA resolves from the book prefix. Every read maps rows through
' GetEntityObject, which indexes all ten template columns plus num_doc by name, so those columns
' must exist; CheckFields adds and retypes the ten. VerifyDefaultTemplatesCfg ties the parts
' together: it reads all voucher types and templates, inserts missing templates and rewrites old
' default bodies through Update.
Imports CFDLib
Imports MinetraLogic
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects

Namespace DataLayer
    Public Class CLS_MailTemplateDAO
        Inherits CLS_BaseDataObject
        ''' <summary>
        ''' The prefix is the one key every method shares: it names the book for the eBOOK helpers,
        ''' is passed to CLS_MAESTRA to look up the header table, and is matched against des_bloq in
        ''' CheckFields.
        ''' </summary>
        Const m_BookNamePrefix As String = "eFact_EmailCfg"
        ''' <summary>
        ''' Exposes the same constant through the type itself, so callers can name the book without
        ''' creating a DAO.
        ''' </summary>
        Public Shared ReadOnly Property BookName As String
            Get
                Return m_BookNamePrefix
            End Get
        End Property
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Booleans are stored as 1 or 0 in numeric fields, which are the values GetEntityObject
        ''' later tests for. No num_doc is sent, and whatever InsertinBook returns is passed back;
        ''' any exception is rethrown to the caller.
        ''' </summary>
        Public Function Insert(ByVal TemplateInfo As CLS_MailTemplateInfo) As Integer
            Dim functionReturnValue As Integer = 0
            Try
                Dim lstWhats As New List(Of CLS_FieldValues)

                lstWhats.Add(New CLS_FieldValues("OperationType", TemplateInfo.OperationType, ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("DisplayName", TemplateInfo.DisplayName, ModEnums.FieldType.Texto))
                lstWhats.Add(New CLS_FieldValues("Email", TemplateInfo.Email, ModEnums.FieldType.Texto))
                lstWhats.Add(New CLS_FieldValues("Subject", TemplateInfo.Subject, ModEnums.FieldType.Texto))
                lstWhats.Add(New CLS_FieldValues("Body", TemplateInfo.Body, ModEnums.FieldType.Texto))
                lstWhats.Add(New CLS_FieldValues("SendPdfFile", IIf(TemplateInfo.SendPdfFile, 1, 0), ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("SendXmlFile", IIf(TemplateInfo.SendXmlFile, 1, 0), ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("SendByWebService", IIf(TemplateInfo.SendByWebService, 1, 0), ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("SendByOutlook", IIf(TemplateInfo.SendByOutlook, 1, 0), ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("SendIdReport", TemplateInfo.SendIdReport, ModEnums.FieldType.Numero))

                functionReturnValue = CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(m_BookNamePrefix, lstWhats, Nothing)
            Catch ex As Exception
                Throw ex
            End Try
            Return functionReturnValue
        End Function

        ''' <summary>
        ''' Sends the same ten fields as Insert plus num_doc taken from TemplateInfo.Id, and passes
        ''' Id again to UpdateinBook to pick the row. When a column is added, keep this list,
        ''' Insert's list and CheckFields in step.
        ''' </summary>
        Public Function Update(ByVal TemplateInfo As CLS_MailTemplateInfo) As Integer
            Dim functionReturnValue As Integer = 0
            Try
                Dim lstWhats As New List(Of CLS_FieldValues)
                lstWhats.Add(New CLS_FieldValues("num_doc", TemplateInfo.Id, ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("OperationType", TemplateInfo.OperationType, ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("DisplayName", TemplateInfo.DisplayName, ModEnums.FieldType.Texto))
                lstWhats.Add(New CLS_FieldValues("Email", TemplateInfo.Email, ModEnums.FieldType.Texto))
                lstWhats.Add(New CLS_FieldValues("Subject", TemplateInfo.Subject, ModEnums.FieldType.Texto))
                lstWhats.Add(New CLS_FieldValues("Body", TemplateInfo.Body, ModEnums.FieldType.Texto))
                lstWhats.Add(New CLS_FieldValues("SendPdfFile", IIf(TemplateInfo.SendPdfFile, 1, 0), ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("SendXmlFile", IIf(TemplateInfo.SendXmlFile, 1, 0), ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("SendByWebService", IIf(TemplateInfo.SendByWebService, 1, 0), ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("SendByOutlook", IIf(TemplateInfo.SendByOutlook, 1, 0), ModEnums.FieldType.Numero))
                lstWhats.Add(New CLS_FieldValues("SendIdReport", TemplateInfo.SendIdReport, ModEnums.FieldType.Numero))

                functionReturnValue = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(m_BookNamePrefix, lstWhats, Nothing, TemplateInfo.Id)
            Catch ex As Exception
                Throw ex
            End Try
            Return functionReturnValue
        End Function

        ''' <summary>
        ''' Sets the sender address only on rows whose DisplayName is exactly 'Dalvatix'. Templates
        ''' with any other display name keep their address. The return value is always 0, since the
        ''' row count is never read.
        ''' </summary>
        Public Function UpdateReceptorEmail(ByVal Email As String) As Integer
            Dim strSQL As String
            Dim HdrTblName As String
            Dim i As Integer
            Try

                Dim cls_Maestra As New CLS_MAESTRA
                cls_Maestra.ConnectionString = ConnectionString
                HdrTblName = cls_Maestra.GetHeaderTableName(m_BookNamePrefix)
                ' Nothing becomes an empty string and each single quote is doubled, so a value
                ' such as a'b is written into the SQL literal as a''b.
                strSQL = String.Format("UPDATE {0} SET EMAIL = '{1}' WHERE DISPLAYNAME = 'Dalvatix'", HdrTblName, If(Email, "").Replace("'", "''"))

                SqlHelper.ExecuteScalar(strSQL, ConnectionString)
            Catch ex As Exception
                Throw ex
            End Try
            Return i
        End Function

        ''' <summary>
        ''' Text columns go through ToString.Trim, so a DBNull yields an empty string rather than
        ''' Nothing. Numeric columns are assigned only when not DBNull and otherwise keep the value
        ''' a new CLS_MailTemplateInfo starts with. Every column named here must exist in the row,
        ''' or the indexer throws.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_MailTemplateInfo
            Try
                If Not IsNothing(Row) Then
                    Dim tmpInfo As New CLS_MailTemplateInfo

                    With tmpInfo
                        .Body = Row("Body").ToString.Trim
                        .DisplayName = Row("DisplayName").ToString.Trim
                        .Email = Row("Email").ToString.Trim
                        If Not IsDBNull(Row("num_doc")) Then .Id = CInt(Row("num_doc").ToString.Trim())
                        If Not IsDBNull(Row("OperationType")) Then .OperationType = CInt(Row("OperationType").ToString.Trim())
                        If Not IsDBNull(Row("SendPdfFile")) Then
                            ' The two attachment flags are only ever cleared here. A stored 0 sets
                            ' False, while 1 or any other number leaves the starting value, so the
                            ' result for nonzero values depends on the object's initial state.
                            If Row("SendPdfFile") = 0 Then .SendPdfFile = False
                        End If
                        If Not IsDBNull(Row("SendXmlFile")) Then
                            If Row("SendXmlFile") = 0 Then .SendXmlFile = False
                        End If

                        .Subject = Row("Subject").ToString.Trim()

                        ' The delivery-channel flags work the other way: only an exact stored 1
                        ' sets True, while 0, 2 or DBNull leave the starting value.
                        If Not IsDBNull(Row("SendByWebService")) Then
                            If Row("SendByWebService") = 1 Then .SendByWebService = True
                        End If
                        If Not IsDBNull(Row("SendByOutlook")) Then
                            If Row("SendByOutlook") = 1 Then .SendByOutlook = True
                        End If
                        ' The value is converted through its text with CInt, so a fractional
                        ' stored value is rounded, with ties going to the even integer: 2.5 gives
                        ' 2 and 3.5 gives 4.
                        If Not IsDBNull(Row("SendIdReport")) Then .SendIdReport = CInt(Row("SendIdReport").ToString.Trim())
                    End With

                    Return tmpInfo
                Else
                    ' This message is also caught below, so a missing row reaches the caller
                    ' wrapped like every other failure.
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta funcion.")
                End If
            Catch ex As Exception
                ' Every failure is rethrown as a plain Exception whose message is prefixed with
                ' the class and method name. The original exception type and stack are not carried
                ' along.
                Dim strError As String = String.Format("CLS_MailTemplateDAO.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
        End Function

        ''' <summary>
        ''' Returns the template whose OperationType equals the voucher type's Id, or Nothing when
        ''' no row with num_doc &gt; 0 matches. If several rows match, only the first row the query
        ''' returns is mapped, and with no ORDER BY which row that is is not fixed.
        ''' </summary>
        Public Function GetMailTemplateByTipoComprobante(ByVal TipoInfo As CLS_TipoComprobanteInfo) As CLS_MailTemplateInfo
            Dim strSQL As String
            Dim HdrTblName As String
            Dim dtTable As DataTable
            Dim HdrRow As DataRow
            Dim Output As CLS_MailTemplateInfo = Nothing
            Try

                Dim cls_Maestra As New CLS_MAESTRA
                cls_Maestra.ConnectionString = ConnectionString
                HdrTblName = cls_Maestra.GetHeaderTableName(m_BookNamePrefix)
                strSQL = String.Format("select * from {0} where (num_doc>0)and(OperationType={1})", HdrTblName, TipoInfo.Id)
                dtTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
                If dtTable IsNot Nothing AndAlso dtTable.Rows.Count > 0 Then
                    HdrRow = dtTable.Rows(0)
                    Output = GetEntityObject(HdrRow)
                    Return Output
                End If
                Return Output
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Unlike GetMailTemplates, this returns Nothing rather than an empty list when no row
        ''' matches, so callers must test for Nothing before iterating.
        ''' </summary>
        Public Function GetMailTemplatesByOperationType(ByVal OperationType As String) As List(Of CLS_MailTemplateInfo)
            Dim strSQL As String
            Dim HdrTblName As String
            Dim dtTable As DataTable
            Dim HdrRow As DataRow
            Dim Output As CLS_MailTemplateInfo = Nothing
            Dim eCol As IEnumerator
            Dim tmpList As List(Of CLS_MailTemplateInfo)
            Try

                Dim cls_Maestra As New CLS_MAESTRA
                cls_Maestra.ConnectionString = ConnectionString
                HdrTblName = cls_Maestra.GetHeaderTableName(m_BookNamePrefix)
                tmpList = New List(Of CLS_MailTemplateInfo)
                ' CInt turns the string into a number before it is placed in the SQL. Text such as
                ' "abc" throws before any query runs, and "3.7" becomes 4.
                strSQL = String.Format("select * from {0} where (num_doc>0)and(OperationType={1})", HdrTblName, CInt(OperationType))
                dtTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
                If dtTable IsNot Nothing AndAlso dtTable.Rows.Count > 0 Then
                    eCol = dtTable.Rows.GetEnumerator()
                    While eCol.MoveNext()
                        Dim r As DataRow = eCol.Current
                        tmpList.Add(GetEntityObject(r))
                    End While
                    Return tmpList
                End If
                Return Nothing
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns every template with num_doc &gt; 0. The list is created before the result is
        ''' checked, so an empty table gives an empty list, never Nothing.
        ''' </summary>
        Public Function GetMailTemplates() As List(Of CLS_MailTemplateInfo)
            Dim strSQL As String
            Dim HdrTblName As String
            Dim dtTable As DataTable
            Dim HdrRow As DataRow
            Dim tmpList As List(Of CLS_MailTemplateInfo)
            Dim eCol As IEnumerator
            Try

                Dim cls_Maestra As New CLS_MAESTRA
                cls_Maestra.ConnectionString = ConnectionString
                HdrTblName = cls_Maestra.GetHeaderTableName(m_BookNamePrefix)
                strSQL = String.Format("select * from {0} where (num_doc>0)", HdrTblName)
                dtTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
                tmpList = New List(Of CLS_MailTemplateInfo)
                If dtTable IsNot Nothing AndAlso dtTable.Rows.Count > 0 Then
                    eCol = dtTable.Rows.GetEnumerator()
                    While eCol.MoveNext()
                        HdrRow = eCol.Current
                        tmpList.Add(GetEntityObject(HdrRow))
                    End While
                End If
                Return tmpList
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Brings the header table in line with the ten template columns, but only when the schema
        ''' has columns and an active dbconf_bloq row for this book yields a cve_doc above zero;
        ''' otherwise nothing changes. The result is always 0, because i is never assigned.
        ''' </summary>
        Public Function CheckFields() As Integer
            Dim i As Integer
            Dim dtTable As DataTable
            Dim strSql As String = ""
            Dim strQuery As String
            Dim strCheck As String
            Dim strNewField As String = ""
            Try
                dtTable = MOD_Funciones.GetHeaderTableSchema(m_BookNamePrefix)
                Dim strSQLAutoFields As String = String.Format("select cve_doc from dbconf_bloq where des_bloq = '{0}' and estatus = 'A';", m_BookNamePrefix)
                ' When there is no active row, ExecuteScalar yields Nothing, which converts to 0,
                ' and all the schema work below is skipped.
                Dim UseAutoFields As Integer = SqlHelper.ExecuteScalar(strSQLAutoFields, ConnectionString)

                Dim cls_Maestra As New CLS_MAESTRA
                cls_Maestra.ConnectionString = ConnectionString
                Dim HdrTblName As String = cls_Maestra.GetHeaderTableName(m_BookNamePrefix)
                ' Starts with a space so that, when appended to strNewField, each later field
                ' becomes its own ALTER COLUMN statement in the same batch.
                Dim qryMODIFY As String = " alter Table {0} alter column "

                If Not dtTable Is Nothing AndAlso dtTable.Columns.Count > 0 AndAlso UseAutoFields > 0 Then
                    Dim newOrd As Integer = 0

                    ' Each of the ten blocks follows one pattern. A missing column's definition is
                    ' appended to strSql for the ADD, every definition is appended to strNewField
                    ' for the ALTER COLUMN batch, and CheckFieldinTemplate receives the field with
                    ' its position newOrd, running 0 to 9.
                    strCheck = "OperationType"
                    strQuery = String.Format("[{0}] int", strCheck)
                    Dim strDesc As String = "Tipo de operación en la cual se usará este email."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    ' The first field goes in bare and later ones carry their own prefix. After
                    ' DisplayName, strNewField is "[OperationType] int alter Table X alter column
                    ' [DisplayName] varchar(100)", so the prefix added at the end completes the
                    ' first statement.
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Numero, strCheck, strCheck, UseAutoFields, strDesc, 20, 112, True, 0, "0")

                    newOrd += 1
                    strCheck = "DisplayName"
                    strQuery = String.Format("[{0}] varchar(100)", strCheck)
                    strDesc = "Nombre de quien firma el correo electrónico."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Texto, strCheck, UseAutoFields, strDesc, 100)

                    newOrd += 1
                    strCheck = "Email"
                    strQuery = String.Format("[{0}] varchar(150)", strCheck)
                    strDesc = "Email con el cual se enviará el correo electrónico."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Texto, strCheck, UseAutoFields, strDesc, 150)

                    newOrd += 1
                    strCheck = "Subject"
                    strQuery = String.Format("[{0}] varchar(200)", strCheck)
                    strDesc = "Asunto que se utilizará para enviar el correo electrónico."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Texto, strCheck, UseAutoFields, strDesc, 200)

                    newOrd += 1
                    strCheck = "Body"
                    strQuery = String.Format("[{0}] varchar(8000)", strCheck)
                    strDesc = "Cuerpo del correo electrónico."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Texto, strCheck, UseAutoFields, strDesc, 8000)

                    newOrd += 1
                    strCheck = "SendPdfFile"
                    strQuery = String.Format("[{0}] float", strCheck)
                    strDesc = "Indica si se debe enviar el archivo pdf o no."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Numero, strCheck, UseAutoFields, strDesc, 50)

                    newOrd += 1
                    strCheck = "SendXmlFile"
                    strQuery = String.Format("[{0}] float", strCheck)
                    strDesc = "Indica si se debe enviar el archivo pdf o no."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Numero, strCheck, UseAutoFields, strDesc, 50)

                    newOrd += 1
                    strCheck = "SendByWebService"
                    strQuery = String.Format("[{0}] float", strCheck)
                    strDesc = "Indica si el correo se debe enviar via webservice por problemas de puertos bloqueados."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Numero, strCheck, UseAutoFields, strDesc, 50)

                    newOrd += 1
                    strCheck = "SendByOutlook"
                    strQuery = String.Format("[{0}] float", strCheck)
                    strDesc = "Indica si el correo se debe enviar via Outlook."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Numero, strCheck, UseAutoFields, strDesc, 50)

                    newOrd += 1
                    strCheck = "SendIdReport"
                    strQuery = String.Format("[{0}] float", strCheck)
                    strDesc = "Indica si el correo adjuntara un reporte de minetra."
                    If Not dtTable.Columns.Contains(strCheck) Then
                        strSql = String.Concat(strSql, IIf(strSql.Trim = "", strQuery, ", " & strQuery))
                    End If
                    strNewField = String.Concat(strNewField, IIf(strNewField.Trim = "", strQuery, String.Format(qryMODIFY & strQuery, HdrTblName)))
                    MOD_Funciones.CheckFieldinTemplate(newOrd, ModEnums.FieldType.Numero, strCheck, UseAutoFields, strDesc, 50)

                    ' Missing columns are added in one statement. With Subject and Body absent,
                    ' for example, it reads: alter table X add [Subject] varchar(200), [Body]
                    ' varchar(8000). This must run first, because the ALTER COLUMN batch fails on
                    ' a column that does not exist yet.
                    If strSql.Trim <> "" Then
                        HdrTblName = cls_Maestra.GetHeaderTableName(m_BookNamePrefix)
                        strQuery = String.Format("alter table {0} add {1}", HdrTblName, strSql)
                        SqlHelper.ExecuteNonQuery(strQuery, ConnectionString)
                    End If

                    ' Runs whenever the guard passes, re-applying the type and size of all ten
                    ' columns even when none were just added.
                    strQuery = String.Format("alter table {0} alter column {1}", HdrTblName, strNewField)
                    SqlHelper.ExecuteNonQuery(strQuery, ConnectionString)
                End If
            Catch ex As Exception
                ' Failures are wrapped the same way as in GetEntityObject, with this prefix in the
                ' message.
                Dim strError As String = String.Format("CLS_MailTemplateDAO.Chk_Fields: {0}", ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
            Return i
        End Function
        ''' <summary>
        ''' For each voucher type, inserts a starter template when none is found, and replaces an
        ''' untouched default body with the 2012 default. Templates are read once before the loop,
        ''' so rows inserted here are not seen by later iterations. GetMailTemplates always returns
        ''' a list, so Find always has something to search.
        ''' </summary>
        Public Shared Sub VerifyDefaultTemplatesCfg()
            Try
                Dim cfgApp As New CLS_ClientConfiguration()
                Dim tiposComprobantesDAO As New CLS_TipoComprobanteDAO()
                Dim lstTipos As List(Of CLS_TipoComprobanteInfo) = tiposComprobantesDAO.GetTiposComprobante()
                Dim templateDAO As New CLS_MailTemplateDAO()
                Dim lstTemplates As List(Of CLS_MailTemplateInfo) = templateDAO.GetMailTemplates()
                Dim TmpTemplate As CLS_MailTemplateInfo
                Dim TmpExistingTemplate As CLS_MailTemplateInfo
                Dim infoCfg As CLS_EstuderConfigurationInfo = cfgApp.GetConfig()

                For Each LastTipo As CLS_TipoComprobanteInfo In lstTipos
                    TmpTemplate = New CLS_MailTemplateInfo()
                    TmpTemplate.OperationType = LastTipo.Id
                    ' The probe carries only the type and the SMTP login. FindBy decides which
                    ' stored template counts as a match; when none does, this probe itself is
                    ' inserted with just these two values set by this method.
                    TmpTemplate.Email = infoCfg.SmtpLogin
                    TmpExistingTemplate = lstTemplates.Find(AddressOf TmpTemplate.FindBy)
                    If TmpExistingTemplate Is Nothing Then
                        templateDAO.Insert(TmpTemplate)
                    Else
                        ' Only stored rows (Id > 0) are upgraded. The body is compared trimmed and
                        ' without regard to case, so a body that differs from the old default in
                        ' anything beyond case or surrounding spaces is left alone.
                        If TmpExistingTemplate.Id > 0 Then
                            If String.Compare(TmpExistingTemplate.Body.Trim(), TmpExistingTemplate.GetDefaultEmailBody(), True) = 0 Then
                                TmpExistingTemplate.Body = TmpExistingTemplate.GetDefaultEmailBody2012()
                                templateDAO.Update(TmpExistingTemplate)
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Any failure, including one from Insert or Update partway through the loop, stops
                ' the remaining voucher types and is rethrown with this prefix.
                Dim strError As String = String.Format("CLS_MailTemplateDAO.VerifyDefaultTemplatesCfg: {0}", ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
        End Sub

    End Class
End Namespace
