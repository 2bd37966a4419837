' Posts customer and supplier advance payments to the accounting entries table ePoliza, and also
' opens a few dialogs and loads the SINF parameter list. Each posting routine loads one advance
' document by number from its book, checks the document date against the period already stored on
' the document (MesPoliza/AnioPoliza) and against the system process period (project variables
' MesProceso/AnioProceso), then writes entries and stamps FolioPoliza, MesPoliza and AnioPoliza
' back on the document. MesProceso and AnioProceso are class fields shared with the row-building
' helpers, so they must be set before those helpers run. GetParametrosSinf rebuilds
' ParametrosSinf.xml from an embedded resource and feeds PerformParamSinf's dialog.
Imports System.IO
Imports LORVAVEX.MINETRA.Sinf.Forms
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.PROCNASA.Classes
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace Classes
Partial Public Class CLS_MenuOption
    Inherits LORVAVEX.MINETRA.WinForms.Common.BaseMenuOptions

#Region "Asiento Contable"

    ''' <summary>
    ''' Obtiene la cuenta de Retención contra CXC, segun el tipo de retención que se esta capturando en el registro de Anticipos CxC.
    ''' </summary>
    ''' <param name="CodigoRetencion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function obtenerCuentaRetencionCXC(CodigoRetencion As String) As String
        Dim result As String = ""
        Try

            ' The table name comes from the TablaRetencion book definition. If GetBook returns
            ' Nothing, reading HeaderTableName throws into the Catch. A Nothing code is queried as
            ' an empty code, and single quotes in the code are doubled inside the SQL literal.
            Dim nBook As CLS_BookInfo = (New CLS_Book).GetBook("TablaRetencion") ' Coombo atravez de import de XML
            Dim resDT As DataTable = Nothing
            'Consulta SQl
            resDT = SqlHelper.ExecuteDatatable("SELECT " & "CveCtaRetencCXC" & " FROM " & nBook.HeaderTableName & " WHERE Codigo = '" & If(CodigoRetencion, "").Replace("'", "''") & "'" & " AND num_doc>0", CONFIG.SystemConnectionString)
            ' When no row has this code with num_doc above zero, the result is an empty string.
            ' An exception is shown and passed on to the caller.
            If (Not (resDT Is Nothing)) AndAlso (resDT.Rows.Count > 0) Then
                ' Only the first matching row is used, so duplicate codes resolve to whichever row
                ' the query returns first.
                result = resDT.Rows(0)("CveCtaRetencCXC").ToString.Trim
            End If

            Return result


        Catch ex As Exception
            ' The error is shown here and then rethrown, so the caller's own handler runs as well.
            MessageBox.Show("obtenerCuentaRetencionCXC: " & ex.Message)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Contabilización Anticipos Clientes Asiento Contable
    ''' </summary>
    ''' <param name="IdNumDoc">Identificador del Book</param>
    ''' <remarks></remarks>
    Private Sub Execute_CxcAnticiposClientesAsientoContable(IdNumDoc As Integer)
        Dim numFolio As Integer = 0
        Dim eBook_DataSet As CLS_BookDataset = Nothing

        Try

            ' This notice appears before any validation, so the user sees it even when a later
            ' check stops the posting.
            MessageBox.Show("Se registrará el Asiento Contable.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' Leer book de Cxc Cliente_Obtencion de Datos
            Dim eBook_DB As New CLS_Book
            Dim eBook_Info_CxcClientes As New CLS_BookInfo
            ' The book definition must load before a document can be bound to it; without it
            ' nothing else can be read.
            eBook_Info_CxcClientes = eBook_DB.GetBook("cxcAnticipos") ' Coombo atravez de import de XML
            If eBook_Info_CxcClientes Is Nothing Then
                MessageBox.Show("No se pudo cargar el book [cxcAnticipos]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Return
            End If

            Dim ebook_doc_Cxc As New CLS_Book_Document(eBook_Info_CxcClientes) ' Obtencion de Datos
            ' The document is loaded by number into dtEnc, the header table; all later reads use
            ' its first row.
            ebook_doc_Cxc.SetNumDocto(IdNumDoc) ' Asignacion del identificador a book cargado

            If ebook_doc_Cxc Is Nothing Then
                MessageBox.Show("No se pudo cargar el registro (#" & IdNumDoc & ") del book [cxcAnticipos]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Return
            End If
            ' An unknown document number leaves dtEnc empty, and posting stops before anything is
            ' written.
            If ebook_doc_Cxc.dtEnc.Rows.Count = 0 Then
                MessageBox.Show("No se existe el registro (#" & IdNumDoc & ") del book [cxcAnticipos]. No se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The entry date drives both period checks below and is copied into each generated
            ' ePoliza row.
            Dim FechaPoliza As DateTime = ebook_doc_Cxc.dtEnc.Rows(0)("FechaPoliza")
            Dim MesPoliza As Integer = 0
            Dim AnioPoliza As Integer = 0

            ' DBNull in MesPoliza or AnioPoliza becomes 0, which means the document has never been
            ' posted.
            If IsDBNull(ebook_doc_Cxc.dtEnc.Rows(0)("MesPoliza")) Then
                MesPoliza = 0
            Else
                MesPoliza = ebook_doc_Cxc.dtEnc.Rows(0)("MesPoliza")
            End If

            If IsDBNull(ebook_doc_Cxc.dtEnc.Rows(0)("AnioPoliza")) Then
                AnioPoliza = 0
            Else
                AnioPoliza = ebook_doc_Cxc.dtEnc.Rows(0)("AnioPoliza")
            End If

            ' Once a period is stored, the date may not leave it. For example, with MesPoliza 5
            ' and a FechaPoliza in month 6 of the same year, posting is refused. Reposting within
            ' month 5 is allowed.
            If (MesPoliza > 0) And (AnioPoliza > 0) Then
                If (MesPoliza <> FechaPoliza.Month) Or (AnioPoliza <> FechaPoliza.Year) Then
                    MessageBox.Show("Fecha de Póliza no puede ya moverse de Periodo contable ya grabado ( Mes: " & MesPoliza & " y Anio: " & AnioPoliza & " ).No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            End If

            ' Obteniendo Mes Proceso 
            Dim eProjectVaribleDB As New CLS_ProjectVariableBAL
            ' MesProceso and AnioProceso are class fields. insertaCargo_BancoCXC and
            ' insertaCredito_ClienteCXC read them, so they must be loaded here before those calls.
            Dim eProjectVariable As CLS_ProjectVariableInfo = eProjectVaribleDB.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = eProjectVariable.NumeroValue

            ' Obteniendo Anio Proceso 
            eProjectVariable = eProjectVaribleDB.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = eProjectVariable.NumeroValue

            ' Obteniendo Mes de fecha de poliza
            Dim MesFecha As Integer = FechaPoliza.Month
            Dim AnioPer As Integer = FechaPoliza.Year
            ' Comparar Mes Proceso contra Mes Fecha
            If (Not (MesFecha = MesProceso)) Or (AnioPer <> AnioProceso) Then

                ' A later date moves the in-memory process period forward; the project variables
                ' are not written back here. Example: with process period 11 of year N and a date
                ' in month 2 of year N+1, the year is greater, so the period becomes 2/N+1. A date
                ' in month 3 when the process period is 5 of the same year is refused. After this
                ' block, MesProceso and AnioProceso always equal FechaPoliza's month and year.
                If (MesFecha > MesProceso And AnioPer >= AnioProceso) Or (AnioPer > AnioProceso) Then

                    AnioProceso = AnioPer
                    MesProceso = MesFecha

                Else
                    MessageBox.Show("Fecha de Póliza no debe ser Anterior al Periodo Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )." & ControlChars.CrLf & "No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            End If

            ' Obteniendo Siguiente Folio Poliza
            Dim FolioPoliza As Integer
            ' A stored folio is reused so that reposting replaces the same entry. Only a missing
            ' or zero folio asks CLS_ImportaPolizaBAL for the next folio in the process period,
            ' and a returned 0 means no folio was obtained.
            If IsDBNull(ebook_doc_Cxc.dtEnc.Rows(0)("FolioPoliza")) Then
                FolioPoliza = 0
            Else
                FolioPoliza = ebook_doc_Cxc.dtEnc.Rows(0)("FolioPoliza")
            End If
            If (FolioPoliza = 0) Then
                Dim CLS_PolizaBAL As New CLS_ImportaPolizaBAL
                numFolio = CLS_PolizaBAL.obtenSiguienteFolioPoliza(AnioProceso, MesProceso, 0)
                If (numFolio = 0) Then
                    MessageBox.Show("No se pudo obtener siguiente Folio de Póliza a utilizar; no se grabó la información Contable.", "Aviso", MessageBoxButtons.OK)
                    Return
                End If
            Else
                numFolio = FolioPoliza
            End If

            ' Leer book de Cxc Cliente_Definicion de Objeto
            eBook_DataSet = New CLS_BookDataset("ePoliza", "1 > 2")

            ' The ePoliza dataset created just above uses the filter 1 > 2, which matches no rows,
            ' so it holds only the rows added by the two helpers below. These header values come
            ' straight from the advance document.
            Dim cveCtaCliente As String = ebook_doc_Cxc.dtEnc.Rows(0)("CveCtaCliente").ToString.Trim
            Dim cveCtaBanco As String = ebook_doc_Cxc.dtEnc.Rows(0)("CveCtaBanco").ToString.Trim
            ' numRefer and MontoAnticipo are converted implicitly. A null value fails the
            ' conversion and lands in the Catch before any row is written.
            Dim numRefer As Integer = ebook_doc_Cxc.dtEnc.Rows(0)("numRefer")
            Dim DescripCliente As String = ebook_doc_Cxc.dtEnc.Rows(0)("Descripcion").ToString.Trim
            Dim ValorAnticipo As Double = ebook_doc_Cxc.dtEnc.Rows(0)("MontoAnticipo")

            ' CARGO EN Cv_CtaBco  
            Call insertaCargo_BancoCXC(cveCtaBanco, cveCtaCliente, ValorAnticipo,
                                       numRefer, FechaPoliza, eBook_DataSet, numFolio)

            ' ABONO EN Cv_CtaClien  
            Call insertaCredito_ClienteCXC(cveCtaCliente, ValorAnticipo, numRefer, DescripCliente,
                                           FechaPoliza, eBook_DataSet, numFolio)

            ' Both rows are written here. The source document is stamped only afterwards, so if
            ' Update throws, FolioPoliza stays unchanged.
            ' Borrar la Póliza que ya ha sido importada.
            If (FolioPoliza <> 0) Then
                ' When reposting, the rows already saved under this folio and period are deleted
                ' first, so Update inserts a fresh pair instead of adding duplicates. The period
                ' used here matches the stored MesPoliza/AnioPoliza, because of the checks above.
                SqlHelper.ExecuteNonQuery("DELETE FROM " & "ePoliza" & " WHERE FolioPoliza = " & numFolio & " AND MesProceso = " & MesProceso & " AND AnioProceso = " & AnioProceso, CONFIG.SystemConnectionString)
            End If
            ' The two rows added in memory reach the database only at this call.
            eBook_DataSet.Update()

            If ebook_doc_Cxc.dtEnc.Rows.Count > 0 Then
                ' Stamping the folio and period on the source document enables the reuse path and
                ' the locked-period check the next time this runs.
                ebook_doc_Cxc.dtEnc.Rows(0)("FolioPoliza") = numFolio
                ebook_doc_Cxc.dtEnc.Rows(0)("MesPoliza") = MesProceso
                ebook_doc_Cxc.dtEnc.Rows(0)("AnioPoliza") = AnioProceso
                ebook_doc_Cxc.Save() ' Grabar el documento 
            End If

            MessageBox.Show("Asiento contable registrado correctamente. Folio: " & numFolio, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' Errors are shown but not rethrown. Work completed before the failure stays in place;
            ' for example, if Save fails, the ePoliza rows from Update remain while the document
            ' keeps its old stamp.
            MessageBox.Show("Execute_CxcAnticiposClientesAsientoContable: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserta CUENTA DE CARGO para Banco CXC
    ''' </summary>
    ''' <param name="CveCtaContableBancoCXC">Codigo de Cuenta del Banco</param>
    ''' <param name="CveCtaContableCliente">Codigo de Cuenta del Cliente</param>
    ''' <param name="valorAnticipo">Valor monetario del Gasto</param>
    ''' <param name="numReferencia">Numero de Referencia de la Poliza</param>
    ''' <param name="FechaPoliza">Fecha de Póliza</param>
    ''' <param name="ePoliza_Dataset">Book Poliza</param>
    ''' <param name="nextFolio">Folio de la Póliza</param>
    ''' <remarks></remarks>
    Private Sub insertaCargo_BancoCXC(CveCtaContableBancoCXC As String, CveCtaContableCliente As String, valorAnticipo As Double, _
                                      numReferencia As Integer, FechaPoliza As Date, ePoliza_Dataset As CLS_BookDataset, nextFolio As Integer)
        Try
            ' Crear el Registro a Insertar dentro del DataSet para el libro ePoliza.
            Dim newRow_ePoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            ' Both helpers write "PAGO" into the two search keys, so the debit and credit rows of
            ' one entry share them.
            newRow_ePoliza("CveBusqueda1") = "PAGO"
            newRow_ePoliza("CveBusqueda2") = "PAGO"

            newRow_ePoliza("Estatus") = "P"

            ' The bank account's description is looked up from the account catalog. The credit row
            ' instead takes the client description from the document.
            newRow_ePoliza("CveCtaContable") = CveCtaContableBancoCXC
            newRow_ePoliza("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContableBancoCXC)
            ' Department "50" is fixed for both rows of this entry.
            newRow_ePoliza("CveDepartamento") = "50"

            newRow_ePoliza("EstatusDet") = 0

            ' The reference text carries the document reference and the client account, which
            ' links the bank movement back to its customer.
            newRow_ePoliza("ReferenciaMovto") = "ANTICIPO/REFERENCIA" & numReferencia & " ClienteCveCta: " & CveCtaContableCliente

            newRow_ePoliza("FechaPoliza") = FechaPoliza
            ' FechaMovto records when the row was built, while FechaPoliza keeps the accounting
            ' date used by the period checks.
            newRow_ePoliza("FechaMovto") = Now

            newRow_ePoliza("FolioPoliza") = nextFolio
            newRow_ePoliza("NumPoliza") = numReferencia
            newRow_ePoliza("IdCapturaContable") = 1

            ' The bank debit is movement 2 and the client credit is movement 1 of the same folio.
            newRow_ePoliza("NumMovimiento") = 2

            ' Debit and credit carry the same amount, so the entry balances. An advance of 1500
            ' gives Cargo 1500 here and Credito 1500 on the client row.
            newRow_ePoliza("Cargo") = valorAnticipo
            newRow_ePoliza("Credito") = 0

            newRow_ePoliza("NumReferencia") = numReferencia
            newRow_ePoliza("ReferPoliza") = ""

            ' The period comes from the class fields set by the caller, not from FechaPoliza. The
            ' caller's checks make the two agree.
            newRow_ePoliza("MesProceso") = MesProceso
            newRow_ePoliza("AnioProceso") = AnioProceso

            ' The row is only staged in the dataset; the caller's Update persists it.
            ePoliza_Dataset.HeaderTable.Rows.Add(newRow_ePoliza)

        Catch ex As Exception
            ' Any failure goes back to Execute_CxcAnticiposClientesAsientoContable, whose Catch
            ' reports it before Update runs.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Inserta CUENTA DE CREDITO para Cliente CXC
    ''' </summary>
    ''' <param name="CveCtaContableCliente">Codigo de Cuenta del Cliente</param>
    ''' <param name="valorAnticipo">Valor monetario del Gasto</param>
    ''' <param name="numReferencia">Numero de Referencia de la Poliza</param>
    ''' <param name="descripcionCliente">Descripcion de la Cuenta del Cliente</param>
    ''' <param name="FechaPoliza">Fecha de Póliza</param>
    ''' <param name="ePoliza_Dataset">Book Poliza</param>
    ''' <param name="nextFolio">Folio de la Póliza</param>
    ''' <remarks></remarks>
    Private Sub insertaCredito_ClienteCXC(CveCtaContableCliente As String, valorAnticipo As Double, _
                                           numReferencia As Integer, descripcionCliente As String, _
                                           FechaPoliza As Date, _
                                           ePoliza_Dataset As CLS_BookDataset, _
                                           nextFolio As Integer)
        Try
            ' Crear el Registro a Insertar dentro del DataSet para el libro ePoliza.
            Dim newRow_ePoliza As DataRow = ePoliza_Dataset.HeaderTable.NewRow

            newRow_ePoliza("CveBusqueda1") = "PAGO"
            newRow_ePoliza("CveBusqueda2") = "PAGO"

            ' The client account is credited, using the description read from the advance document
            ' instead of a catalog lookup.
            newRow_ePoliza("CveCtaContable") = CveCtaContableCliente
            newRow_ePoliza("DescripCuenta") = descripcionCliente
            newRow_ePoliza("CveDepartamento") = "50"

            newRow_ePoliza("EstatusDet") = 0

            ' This row's reference text ends with the client description, while the debit row's
            ' ends with the client account.
            newRow_ePoliza("ReferenciaMovto") = "ANTICIPO CXC REFERENCIA/" & numReferencia & " " & descripcionCliente

            newRow_ePoliza("FechaPoliza") = FechaPoliza
            newRow_ePoliza("FechaMovto") = Now
            ' Only this credit row sets FechaDocumento, to the entry date.
            newRow_ePoliza("FechaDocumento") = FechaPoliza

            newRow_ePoliza("FolioPoliza") = nextFolio
            newRow_ePoliza("NumPoliza") = numReferencia
            newRow_ePoliza("IdCapturaContable") = 1

            ' Movement 1 pairs with movement 2 on the bank debit row under the same folio.
            newRow_ePoliza("NumMovimiento") = 1

            ' This row mirrors the debit: Cargo is 0 and Credito is the advance amount, so the
            ' totals match.
            newRow_ePoliza("Cargo") = 0
            newRow_ePoliza("Credito") = valorAnticipo

            newRow_ePoliza("NumReferencia") = numReferencia
            newRow_ePoliza("ReferPoliza") = ""

            newRow_ePoliza("MesProceso") = MesProceso
            newRow_ePoliza("AnioProceso") = AnioProceso

            ' Staged only; persisted by the caller's Update together with the debit row.
            ePoliza_Dataset.HeaderTable.Rows.Add(newRow_ePoliza)

        Catch ex As Exception
            ' The error is rethrown to the caller, which shows it; no rows reach the database.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Contabilización Anticipos Clientes Asiento Contable
    ''' </summary>
    ''' <param name="IdNumDoc">Identificador del Book</param>
    ''' <remarks></remarks>
    Private Sub Execute_CxpAnticiposClientesAsientoContable(IdNumDoc As Integer)
        ' The transfer info and dataset stay Nothing and are passed that way to EmisionCheque.
        Dim numFolio As Integer = 0
        Dim cls_Transferencia As CLS_TransferenciaInfo = Nothing
        Dim eBook_DataSet As CLS_BookDataset = Nothing

        Try

            ' Leer book de Cxc Cliente_Obtencion de Datos
            Dim eBook_DB As New CLS_Book
            Dim eBook_Info_CxcClientes As New CLS_BookInfo
            ' Supplier advances use the CXPAnticipos book. The load steps match the customer
            ' routine.
            eBook_Info_CxcClientes = eBook_DB.GetBook("CXPAnticipos") ' Coombo atravez de import de XML
            If eBook_Info_CxcClientes Is Nothing Then
                MessageBox.Show("No se pudo cargar el book [cxpAnticipos]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Return
            End If

            Dim ebook_doc_Cxc As New CLS_Book_Document(eBook_Info_CxcClientes) ' Obtencion de Datos
            ebook_doc_Cxc.SetNumDocto(IdNumDoc) ' Asignacion del identificador a book cargado

            If ebook_doc_Cxc Is Nothing Then
                MessageBox.Show("No se pudo cargar el registro (#" & IdNumDoc & ") del book [cxpAnticipos]. No se grabó la información contable.", "", MessageBoxButtons.OK)
                Return
            End If
            If ebook_doc_Cxc.dtEnc.Rows.Count = 0 Then
                MessageBox.Show("No se existe el registro (#" & IdNumDoc & ") del book [cxpAnticipos]. No se grabó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Any non-blank FolioPoliza blocks a second run, unlike the customer routine, which
            ' reposts. A stored 0 prints as "0", so it also blocks; only DBNull or an empty value
            ' passes.
            If Not String.IsNullOrEmpty(ebook_doc_Cxc.dtEnc.Rows(0)("FolioPoliza").ToString.Trim) Then
                MessageBox.Show("Póliza y Cheque ya está generado. NO se modificó la información contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The cheque date is mandatory because it becomes both the period-check date and the
            ' entry date.
            If String.IsNullOrEmpty(ebook_doc_Cxc.dtEnc.Rows(0)("FechaCheque").ToString.Trim) Then
                MessageBox.Show("Fecha de Cheque/Póliza no puede ir vacía, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The text value is converted to a date with Visual Basic conversion rules, which
            ' follow the current culture.
            Dim FechaCheque As DateTime = ebook_doc_Cxc.dtEnc.Rows(0)("FechaCheque").ToString.Trim
            Dim MesPoliza As Integer = 0
            Dim AnioPoliza As Integer = 0

            If IsDBNull(ebook_doc_Cxc.dtEnc.Rows(0)("MesPoliza")) Then
                MesPoliza = 0
            Else
                MesPoliza = ebook_doc_Cxc.dtEnc.Rows(0)("MesPoliza")
            End If

            If IsDBNull(ebook_doc_Cxc.dtEnc.Rows(0)("AnioPoliza")) Then
                AnioPoliza = 0
            Else
                AnioPoliza = ebook_doc_Cxc.dtEnc.Rows(0)("AnioPoliza")
            End If

            ' The same locked-period rule as for customer advances applies, here checked against
            ' the cheque date.
            If (MesPoliza > 0) And (AnioPoliza > 0) Then
                If (MesPoliza <> FechaCheque.Month) Or (AnioPoliza <> FechaCheque.Year) Then
                    MessageBox.Show("Fecha de Póliza no puede ya moverse de Periodo contable ya grabado ( Mes: " & MesPoliza & " y Anio: " & AnioPoliza & " ).No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            End If

            ' Obteniendo Mes Proceso
            Dim eProjectVaribleDB As New CLS_ProjectVariableBAL
            ' The process period is loaded into the shared fields here; lines further down
            ' overwrite those fields with the cheque date.
            Dim eProjectVariable As CLS_ProjectVariableInfo = eProjectVaribleDB.GetProjectVariable(ProgramName, SectionName, "MesProceso")
            MesProceso = eProjectVariable.NumeroValue

            ' Obteniendo Anio Proceso 
            eProjectVariable = eProjectVaribleDB.GetProjectVariable(ProgramName, SectionName, "AnioProceso")
            AnioProceso = eProjectVariable.NumeroValue

            ' Obteniendo Anio Fecha 
            Dim MesFecha As Integer = FechaCheque.Month
            Dim AnioPer As Integer = FechaCheque.Year

            ' Comparar Mes Proceso contra Mes Fecha
            If (Not (MesFecha = MesProceso)) Or (AnioPer <> AnioProceso) Then

                ' A later date is accepted without changing the fields at this point. An earlier
                ' date is refused, exactly as in the customer routine.
                If (MesFecha > MesProceso And AnioPer >= AnioProceso) Or (AnioPer > AnioProceso) Then
                Else
                    MessageBox.Show("Fecha de Póliza no debe ser Anterior al Periodo Mes y Anio Proceso del Sistema ( Mes: " & MesProceso & " y Anio: " & AnioProceso & " )." & ControlChars.CrLf & "No se grabó la información Contable.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

            End If

            ' Only an explicit Yes issues the cheque; any other answer shows the cancellation
            ' notice and changes nothing.
            If MessageBox.Show("La información se grabará y se generará un Cheque. ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then

                Dim cvecuenta As String = ebook_doc_Cxc.dtEnc.Rows(0)("CveCtaContable").ToString.Trim
                Dim descubiertaxc As String = ebook_doc_Cxc.dtEnc.Rows(0)("DescripChequera").ToString.Trim
                Dim idchequera As String = ebook_doc_Cxc.dtEnc.Rows(0)("idChequera").ToString.Trim
                Dim PolizaNumCheque As String = ebook_doc_Cxc.dtEnc.Rows(0)("PolizaNumCheque").ToString.Trim
                Dim CveCtaProveedor As String = ebook_doc_Cxc.dtEnc.Rows(0)("CveCtaProveedor").ToString.Trim
                Dim DescripProveedo As String = ebook_doc_Cxc.dtEnc.Rows(0)("DescripProveedo").ToString.Trim
                Dim NumRefer As String = ebook_doc_Cxc.dtEnc.Rows(0)("NumRefer").ToString.Trim

                ' The amount is kept as text and converted with CDbl in the call below; a blank or
                ' non-numeric value throws into the Catch.
                Dim MontoCheque As String = ebook_doc_Cxc.dtEnc.Rows(0)("MontoCheque").ToString.Trim
                Dim LeyendaCheque As String = ebook_doc_Cxc.dtEnc.Rows(0)("LeyendaCheque").ToString.Trim
                Dim ReferenciaChequ As String = ebook_doc_Cxc.dtEnc.Rows(0)("ReferenciaChequ").ToString.Trim
                Dim objCLS_GeneracChequesBAL As New CLS_GeneracChequesBAL
                ' Only the Boolean result is used to decide whether the cheque steps that follow
                ' run.
                Dim miBool As Boolean = objCLS_GeneracChequesBAL.EmisionCheque(cvecuenta, idchequera, 0,
                                                                               PolizaNumCheque, CveCtaProveedor,
                                                                               "CHE", LeyendaCheque, NumRefer, CDbl(MontoCheque),
                                                                               0, ReferenciaChequ, 0, "",
                                                                               DescripProveedo, descubiertaxc, eBook_DataSet,
                                                                               "", cls_Transferencia, "", "")

                If miBool Then
                    Dim nPoliza As Integer = 0 'vble poliza Salida
                    ' The entry number is read right after EmisionCheque returns, as the last
                    ' number assigned in the cxpDB00pt18 book, so this step must follow that call.
                    nPoliza = eBook_DB.GetLastAssignedDocumentNumber("cxpDB00pt18")

                    Dim objCLS_ChequerasBAL As New CLS_ChequerasBAL
                    Dim objChequeraInfo As New CLS_ChequeraInfo
                    objChequeraInfo = objCLS_ChequerasBAL.GetChequeraInfo(cvecuenta, idchequera)
                    ' The next cheque number is the chequera's stored last number plus one; a
                    ' stored 120 gives cheque 121.
                    Dim SiguienteCheque As Integer = (objChequeraInfo.FolChe20 + 1)

                    Dim objCLS_ImprimeContabilizChequeBAL As New CLS_ImprimeContabilizChequeBAL


                    ' ContabilizaCheque returns the folio that is stamped on the advance document
                    ' below and shown to the user.
                    numFolio = objCLS_ImprimeContabilizChequeBAL.ContabilizaCheque(nPoliza, SiguienteCheque, FechaCheque, objChequeraInfo.esTransferencia, "", Nothing)

                    ' Si no es transferencia y se genero el cheque, grabar folio para la chequera.
                    If (objChequeraInfo.esTransferencia = False) Then
                        ' Only non-transfer chequeras have their cheque counter advanced, so
                        ' transfers do not use up cheque numbers.
                        objCLS_ChequerasBAL.GrabaFolioCheque(SiguienteCheque, cvecuenta, idchequera)
                    End If

                    ' Imprimiendo el CHEQUE/POLIZA
                    My.Forms.xSIP140010.ImprimeChequePoliza(SiguienteCheque, SiguienteCheque, idchequera, objChequeraInfo.CveCon20)

                    ' The stamped period follows the cheque date rather than the system process
                    ' period.
                    MesProceso = FechaCheque.Month
                    AnioProceso = FechaCheque.Year

                    ' The stamped folio makes the check near the top of this routine refuse any
                    ' later rerun for this document.
                    If ebook_doc_Cxc.dtEnc.Rows.Count > 0 Then
                        ebook_doc_Cxc.dtEnc.Rows(0)("FolioPoliza") = numFolio
                        ebook_doc_Cxc.dtEnc.Rows(0)("MesPoliza") = MesProceso
                        ebook_doc_Cxc.dtEnc.Rows(0)("AnioPoliza") = AnioProceso
                        ebook_doc_Cxc.Save()    ' Grabar el documento 
                    End If
                    MessageBox.Show("Asiento contable registrado correctamente. Folio: " & numFolio, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    ' When issuing fails, the document is left unstamped and can be retried.
                    MessageBox.Show("Error al grabar.")
                End If

            Else
                ' Declining the confirmation leaves the document and the chequera untouched.
                MessageBox.Show("No se llevó a cabo el Proceso.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            ' Errors are shown and not rethrown. A failure after the cheque is issued leaves the
            ' cheque in place without a stamp on the document.
            MessageBox.Show("Execute_CxpAnticiposClientesAsientoContable: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Ecuador invoicing-to-entries interface as a modal dialog and reports any error in
    ''' a message box.
    ''' </summary>
    Private Sub Execute_EcuadorInterfaseFacturacionPolizas()
        Try
            Dim o_consulta As New frmIntrfsDalvatixPolizasECUA
            o_consulta.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Execute_EcuadorInterfaseFacturacionPolizas: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the bank reconciliation form modally; errors are shown, not rethrown.
    ''' </summary>
    Private Sub Execute_EcuadorConciliacionBancaria()
        Try
            Dim o_consulta As New frmChequesConciliac
            o_consulta.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Execute_EcuadorConciliacionBancaria: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a fixed informational message and reads no data.
    ''' </summary>
    Private Sub Execute_Pruebas()
        Dim cnvs14 As String = ""

        MessageBox.Show("CxC Contabilización Factura: " & cnvs14, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Verifica si el parametro enviado se encuentra definido en el xml correspondiente a parametros de SINFDB
    ''' </summary>
    ''' <param name="Param">Parametro a verificar</param>
    ''' <remarks></remarks>
    Public Sub PerformParamSinf(ByVal Param As String)
        ' Using disposes the dialog after it closes.
        Using o_cons = New xSIM110010
            Dim strParam As String = Param
            Dim dtParamSinf As DataTable
            Dim Exist As Boolean = False
            ' The parameter table is loaded first and then bound to the dialog before it is shown.
            dtParamSinf = GetParametrosSinf(strParam, Exist)
            o_cons.SetDataSource(dtParamSinf)
            o_cons.ShowDialog()

        End Using
    End Sub

    ''' <summary>
    ''' Funicon para la obtener el DataTable con los paramteros de Visual SINF
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetParametrosSinf(ByVal Param As String, ByRef Exist As Boolean)
        ' A new empty DataTable is the fallback result when the XML cannot be read.
        Dim dtParamSinf As New DataTable
        Dim strFileName As String = [String].Empty
        Exist = False
        Try
            strFileName = String.Format("{0}\ParametrosSinf.xml", Application.StartupPath)
            ' Both branches leave the file holding the embedded ParametrosSinf resource, so a copy
            ' edited on disk is replaced on every call.
            If Not File.Exists(strFileName) Then
                Dim file__1 As New StreamWriter(strFileName)
                file__1.Write(My.Resources.ParametrosSinf)
                file__1.Close()
            Else
                File.Delete(strFileName)
                Dim file__2 As New StreamWriter(strFileName)
                file__2.Write(My.Resources.ParametrosSinf)
                file__2.Close()
            End If

            Dim dsParamSinf As New DataSet
            ' ReadXml infers the tables from the file; only the first table is used.
            dsParamSinf.ReadXml(strFileName)
            If dsParamSinf IsNot Nothing AndAlso dsParamSinf.Tables.Count > 0 Then
                ' The table is assigned before the search, so it is returned even if the search
                ' later throws.
                dtParamSinf = dsParamSinf.Tables(0)

                For Each Row As DataRow In dtParamSinf.Rows
                    ' The match is exact and case-sensitive on the trimmed Parameter column; Param
                    ' itself is not trimmed. A row whose Description is blank does not count. A
                    ' Nothing Param throws at the first row.
                    If Param.Equals(Row("Parameter").ToString.Trim()) AndAlso Not [String].IsNullOrEmpty(Row("Description").ToString.Trim()) Then
                        Exist = True
                        Exit For
                    End If
                Next

                ' The table is returned at this point only when it has rows; an empty first table
                ' falls through to the final Return, which returns that same table.
                If dtParamSinf.Rows.Count > 0 Then
                    Return dtParamSinf
                End If
            Else
                ' The Catch below shows this and any file or XML error. The caller then
                ' gets an empty DataTable.
                Throw New Exception("El archivo ParametrosSinf.xml no tiene registros.")
            End If

        Catch ex As Exception
            ' Errors are only shown; the caller still receives a table, with Exist left False
            ' unless a match was found before the error.
            MessageBox.Show("GetParametrosSinf: " & ex.Message)
        End Try
        Return dtParamSinf
    End Function

#End Region

End Class
End Namespace
