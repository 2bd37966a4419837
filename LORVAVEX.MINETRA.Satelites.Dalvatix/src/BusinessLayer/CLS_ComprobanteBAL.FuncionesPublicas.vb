Imports System.Drawing
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath
Imports CFDLib
Imports ClosedXML
Imports LORVAVEX.MINETRA.Core.Exceptions
Imports LORVAVEX.MINETRA.Contabilidad.BusinessLayer
Imports LORVAVEX.MINETRA.Contabilidad.EntityObjects
Imports LORVAVEX.MINETRA.Contabilidad.EntityObjects.Books
Imports LORVAVEX.MINETRA.Contabilidad.BusinessLayer.Books
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Books.Interfaces
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Books
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Books
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Interfaces
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace BusinessLayer

    Partial Public Class CLS_ComprobanteBAL

#Region "Declaraciones"
#End Region

#Region "Funciones y Procedimientos Publicos"

        ''' <summary>
        ''' Función encargada de obtener la regla de impresión que corresponde al comprobante
        ''' </summary>
        ''' <param name="ComprobanteInfo"></param>
        ''' <param name="SerieInfo"></param>
        ''' <param name="ds"></param>
        ''' <returns></returns>
        Public Function GetComprobantePrintRuleEx(ComprobanteInfo As CLS_ComprobanteInfo, SerieInfo As CLS_SerieInfo, ds As DataSet) As CLS_RuleInfo
            Dim sValue As String = String.Empty
            Dim bAllFieldsMatch As Boolean = False

            Try

                Dim PrintRuleBAL As New CLS_PrintRuleBAL
                Dim RulesList As List(Of CLS_RuleInfo) = PrintRuleBAL.GetPrintRuleList

                If RulesList IsNot Nothing Then

                    If RulesList.Count > 0 Then

                        If ds IsNot Nothing Then
                            If ds.Tables IsNot Nothing Then
                                If ds.Tables.Count > 0 Then

                                    ' Rules are tried in the order GetPrintRuleList returns them,
                                    ' and the first one whose fields all match is returned, so
                                    ' that order acts as the priority.
                                    For Each PrintRuleInfo As CLS_RuleInfo In RulesList

                                        If PrintRuleInfo IsNot Nothing Then

                                            If PrintRuleInfo.TemplateId > 0 Then
                                                If PrintRuleInfo.Rules IsNot Nothing Then
                                                    ' A rule with no field conditions is never chosen
                                                    ' here; only rules with at least one condition can
                                                    ' be returned.
                                                    If PrintRuleInfo.Rules.Count > 0 Then   'si ninguna regla, se respeta la prioridad!!!

                                                        'Si hay reglas, se van a revisar cada una de ellas para determinar, si se imprime con la plantilla indicada o no
                                                        bAllFieldsMatch = True  'inicialmente todos los campos coinciden

                                                        For Each Rule As CLS_RuleInfo.CLS_RuleFieldsInfo In PrintRuleInfo.Rules

                                                            Dim SingleFieldMatch As Boolean = False

                                                            ' A field with an empty name or value is skipped and
                                                            ' leaves bAllFieldsMatch untouched, so a rule whose
                                                            ' fields are all blank matches every invoice.
                                                            If ((Not String.IsNullOrEmpty(Rule.RuleFieldName)) AndAlso (Not String.IsNullOrEmpty(Rule.RuleFieldValue))) Then

                                                                'Se deben buscar los campos de las reglas en el DataSet dado
                                                                Dim Words() As String = Split(Rule.RuleFieldName, ".")

                                                                If Words IsNot Nothing Then
                                                                    ' The field name must have exactly two parts,
                                                                    ' "Table.Column". Any other shape is ignored like a
                                                                    ' blank field and does not make the rule fail.
                                                                    If Words.Length = 2 Then

                                                                        Dim RuleTableName As String = Words(0)
                                                                        Dim RuleFieldName As String = Words(1)

                                                                        Dim RuleFieldValue As String = Rule.RuleFieldValue

                                                                        ' A missing table or column leaves SingleFieldMatch
                                                                        ' False, which makes the whole rule fail.
                                                                        If ds.Tables.Contains(RuleTableName) Then

                                                                            If ds.Tables(RuleTableName).Columns.Contains(RuleFieldName) Then


                                                                                ' One matching row is enough. Both sides are trimmed
                                                                                ' and compared ignoring case, so a stored " factura
                                                                                ' " matches a rule value "FACTURA".
                                                                                For Each Row As DataRow In ds.Tables(RuleTableName).Rows

                                                                                    ' A DBNull cell becomes an empty string, and the
                                                                                    ' rule value is never empty at this point, so a null
                                                                                    ' column never matches.
                                                                                    sValue = Row(RuleFieldName).ToString

                                                                                    If String.Compare(sValue.Trim, RuleFieldValue.Trim, True) = 0 Then
                                                                                        SingleFieldMatch = True
                                                                                        Exit For
                                                                                    End If

                                                                                Next


                                                                            End If

                                                                        End If


                                                                        ' The flag is combined with AND for each field, so
                                                                        ' one failing field discards the rule even if later
                                                                        ' fields match.
                                                                        bAllFieldsMatch = (bAllFieldsMatch) AndAlso (SingleFieldMatch)  'mantiene el AllFieldsMatch hasta que falle un SingleFieldMatch

                                                                    Else
                                                                        'habria que revisar la configuracion de la regla
                                                                    End If
                                                                End If


                                                            End If


                                                        Next


                                                        If bAllFieldsMatch Then

                                                            'Aqui vamos a leer la estructura de la plantilla de impresión
                                                            Dim iPrintTemplateBAL As New CLS_PrintTemplateBAL
                                                            ' The template is read only for the winning rule,
                                                            ' not for every rule in the list.
                                                            PrintRuleInfo.PrintTemplate = iPrintTemplateBAL.GetPrintTemplate(PrintRuleInfo.TemplateId)

                                                            Return PrintRuleInfo

                                                        End If

                                                    End If
                                                End If
                                            End If

                                        End If

                                    Next

                                End If
                            End If
                        End If


                        ' Any match returns earlier, so reaching this point means no rule matched,
                        ' and the result is Nothing either way.
                        If Not bAllFieldsMatch Then
                            'si llega aqui quiere decir que no se encontro ninguna regla de impresión para el comprobante dado
                            Return Nothing
                        End If

                    End If


                End If


                Return Nothing

            Catch ex As Exception
                ' On error the message is shown and the function returns Nothing, which callers
                ' cannot tell apart from finding no rule.
                MessageBox.Show(String.Format("GetComprobantePrintRule: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Función que permitirá resellar un cfdi, tomando en cuenta que se debe de actualizar el XML
        ''' </summary>
        ''' <param name="ComprobanteInfo"></param>
        ''' <returns></returns>
        Public Function ResignComprobante(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Try
                If ComprobanteInfo IsNot Nothing Then
                    ' An OperationId of zero or less, or an operation that is not found or has no
                    ' Id, returns 0 without an error.
                    If ComprobanteInfo.OperationId > 0 Then
                        ' Versions 3.0 and 3.2 are refused with an exception; every other version
                        ' is rebuilt from its operation.
                        If ComprobanteInfo.Version <> "3.0" AndAlso ComprobanteInfo.Version <> "3.2" Then
                            Dim SerieBAL As New CLS_SerieBAL

                            Dim SerieInfo As CLS_SerieInfo = SerieBAL.GetSeriesBySerieFolio(ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber)

                            Dim OperacionBAL As New CLS_OperacionBAL

                            Dim OperacionInfo As CLS_OperacionInfo = OperacionBAL.GetOperacion(SerieInfo, ComprobanteInfo.OperationId)

                            If OperacionInfo IsNot Nothing Then
                                If OperacionInfo.Id > 0 Then
                                    ' Folio, date and series are copied from the stored invoice so
                                    ' the rebuilt one keeps the same numbering and date.
                                    OperacionInfo.FolioNumber = ComprobanteInfo.FolioNumber
                                    OperacionInfo.InvoiceDate = ComprobanteInfo.InvoiceDate
                                    OperacionInfo.Serie = SerieInfo

                                    Dim ComprobanteInfoByOperation As CLS_ComprobanteInfo = OperacionBAL.CreateCfdWithLorvavexLibrary2(OperacionInfo, Nothing, False, False, False)

                                    'Recupera informacion original
                                    ComprobanteInfoByOperation.Impresiones = ComprobanteInfo.Impresiones
                                    ' Print count, cancellation, sending, creation date and
                                    ' SatReport are copied from the stored invoice so the update
                                    ' keeps them.
                                    ComprobanteInfoByOperation.IsCancelled = ComprobanteInfo.IsCancelled
                                    ComprobanteInfoByOperation.IsSent = ComprobanteInfo.IsSent
                                    ComprobanteInfoByOperation.CancelledOn = ComprobanteInfo.CancelledOn
                                    ComprobanteInfoByOperation.CreatedOn = ComprobanteInfo.CreatedOn
                                    ComprobanteInfoByOperation.SatReport = ComprobanteInfo.SatReport
                                    ' The stored Id is carried over so Update is addressed to the
                                    ' existing record.
                                    ComprobanteInfoByOperation.Id = ComprobanteInfo.Id

                                    'Actualiza
                                    Dim CLS_ComprobanteDAO As New CLS_ComprobanteDAO()

                                    Return CLS_ComprobanteDAO.Update(ComprobanteInfoByOperation)

                                End If
                            End If
                        Else
                            Throw New Exception("No es posible resellar un CFDI")
                        End If
                    End If
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ComprobanteBAL.ResignComprobante: {0}", ex.Message)
                Console.WriteLine(msg)
                ' Every error, including the argument checks above, is rethrown as a plain
                ' Exception with this prefix, and the original type and stack trace are lost.
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Función que permitirá realizar el llenado de parametros para los códigos QR en todos los reportes de CFDI
        ''' </summary>
        ''' <param name="RPT"></param>
        ''' <param name="ComprobanteInfo"></param>
        Public Sub LoadQRCodeParameters(ByVal RPT As ReportDocument,
                                        ByVal ComprobanteInfo As CLS_ComprobanteInfo)
            ' This overload takes the server, database and credentials from the global
            ' configuration.
            LoadQRCodeParameters(RPT, ComprobanteInfo, New CLS_DatabaseConnectionInfo With {
            .Server = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.Server,
            .Database = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.DbSystem,
            .UserName = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.Username,
            .Password = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.Password
        })
        End Sub

        ''' <summary>
        ''' Función que permitirá realizar el llenado de parametros para los códigos QR en todos los reportes de CFDI
        ''' </summary>
        ''' <param name="RPT"></param>
        ''' <param name="ComprobanteInfo"></param>
        ''' <param name="ConnectionInfo"></param>
        Public Sub LoadQRCodeParameters(ByVal RPT As ReportDocument,
                                        ByVal ComprobanteInfo As CLS_ComprobanteInfo,
                                        ByVal ConnectionInfo As CLS_DatabaseConnectionInfo)
            Try
                If ComprobanteInfo IsNot Nothing Then
                    ' The QR step uses this class's ConnectionString property, not ConnectionInfo,
                    ' and runs even when ConnectionInfo is Nothing.
                    Dim QRCodeBAL As New CLS_QRCodeBAL With {
                        .ConnectionString = ConnectionString
                    }
                    QRCodeBAL.BuildAndInsertQRCode(ComprobanteInfo)

                    Dim ReportConnectionInfo As CrystalDecisions.Shared.ConnectionInfo = New CrystalDecisions.Shared.ConnectionInfo
                    ' With no ConnectionInfo the report keeps the logon stored in it, and only the
                    ' parameters are filled.
                    If ConnectionInfo IsNot Nothing Then
                        With ReportConnectionInfo
                            .ServerName = ConnectionInfo.Server
                            .DatabaseName = ConnectionInfo.Database
                            .UserID = ConnectionInfo.UserName
                            .Password = ConnectionInfo.Password
                            ' An empty user name switches to Windows integrated security.
                            .IntegratedSecurity = String.IsNullOrEmpty(ConnectionInfo.UserName)
                        End With

                        Dim RptDB = RPT.Database
                        Dim RptTables = RptDB.Tables

                        For Each RptTable As Table In RptTables
                            ' Tables whose logon has no database name are left as they are.
                            If Not String.IsNullOrEmpty(RptTable.LogOnInfo.ConnectionInfo.DatabaseName) Then
                                Dim myTableLogonInfo As TableLogOnInfo = RptTable.LogOnInfo
                                myTableLogonInfo.ConnectionInfo = ReportConnectionInfo
                                RptTable.ApplyLogOnInfo(myTableLogonInfo)

                                ' Only the part after the last dot is kept and re-qualified with
                                ' the new database, so "OldDb.dbo.Comprobante" becomes
                                ' "NewDb.dbo.Comprobante". A location without a dot is not
                                ' changed.
                                Dim TableName As String = IIf(RptTable.Location.Contains("."), RptTable.Location.Substring(RptTable.Location.LastIndexOf(".") + 1), RptTable.Location)
                                If RptTable.Location.Contains(".") Then
                                    RptTable.Location = String.Format("{0}.dbo.{1}", ReportConnectionInfo.DatabaseName, TableName)
                                End If

                                RptTable.LogOnInfo.ConnectionInfo.ServerName = ReportConnectionInfo.ServerName
                                RptTable.LogOnInfo.ConnectionInfo.UserID = ReportConnectionInfo.UserID
                                RptTable.LogOnInfo.ConnectionInfo.Password = ReportConnectionInfo.Password
                                RptTable.LogOnInfo.ConnectionInfo.IntegratedSecurity = String.IsNullOrEmpty(ReportConnectionInfo.UserID)
                            End If
                        Next
                    End If

                    ' Each parameter is set only when the report's lookup returns it, so reports
                    ' with different parameter sets share this routine.
                    If RPT.ParameterFields.Count > 0 Then

                        If (RPT.ParameterFields("@ComprobanteId") IsNot Nothing) Then
                            RPT.SetParameterValue("@ComprobanteId", ComprobanteInfo.Id)
                        End If
                        If (RPT.ParameterFields("@ComprobanteBookId") IsNot Nothing) Then
                            RPT.SetParameterValue("@ComprobanteBookId", ComprobanteInfo.ComprobanteBookId)
                        End If
                        If (RPT.ParameterFields("@OperacionId") IsNot Nothing) Then
                            RPT.SetParameterValue("@OperacionId", ComprobanteInfo.OperationId)
                        End If
                        If (RPT.ParameterFields("@OperacionBookId") IsNot Nothing) Then
                            RPT.SetParameterValue("@OperacionBookId", ComprobanteInfo.OperationBookId)
                        End If
                        If (RPT.ParameterFields("@Direction") IsNot Nothing) Then
                            ' @Direction is always set to 0 here.
                            RPT.SetParameterValue("@Direction", 0)
                        End If
                        If (RPT.ParameterFields("@ReceptorRfc") IsNot Nothing) Then
                            RPT.SetParameterValue("@ReceptorRfc", ComprobanteInfo.ReceptorRfc)
                        End If
                    End If
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("LoadQRCodeParameters: {0}", ex.Message)
                Console.WriteLine(msg)
                ' Errors are rethrown as a plain Exception with this prefix.
                Throw New Exception(msg)
            End Try
        End Sub

        ''' <summary>
        ''' Funcion que permitirá obtener los comprobantes que han sido emitidos con un mismo folio
        ''' </summary>
        ''' <param name="FolioNumber"></param>
        ''' <returns></returns>
        Public Function GetComprobantesEmitidos_ByFolioNumber(FolioNumber As Integer) As DataTable
            ' Several methods below use m_ComprobanteDAO without creating it. This method and a
            ' few others replace it with a new instance on each call.
            m_ComprobanteDAO = New CLS_ComprobanteDAO
            Return m_ComprobanteDAO.GetComprobantesEmitidosTable_ByFolioNumber(FolioNumber)
        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener el nombre con que se v a generar el archivo pdf definido
        ''' </summary>
        ''' <param name="ComprobanteInfo"></param>
        ''' <returns></returns>
        ''' <remarks>
        '''             Se ocupa para poder imprimir las facturas con el mismo nombre
        ''' </remarks>
        Public Function GetComprobanteOutputFileName(ComprobanteInfo As CLS_ComprobanteInfo) As String
            Dim sReturn As String = ""

            Try
                ' The default name is the EmisorRFC, an underscore, then the series and folio with
                ' no separator. For example, "ABC", "F" and 120 give "ABC_F120".
                Dim sFileName As String = String.Format("{0}_{1}{2}", ComprobanteInfo.EmisorRFC, ComprobanteInfo.FolioSeries, ComprobanteInfo.FolioNumber)
                ' The general configuration is loaded once into the shared gGeneralConfig and
                ' reused on later calls.
                If gGeneralConfig Is Nothing Then
                    Dim ConfigGeneralBAL As New CLS_GeneralConfigBAL
                    gGeneralConfig = ConfigGeneralBAL.LoadGeneralConfiguracion
                End If

                If gGeneralConfig IsNot Nothing AndAlso gGeneralConfig.FormatOutputName.Trim <> String.Empty Then
                    Dim ComprobanteDS As DataSet = GetComprobanteDataSource(ComprobanteInfo)
                    Dim BookHeaderDT As DataTable = GetOperationDataTable(ComprobanteInfo.OperationBookId, ComprobanteInfo.OperationId)

                    If (BookHeaderDT IsNot Nothing) Then
                        ' Book_Header is added only when the data source has no table of that
                        ' name, so an existing one is never replaced.
                        If Not ComprobanteDS.Tables.Contains("Book_Header") Then
                            ComprobanteDS.Tables.Add(BookHeaderDT)
                        End If
                    End If

                    sFileName = DeleteCharactersFromFile(ReplaceVariables(ComprobanteDS, gGeneralConfig.FormatOutputName))

                End If

                ' When the original name is kept and an imported XML row exists for the UUID, that
                ' name replaces both the default and the formatted name.
                If gGeneralConfig IsNot Nothing AndAlso gGeneralConfig.ConservaNombreOriginal Then
                    Dim FacturasXml As DataTable = Interfaces.CLS_ImportCFDBAL.GetImportCFDXMLTableByUUID(ComprobanteInfo.UUID)

                    'Quita todo a partir de ".XML"
                    If FacturasXml IsNot Nothing Then
                        If FacturasXml.Rows.Count > 0 Then
                            sFileName = FacturasXml.Rows(0)("FileName").ToString
                            Dim sFileNameUpper = sFileName.ToUpper
                            ' The name is cut at the first ".XML" found in any letter case, so
                            ' "A1B2.xml" gives "A1B2". A stored name without ".XML" makes IndexOf
                            ' return -1, Substring then throws, and the method returns an empty
                            ' string after the message box.
                            sFileName = sFileName.Substring(0, sFileNameUpper.IndexOf(".XML"))
                        End If
                    End If
                End If

                sReturn = sFileName
            Catch ex As Exception
                ' Any error leaves sReturn empty, so callers receive "" instead of an exception.
                MessageBox.Show("GetComprobanteOutputFileName: " & ex.Message)
            End Try

            Return sReturn

        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener el estatus de vigencia del CFDI ante la SAT, invocando el servicio correspondiente.
        ''' </summary>
        ''' <param name="RFCEmisor"></param>
        ''' <param name="RFCReceptor"></param>
        ''' <param name="Total"></param>
        ''' <param name="UUID"></param>
        ''' <returns></returns>
        Public Function EsVigenteAnteSAT(RFCEmisor As String, RFCReceptor As String, Total As Double, UUID As String) As Boolean
            Dim Vigente As Boolean = False

            Try
                Using CONSULTA = New ConsultaCFDI.ConsultaCFDIServiceClient
                    ' Ampersands in the RFCs are escaped as "&amp;", and the total always carries
                    ' six decimals, so 1160.5 becomes "1160.500000". A receptor RFC of Nothing is
                    ' sent as empty.
                    Dim Parameters As String = String.Format("?re={0}&rr={1}&tt={2}&id={3}", RFCEmisor.Replace("&", "&amp;"), If(RFCReceptor, String.Empty).Replace("&", "&amp;"), Convert.ToDecimal(Total).ToString("F6"), UUID)

                    Dim Acuse As ConsultaCFDI.Acuse = CONSULTA.Consulta(Parameters)

                    If Acuse IsNot Nothing Then
                        ' Only the state "CANCELADO" counts as not current; every other state the
                        ' service returns counts as current. An acuse of Nothing leaves the result
                        ' False.
                        If Acuse.Estado.Trim.ToUpper = "CANCELADO" Then
                            Vigente = False
                        Else
                            Vigente = True
                        End If
                    End If
                End Using
            Catch ex As Exception
                ' A service failure is shown as an information message and then rethrown.
                MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Throw
            End Try

            Return Vigente
        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener el estatus del CFDI ante la SAT, invocando el servicio correspondiente.
        ''' </summary>
        ''' <param name="RFCEmisor"></param>
        ''' <param name="RFCReceptor"></param>
        ''' <param name="Total"></param>
        ''' <param name="UUID"></param>
        ''' <returns></returns>
        Public Function EstatusAnteSAT(RFCEmisor As String, RFCReceptor As String, Total As Double, UUID As String) As String
            Dim Estatus As String = ""

            Try
                Using CONSULTA = New ConsultaCFDI.ConsultaCFDIServiceClient
                    ' As in EsVigenteAnteSAT, a receptor RFC of Nothing is sent as empty.
                    Dim Parameters As String = String.Format("?re={0}&rr={1}&tt={2}&id={3}", RFCEmisor.Replace("&", "&amp;"), If(RFCReceptor, String.Empty).Replace("&", "&amp;"), Convert.ToDecimal(Total).ToString("F6"), UUID)

                    Dim Acuse As ConsultaCFDI.Acuse = CONSULTA.Consulta(Parameters)

                    If Acuse IsNot Nothing Then
                        ' The state is returned trimmed and upper-cased. An empty string means
                        ' there was no acuse.
                        Estatus = Acuse.Estado.Trim.ToUpper
                    End If
                End Using
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Throw
            End Try

            Return Estatus
        End Function

        ''' <summary>
        ''' Funcion que permitirá realizar la extracción del código QR desde un archivo PDF.
        ''' </summary>
        ''' <param name="fileName"></param>
        ''' <returns></returns>
        Public Function ExtraerQRDeImagenesDePDF(fileName As String) As String
            Dim pageImages As New List(Of System.Drawing.Image)()

            Return ""

        End Function

        ''' <summary>
        ''' Funcion que permite obtener la copia de los comprobantes hasta una fecha de corte, para la generacion del cfdi 3.3
        ''' </summary>
        ''' <param name="FechaCorte"></param>
        ''' <returns></returns>
        Public Function GetComprobantesHastaLaFecha(FechaCorte As Date) As DataTable
            Return m_ComprobanteDAO.GetComprobantesHastaLaFecha(FechaCorte)
        End Function

        Public Function GetDBTable(ByVal BookName As String, ByVal Fields As String, Optional ByVal Filters As String = "") As DataTable

            Return m_ComprobanteDAO.GetDBTable(BookName, Fields, Filters)

        End Function

        'Se agrego para Facturas de Fianzas
        Public Overridable Function GetComprobantesEmitidosRecPreFac(ByVal Anio As Integer, ByVal Mes As Integer) As DataTable
            Try


                m_ComprobanteDAO = New CLS_ComprobanteDAO()
                Return m_ComprobanteDAO.GetComprobantesEmitidosRecPreFac(Anio, Mes)
            Catch ex As Exception
                Throw
            End Try
        End Function

        'Se agrego para Facturar las prefacturas
        Public Function ReconstruirPrefactura(ByVal BookID As Integer, ByVal ValorUnitario As Decimal, ByVal NoIdentificacion As String, ByVal NUMDOC As Integer)
            Try


                m_ComprobanteDAO = New CLS_ComprobanteDAO()
                Return m_ComprobanteDAO.ReconstruirPrefactura(BookID, ValorUnitario, NoIdentificacion, NUMDOC)
            Catch ex As Exception
                Throw
            End Try

        End Function

        Public Function GetCresfact06(NumControl As String, BookId As Integer, SeriesFolios As String) As String
            Try


                m_ComprobanteDAO = New CLS_ComprobanteDAO()
                Return m_ComprobanteDAO.GetCresfact06(NumControl, BookId, SeriesFolios)
            Catch ex As Exception
                Throw New Exception(String.Format("GetCresfact06: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener los empleados existentes de la base de datos de facturas en tabla empleados
        ''' </summary>
        ''' <returns></returns>
        Public Function GetEmployeedAll() As DataTable
            Return m_ComprobanteDAO.GetEmployeedAll
        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener el número de empleados existentes de la base de datos de facturas en tabla empleados
        ''' </summary>
        ''' <returns></returns>
        Public Function GetCountEmployees() As DataTable
            Return m_ComprobanteDAO.GetCountEmployees
        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener los catálogos de la base de datos de facturas
        ''' </summary>
        ''' <returns></returns>
        Public Function GetCatalogos() As DataTable
            Return m_ComprobanteDAO.GetCatalogos
        End Function

        ''' <summary>
        ''' Funcion que permitira obtener los X primeros registros de la base de datos en la 
        ''' tabla de empleados
        ''' </summary>
        ''' <param name="Registros"></param>
        ''' <returns></returns>
        Public Function GetTopEmployeesAll(ByVal Registros As Integer) As DataTable
            Return m_ComprobanteDAO.GetTopEmployeesAll(Registros)
        End Function

        Public Function MarcaEmployeeEspirit(ByVal CveTrabajador As String) As Integer
            ' The DAO result is discarded, and this always returns 0.
            m_ComprobanteDAO.MarcaEmployeeEspirit(CveTrabajador)
            Return 0
        End Function

        ''' <summary>
        ''' Funcion que permitirá buscar el index actual de una tabla en un DataSet, siempre y cuando contenga el campo solicitado
        ''' </summary>
        ''' <param name="DataSet"></param>
        ''' <param name="TableName"></param>
        ''' <param name="FieldName"></param>
        ''' <returns></returns>
        Public Function GetIndexFromDataSet(DataSet As DataSet,
                                            TableName As String,
                                            FieldName As String) As Integer
            Try
                Dim I As Integer
                Dim iIndex As Integer = -1

                ' Returns the index of the first table named TableName that has FieldName. No
                ' match returns -1, and so does an error such as a DataSet of Nothing.
                Dim iLastIndex As Integer = DataSet.Tables.Count - 1

                For I = 0 To iLastIndex
                    If DataSet.Tables(I).TableName = TableName Then

                        If DataSet.Tables(I).Columns.Contains(FieldName) Then
                            iIndex = I
                            Exit For
                        End If

                    End If

                Next

                Return iIndex

            Catch ex As Exception
                Return -1
            End Try

        End Function


        ''' <summary>
        ''' Funcion que permitirá validar una orden de compra
        ''' </summary>
        ''' <param name="OrdenCompra"></param>
        ''' <returns></returns>
        Public Function ValidarOC(OrdenCompra As Integer) As Integer
            Return m_ComprobanteDAO.ValidarOC(OrdenCompra)
        End Function

        ''' <summary>
        ''' Función para obtener lista de Comprobantes emitidos (REQ 632.2 Combo)
        ''' </summary>
        ''' <returns>DataTable</returns>
        Public Function GetComprobantesTableEx1(Book_Name As String, Anio As Integer, Mes As Integer) As DataTable
            ' Uses its own DAO instance and leaves m_ComprobanteDAO unchanged.
            Dim dao As New CLS_ComprobanteDAO
            Return dao.GetComprobantesTableEx1(Book_Name, Anio, Mes)

        End Function

        Public Function UpdateReferencia(uuid As String, referencia As String) As Integer
            Return m_ComprobanteDAO.UpdateReferencia(uuid, referencia)
        End Function

        ''' <summary>
        ''' Funcion que permitira obtener el Xml del comprobante
        ''' </summary>
        ''' <param name="ComprobanteInfo"></param>
        ''' <returns></returns>
        Public Function GetXml(ComprobanteInfo As CLS_ComprobanteInfo) As String
            Try
                Return m_ComprobanteDAO.GetXml(ComprobanteInfo)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXml: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener el XML del comprobante
        ''' </summary>
        ''' <param name="UUID"></param>
        ''' <param name="BookId"></param>
        ''' <returns></returns>
        Public Function GetXml(UUID As String, BookId As Integer) As String
            Try
                Return m_ComprobanteDAO.GetXml(UUID, BookId)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXml: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener el XML del comprobante
        ''' </summary>
        ''' <param name="UUID"></param>
        ''' <returns></returns>
        Public Function GetXml(UUID As String) As String
            Try
                Return m_ComprobanteDAO.GetXml(UUID)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXml: {0}", ex.Message))
            End Try
        End Function


        ''' <summary>
        ''' Funcion que permitira obtener el Xml del acuse de cancelación del comprobante
        ''' </summary>
        ''' <param name="ComprobanteInfo"></param>
        ''' <returns></returns>
        Public Function GetXmlAcuseCancelado(ComprobanteInfo As CLS_ComprobanteInfo) As String
            Try
                Return m_ComprobanteDAO.GetXmlAcuseCancelado(ComprobanteInfo)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener el XML del acuse de cancelación del comprobante
        ''' </summary>
        ''' <param name="UUID"></param>
        ''' <param name="BookId"></param>
        ''' <returns></returns>
        Public Function GetXmlAcuseCancelado(UUID As String, BookId As Integer) As String
            Try
                Return m_ComprobanteDAO.GetXmlAcuseCancelado(UUID, BookId)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Funcion que permitirá obtener el XML del acuse de cancelación del comprobante
        ''' </summary>
        ''' <param name="UUID"></param>
        ''' <returns></returns>
        Public Function GetXmlAcuseCancelado(UUID As String) As String
            Try
                Return m_ComprobanteDAO.GetXmlAcuseCancelado(UUID)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Permite obtener los Pagos Cancelados a un determinado Cliente dado un rfc (REQ 1353)
        ''' </summary>
        ''' <param name="RFCCliente"></param>
        ''' <returns></returns>
        Public Function GetAyudaPagosCancelados(RFCCliente As String) As DataTable
            Try
                ' Errors are rethrown with the method name as prefix.
                Return m_ComprobanteDAO.GetAyudaPagosCancelados(RFCCliente)
            Catch ex As Exception
                Throw New Exception(String.Format("GetAyudaPagosCancelados: {0}", ex.Message))
            End Try
        End Function

        Public Function GetComprobantesTable3(Book_Name As String, Anio As Integer, Mes As Integer) As DataTable
            Return m_ComprobanteDAO.GetComprobantesTable3(Book_Name, Anio, Mes)
        End Function

        Public Function GetComprobantesTable3(Book_Name As String, fini As String, ffin As String, usr As String) As DataTable
            Return m_ComprobanteDAO.GetComprobantesTable3(Book_Name, fini, ffin, usr)
        End Function

        Public Function GetReporteFacRec(TipoBusqueda As Integer) As String
            Try
                'REQ 28689 - Grupo VI
                Dim ConfiguracionGeneral As CLS_GeneralConfigBAL
                ' This local gGeneralConfig hides the class-level one and is always reloaded. If
                ' the load returns Nothing, the property read below throws.
                Dim gGeneralConfig As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix.CLS_GeneralConfigInfo

                ConfiguracionGeneral = New CLS_GeneralConfigBAL
                gGeneralConfig = ConfiguracionGeneral.LoadGeneralConfiguracion()

                Dim Reporte As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
                Dim Name As String = "ValidaNET_FacturasRecibidas"
                Dim ReportInfo As CLS_ReportInfo = Reporte.GetReport(Name)
                Dim Filters As String() = {" AND(YEAR(CR.INVOICEDATE)=@ANIO AND MONTH(CR.INVOICEDATE)=@MES)",
                                           " and CR.InvoiceDate>=CONVERT(DATETIME,@FHAINI,103) and CR.InvoiceDate<=CONVERT(DATETIME,@FHAFIN,103) and CR.USUARIO = (CASE WHEN @USUARIO = 'Todos' THEN CR.USUARIO ELSE @Usuario END) ORDER BY CR.InvoiceDate"}
                Dim SQL As String = ""
                Dim SQL_Actual As String = ""
                Dim SQL_Nuevo As String = ""
                If ReportInfo IsNot Nothing Then
                    ' The stored statement is upper-cased and both filter fragments are removed,
                    ' so it can be compared with the DAO query, which is also upper-cased.
                    SQL_Actual = ReportInfo.SQLStatement.ToString.ToUpper.Replace(Filters(0).ToString.ToUpper, "").Replace(Filters(1).ToString.ToUpper, "")
                End If

                If gGeneralConfig.IsDigitalizadorValidaNET Then
                    SQL_Nuevo = m_ComprobanteDAO.QueryDitalizador.ToUpper
                Else
                    SQL_Nuevo = m_ComprobanteDAO.QueryNormal.ToUpper
                End If


                If SQL_Actual.Trim = SQL_Nuevo.Trim Then
                    SQL = SQL_Actual
                Else
                    SQL = SQL_Nuevo
                End If

                ' The chosen filter is placed at the query's {0} placeholder. Any TipoBusqueda
                ' other than 0 or 1 keeps SQL_Nuevo as the unformatted query with no filter.
                If TipoBusqueda = 0 Then
                    SQL_Nuevo = String.Format(SQL, Filters(0).ToString.ToUpper)
                ElseIf TipoBusqueda = 1 Then
                    SQL_Nuevo = String.Format(SQL, Filters(1).ToString.ToUpper)
                End If

                ' An existing stored report is updated in place; a new CLS_ReportInfo is made only
                ' when none exists or it has no Id.
                If ReportInfo Is Nothing OrElse Not ReportInfo.Id > 0 Then
                    'Crea el Reporte
                    ReportInfo = New CLS_ReportInfo
                End If

                With ReportInfo
                    .Name = Name
                    .Description = Name
                    .ReportType = CLS_ReportInfo.eReportType.DatabaseQuery
                    .SQLStatement = SQL_Nuevo
                End With

                Dim Questions As New List(Of CLS_ReportQuestionInfo)
                Dim ReportQuestionInfo As New CLS_ReportQuestionInfo
                Dim ReportQuestionInfo0 As New CLS_ReportQuestionInfo
                Dim ReportQuestionInfo1 As New CLS_ReportQuestionInfo

                With ReportQuestionInfo
                    ' TipoBusqueda 0 asks for year and month with help lists. TipoBusqueda 1 asks
                    ' for user, start date and end date, which is why the third question is added
                    ' only for 1.
                    If TipoBusqueda = 0 Then
                        .FilterName = "@ANIO"
                        .FilterPrompt = "AÑO"
                        .FieldType = "TEXTO"
                        .CompareOperator = "Igual a"
                        .HelpId = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.Country.GetOrCreateHelp()
                        .Obligatorio = True
                    ElseIf TipoBusqueda = 1 Then
                        .FilterName = "@USUARIO"
                        .FilterPrompt = "USUARIO"
                        .FieldType = "TEXTO"
                        .CompareOperator = "Igual a"
                        .Obligatorio = True
                    End If

                End With
                Questions.Add(ReportQuestionInfo)

                With ReportQuestionInfo0
                    If TipoBusqueda = 0 Then
                        .FilterName = "@MES"
                        .FilterPrompt = "MES"
                        .FieldType = "TEXTO"
                        .CompareOperator = "Igual a"
                        .HelpId = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.State.GetOrCreateHelp()
                        .Obligatorio = True
                    ElseIf TipoBusqueda = 1 Then
                        .FilterName = "@FHAINI"
                        .FilterPrompt = "FECHA INICIAL"
                        .FieldType = "FECHA"
                        .CompareOperator = "Igual a"
                        .Obligatorio = True
                    End If
                End With
                Questions.Add(ReportQuestionInfo0)

                If TipoBusqueda = 1 Then
                    With ReportQuestionInfo1
                        .FilterName = "@FHAFIN"
                        .FilterPrompt = "FECHA FIN"
                        .FieldType = "FECHA"
                        .CompareOperator = "Igual a"
                        .Obligatorio = True
                    End With
                    Questions.Add(ReportQuestionInfo1)
                End If

                Dim Id As Integer
                ' The report and its questions are saved only when ActualizarPorChk is set.
                If ReportInfo.ActualizarPorChk Then Id = Reporte.Save(ReportInfo, Questions)

                ' The existing or saved report id is returned as text.
                If ReportInfo.Id > 0 Then Id = ReportInfo.Id Else Id = Id
                Return Id.ToString
            Catch ex As Exception
                MessageBox.Show(String.Format("GetReporteFacRec: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Obtener lista de uuid's 
        ''' </summary>
        ''' <param name="dt"></param>
        ''' <returns></returns>
        Public Function GetListaUUIDsFact(ByVal dt As DataTable) As String
            Try
                Dim lista As New List(Of DataRow)
                Dim uuids As String = String.Empty
                For Each itm As DataRow In dt.Rows
                    ' Rows with series "PAG" are left out of the UUID string.
                    If itm.Item("FOLIOSERIES").ToString = "PAG" Then
                        lista.Add(itm)
                    Else
                        If uuids = String.Empty Then
                            uuids = String.Format("''{0}''", itm.Item("UUID").ToString)
                        Else
                            uuids += String.Format(",''{0}''", itm.Item("UUID").ToString)
                        End If
                    End If
                Next

                ' Each UUID carries doubled quotes and the whole list gets one more pair of
                ' quotes. Two UUIDs a and b give '''a'',''b''', a quoted list nested inside a SQL
                ' string literal. An empty table gives ''.
                uuids = String.Format("'{0}'", uuids)
                Return uuids
            Catch ex As Exception
                ' On error the message is shown and Nothing is returned.
                MessageBox.Show(String.Format("{0}", ex.Message))
            End Try

        End Function
#End Region

    End Class

End Namespace
