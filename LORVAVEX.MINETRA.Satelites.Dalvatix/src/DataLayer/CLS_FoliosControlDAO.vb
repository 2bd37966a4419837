' Keeps a running count of purchased and consumed folios in the "eFact_FoliosControl" book, which
' has a header row and purchase detail rows. Both counts are also kept inside an encoded serial
' key of the form project-0-bought-consumed. GetEntityObject reads the header and its details
' back. Insert and Update re-encode the keys before writing. SetFoliosControl builds the totals
' from the series ranges or, when no header exists yet, from the license web service.
' GetFoliosControl reloads the entity, counts one more consumed folio and rewrites the header
' inside the caller's transaction.
#Region "Imports"
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.MinetraLicenseService
Imports System.Web.Services.Protocols
#End Region

Namespace DataLayer
    Public Class CLS_FoliosControlDAO
        Inherits CLS_BaseDataObject
#Region "seccion para implementar la lógica del DAO"
        ''' <summary>
        ''' Book identifier passed to Functions to resolve the header and detail table names used by
        ''' GetEntityObject, Insert, Update and GetFoliosControl.
        ''' </summary>
        Public Const BookName As String = "eFact_FoliosControl"
        Public Const SubSetName As String = "SubSet-eFact_FoliosControl"
        ''' <summary>
        ''' Encrypted user name placed in the SOAP authentication header when SetFoliosControl calls
        ''' the license service.
        ''' </summary>
        Dim EncryptUser As String = PROCNASA.BusinessLayer.CLS_Encryption.Encrypt("usuario_licencias")
        ''' <summary>
        ''' Encrypted password paired with EncryptUser in the same SOAP header.
        ''' </summary>
        Dim EncryptPass As String = PROCNASA.BusinessLayer.CLS_Encryption.Encrypt("<LICENSE_SERVICE_PASSWORD>")
        ''' <summary>
        ''' Builds the entity from the first header row with NUM_DOC &gt; 0 and the detail rows that
        ''' share its NUM_DOC. The bought and consumed counts come from the decoded serial key, not
        ''' from the plain columns. Any failure is written to the console and rethrown as a new
        ''' exception carrying only the prefixed message.
        ''' </summary>
        Public Function GetEntityObject() As CLS_FoliosControlInfo
            Try
                Dim TableName As String = Functions.GetHeaderTableName(BookName, ConnectionString)
                Dim TableNameDET As String = Functions.GetDetailTableName(BookName, ConnectionString)
                Dim Comando As String = String.Format("Select top(1)  * from {0} where NUM_DOC > 0", TableName)
                Dim dt As System.Data.DataTable = SqlHelper.ExecuteDatatable(Comando, ConnectionString, CommandTimeout:=999)
                Dim FoliosControl As New CLS_FoliosControlInfo
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        FoliosControl.Id = IIf(IsDBNull(dt.Rows(0).Item("num_doc")), 0, dt.Rows(0).Item("num_doc"))
                        FoliosControl.SerialKeyENC = IIf(IsDBNull(dt.Rows(0).Item("SerialKeyENC")), "", dt.Rows(0).Item("SerialKeyENC"))
                        ' The decoded key must contain at least four hyphen-separated parts, or
                        ' the index reads below throw. For example, "P-0-500-20" splits into P, 0,
                        ' 500, 20.
                        Dim SerialKey As String = Funciones.Decodifica_(FoliosControl.SerialKeyENC)
                        Dim Separador = SerialKey.Split("-")
                        ' Index 2 is the bought count and index 3 is the consumed count, as
                        ' written by Insert, Update and GetFoliosControl. This holds only while
                        ' the project code itself contains no hyphen.
                        FoliosControl.FoliosComprados = Separador(2)
                        FoliosControl.FolioConsumidos = Separador(3)
                    End If
                End If

                ' When no header row was found, Id keeps the value a new CLS_FoliosControlInfo
                ' starts with, and the detail query filters on that value.
                Comando = String.Format("Select * from {0} where NUM_DOC = {1}", TableNameDET, FoliosControl.Id)
                Dim dt1 As System.Data.DataTable = SqlHelper.ExecuteDatatable(Comando, ConnectionString, CommandTimeout:=999)
                If Not dt1 Is Nothing Then
                    If dt1.Rows.Count > 0 Then
                        For Each Rows As DataRow In dt1.Rows
                            Dim FoliosControlDet As New CLS_FoliosControlDetalleInfo
                            ' A null purchase date becomes the current time and a null quantity
                            ' becomes 0.
                            FoliosControlDet.FechaCompra = IIf(IsDBNull(Rows("FechaCompra")), Now, Rows("FechaCompra"))
                            FoliosControlDet.Cantidad = IIf(IsDBNull(Rows("Cantidad")), 0, Rows("Cantidad"))
                            FoliosControlDet.SerialKeyDET = IIf(IsDBNull(Rows("SerialKeyDET")), Now, Rows("SerialKeyDET"))
                            FoliosControl.Folios.Add(FoliosControlDet)
                        Next
                    End If
                End If

                Return FoliosControl

            Catch ex As Exception
                Dim sMsg As String = String.Format("GetEntityObject.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New Exception(sMsg)
            End Try

        End Function

        ''' <summary>
        ''' Writes a new header with the consumed count, the bought count and a freshly encoded key.
        ''' It also writes one detail field list per entry in Folios, in list order. The key
        ''' returned by InsertinBook is stored back into EntityObject.Id.
        ''' </summary>
        Public Function Insert(ByVal EntityObject As CLS_FoliosControlInfo) As Integer
            Try
                Dim CnCs As New List(Of CLS_FieldValues)
                Dim CnDetCs As List(Of CLS_FieldValues)
                Dim CnDetCsAset As New List(Of List(Of CLS_FieldValues))
                With EntityObject
                    ' The key is rebuilt from the current counts, so the decoded key and the plain
                    ' columns agree. For example, 500 bought and 20 consumed encode
                    ' "code-0-500-20".
                    .SerialKeyENC = Funciones.Codifica_(String.Format("{0}-0-{1}-{2}", [GLOBAL].CONFIG.ProjectCode, .FoliosComprados.ToString, .FolioConsumidos.ToString))
                    CnCs.Add(New CLS_FieldValues("FoliosConsumidos", CType(.FolioConsumidos, String), eBOOK.DataLayer.ModEnums.FieldType.Number))
                    CnCs.Add(New CLS_FieldValues("FoliosComprados", CType(.FoliosComprados, String), eBOOK.DataLayer.ModEnums.FieldType.Number))
                    CnCs.Add(New CLS_FieldValues("SerialKeyENC", CType(.SerialKeyENC, String), eBOOK.DataLayer.ModEnums.FieldType.String))
                End With

                For Each CnDet As CLS_FoliosControlDetalleInfo In EntityObject.Folios
                    CnDetCs = New List(Of CLS_FieldValues)
                    With CnDet
                        ' Each detail key encodes the purchase date as an 8-digit yyyyMMdd string
                        ' followed by the quantity. This value is computed and stored but never
                        ' decoded anywhere in this class.
                        .SerialKeyDET = Funciones.Codifica_(String.Format("{0}-0-{1}-{2}", [GLOBAL].CONFIG.ProjectCode, .FechaCompra.ToString("yyyyMMdd"), .Cantidad.ToString))
                        CnDetCs.Add(New CLS_FieldValues("FechaCompra", CType(.FechaCompra, String), eBOOK.DataLayer.ModEnums.FieldType.Datetime))
                        CnDetCs.Add(New CLS_FieldValues("Cantidad", CType(.Cantidad, String), eBOOK.DataLayer.ModEnums.FieldType.Number))
                        CnDetCs.Add(New CLS_FieldValues("SerialKeyDET", CType(.SerialKeyDET, String), eBOOK.DataLayer.ModEnums.FieldType.String))
                    End With
                    CnDetCsAset.Add(CnDetCs)
                Next

                Dim NewKeyId As Integer = Functions.InsertinBook(BookName, CnCs, CnDetCsAset, ConnectionString)
                EntityObject.Id = NewKeyId
                Return NewKeyId
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Mirrors Insert: it re-encodes the header and detail keys the same way and passes the
        ''' current Id to UpdateinBook. Whatever UpdateinBook returns is then written into
        ''' EntityObject.Id and returned.
        ''' </summary>
        Public Function Update(ByVal EntityObject As CLS_FoliosControlInfo) As Integer
            Try
                Dim CnCs As New List(Of CLS_FieldValues)
                Dim CnDetCs As List(Of CLS_FieldValues)
                Dim CnDetCsAset As New List(Of List(Of CLS_FieldValues))
                With EntityObject
                    .SerialKeyENC = Funciones.Codifica_(String.Format("{0}-0-{1}-{2}", [GLOBAL].CONFIG.ProjectCode, .FoliosComprados.ToString, .FolioConsumidos.ToString))
                    CnCs.Add(New CLS_FieldValues("FoliosConsumidos", CType(.FolioConsumidos, String), eBOOK.DataLayer.ModEnums.FieldType.Number))
                    CnCs.Add(New CLS_FieldValues("FoliosComprados", CType(.FoliosComprados, String), eBOOK.DataLayer.ModEnums.FieldType.Number))
                    CnCs.Add(New CLS_FieldValues("SerialKeyENC", CType(.SerialKeyENC, String), eBOOK.DataLayer.ModEnums.FieldType.String))
                End With

                For Each CnDet As CLS_FoliosControlDetalleInfo In EntityObject.Folios
                    CnDetCs = New List(Of CLS_FieldValues)
                    With CnDet
                        .SerialKeyDET = Funciones.Codifica_(String.Format("{0}-0-{1}-{2}", [GLOBAL].CONFIG.ProjectCode, .FechaCompra.ToString("yyyyMMdd"), .Cantidad.ToString))
                        CnDetCs.Add(New CLS_FieldValues("FechaCompra", CType(.FechaCompra, String), eBOOK.DataLayer.ModEnums.FieldType.Datetime))
                        CnDetCs.Add(New CLS_FieldValues("Cantidad", CType(.Cantidad, String), eBOOK.DataLayer.ModEnums.FieldType.Number))
                        CnDetCs.Add(New CLS_FieldValues("SerialKeyDET", CType(.SerialKeyDET, String), eBOOK.DataLayer.ModEnums.FieldType.String))
                    End With
                    CnDetCsAset.Add(CnDetCs)
                Next

                Dim AffectedRows As Integer = Functions.UpdateinBook(BookName, CnCs, CnDetCsAset, EntityObject.Id, ConnectionString)
                EntityObject.Id = AffectedRows
                Return AffectedRows
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Computes folio totals and returns them without persisting anything. If a header row
        ''' already exists, it first negates the ranges of direction-0 series and loads the stored
        ''' entity. It then adds bought and consumed totals taken from the remaining positive series
        ''' ranges. If no header row exists, it also adds purchase rows fetched from the license
        ''' service.
        ''' </summary>
        Public Function SetFoliosControl() As CLS_FoliosControlInfo
            Dim Resultado As CLS_FoliosControlInfo = Nothing
            Try
                Dim FoliosControl As New CLS_FoliosControlInfo
                Dim FoliosControlDet As New CLS_FoliosControlDetalleInfo
                Dim TableNameFolios As String = Functions.GetHeaderTableName(BookName, ConnectionString)
                Dim TableName As String = "", TableNameDet As String = ""
                TableName = Functions.GetHeaderTableName(CLS_SerieDAO.BookName, ConnectionString)
                TableNameDet = Functions.GetDetailTableName(CLS_SerieDAO.BookName, ConnectionString)
                Dim TableNameTipoComp As String = Functions.GetHeaderTableName(CLS_TipoComprobanteDAO.BookName, ConnectionString)

                Dim Comando As String = String.Format("Select count(*) from {0} where NUM_DOC > 0 ", TableNameFolios)
                Dim CantidadFolios As Integer = SqlHelper.ExecuteScalar(Comando, ConnectionString)
                If Not IsDBNull(CantidadFolios) AndAlso CantidadFolios > 0 Then
                    ' Negating FirstFolio and LastFolio hides those ranges from the positive-only
                    ' subqueries below. The "> 0" filter keeps a repeated run from flipping ranges
                    ' back to positive. It only touches active series whose operation type has
                    ' cfdtype 1 or 2 and cfddirection 0.
                    Comando = String.Format("update {1} set FirstFolio = FirstFolio * -1, LastFolio =  LastFolio * -1 where (FirstFolio > 0 and LastFolio > 0) and num_doc IN " & _
                                            "(select num_doc from {0} as E WHERE (E.OperationType IN (select num_doc from {2} where num_doc > 0 and cfdtype in (1,2) and cfddirection = 0)) AND (E.Active = 1) AND E.NUM_DOC > 0)", TableName, TableNameDet, TableNameTipoComp)
                    Dim RowsAfect As Integer = SqlHelper.ExecuteNonQuery(Comando, ConnectionString)
                    FoliosControl = GetEntityObject()
                End If

                Dim ComandoFoliosConsumimidosNew As New Text.StringBuilder

                ' Builds one batch that creates a temp table with one row per qualifying series.
                ' For each series it stores the lowest positive FirstFolio and the highest
                ' positive LastFolio across its detail rows. It then sums those rows and drops the
                ' temp table, all in the same call.
                ComandoFoliosConsumimidosNew.AppendFormat("SELECT E.Series, E.NextFolio, {0}", vbCrLf)
                ComandoFoliosConsumimidosNew.AppendFormat("(SELECT MIN(D.FirstFolio) FROM {0} D WHERE D.NUM_DOC = E.NUM_DOC AND D.FirstFolio>0) AS FirstFolio, {1}", TableNameDet, vbCrLf)
                ComandoFoliosConsumimidosNew.AppendFormat("(SELECT MAX(D.LastFolio) FROM {0} D WHERE D.NUM_DOC = E.NUM_DOC AND D.LastFolio>0) AS LastFolio, {1}", TableNameDet, vbCrLf)
                ComandoFoliosConsumimidosNew.AppendFormat("CAST(0.0 AS FLOAT) AS TOTAL, CAST(0.0 AS FLOAT) AS RESTAN {0}", vbCrLf)
                ComandoFoliosConsumimidosNew.AppendFormat("INTO #FOLIOS_TMP {0}", vbCrLf)
                ComandoFoliosConsumimidosNew.AppendFormat("FROM {0} E {1}", TableName, vbCrLf)
                ' Direction 2 is also included here. However, direction-0 series negated just
                ' above no longer have positive ranges, so their MIN and MAX come back NULL.
                ComandoFoliosConsumimidosNew.AppendFormat("WHERE (E.OperationType IN (select num_doc from {0} where num_doc > 0 and cfdtype in (1,2) and cfddirection in (0,2))) AND (E.Active = 1) AND E.NUM_DOC > 0 {1}", TableNameTipoComp, vbCrLf)
                ComandoFoliosConsumimidosNew.AppendFormat("ORDER BY SERIES {0}", vbCrLf)
                ' For example, with FirstFolio 1, LastFolio 100 and NextFolio 41, TOTAL is 100 and
                ' RESTAN is 60. A series with NULL bounds gets NULL, and SUM ignores it.
                ComandoFoliosConsumimidosNew.AppendFormat("UPDATE #FOLIOS_TMP SET TOTAL = LastFolio - FirstFolio + 1, RESTAN = LastFolio - NextFolio + 1 {0}", vbCrLf)
                ' Consumed is bought minus remaining, so the series above contributes 100 bought
                ' and 40 consumed. ISNULL turns an empty temp table into zeros.
                ComandoFoliosConsumimidosNew.AppendFormat("SELECT  isnull(SUM(TOTAL),0) AS FOLIOSCOMPRADOS,isnull(SUM(TOTAL),0)- isnull(SUM(RESTAN),0) AS FOLIOSCONSUMIDOS, isnull(SUM(RESTAN),0) AS RESTAN FROM  #FOLIOS_TMP {0}", vbCrLf)
                ComandoFoliosConsumimidosNew.AppendFormat("DROP TABLE #FOLIOS_TMP {0}", vbCrLf)

                Dim dt As System.Data.DataTable = SqlHelper.ExecuteDatatable(ComandoFoliosConsumimidosNew.ToString, ConnectionString)
                ' Totals are merged only when some folios were bought. Otherwise the entity keeps
                ' only the values loaded from the stored header.
                If Not dt Is Nothing AndAlso (dt.Rows.Count > 0 And dt.Rows(0).Item("FOLIOSCOMPRADOS") > 0) Then
                    If IsDBNull(FoliosControl.FolioConsumidos) Then FoliosControl.FolioConsumidos = 0
                    If IsDBNull(FoliosControl.FoliosComprados) Then FoliosControl.FoliosComprados = 0
                    ' The new totals are added to the stored counts rather than replacing them.
                    FoliosControl.FolioConsumidos += dt.Rows(0).Item("FOLIOSCONSUMIDOS")
                    FoliosControl.FoliosComprados += dt.Rows(0).Item("FOLIOSCOMPRADOS")
                    FoliosControlDet.FechaCompra = Now
                    ' Records a single purchase detail dated now whose quantity is the whole
                    ' bought total from the series ranges.
                    FoliosControlDet.Cantidad = dt.Rows(0).Item("FOLIOSCOMPRADOS")
                    FoliosControl.Folios.Add(FoliosControlDet)
                End If
                'Se agrega la fecha de compra y la cantidad a los folios, se hace un llamado directo al servicio de licencias con la licencia y proyecto actual
                If Not IsDBNull(CantidadFolios) AndAlso CantidadFolios = 0 Then
                    ' Runs only when no header row exists. It asks the license service for the
                    ' downloaded folios of the configured license and project.
                    Dim LicenseServ As New Service
                    LicenseServ.UserAgent = "Apache-HttpClient/4.1.1 (java 1.5)"
                    LicenseServ.AuthSoapHdValue = New AuthSoapHd With {.UserName = EncryptUser, .Password = EncryptPass}
                    Dim dtLic As New DataTable
                    dtLic = LicenseServ.GetFoliosDescargados(CONFIG.LicenseCode, CONFIG.ProjectCode)
                    If Not IsNothing(dtLic) Then
                        ' Each returned row becomes a purchase detail dated Fha_Alta with quantity
                        ' credito minus cargo, so credito 500 and cargo 100 give 400. That
                        ' quantity is also added to FoliosComprados.
                        For Each rowFoliosDet As DataRow In dtLic.Rows
                            Dim FoliosControlDet1 As New CLS_FoliosControlDetalleInfo
                            FoliosControlDet1.FechaCompra = rowFoliosDet("Fha_Alta")
                            FoliosControlDet1.Cantidad = rowFoliosDet("credito") - rowFoliosDet("cargo")
                            FoliosControl.Folios.Add(FoliosControlDet1)
                            FoliosControl.FoliosComprados += FoliosControlDet1.Cantidad
                        Next
                    End If
                End If

                Resultado = FoliosControl
            Catch ex As Exception
                Throw ex
            End Try
            Return Resultado
        End Function

        ''' <summary>
        ''' Negates the positive FirstFolio and LastFolio pairs of active series whose operation
        ''' type has cfdtype 1 or 2 and cfddirection 0 or 2. It returns the number of detail rows
        ''' changed. Ranges that are already negative are skipped, so a second call changes nothing.
        ''' </summary>
        Public Function DeactivateOldFolios() As Integer
            Try
                Dim TableName As String = Functions.GetHeaderTableName(CLS_SerieDAO.BookName, ConnectionString)
                Dim TableNameDet As String = Functions.GetDetailTableName(CLS_SerieDAO.BookName, ConnectionString)
                Dim TableNameTipoComp As String = Functions.GetHeaderTableName(CLS_TipoComprobanteDAO.BookName, ConnectionString)

                Dim Comando As String = String.Format("update {1} set FirstFolio = FirstFolio * -1, LastFolio =  LastFolio * -1 where (FirstFolio > 0 and LastFolio > 0) and num_doc IN " & _
                                        "(select num_doc from {0} as E WHERE (E.OperationType IN (select num_doc from {2} where num_doc > 0 and cfdtype in (1,2) and cfddirection in (0,2))) AND (E.Active = 1) AND E.NUM_DOC > 0)", TableName, TableNameDet, TableNameTipoComp)
                Dim RowsAfect As Integer = SqlHelper.ExecuteNonQuery(Comando, ConnectionString)
                Return RowsAfect
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Reloads the entity, adds one to the consumed count and rewrites the header's two counts
        ''' and its key. Only the update runs on the caller's Transaction; the reload uses this
        ''' DAO's ConnectionString.
        ''' </summary>
        Public Function GetFoliosControl(ByVal Transaction As CLS_SqlCommandWithTransaction) As CLS_FoliosControlInfo
            Try
                Dim TableName As String = Functions.GetHeaderTableName(BookName, ConnectionString)
                Dim FoliosControlInf As New CLS_FoliosControlInfo
                FoliosControlInf = GetEntityObject()
                If Not IsNothing(FoliosControlInf) Then
                    Dim Comando As New Text.StringBuilder
                    ' The key is re-encoded after the increment so that it stays consistent with
                    ' the FoliosConsumidos column. For example, 500 bought and 20 consumed become
                    ' 21 consumed with key "code-0-500-21".
                    FoliosControlInf.FolioConsumidos += 1
                    Dim SerialKeyENC As String = Funciones.Codifica_(String.Format("{0}-0-{1}-{2}", [GLOBAL].CONFIG.ProjectCode, FoliosControlInf.FoliosComprados.ToString, FoliosControlInf.FolioConsumidos.ToString))
                    Comando.AppendFormat("declare @FoliosConsumidos bigint {0}", vbCrLf)
                    Comando.AppendFormat("set @FoliosConsumidos = {0}{1}", FoliosControlInf.FolioConsumidos.ToString, vbCrLf)
                    ' The statement targets the header row by the Id that GetEntityObject read.
                    Comando.AppendFormat("update {0} set FoliosConsumidos = {1}, FoliosComprados = {2}, SerialKeyENC = '{3}'  where num_doc = {4}", TableName, FoliosControlInf.FolioConsumidos.ToString, _
                                         FoliosControlInf.FoliosComprados.ToString, SerialKeyENC, FoliosControlInf.Id)
                    Dim Id As Long = Transaction.ExecuteScalar(Comando.ToString)
                End If
                ' The returned entity already carries the incremented consumed count.
                Return FoliosControlInf
            Catch ex As Exception
                Throw New Exception(String.Format("CLS_SerieDAO.GetSerieBySerie: {0}", ex.Message))
            End Try
        End Function

#End Region
    End Class
End Namespace
