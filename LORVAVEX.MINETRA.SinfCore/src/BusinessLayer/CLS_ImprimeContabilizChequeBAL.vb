Imports System.Data.SqlClient

Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace BusinessLayer


''' <summary>
''' Each ContabilizaCheque call replaces ePoliza_Dataset and reloads idCaptura_PolizaCxP, MesProceso
''' and AnioProceso. These fields therefore hold only the latest posting's state, and
''' insertaMovimiento depends on them.
''' </summary>
Public Class CLS_ImprimeContabilizChequeBAL
    Private ePoliza_Dataset As CLS_BookDataset
    ''' <summary>
    ''' Stays 0 on a new instance, or keeps the previous call's value, when no capture configuration
    ''' is found.
    ''' </summary>
    Private idCaptura_PolizaCxP As Integer = 0

    ''' <summary>
    ''' These clock defaults apply only until cargaVariableGlobales replaces them with the
    ''' configured process period.
    ''' </summary>
    Private MesProceso As Integer = Now.Month
    Private AnioProceso As Integer = Now.Year

    Private Const ProgramName = "Polizas"
    Private Const SectionName = "Polizas"

    Public Function GetChequesSinContabilizarDeChequera(ByVal CveCuentaChequera As String, ByVal IdChequera As Integer) As DataTable
        Return CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarDeChequera(CveCuentaChequera, IdChequera)
    End Function
    Public Function GetChequesSinContabilizarDeChequeraByVal(CveCuentaChequera As String, IdChequera As Integer, Import As Double, NumPolCheq As Integer) As String
        Return CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarDeChequeraByVal(CveCuentaChequera, IdChequera, Import, NumPolCheq)
    End Function

    Public Function GetChequesSinContabilizarTodasLasChequeras() As DataTable
        Return CLS_ImprimeContabilizChequeDAL.GetChequesSinContabilizarTodasLasChequeras()
    End Function
    Public Function GetChequesContabilizadosTodasLasChequeras() As DataTable
        Return CLS_ImprimeContabilizChequeDAL.GetChequesContabilizadosTodasLasChequeras()
    End Function
    Public Function GetChequesConsecutivo_Contabilizados_Cancelados(ByVal FhaInicial As Date, ByVal FhaFinal As Date) As DataTable
        Return CLS_ImprimeContabilizChequeDAL.GetChequesConsecutivo_Contabilizados_Cancelados(FhaInicial, FhaFinal)
    End Function


    Public Function GetChequePorFolioPoliza(ByVal FolioPoliza As Integer) As DataTable
        Return CLS_ImprimeContabilizChequeDAL.GetChequePorFolioPoliza(FolioPoliza)
    End Function

    Public Function GetTodosChequesUnaChequera(ByVal CveCuentaChequera As String) As DataTable
        Return CLS_ImprimeContabilizChequeDAL.GetTodosChequesUnaChequera(CveCuentaChequera)
    End Function



    'marcar transferencia o cheque nominativo como efectivamente cobrado, significa que llego a sus manos o se deposito
    Public Function CambiaStatusCheque_EfectivamenteCobradoTransito(ByVal IdNumDoc As Integer, ByVal StatusNuevo As String) As Boolean
        Try
            Dim bienesBook As CLS_Book_Document
            bienesBook = New CLS_Book_Document(New CLS_Book().GetBook("cxpDB00PT18"))


            bienesBook.SetNumDocto(IdNumDoc)
            ' When no document matches IdNumDoc nothing is saved, yet the method still returns
            ' True.
            If bienesBook.dtEnc.Rows.Count > 0 Then
                bienesBook.dtEnc.Rows(0)("EfecCobrado") = StatusNuevo
                ' FechaMarcaCobro is stamped only when marking as cashed. Any other status leaves
                ' the stored date as it was.
                If StatusNuevo = "S" Then
                    bienesBook.dtEnc.Rows(0)("FechaMarcaCobro") = Now
                End If
                bienesBook.Save()
            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    'cancelar numdoc cheque
    Public Function CancelaCheque(ByVal IdNumDoc As Integer) As Boolean
        Try
            Dim bienesBook As CLS_Book_Document
            bienesBook = New CLS_Book_Document(New CLS_Book().GetBook("cxpDB00PT18"))


            bienesBook.SetNumDocto(IdNumDoc)
            ' A missing document is not an error here either, and True is returned.
            If bienesBook.dtEnc.Rows.Count > 0 Then
                bienesBook.dtEnc.Rows(0)("States18") = "CANCE"
                bienesBook.dtEnc.Rows(0)("FechaCancela") = Now
                bienesBook.Save()
            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function


    'cancelar una poliza de un cheque en la eppolizas activa
    Public Function CancelaPolizaDeCheques(ByVal FolioPoliza As Long) As Boolean
        Try

            Dim ePolDataset As New CLS_BookDataset("ePoliza", "FolioPoliza=" & FolioPoliza)
            ' CurrentRows leaves out rows already marked deleted. If no movement has this folio,
            ' Update sends nothing and True is still returned.
            For Each row As DataRow In ePolDataset.HeaderTable.Select("", "", DataViewRowState.CurrentRows)
                ' Negating marks the movement as cancelled by its sign, so 125 becomes -125.
                ' Running this again on the same folio turns it back into 125.
                row("NUM_DOC") = row("NUM_DOC") * -1
            Next
            ePolDataset.Update()

            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function GetChequesContabilizados_NoReportadosDIOT(ByVal CveCuentaChequera As String, ByVal idChequera As Integer, ByVal FhaCorte As Date) As DataTable
        Return CLS_ImprimeContabilizChequeDAL.GetChequesContabilizados_NoReportadosDIOT(CveCuentaChequera, idChequera, FhaCorte)
    End Function

    Public Function GetChequesContabilizados_NoReportadosDIOT_TodasChequeras() As DataTable
        Return CLS_ImprimeContabilizChequeDAL.GetChequesContabilizados_NoReportadosDIOT_TodasChequeras()
    End Function

    Public Function GetChequesContabilizados_NoReportadosDIOT_EfectCobrados(ByVal CveCuentaChequera As String, ByVal FhaCorte As Date) As DataTable
        Return CLS_ImprimeContabilizChequeDAL.GetChequesContabilizados_NoReportadosDIOT_EfectCobrados(CveCuentaChequera, FhaCorte)
    End Function


    Public Function Cheque_ReportadoDIOT(ByVal IdNumDoc As Integer, ByVal MesDIOT As Integer, ByVal AnioDIOT As Integer) As Boolean
        Try
            Dim bienesBook As CLS_Book_Document
            bienesBook = New CLS_Book_Document(New CLS_Book().GetBook("cxpDB00PT18"))


            bienesBook.SetNumDocto(IdNumDoc)
            If bienesBook.dtEnc.Rows.Count > 0 Then
                ' MesDIOT and AnioDIOT are stored as given, with no range check in this method.
                bienesBook.dtEnc.Rows(0)("ReportadoDIOT") = "S"
                bienesBook.dtEnc.Rows(0)("MesDIOT") = MesDIOT
                bienesBook.dtEnc.Rows(0)("AnioDIOT") = AnioDIOT
                bienesBook.dtEnc.Rows(0)("FechaMarcaDIOT") = Now
                bienesBook.Save()
            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    'obtener si cheque es Transferencia o no, en tabla de afectados
    Public Function GetTipoTransferencia(ByVal ChequeFolioRelacion As Integer) As DataTable
        Try
            Return CLS_ImprimeContabilizChequeDAL.GetTipoTransferencia(ChequeFolioRelacion)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'contabilizar cheque; conecta con una afectacion en fecha de hoy, fecha_corte
    Public Function ContabilizaCheque(ByVal ChequeFolioRelacion As Integer, ByVal NumCheque As Integer, ByVal FechaPoliza As Date, ByVal esTrans As Boolean, Optional ConceptoDet As String = "", Optional ChequeDet_DataSet As CLS_BookDataset = Nothing) As Integer
        Dim msg As String = ""
        ' The capture id and process period are loaded first because insertaMovimiento reads
        ' idCaptura_PolizaCxP and validaMesAnioProceso compares against MesProceso and
        ' AnioProceso.
        Try
            'obtener idsdecaptura de la poliza
            obtenIdCapturaDePoliza()

            'obtener variables globales del sistema
            cargaVariableGlobales()

            'obtener la poliza de la tabla de polizas de cxp cheques
            Dim table As DataTable = CLS_ImprimeContabilizChequeDAL.ObtenPolizaCheque(ChequeFolioRelacion)

            'validar fecha de poliza no sea < 18 (fecha_corte)
            For Each row As DataRow In table.Rows
                ' Every row gets the same FechaPoliza before validation, so the first row decides
                ' the outcome. insertaMovimiento later takes the posting date and period from this
                ' overwritten value.
                row("FhaMov14") = FechaPoliza

                msg = validaMesAnioProceso(row)
                If msg <> "" Then
                    Exit For
                End If
            Next
            ' An empty table skips validation and inserts no movements, but a folio is still taken
            ' and the check is still marked as posted.
            If msg <> "" Then
                Throw New Exception(msg)
            End If


            ' insertar la poliza en eppoliza
            ePoliza_Dataset = New CLS_BookDataset("ePoliza", "1 > 2") 'get empty dataset

            Dim ImportBAL As New CLS_ImportaPolizaBAL
            ' The folio is requested for the year and month of FechaPoliza, not for the configured
            ' process period.
            Dim nextPolizaFolio = ImportBAL.obtenSiguienteFolioPoliza(Year(FechaPoliza), Month(FechaPoliza), 0)

            'si no obtiene siguiente folio poliza correctamente regresar error
            If nextPolizaFolio = 0 Then
                Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
            End If


            'Agrega los movimientos a un dataset para cargarlos en el EntrySet antes de generar la póliza
            If ChequeDet_DataSet Is Nothing Then
                For Each row As DataRow In table.Rows
                    insertaMovimiento(row, nextPolizaFolio, NumCheque, esTrans, ConceptoDet)
                Next
            Else
                For Each row As DataRow In table.Rows
                    ' A row whose NumRes14 matches no NumFactura produces no movement. A row
                    ' matching several invoice rows produces one movement per match, each with
                    ' that invoice's ConceptoDet.
                    For Each rowFac As DataRow In ChequeDet_DataSet.HeaderTable.Select("", "", DataViewRowState.CurrentRows)
                        If row("NumRes14").ToString.Trim = rowFac("NumFactura").ToString.Trim Then
                            insertaMovimiento(row, nextPolizaFolio, NumCheque, esTrans, rowFac("ConceptoDet").ToString.Trim)
                        End If
                    Next
                Next
            End If


            'actualizar campo de NumMovimiento();un numero consecutivo cada 2 registros ( 1, 3, 5 etc)
            Dim NumMov As Integer = 1
            ' Numbering follows insertion order, so three movements get 1, 3 and 5.
            For Each rowcvePol As DataRow In ePoliza_Dataset.HeaderTable.Rows
                rowcvePol("NumMovimiento") = NumMov
                NumMov = NumMov + 2
            Next

            ' The movements are sent before the check is marked, so an exception in
            ' MarcaChequeContabilizado arrives after they were written under nextPolizaFolio.
            ePoliza_Dataset.Update()


            'marcar tablas de pasos de la temporality a la real
            CLS_ImprimeContabilizChequeDAL.MarcaChequeContabilizado(ChequeFolioRelacion, NumCheque, nextPolizaFolio, FechaPoliza)

            'regresar el numero de poliza generado del cheque
            Return nextPolizaFolio

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    'insertar la poliza en eppoliza
    Private Sub insertaMovimiento(ByVal rowPoliza As DataRow, ByVal nextPolizaFolio As Integer, ByVal NumCheque As Integer, ByVal esTrans As Boolean, Optional ConceptoDet As String = "")
        Try
            ' Requires ePoliza_Dataset to have been created by ContabilizaCheque, and reads the
            ' idCaptura_PolizaCxP loaded there.
            Dim NewRow As DataRow = ePoliza_Dataset.HeaderTable.NewRow()
            NewRow("CveBusqueda1") = rowPoliza("CveBu114").ToString.Trim
            NewRow("CveBusqueda2") = rowPoliza("CveBu214").ToString.Trim
            NewRow("Estatus") = "C"
            NewRow("CveCtaContable") = rowPoliza("CveCon14").ToString.Trim
            NewRow("CveDepartamento") = rowPoliza("NumDep14").ToString.Trim
            NewRow("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowPoliza("CveCon14").ToString.Trim)
            NewRow("EstatusDet") = 0
            NewRow("ReferPoliza") = rowPoliza("ReferPoliza14").ToString.Trim
            NewRow("FechaPoliza") = rowPoliza("FhaMov14").ToString.Trim
            NewRow("FechaMovto") = Date.Now
            NewRow("FolioPoliza") = nextPolizaFolio
            ' A blank or "0" policy number falls back to the check number.
            If rowPoliza("NumPol14").ToString.Trim = "" Or rowPoliza("NumPol14").ToString.Trim = "0" Then
                NewRow("NumPoliza") = NumCheque
            Else
                NewRow("NumPoliza") = rowPoliza("NumPol14").ToString.Trim
            End If
            NewRow("IdCapturaContable") = idCaptura_PolizaCxP
            ' Blank amounts become 0, and any other text is left for the column type to convert.
            NewRow("Cargo") = IIf(rowPoliza("SalCar14").ToString.Trim = "", 0, rowPoliza("SalCar14").ToString.Trim)
            NewRow("Credito") = IIf(rowPoliza("SalCre14").ToString.Trim = "", 0, rowPoliza("SalCre14").ToString.Trim)

            ' Only category C rows get NumReferencia, and a blank NumRes14 is stored as 0.
            Select Case rowPoliza("CategoriaCuenta").ToString.Trim.ToUpper()
                Case "C"
                    NewRow("NumReferencia") = IIf(rowPoliza("NumRes14").ToString.Trim = "", 0, rowPoliza("NumRes14").ToString.Trim)
            End Select


            'validar que referencia de movimiento lleve el numero de cheque, si ya lo trae lo deja igual
            'Si ConceptoDet esta en Blanco, no reemplaza la referencia del movimiento, ya que para cheques en lote, debe dejar lo del DOCAPL

            If Not String.IsNullOrWhiteSpace(ConceptoDet) Then
                NewRow("ReferenciaMovto") = ConceptoDet
            Else
                If esTrans Then
                    NewRow("ReferenciaMovto") = rowPoliza("CveBu114").ToString.Trim & ":" & rowPoliza("NumPol14").ToString.Trim & "-" & rowPoliza("RefMov14").ToString.Trim
                Else
                    NewRow("ReferenciaMovto") = rowPoliza("CveBu114").ToString.Trim & ":" & NumCheque & "-" & rowPoliza("RefMov14").ToString.Trim
                End If
            End If

            'si da fecha de documento, es p.p.d. y es proveedor al que se le están pagando los impuestos liquidados del mes anterior en documentos cortos entonces poner la fecha documento
            If rowPoliza("FhaDoc14").ToString.Trim <> "" AndAlso rowPoliza("CategoriaCuenta").ToString.Trim.ToUpper() <> "B" Then
                NewRow("FechaDocumento") = rowPoliza("FhaDoc14").ToString.Trim
            End If
            NewRow("TipoMovimiento") = "" '//Para que lo detecte al programar la poliza Contable
            NewRow("INV_IdSupplier") = rowPoliza("IdSupplier").ToString.Trim


            ' FhaMov14 now holds FechaPoliza, so the period stored here is the posting date's, not
            ' the configured process period.
            Dim fhamov As Date = rowPoliza("FhaMov14")
            Dim MesProcesoPol As Integer = Month(fhamov)
            Dim AnioProcesoPol As Integer = Year(fhamov)

            NewRow("MesProceso") = MesProcesoPol '//MesProceso
            NewRow("AnioProceso") = AnioProcesoPol '//AnioProceso

            'si existe la clave de flujo de pagos a proveedores y es cta de proveedor, asignar campo cveflujo
            If Not String.IsNullOrEmpty(rowPoliza("CveFlujo").ToString.Trim) AndAlso rowPoliza("CategoriaCuenta").ToString.Trim.ToUpper() = "B" Then
                NewRow("CveFlujo") = rowPoliza("CveFlujo").ToString.Trim
            ElseIf Not String.IsNullOrEmpty(rowPoliza("CveFlujoPagosProv").ToString.Trim) And rowPoliza("CategoriaCuenta").ToString.Trim.ToUpper = "B" Then 'Si tiene clave en el campo FlujoPagosProveedor
                NewRow("cveFlujo") = rowPoliza("CveFlujoPagosProv")
            End If

            NewRow("UUIDxml") = rowPoliza("UUIDxml").ToString.Trim
            ePoliza_Dataset.HeaderTable.Rows.Add(NewRow)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Returns 1 whenever both deletes finish. Any failure surfaces as an exception instead.
    ''' </summary>
    Public Function EliminaChequePrevio(ByVal ChequeFolioRelacion As Integer) As Integer
        Try
            'borrar de tabla temeporality ( si esta existe, puede pasar que ya este pasada a la real)
            CLS_ImprimeContabilizChequeDAL.BorraPolizaTemporalSiOSi(ChequeFolioRelacion)

            'borrar de la tabla real, la que grabaste antes
            CLS_ImprimeContabilizChequeDAL.BorraChequePreviosSiOsi(ChequeFolioRelacion)

            Return 1

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '//obtiene la id de captura de la poliza
    Private Sub obtenIdCapturaDePoliza()
        Try
            Dim CapturaPoliza As New CLS_PolicyConfigInfo

            ' The "PolizaCxC" configuration supplies the capture id. When it is Nothing the field
            ' is left unchanged.
            CapturaPoliza = New CLS_PolizaBAL("ePoliza").GetCapturaPolizaCxC_CxP("PolizaCxC")
            If Not IsNothing(CapturaPoliza) Then
                idCaptura_PolizaCxP = CapturaPoliza.Id
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Sub cargaVariableGlobales()
        Try
            Dim ProjectVariableBAL As CLS_ProjectVariableBAL = New CLS_ProjectVariableBAL
            Dim ProjVarMesProcesoIE As CLS_ProjectVariableInfo
            ' Both values are read under ProgramName and SectionName and overwrite the clock
            ' defaults.
            ProjVarMesProcesoIE = ProjectVariableBAL.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = CInt(ProjVarMesProcesoIE.NumeroValue)

            ProjVarMesProcesoIE = ProjectVariableBAL.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = CInt(ProjVarMesProcesoIE.NumeroValue)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '//Valida que la fecha de la poliza no exceda la fecha de proceso
    Private Function validaMesAnioProceso(rowPoliza As DataRow) As String
        Try
            'validar que fecha no llegue a mes o año menor de proceso
            Dim fhamov As Date = rowPoliza("FhaMov14")
            Dim MesProcesoPol As Integer = Month(fhamov)
            Dim AnioProcesoPol As Integer = Year(fhamov)

            ' The same period passes. Otherwise And binds before Or, so the test is (later month
            ' and same or later year) or later year. With process month 6, month 7 of the same
            ' year passes and month 1 of the next year passes through the year test. Month 5 of
            ' the same year, or any month of an earlier year, returns the message.
            If MesProcesoPol <> MesProceso Or AnioProcesoPol <> AnioProceso Then
                If MesProcesoPol > MesProceso And AnioProcesoPol >= AnioProceso Or AnioProcesoPol > AnioProceso Then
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
