' Polls the interface table for pending documents and turns each one into a saved operation and,
' unless it is editable, into a stamped or cancelled comprobante. ProcessFacturas drives
' everything in a fixed order: GetInfoFromFile loads the database row and then the pipe-delimited
' header and detail files, SetFolioNumber resolves the series, and SetValuesToOperation builds the
' operation. After that the loop either prints a prefactura or creates or cancels the comprobante,
' sends it by mail or printer, and moves the source files into a year-month and series folder. The
' steps share one CLS_FileInfo per file and the m_InterfaseDAO field; any failure sends the files
' to an error folder and records the error message.
Imports MinetraLogic.CNX
Imports MinetraLogic.CNT_MASTER_BAL
Imports MinetraLogic.CNT_MASTER_INFO
Imports System.IO
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataAccessLayer.Interfase
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.LayoutObjects.Interfase
Imports MinetraLogic.CNC_PAR_FinancialParamaterBAL
Imports MinetraCore.CNC_N_File
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Layout
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Complementos
Imports LORVAVEX.PROCNASA.GLOBAL
Imports System.Globalization

Namespace BusinessLayer.Interfase

    ''' <summary>
    ''' Implements the Dalvatix file interface; only ProcessFacturas starts work, and the other
    ''' public members are the steps it calls for each pending file.
    ''' </summary>
    Public Class CLS_InterfaseBAL
        Implements IDalvatixFilesInterfase
        ''' <summary>
        ''' Shared by ProcessFacturas, GetInfoFromFile (which replaces it) and SetFolioNumber, so it
        ''' must be assigned before SetFolioNumber runs or its Update call has no object.
        ''' </summary>
        Private m_InterfaseDAO As CLS_InterfaseDAO

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Runs forever: each pass asks the DAO for pending files, processes every row on its own,
        ''' writes each row's final state back, then sleeps. Only an exception outside the per-file
        ''' Try (for example from GetFilesToProcesses) ends the loop, and it is rethrown to the
        ''' caller.
        ''' </summary>
        Public Sub ProcessFacturas() Implements IDalvatixFilesInterfase.ProcessFacturas
            Dim i As Integer
            Dim iOpId As Integer
            Dim mOperationInfo As CLS_OperacionInfo
            Dim mComprobanteInfo As CLS_ComprobanteInfo
            Dim dtFilesToProcess As DataTable
            Dim rFileToProcess As DataRow
            Dim fileInfo As CLS_FileInfo = Nothing
            Dim serieInfo As CLS_SerieInfo
            Dim OperBal As CLS_OperacionBAL, CfdBal As CLS_ComprobanteBAL

            Try
                ' Formatting and culture-sensitive conversions called from this thread, such as
                ' Format and Convert.ToDecimal on strings, follow es-MX conventions from here on.
                System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
                OperBal = New CLS_OperacionBAL()
                CfdBal = New CLS_ComprobanteBAL()

                m_InterfaseDAO = New CLS_InterfaseDAO
                ' There is no exit condition; the loop stops only when an exception reaches the
                ' outer Catch.
                While True
                    dtFilesToProcess = m_InterfaseDAO.GetFilesToProcesses
                    For Each rFileToProcess In dtFilesToProcess.Rows
                        Try

                            ' Fresh objects are made for every row so that values from the
                            ' previous file cannot carry over into this one.
                            fileInfo = New CLS_FileInfo
                            mOperationInfo = New CLS_OperacionInfo
                            mComprobanteInfo = New CLS_ComprobanteInfo

                            ' A null FileName becomes an empty string, and GetInfoFromFile looks
                            ' the row up by this name.
                            fileInfo.FileName = IIf(Not IsDBNull(rFileToProcess("FileName")), rFileToProcess("FileName"), "")

                            SetNewMensaje(fileInfo, 0, False, "Procesando archivo (0).")

                            SetNewMensaje(fileInfo, 888, True, "Obteniendo información de archivo (1).")
                            ' Fills fileInfo from the database row, then from the header file,
                            ' then from the detail file; an unreadable or short file throws and
                            ' goes to the Catch below.
                            i = GetInfoFromFile(fileInfo)

                            SetNewMensaje(fileInfo, 888, True, "Obteniendo informacion de folios (2)")
                            ' Must run after the header is read, because the series lookup uses
                            ' the FolioSerie that the header step may have filled from the file or
                            ' from configuration.
                            Call SetFolioNumber(fileInfo)

                            ' Captured after SetFolioNumber because that call is what sets
                            ' fileInfo.Serie.
                            serieInfo = fileInfo.Serie

                            SetNewMensaje(fileInfo, 1, False, "Guardando información de documento (3)")
                            SetValuesToOperation(fileInfo, mOperationInfo)
                            ' Save returns the new operation id, which is written back so that
                            ' printing, stamping and cancelling refer to the stored record.
                            iOpId = OperBal.Save(serieInfo, mOperationInfo)

                            mOperationInfo.Id = iOpId
                            mOperationInfo.Serie = fileInfo.Serie
                            SetNewMensaje(fileInfo, 1, True, "Información almacenada correctamente(3)")

                            ' Editable documents stop after saving: they are marked processed,
                            ' persisted right here, and given a prefactura print. Continue For
                            ' then skips the stamping, mailing, relocation and the final Update
                            ' below, so their files stay where they are.
                            If fileInfo.EsEditable = True Then
                                fileInfo.IsError = False
                                fileInfo.IsProcessed = True

                                m_InterfaseDAO.Update(fileInfo)

                                Call SetNewMensaje(fileInfo, 1, True, "Imprimiendo una prefactura...(4)")
                                Call OperBal.PrintPrefactura(mOperationInfo)

                                SetNewMensaje(fileInfo, 888, False, "Procesado ...OK.")

                                Continue For
                            End If

                            'Create stamp
                            SetNewMensaje(fileInfo, 2, False, "Generando sello digital CFD (4)")
                            ' A header status of "C" fetches the comprobante already stored for
                            ' this series and operation id and cancels it; any other status
                            ' creates a new CFD from the operation.
                            If fileInfo.Estatus = "C" Then
                                mComprobanteInfo = CfdBal.GetComprobante(serieInfo.Serie, iOpId)
                                CfdBal.CancelaComprobante(mComprobanteInfo, False)
                            Else
                                mComprobanteInfo = OperBal.CreateCfdWithLorvavexLibrary2(mOperationInfo)
                            End If

                            ' The ids and folio are copied back so that the Update after this Try
                            ' stores them on the interface row.
                            fileInfo.OperationID = mOperationInfo.Id
                            fileInfo.ComprobanteID = mComprobanteInfo.Id
                            fileInfo.FolioNumber = mComprobanteInfo.FolioNumber

                            fileInfo.IsGenerated = True
                            Call SetNewMensaje(fileInfo, 2, True, "Sello generado correctamente(4)")

                            'Send e-mail to cliente
                            SetNewMensaje(fileInfo, 3, False, "Imprimiendo comprobante (5)")

                            ' The comprobante type picks the delivery settings. Ingreso uses the
                            ' factura mail, print and printer options plus the auxiliary printer,
                            ' Egreso uses the nota options, and any other type is always both
                            ' mailed and printed on the factura printer.
                            Select Case (New CLS_TipoComprobanteBAL).GetTipoComprobante(mComprobanteInfo.OperationType).TipoCfd
                                Case TypeCFD.Ingreso
                                    Call CfdBal.SendByMail3(mComprobanteInfo, mOperationInfo, gSystemConfig.AutomaticSendToMailFactura, _
                                                            gSystemConfig.AutomaticSendToPrinterFactura, gSystemConfig.PrinterNameFacturas, _
                                                            gSystemConfig.PrinterNameFacturasAux, "", "")

                                Case TypeCFD.Egreso
                                    Call CfdBal.SendByMail3(mComprobanteInfo, mOperationInfo, gSystemConfig.AutomaticSendToMailNota, _
                                                            gSystemConfig.AutomaticSendToPrinterNota, gSystemConfig.PrinterNameNotas, "", "", "")

                                Case Else
                                    Call CfdBal.SendByMail3(mComprobanteInfo, mOperationInfo, True, True, gSystemConfig.PrinterNameFacturas, "", "", "")

                            End Select
                            SetNewMensaje(fileInfo, 3, True, "Impresión/Envio de forma correcta(5)")

                            'MOVE FILES
                            Call RelocateSourceFilesTo(fileInfo)

                            ' Status flags are set after relocation so that a failed move leaves
                            ' the file marked as an error rather than as processed.
                            fileInfo.IsProcessed = True
                            fileInfo.IsError = False

                            SetNewMensaje(fileInfo, 888, False, "Procesado ...OK.")
                        Catch iEx As Exception

                            ' IsError can already be True from the database column read in
                            ' GetInfoFromFile. In that case the files are not moved again and the
                            ' original message is kept; otherwise the message is wrapped and the
                            ' files go to the error folder.
                            If Not fileInfo.IsError Then
                                iEx = New CoreException(iEx.Message)
                                Call RelocateErrorFilesTo(fileInfo)
                            End If

                            fileInfo.IsError = True

                            ' The error text becomes the file's message, so it is stored by the
                            ' Update that follows.
                            SetNewMensaje(fileInfo, 999, True, iEx.Message)
                        End Try

                        ' Persists the outcome of every non-editable file, success or failure; an
                        ' exception here is dropped so that one bad row cannot stop the polling
                        ' loop.
                        Try
                            m_InterfaseDAO.Update(fileInfo)
                        Catch iEx As Exception

                        End Try

                    Next

                    ' Waits five seconds between polls of the interface table.
                    System.Threading.Thread.Sleep(5000)
                End While

            Catch iEx As Exception

                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Returns 1 after filling FileInfo from the first database row that matches its name and
        ''' then from both text files, or 0 when no row exists. In the 0 case nothing is read and
        ''' FileInfo keeps only what the caller set.
        ''' </summary>
        Public Function GetInfoFromFile(ByVal FileInfo As CLS_FileInfo) As Integer Implements IDalvatixFilesInterfase.GetInfoFromFile
            Dim dtResult As DataTable

            Try
                ' Replaces the shared DAO instance, which SetFolioNumber later uses for its
                ' Update.
                m_InterfaseDAO = New CLS_InterfaseDAO
                dtResult = m_InterfaseDAO.GetFileInfoByName(FileInfo)
                If (dtResult IsNot Nothing) AndAlso (dtResult.Rows.Count > 0) Then
                    'Set to object some file information
                    FileInfo.ID = dtResult.Rows(0)("ID")
                    FileInfo.FileName = dtResult.Rows(0)("fileName").ToString
                    FileInfo.FileEncabezado = dtResult.Rows(0)("fileNameEnc").ToString
                    FileInfo.FileDetalle = dtResult.Rows(0)("fileNameDet").ToString
                    ' Null columns become 0, so a fresh row starts as not processed, without ids
                    ' and not in error.
                    FileInfo.IsProcessed = IIf(Not IsDBNull(dtResult.Rows(0)("isProcessed")), dtResult.Rows(0)("isProcessed"), 0)
                    FileInfo.OperationID = IIf(Not IsDBNull(dtResult.Rows(0)("ID_Operation")), dtResult.Rows(0)("ID_Operation"), 0)
                    FileInfo.ComprobanteID = IIf(Not IsDBNull(dtResult.Rows(0)("ID_Comprobante")), dtResult.Rows(0)("ID_Comprobante"), 0)
                    FileInfo.IsError = IIf(Not IsDBNull(dtResult.Rows(0)("error")), dtResult.Rows(0)("error"), 0)
                    FileInfo.FolioSerie = dtResult.Rows(0)("FolioSerie").ToString
                    ' Val turns a blank or non-numeric folio into 0, which lets the header supply
                    ' the folio and makes SetFolioNumber persist the resolved series.
                    FileInfo.FolioNumber = Val(dtResult.Rows(0)("FolioNumber").ToString)

                    'Header data
                    Call GetInfoHeaderFromFile(FileInfo)

                    'Detail data
                    Call GetInfoDetailsFromFile(FileInfo)
                    Return 1
                End If

                Return 0
            Catch ex As Exception

                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Reads the whole header file as one record split on pipes. It needs at least 53 fields
        ''' and maps them by position into FileInfo, looking up the branch and the comprobante type
        ''' along the way.
        ''' </summary>
        Public Sub GetInfoHeaderFromFile(ByVal FileInfo As CLS_FileInfo) Implements IDalvatixFilesInterfase.GetInfoHeaderFromFile
            Dim mStream As StreamReader = Nothing
            Dim mArray() As String
            Dim mSucursal, mTipoComprobante, mMessage As String

            Try
                ' Read with the system default ANSI code page, not UTF-8.
                mStream = New StreamReader(FileInfo.FileEncabezado, System.Text.Encoding.Default)
                Dim fechaCreacion As DateTime = System.IO.File.GetCreationTime(FileInfo.FileEncabezado)
                Dim fechaConvertida As String = Format(fechaCreacion, "HH:mm:ss")

                'Convert string into SPLITED ARRAY values
                mArray = SplitDataIntoStrings(mStream)

                'Validate ALL information in file
                If mArray.Length < 53 Then
                    mMessage = String.Format("Encabezado contiene {0} col, se requiere {1} col.", mArray.Length, 53)
                    Throw New Exception(mMessage)
                End If

                Dim sucursalBal As New CLS_SucursalBAL

                If (mArray IsNot Nothing) AndAlso (mArray.Length > 0) Then

                    Call Console.WriteLine("=======We tube aki====")


                    With FileInfo
                        ' The comprobante type key is kept here and resolved against the catalogue
                        ' near the end of this block.
                        mTipoComprobante = mArray(1).Trim

                        ' A folio number already taken from the database wins; the file's field 2
                        ' is used only when that number is 0.
                        .FolioNumber = IIf(.FolioNumber = 0, Val(mArray(2)), .FolioNumber) 'Shut down DEPRECATED
                        ' Series priority is the database value, then field 3, then the configured
                        ' branch prefix, so FolioSerie is never left blank for SetFolioNumber.
                        .FolioSerie = IIf(.FolioSerie.Trim = String.Empty, mArray(3).Trim, .FolioSerie) 'Shut down DEPRECATED
                        .FolioSerie = IIf(.FolioSerie.Trim = String.Empty, gSystemConfig.SucursalPrefix, .FolioSerie)

                        ' A branch code of "0" or blank falls back to branch 1.
                        mSucursal = IIf(mArray(4).Trim = "0" Or mArray(4).Trim = "", 1, mArray(4).Trim)
                        ' The document date is the moment of processing; no date field in the file
                        ' is read.
                        .Fecha = DateTime.Now
                        .FormaPago = mArray(6).Trim
                        .CondicionesPago = mArray(7).Trim
                        .MetodoPago = mArray(8).Trim
                        .MotivoDescuento = mArray(9).Trim
                        .Moneda = mArray(10).Trim
                        ' Val reads digits with a period decimal regardless of culture, and a rate
                        ' of 0 or an unparsable rate becomes 1. For example, "17.5" gives 17.5,
                        ' and "" gives 0 and then 1, so later currency conversion never zeroes the
                        ' amounts.
                        .Paridad = System.Convert.ToDecimal(Val(mArray(11).Trim))
                        .Paridad = IIf(.Paridad = 0, 1, .Paridad)
                        .NumeroControl = mArray(12).Trim
                        .NumeroOrden = mArray(13).Trim
                        .NumeroRemision = mArray(14).Trim

                        ' The branch record is looked up by code, and its address fields are
                        ' copied one by one into the Sucursal object already on FileInfo.
                        Dim mSurcursal As CLS_SurcursalInfo = sucursalBal.GetSucursal(mSucursal)

                        .Sucursal.Nombre = mSurcursal.Nombre
                        .Sucursal.Calle = mSurcursal.Calle
                        .Sucursal.CodigoPostal = mSurcursal.CodigoPostal
                        .Sucursal.Colonia = mSurcursal.Colonia
                        .Sucursal.Estado = mSurcursal.Estado
                        .Sucursal.Localidad = mSurcursal.Localidad
                        .Sucursal.Municipio = mSurcursal.Municipio
                        .Sucursal.NoExterior = mSurcursal.NoExterior
                        .Sucursal.NoInterior = mSurcursal.NoInterior
                        .Sucursal.Pais = mSurcursal.Pais
                        .Sucursal.Referencia = mSurcursal.Referencia

                        .Receptor.ClaveCliente = mArray(15).Trim
                        .Receptor.Rfc = mArray(16).Trim
                        .Receptor.NombreComercial = mArray(17).Trim
                        .Receptor.RazonSocial = mArray(18).Trim
                        .Receptor.DomicilioFical.Calle = mArray(19).Trim
                        .Receptor.DomicilioFical.noExterior = mArray(20).Trim
                        .Receptor.DomicilioFical.noInterior = mArray(21).Trim
                        .Receptor.DomicilioFical.Referencia = mArray(22).Trim
                        .Receptor.DomicilioFical.Colonia = mArray(23).Trim
                        .Receptor.DomicilioFical.Localidad = mArray(24).Trim
                        .Receptor.DomicilioFical.Municipio = mArray(25).Trim
                        .Receptor.DomicilioFical.Estado = mArray(26).Trim
                        .Receptor.DomicilioFical.Pais = mArray(27).Trim
                        .Receptor.DomicilioFical.CodigoPostal = mArray(28).Trim
                        .Receptor.Email = mArray(29).Trim

                        ' Only the name, legal name, colonia and state of the delivery address
                        ' come from the file.
                        .EntregarA.NombreComercial = mArray(30).Trim
                        .EntregarA.RazonSocial = mArray(31).Trim
                        .EntregarA.DomicilioFical.Colonia = mArray(32).Trim
                        .EntregarA.DomicilioFical.Estado = mArray(33).Trim

                        ' Val stops at the first character it cannot read, so a thousands
                        ' separator truncates the amount: "1,234.50" becomes 1.
                        .Subtotal = System.Convert.ToDecimal(Val(mArray(34)))
                        .DescuentoPorciento = System.Convert.ToDecimal(Val(mArray(35)))
                        .Descuento = System.Convert.ToDecimal(Val(mArray(36)))
                        .IvaRetenido = System.Convert.ToDecimal(Val(mArray(37)))
                        .IsrRetenido = System.Convert.ToDecimal(Val(mArray(38)))
                        .IvaPorciento = System.Convert.ToDecimal(Val(mArray(39)))
                        .TotalIva = System.Convert.ToDecimal(Val(mArray(40)))
                        .Total = System.Convert.ToDecimal(Val(mArray(41)))

                        ' Any currency other than PESOS or MXN (compared case-insensitively) is
                        ' converted to pesos by multiplying the amounts by Paridad; for example,
                        ' Total 100 at a rate of 17.5 becomes 1750. The percentage fields are left
                        ' unscaled.
                        If String.Compare(.Moneda.Trim(), "PESOS", True) <> 0 AndAlso _
                                String.Compare(.Moneda.Trim(), "MXN", True) <> 0 Then
                            .Subtotal = .Subtotal * .Paridad
                            .Descuento = .Descuento * .Paridad
                            .IvaRetenido = .IvaRetenido * .Paridad
                            .IsrRetenido = .IsrRetenido * .Paridad
                            .TotalIva = .TotalIva * .Paridad
                            .Total = .Total * .Paridad
                        End If

                        ' Field 42 holds the status; "C" makes ProcessFacturas cancel instead of
                        ' stamp.
                        .Estatus = mArray(42).Trim

                        .Observaciones1 = mArray(43).Trim
                        .Observaciones2 = mArray(44).Trim
                        .Observaciones3 = mArray(45).Trim
                        .Observaciones4 = mArray(46).Trim
                        .Observaciones5 = mArray(47).Trim

                        .ExtraNumerico1 = Val(mArray(48))
                        .ExtraNumerico2 = Val(mArray(49))
                        .ExtraNumerico3 = Val(mArray(50))
                        .ExtraNumerico4 = Val(mArray(51))
                        .ExtraNumerico5 = Val(mArray(52))

                        Dim comprobanteBal As New CLS_TipoComprobanteBAL
                        Dim tipoComprobante As CLS_TipoComprobanteInfo = _
                            comprobanteBal.GetTipoComprobanteByClave(mTipoComprobante)
                        .TipoComprobante = tipoComprobante
                        'Impresiones
                        Select Case .TipoComprobante.TipoCfd
                            Case TypeCFD.Egreso : .Impresiones = gSystemConfig.NumberOfCopiesNotas
                            Case TypeCFD.Ingreso : .Impresiones = gSystemConfig.NumberOfCopiesFactura
                        End Select

                        ' Field 53 is optional; only when it is present and numerically equal to 1
                        ' is the document marked editable. AndAlso ensures CInt runs only on a
                        ' value that passed IsNumeric.
                        If mArray.Length > 53 AndAlso _
                                IsNumeric(mArray(53).ToString.Trim) AndAlso _
                                CInt(mArray(53).ToString.Trim) = 1 Then
                            .EsEditable = True
                        End If

                    End With
                End If

                mStream.Close()
            Catch ex As Exception

                Throw ex
            Finally
                If mStream IsNot Nothing Then mStream.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Reads the detail file line by line into FileInfo.Detalle, one CLS_OperacionDetalleInfo
        ''' per line that starts with a pipe, converting amounts with the header's currency and
        ''' rate.
        ''' </summary>
        Public Sub GetInfoDetailsFromFile(ByVal FileInfo As CLS_FileInfo) Implements IDalvatixFilesInterfase.GetInfoDetailsFromFile
            Dim mStream As StreamReader = Nothing
            Dim mLineInfo As String
            Dim mArray() As String = Nothing
            Dim mGP As Boolean = False

            Try
                mStream = New StreamReader(FileInfo.FileDetalle, System.Text.Encoding.Default)
                ' Cleared first so that reading the same FileInfo again does not duplicate detail
                ' rows.
                FileInfo.Detalle.Clear()
                Do While Not mStream.EndOfStream
                    mLineInfo = mStream.ReadLine()
                    mArray = mLineInfo.Split("|")

                    ' Blank lines and lines that do not start with "|" are skipped; the Trim test
                    ' runs first, so Substring is never called on an empty line.
                    If (mArray IsNot Nothing) AndAlso _
                        (mLineInfo.Trim <> String.Empty AndAlso mLineInfo.Substring(0, 1) = "|") Then
                        ' Indexes 2 through 13 are read, so a row needs at least 14 fields (13
                        ' pipes when it starts with one); a single short row throws and fails the
                        ' whole file. Field 1 is never read.
                        If (mArray.Length > 13) Then
                            Dim mOperationDetailsInfo As New CLS_OperacionDetalleInfo
                            With mOperationDetailsInfo
                                .Cantidad = Val(mArray(2))
                                .Unidades = mArray(3).Trim
                                .Identificacion = mArray(4).Trim
                                .Codigo = mArray(5).Trim
                                .Descripcion = mArray(6).Trim
                                .ValorUnitario = Val(mArray(7))
                                .DescuentoPorciento = Val(mArray(8))
                                .DescuentoImporte = Val(mArray(9))
                                .IvaPorciento = Val(mArray(10))
                                .IvaImporte = Val(mArray(11))
                                .Importe = Val(mArray(12))
                                .Observaciones = mArray(13).Trim

                                ' Uses the same currency rule as the header, so the line amounts
                                ' and the header totals are expressed in the same currency.
                                ' Quantity and percentages are not scaled.
                                If String.Compare(FileInfo.Moneda.Trim(), "PESOS", True) <> 0 AndAlso _
                                    String.Compare(FileInfo.Moneda.Trim(), "MXN", True) <> 0 Then
                                    .ValorUnitario = .ValorUnitario * FileInfo.Paridad
                                    .DescuentoImporte = .DescuentoImporte * FileInfo.Paridad
                                    .IvaImporte = .IvaImporte * FileInfo.Paridad
                                    .Importe = .Importe * FileInfo.Paridad
                                End If
                            End With
                            FileInfo.Detalle.Add(mOperationDetailsInfo)
                        Else
                            Throw New Exception("Registros de detalle no tienen la cantidad de pipes [|] suficientes")
                        End If
                    End If
                Loop

                mStream.Close()
            Catch ex As Exception

                Throw ex
            Finally
                If mStream IsNot Nothing Then mStream.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Reads the foreign-trade complement file as a single pipe-split record, fills one
        ''' CLS_ComercioExteriorInfo by position and adds it to FileInfo.CCE.
        ''' </summary>
        Public Sub GetInfoCCEFromFile(ByVal FileInfo As CLS_FileInfo) Implements IDalvatixFilesInterfase.GetInfoCCEFromFile
            Dim mStream As StreamReader = Nothing
            Dim mLineInfo As String
            Dim mArray() As String = Nothing
            Dim mGP As Boolean = False

            Try
                mStream = New StreamReader(FileInfo.FileCCE, System.Text.Encoding.Default)
                ' Cleared first, so the list ends with at most one record from this file.
                FileInfo.CCE.Clear()


                mLineInfo = mStream.ReadToEnd()
                mArray = mLineInfo.Split("|")

                ' The content must start with "|", which makes index 0 empty and the data start at
                ' index 1; otherwise nothing is added.
                If (mArray IsNot Nothing) AndAlso _
                    (mLineInfo.Trim <> String.Empty AndAlso mLineInfo.Substring(0, 1) = "|") Then

                    Dim mCommerceInfo As New CLS_ComercioExteriorInfo
                    With mCommerceInfo
                        .Version = mArray(1).Trim
                        .TipoOperacion = mArray(2).Trim
                        .ClaveDePedimento = mArray(3).Trim
                        ' A blank value leaves the property at its default; a non-integer value
                        ' makes Convert.ToInt32 throw.
                        If Not String.IsNullOrEmpty(mArray(4).Trim) Then
                            .CertificadoOrigen = Convert.ToInt32(mArray(4).Trim)
                        End If

                        .NumCertificadoOrigen = mArray(5).Trim
                        .NumeroExportadorConfiable = mArray(6).Trim
                        .Incoterm = mArray(7).Trim
                        If Not String.IsNullOrEmpty(mArray(8).Trim) Then
                            .Subdivision = Convert.ToInt32(mArray(8).Trim)
                        End If

                        .Observaciones = mArray(9).Trim
                        ' Unlike Val, Convert.ToDecimal follows the thread culture, which
                        ' ProcessFacturas sets to es-MX; a blank value gives 0.
                        .TipoCambioUSD = If(Not String.IsNullOrEmpty(mArray(10).Trim), Convert.ToDecimal(mArray(10).Trim), 0D)
                        .TotalUSD = If(Not String.IsNullOrEmpty(mArray(11).Trim), Convert.ToDecimal(mArray(11).Trim), 0D)

                        .Emisor = New CLS_Emisor
                        .Emisor.Curp = mArray(12).Trim

                        .Receptor = New CLS_Receptor
                        .Receptor.Curp = mArray(13).Trim
                        .Receptor.NumRegIdTrib = mArray(14).Trim

                        .Destinatario = New CLS_Destinatario
                        .Destinatario.NumRegIdTrib = mArray(15).Trim
                        .Destinatario.Rfc = mArray(16).Trim
                        .Destinatario.Curp = mArray(17).Trim
                        .Destinatario.Nombre = mArray(18).Trim

                        .Destinatario.Domicilio = New CLS_Domicilio
                        .Destinatario.Domicilio.Calle = mArray(19).Trim
                        .Destinatario.Domicilio.NumeroExterior = mArray(20).Trim
                        .Destinatario.Domicilio.NumeroInterior = mArray(21).Trim
                        .Destinatario.Domicilio.Colonia = mArray(22).Trim
                        .Destinatario.Domicilio.Localidad = mArray(23).Trim
                        .Destinatario.Domicilio.Referencia = mArray(24).Trim
                        .Destinatario.Domicilio.Municipio = mArray(25).Trim
                        .Destinatario.Domicilio.Estado = mArray(26).Trim
                        .Destinatario.Domicilio.Pais = mArray(27).Trim
                        .Destinatario.Domicilio.CodigoPostal = mArray(28).Trim

                        .Mercancias = New List(Of CLS_Mercancia)
                        ' Goods start at index 31 in blocks of 12 fields, of which the first 10
                        ' are read; indexes 29 and 30 are not read. The loop continues while index
                        ' i exists, so each block needs at least ten fields. With 55 fields,
                        ' blocks start at 31 and 43, and the loop stops at 55.
                        Dim i As Integer = 31
                        While ((i + 1) <= (mArray.Count))

                            Dim m As New CLS_Mercancia
                            m.NoIdentificacion = mArray(i).Trim
                            m.FraccionArancelaria = mArray(i + 1).Trim
                            ' Blank values become 0; non-blank text is assigned as text and
                            ' converted to the property's type on assignment.
                            m.CantidadAduana = IIf(Not String.IsNullOrEmpty(mArray(i + 2).Trim), mArray(i + 2).Trim, 0)
                            m.UnidadAduana = mArray(i + 3).Trim
                            m.ValorUnitarioAduana = IIf(Not String.IsNullOrEmpty(mArray(i + 4).Trim), mArray(i + 4).Trim, 0)
                            m.ValorDolares = IIf(Not String.IsNullOrEmpty(mArray(i + 5).Trim), mArray(i + 5).Trim, 0)

                            m.DescripcionesEspecificas = New List(Of CLS_DescripcionEspecifica)
                            ' Each goods block carries exactly one specific description built from
                            ' the next four fields.
                            Dim d As New CLS_DescripcionEspecifica
                            d.Marca = mArray(i + 6).Trim
                            d.Modelo = mArray(i + 7).Trim
                            d.SubModelo = mArray(i + 8).Trim
                            d.NumeroSerie = mArray(i + 9).Trim
                            m.DescripcionesEspecificas.Add(d)

                            .Mercancias.Add(m)

                            i += 12
                        End While
                    End With

                    FileInfo.CCE.Add(mCommerceInfo)
                End If

                mStream.Close()
            Catch ex As Exception

                Throw ex
            Finally
                If mStream IsNot Nothing Then mStream.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Moves the header, detail and complement files into an "error" folder under the input
        ''' directory as FileName.dig, .cpo and .com, then points FileInfo at the new paths.
        ''' </summary>
        Public Sub RelocateErrorFilesTo(ByVal FileInfo As CLS_FileInfo) Implements IDalvatixFilesInterfase.RelocateErrorFilesTo
            Dim mFromFile, mToFile, mToFileDetalle, mToFileCCE As String
            Dim errorDirectory As String

            Try
                errorDirectory = gSystemConfig.InputDirectory
                ' The folder name is appended directly, so the configured input directory must end
                ' with a backslash.
                errorDirectory = errorDirectory & "error\"

                If Not Directory.Exists(errorDirectory) Then
                    Directory.CreateDirectory(errorDirectory)
                End If

                'Moving header and must be success to continue to details
                mFromFile = FileInfo.FileEncabezado
                mToFile = errorDirectory & FileInfo.FileName & ".dig"
                Dim mBackFile As String = errorDirectory & FileInfo.FileName & ".bk1"

                ' A missing source is skipped. A free target is moved into, and an occupied target
                ' is replaced while keeping a .bk backup, unless the source already is that
                ' target.
                If File.Exists(mFromFile) Then
                    If Not File.Exists(mToFile) Then
                        File.Move(mFromFile, mToFile)
                    Else
                        If mFromFile.Trim <> mToFile.Trim Then

                            File.Replace(mFromFile, mToFile, mBackFile)
                        End If
                    End If
                End If

                'Moving details file must be success
                mFromFile = FileInfo.FileDetalle
                mToFileDetalle = errorDirectory & FileInfo.FileName & ".cpo"
                mBackFile = errorDirectory & FileInfo.FileName & ".bk2"

                If File.Exists(mFromFile) Then
                    If Not File.Exists(mToFileDetalle) Then
                        File.Move(mFromFile, mToFileDetalle)
                    Else
                        If mFromFile.Trim <> mToFileDetalle.Trim Then

                            File.Replace(mFromFile, mToFileDetalle, mBackFile)

                        End If
                    End If
                End If


                mFromFile = FileInfo.FileCCE
                mToFileCCE = errorDirectory & FileInfo.FileName & ".com"
                mBackFile = errorDirectory & FileInfo.FileName & ".bk3"

                If File.Exists(mFromFile) Then
                    If Not File.Exists(mToFileCCE) Then
                        File.Move(mFromFile, mToFileCCE)
                    Else
                        If mFromFile.Trim <> mToFileCCE.Trim Then

                            File.Replace(mFromFile, mToFileCCE, mBackFile)

                        End If
                    End If
                End If

                ' The new paths are stored even for files that did not exist, so FileInfo always
                ' refers to the error-folder names afterwards.
                FileInfo.FileEncabezado = mToFile
                FileInfo.FileDetalle = mToFileDetalle
                FileInfo.FileCCE = mToFileCCE

            Catch ex As Exception
                ex = New CoreException("[" & FileInfo.FileName & "]" & ex.Message, "RelocateErrorFilesTo")
            End Try
        End Sub

        ''' <summary>
        ''' Moves a processed document's files into a folder made of "_", the year and month of
        ''' FileInfo.Fecha and the series, and updates FileInfo to the new paths; exceptions go
        ''' straight to the caller.
        ''' </summary>
        Public Sub RelocateSourceFilesTo(ByVal FileInfo As CLS_FileInfo) Implements IDalvatixFilesInterfase.RelocateSourceFilesTo
            Dim mFromFile, mToFile, mToFileDetalle, mToFileCCE As String
            Dim mBaseDirectory As String

            mBaseDirectory = gSystemConfig.InputDirectory
            ' "00##" and "0#" pad the year to four digits and the month to two, so month 3 with
            ' series A gives "_YYYY03\A\" under the input directory.
            mBaseDirectory = mBaseDirectory & "_" & Format(Year(FileInfo.Fecha), "00##") & Format(Month(FileInfo.Fecha), "0#") & "\" & FileInfo.FolioSerie & "\"

            If Not Directory.Exists(mBaseDirectory) Then
                Directory.CreateDirectory(mBaseDirectory)
            End If

            'Moving header and must be success to continue to details
            mFromFile = FileInfo.FileEncabezado
            mToFile = mBaseDirectory & FileInfo.FileName & ".dig"
            Dim mBackFile As String = mBaseDirectory & FileInfo.FileName & ".bk1"

            If File.Exists(mFromFile) Then
                If Not File.Exists(mToFile) Then
                    File.Move(mFromFile, mToFile)
                Else
                    If mFromFile.Trim <> mToFile.Trim Then
                        ' Unlike the other two files, the header's backup is named after the
                        ' target plus "_", and metadata errors are ignored during the replace.
                        File.Replace(mFromFile, mToFile, mToFile + "_", True)
                    End If
                End If
            End If

            'Moving details file must be success
            mFromFile = FileInfo.FileDetalle
            mToFileDetalle = mBaseDirectory & FileInfo.FileName & ".cpo"
            mBackFile = mBaseDirectory & FileInfo.FileName & ".bk2"

            If File.Exists(mFromFile) Then
                If Not File.Exists(mToFileDetalle) Then
                    File.Move(mFromFile, mToFileDetalle)
                Else
                    If mFromFile.Trim <> mToFileDetalle.Trim Then
                        File.Replace(mFromFile, mToFileDetalle, mBackFile)
                    End If
                End If
            End If


            'Moving cce file
            mFromFile = FileInfo.FileCCE
            mToFileCCE = mBaseDirectory & FileInfo.FileName & ".com"
            mBackFile = mBaseDirectory & FileInfo.FileName & ".bk3"

            If File.Exists(mFromFile) Then
                If Not File.Exists(mToFileCCE) Then
                    File.Move(mFromFile, mToFileCCE)
                Else
                    If mFromFile.Trim <> mToFileCCE.Trim Then
                        File.Replace(mFromFile, mToFileCCE, mBackFile)
                    End If
                End If
            End If


            ' Paths are updated even when a source file did not exist.
            FileInfo.FileEncabezado = mToFile
            FileInfo.FileDetalle = mToFileDetalle
            FileInfo.FileCCE = mToFileCCE
        End Sub

#Region "Private functions and methods"

        ''' <summary>
        ''' Reads everything left in the reader and splits it on "|". Line breaks are kept inside
        ''' the fields, and Nothing is returned when no reader is given.
        ''' </summary>
        Private Function SplitDataIntoStrings(ByVal mFile As StreamReader) As String()
            Dim mLineInfo As String
            Dim mArray As String() = Nothing
            If (mFile IsNot Nothing) Then
                mLineInfo = mFile.ReadToEnd()
                If (mLineInfo IsNot Nothing) Then
                    mArray = mLineInfo.Split("|")
                End If
            End If

            Return mArray
        End Function

        ''' <summary>
        ''' Looks up the series named in FolioSerie (trimmed) and throws if it does not exist. On
        ''' success it stores the catalogue's series code and object on FileInfo, and when the folio
        ''' number is still 0 it also persists the row.
        ''' </summary>
        Private Sub SetFolioNumber(ByVal FileInfo As CLS_FileInfo)
            Try

                Dim updateInfoInteger As Integer
                Dim bal As CLS_SerieBAL
                Dim oSerieInfo As CLS_SerieInfo

                bal = New CLS_SerieBAL
                oSerieInfo = bal.GetSeriesBySerie(FileInfo.FolioSerie.Trim)

                If oSerieInfo IsNot Nothing Then
                    If FileInfo.FolioNumber = 0 Then
                        'Setting folio info to file
                        If oSerieInfo IsNot Nothing Then
                            FileInfo.FolioSerie = oSerieInfo.Serie
                            FileInfo.Serie = oSerieInfo

                            ' Uses the shared DAO, so GetInfoFromFile or ProcessFacturas must have
                            ' created it first.
                            updateInfoInteger = m_InterfaseDAO.Update(FileInfo)
                        End If
                    Else
                        FileInfo.FolioSerie = oSerieInfo.Serie
                        FileInfo.Serie = oSerieInfo
                    End If
                Else
                    Throw New Exception(String.Format("No fue posible encontrar la serie [{0}]", FileInfo.FolioSerie))
                End If
            Catch ex As Exception

                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Copies the parsed header, branch, receiver and detail data into the operation that
        ''' OperBal.Save stores, then adds one tax entry, the book and the email list.
        ''' </summary>
        Private Sub SetValuesToOperation(ByVal FileInfo As CLS_FileInfo, ByVal OperationInfo As CLS_OperacionInfo)

            OperationInfo.FolioSerie = FileInfo.FolioSerie
            OperationInfo.FolioNumber = FileInfo.FolioNumber
            OperationInfo.InvoiceDate = FileInfo.Fecha
            OperationInfo.FechaFactura = FileInfo.Fecha
            OperationInfo.FormaPago = FileInfo.FormaPago
            OperationInfo.CondicionesPago = FileInfo.CondicionesPago
            OperationInfo.MetodoPago = FileInfo.MetodoPago
            OperationInfo.MotivoDescuento = FileInfo.MotivoDescuento
            OperationInfo.Moneda = FileInfo.Moneda
            OperationInfo.Paridad = FileInfo.Paridad

            OperationInfo.NumeroOrden = FileInfo.NumeroOrden
            OperationInfo.NumeroControl = FileInfo.NumeroControl
            OperationInfo.NumeroRemision = FileInfo.NumeroRemision
            OperationInfo.ExpedidoEn = FileInfo.Sucursal

            OperationInfo.Receptor = FileInfo.Receptor
            OperationInfo.EntregarA = FileInfo.EntregarA

            OperationInfo.Impresiones = FileInfo.Impresiones

            OperationInfo.Subtotal = FileInfo.Subtotal
            OperationInfo.DescuentoPorciento = FileInfo.DescuentoPorciento
            OperationInfo.DescuentoImporte = FileInfo.Descuento
            OperationInfo.IvaRetenido = FileInfo.IvaRetenido
            OperationInfo.IsrRetenido = FileInfo.IsrRetenido
            OperationInfo.TasaIva = FileInfo.IvaPorciento
            OperationInfo.TotalIva = FileInfo.TotalIva
            OperationInfo.TotalImporte = FileInfo.Total

            OperationInfo.Observaciones1 = FileInfo.Observaciones1
            OperationInfo.Observaciones2 = FileInfo.Observaciones2
            OperationInfo.Observaciones3 = FileInfo.Observaciones3
            OperationInfo.Observaciones4 = FileInfo.Observaciones4
            OperationInfo.Observaciones5 = FileInfo.Observaciones5

            OperationInfo.ExtraNumerico1 = FileInfo.ExtraNumerico1
            OperationInfo.ExtraNumerico2 = FileInfo.ExtraNumerico2
            OperationInfo.ExtraNumerico3 = FileInfo.ExtraNumerico3
            OperationInfo.ExtraNumerico4 = FileInfo.ExtraNumerico4
            OperationInfo.ExtraNumerico5 = FileInfo.ExtraNumerico5

            OperationInfo.Detalle = FileInfo.Detalle

            ' For one specific configured license code the tax rate is recomputed from the detail
            ' lines; a license code that is not numeric makes CInt throw.
            If Not String.IsNullOrEmpty(CONFIG.LicenseCode) AndAlso _
                CInt(CONFIG.LicenseCode.Trim) = 161 Then
                Call CalculateIvaImporteYTasa(OperationInfo)
            End If

            OperationInfo.TipoComprobante = FileInfo.TipoComprobante

            ' A single tax entry is built from the header's VAT percentage and total VAT, not from
            ' the detail lines.
            Dim otImpuesto As New CLS_ImpuestoInfo
            otImpuesto.Tasa = FileInfo.IvaPorciento
            otImpuesto.Importe = FileInfo.TotalIva
            OperationInfo.Impuestos.Add(otImpuesto)

            ' Depends on SetFolioNumber having set FileInfo.Serie; without it this line has no
            ' object to read.
            OperationInfo.BookId = FileInfo.Serie.BookId

            ' The configured default address is always included: an empty receiver email becomes
            ' the default alone, and a receiver email E becomes "E;default".
            If String.IsNullOrEmpty(OperationInfo.Receptor.Email) Then
                OperationInfo.Receptor.Email = gSystemConfig.DefaultMail
            Else
                OperationInfo.Receptor.Email = String.Format("{0};{1}", OperationInfo.Receptor.Email, gSystemConfig.DefaultMail)
            End If
        End Sub

        ''' <summary>
        ''' Sets TasaIva from the first detail line whose VAT percentage is 11 or 16 and stops
        ''' there; if no line matches, or there are no lines, the rate is 0. For example, lines with
        ''' 0, 16 and 11 give 16.
        ''' </summary>
        Private Sub CalculateIvaImporteYTasa(OperacionInfo As CLS_OperacionInfo)
            Try
                Dim ivaTasa As Double
                For Each somedetalle As CLS_OperacionDetalleInfo In OperacionInfo.Detalle
                    Select Case somedetalle.IvaPorciento
                        Case 11
                            ivaTasa = 11
                            Exit For

                        Case 16
                            ivaTasa = 16
                            Exit For

                        Case Else
                            ivaTasa = 0

                    End Select
                Next

                OperacionInfo.TasaIva = ivaTasa

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

#End Region

    End Class
End Namespace
