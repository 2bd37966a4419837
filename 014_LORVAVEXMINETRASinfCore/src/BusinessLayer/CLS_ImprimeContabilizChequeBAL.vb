' Business logic for cheques in accounts payable. Most query methods pass their arguments to
' CLS_ImprimeContabilizChequeDAL and return its result unchanged. The status methods load one
' cheque header from the book "cxpDB00PT18" by document number, set a few columns and save it.
' ContabilizaCheque creates the accounting entry for a cheque. It first fills the instance fields
' idCaptura_PolizaCxP, MesProceso and AnioProceso through obtenIdCapturaDePoliza and
' cargaVariableGlobales. It then validates every template row against that period, builds new rows
' in ePoliza_Dataset through insertaMovimiento, writes them in one Update and finally marks the
' cheque as posted. Because these fields are rewritten on every ContabilizaCheque call, an
' instance carries state from one call to the next.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataLayer


Namespace BusinessLayer


Public Class CLS_ImprimeContabilizChequeBAL

    ''' <summary>
    ''' Holds the entry rows built by insertaMovimiento; ContabilizaCheque creates it fresh on each
    ''' call, and it must exist before insertaMovimiento runs.
    ''' </summary>
    Dim ePoliza_Dataset As CLS_BookDataset
    ''' <summary>
    ''' Copied into IdCapturaContable of every inserted row; stays 0, or keeps an earlier call's
    ''' value, when obtenIdCapturaDePoliza finds no configuration.
    ''' </summary>
    Dim idCaptura_PolizaCxP As Int32 = 0
    ''' <summary>
    ''' Starts as the current month and year when the object is built; cargaVariableGlobales
    ''' replaces both, and validaMesAnioProceso compares entry dates against them.
    ''' </summary>
    Dim MesProceso As Int32 = Now.Month
    Dim AnioProceso As Int32 = Now.Year
    ''' <summary>
    ''' Program and section keys used by cargaVariableGlobales to read the MesProceso and
    ''' AnioProceso project variables.
    ''' </summary>
    Const ProgramName As String = "Polizas"
    Const SectionName As String = "Polizas"

    'Consulta que traerá los cheques que se podran Contabilizables
    Public Function GetChequesSinContabilizarDeChequera(ByVal CveCuentaChequera As String, ByVal IdChequera As Integer) As DataTable

        Dim dtResult As DataTable

        dtResult = CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarDeChequera(CveCuentaChequera, IdChequera)

        Return dtResult

    End Function

    ''' <summary>
    ''' Passes the amount and entry number to the data layer and returns its message text as is;
    ''' what the text means is decided there.
    ''' </summary>
    Public Function GetChequesSinContabilizarDeChequeraByVal(ByVal CveCuentaChequera As String, ByVal IdChequera As Integer, ByVal Import As Double, ByVal NumPolCheq As Integer) As String

        Dim _msg As String = CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarDeChequeraByVal(CveCuentaChequera, IdChequera, Import, NumPolCheq)

        Return _msg

    End Function


    'Consulta que traerá los cheques que se podran Contabilizables
    Public Function GetChequesSinContabilizarTodasLasChequeras() As DataTable

        Dim dtResult As DataTable

        dtResult = CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarTodasLasChequeras()
        Return dtResult

    End Function


    'Consulta que traerá los cheques cuyas polizas ya han sido Contabilizadas
    Public Function GetChequesContabilizadosTodasLasChequeras() As DataTable

        Dim dtResult As DataTable

        dtResult = CLS_ImprimeContabilizChequeDAL.GetChequesContabilizadosTodasLasChequeras()
        Return dtResult

    End Function
    ''' <summary>
    ''' The date range goes to the data layer unchanged; whether the bounds are inclusive is decided
    ''' there.
    ''' </summary>
    Public Function GetChequesConsecutivo_Contabilizados_Cancelados(ByVal FhaInicial As DateTime, ByVal FhaFinal As DateTime) As DataTable

        Dim dtResult As DataTable

        dtResult = CLS_ImprimeContabilizChequeDAL.GetChequesConsecutivo_Contabilizados_Cancelados(FhaInicial, FhaFinal)
        Return dtResult

    End Function

    Public Function GetChequePorFolioPoliza(ByVal FolioPoliza As Integer) As DataTable

        Dim dtResult As DataTable

        dtResult = CLS_ImprimeContabilizChequeDAL.GetChequePorFolioPoliza(FolioPoliza)
        Return dtResult

    End Function

    Public Function GetTodosChequesUnaChequera(ByVal CveCuentaChequera As String) As DataTable

        Dim dtResult As DataTable

        dtResult = CLS_ImprimeContabilizChequeDAL.GetTodosChequesUnaChequera(CveCuentaChequera)
        Return dtResult

    End Function

    ''' <summary>
    ''' Sets EfecCobrado on the cheque header found by document number and saves it; any exception
    ''' is rethrown to the caller.
    ''' </summary>
    Public Function CambiaStatusCheque_EfectivamenteCobradoTransito(ByVal IdNumDoc As Integer, ByVal StatusNuevo As String) As Boolean

        Try
            'Obtiene Numero de Documento de Cheque del Libro que corresponda
            Dim ObjBk_cxp As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book()).GetBook("cxpDB00PT18")
            Dim oBookDoc As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(ObjBk_cxp)

            'Actualizacion de Estatus del Cheque en el Libro de CxP correspondiente
            oBookDoc.SetNumDocto(IdNumDoc)
            ' When no document matches the number, nothing is saved and the method still returns
            ' True.
            If oBookDoc.dtEnc.Rows.Count > 0 Then

                oBookDoc.dtEnc.Rows(0)("EfecCobrado") = StatusNuevo
                ' Only "S" stamps FechaMarcaCobro; any other status, such as "N", leaves an
                ' earlier stamp in place.
                If StatusNuevo = "S" Then
                    oBookDoc.dtEnc.Rows(0)("FechaMarcaCobro") = Now
                End If
                oBookDoc.Save()

            End If


            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Marks the cheque header as cancelled with the current time; returns True whether or not a
    ''' document was found.
    ''' </summary>
    Public Function CancelaCheque(ByVal IdNumDoc As Integer) As Boolean

        Try
            'Obtiene Numero de Documento de Cheque del Libro que corresponda
            Dim ObjBk_cxp As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book()).GetBook("cxpDB00PT18")
            Dim oBookDoc As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(ObjBk_cxp)

            'Actualizacion de Estatus del Cheque en el Libro de CxP correspondiente
            oBookDoc.SetNumDocto(IdNumDoc)
            If oBookDoc.dtEnc.Rows.Count > 0 Then

                oBookDoc.dtEnc.Rows(0)("States18") = "CANCE"
                oBookDoc.dtEnc.Rows(0)("FechaCancela") = Now
                oBookDoc.Save()

            End If


            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Negates NUM_DOC on every ePoliza row of the folio, for example 345 becomes -345, then writes
    ''' the rows back; a second call turns -345 back into 345.
    ''' </summary>
    Public Function CancelaPolizaDeCheques(ByVal FolioPoliza As Long) As Boolean

        Try
            Dim fPolizaContablilizaData As New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ePoliza", "FolioPoliza=" & FolioPoliza)

            ' Select with an empty filter and sort plus CurrentRows returns every current row of
            ' the header table, deleted rows excluded.
            For Each rowDet As DataRow In fPolizaContablilizaData.HeaderTable.Select("", "", DataViewRowState.CurrentRows)
                rowDet("NUM_DOC") = rowDet("NUM_DOC") * -1
            Next

            ' Nothing reaches the store before this Update, so an exception inside the loop writes
            ' no row.
            fPolizaContablilizaData.Update()

            Return True
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function GetChequesContabilizados_NoReportadosDIOT(ByVal CveCuentaChequera As String, ByVal idChequera As Integer, ByVal FhaCorte As Date) As DataTable

        Dim dtResult As DataTable

        dtResult = CLS_ImprimeContabilizChequeDAL.GetChequesContabilizados_NoReportadosDIOT(CveCuentaChequera, idChequera, FhaCorte)

        Return dtResult

    End Function


    Public Function GetChequesContabilizados_NoReportadosDIOT_TodasChequeras() As DataTable

        Dim dtResult As DataTable

        dtResult = CLS_ImprimeContabilizChequeDAL.GetChequesContabilizados_NoReportadosDIOT_TodasChequeras()

        Return dtResult

    End Function

    Public Function GetChequesContabilizados_NoReportadosDIOT_EfectCobrados(ByVal CveCuentaChequera As String, ByVal FhaCorte As Date) As DataTable

        Dim dtResult As DataTable

        dtResult = CLS_ImprimeContabilizChequeDAL.GetChequesContabilizados_NoReportadosDIOT_EfectCobrados(CveCuentaChequera, FhaCorte)

        Return dtResult

    End Function

    ''' <summary>
    ''' Flags the cheque as reported with the given month and year and a timestamp, using the same
    ''' load-and-save steps as the other status methods.
    ''' </summary>
    Public Function Cheque_ReportadoDIOT(ByVal IdNumDoc As Integer, ByVal MesDIOT As Integer, ByVal AnioDIOT As Integer) As Boolean

        Try
            'Obtiene Numero de Documento de Cheque del Libro que corresponda
            Dim ObjBk_cxp As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBook.BusinessLayer.CLS_Book()).GetBook("cxpDB00PT18")
            Dim oBookDoc As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(ObjBk_cxp)

            'Actualizacion de Estatus del Cheque en el Libro de CxP correspondiente
            oBookDoc.SetNumDocto(IdNumDoc)
            If oBookDoc.dtEnc.Rows.Count > 0 Then

                oBookDoc.dtEnc.Rows(0)("ReportadoDIOT") = "S"
                oBookDoc.dtEnc.Rows(0)("MesDIOT") = MesDIOT
                oBookDoc.dtEnc.Rows(0)("AnioDIOT") = AnioDIOT
                oBookDoc.dtEnc.Rows(0)("FechaMarcaDIOT") = Now
                oBookDoc.Save()

            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function GetTipoTransferencia(ByVal ChequeFolioRelacion As Integer) As DataTable

        Try

            Dim _Result As DataTable = CLS_ImprimeContabilizChequeDAL.GetTipoTransferencia(ChequeFolioRelacion)

            Return _Result

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Posts the cheque's entry and returns the folio used. It validates all rows before creating
    ''' any, so a bad date throws with nothing written.
    ''' </summary>
    Public Function ContabilizaCheque(ByVal ChequeFolioRelacion As Integer, ByVal NumCheque As Integer, ByVal FechaPoliza As DateTime, ByVal esTrans As Boolean, Optional ByVal ConceptoDet As String = "") As Integer

        Dim msgValida As String = ""

        Try

            ' These two calls must come first: validation reads MesProceso and AnioProceso, and
            ' insertaMovimiento reads idCaptura_PolizaCxP.
            Call obtenIdCapturaDePoliza()
            Call cargaVariableGlobales()

            Dim dtPoliza As DataTable = CLS_ImprimeContabilizChequeDAL.ObtenPolizaCheque(ChequeFolioRelacion)

            ' Each template row's FhaMov14 is replaced by FechaPoliza before validation. Exit For
            ' leaves later rows without the new date, but the method then throws before those rows
            ' are used.
            For Each rowPoliza As DataRow In dtPoliza.Rows
                rowPoliza("FhaMov14") = FechaPoliza
                msgValida = validaMesAnioProceso(rowPoliza)
                If msgValida <> "" Then
                    Exit For
                End If
            Next

            If msgValida <> "" Then
                Throw New Exception(msgValida)
            End If

            ' The filter is always false, so the dataset starts with no existing rows and holds
            ' only the rows added below.
            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2")

            Dim _Imp_pol_BAL As New CLS_ImportaPolizaBAL
            Dim nextPolizaFolio As Integer = _Imp_pol_BAL.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), 0)

            ' A folio of 0 is treated as failure, so no row is built or saved.
            If nextPolizaFolio = 0 Then Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")

            For Each rowPolizaS As DataRow In dtPoliza.Rows
                Call insertaMovimiento(rowPolizaS, nextPolizaFolio, NumCheque, esTrans, ConceptoDet)
            Next

            ' All rows are sent in one Update, and only after every row is built. The cheque is
            ' marked as posted afterwards, so a failed Update leaves it unmarked.
            ePoliza_Dataset.Update()

            'UPDATE
            Call CLS_ImprimeContabilizChequeDAL.MarcaChequeContabilizado(ChequeFolioRelacion, NumCheque, nextPolizaFolio, FechaPoliza)


            ' The caller receives the folio that was written into every row and into the cheque
            ' mark.
            Return nextPolizaFolio

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Maps one template row, whose columns end in 14, to a new ePoliza header row. Estatus "C",
    ''' EstatusDet 0 and NumMovimiento 1 are fixed for every row.
    ''' </summary>
    Private Sub insertaMovimiento(ByVal rowPoliza As DataRow, ByVal nextPolizaFolio As Integer, ByVal NumCheque As Integer, ByVal esTrans As Boolean, Optional ByVal ConceptoDet As String = "")

        Try


            Dim rowPolizaInsert As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            'CLAVE BUSQUEDA CHEQUERA
            rowPolizaInsert("CveBusqueda1") = rowPoliza("CveBu114").ToString.Trim

            '   CLAVE BUSQUEDA PROVEEDOR       
            rowPolizaInsert("CveBusqueda2") = rowPoliza("CveBu214").ToString.Trim

            ''RELACIONADO CON EL ESTATUS DE CONTABILIZACION
            rowPolizaInsert("Estatus") = "C"

            '   CUENTA CONTABLE
            rowPolizaInsert("CveCtaContable") = rowPoliza("CveCon14").ToString.Trim

            '   DEPARTAMENTO      
            rowPolizaInsert("CveDepartamento") = rowPoliza("NumDep14").ToString.Trim

            '   DESCRIPCION DE LA CUENTA 
            rowPolizaInsert("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowPoliza("CveCon14").ToString.Trim)

            rowPolizaInsert("EstatusDet") = 0

            '   REFERENCIA DE LA POLIZA
            rowPolizaInsert("ReferPoliza") = rowPoliza("ReferPoliza14").ToString.Trim

            '   FECHA DE LA POLIZA 
            rowPolizaInsert("FechaPoliza") = rowPoliza("FhaMov14").ToString.Trim

            '   FECHA DE CAPTURA          
            rowPolizaInsert("FechaMovto") = Now

            '   FOLIO DE LA POLIZA        
            rowPolizaInsert("FolioPoliza") = nextPolizaFolio

            '   NUMERO DE LA POLIZA       
            If (rowPoliza("NumPol14").ToString.Trim = "" Or rowPoliza("NumPol14").ToString.Trim = "0") Then
                ' A blank or "0" NumPol14 falls back to the cheque number; for example NumPol14 ""
                ' with NumCheque 1520 gives NumPoliza 1520.
                rowPolizaInsert("NumPoliza") = NumCheque
            Else
                rowPolizaInsert("NumPoliza") = rowPoliza("NumPol14").ToString.Trim
            End If

            '   ID CAPTURA CONTABLE       
            rowPolizaInsert("IdCapturaContable") = idCaptura_PolizaCxP

            '   NUMERO MOVIMIENTO         
            rowPolizaInsert("NumMovimiento") = 1

            '   SALDO A CARGO             
            rowPolizaInsert("Cargo") = IIf(rowPoliza("SalCar14").ToString.Trim = "", 0, rowPoliza("SalCar14").ToString.Trim)

            '   SALDO A CREDITO           
            rowPolizaInsert("Credito") = IIf(rowPoliza("SalCre14").ToString.Trim = "", 0, rowPoliza("SalCre14").ToString.Trim)

            '   NUMERO DE REFERFENCIA   
            rowPolizaInsert("NumReferencia") = IIf(rowPoliza("NumRes14").ToString.Trim = "", 0, rowPoliza("NumRes14").ToString.Trim)

            '   CONCEPTO DEL MOVIMIENTO 
            If Not String.IsNullOrWhiteSpace(ConceptoDet) Then
                ' A non-blank ConceptoDet overrides both generated forms below.
                rowPolizaInsert("ReferenciaMovto") = ConceptoDet
            Else
                ' Transfers use NumPol14 in the middle and cheques use NumCheque; for example
                ' "BAN1", 1520 and "PAGO" give "BAN1:1520-PAGO".
                If esTrans Then
                    rowPolizaInsert("ReferenciaMovto") = rowPoliza("CveBu114").ToString.Trim & ":" & rowPoliza("NumPol14").ToString.Trim & "-" & rowPoliza("RefMov14").ToString.Trim
                Else
                    rowPolizaInsert("ReferenciaMovto") = rowPoliza("CveBu114").ToString.Trim & ":" & NumCheque & "-" & rowPoliza("RefMov14").ToString.Trim
                End If
            End If
            '   FECHA DEL DOCUMENTO

            ' LA FechaDocumento SOLO SE VERA INTEGRADA EN EL LIBRO DIARIO DE LA POLIZA SI SE LE ENVIA UNA FECHA,
            ' DE LO CONTRARIO, ESTA PASARA VACIA AL REVISAR EL LIBRO DIARIO DE LA POLIZA
            If rowPoliza("FhaDoc14").ToString.Trim <> "" Then rowPolizaInsert("FechaDocumento") = rowPoliza("FhaDoc14").ToString.Trim

            ' TIPO DE MOVIMIENTO   
            rowPolizaInsert("TipoMovimiento") = ""

            'ID SUPPLIER              
            rowPolizaInsert("INV_IdSupplier") = rowPoliza("IdSupplier").ToString.Trim


            ' FhaMov14 already holds FechaPoliza from ContabilizaCheque, so these period columns
            ' come from the entry date and not from the fields of the same name; a date in March
            ' gives month 3.
            Dim fechaMovto As Date = rowPoliza("FhaMov14")
            Dim MesPol As Integer = fechaMovto.Month
            Dim AnioPol As Integer = fechaMovto.Year

            rowPolizaInsert("MesProceso") = MesPol
            rowPolizaInsert("AnioProceso") = AnioPol

            ' cveFlujo is set only when CveFlujoPagosProv is non-blank and CategoriaCuenta is "B"
            ' in any case; otherwise the column is left unassigned.
            If (Not String.IsNullOrEmpty(rowPoliza("CveFlujoPagosProv").ToString.Trim) And rowPoliza("CategoriaCuenta").ToString.Trim.ToUpper = "B") Then rowPolizaInsert("cveFlujo") = rowPoliza("CveFlujoPagosProv")

            rowPolizaInsert("UUIDxml") = rowPoliza("UUIDxml").ToString.Trim

            ' The row joins the dataset only after every column is set, so an exception above adds
            ' nothing for this template row.
            ePoliza_Dataset.HeaderTable.Rows.Add(rowPolizaInsert)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the temporary entry first and then the earlier cheque for the folio relation;
    ''' returns 1 when both calls finish without an exception.
    ''' </summary>
    Public Function EliminaChequePrevio(ByVal ChequeFolioRelacion As Integer) As Integer

        Dim msgValida As String = ""

        Try

            Call CLS_ImprimeContabilizChequeDAL.BorraPolizaTemporalSiOSi(ChequeFolioRelacion)

            Call CLS_ImprimeContabilizChequeDAL.BorraChequePreviosSiOsi(ChequeFolioRelacion)

            Return 1

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Reads the "PolizaCxC" capture configuration; when the lookup returns Nothing,
    ''' idCaptura_PolizaCxP keeps its current value.
    ''' </summary>
    Private Sub obtenIdCapturaDePoliza()

        Try
            Dim varCapturaPolizaCxP As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo
            Dim ePoliza_Bal As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")

            'Se obtiene el Id de Captura Contable
            varCapturaPolizaCxP = ePoliza_Bal.GetCapturaPolizaCxC_CxP("PolizaCxC")
            If varCapturaPolizaCxP IsNot Nothing Then
                idCaptura_PolizaCxP = varCapturaPolizaCxP.Id
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' The month is assigned before the year lookup, so a failure on the second lookup leaves
    ''' MesProceso updated and AnioProceso unchanged.
    ''' </summary>
    Public Sub cargaVariableGlobales()

        Try
            Dim varPrjBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
            Dim prjVar As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo

            prjVar = varPrjBAL.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = prjVar.NumeroValue

            prjVar = varPrjBAL.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = prjVar.NumeroValue

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Returns "" when the entry period is the process period or later, and an error text
    ''' otherwise. With process month 6 of year N, month 7 of N passes, month 2 of N+1 passes and
    ''' month 5 of N fails.
    ''' </summary>
    Private Function validaMesAnioProceso(ByVal rowPoliza As DataRow) As String

        Try

            Dim fechaMovto As Date = rowPoliza("FhaMov14")
            Dim MesPol As Integer = fechaMovto.Month
            Dim AnioPol As Integer = fechaMovto.Year

            If MesPol <> MesProceso Or AnioPol <> AnioProceso Then
                If MesPol > MesProceso And AnioPol >= AnioProceso Then
                    Return ""
                ElseIf AnioPol > AnioProceso Then
                    Return ""
                Else
                    Return "Fecha de Póliza es de un Periodo Anterior a Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )"
                End If
            End If

            Return ""

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
End Namespace
