' Loads the tables this form works from: the header and detail tables of the book picked in
' SerieFacturas, the account and department catalogs, and the invoices across all series whose
' cxcFolioPoliza or cxcFolioPolizaCanc is still empty. Each loader builds a SQL string, runs it
' through SqlHelper.ExecuteDatatable on CONFIG.SystemConnectionString, and keeps the result in a
' class-level DataTable. ConfigInfo is shared state: load_FacturasPdtesContabilizar fetches it
' when it is Nothing, and the other loaders and ValidaConfigGral read it. ValidaConfigGral looks
' accounts up in dt_CatalogoCuentas, so carga_dtCatalogoCuentas must run before it. Errors are
' shown in a message box rather than thrown.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.PROCNASA.[GLOBAL]

Partial Public Class frmIntrfsDalvatixPolizasECUA
    Inherits WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Holds the last result of carga_dtFacturasCanceladas, which also returns the same table
    ''' instance.
    ''' </summary>
    Dim dtFacturas As DataTable
    Dim dtFacturasDetalles As DataTable
    ''' <summary>
    ''' Series list, loaded only once by load_FacturasPdtesContabilizar; later calls reuse it until
    ''' it is set back to Nothing.
    ''' </summary>
    Dim dtSeries As DataTable

    '+++Utilerías++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Dim HasAnError As Integer

    Dim ConfigBAL As New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ConfigGralBAL
    Dim ConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo


    ''' <summary>
    ''' Account keys copied from ConfigInfo by ValidaConfigGral; they hold values only after that
    ''' function has run.
    ''' </summary>
    Dim cuenta_IVA16 As String
    Dim cuenta_IVA11 As String
    Dim cuenta_Desctos As String
    Dim cuenta_ISH As String
    Dim cuenta_Propina As String

    Dim dt_CatalogoCuentas As DataTable
    Dim dt_CatalogoDeptos As DataTable
    Dim MesProceso As Integer
    Dim AnioProceso As Integer

    ''' <summary>
    ''' Set as a side effect of carga_dtFacturasCanceladas, so later code can reach the selected
    ''' book without fetching it again.
    ''' </summary>
    Dim Book_PreFacturas As CLS_BookInfo
    Dim dtFacturasPdtesContabilizar As DataTable

    ''' <summary>
    ''' Returns cancelled, generated invoices of the book chosen in SerieFacturas whose cancellation
    ''' day falls in the FhaInicial–FhaFinal range. It reads ConfigInfo without loading it, so
    ''' ConfigInfo must already be set. On any failure it shows a message and returns Nothing.
    ''' </summary>
    Private Function carga_dtFacturasCanceladas() As DataTable
        Dim dt As DataTable = Nothing
        Try

            Dim SerieSelect_PreFact As Integer
            SerieSelect_PreFact = CInt(SerieFacturas.SelectedValue)
            ' The selected value of SerieFacturas is used directly as the book id.
            Dim BookId_PreFact As Integer = SerieSelect_PreFact
            Book_PreFacturas = New CLS_Book().GetBook(BookId_PreFact)

            If Book_PreFacturas IsNot Nothing Then

                Dim TablaNameEnc_PreFact As String = Book_PreFacturas.HeaderTableName

                Dim sSQL As String = "SELECT * FROM " & TablaNameEnc_PreFact

                sSQL &= " WHERE isGenerated = 1 and isCancelled = 1 AND num_doc > 0 "

                'Filtro por Fecha
                sSQL &= " AND (dateadd(dd, datediff(dd, 0, CancelledOn ), 0) >=  '" & Format(FhaInicial.DateTime.Date, "MM/dd/yyyy") & "'"
                sSQL &= " AND dateadd(dd, datediff(dd, 0, CancelledOn ), 0) <=  '" & Format(FhaFinal.DateTime.Date, "MM/dd/yyyy") & "')"

                ' Filtro segun configuracion
                If ConfigInfo.FiltraFacturasAPolizas = "S" AndAlso ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                    sSQL &= " AND MetodoDePago = '" & ConfigInfo.CveFiltroFacturasAPolizas.Replace("'", "''") & "'"
                End If

                sSQL &= " ORDER BY CancelledOn"

                dtFacturas = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, CONFIG.SystemConnectionString)

                dt = dtFacturas

            End If

        Catch ex As Exception
            MessageBox.Show("carga_dtFacturas: " & ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Loads every detail row with num_doc &gt; 0 from the selected book's detail table, with no
    ''' date or header filter. Matching details to headers is left to the caller.
    ''' </summary>
    Private Function carga_dtFacturasDetalles() As DataTable
        Dim dt As DataTable = Nothing
        Try

            Dim SerieSelect_PreFact As Integer
            SerieSelect_PreFact = CInt(SerieFacturas.SelectedValue)
            Dim BookId_PreFact As Integer = SerieSelect_PreFact
            Dim Book As CLS_BookInfo = New CLS_Book().GetBook(BookId_PreFact)

            If Book IsNot Nothing Then
                Dim TablaDetallePolizasName As String = Book.DetailTableName
                Dim sSQL As String = ""

                sSQL = "SELECT * FROM " & TablaDetallePolizasName
                sSQL &= " WHERE num_doc > 0 "

                dtFacturasDetalles = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, CONFIG.SystemConnectionString)

                dt = dtFacturasDetalles
            End If

        Catch ex As Exception
            MessageBox.Show("carga_dtFacturasDetalles: " & ex.Message)
            HasAnError += 1
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Builds one SELECT per series and joins them with UNION. A row is pending when it is
    ''' generated with no cxcFolioPoliza, or when it is cancelled in the given year and month with
    ''' no cxcFolioPolizaCanc. Returns Nothing when there are no series or when an error occurs. The
    ''' parameters shadow the MesProceso and AnioProceso fields.
    ''' </summary>
    Public Function load_FacturasPdtesContabilizar(AnioProceso As Integer, MesProceso As Integer) As DataTable
        Dim dt As DataTable = Nothing
        Dim sSQL As String = ""
        Try
            Dim TablaNameEnc As String
            Dim bookId As Integer

            If dtSeries Is Nothing Then
                ' The series list comes from the header table of the book named "eFact_Folios";
                ' each of its rows carries a BookId.
                Dim BookC As CLS_BookInfo = New CLS_Book().GetBook("eFact_Folios")
                dtSeries = CargaSeries(BookC.HeaderTableName)
            End If


            If dtSeries.Rows.Count = 0 Then
                dt = Nothing
                Return dt
            End If

            If ConfigInfo Is Nothing Then
                ConfigInfo = ConfigBAL.GetEntityObject
            End If

            ' UNION also removes duplicate rows across the series queries, unlike UNION ALL.
            Dim strUnion As String = "UNION"
            Dim series As Integer = dtSeries.Rows.Count
            Dim indice As Integer = 1

            For Each dr As DataRow In dtSeries.Rows
                bookId = CInt(dr("BookId"))

                TablaNameEnc = New CLS_Book().GetBook(bookId).HeaderTableName

                'sql header
                sSQL &= "Select CVE_BLOQ as BookId, NUM_DOC,RFC,RazonSocial,NombreComercial,InvoiceDate,FolioSerie,FolioNumber,TOT_Importe, IVACalculado,TotalaPagar, Descuento, numIVA, ISHimporte, IsGenerated, IsCancelled, CancelledOn,cxcFolioPoliza,cxcFolioPolizaCanc, MetodoDePago, Observaciones10,Propina,UUID,CveCtaContable FROM " & TablaNameEnc & " WHERE (isGenerated = 1 AND (cxcFolioPoliza=''  or cxcFolioPoliza is NULL)) OR (isCancelled = 1 AND (cxcFolioPolizaCanc=''  or cxcFolioPolizaCanc is NULL) AND (year(CancelledOn) = " & AnioProceso & " AND MONTH(CancelledOn) = " & MesProceso & "))"

                ' UNION goes only between queries. With 3 series, indice is 1 and 2 on the first
                ' two passes, so the separator is added, and 3 on the last pass, so nothing
                ' trails.
                sSQL &= IIf(series > indice, vbCrLf & strUnion & vbCrLf, "")
                indice += 1
            Next

            dtFacturasPdtesContabilizar = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, CONFIG.SystemConnectionString)

            ' Filtro segun configuracion
            If ConfigInfo.FiltraFacturasAPolizas = "S" AndAlso ConfigInfo.CveFiltroFacturasAPolizas <> "" Then
                sSQL &= " AND MetodoDePago = '" & ConfigInfo.CveFiltroFacturasAPolizas & "'"

                Dim dtFacturasPdtesContabilizarEspecifico As DataTable
                ' Clone copies only the columns, so the filtered table starts empty and ImportRow
                ' fills it with the matching rows.
                dtFacturasPdtesContabilizarEspecifico = dtFacturasPdtesContabilizar.Clone

                Dim rows() As DataRow = dtFacturasPdtesContabilizar.Select("MetodoDePago = '" & ConfigInfo.CveFiltroFacturasAPolizas.Replace("'", "''") & "'")
                If rows IsNot Nothing AndAlso rows.Count > 0 Then
                    For Each dr As DataRow In rows
                        dtFacturasPdtesContabilizarEspecifico.ImportRow(dr)
                    Next
                End If

                If dtFacturasPdtesContabilizarEspecifico IsNot Nothing Then
                    ' EstatusImportacion is added after the query so each returned row starts with
                    ' a DBNull status that callers can set. Both return paths add the column.
                    dtFacturasPdtesContabilizarEspecifico.Columns.Add("EstatusImportacion", GetType(Boolean))
                End If

                dt = dtFacturasPdtesContabilizarEspecifico

                Return dt

            End If

            If dtFacturasPdtesContabilizar IsNot Nothing Then
                dtFacturasPdtesContabilizar.Columns.Add("EstatusImportacion", GetType(Boolean))
            End If

            dt = dtFacturasPdtesContabilizar

        Catch ex As Exception
            MessageBox.Show("load_FacturasPdtesContabilizar: " & ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Copies the configured account keys into the class fields and checks them. The IVA 16%
    ''' account is required; IVA 11%, discount, ISH and tip accounts are checked only when not
    ''' empty. Each must exist in dt_CatalogoCuentas at level 8. The first failure shows a message
    ''' and returns False. If an exception is caught, the function reaches its end without a Return
    ''' and yields the Boolean default, False.
    ''' </summary>
    Private Function ValidaConfigGral() As Boolean
        Try

            If ConfigInfo IsNot Nothing Then
                cuenta_IVA16 = ConfigInfo.CveCtaIva16
                cuenta_IVA11 = ConfigInfo.CveCtaIva11
                cuenta_Desctos = ConfigInfo.CveCtaDescuento
                cuenta_ISH = ConfigInfo.CveCtaISH
                cuenta_Propina = ConfigInfo.CveCtaPropinaFront

                If cuenta_IVA16 = "" Then
                    MessageBox.Show("Falta configurar en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                Else
                    ' After the empty test above, cuenta_IVA16 is known to be not empty here, so
                    ' only the catalog check decides.
                    If cuenta_IVA16 <> "" AndAlso Not validaExisteCuentaNivel8(cuenta_IVA16) Then
                        MessageBox.Show("Cuenta Contable [" & cuenta_IVA16 & "] para Iva 16% configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                    End If
                End If

                If cuenta_IVA11 <> "" AndAlso Not validaExisteCuentaNivel8(cuenta_IVA11) Then
                    MessageBox.Show("Cuenta Contable para Iva 11% configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

                If cuenta_Desctos <> "" AndAlso Not validaExisteCuentaNivel8(cuenta_Desctos) Then
                    MessageBox.Show("Cuenta Contable para Desctos. configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

                If cuenta_ISH IsNot Nothing AndAlso cuenta_ISH <> "" AndAlso Not validaExisteCuentaNivel8(cuenta_ISH) Then
                    MessageBox.Show("Cuenta Contable para ISH configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

                If cuenta_Propina IsNot Nothing AndAlso cuenta_Propina <> "" AndAlso Not validaExisteCuentaNivel8(cuenta_Propina) Then
                    MessageBox.Show("Cuenta Contable para Propina configurada en el book 'eConfigGral', no existe o no es de nivel 8.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If


            Else
                MessageBox.Show("No está configurado en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            Return True

        Catch ex As Exception
            MessageBox.Show("carga_dtcxcConfigGral: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Takes the first catalog row whose CveCtaContable matches. NivelSum is trimmed and converted
    ''' to Double, and it must equal 8: "8" passes, "7" or no match returns False. If NivelSum
    ''' cannot be converted, the Catch shows a message and also returns False.
    ''' </summary>
    Private Function validaExisteCuentaNivel8(CveCtaContable As String) As Boolean

        Try

            ' The key is placed in the DataTable.Select filter without doubling quotes, so a key
            ' that contains a quote makes Select throw, which ends in the Catch.
            Dim rows1() As DataRow = dt_CatalogoCuentas.Select("CveCtaContable = '" & CveCtaContable & "'")
            If rows1 IsNot Nothing AndAlso rows1.Length > 0 Then
                If CDbl(rows1(0).Item("NivelSum").ToString.Trim) <> 8 Then

                    Return False
                End If
            Else
                Return False
            End If

            Return True

        Catch ex As Exception
            MessageBox.Show("carga_dtcxcConfigGral: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the account catalog that validaExisteCuentaNivel8 searches; rows with num_doc &lt;= 0
    ''' are left out.
    ''' </summary>
    Private Sub carga_dtCatalogoCuentas()
        Try

            Dim sSQL As String = ""

            sSQL = "SELECT * FROM eCuentaContable "
            sSQL &= " WHERE num_doc > 0 "

            dt_CatalogoCuentas = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, CONFIG.SystemConnectionString)

        Catch ex As Exception
            MessageBox.Show("carga_dtCatalogoCuentas: " & ex.Message)
            HasAnError += 1
        End Try
    End Sub

    ''' <summary>
    ''' Loads the department catalog into dt_CatalogoDeptos with the same num_doc &gt; 0 filter as
    ''' the account catalog.
    ''' </summary>
    Private Sub carga_dtCatalogoDeptos()
        Try

            Dim sSQL As String = ""

            sSQL = "SELECT * FROM eDepartamentoContable "
            sSQL &= " WHERE num_doc > 0 "

            dt_CatalogoDeptos = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, CONFIG.SystemConnectionString)

        Catch ex As Exception
            MessageBox.Show("carga_dtCatalogoDeptos: " & ex.Message)
            HasAnError += 1
        End Try
    End Sub

End Class
