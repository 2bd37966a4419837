' Stand-in for LORVAVEX.MINETRA.WinForms (the program's missing forms framework), written from its callers:
' the eBook screens the menus open (book catalogue, chart of accounts, journal capture, clients,
' overdue invoices), the report runner and the company option.
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.WinForms.eBook.Controls

Namespace eBook

    ''' <summary>An eBook screen: a ribbon page with one group of buttons over a control filling the client panel.</summary>
    Public Class xEBCScreenBase
        Inherits eBookGeneralRibbonForm
        ''' <summary>
        ''' Created with the form; the constructor attaches the group to the page and the page to
        ''' the ribbon inherited from eBookGeneralRibbonForm.
        ''' </summary>
        Protected ReadOnly MainPage As New RibbonPage("Opciones")
        Protected ReadOnly MainGroup As New RibbonPageGroup("Registros")

        Public Sub New()
            MainPage.Groups.Add(MainGroup)
            RibbonControl.Pages.Add(MainPage)
        End Sub

        Protected Friend Sub AddButton(ByVal caption As String, ByVal action As Action)
            Dim b As New BarButtonItem With {.Caption = caption}
            ' Each click runs the action inside Try, so a failure is shown as a message headed by
            ' the button's caption instead of leaving the ribbon's event handler.
            AddHandler b.ItemClick, Sub()
                                        Try
                                            action()
                                        Catch ex As Exception
                                            MessageBox.Show(String.Format("{0}: {1}", caption, ex.Message))
                                        End Try
                                    End Sub
            ' The item is registered with the ribbon and then linked into the group; the link is
            ' what shows the button.
            RibbonControl.Items.Add(b)
            MainGroup.ItemLinks.Add(b)
        End Sub

        Protected Friend Sub Fill(ByVal c As Control)
            ' Docked to fill whatever space ClientPanel leaves free.
            c.Dock = DockStyle.Fill
            ClientPanel.Controls.Add(c)
        End Sub
    End Class

    ''' <summary>The catalogue of one book: its rows (or the one document asked for), edited and saved.</summary>
    Public Class xEBC110014
        Inherits xEBCScreenBase
        Private ReadOnly m_Grid As New CTRL_BookGrid
        Public Property BookId As Integer
        ''' <summary>
        ''' When greater than 0, only the row with this NUM_DOC is shown and Filter is ignored.
        ''' </summary>
        Public Property DocumentNumber As Integer
        ''' <summary>
        ''' Shows only the row whose NUM_DOC is DocumentNumber and, when that row does not exist,
        ''' offers to create it.
        ''' </summary>
        Public Property OnlyOneDocument As Boolean
        ''' <summary>SQL condition on the rows shown (all when empty).</summary>
        Public Property Filter As String = ""

        Public Sub New()
            Name = "xEBC110014"
            Fill(m_Grid)
            ' The grid writes its row counts and save messages into this screen's status item.
            m_Grid.ProgramMessageBarStaticItem = ProgramMessageBarStaticItem
            ' False on every button: changes stay in the table until Guardar writes them.
            AddButton("Nuevo", Sub() m_Grid.AddRow(False))
            AddButton("Editar", Sub() m_Grid.EditFocused(False))
            AddButton("Eliminar", Sub() m_Grid.DeleteFocused(False))
            AddButton("Buscar", AddressOf m_Grid.Search)
            AddButton("Guardar", AddressOf m_Grid.SaveBook)
        End Sub

        Private Sub xEBC110014_Load(sender As Object, e As EventArgs) Handles Me.Load
            Try
                ' The book is found by name from its id; its description, or its name when the
                ' description is empty, becomes the title.
                Dim book = New CLS_Book().GetBook(New CLS_Book().GetBookName(BookId))
                If book Is Nothing Then Throw New Exception(String.Format("No existe el book {0}.", BookId))
                Text = If(String.IsNullOrEmpty(book.Description), book.Name, book.Description)
                ' Example: DocumentNumber 7 gives "NUM_DOC = 7"; OnlyOneDocument with
                ' DocumentNumber 0 gives "NUM_DOC = 0"; otherwise Filter is used as it stands.
                Dim filter = If(OnlyOneDocument OrElse DocumentNumber > 0, "NUM_DOC = " & DocumentNumber, Me.Filter)
                m_Grid.LoadBook(BookId, filter)
                ' AndAlso stops early: the editor opens only when the one document is missing, and
                ' the new row is saved at once only when the editor is accepted.
                If OnlyOneDocument AndAlso m_Grid.Table.Rows.Count = 0 AndAlso m_Grid.AddRow(False) IsNot Nothing Then m_Grid.SaveBook()
            Catch ex As Exception
                ' Errors are shown and the screen stays open, empty.
                MessageBox.Show("xEBC110014: " & ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>The chart of accounts of a tree configuration.</summary>
    Public Class xEBC670010
        Inherits xEBCScreenBase
        Private ReadOnly m_Tree As New CTRL_Organigrama
        Public Property TreeStructCfg As CLS_BookTreeStructCfgInfo

        Public Sub New()
            Name = "xEBC670010"
            Text = "Catálogo de cuentas"
            Fill(m_Tree)
            m_Tree.ProgramMessageBarStaticItem = ProgramMessageBarStaticItem
            AddButton("Nueva cuenta", AddressOf m_Tree.Add)
            AddButton("Editar", AddressOf m_Tree.Edit)
            AddButton("Eliminar", AddressOf m_Tree.Delete)
            AddButton("Buscar", AddressOf m_Tree.SearchBarButtonItem_ItemClick)
            AddButton("Guardar", AddressOf m_Tree.Save)
        End Sub

        Private Sub xEBC670010_Load(sender As Object, e As EventArgs) Handles Me.Load
            Try
                ' Passed on in Load rather than in the constructor, since callers set
                ' TreeStructCfg after construction and before the form is shown.
                m_Tree.TreeStructCfg = TreeStructCfg
                m_Tree.LoadControl()
            Catch ex As Exception
                MessageBox.Show("xEBC670010: " & ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>Journal-entry capture: the lines of entry FolioPoliza GrupoValue of a capture configuration, each
    ''' line a row of the configuration's journal book. New lines take the entry's folio, capture and period; a new
    ''' entry (GrupoValue 0) takes the next folio of its date's period on saving. An unbalanced entry is not saved.</summary>
    Public Class xEBC790010
        Inherits xEBCScreenBase
        Private ReadOnly m_Headers As New DevExpress.XtraGrid.GridControl With {.Dock = DockStyle.Fill}
        Private ReadOnly m_HeaderView As New DevExpress.XtraGrid.Views.Grid.GridView
        Private m_Data As CLS_BookDataset
        Private m_BookId As Integer
        Public Property ConfigurationId As Integer
        ''' <summary>
        ''' The entry's folio; 0 means a new entry not yet numbered.
        ''' </summary>
        Public Property GrupoValue As Integer

        Public Sub New()
            Name = "xEBC790010"
            Text = "Captura de pólizas"
            m_Headers.MainView = m_HeaderView
            ' Added without Fill since the grid control is already docked to fill.
            ClientPanel.Controls.Add(m_Headers)
            AddButton("Nueva póliza", Sub()
                                          ' Shows the lines of folio 0, an entry not yet numbered,
                                          ' and drops unsaved changes of the entry on screen.
                                          GrupoValue = 0
                                          LoadJournal()
                                      End Sub)
            AddButton("Nueva partida", AddressOf AddRow)
            ' Only marks the focused line deleted, and does nothing when no line is focused; the
            ' line leaves the book on Guardar.
            AddButton("Eliminar partida", Sub() m_HeaderView.GetFocusedDataRow()?.Delete())
            AddButton("Guardar", AddressOf SaveJournal)
        End Sub

        Private Sub xEBC790010_Load(sender As Object, e As EventArgs) Handles Me.Load
            Try
                Dim cfg = New CLS_PolicyBAL().GetPolicyInfo(ConfigurationId)
                If cfg Is Nothing Then Throw New Exception(String.Format("No existe la configuración de captura {0}.", ConfigurationId))
                ' Kept for every later LoadJournal.
                m_BookId = cfg.BookId
                LoadJournal()
            Catch ex As Exception
                MessageBox.Show("xEBC790010: " & ex.Message)
            End Try
        End Sub

        Private Sub LoadJournal()
            ' Example: GrupoValue 15 and ConfigurationId 3 give "FolioPoliza = 15 AND
            ' IdCapturaContable = 3 AND NUM_DOC > 0 ORDER BY NumMovimiento", the lines in movement
            ' order.
            m_Data = New CLS_BookDataset(m_BookId, String.Format("FolioPoliza = {0} AND IdCapturaContable = {1} AND NUM_DOC > 0 ORDER BY NumMovimiento", GrupoValue, ConfigurationId))
            If m_Data.HeaderTable Is Nothing Then Throw New Exception(String.Format("No existe el book {0}.", m_BookId))
            m_Headers.DataSource = m_Data.HeaderTable
        End Sub

        Private Sub AddRow()
            ' If Load failed, m_Data is Nothing, and the resulting exception is shown by
            ' AddButton's handler.
            Dim table = m_Data.HeaderTable
            ' Select() returns current rows only, so lines marked deleted are neither numbered nor
            ' copied.
            Dim lines = table.Select()
            Dim row = table.NewRow()
            row("FolioPoliza") = GrupoValue
            row("IdCapturaContable") = ConfigurationId
            row("NumMovimiento") = lines.Select(Function(r) If(IsDBNull(r("NumMovimiento")), 0, CInt(r("NumMovimiento")))).DefaultIfEmpty(0).Max() + 1
            If lines.Length > 0 Then
                ' Date and period are copied from the first line, so every line of an entry shares
                ' them.
                For Each c In {"FechaPoliza", "AnioProceso", "MesProceso"}
                    row(c) = lines(0)(c)
                Next
            End If
            If RowEditor.Edit(row, "Nueva partida") Then table.Rows.Add(row)
        End Sub

        Private Sub SaveJournal()
            ' Commits the cell being edited before the totals are read.
            Validate()
            Dim lines = m_Data.HeaderTable.Select()
            ' Sums one column over the current lines, nulls as 0, rounded to two decimals so
            ' differences below a cent do not block the save; e.g. Cargo 100.10 + 50 and Credito
            ' 150.10 both give 150.1.
            Dim suma = Function(c As String) Math.Round(lines.Sum(Function(r) If(IsDBNull(r(c)), 0, CDbl(r(c)))), 2)
            ' The exception reaches AddButton's handler, which shows it, and nothing is written.
            If suma("Cargo") <> suma("Credito") Then Throw New Exception("Póliza está descuadrada, Cargos = " & suma("Cargo") & " y Créditos = " & suma("Credito"))
            If GrupoValue = 0 AndAlso lines.Length > 0 Then
                ' The first line's date decides the period; with no date, today's date does.
                Dim fecha = If(IsDBNull(lines(0)("FechaPoliza")), Today, CDate(lines(0)("FechaPoliza")))
                ' A folio is taken only when a new entry has lines; an empty new entry is written
                ' without numbering.
                GrupoValue = New CLS_PolicyBAL().GetNextFolio_Serie_AnioMesProceso(fecha.Year, fecha.Month, ConfigurationId)
                For Each r In lines
                    ' Every line gets the new folio and the period of that date, overriding the
                    ' values copied when each line was added.
                    r("FolioPoliza") = GrupoValue : r("AnioProceso") = fecha.Year : r("MesProceso") = fecha.Month
                    If IsDBNull(r("FechaPoliza")) Then r("FechaPoliza") = fecha
                Next
            End If
            m_Data.Update()
            ' Reloads under the folio just saved, so the screen shows the stored entry.
            LoadJournal()
            SetProgramMessage("Póliza guardada")
        End Sub
    End Class

    ''' <summary>Runs a report (dbREPORTS) with the caller's values for its questions and shows its rows.</summary>
    Public Class CLS_Report

        Public Sub PerformReport(ByVal reportId As Integer, ByVal outputType As Integer)
            ' With no values given, every question of the report is asked for.
            PerformReport(reportId, Nothing, outputType)
        End Sub

        Public Sub PerformReport(ByVal reportId As Integer, ByVal parameters As ArrayList, ByVal outputType As Integer)
            Dim report = New CLS_ReportBAL().GetReport(reportId)
            If report Is Nothing Then Throw New Exception(String.Format("No existe el reporte {0}.", reportId))
            ' A temporary screen, shown modally and disposed when closed.
            Using f As New xEBCScreenBase With {.Text = If(String.IsNullOrEmpty(report.Description), report.Name, report.Description)}
                Dim grid As New DevExpress.XtraGrid.GridControl
                grid.MainView = New DevExpress.XtraGrid.Views.Grid.GridView
                ' The data is read before the form is shown, so any questions are asked first.
                grid.DataSource = GetData(report, parameters)
                f.Fill(grid)
                f.AddButton("Vista previa", AddressOf grid.ShowPrintPreview)
                f.AddButton("Exportar a Excel", Sub()
                                                    Using d As New SaveFileDialog With {.Filter = "Excel|*.xlsx", .FileName = report.Name & ".xlsx"}
                                                        If d.ShowDialog() = DialogResult.OK Then grid.ExportToXlsx(d.FileName)
                                                    End Using
                                                End Sub)
                f.ShowDialog()
            End Using
        End Sub

        ''' <summary>The report's rows: its SQL or stored procedure (its SQL when it names none) with one
        ''' parameter per question, valued in order from the given values (else asked for, the default offered).</summary>
        Public Shared Function GetData(ByVal report As CLS_ReportInfo, ByVal parameters As IList) As DataTable
            ' The questions are read before the connection opens; their order sets which given
            ' value each one takes.
            Dim questions = New CLS_ReportBAL().GetQuestions(report.Id)
            Using cn As New System.Data.SqlClient.SqlConnection(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
                ' A stored-procedure report with a blank procedure name runs its SQL text instead.
                Dim isProc = report.ReportType = CLS_ReportInfo.eReportType.StoredProcedure AndAlso Not String.IsNullOrWhiteSpace(report.StoredProcedure)
                Dim cmd As New System.Data.SqlClient.SqlCommand(If(isProc, report.StoredProcedure, report.SQLStatement), cn)
                If isProc Then cmd.CommandType = CommandType.StoredProcedure
                For i = 0 To questions.Count - 1
                    Dim q = questions(i)
                    ' Example: with three questions and two values, the first two take the values
                    ' and the third is asked with its prompt (its name when the prompt is empty)
                    ' and its default filled in; a cancelled box gives "", passed as an empty
                    ' string.
                    Dim value As Object = If(parameters IsNot Nothing AndAlso i < parameters.Count, parameters(i),
                        Microsoft.VisualBasic.Interaction.InputBox(If(String.IsNullOrEmpty(q.FilterPrompt), q.FilterName, q.FilterPrompt), report.Name, q.DefaultValue))
                    ' A leading @ is stripped and added back, so "Fecha" and "@Fecha" both become
                    ' "@Fecha"; a Nothing value is sent as DBNull.
                    cmd.Parameters.AddWithValue("@" & q.FilterName.TrimStart("@"c), If(value, DBNull.Value))
                Next
                Dim dt As New DataTable(report.Name)
                Using da As New System.Data.SqlClient.SqlDataAdapter(cmd)
                    ' Fill opens the closed connection and closes it again after reading.
                    da.Fill(dt)
                End Using
                Return dt
            End Using
        End Function
    End Class

End Namespace

Namespace eBook.Forms

    ''' <summary>The clients of an integrator configuration.</summary>
    Public Class xEBC860010
        Inherits eBook.xEBCScreenBase
        ''' <summary>
        ''' Public, so a caller can set its idConfigIntegrador before the form loads.
        ''' </summary>
        Public WithEvents CtrL_SeguimientoEmpresas1 As New CTRL_SeguimientoEmpresas

        Public Sub New()
            Name = "xEBC860010"
            Text = "Clientes"
            Fill(CtrL_SeguimientoEmpresas1)
            CtrL_SeguimientoEmpresas1.ProgramMessageBarStaticItem = ProgramMessageBarStaticItem
            AddButton("Nuevo", AddressOf CtrL_SeguimientoEmpresas1.AddClient)
            AddButton("Editar", AddressOf CtrL_SeguimientoEmpresas1.EditClient)
            AddButton("Eliminar", AddressOf CtrL_SeguimientoEmpresas1.DeleteClient)
            AddButton("Buscar", AddressOf CtrL_SeguimientoEmpresas1.SearchClient)
        End Sub

        Private Sub xEBC860010_Load(sender As Object, e As EventArgs) Handles Me.Load
            Try
                ' Loading here rather than in the constructor lets the caller set the control's
                ' properties first.
                CtrL_SeguimientoEmpresas1.LoadControl()
            Catch ex As Exception
                MessageBox.Show("xEBC860010: " & ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>The overdue invoices of a semaphore configuration: the rows of its principal report.</summary>
    Public Class xEBC920010
        Inherits eBook.xEBCScreenBase
        Private ReadOnly m_Grid As New DevExpress.XtraGrid.GridControl
        Public Property idConfigSemaforo As Integer

        Public Sub New()
            Name = "xEBC920010"
            Text = "Facturas vencidas"
            m_Grid.MainView = New DevExpress.XtraGrid.Views.Grid.GridView
            Fill(m_Grid)
            AddButton("Actualizar", AddressOf ShowRows)
            AddButton("Vista previa", AddressOf m_Grid.ShowPrintPreview)
        End Sub

        Private Sub xEBC920010_Load(sender As Object, e As EventArgs) Handles Me.Load
            Try
                ShowRows()
            Catch ex As Exception
                MessageBox.Show("xEBC920010: " & ex.Message)
            End Try
        End Sub

        Private Sub ShowRows()
            ' Configuration and report are read again on every call, so Actualizar picks up
            ' changes to either.
            Dim cfg = New CLS_SemaphoreConfigBAL().GetEntityObject(idConfigSemaforo)
            If cfg Is Nothing Then Throw New Exception(String.Format("No existe la configuración del semáforo {0}.", idConfigSemaforo))
            If Not String.IsNullOrEmpty(cfg.Description) Then Text = cfg.Description
            Dim report = New CLS_ReportBAL().GetReport(cfg.PrincipalReportId)
            If report Is Nothing Then Throw New Exception(String.Format("No existe el reporte {0}.", cfg.PrincipalReportId))
            ' No values are passed, so every question of the report is asked on each load and each
            ' refresh.
            m_Grid.DataSource = eBook.CLS_Report.GetData(report, Nothing)
        End Sub
    End Class

End Namespace

Namespace Compania

    Public Module ModCompania
        ''' <summary>Opens the company's data (its one document of the eFact_CompanyInfo book).</summary>
        Public Sub PerformMenuCompaniaClick(ByVal Parent As Form)
            ' A result of 0 or less is taken to mean the book is missing.
            Dim bookId = New CLS_Book().GetId("eFact_CompanyInfo")
            If bookId <= 0 Then
                MessageBox.Show("No se encuentra el book de datos de la empresa.", "Importante", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            Dim company = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL().GetCompaniaInfo()
            Dim frm As New eBook.xEBC110014 With {.BookId = bookId, .OnlyOneDocument = True,
                .DocumentNumber = If(company IsNot Nothing AndAlso company.Id > 0, company.Id, 0)}
            If Parent IsNot Nothing Then
                ' Parent must be an MDI container; the child is shown without waiting.
                frm.MdiParent = Parent
                frm.Show()
            Else
                ' Without a parent the screen is modal and disposed when closed.
                Using frm
                    frm.ShowDialog()
                End Using
            End If
        End Sub
    End Module

End Namespace
