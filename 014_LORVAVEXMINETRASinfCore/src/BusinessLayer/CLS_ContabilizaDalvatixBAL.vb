' Turns an issued invoice, or its cancellation, from a prefactura book into an accounting policy
' (póliza) in the ePoliza book. A public entry point first loads the book, the processing period
' and the capture id. It then reads the ledger account codes from the first configured eConfigGral
' row, fetches the invoice row and hands it to the posting routine. Posting runs a chain of
' validations and reserves the next policy folio for the invoice month. It then adds a charge
' line, an IVA line, one line per included concept, optional discount, tax and tip lines, and an
' adjustment line when charges and credits differ. Account codes, totals and the policy dataset
' live in instance fields, so the loading calls must run on the same instance before posting.
Imports System.IO.Stream
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Math
Imports System.Convert
Imports System.Data

Imports LORVAVEX.MINETRA

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Data
Imports LORVAVEX.MINETRA.CoreFoundation.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Logic
Imports LORVAVEX.MINETRA.CoreFoundation.EntityObjects

Imports LORVAVEX.MINETRA.eFacturasCore
Imports LORVAVEX.MINETRA.eFacturasCore.BusinessLayer
Imports LORVAVEX.MINETRA.eFacturasCore.EntityObjects
Imports LORVAVEX.MINETRA.eFacturasCore.Logic

Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks


Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataAccess
Imports LORVAVEX.MINETRA.SinfCore.Logic
Imports LORVAVEX.PROCNASA.DataAccess
 
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace BusinessLayer
Partial Public Class CLS_ContabilizaDalvatixBAL

    ''' <summary>
    ''' Holds only the policy lines built during one posting; it is recreated at the start of each
    ''' ContabilizaFacturaAntiguo call and written by its Update.
    ''' </summary>
    Dim ePoliza_Dataset As CLS_BookDataset
    ''' <summary>
    ''' Set by cargaVariableGlobales; used to reopen the invoice document so its policy folio can be
    ''' stamped.
    ''' </summary>
    Dim Book_PreFacturas As CLS_BookInfo

    ''' <summary>
    ''' Default to the current month and year; cargaVariableGlobales replaces both with the Polizas
    ''' project variables.
    ''' </summary>
    Dim MesProceso As Integer = Now.Month
    Dim AnioProceso As Integer = Now.Year

    ''' <summary>
    ''' Program and section keys for the project variables read in cargaVariableGlobales.
    ''' </summary>
    Public Const ProgramName As String = "Polizas"
    Public Const SectionName As String = "Polizas"

    Public Const versPoliza As String = "26agosto2015"

    ''' <summary>
    ''' Ledger account codes filled by carga_dtcxcConfigGral from the first eConfigGral row; they
    ''' stay empty until that call finds a row.
    ''' </summary>
    Dim cuenta_IVA16 As String = ""
    Dim cuenta_IVA11 As String = ""
    Dim cuenta_Desctos As String = ""
    Dim cuenta_ISH As String = ""
    Dim cuenta_ISR As String = ""
    Dim cuenta_IVARetenido As String = ""
    Dim cuenta_Propina As String = ""
    Dim cuenta_Ajuste As String = ""
    Dim cuenta_ImpDerecho As String = ""

    Dim FacturasAPolizasDolaresAsientoComplementaria As String = ""

    ''' <summary>
    ''' Stays 0 when no PolizaCxC capture layout is found.
    ''' </summary>
    Dim idCaptura_PolizaCxC As Integer = 0

    Dim PreFacturaBookId_ As Integer = 0
    ''' <summary>
    ''' Reset to zero before each posting and compared after all lines are added to decide whether
    ''' an adjustment line is needed.
    ''' </summary>
    Dim TotalCargos As Double = 0.0
    Dim TotalCreditos As Double = 0.0

    ''' <summary>
    ''' Left as Nothing when the ePoliza book does not exist.
    ''' </summary>
    Dim PolizaBAL As CLS_PolizaBAL
    Dim CxCContabilizaOrdenPoliza As String = "S"

    Public Sub New()
        Dim objBook As New CLS_Book

        If objBook.ChkifBookExists("ePoliza") Then
            PolizaBAL = New CLS_PolizaBAL("ePoliza")
        End If

    End Sub


    ''' <summary>
    ''' Must run before a posting. The book id is stored last, so if any earlier step throws,
    ''' PreFacturaBookId_ keeps its earlier value while Book_PreFacturas may already point to the
    ''' new book.
    ''' </summary>
    Public Sub cargaVariableGlobales(PreFacturaBookId As Integer)

        Try
            Book_PreFacturas = (New CLS_Book).GetBook(PreFacturaBookId)
            Dim objProjVariable As New CLS_ProjectVariableBAL
            Dim dtVar As CLS_ProjectVariableInfo

            dtVar = objProjVariable.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = dtVar.NumeroValue

            dtVar = objProjVariable.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = dtVar.NumeroValue

            obtenIdCapturaDePoliza()

            PreFacturaBookId_ = PreFacturaBookId

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Private Sub obtenIdCapturaDePoliza()

        Try

            Dim dtLayout As New CLS_PolicyConfigInfo
            ' Builds its own instance instead of using the PolizaBAL field, which may be Nothing.
            Dim objPolizaBAL As New CLS_PolizaBAL("ePoliza")
            dtLayout = objPolizaBAL.GetCapturaPolizaCxC_CxP("PolizaCxC")
            ' With no layout the id keeps its previous value, 0 on a fresh instance.
            If Not (dtLayout Is Nothing) Then
                idCaptura_PolizaCxC = dtLayout.Id
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty string on success and a user message otherwise; callers stop on any
    ''' non-empty result.
    ''' </summary>
    Public Function carga_dtcxcConfigGral() As String

        Dim Msg As String = ""

        Try
            

            Dim BookConfigGral As CLS_BookInfo = (New CLS_Book).GetBook("eConfigGral")
            Dim cpadre As String = ""
            cpadre = BookConfigGral.HeaderTableName

            Dim dtcxcDirectorio As DataTable

            Dim cscript As String = ""
            cscript = "SELECT * FROM " & cpadre

            ' Every header row with a positive num_doc is read, but only the first returned row
            ' supplies the accounts; with several such rows the choice follows the order the query
            ' returns.
            cscript = cscript & " WHERE num_doc > 0 "
            dtcxcDirectorio = SqlHelper.ExecuteDatatable(cscript, CONFIG.SystemConnectionString)

            If Not (dtcxcDirectorio Is Nothing) AndAlso dtcxcDirectorio.Rows.Count > 0 Then

                cuenta_IVA16 = dtcxcDirectorio(0).Item("CveCtaIva16").ToString.Trim
                cuenta_IVA11 = dtcxcDirectorio(0).Item("CveCtaIva11").ToString.Trim

                cuenta_Desctos = dtcxcDirectorio(0).Item("CveCtaDescuento").ToString.Trim
                cuenta_ISH = dtcxcDirectorio(0).Item("CveCtaISH").ToString.Trim
                cuenta_ISR = dtcxcDirectorio(0).Item("CveCtaISR").ToString.Trim
                cuenta_IVARetenido = dtcxcDirectorio(0).Item("CveCtaIvaRetenido").ToString.Trim

                cuenta_Propina = dtcxcDirectorio(0).Item("CveCtaPropinaFront").ToString.Trim
                cuenta_Ajuste = dtcxcDirectorio(0).Item("CveCtaAjuste").ToString.Trim
                FacturasAPolizasDolaresAsientoComplementaria = dtcxcDirectorio(0).Item("FacturasAPolizasDolares").ToString.Trim
                cuenta_ImpDerecho = dtcxcDirectorio(0).Item("CveCtaImpDerecho").ToString.Trim

                ' Only the 16% IVA account is required here; the other accounts may still be empty
                ' at this point.
                If cuenta_IVA16 = "" Then
                    Msg = "Falta configurar en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%."
                    ' Exit Try jumps to the Return below with the message already set.
                    Exit Try
                End If
            Else
                Msg = "No está configurado en el book 'eConfigGral', cual será la Cuenta Contable para Iva 16%."
                Exit Try
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return Msg

    End Function

    ''' <summary>
    ''' NumFactura is a string here but an integer in the cancellation entry point; both reload the
    ''' globals and the configuration on every call.
    ''' </summary>
    Public Function ContabilizaFactura(NumFactura As String, PreFacturaBookId As Integer) As String

        Dim Msg As String = ""

        Try

            cargaVariableGlobales(PreFacturaBookId)

            Msg = carga_dtcxcConfigGral()
            If Msg <> "" Then Return Msg

            Dim RowFactura As DataRow = Nothing
            RowFactura = obtenFacturaDalvatix(NumFactura)

            ' Delegates to the three-argument ContabilizaFactura overload with status F; its
            ' result is returned unchanged.
            Msg = ContabilizaFactura("F", RowFactura, Nothing)

            Return Msg
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function ContabilizaFacturaCancelacion(NumFactura As Integer, PreFacturaBookId As Integer) As String

        Dim Msg As String = ""

        Try

            cargaVariableGlobales(PreFacturaBookId)

            Msg = carga_dtcxcConfigGral()
            If Msg <> "" Then Return Msg

            Dim RowFactura As DataRow = Nothing
            RowFactura = obtenFacturaCanceladaDalvatix(NumFactura)

            ' Same path as issuing, but with status C and the row of the cancelled invoice.
            Msg = ContabilizaFactura("C", RowFactura, Nothing)

            Return Msg
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Posts one invoice row and expects the account fields to be loaded already. StatusFactura F
    ''' posts the invoice and C its cancellation; any other value skips the existence checks and all
    ''' dated optional lines. Each validation returns its message on the first failure, before
    ''' anything is written.
    ''' </summary>
    Public Function ContabilizaFacturaAntiguo(ByVal StatusFactura As String, ByVal RowFactura As DataRow) As String

        Try
            Dim Msg As String

            If StatusFactura = "F" Then
                Msg = ValidaExiste_FacturaEnPolizas(RowFactura)
                If Msg <> "" Then Return Msg
            End If

            'validacion de existencia de cancelacion de factura en polizas
            If StatusFactura = "C" Then
                Msg = ValidaExiste_CancelacionDeFacturaEnPolizas(RowFactura)
                If Msg <> "" Then Return Msg
            End If

            'validacion de descuentos
            Msg = Valida_Descuentos(RowFactura)
            If Msg <> "" Then Return Msg

            'validacion de ISH
            Msg = Valida_ISH(RowFactura)
            If Msg <> "" Then Return Msg

            'validacion de ISR
            Msg = Valida_ISR(RowFactura)
            If Msg <> "" Then Return Msg

            'validacion de propinas
            Msg = Valida_PropinaFront(RowFactura)
            If Msg <> "" Then Return Msg

            'validacion de Ajuste
            Msg = Valida_CuentaAjuste()
            If Msg <> "" Then Return Msg

            'validacion de impuesto derecho sobre hospedaje
            Msg = Valida_ImpDerecho(RowFactura)
            If Msg <> "" Then Return Msg

            Msg = Valida_CuentaCliente(RowFactura)
            If Msg <> "" Then Return Msg

            Msg = valida_ConceptosFactura(RowFactura("num_Doc"))
            If Msg <> "" Then Return Msg

            'Iniciaiza Dataset para poliza
            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")

            ' The dataset created just above uses the condition 1 > 2, which is never true, so it
            ' should start with no rows and hold only this posting's lines.
            Dim objPoliza As New CLS_ImportaPolizaBAL
            ' The period comes from InvoiceDate even for a cancellation, so a cancellation folio
            ' is taken in the month of the original invoice, not of CancelledOn.
            Dim Mes As Integer = Month(CDate(RowFactura("InvoiceDate")))
            Dim Ano As Integer = Year(CDate(RowFactura("InvoiceDate")))
            'creando folio de poliza en eBook
            Dim FolioPoliza As Integer = objPoliza.obtenSiguienteFolioPoliza(Ano, Mes, 0)
            ' Entregando ultimo Folio + 1
            If FolioPoliza = 0 Then Return "No se pudo obtener siguiente Folio de Póliza a utilizar"

            Dim cveCtaContable As String

            TotalCargos = 0  '' Acumulara el total de Cargos
            TotalCreditos = 0 '' Acumulara el total de Abonos, para validar que Cargos = Abonos. sinó mandar un Ajuste a cuenta Configurada

            Dim Descuento As Double
            Dim ISH As Double
            Dim ImpLocTraslado As Double
            Dim ISR As Double
            Dim Propina As Double

            cveCtaContable = obtenCveCtaContable(RowFactura)


            ' First line: the customer charge against the account from obtenCveCtaContable. The
            ' leading F selects the charge kind and is separate from StatusFactura; D is used
            ' later for the discount.
            insertaMovto_Cargo("F", StatusFactura, RowFactura, cveCtaContable, FolioPoliza)

            ' Uses the 16% account only when numIVA equals 16. Example: numIVA 16 gives
            ' cuenta_IVA16, while numIVA 0 or a null value gives cuenta_IVA11.
            insertaMovto_IVA(StatusFactura, RowFactura, IIf(Not IsDBNull(RowFactura("numIVA")) AndAlso RowFactura("numIVA") = 16, cuenta_IVA16, cuenta_IVA11), FolioPoliza)

            Dim rowsCtosFact As DataRow() = obtenConceptosFactura(CInt(RowFactura("num_Doc")))
            If Not (rowsCtosFact Is Nothing) AndAlso rowsCtosFact.Length > 0 Then
                ' Concept lines are numbered from 3, after the charge and IVA lines. An excluded
                ' concept takes no number: with concepts A, B and C where B is excluded, A gets 3
                ' and C gets 4.
                Dim contCto As Integer = 3
                Dim bExcluirDelCFD As Boolean = False
                For Each xRow As DataRow In rowsCtosFact
                    bExcluirDelCFD = False
                    If Not IsDBNull(xRow("ExcluirDelCFD")) Then
                        ' The trimmed text is converted implicitly to Boolean, so the column must
                        ' hold a value VB can convert; otherwise the whole posting fails through
                        ' the outer Catch.
                        bExcluirDelCFD = xRow("ExcluirDelCFD").ToString.Trim
                    End If
                    If bExcluirDelCFD Then Continue For
                    insertaMovto_Concepto(StatusFactura, RowFactura, xRow, FolioPoliza, contCto)
                    contCto += 1
                Next

            End If

            ' A null discount counts as zero and adds no line; a non-zero one posts a D charge to
            ' the discount account.
            Descuento = IIf(IsDBNull(RowFactura("Descuento")), 0, RowFactura("Descuento"))
            If Descuento <> 0 Then insertaMovto_Cargo("D", StatusFactura, RowFactura, cuenta_Desctos, FolioPoliza)

            ISH = IIf(IsDBNull(RowFactura("ISHimporte")), 0, RowFactura("ISHimporte"))
            If ISH <> 0 Then
                ' Issued invoices are dated with InvoiceDate and cancellations with CancelledOn;
                ' the same choice repeats for every optional line below.
                If StatusFactura = "F" Then insertaMovto_ISH(StatusFactura, RowFactura, cuenta_ISH, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                If StatusFactura = "C" Then insertaMovto_ISH(StatusFactura, RowFactura, cuenta_ISH, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
            End If

            ' The local transfer tax amount posts to the configured ImpDerecho account.
            ImpLocTraslado = IIf(IsDBNull(RowFactura("ImpLocTrasladoImporte")), 0, RowFactura("ImpLocTrasladoImporte"))
            If ImpLocTraslado <> 0 Then
                If StatusFactura = "F" Then insertaMovto_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                If StatusFactura = "C" Then insertaMovto_ImpDerecho(StatusFactura, RowFactura, cuenta_ImpDerecho, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
            End If

            ' A null ISR withholding counts as zero and adds no line.
            ISR = IIf(IsDBNull(RowFactura("RetencionISR")), 0, RowFactura("RetencionISR"))
            If ISR <> 0 Then
                If StatusFactura = "F" Then insertaMovto_ISR(StatusFactura, RowFactura, cuenta_ISR, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                If StatusFactura = "C" Then insertaMovto_ISR(StatusFactura, RowFactura, cuenta_ISR, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
            End If

            Propina = IIf(IsDBNull(RowFactura("Propina")), 0, RowFactura("Propina"))
            If Propina <> 0 Then
                If StatusFactura = "F" Then insertaMovto_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                If StatusFactura = "C" Then insertaMovto_PropinaFront(StatusFactura, RowFactura, cuenta_Propina, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
            End If

            ' Checar la ultima linea, el ajuste cuando Cargos sea diferente a los Abonos de la factura.
            If TotalCargos <> TotalCreditos Then
                ' The totals are compared exactly as Double, so any difference, even a fraction of
                ' a cent, adds a line to the adjustment account.
                If StatusFactura = "F" Then insertaMovto_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, FolioPoliza, CDate(RowFactura("InvoiceDate").ToString.Trim))
                If StatusFactura = "C" Then insertaMovto_Ajuste(StatusFactura, RowFactura, cuenta_Ajuste, FolioPoliza, CDate(RowFactura("CancelledOn").ToString.Trim))
            End If

            ' Policy lines are saved before the invoice is stamped, so an error here leaves the
            ' invoice without a folio.
            ePoliza_Dataset.Update()

            If StatusFactura = "F" Then
                ' Reopens the invoice document from the prefactura book to store the folio; if no
                ' header row is found, only the in-memory row below gets it.
                Dim bdoc As New CLS_Book_Document(Book_PreFacturas)
                bdoc.SetNumDocto(RowFactura("Num_Doc"))
                If bdoc.dtEnc.Rows.Count > 0 Then
                    bdoc.dtEnc.Rows(0).Item("cxcFolioPoliza") = FolioPoliza
                    bdoc.Save()
                End If
                RowFactura("cxcFolioPoliza") = FolioPoliza
            End If

            If StatusFactura = "C" Then
                ' A cancellation stores its folio in cxcFolioPolizaCanc, leaving cxcFolioPoliza as
                ' it was.
                Dim bdoc As New CLS_Book_Document(Book_PreFacturas)
                bdoc.SetNumDocto(RowFactura("Num_Doc"))
                If bdoc.dtEnc.Rows.Count > 0 Then
                    bdoc.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = FolioPoliza
                    bdoc.Save()
                End If
                RowFactura("cxcFolioPolizaCanc") = FolioPoliza
            End If


            ' Success also returns a non-empty message, marked by the <SI> prefix; folio 57 gives
            ' "<SI> Importada Folio: 57".
            Msg = "<SI> Importada Folio: " & FolioPoliza

            Return Msg

        Catch ex As Exception
            ' Only the message of the original exception is kept, prefixed with the method name;
            ' the new exception carries neither its type nor its stack trace.
            Throw New Exception(String.Format("ContabilizaFactura: {0}", ex.Message))
        End Try

    End Function


End Class

End Namespace
