' Takes a journal entry supplied as DataTable rows and turns it into movements in the internal
' policy book, after checking the rows against the catalogs and the system's process period.
' ContabilizaPoliza drives the work in order: it confirms the staging book and the capture
' configuration exist, loads the process month and year, and validates every row while summing
' charges and credits. It then gets one folio for the whole entry, builds one book row per input
' row through insertaMovimiento, numbers them and saves them in a single Update. The methods share
' instance fields: msjErr collects row messages, nRenglon numbers the rows, the process period can
' be moved forward, and the dataset and policy configuration are set by earlier steps for later
' ones. Other members map ERP account codes to internal ones, reset or compute folio series, write
' blank Excel layouts and describe the import book's template.
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.PROCNASA

Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace BusinessLayer

''' <summary>
''' Instance fields keep their values between calls, so a second ContabilizaPoliza on the same
''' object starts from the process period and policy configuration the first call left, unless the
''' project variables or the capture lookup replace them.
''' </summary>
Public Class CLS_ImportaPolizaBAL


    ''' <summary>
    ''' GetBookStructure uses this name for the book's name, description and header table.
    ''' </summary>
    Public Const BookName As String = "eImportaPoliza"
    Private Const TemplateVersion As String = "4.0.0.0"

    ''' <summary>
    ''' Holds the messages from the latest ContabilizaPoliza, one per failing check and usually
    ''' ending in a line break; callers read it when that method returns -1.
    ''' </summary>
    Public msjErr As String = ""
    ''' <summary>
    ''' One-based number of the row being validated in the first pass of ContabilizaPoliza. It gives
    ''' the "R#n" prefix in messages from validaCuentas, validaDeptos and validaMesAnioProceso.
    ''' </summary>
    Private nRenglon As Integer = 0
    ''' <summary>
    ''' Given to the policy and matricula business objects in obtenSiguienteFolioPoliza and
    ''' ReiniciaFolioPoliza; obtenDescripcionCuenta reads the global system connection string
    ''' directly instead.
    ''' </summary>
    Public Property ConnectionString As String
        Set(ByVal Value As String)
            m_ConnectionString = Value
        End Set
        Get
            Return m_ConnectionString
        End Get
    End Property
    Private m_ConnectionString As String

#Region "---- Variables "
    ''' <summary>
    ''' Built fresh on each ContabilizaPoliza run and filled by insertaMovimiento, so
    ''' insertaMovimiento only works after ContabilizaPoliza has created it.
    ''' </summary>
    Private ePoliza_Dataset As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
    ''' <summary>
    ''' Start as the month and year when the object is built. cargaVariableGlobales may replace
    ''' them, and ContabilizaPoliza moves them forward when the entry is dated later;
    ''' insertaMovimiento writes them into every saved row.
    ''' </summary>
    Private MesProceso As Integer = Now.Month
    Private AnioProceso As Integer = Now.Year

    'Variables de proyecto
    Public ProgramName As String = "Polizas"
    ''' <summary>
    ''' Together with the variable names "MesProceso" and "AnioProceso", these two values are the
    ''' keys cargaVariableGlobales uses to read the process period.
    ''' </summary>
    Public SectionName As String = "Polizas"

    'Enlace a Captura Contable Polizas
    Private PolicyConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo

    'Configuracion Global - Para obtener Llave de proyecto en guardata
    Private GeneralConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo

    ''' <summary>
    ''' Base folder for the Excel layouts. When it is empty, Path.Combine returns just "CXCtmp", a
    ''' folder relative to the current directory.
    ''' </summary>
    Public ApplicationPath As String = ""
#End Region

#Region "--- Procedimiento constructor"
    ''' <summary>
    ''' Takes the connection string from the global configuration only when that configuration
    ''' exists and has a non-empty system connection string; otherwise ConnectionString stays
    ''' Nothing until a caller sets it.
    ''' </summary>
    Public Sub New()
        If Not [GLOBAL].CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString.ToString
        End If
    End Sub

#End Region

#Region "--- Funciones "
    ''' <summary>
    ''' Reads the process month and year from project variables and loads the general configuration
    ''' that insertaMovimiento uses for the Guardata lookup. ContabilizaPoliza calls it before the
    ''' row checks, because validaMesAnioProceso compares each row with these values.
    ''' </summary>
    Private Sub cargaVariableGlobales()
        Try
            Dim oVarBAL As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
            Dim ProjectVariableInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo

            ProjectVariableInfo = oVarBAL.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            ' When a variable is missing, the field keeps its current value: the construction date
            ' on a new object, or whatever an earlier run left.
            If Not ProjectVariableInfo Is Nothing Then MesProceso = ProjectVariableInfo.NumeroValue

            ProjectVariableInfo = oVarBAL.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            If Not ProjectVariableInfo Is Nothing Then AnioProceso = ProjectVariableInfo.NumeroValue

            Dim ConfigGralBAL As CLS_ConfigGralBAL = New CLS_ConfigGralBAL
            GeneralConfigInfo = ConfigGralBAL.GetEntityObject
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Both overloads only pass their arguments to the data layer and return its table unchanged.
    ''' </summary>
    Public Function GetRowsPolicyImport(ByVal bookNameImportacion As String) As DataTable
        Return CLS_ImportaPolizaDAL.GetRowsPolicyImport(bookNameImportacion)
    End Function
    Public Function GetRowsPolicyImport(ByVal bookNameImportacion As String, ByVal fechaImportacion As Date) As DataTable
        Return CLS_ImportaPolizaDAL.GetRowsPolicyImport(bookNameImportacion, fechaImportacion)
    End Function
    ''' <summary>
    ''' Returns the new folio on success, 0 when no movement was built, and -1 when a check failed,
    ''' with the reasons in msjErr. A missing staging book or capture configuration is thrown as an
    ''' exception instead. Nothing is saved unless every row passes both passes, because Update is
    ''' the last step.
    ''' </summary>
    Public Function ContabilizaPoliza(ByVal ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo, ByVal dtPolizaImportar As DataTable) As Integer
        Dim NextPolizaFolio As Integer
        Dim cargoTotal As Double = 0
        Dim creditoTotal As Double = 0
        Dim fechaPoliza As Date

        ' Cleared on every run so messages from an earlier call don't leak into this one.
        msjErr = ""
        Try

            'Validar que el Book del Proceso ya se haya dado de alta
            msjErr &= validaExisteBookPaso(ConfigImportaPolizaInfo.BookTemporal)

            ' These two checks throw instead of returning -1, so the caller gets the message
            ' through the exception, although msjErr also keeps it.
            If msjErr <> "" Then Throw New Exception(msjErr)

            'Validar Captura de Polizas Existe
            msjErr &= validaExisteCapturaPoliza(ConfigImportaPolizaInfo.IdCapturaPoliza)

            ' Besides checking, validaExisteCapturaPoliza stores PolicyConfigInfo, which supplies
            ' the book id for the dataset below and the Id written into each movement; it has to
            ' run before both.
            If msjErr <> "" Then Throw New Exception(msjErr)

            cargaVariableGlobales()

            'Primera Validacion de Datos 
            nRenglon = 0
            ' The first pass changes the input rows in place (department padding, default date)
            ' before validating them. All messages are collected, so one run reports every bad row
            ' instead of stopping at the first.
            For Each rowPoliza As DataRow In dtPolizaImportar.Rows
                nRenglon = nRenglon + 1

                ' A blank department is reported here and validaDeptos reports it again for the
                ' same row; processing of the row still goes on.
                If String.IsNullOrEmpty(rowPoliza.Item("Depto").ToString) Then
                    msjErr &= "Es necesario agregar el Departamento en la cuenta: " & rowPoliza.Item("Cuenta").ToString & vbCrLf
                End If

                ' Asegura el formato departamento  de la poliza 
                Dim CveDepto As String = rowPoliza.Item("Depto").ToString.Trim
                ' Pads a one-character department to two digits so it matches the catalog keys and
                ' the "50" rule in insertaMovimiento. For example "5" becomes "05", "12" is kept,
                ' and blank stays blank.
                If Len(CveDepto) = 1 Then
                    rowPoliza.Item("Depto") = "0" & CveDepto
                Else
                    rowPoliza.Item("Depto") = CveDepto
                End If

                ' A null date becomes the current date and time; the row is changed before the
                ' period check reads it.
                If IsDBNull(rowPoliza.Item("Fecha")) Then rowPoliza.Item("Fecha") = Now

                'Valida la fecha contra el mes y el anio proceso 
                msjErr &= validaMesAnioProceso(rowPoliza)

                'Validacion para ganar tiempo 
                msjErr &= validaCuentas(rowPoliza)
                msjErr &= validaDeptos(rowPoliza)

                ' Blank amounts count as zero; any other text is converted to Double by implicit
                ' conversion, and a value that can't be converted throws.
                cargoTotal += IIf(rowPoliza.Item("Cargos").ToString.Trim = "", 0, rowPoliza.Item("Cargos").ToString.Trim)
                creditoTotal += IIf(rowPoliza.Item("Creditos").ToString.Trim = "", 0, rowPoliza.Item("Creditos").ToString.Trim)

                ' After the loop this holds the date of the last row only. Both the period
                ' adjustment and the folio's year and month come from it.
                fechaPoliza = rowPoliza.Item("Fecha")
            Next

            ' Totals are compared after rounding to two decimals, so 100.004 against 100.001 is
            ' balanced (both 100.00), while 100.00 against 99.99 is not.
            If Math.Round(cargoTotal, 2) <> Math.Round(creditoTotal, 2) Then msjErr &= "Póliza está descuadrada, Cargos = " & cargoTotal.ToString.Trim & " y Créditos = " & creditoTotal.ToString.Trim

            ' Returns before the dataset is created or a folio is reserved, so a failed validation
            ' touches nothing in the book.
            If msjErr <> "" Then Return -1

            'Valida si fecha de poliza es posterior al AnioMesProceso, ajusta anioMesProceso
            Dim FechaProceso As Date = New Date(AnioProceso, MesProceso, 1)
            ' A date after the first day of the process month moves the period to that date's
            ' month. For example, with the period set to 3/2024 and an entry dated 2024-05-10, the
            ' period becomes 5/2024. A date later in the same month sets the same values again.
            If fechaPoliza > FechaProceso Then
                MesProceso = DateAndTime.Month(fechaPoliza)
                AnioProceso = DateAndTime.Year(fechaPoliza)
            End If

            'creacion de DataSet y estructura de tabla
            ePoliza_Dataset = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset(PolicyConfigInfo.BookId, "1 > 2")

            'Obtener Folio de Poliza
            NextPolizaFolio = obtenSiguienteFolioPoliza(Year(fechaPoliza), Month(fechaPoliza), ConfigImportaPolizaInfo.IdCapturaPoliza)
            ' A folio of 0 means none could be obtained, for example when no capture id could be
            ' resolved. The run stops before any row is built.
            If NextPolizaFolio = 0 Then
                msjErr &= "No se pudo obtener siguiente Folio de Póliza a utilizar"
                Return -1
            End If

            ' The dataset was opened with the filter "1 > 2", which no row satisfies, so it has
            ' the book's columns and no rows. The second pass adds one movement per input row that
            ' passes insertaMovimiento's checks; failing rows add only a message.
            For Each rowPoliza As DataRow In dtPolizaImportar.Rows
                msjErr &= insertaMovimiento(rowPoliza, ConfigImportaPolizaInfo, NextPolizaFolio)
            Next

            ' One failed movement aborts the whole entry. The rows already added remain only in
            ' the in-memory dataset and are never saved.
            If msjErr <> "" Then Return -1

            ' Only reached when the input had no rows: 0 tells the caller there was nothing to
            ' post.
            If ePoliza_Dataset.HeaderTable.Rows.Count = 0 Then Return 0

            'Asignacion de numero de movimiento por Poliza 
            Dim nMovto As Integer = 1
            ' Movements are numbered 1, 2, 3… in the order they were added, which follows the
            ' order of the input rows.
            For Each rowPolizaCapturada As DataRow In ePoliza_Dataset.HeaderTable.Rows
                rowPolizaCapturada.Item("NumMovimiento") = nMovto
                nMovto = nMovto + 1
            Next

            'Insertar datos de poliza en tabla
            ePoliza_Dataset.Update()

            ' Every movement of this entry carries this same folio.
            Return NextPolizaFolio
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Replaces each row's Cuenta with the internal account code when the equivalence table maps
    ''' it, and changes the rows in place. Rows with no match keep their code. ContabilizaPoliza
    ''' validates the mapped codes only if this runs first.
    ''' </summary>
    Public Sub SetCuentaEquivalenciaToPoliza(ByVal DtPolizaImportar As DataTable)
        Try
            If DtPolizaImportar IsNot Nothing Then
                Dim tCuentaEquivalencia As DataTable = CLS_ImportaPolizaDAL.GetCuentaEquivalenciaTable()

                If tCuentaEquivalencia IsNot Nothing AndAlso tCuentaEquivalencia.Rows.Count > 0 Then
                    Dim strCuentaESI As String
                    Dim strCuentaCurrent As String
                    Dim rowsFindCuenta() As DataRow

                    For Each row As DataRow In DtPolizaImportar.Rows
                        strCuentaCurrent = row.Item("Cuenta").ToString
                        ' Single quotes are doubled for the filter expression. A Cuenta of
                        ' "401-01" gives the filter "NUM_DOC>0 and EquivalenciaERP='401-01'".
                        rowsFindCuenta = tCuentaEquivalencia.Select(String.Format("NUM_DOC>0 and EquivalenciaERP='{0}'", strCuentaCurrent.Replace("'", "''")))
                        If rowsFindCuenta IsNot Nothing AndAlso rowsFindCuenta.Length > 0 Then
                            ' When several equivalences match, the first one the Select returns
                            ' wins.
                            strCuentaESI = rowsFindCuenta(0).Item("CveCtaContable").ToString
                            row.Item("Cuenta") = strCuentaESI
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty string when the named book exists and a message when it doesn't;
    ''' ContabilizaPoliza treats any non-empty result as fatal.
    ''' </summary>
    Private Function validaExisteBookPaso(ByVal BookTemporalName As String) As String
        Try
            Dim oBook As New CLS_Book
            Dim bookPasoInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo = oBook.GetBook(BookTemporalName)

            If bookPasoInfo Is Nothing Then
                Return "No existe book configurado a importar. Book: " & BookTemporalName
            Else : Return ""
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Has a side effect: the looked-up configuration replaces the PolicyConfigInfo field even when
    ''' it is Nothing. ContabilizaPoliza and insertaMovimiento then read it.
    ''' </summary>
    Private Function validaExisteCapturaPoliza(ByVal IdCapturaPoliza As Integer) As String
        Dim Resultado As String
        Try
            Dim oPolicyBAL As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_PolicyBAL = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_PolicyBAL
            PolicyConfigInfo = oPolicyBAL.GetPolicyInfo(IdCapturaPoliza)

            If PolicyConfigInfo Is Nothing Then
                Resultado = "No existe la configuración de Captura de Poliza Id #: " & IdCapturaPoliza
                Return Resultado
            Else : Return ""
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' An account passes only when it exists in the catalog and its first match has NivelSum equal
    ''' to 8; other levels and unknown codes each get a numbered message.
    ''' </summary>
    Private Function validaCuentas(ByVal rowPoliza As DataRow) As String
        Dim CveCtaContable As String = rowPoliza.Item("Cuenta").ToString.Trim
        Try
            Dim rowsDB() As DataRow = CLS_ContabilizaDalvatixDAL.obtenCuenta(CveCtaContable)
            If (Not rowsDB Is Nothing) AndAlso rowsDB.Length > 0 Then
                ' NivelSum is read as text and converted to Double, so "8" and "8.0" both pass the
                ' comparison.
                Dim nivelCuenta As Double = rowsDB(0).Item("NivelSum").ToString.Trim
                If nivelCuenta = 8 Then Return "" Else Return "R#" & nRenglon & ": CveCtaContable: " & CveCtaContable & ", no es de Nivel 8 en el Catálogo de Cuentas" & vbCrLf
            Else
                Return "R#" & nRenglon & ": CveCtaContable: " & CveCtaContable & ", no existe en el Catálogo de Cuentas." & vbCrLf
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Same check as validaCuentas, applied to the department code after padding, so "5" is looked
    ''' up as "05".
    ''' </summary>
    Private Function validaDeptos(ByVal rowPoliza As DataRow) As String
        Dim CveDeptoContable As String = rowPoliza.Item("Depto").ToString.Trim
        Try
            Dim rowsDB() As DataRow = CLS_ContabilizaDalvatixDAL.obtenDepto(CveDeptoContable)

            If (Not rowsDB Is Nothing) AndAlso rowsDB.Length > 0 Then
                Dim nivelDepto As Double = rowsDB(0).Item("NivelSum").ToString.Trim
                If nivelDepto = 8 Then Return "" Else Return "R#" & nRenglon & ": CveDeptoContable: " & CveDeptoContable & ", no es de Nivel 8 en el Catálogo de Cuentas" & vbCrLf
            Else
                Return "R#" & nRenglon & ": CveDeptoContable: " & CveDeptoContable & ", no existe en el Catálogo de Departamentos." & vbCrLf
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns the trimmed description of the first catalog row for the code with num_doc above
    ''' zero, or an empty string when none matches. A Nothing code is treated as empty and quotes
    ''' are doubled before the code goes into the SQL text.
    ''' </summary>
    Public Shared Function obtenDescripcionCuenta(ByVal CveCtaContable As String) As String
        Dim descripcion As String = ""
        Try
            Dim rowsDB As DataTable = Nothing
            rowsDB = SqlHelper.ExecuteDatatable("SELECT * FROM eCuentaContable" & _
                                                " WHERE CveCtaContable = '" & If(CveCtaContable, "").Replace("'", "''") & "'" & _
                                                " AND num_doc>0", [GLOBAL].CONFIG.SystemConnectionString)

            If (Not rowsDB Is Nothing) AndAlso rowsDB.Rows.Count > 0 Then
                descripcion = rowsDB.Rows(0).Item("Descripcion").ToString.Trim
            End If
            Return descripcion
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' A row fails only when its month or year differs from the process period and its date is on
    ''' or before the first day of that period. With a period of 3/2024, 2024-02-20 fails, while
    ''' 2024-04-05 and 2024-03-31 pass.
    ''' </summary>
    Private Function validaMesAnioProceso(ByVal rowPoliza As DataRow) As String
        Try
            Dim fechaPoliza As Date = rowPoliza.Item("Fecha")
            Dim mesCaptura As Integer = Month(fechaPoliza)
            Dim anioCaptura As Integer = Year(fechaPoliza)

            If mesCaptura <> MesProceso Or anioCaptura <> AnioProceso Then
                Dim fechaProceso As Date = New Date(AnioProceso, MesProceso, 1)
                If fechaPoliza <= fechaProceso Then
                    Return "R#" & nRenglon & ": Fecha de Póliza es de otro Periodo a Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )" & vbCrLf
                End If
            End If

            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Gets the next folio for the given year and month from the policy business object. With no
    ''' capture id it falls back to the first row of the policy help table; if that table is empty,
    ''' 0 is passed on.
    ''' </summary>
    Public Function obtenSiguienteFolioPoliza(ByVal AnioAntepone As Integer, ByVal MesAntepone As Integer, Optional ByVal IdCapturaContable As Integer = 0) As Integer
        Dim oPolicyBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_PolicyBAL With {.ConnectionString = ConnectionString}

        'Buscar primer IdCaptureImportacion a usar en la Importacion de Polizas
        If IdCapturaContable = 0 Then
            Dim polizaDT As DataTable = oPolicyBAL.GetSimpleHelpTable()
            If Not polizaDT Is Nothing AndAlso polizaDT.Rows.Count > 0 Then
                ' The num_doc value goes through ToString and is converted implicitly back to
                ' Integer.
                IdCapturaContable = polizaDT.Rows(0).Item("num_doc").ToString
            End If
        End If

        Try
            Return oPolicyBAL.GetNextFolio_Serie_AnioMesProceso(AnioAntepone, MesAntepone, IdCapturaContable)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds a four-character series from the last two digits of the year and a two-digit month:
    ''' "2024" and "3" give "24" &amp; "03" = "2403". A year shorter than three characters gives an
    ''' empty year part.
    ''' </summary>
    Public Function ObtenSerieMatricula(ByVal Anio As String, ByVal Mes As String)
        Try
            Anio = Mid(Anio, 3, 2)
            Mes = Mid(Mes, 1, 2)
            If Len(Mes) = 1 Then Mes = "0" & Mes.ToString.Trim
            Return Anio.ToString.Trim & Mes.ToString.Trim
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Resets the folio counter of a year-month series to 1, and creates the series when it doesn't
    ''' exist yet. The series is built the same way as in ObtenSerieMatricula.
    ''' </summary>
    Public Sub ReiniciaFolioPoliza(ByVal AnioAntepone As Integer, ByVal MesAntepone As Integer)
        Try
            'obtener Serie de Matricula Folios
            Dim AnioFolio As String = Mid(AnioAntepone, 3, 2)
            Dim MesFolio As String = Mid(MesAntepone, 1, 2)
            If Len(MesFolio) = 1 Then MesFolio = "0" & MesAntepone.ToString.Trim
            Dim SerieMatricula As String = AnioFolio.ToString.Trim & MesFolio.ToString.Trim

            Dim oMatriculaBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MatriculaBAL With {.ConnectionString = ConnectionString}
            Dim oMatriculaInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_MatriculaInfo = oMatriculaBAL.GetMatriculas(SerieMatricula)

            ' A missing series is inserted with a description built from its code, and an existing
            ' one is updated; either way the next folio handed out is 1.
            If oMatriculaInfo Is Nothing Then
                oMatriculaInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_MatriculaInfo
                oMatriculaInfo.Serie = SerieMatricula
                oMatriculaInfo.Descripcion = "Polizas: " & SerieMatricula
                oMatriculaInfo.NextFol = 1
                oMatriculaBAL.Insert(oMatriculaInfo)
            Else
                oMatriculaInfo.NextFol = 1
                oMatriculaBAL.Update(oMatriculaInfo)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Builds one book movement from an input row. It returns an empty string once the movement is
    ''' added, or a message, in which case nothing is added. It relies on ContabilizaPoliza having
    ''' created ePoliza_Dataset, set PolicyConfigInfo, and already checked the account in the first
    ''' pass.
    ''' </summary>
    Private Function insertaMovimiento(ByVal rowPoliza As DataRow, ByVal ConfigImportaPolizaInfo As CLS_ConfigImportaPolizaInfo, ByVal nextPolizaFolio As Integer) As String
        Try
            Dim CveCuenta As String = rowPoliza.Item("Cuenta").ToString.Trim

            Dim dtRowCuenta() As DataRow = CLS_ContabilizaDalvatixDAL.obtenCuenta(CveCuenta)
            ' Indexes the first match without checking. This is safe only because
            ' ContabilizaPoliza returns before this pass whenever validaCuentas reported an
            ' unknown account.
            Dim CategoriaCuenta As String = UCase(dtRowCuenta(0).Item("CategoriaCuenta").ToString.Trim)
            Dim TipoCuenta As String = dtRowCuenta(0).Item("TipoCuenta").ToString.Trim

            ' The new row isn't attached to the table until the Rows.Add at the end, so every
            ' early return discards it along with the values already set.
            Dim polizaRowNew As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            polizaRowNew.Item("CveBusqueda1") = ConfigImportaPolizaInfo.CveBusqueda1
            polizaRowNew.Item("CveBusqueda2") = ConfigImportaPolizaInfo.CveBusqueda2
            polizaRowNew.Item("Estatus") = "P"

            polizaRowNew.Item("CveCtaContable") = rowPoliza.Item("Cuenta").ToString.Trim
            polizaRowNew.Item("DescripCuenta") = obtenDescripcionCuenta(rowPoliza.Item("Cuenta").ToString.Trim)

            'Validacion del Depto 
            If TipoCuenta = "1" Or TipoCuenta = "2" Or TipoCuenta = "3" Then
                ' Account types 1, 2 and 3 must use department "50", and all other types must not.
                ' The check compares the padded two-digit code, so "50" is the only accepted form.
                If rowPoliza.Item("Depto").ToString.Trim <> "50" Then
                    Return "La cuenta " & rowPoliza.Item("Cuenta").ToString.Trim & " tiene un departamento incorrecto, las cuentas de Activo, Pasivo y Capital(1,2,3) Deben tener un departamento igual a 50" & vbCrLf
                End If
            Else
                If rowPoliza.Item("Depto").ToString.Trim = "50" Then
                    Return "La cuenta " & rowPoliza.Item("Cuenta").ToString.Trim & " Tiene un departamento incorrecto, solo las cuentas de Activo, Pasivo y Capital(1,2,3) pueden tener un departamento 50. favor de seleccionar uno diferente a 50" & vbCrLf
                End If
            End If

            'Validar Cuenta - Departamento
            Dim tblCuentaDepto As DataTable = CLS_ImportaPolizaDAL.ObtenerRelCuentaDeptoPoliza(CveCuenta)
            ' The account-department relation only restricts an account that has rows in it. An
            ' account with no relation rows accepts any department that passed validaDeptos.
            If Not tblCuentaDepto Is Nothing AndAlso tblCuentaDepto.Rows.Count > 0 Then
                ' The department goes into the filter without quotes, so "05" gives
                ' "CveDepartamento=05".
                Dim tblRows() As DataRow = tblCuentaDepto.Select("CveDepartamento=" & rowPoliza("Depto").ToString.Trim)
                If Not tblRows Is Nothing AndAlso tblRows.Length = 0 Then Return "La cuenta " & rowPoliza.Item("Cuenta").ToString.Trim & " no puede cargar con el Departamento: " & rowPoliza.Item("Depto").ToString.Trim & ", favor de verificar la relacion de Cuentas-Departamento." & vbCrLf
            End If

            polizaRowNew.Item("CveDepartamento") = rowPoliza.Item("Depto").ToString.Trim
            polizaRowNew.Item("EstatusDet") = 0

            polizaRowNew.Item("ReferenciaMovto") = rowPoliza.Item("ReferC").ToString.Trim
            ' Both date columns get the date's text form, not the Date value; the conversion back
            ' depends on the target column type.
            polizaRowNew.Item("FechaPoliza") = rowPoliza.Item("Fecha").ToString.Trim
            polizaRowNew.Item("FechaMovto") = rowPoliza.Item("Fecha").ToString.Trim

            polizaRowNew.Item("FolioPoliza") = nextPolizaFolio
            ' Every movement shares the folio passed in; NumPoliza starts at 0 and NumMovimiento
            ' is set later by ContabilizaPoliza.
            polizaRowNew.Item("NumPoliza") = 0

            ' Id comes from the configuration loaded by validaExisteCapturaPoliza, so this line
            ' relies on that check having run in the same call.
            polizaRowNew.Item("IdCapturaContable") = PolicyConfigInfo.Id

            polizaRowNew.Item("Cargo") = IIf(rowPoliza.Item("Cargos").ToString.Trim = "", 0, rowPoliza.Item("Cargos").ToString.Trim)
            polizaRowNew.Item("Credito") = IIf(rowPoliza.Item("Creditos").ToString.Trim = "", 0, rowPoliza.Item("Creditos").ToString.Trim)

            'Si es por fecha
            If String.Compare(CategoriaCuenta, "C") = 0 Then
                ' Category "C" accounts also store a document date and a numeric reference, with a
                ' blank ReferN stored as 0.
                polizaRowNew.Item("FechaDocumento") = rowPoliza.Item("Fecha").ToString.Trim
                polizaRowNew.Item("NumReferencia") = IIf(rowPoliza.Item("ReferN").ToString.Trim = "", 0, rowPoliza.Item("ReferN").ToString.Trim)
            End If
            'Si es por flujo
            If String.Compare(CategoriaCuenta, "B") = 0 Then

                ' For process numbers 1 and 2 the flow key is the import configuration's default;
                ' for any other process it comes from the row's CveFlujo column. Category "B"
                ' accounts need it.
                Dim CveFlujo As String = If(ConfigImportaPolizaInfo.NumProceso = 1 Or ConfigImportaPolizaInfo.NumProceso = 2, ConfigImportaPolizaInfo.CveFlujo, rowPoliza("CveFlujo").ToString.Trim)

                ' The message depends on where the missing key should have come from: the
                ' configured default for processes 1 and 2, or the row otherwise.
                If String.IsNullOrEmpty(CveFlujo) Then
                    If ConfigImportaPolizaInfo.NumProceso = 1 Or ConfigImportaPolizaInfo.NumProceso = 2 Then
                        Return " Se requiere una Clave de flujo para la cuenta " & rowPoliza.Item("Cuenta").ToString.Trim & ", Puede configurar una por dafault, en la opción de: Configuración de Importación de Documentos" & vbCrLf
                    Else
                        Return "La cuenta " & rowPoliza.Item("Cuenta").ToString.Trim & " Es una cuenta de Banco y es necesario agregar una Clave de Flujo" & vbCrLf
                    End If
                End If

                'Valida Cuenta Flujo existe y es nivel 8
                Dim drCuentaFlujo() As DataRow = CLS_ContabilizaDalvatixDAL.obtenCuentaFlujo(CveFlujo)
                ' The flow key must exist among the flow accounts and its first match must be
                ' level 8, the same level rule used for accounts and departments.
                If drCuentaFlujo Is Nothing OrElse drCuentaFlujo.Length = 0 Then
                    Return "La CveFlujo: " & CveFlujo & ", que se agrego en la cuenta " & rowPoliza.Item("Cuenta").ToString.Trim & ", no existe en las Cuentas Flujo." & vbCrLf
                ElseIf drCuentaFlujo(0).Item("NivelSum").ToString.Trim <> 8 Then
                    Return "La CveFlujo: " & CveFlujo & ", que se agrego en la cuenta " & rowPoliza.Item("Cuenta").ToString.Trim & ", no es de nivel 8, seleccione una clave de flujo diferente." & vbCrLf
                End If

                polizaRowNew.Item("CveFlujo") = CveFlujo
            End If

            'Campos nuevos
            polizaRowNew.Item("SerieReferencia") = rowPoliza.Item("SerieReferencia").ToString.Trim
            polizaRowNew.Item("TipoMovimiento") = ""
            polizaRowNew.Item("ReferPoliza") = ""
            ' Uses the period as it stands after ContabilizaPoliza's adjustment, so every movement
            ' of one entry carries the same month and year.
            polizaRowNew.Item("MesProceso") = MesProceso
            polizaRowNew.Item("AnioProceso") = AnioProceso

            'Campos predeterminados para el Book de Polizas (Internos)
            Dim ColumnName As String = "CopaConceptoServ"
            ' Optional columns are copied only when both the book and the input table have them,
            ' so layouts without the column still import.
            If polizaRowNew.Table.Columns.Contains(ColumnName) AndAlso rowPoliza.Table.Columns.Contains(ColumnName) Then polizaRowNew.Item(ColumnName) = rowPoliza.Item(ColumnName)

            'Campos de Facturas por Pagar
            polizaRowNew.Item("INV_TipoDoc") = IIf(rowPoliza.Item("TipoDoc").ToString.Trim = "", 0, rowPoliza.Item("TipoDoc").ToString.Trim)
            ' Blank invoice fields become 0 instead of staying empty.
            polizaRowNew.Item("INV_NoDoc") = IIf(rowPoliza.Item("NoDoc").ToString.Trim = "", 0, rowPoliza.Item("NoDoc").ToString.Trim)
            polizaRowNew.Item("INV_IdSupplier") = IIf(rowPoliza.Item("IdSupplier").ToString.Trim = "", 0, rowPoliza.Item("IdSupplier").ToString.Trim)

            'Campos de Seguimiento
            polizaRowNew.Item("IdProcesoImportacion") = ConfigImportaPolizaInfo.Id

            ' Idgrupo is stored as the XML group, and also as UUIDxml when that column is still
            ' blank. A later Guardata match overwrites UUIDxml.
            polizaRowNew.Item("IdGrupoXMLs") = IIf(rowPoliza.Item("Idgrupo").ToString.Trim = "", 0, rowPoliza.Item("Idgrupo").ToString.Trim)
            If polizaRowNew.Item("UUIDxml").ToString.Trim = "" Then
                polizaRowNew.Item("UUIDxml") = IIf(rowPoliza.Item("Idgrupo").ToString.Trim = "", 0, rowPoliza.Item("Idgrupo").ToString.Trim)
            End If

            'Obtener datos de IdGuardata 
            If rowPoliza.Table.Columns.Contains("UUID") AndAlso Not String.IsNullOrEmpty(rowPoliza.Item("UUID").ToString.Trim) Then
                ' The Guardata lookup runs only when the row carries a UUID other than "0" and the
                ' general configuration has a project id that sorts above "0" as text.
                If Not rowPoliza.Item("UUID").ToString.Trim = "0" AndAlso Not GeneralConfigInfo Is Nothing AndAlso GeneralConfigInfo.idProyectoGuardata > "0" Then
                    'Obtiene Llave Guardata
                    Dim oLicProxy As New Chk_Net.BusinessLayer.CLS_LicenseServiceProxy
                    ' This runs once per qualifying row, so each one contacts the license service
                    ' and opens its own query.
                    oLicProxy.LicenseServiceActive()
                    Dim ProjectInfo As LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo = oLicProxy.GetProject(GeneralConfigInfo.idProyectoGuardata)
                    Dim oConfig99 As LORVAVEX.PROCNASA.BusinessLayer.CLS_Config99 = New LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer.CLS_Project().GetConnectionStringsObject(ProjectInfo)

                    Dim oBookTmp As New CLS_Book
                    ' Loads the "gMaestra" book rows with this UUID using the project's own
                    ' connection string, with quotes in the UUID doubled.
                    Dim poliza_Dataset_Tmp As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("gMaestra", String.Format("UUID = '{0}'", rowPoliza.Item("UUID").ToString.Replace("'", "''")), _
                                                                                     "", oConfig99.SystemConnectionString)

                    ' When no document matches, the Idgrupo-based UUIDxml stays and the other XML
                    ' columns are left unset.
                    If Not poliza_Dataset_Tmp.HeaderTable Is Nothing AndAlso poliza_Dataset_Tmp.HeaderTable.Rows.Count > 0 Then
                        polizaRowNew.Item("IdGuardata") = poliza_Dataset_Tmp.HeaderTable.Rows(0).Item("num_doc")
                        polizaRowNew.Item("UUIDxml") = poliza_Dataset_Tmp.HeaderTable.Rows(0).Item("UUID")
                        polizaRowNew.Item("MontoXML") = poliza_Dataset_Tmp.HeaderTable.Rows(0).Item("Total")
                        ' The RFC kept is the receiver's when Origen equals "Proveedores"
                        ' (ignoring case), and the issuer's otherwise.
                        polizaRowNew.Item("RFCxml") = IIf(String.Compare(poliza_Dataset_Tmp.HeaderTable.Rows(0).Item("Origen").ToString, "Proveedores", True) = 0, poliza_Dataset_Tmp.HeaderTable.Rows(0).Item("RFCReceptor"), poliza_Dataset_Tmp.HeaderTable.Rows(0).Item("RFCEmisor"))
                    End If
                End If
            End If

            'Campos del sistema contable externo
            polizaRowNew.Item("CveEmpresa") = ConfigImportaPolizaInfo.ClaveSistemaContable
            ' ERP reference columns are copied on the same both-sides rule as CopaConceptoServ.
            ColumnName = "CveCtaERP"
            If polizaRowNew.Table.Columns.Contains(ColumnName) AndAlso rowPoliza.Table.Columns.Contains(ColumnName) Then polizaRowNew.Item(ColumnName) = rowPoliza.Item(ColumnName)

            ColumnName = "NaturalezaERP"
            If polizaRowNew.Table.Columns.Contains(ColumnName) AndAlso rowPoliza.Table.Columns.Contains(ColumnName) Then polizaRowNew.Item(ColumnName) = rowPoliza.Item(ColumnName)

            ColumnName = "NombreERP"
            If polizaRowNew.Table.Columns.Contains(ColumnName) AndAlso rowPoliza.Table.Columns.Contains(ColumnName) Then polizaRowNew.Item(ColumnName) = rowPoliza.Item(ColumnName)

            ColumnName = "SaldoIniERP"
            If polizaRowNew.Table.Columns.Contains(ColumnName) AndAlso rowPoliza.Table.Columns.Contains(ColumnName) Then polizaRowNew.Item(ColumnName) = rowPoliza.Item(ColumnName)

            ColumnName = "SaldoFinERP"
            If polizaRowNew.Table.Columns.Contains(ColumnName) AndAlso rowPoliza.Table.Columns.Contains(ColumnName) Then polizaRowNew.Item(ColumnName) = rowPoliza.Item(ColumnName)

            ColumnName = "MovtosMesERP"
            If polizaRowNew.Table.Columns.Contains(ColumnName) AndAlso rowPoliza.Table.Columns.Contains(ColumnName) Then polizaRowNew.Item(ColumnName) = rowPoliza.Item(ColumnName)

            ColumnName = "TipoIncidencia"
            If polizaRowNew.Table.Columns.Contains(ColumnName) AndAlso rowPoliza.Table.Columns.Contains(ColumnName) Then polizaRowNew.Item(ColumnName) = rowPoliza.Item(ColumnName)

            ColumnName = "Division"
            If polizaRowNew.Table.Columns.Contains(ColumnName) AndAlso rowPoliza.Table.Columns.Contains(ColumnName) Then polizaRowNew.Item(ColumnName) = rowPoliza.Item(ColumnName)

            ' Adding the row is the last step, reached only after every check has passed.
            ePoliza_Dataset.HeaderTable.Rows.Add(polizaRowNew)

            Return ""
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Both methods pass their arguments straight to the data layer and return its result
    ''' unchanged.
    ''' </summary>
    Private Function Existe_DocumentoEnPolizas(ByVal TipoDoc As Integer, ByVal NoDoc As Integer, ByVal IdSupplier As Integer) As DataTable
        Return CLS_ImportaPolizaDAL.Existe_DocumentoEnPolizas(TipoDoc, NoDoc, IdSupplier)
    End Function
    Public Function Existe_PolizaImportada(ByVal IdProcesoImportacion As Integer, ByVal FechaPoliza As Date, ByVal PolizaTableName As String) As Integer
        Return CLS_ImportaPolizaDAL.Existe_PolizaImportada(IdProcesoImportacion, FechaPoliza, PolizaTableName)
    End Function

    ''' <summary>
    ''' Se genera el archivo de excel con el formato de importacion de polizas.
    ''' </summary>
    ''' <returns>String con la ruta de archivo</returns>
    Public Function FormatoExcelLayout() As String
        ' Writes the embedded layout to ApplicationPath\CXCtmp\PolizaXLS_yyyyMMddHHmmss.xls,
        ' creating the folder if needed, opens it in Excel and returns the path.
        Dim processName As String = "PolizaXLS"

        Try
            'Objetivo: Generar un archivo de Excel al vuelo para el Usuario poder capturar con este formato y poder subir la información mañana	
            Dim appPath As String = IO.Path.Combine(Me.ApplicationPath, "CXCtmp")
            ' The name has one-second resolution, so two calls within the same second produce the
            ' same path.
            Dim fileName As String = String.Format("{0}_{1}.xls", processName, Format(Now, "yyyyMMddHHmmss"))
            Dim fullPath As String = IO.Path.Combine(appPath, fileName)

            'Si el directorio temporal no existe, lo creamos
            If Not IO.Directory.Exists(appPath) Then IO.Directory.CreateDirectory(appPath)

            Dim FileData As Byte() = Nothing

            'Formato para pase de Polizas Contables a eBook
            FileData = My.Resources.Formato_ImportaPoliza

            ' The workbook is written before it is opened, so Excel always opens the freshly
            ' copied template.
            CLS_FileAccess.WriteFile(fullPath, FileData)
            CLS_Excel.OpenExcelFile(fullPath)

            Return fullPath
        Catch ex As Exception
            ' Errors come back as a new exception whose message has this prefix; the original
            ' exception isn't kept as its inner exception.
            Dim msgErr As String = String.Format("FormatoExcelLayout: {0}", ex.Message)

            Console.WriteLine(msgErr)

            Throw New Exception(msgErr)
        End Try
    End Function
    ''' <summary>
    ''' Works like FormatoExcelLayout but writes the alternate layout resource. It uses the same
    ''' file name pattern and the same error prefix, so the two can't be told apart by their
    ''' messages.
    ''' </summary>
    Public Function FormatoExcelLayout2() As String
        Dim processName As String = "PolizaXLS"

        Try
            'Objetivo: Generar un archivo de Excel al vuelo para el Usuario poder capturar con este formato y poder subir la información mañana	
            Dim appPath As String = IO.Path.Combine(Me.ApplicationPath, "CXCtmp")
            Dim fileName As String = String.Format("{0}_{1}.xls", processName, Format(Now, "yyyyMMddHHmmss"))
            Dim fullPath As String = IO.Path.Combine(appPath, fileName)

            'Si el directorio temporal no existe, lo creamos
            If Not IO.Directory.Exists(appPath) Then IO.Directory.CreateDirectory(appPath)

            Dim FileData As Byte() = Nothing

            'Formato alterno para pase de Polizas Contables a eBook
            FileData = My.Resources.Formato_ImportaPoliza2

            CLS_FileAccess.WriteFile(fullPath, FileData)
            CLS_Excel.OpenExcelFile(fullPath)

            Return fullPath
        Catch ex As Exception
            Dim msgErr As String = String.Format("FormatoExcelLayout: {0}", ex.Message)

            Console.WriteLine(msgErr)

            Throw New Exception(msgErr)
        End Try
    End Function

#End Region

#Region " Book Structure "

    ''' <summary>
    ''' Describes the import book: a header named eImportaPoliza, laid out with the fields from
    ''' GetTemplateFieldCollection and created under the given assembly name.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure

        Dim mBookStructure As CLS_BookStructure = Nothing

        Try
            'Header Structure
            Dim bookinfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookinfo.Description = BookName
            bookinfo.HeaderTableName = BookName
            bookinfo.Name = BookName

            'Template Layout
            Dim template As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template
            template.Description = BookName
            template.Fields = GetTemplateFieldCollection()

            ' An exception from building the structure is rethrown with this method's name
            ' prefixed and the original kept as inner exception.
            mBookStructure = New CLS_BookStructure(AssemblyName, bookinfo, "Book para la captura:  eImportaPolizas.", template)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try

        Return mBookStructure
    End Function

    ''' <summary>
    ''' Defines the header fields of the import book. Their FieldName values are the column names
    ''' ContabilizaPoliza and insertaMovimiento read from the input rows, so renaming one here
    ''' breaks the import.
    ''' </summary>
    Public Shared Function GetTemplateFieldCollection() As LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Dim templateFieldCollection As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection()
        Dim templateFields As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        'Template Header - (E) Encabezado:
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 5
        templateFields.Description = "Fecha"
        templateFields.FieldName = "Fecha"
        templateFields.FieldType = "FECHA"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        ' Every field is in section "E" and stacked at X=5, with Y rising 20 per field (21 after
        ' SerieReferencia).
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 5
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 25
        templateFields.Description = "Cuenta"
        templateFields.FieldName = "Cuenta"
        templateFields.FieldType = "CLAVE"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 10
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 45
        templateFields.Description = "Cargos"
        templateFields.FieldName = "Cargos"
        templateFields.FieldType = "NUMERO"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 15
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 65
        templateFields.Description = "Creditos"
        templateFields.FieldName = "Creditos"
        templateFields.FieldType = "NUMERO"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 20
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 85
        templateFields.Description = "Depto"
        templateFields.FieldName = "Depto"
        templateFields.FieldType = "CLAVE"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 25
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 105
        templateFields.Description = "Origen"
        templateFields.FieldName = "Origen"
        templateFields.FieldType = "CLAVE"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        ' Origen, ReferN, FhaPago and ReferC reuse TabIndex 25, the same as Depto.
        templateFields.TabIndex = 25
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 125
        templateFields.Description = "ReferN"
        templateFields.FieldName = "ReferN"
        templateFields.FieldType = "NUMERO"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 25
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 145
        templateFields.Description = "FhaPago"
        templateFields.FieldName = "FhaPago"
        templateFields.FieldType = "FECHA"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 25
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 165
        templateFields.Description = "ReferC"
        templateFields.FieldName = "ReferC"
        templateFields.FieldType = "TEXTO"
        templateFields.Hide = False
        templateFields.Length = 200
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 25
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 185
        templateFields.Description = "Moniva"
        templateFields.FieldName = "MonIVA"
        templateFields.FieldType = "NUMERO"
        templateFields.Hide = False
        ' MonIVA, TotFac, TipoDoc, NoDoc and IdSupplier are explicitly optional, carry letters D
        ' to H and set no Length.
        templateFields.isMandatory = False
        templateFields.Letter = "D"
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 50
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 205
        templateFields.Description = "TotFac"
        templateFields.FieldName = "TotFac"
        templateFields.FieldType = "NUMERO"
        templateFields.Hide = False
        templateFields.isMandatory = False
        templateFields.Letter = "E"
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 55
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 225
        templateFields.Description = "TipoDoc"
        templateFields.FieldName = "TipoDoc"
        templateFields.FieldType = "NUMERO"
        templateFields.Hide = False
        templateFields.isMandatory = False
        templateFields.Letter = "F"
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 60
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 245
        templateFields.Description = "NoDoc"
        templateFields.FieldName = "NoDoc"
        templateFields.FieldType = "NUMERO"
        templateFields.Hide = False
        templateFields.isMandatory = False
        templateFields.Letter = "G"
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 65
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 265
        templateFields.Description = "IdSupplier"
        templateFields.FieldName = "IdSupplier"
        templateFields.FieldType = "NUMERO"
        templateFields.Hide = False
        templateFields.isMandatory = False
        templateFields.Letter = "H"
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 70
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        'Campos Prorrateo
        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 285
        templateFields.Description = "SerieReferencia"
        templateFields.FieldName = "SerieReferencia"
        templateFields.FieldType = "CLAVE"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 10
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 306
        templateFields.Description = "IdGrupoXML"
        ' The description is IdGrupoXML, but the column is "Idgrupo", the name insertaMovimiento
        ' reads.
        templateFields.FieldName = "Idgrupo"
        templateFields.FieldType = "NUMERO"
        templateFields.Hide = False
        templateFields.Length = 50
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 75
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 326
        templateFields.Description = "UUID"
        templateFields.FieldName = "UUID"
        templateFields.FieldType = "TEXTO"
        templateFields.Hide = False
        templateFields.Length = 255
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 80
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)

        templateFields = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields()
        templateFields.Coord_X = 5
        templateFields.Coord_Y = 346
        templateFields.Description = "CveFlujo"
        templateFields.FieldName = "CveFlujo"
        templateFields.FieldType = "TEXTO"
        templateFields.Hide = False
        templateFields.Length = 100
        templateFields.Letter = ""
        templateFields.Read_Only = False
        templateFields.SectionType = "E"c
        templateFields.TabIndex = 85
        templateFields.Width = 112
        templateFieldCollection.Add(templateFields)


        ' The fields come back in the order they were added.
        Return templateFieldCollection
    End Function

#End Region

End Class
End Namespace
