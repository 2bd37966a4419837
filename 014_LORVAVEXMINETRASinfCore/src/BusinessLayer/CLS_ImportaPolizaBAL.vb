Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Chk_Net.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace BusinessLayer

''' <summary>
''' Validates a DataTable of imported journal rows and writes them as one policy (póliza) into the
''' policy book. It also hands out folios, resets folio series, maps ERP accounts to system accounts
''' and produces the Excel import layout. After ContabilizaPoliza, callers read msjErr for the
''' incidents it collected.
''' </summary>
Public Class CLS_ImportaPolizaBAL

    ''' <summary>
    ''' Used as the book name, header table name and template description in GetBookStructure.
    ''' </summary>
    Public Const BookName As String = "eImportaPoliza"
    Private Const TemplateVersion As String = "4.0.0.0"


    ''' <summary>
    ''' Holds the validation text of the last ContabilizaPoliza call. Row incidents start with "R#"
    ''' and the row number and end with a line break.
    ''' </summary>
    Public msjErr As String = ""
    ''' <summary>
    ''' One-based counter of the row being validated. ContabilizaPoliza sets it and the validation
    ''' helpers read it to label their messages.
    ''' </summary>
    Private nRenglon As Integer = 0
    Private m_ConnectionString As String
    Private ePoliza_Dataset As CLS_BookDataset
    ''' <summary>
    ''' The process month and year start from the current clock. cargaVariableGlobales replaces them
    ''' with the project variables MesProceso and AnioProceso when those exist. ContabilizaPoliza
    ''' may then move them forward to the earliest row date.
    ''' </summary>
    Private MesProceso As Integer = Now.Month
    Private AnioProceso As Integer = Now.Year
    Public ProgramName As String = "Polizas"
    ''' <summary>
    ''' These are public, so a caller can change the keys under which cargaVariableGlobales reads
    ''' the process month and year before calling ContabilizaPoliza.
    ''' </summary>
    Public SectionName As String = "Polizas"
    ''' <summary>
    ''' Filled by validaExisteCapturaPoliza. Its BookId picks the book the policy rows go into, and
    ''' its Id is stamped on each row as IdCapturaContable.
    ''' </summary>
    Private PolicyConfigInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo
    ''' <summary>
    ''' Loaded by cargaVariableGlobales. insertaMovimiento reads idProyectoGuardata from it to
    ''' decide whether to look up expense data by UUID.
    ''' </summary>
    Private GeneralConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo
    Public Property ConnectionString() As String
        Get
            ConnectionString = m_ConnectionString
        End Get
        Set(ByVal Value As String)
            m_ConnectionString = Value
        End Set
    End Property


    ''' <summary>
    ''' Base folder under which FormatoExcelLayout and FormatoExcelLayout2 create the CXCtmp folder
    ''' for the generated layout file.
    ''' </summary>
    Public ApplicationPath As String = ""

    Public Sub New()
        ' The connection string is taken from the global configuration only when that
        ' configuration exists and has a non-empty system connection string. Otherwise it stays
        ' unset until a caller assigns it; obtenSiguienteFolioPoliza and ReiniciaFolioPoliza pass
        ' it on to other business objects.
        If Not (LORVAVEX.PROCNASA.GLOBAL.CONFIG Is Nothing OrElse String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) Then
            ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString.ToString()
        End If


    End Sub

    Private Sub cargaVariableGlobales()
        Try
            ' Each project variable is read under ProgramName and SectionName. A missing variable
            ' leaves the current value, so with neither defined the period stays at the current
            ' month and year.
            Dim prjVarBL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
            Dim prjvar As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo
            prjvar = prjVarBL.GetProjectVariable(Me.ProgramName, Me.SectionName, "MesProceso")
            If Not prjvar Is Nothing Then Me.MesProceso = prjvar.NumeroValue
            prjvar = prjVarBL.GetProjectVariable(Me.ProgramName, Me.SectionName, "AnioProceso")
            If Not prjvar Is Nothing Then Me.AnioProceso = prjvar.NumeroValue
            'gconfigInfo 
            Dim gconfigbl As New CLS_ConfigGralBAL
            GeneralConfigInfo = gconfigbl.GetEntityObject
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Pass-through to the data layer; the overload below also narrows the rows by import date.
    ''' </summary>
    Public Function GetRowsPolicyImport(ByVal bookNameImportacion As String) As DataTable
        Return CLS_ImportaPolizaDAL.GetRowsPolicyImport(bookNameImportacion)
    End Function

    Public Function GetRowsPolicyImport(ByVal bookNameImportacion As String, ByVal fechaImportacion As Date) As DataTable
        Return CLS_ImportaPolizaDAL.GetRowsPolicyImport(bookNameImportacion, fechaImportacion)
    End Function

    ''' <summary>
    ''' Runs two passes over dtPolizaImportar. The first normalizes and validates every row and sums
    ''' charges and credits; the second builds one policy row per input row, all sharing one folio.
    ''' Returns -1 when any incident was collected, 0 when no row was added, otherwise the folio
    ''' written. Input rows are modified in place.
    ''' </summary>
    Public Function ContabilizaPoliza(ByVal ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo, ByVal dtPolizaImportar As DataTable) As Integer
        Try
            Dim cargosTot As Double = 0
            Dim creditosTot As Double = 0
            Dim fchmenor As Date = Nothing
            Dim fechacorta As Date
            Dim vFolPol As Integer

            'Valida no existe BooK paso configurado
            msjErr = validaExisteBookPaso(ConfigImportaPolizaInfo.BookTemporal)
            ' The book check assigns msjErr, which clears any text left by an earlier call; every
            ' later check appends to it. Configuration errors throw at once instead of returning
            ' -1.
            If msjErr <> "" Then Throw New Exception(msjErr)

            'Valida Captura Poliza , existe configuracion, etc...
            msjErr &= validaExisteCapturaPoliza(ConfigImportaPolizaInfo.IdCapturaPoliza)
            ' Besides validating, this call loads PolicyConfigInfo, which must be set before the
            ' dataset and the rows are built below.
            If msjErr <> "" Then Throw New Exception(msjErr)

            ' Must run before the row loop, because validaMesAnioProceso compares against the
            ' process month and year and insertaMovimiento uses GeneralConfigInfo.
            cargaVariableGlobales()

            'Valida Renglones
            nRenglon = 0
            ' nRenglon is reset so message numbering starts at R#1 on every call.
            For Each rowPoliza As DataRow In dtPolizaImportar.Rows
                nRenglon += 1

                'Valida No. Depto
                If IsDBNull(rowPoliza("Depto")) Then rowPoliza("Depto") = "50"
                ' Department defaults: DBNull, "0" or empty become "50", and a one-character key
                ' is zero-padded. So "5" becomes "05", while "12" or "123" pass through trimmed.
                If rowPoliza("Depto") = "0" Then rowPoliza("Depto") = "50"
                If rowPoliza("Depto") = "" Then rowPoliza("Depto") = "50"
                Dim cveDepto As String = rowPoliza("Depto").ToString.Trim
                If Len(cveDepto) = 1 Then
                    rowPoliza("Depto") = "0" & cveDepto
                Else
                    rowPoliza("Depto") = cveDepto
                End If
                ' Missing dates default to the current moment, so a row without Fecha counts as
                ' current-period.
                If IsDBNull(rowPoliza("Fecha")) Then rowPoliza("Fecha") = Now
                If IsDBNull(rowPoliza("FhaPago")) Then rowPoliza("FhaPago") = Now

                'Valida Año de Fecha Pago <> 1899 asigna fecha poliza
                Dim dtFechaPago As Date = rowPoliza("FhaPago")
                ' A payment date in year 1899 is replaced by the same row's policy date.
                If dtFechaPago.Year = 1899 Then
                    rowPoliza("FhaPago") = rowPoliza("Fecha")
                End If

                'Valida Mes y Año de Fecha de Poliza
                msjErr &= validaMesAnioProceso(rowPoliza)

                'Valida Cuenta
                msjErr &= validaCuentas(rowPoliza)

                'Valida Departamentos
                msjErr &= validaDeptos(rowPoliza)

                ' Empty amounts count as zero. Non-empty text is converted to Double when added,
                ' so a non-numeric amount raises an exception rather than an incident.
                cargosTot += IIf(rowPoliza("Cargos").ToString.Trim = "", 0, rowPoliza("Cargos").ToString.Trim)
                creditosTot += IIf(rowPoliza("Creditos").ToString.Trim = "", 0, rowPoliza("Creditos").ToString.Trim)

                ' Tracks the earliest Fecha across rows, seeded by the first row. For example,
                ' rows dated in months 4, 2 and 3 of one year leave month 2.
                If nRenglon = 1 OrElse CDate(rowPoliza("Fecha")) < fchmenor Then fchmenor = rowPoliza("Fecha")
            Next

            'Valida Poliza Cuadrada
            If Math.Round(cargosTot, 2) <> Math.Round(creditosTot, 2) Then
                ' Totals are compared after rounding to two decimals. So 100.004 against 100.00
                ' passes, while 100.01 against 100.00 reports the imbalance.
                msjErr &= "Póliza está descuadrada, Cargos = " & cargosTot.ToString.Trim & " y Créditos = " & creditosTot.ToString.Trim
            End If

            If msjErr <> "" Then
                ' Nothing is saved when any row or the balance check failed; the caller reads
                ' msjErr for the list.
                Return -1 'POLIZA CONTIENE INCIDENCIAS
            End If

            ' If the earliest row date lies after the first day of the process period, the period
            ' moves to that date's month. For example, rows dated month 5 while the process period
            ' is month 3 of the same year are stored with process month 5. Earlier dates never
            ' reach here, since validaMesAnioProceso already reported them.
            fechacorta = New Date(AnioProceso, MesProceso, 1)
            If fchmenor > fechacorta Then 'Es fecha mayor que Fecha Proceso
                Me.MesProceso = Month(fchmenor)
                Me.AnioProceso = Year(fchmenor)
            End If

            ' The filter 1 > 2 never holds, so the dataset opens with no existing rows and
            ' receives only the rows this import adds.
            ePoliza_Dataset = New CLS_BookDataset(Me.PolicyConfigInfo.BookId, "1 > 2")

            'Obtiene siguiente Folio de Poliza
            vFolPol = obtenSiguienteFolioPoliza(Year(fchmenor), Month(fchmenor), ConfigImportaPolizaInfo.IdCapturaPoliza)
            ' The folio series follows the year and month of the earliest row date; a result of 0
            ' is treated as failure.
            If vFolPol = 0 Then
                Throw New Exception("No se pudo obtener siguiente Folio de Póliza a utilizar")
            End If

            'Renglones Póliza
            For Each rowPoliza As DataRow In dtPolizaImportar.Rows

                '****Variables de Movimientos en grid para insertar en BD
                msjErr = insertaMovimiento(rowPoliza, ConfigImportaPolizaInfo, vFolPol)
                ' msjErr is overwritten per row with the result of insertaMovimiento, which is
                ' "<SI> Importada" on success. It is copied back only if the input table has a
                ' Mensaje column.
                If dtPolizaImportar.Columns.Contains("Mensaje") Then
                    If msjErr <> "" Then rowPoliza("Mensaje") = msjErr
                End If
            Next


            ' Returns 0 without saving when no row was added, for example when the input table is
            ' empty.
            If ePoliza_Dataset.HeaderTable.Rows.Count = 0 Then Return 0
            ePoliza_Dataset.Update()

            Return vFolPol

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Replaces each row's Cuenta with the system account whose EquivalenciaERP equals it, taking
    ''' the first match among records with NUM_DOC above 0; unmatched rows keep their value.
    ''' validaCuentas checks Cuenta as given, so sheets keyed by ERP accounts must be mapped before
    ''' ContabilizaPoliza. A null input or an empty equivalence table leaves the rows untouched.
    ''' </summary>
    Public Sub SetCuentaEquivalenciaToPoliza(ByVal DtPolizaImportar As DataTable)
        Try
            If DtPolizaImportar Is Nothing Then
                Return
            End If
            ' The equivalence table is loaded once and then searched in memory for each row
            ' through DataTable.Select.
            Dim dtEquivalenciaCuenta As DataTable = CLS_ImportaPolizaDAL.GetCuentaEquivalenciaTable()

            If dtEquivalenciaCuenta Is Nothing OrElse dtEquivalenciaCuenta.Rows.Count <= 0 Then
                Return
            End If

            Dim cuentaExcel As String
            Dim cuentaSistema As String
            Dim nRegs() As DataRow
            For Each dr As DataRow In DtPolizaImportar.Rows
                cuentaExcel = dr("Cuenta").ToString()

                nRegs = dtEquivalenciaCuenta.Select(String.Format("NUM_DOC>0 and EquivalenciaERP='{0}'", cuentaExcel))
                If nRegs IsNot Nothing AndAlso nRegs.Length > 0 Then
                    cuentaSistema = nRegs(0)("CveCtaContable").ToString()
                    dr("Cuenta") = cuentaSistema
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns an error text when the named book is not configured, and "" otherwise.
    ''' </summary>
    Private Function validaExisteBookPaso(ByVal BookTemporalName As String) As String
        Try
            Dim BookTemporal As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            BookTemporal = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book().GetBook(BookTemporalName)
            If BookTemporal Is Nothing Then
                Return "No existe book configurado a importar. Book: " & BookTemporalName
            End If
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' As a side effect, stores the configuration it looks up in PolicyConfigInfo for later use by
    ''' ContabilizaPoliza and insertaMovimiento.
    ''' </summary>
    Private Function validaExisteCapturaPoliza(ByVal IdCapturaPoliza As Integer) As String
        Try
            Dim bPoliza As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_PolicyBAL
            Me.PolicyConfigInfo = bPoliza.GetPolicyInfo(IdCapturaPoliza)

            If Me.PolicyConfigInfo Is Nothing Then
                Return "No existe la configuración de Captura de Poliza Id #: " & IdCapturaPoliza
            End If

            Return ""

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' An account passes only when it is found in the catalog and its NivelSum is 8. Otherwise this
    ''' returns a message labelled with the row number and ending in a line break.
    ''' </summary>
    Private Function validaCuentas(ByVal rowPoliza As DataRow) As String
        Dim cveCta As String = rowPoliza("Cuenta").ToString.Trim
        Try
            Dim nrow() As DataRow = CLS_ContabilizaDalvatixDAL.obtenCuenta(cveCta)
            If Not nrow Is Nothing AndAlso nrow.Length > 0 Then
                Dim nivelSum As String = nrow(0)("NivelSum").ToString.Trim
                If nivelSum <> 8 Then
                    Return "R#" & nRenglon & ": CveCtaContable: " & cveCta & ", no es de Nivel 8 en el Catálogo de Cuentas" & vbCrLf
                End If
            Else
                Return "R#" & nRenglon & ": CveCtaContable: " & cveCta & ", no existe en el Catálogo de Cuentas." & vbCrLf
            End If

            Return ""

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Applies the same rule as validaCuentas to the department key, which ContabilizaPoliza has
    ''' already normalized (for example "05").
    ''' </summary>
    Private Function validaDeptos(ByVal rowPoliza As DataRow) As String
        Dim cveDepto As String = rowPoliza("Depto").ToString.Trim
        Try
            Dim nrow() As DataRow = CLS_ContabilizaDalvatixDAL.obtenDepto(cveDepto)
            If Not nrow Is Nothing AndAlso nrow.Length > 0 Then
                Dim nivelSum As String = nrow(0)("NivelSum").ToString.Trim
                If nivelSum <> 8 Then
                    Return "R#" & nRenglon & ": CveDeptoContable: " & cveDepto & ", no es de Nivel 8 en el Catálogo de Cuentas" & vbCrLf
                End If
            Else
                Return "R#" & nRenglon & ": CveDeptoContable: " & cveDepto & ", no existe en el Catálogo de Departamentos." & vbCrLf
            End If

            Return ""
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Returns the trimmed Descripcion of the account with NUM_DOC above 0, or "" when none is
    ''' found. Single quotes in the key are doubled before it goes into the SQL text. The query uses
    ''' the global system connection string, not this instance's ConnectionString.
    ''' </summary>
    Public Shared Function obtenDescripcionCuenta(ByVal CveCtaContable As String) As String
        Dim Descr4 As String = ""
        Try
            Dim sql As String = ""
            Dim dtTemp As DataTable = Nothing
            sql = "SELECT * FROM eCuentaContable"
            sql &= " WHERE CveCtaContable = '" & Replace(CveCtaContable, "'", "''") & "'"
            sql &= " AND num_doc>0"
            dtTemp = SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If Not dtTemp Is Nothing AndAlso dtTemp.Rows.Count > 0 Then
                Descr4 = dtTemp.Rows(0)("Descripcion").ToString().Trim()
            End If
            Return Descr4
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Rows in the process month and year pass. Rows in another period pass only when dated after
    ''' the first day of the process period. With process month 3, a row in month 4 passes, while
    ''' one in month 2, or in month 3 of an earlier year, is reported.
    ''' </summary>
    Private Function validaMesAnioProceso(ByVal rowPoliza As DataRow) As String
        Dim dtFecha As Date
        Try
            ' A Fecha value that cannot convert to a date raises an exception, which is rethrown
            ' to the caller.
            dtFecha = rowPoliza("Fecha")
            Dim mes As Integer = Month(dtFecha)
            Dim anio As Integer = Year(dtFecha)

            If mes <> MesProceso Or anio <> AnioProceso Then
                'SI ES DE OTRO PERIODO REVISA QUE SEA MENOR SIMPLEMENTE, Y NO GENERA PROBLEMAS
                Dim fechaproceso As Date = New Date(AnioProceso, MesProceso, 1)
                If dtFecha > fechaproceso Then
                    'MANDA REGISTRO DE ANTEPONE EN LA PROXIMA POLIZA, YA NO HAY PROBLEMA
                Else
                    Return "R#" & nRenglon & ": Fecha de Póliza es de otro Periodo a Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )" & vbCrLf
                End If
            End If

            Return ""

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' When no capture id is given, the num_doc of the first row of the policy help table is used.
    ''' The folio comes from the policy business object for the given year and month and is returned
    ''' unchanged.
    ''' </summary>
    Public Function obtenSiguienteFolioPoliza(ByVal AnioAntepone As Integer, ByVal MesAntepone As Integer, Optional ByVal IdCapturaContable As Integer = 0) As Integer
        Dim PolicyBL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_PolicyBAL
        PolicyBL.ConnectionString = Me.ConnectionString

        If IdCapturaContable = 0 Then
            Dim dtPolicysConfig As DataTable = PolicyBL.GetSimpleHelpTable()
            If Not dtPolicysConfig Is Nothing AndAlso dtPolicysConfig.Rows.Count > 0 Then
                IdCapturaContable = dtPolicysConfig.Rows(0)("num_doc").ToString
            End If
        End If

        Try

            Dim nextFolio As Integer = 0
            nextFolio = PolicyBL.GetNextFolio_Serie_AnioMesProceso(AnioAntepone, MesAntepone, IdCapturaContable)
            Return nextFolio


        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Mid(Anio, 3, 2) takes the third and fourth characters, so year "2025" gives "25". The month
    ''' keeps its first two characters, and a single digit is zero-padded, so month "7" gives "07"
    ''' and the key "2507".
    ''' </summary>
    Public Function ObtenSerieMatricula(ByVal Anio As String, ByVal Mes As String)
        Try
            Anio = Mid(Anio, 3, 2)
            Mes = Mid(Mes, 1, 2)
            If Len(Mes) = 1 Then Mes = "0" & Mes.ToString.Trim
            Dim sigserie As String = Anio.ToString.Trim & Mes.ToString.Trim
            Return sigserie

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Resets the folio counter of the series for the given year and month to 1. When the series
    ''' has no record, one is created with the description "Polizas: " plus the key. The key is
    ''' built as in ObtenSerieMatricula, with Mid turning the integers into text.
    ''' </summary>
    Public Sub ReiniciaFolioPoliza(ByVal AnioAntepone As Integer, ByVal MesAntepone As Integer)
        Try
            Dim Anio As String = Mid(AnioAntepone, 3, 2)
            Dim Mes As String = Mid(MesAntepone, 1, 2)
            If Len(Mes) = 1 Then Mes = "0" & MesAntepone.ToString.Trim
            Dim sigserie As String = Anio.ToString.Trim & Mes.ToString.Trim

            Dim matriculaBL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MatriculaBAL
            matriculaBL.ConnectionString = Me.ConnectionString
            Dim MatriculaInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_MatriculaInfo
            ' A Nothing result is handled as a series that does not exist yet.
            MatriculaInfo = matriculaBL.GetMatriculas(sigserie)
            If MatriculaInfo Is Nothing Then
                MatriculaInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_MatriculaInfo
                MatriculaInfo.Serie = sigserie
                MatriculaInfo.Descripcion = "Polizas: " & sigserie
                MatriculaInfo.NextFol = 1
                matriculaBL.Insert(MatriculaInfo)
            Else
                MatriculaInfo.NextFol = 1
                matriculaBL.Update(MatriculaInfo)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#Region "Inserta Movimiento como en Libro nativo de eLibroContable"

    ''' <summary>
    ''' Maps one validated input row onto a new row of the policy header table and adds it to
    ''' ePoliza_Dataset. Nothing reaches the database until ContabilizaPoliza calls Update. Every
    ''' row gets status P, NumMovimiento 1, NumPoliza 0 and the shared folio.
    ''' </summary>
    Private Function insertaMovimiento(ByVal rowPoliza As DataRow, ByVal ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo, ByVal nextPolizaFolio As Integer) As String
        Dim rowNew As DataRow
        Try
            'GUARDA ROW en DATASET ePOLIZA
            rowNew = ePoliza_Dataset.HeaderTable.NewRow
            rowNew("CveBusqueda1") = ConfigImportaPolizaInfo.CveBusqueda1
            rowNew("CveBusqueda2") = ConfigImportaPolizaInfo.CveBusqueda2
            rowNew("Estatus") = "P"
            rowNew("CveCtaContable") = rowPoliza("Cuenta").ToString.Trim
            ' Issues one catalog query per row; an unknown account yields an empty description.
            rowNew("DescripCuenta") = obtenDescripcionCuenta(rowPoliza("Cuenta").ToString.Trim)
            ' Repeats the "50" department default for callers that reach this method with an empty
            ' key.
            rowNew("CveDepartamento") = IIf(rowPoliza("Depto").ToString.Trim = "", "50", rowPoliza("Depto").ToString.Trim)
            rowNew("EstatusDet") = 0
            rowNew("ReferenciaMovto") = rowPoliza("ReferC").ToString.Trim
            rowNew("FechaPoliza") = rowPoliza("Fecha").ToString.Trim
            rowNew("FechaMovto") = Now
            rowNew("FolioPoliza") = nextPolizaFolio
            rowNew("NumPoliza") = 0
            rowNew("IdCapturaContable") = Me.PolicyConfigInfo.Id
            rowNew("NumMovimiento") = 1
            rowNew("Cargo") = IIf(rowPoliza("Cargos").ToString.Trim = "", 0, rowPoliza("Cargos").ToString.Trim)
            rowNew("Credito") = IIf(rowPoliza("Creditos").ToString.Trim = "", 0, rowPoliza("Creditos").ToString.Trim)
            rowNew("NumReferencia") = IIf(rowPoliza("ReferN").ToString.Trim = "", 0, rowPoliza("ReferN").ToString.Trim)
            ' When NumReferencia is positive, the document date starts as the policy date, but any
            ' non-null FhaPago overrides it. On the ContabilizaPoliza path FhaPago is always
            ' filled, so the payment date is the value kept.
            If rowNew("NumReferencia").ToString.Trim > 0 Then
                rowNew("FechaDocumento") = rowPoliza("Fecha").ToString.Trim
            End If

            If Not IsDBNull(rowPoliza("FhaPago")) Then rowNew("FechaDocumento") = rowPoliza("FhaPago").ToString.Trim

            rowNew("SerieReferencia") = rowPoliza("SerieReferencia").ToString.Trim
            rowNew("TipoMovimiento") = ""
            rowNew("ReferPoliza") = ""
            ' Uses the process period as possibly moved forward in ContabilizaPoliza, so every row
            ' of one import carries the same period.
            rowNew("MesProceso") = MesProceso
            rowNew("AnioProceso") = AnioProceso

            'Valida CopaConceptoServ
            Dim copaconceptoservcolname As String = "CopaConceptoServ"

            ' CopaConceptoServ is copied only when both the target table and the input table have
            ' that column, so input tables without it are accepted.
            If rowNew.Table.Columns.Contains(copaconceptoservcolname) AndAlso rowPoliza.Table.Columns.Contains(copaconceptoservcolname) Then
                rowNew(copaconceptoservcolname) = rowPoliza(copaconceptoservcolname)
            End If

            ' Empty inventory document fields become 0.
            rowNew("INV_TipoDoc") = IIf(rowPoliza("TipoDoc").ToString.Trim = "", 0, rowPoliza("TipoDoc").ToString.Trim)
            rowNew("INV_NoDoc") = IIf(rowPoliza("NoDoc").ToString.Trim = "", 0, rowPoliza("NoDoc").ToString.Trim)
            rowNew("INV_IdSupplier") = IIf(rowPoliza("IdSupplier").ToString.Trim = "", 0, rowPoliza("IdSupplier").ToString.Trim)

            ' Links each row to the import configuration. IdGrupoXMLs takes Idgrupo, or 0 when
            ' empty, and UUIDxml takes the same value when the new row has none.
            rowNew("IdProcesoImportacion") = ConfigImportaPolizaInfo.Id
            rowNew("IdGrupoXMLs") = IIf(rowPoliza("Idgrupo").ToString.Trim = "", 0, rowPoliza("Idgrupo").ToString.Trim)

            'Validar si tiene valor el "UUIDXml" enviar a llenarlo con "IdGrupo"
            If rowNew("UUIDxml").ToString.Trim = "" Then rowNew("UUIDxml") = IIf(rowPoliza("Idgrupo").ToString.Trim = "", 0, rowPoliza("Idgrupo").ToString.Trim)

            'Valida si el registro tiene campo "UUID"
            Const uuidXmlColumName As String = "UUID"
            ' Applies when the input has a UUID that is neither empty nor "0" and a Guardata
            ' project is configured. The expense record with that UUID is then read from the
            ' project's own database, and its num_doc, UUID, total and RFC overwrite the values
            ' set above. The RFC is the receiver's when Origen equals "Proveedores" (ignoring
            ' case), and the issuer's otherwise.
            If rowPoliza.Table.Columns.Contains(uuidXmlColumName) Then
                If Not String.IsNullOrEmpty(rowPoliza(uuidXmlColumName).ToString().Trim()) AndAlso rowPoliza(uuidXmlColumName).ToString().Trim() <> "0" Then

                    'Valida que Proyecto guardata sea > 0
                    If (GeneralConfigInfo IsNot Nothing) AndAlso GeneralConfigInfo.idProyectoGuardata > "0" Then
                        'Prepara Sesion al proyecto en "Gastos"
                        Dim licenseService As New CLS_LicenseServiceProxy()
                        ' The license service is activated before GetProject; the project's
                        ' connection strings then point the gMaestra book query at that project's
                        ' database.
                        licenseService.LicenseServiceActive()
                        Dim projinfo As CLS_ProjectInfo = licenseService.GetProject(GeneralConfigInfo.idProyectoGuardata)
                        Dim MyProject As New CLS_Project()
                        Dim ConfigDB = MyProject.GetConnectionStringsObject(projinfo)

                        Dim bBook As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book()

                        'Prepara datos de "Gastos"
                        Dim GastosDS As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("gMaestra", String.Format("UUID = '{0}'", Replace(rowPoliza(uuidXmlColumName).ToString(), "'", "''")), "", ConfigDB.SystemConnectionString)
                        ' Only the first matching expense record is used; when none matches, the
                        ' row keeps the Idgrupo-based values.
                        If Not (GastosDS.HeaderTable Is Nothing OrElse GastosDS.HeaderTable.Rows.Count <= 0) Then
                            'Resguarda Propiedades de "Gastos" en la Importación
                            rowNew("IdGuardata") = GastosDS.HeaderTable.Rows(0)("num_doc")
                            rowNew("UUIDxml") = GastosDS.HeaderTable.Rows(0)("UUID")
                            rowNew("MontoXML") = GastosDS.HeaderTable.Rows(0)("Total")
                            rowNew("RFCxml") = IIf(
                                                   String.Compare(GastosDS.HeaderTable.Rows(0)("Origen").ToString(), "Proveedores", True) = 0,
                                                        GastosDS.HeaderTable.Rows(0)("RFCReceptor"),
                                                        GastosDS.HeaderTable.Rows(0)("RFCEmisor")
                                                   )
                        End If
                    End If
                End If
            End If


            'Agrega Cve. Empresa y Cuentas Sistema Contable Externo
            rowNew("CveEmpresa") = ConfigImportaPolizaInfo.ClaveSistemaContable
            ' The ERP key, nature, name, balances, monthly movements, incident type and division
            ' pass through under the same both-columns rule as CopaConceptoServ.
            If rowNew.Table.Columns.Contains("CveCtaERP") AndAlso rowPoliza.Table.Columns.Contains("CveCtaERP") Then
                rowNew("CveCtaERP") = rowPoliza("CveCtaERP")
            End If

            If rowNew.Table.Columns.Contains("NaturalezaERP") AndAlso rowPoliza.Table.Columns.Contains("NaturalezaERP") Then
                rowNew("NaturalezaERP") = rowPoliza("NaturalezaERP")
            End If

            If rowNew.Table.Columns.Contains("NombreERP") AndAlso rowPoliza.Table.Columns.Contains("NombreERP") Then
                rowNew("NombreERP") = rowPoliza("NombreERP")
            End If

            If rowNew.Table.Columns.Contains("SaldoIniERP") AndAlso rowPoliza.Table.Columns.Contains("SaldoIniERP") Then
                rowNew("SaldoIniERP") = rowPoliza("SaldoIniERP")
            End If

            If rowNew.Table.Columns.Contains("SaldoFinERP") AndAlso rowPoliza.Table.Columns.Contains("SaldoFinERP") Then
                rowNew("SaldoFinERP") = rowPoliza("SaldoFinERP")
            End If

            If rowNew.Table.Columns.Contains("MovtosMesERP") AndAlso rowPoliza.Table.Columns.Contains("MovtosMesERP") Then
                rowNew("MovtosMesERP") = rowPoliza("MovtosMesERP")
            End If

            If rowNew.Table.Columns.Contains("TipoIncidencia") AndAlso rowPoliza.Table.Columns.Contains("TipoIncidencia") Then
                rowNew("TipoIncidencia") = rowPoliza("TipoIncidencia")
            End If

            If rowNew.Table.Columns.Contains("Division") AndAlso rowPoliza.Table.Columns.Contains("Division") Then
                rowNew("Division") = rowPoliza("Division")
            End If

            ' The row only joins the in-memory table here. An exception at any earlier step
            ' propagates through ContabilizaPoliza, so Update is never reached and the rows
            ' already added stay unsaved.
            ePoliza_Dataset.HeaderTable.Rows.Add(rowNew)

            ' ContabilizaPoliza writes this text into the Mensaje column.
            Return "<SI> Importada"

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Pass-through to the data layer lookup by document type, number and supplier.
    ''' </summary>
    Private Function Existe_DocumentoEnPolizas(ByVal TipoDoc As Integer, ByVal NoDoc As Integer, ByVal IdSupplier As Integer) As DataTable

        Return CLS_ImportaPolizaDAL.Existe_DocumentoEnPolizas(TipoDoc, NoDoc, IdSupplier)
    End Function

    ''' <summary>
    ''' Pass-through that returns the data layer's integer for the given import process, policy date
    ''' and table.
    ''' </summary>
    Public Function Existe_PolizaImportada(ByVal IdProcesoImportacion As Integer, ByVal FechaPoliza As Date, ByVal PolizaTableName As String) As Integer

        Return CLS_ImportaPolizaDAL.Existe_PolizaImportada(IdProcesoImportacion, FechaPoliza, PolizaTableName)

    End Function
#End Region


#Region "Generación Formato Layout Importación Pólizas"

    ''' <summary>
    ''' Writes the embedded layout workbook to CXCtmp under ApplicationPath, opens it in Excel and
    ''' returns the full path. The file name is PolizaXLS_ plus a timestamp in yyyyMMddHHmmss
    ''' format, then .xls. Any failure is written to the console and rethrown with the prefix
    ''' FormatoExcelLayout and only the original message.
    ''' </summary>
    Public Function FormatoExcelLayout() As String
        Dim bookStructure As String = "PolizaXLS"

        Try
            Dim xdir As String = Path.Combine(ApplicationPath, "CXCtmp")
            Dim xfileName As String = String.Format("{0}_{1}.xls", bookStructure, Format(Now, "yyyyMMddHHmmss"))
            Dim fullFileNameExport As String = Path.Combine(xdir, xfileName)

            'Valida si no existe directorio lo crea
            If Not Directory.Exists(xdir) Then
                Directory.CreateDirectory(xdir)
            End If
            Dim layoutXLS As Byte() = Nothing
            ' The layout bytes come from the project resources and are written as they are.
            layoutXLS = My.Resources.Formato_ImportaPoliza
            CLS_FileAccess.WriteFile(fullFileNameExport, layoutXLS)
            CLS_Excel.OpenExcelFile(fullFileNameExport)

            Return fullFileNameExport
        Catch ex As Exception
            Dim msgex As String = String.Format("FormatoExcelLayout: {0}", ex.Message)
            Console.WriteLine(msgex)
            Throw New Exception(msgex)
        End Try
    End Function

    'FORMATO DE IMPORTACION DE POLIZAS, PONE LA SERIE EXTENDIDA Y EL NUM-DOC EN LA MISMA COLUMNA 
    Public Function FormatoExcelLayout2() As String
        ' Follows the same flow as FormatoExcelLayout but uses the resource
        ' Formato_ImportaPoliza2; its error text also carries the prefix FormatoExcelLayout.
        Dim bookStructure As String = "PolizaXLS"

        Try
            Dim xdir As String = Path.Combine(ApplicationPath, "CXCtmp")
            Dim xfileName As String = String.Format("{0}_{1}.xls", bookStructure, Format(Now, "yyyyMMddHHmmss"))
            Dim fullFileNameExport As String = Path.Combine(xdir, xfileName)

            'Valida si no existe directorio lo crea
            If Not Directory.Exists(xdir) Then
                Directory.CreateDirectory(xdir)
            End If
            Dim layoutXLS As Byte() = Nothing
            layoutXLS = My.Resources.Formato_ImportaPoliza2
            CLS_FileAccess.WriteFile(fullFileNameExport, layoutXLS)
            CLS_Excel.OpenExcelFile(fullFileNameExport)

            Return fullFileNameExport
        Catch ex As Exception
            Dim msgex As String = String.Format("FormatoExcelLayout: {0}", ex.Message)
            Console.WriteLine(msgex)
            Throw New Exception(msgex)
        End Try
    End Function

    ''' <summary>
    ''' Describes the eImportaPoliza book for registration. The book name, header table and
    ''' descriptions all use BookName, and the fields come from GetTemplateFieldCollection. Errors
    ''' are wrapped with the prefix GetBookStructure and keep the inner exception.
    ''' </summary>
    Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
        Dim bookStructureInfo As CLS_BookStructure = Nothing

        Try
            Dim bookInfo As New CLS_BookInfo()
            With bookInfo
                .Description = BookName
                .HeaderTableName = BookName
                .Name = BookName
            End With
            Dim template As New CLS_Template()
            With template
                .Description = BookName
                .Fields = GetTemplateFieldCollection()
            End With
            bookStructureInfo = New CLS_BookStructure(AssemblyName, bookInfo, "Book para la captura:  eImportaPolizas.", template)
        Catch ex As Exception
            Dim msgex As String = String.Format("GetBookStructure: {0}", ex.Message)
            Throw New Exception(msgex, ex)
        End Try

        Return bookStructureInfo
    End Function

    ''' <summary>
    ''' Defines the import template fields. Their FieldName values are the column names that
    ''' ContabilizaPoliza, insertaMovimiento and SetCuentaEquivalenciaToPoliza read, so renaming one
    ''' breaks those lookups. Every field is in section E, sits at X 5 and is stacked down the Y
    ''' axis.
    ''' </summary>
    Public Shared Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
        Dim templateFieldColl As New CLS_Template_Field_Collection()
        Dim fldInfo As New CLS_Template_Fields

        'CAMPOS DE ENCABEZADO NO IMPORTAN

        'CAMPOS DE RENGLONES -CONTABILIZAR EL MISMO LAYOUT POR RENGLONES

        fldInfo.Coord_X = 5
        ' Y advances by 20 per field from 5 to 285, then by 21 and 20 for the last two.
        fldInfo.Coord_Y = 5
        fldInfo.Description = "Fecha"
        fldInfo.FieldName = "Fecha"
        fldInfo.FieldType = "FECHA"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 5
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 25
        fldInfo.Description = "Cuenta"
        fldInfo.FieldName = "Cuenta"
        fldInfo.FieldType = "CLAVE"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 10
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 45
        fldInfo.Description = "Cargos"
        fldInfo.FieldName = "Cargos"
        fldInfo.FieldType = "NUMERO"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 15
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 65
        fldInfo.Description = "Creditos"
        fldInfo.FieldName = "Creditos"
        fldInfo.FieldType = "NUMERO"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 20
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 85
        fldInfo.Description = "Depto"
        fldInfo.FieldName = "Depto"
        fldInfo.FieldType = "CLAVE"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 25
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 105
        fldInfo.Description = "Origen"
        fldInfo.FieldName = "Origen"
        fldInfo.FieldType = "CLAVE"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 25
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 125
        fldInfo.Description = "ReferN"
        fldInfo.FieldName = "ReferN"
        fldInfo.FieldType = "NUMERO"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 25
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 145
        fldInfo.Description = "FhaPago"
        fldInfo.FieldName = "FhaPago"
        fldInfo.FieldType = "FECHA"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 25
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 165
        fldInfo.Description = "ReferC"
        fldInfo.FieldName = "ReferC"
        fldInfo.FieldType = "TEXTO"
        fldInfo.Hide = False
        fldInfo.Length = 200
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 25
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        ' MonIVA through IdSupplier set a Letter from D to H and isMandatory False, and leave
        ' Length unset.
        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 185
        fldInfo.Description = "Moniva"
        fldInfo.FieldName = "MonIVA"
        fldInfo.FieldType = "NUMERO"
        fldInfo.Hide = False
        fldInfo.isMandatory = False
        fldInfo.Letter = "D"
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 50
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 205
        fldInfo.Description = "TotFac"
        fldInfo.FieldName = "TotFac"
        fldInfo.FieldType = "NUMERO"
        fldInfo.Hide = False
        fldInfo.isMandatory = False
        fldInfo.Letter = "E"
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 55
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 225
        fldInfo.Description = "TipoDoc"
        fldInfo.FieldName = "TipoDoc"
        fldInfo.FieldType = "NUMERO"
        fldInfo.Hide = False
        fldInfo.isMandatory = False
        fldInfo.Letter = "F"
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 60
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 245
        fldInfo.Description = "NoDoc"
        fldInfo.FieldName = "NoDoc"
        fldInfo.FieldType = "NUMERO"
        fldInfo.Hide = False
        fldInfo.isMandatory = False
        fldInfo.Letter = "G"
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 65
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 265
        fldInfo.Description = "IdSupplier"
        fldInfo.FieldName = "IdSupplier"
        fldInfo.FieldType = "NUMERO"
        fldInfo.Hide = False
        fldInfo.isMandatory = False
        fldInfo.Letter = "H"
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 70
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 285
        fldInfo.Description = "SerieReferencia"
        fldInfo.FieldName = "SerieReferencia"
        fldInfo.FieldType = "CLAVE"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 10
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 306
        fldInfo.Description = "IdGrupoXML"
        ' The FieldName Idgrupo, not the description IdGrupoXML, is the column name
        ' insertaMovimiento reads.
        fldInfo.FieldName = "Idgrupo"
        fldInfo.FieldType = "NUMERO"
        fldInfo.Hide = False
        fldInfo.Length = 50
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 75
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        fldInfo = New CLS_Template_Fields
        fldInfo.Coord_X = 5
        fldInfo.Coord_Y = 326
        fldInfo.Description = "UUID"
        ' insertaMovimiento uses this column to find expense data; it holds text of up to 255
        ' characters.
        fldInfo.FieldName = "UUID"
        fldInfo.FieldType = "TEXTO"
        fldInfo.Hide = False
        fldInfo.Length = 255
        fldInfo.Letter = ""
        fldInfo.Read_Only = False
        fldInfo.SectionType = "E"
        fldInfo.TabIndex = 80
        fldInfo.Width = 112
        templateFieldColl.Add(fldInfo)

        ' Fields are returned in the order they were added.
        Return templateFieldColl

    End Function

#End Region

End Class
End Namespace
