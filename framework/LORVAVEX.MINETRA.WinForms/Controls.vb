' Stand-in for LORVAVEX.MINETRA.WinForms (the program's missing forms framework), written from its callers:
' the progress window, the SQL connection editor and the book grids (clients, chart of accounts).
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Views.Grid
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

''' <summary>Shows the message of a long process's progress table (its first row) while it runs.</summary>
Public Class xFrmProgress
    Inherits DevExpress.XtraEditors.XtraForm
    ''' <summary>
    ''' Only the first row of this table is shown.
    ''' </summary>
    Private ReadOnly m_Table As DataTable
    Private ReadOnly m_Label As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New(ByVal progressTable As DataTable)
        m_Table = progressTable
        Text = "Procesando..."
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(440, 110)
        ' Added before the bar because WinForms docks controls in reverse order of addition: the
        ' bar takes the bottom edge first and the label fills what remains.
        Controls.Add(m_Label)
        Controls.Add(New ProgressBar With {.Dock = DockStyle.Bottom, .Style = ProgressBarStyle.Marquee})
        ' With a Nothing table the form shows an empty label that never changes.
        If m_Table IsNot Nothing Then
            AddHandler m_Table.RowChanged, AddressOf OnChanged
            AddHandler m_Table.ColumnChanged, AddressOf OnChanged
        End If
        ' Shows the message already in the table when the form is built, before any change event.
        ShowMessage()
    End Sub

    Private Sub OnChanged(sender As Object, e As EventArgs)
        ' Changes may come from another thread; BeginInvoke queues the update on the form's UI
        ' thread without waiting, while a change made on the UI thread updates at once.
        If InvokeRequired Then BeginInvoke(New MethodInvoker(AddressOf ShowMessage)) Else ShowMessage()
    End Sub

    Private Sub ShowMessage()
        If m_Table Is Nothing OrElse m_Table.Rows.Count = 0 Then Return
        Dim row = m_Table.Rows(0)
        ' With a Message column only that value is shown; otherwise every value of the row is
        ' joined with spaces, e.g. 3, "Cargando", 40 gives "3 Cargando 40".
        m_Label.Text = If(m_Table.Columns.Contains("Message"), row("Message").ToString(), String.Join(" ", row.ItemArray))
        ' Repaints now rather than at the next pass of the message loop.
        m_Label.Refresh()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The handlers point at this form, so they are removed to stop the table, which can
        ' outlive the form, from calling into a disposed form.
        If disposing AndAlso m_Table IsNot Nothing Then
            RemoveHandler m_Table.RowChanged, AddressOf OnChanged
            RemoveHandler m_Table.ColumnChanged, AddressOf OnChanged
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>Edits a SQL Server connection (server, database, user, password), tests and saves it.</summary>
Public Class CTRL_SQLDatabaseConnectionXtraUserControl
    Inherits UserControl
    ''' <summary>
    ''' Kept between setter and getter so fields this control does not edit, such as ProgramName and
    ''' ProgramSectionName, survive the round trip.
    ''' </summary>
    Private m_Info As New CLS_DatabaseConnectionInfo
    Private ReadOnly m_General As New Label With {.AutoSize = True}
    Private ReadOnly m_Server As New TextBox With {.Width = 260}
    Private ReadOnly m_Database As New TextBox With {.Width = 260}
    Private ReadOnly m_User As New TextBox With {.Width = 260}
    Private ReadOnly m_Password As New TextBox With {.Width = 260, .UseSystemPasswordChar = True}
    Public Property StatusBar As DevExpress.XtraBars.Ribbon.RibbonStatusBar

    Public Sub New()
        Dim t As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        ' The header label spans both columns; the panel then fills left to right, one caption and
        ' one box per row.
        t.Controls.Add(m_General) : t.SetColumnSpan(m_General, 2)
        For Each p In {Tuple.Create("Servidor", m_Server), Tuple.Create("Base de datos", m_Database),
                       Tuple.Create("Usuario", m_User), Tuple.Create("Contraseña", m_Password)}
            t.Controls.Add(New Label With {.Text = p.Item1, .AutoSize = True})
            t.Controls.Add(p.Item2)
        Next
        Controls.Add(t)
    End Sub

    Public Property ShowGeneralInfoGroup As Boolean
        Get
            Return m_General.Visible
        End Get
        Set(value As Boolean)
            m_General.Visible = value
        End Set
    End Property

    Public Property ConnectionInfo As CLS_DatabaseConnectionInfo
        Get
            ' Every read copies the four boxes into the same held object and returns it, so the
            ' object the caller passed to the setter is changed too.
            m_Info.Server = m_Server.Text : m_Info.Database = m_Database.Text
            m_Info.UserName = m_User.Text : m_Info.Password = m_Password.Text
            Return m_Info
        End Get
        Set(value As CLS_DatabaseConnectionInfo)
            ' Nothing is replaced by an empty info object, so the boxes and label are still set.
            m_Info = If(value, New CLS_DatabaseConnectionInfo)
            m_Server.Text = m_Info.Server : m_Database.Text = m_Info.Database
            m_User.Text = m_Info.UserName : m_Password.Text = m_Info.Password
            m_General.Text = m_Info.ProgramName & " / " & m_Info.ProgramSectionName
        End Set
    End Property

    Public Function Save() As Integer
        ' Saves what is currently typed, read through the ConnectionInfo getter, and returns
        ' whatever CLS_DatabaseConnection.Save returns.
        Return New CLS_DatabaseConnection().Save(ConnectionInfo)
    End Function

    ''' <summary>True when a connection to the entered database opens.</summary>
    Public Function ValidateDatabaseConnection() As Boolean
        Dim info = ConnectionInfo
        ' The connection string is built from the typed values only; with a 10-second timeout, an
        ' unreachable server fails within about that time.
        Dim b As New System.Data.SqlClient.SqlConnectionStringBuilder With {.DataSource = info.Server, .InitialCatalog = info.Database, .ConnectTimeout = 10}
        ' An empty user name switches to Windows integrated security and ignores the password;
        ' otherwise a SQL Server login with user and password is used.
        If String.IsNullOrEmpty(info.UserName) Then b.IntegratedSecurity = True Else b.UserID = info.UserName : b.Password = info.Password
        Try
            Using cn As New System.Data.SqlClient.SqlConnection(b.ConnectionString)
                ' Using closes the connection as soon as it has opened; only whether it opens
                ' matters.
                cn.Open()
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function
End Class

''' <summary>The chart of accounts: the rows of the book its tree configuration names, edited in place and saved on Save.</summary>
Public Class CTRL_Organigrama
    Inherits eBook.Controls.CTRL_BookGrid
    Public Property TreeStructCfg As CLS_BookTreeStructCfgInfo
    Public Property ABCRibbonPageGroup As Object
    Public Property ProcessRibbonPageGroup As Object
    Public Property AddNewBarButtonItem As Object
    Public Property EditBarButtonItem As Object
    Public Property DeleteBarButtonItem As Object
    Public Property SaveBarButtonItem As Object
    Public Property LockBarButtonItem As Object
    Public Property UnLockBarButtonItem As Object
    Public Property ExportExcelBarButtonItem As Object
    Public Property PrintPreviewBarButtonItem As Object
    Public Property LargeImageCollection As Object

    Public Sub LoadControl()
        ' The tree configuration must be set before loading, since it supplies the book id.
        If TreeStructCfg Is Nothing Then Throw New Exception("No hay configuración del árbol.")
        LoadBook(TreeStructCfg.BookId, "")
    End Sub
    Public Sub Add()
        ' False here and in Edit and Delete: changes stay in the table until Save writes them.
        AddRow(False)
    End Sub
    Public Sub Edit()
        EditFocused(False)
    End Sub
    Public Sub Delete()
        DeleteFocused(False)
    End Sub
    Public Sub SearchBarButtonItem_ItemClick()
        Search()
    End Sub
    Public Sub Save()
        SaveBook()
    End Sub
End Class

Namespace eBook.Controls

    ''' <summary>A grid over the header rows of a book (CoreFoundation's CLS_BookDataset): add, edit,
    ''' delete, search, save.</summary>
    Public Class CTRL_BookGrid
        Inherits UserControl
        Protected ReadOnly Grid As New DevExpress.XtraGrid.GridControl With {.Dock = DockStyle.Fill}
        Protected ReadOnly View As New GridView
        Private m_Data As CLS_BookDataset
        Private m_Book As Object
        Private m_Filter As String = ""
        Public Property ProgramMessageBarStaticItem As BarStaticItem

        Public Sub New()
            Grid.MainView = View
            Controls.Add(Grid)
        End Sub

        Public ReadOnly Property Table As DataTable
            Get
                ' Nothing until LoadBook has succeeded, which AddRow and Search check for.
                Return m_Data?.HeaderTable
            End Get
        End Property

        Protected Sub Message(ByVal text As String)
            If ProgramMessageBarStaticItem IsNot Nothing Then ProgramMessageBarStaticItem.Caption = text
        End Sub

        ''' <summary>Shows the book's rows that fit the filter (a book id or name; a SQL condition).</summary>
        Public Sub LoadBook(ByVal book As Object, ByVal filter As String)
            ' Book and filter are kept so SaveBook can reload the same rows.
            m_Book = book : m_Filter = filter
            ' Every load builds a new dataset, so unsaved changes in the previous one are dropped.
            m_Data = New CLS_BookDataset(book, filter)
            ' A Nothing header table is taken to mean the book does not exist.
            If m_Data.HeaderTable Is Nothing Then Throw New Exception(String.Format("No existe el book {0}.", book))
            ' Clearing the columns makes the view build them afresh from the new table instead of
            ' keeping those of a previous source.
            View.Columns.Clear()
            ' Binding the table itself also removes any DataView a previous Search put in place.
            Grid.DataSource = m_Data.HeaderTable
            Message(String.Format("{0} registros", m_Data.HeaderTable.Rows.Count))
        End Sub

        Public Function FocusedRow() As DataRow
            ' Nothing when no data row is focused; every caller checks for that.
            Return View.GetFocusedDataRow()
        End Function

        Public Function AddRow(ByVal autoSave As Boolean) As DataRow
            If Table Is Nothing Then Return Nothing
            ' NewRow creates a detached row with the table's defaults; it joins the table only
            ' after the editor is accepted, so a cancel leaves the table untouched.
            Dim row = Table.NewRow()
            If Not RowEditor.Edit(row, "Nuevo registro") Then Return Nothing
            Table.Rows.Add(row)
            If autoSave Then SaveBook()
            Return row
        End Function

        Public Sub EditFocused(ByVal autoSave As Boolean)
            Dim row = FocusedRow()
            If row Is Nothing Then Return
            ' The editor writes straight into the row; saving follows only when the editor was
            ' accepted and autoSave is set.
            If RowEditor.Edit(row, "Editar registro") AndAlso autoSave Then SaveBook()
        End Sub

        Public Sub DeleteFocused(ByVal autoSave As Boolean)
            Dim row = FocusedRow()
            If row Is Nothing Then Return
            If MessageBox.Show("¿Desea eliminar el registro seleccionado?", "Eliminar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            ' Delete only marks the row (an added, never saved row is removed at once); the
            ' database delete happens on the next SaveBook.
            row.Delete()
            If autoSave Then SaveBook()
        End Sub

        ''' <summary>Shows only the rows with a value that contains the text asked for (all rows when empty).</summary>
        Public Sub Search()
            If Table Is Nothing Then Return
            ' InputBox returns "" on Cancel, which, like an empty entry, shows every row again.
            Dim text = Microsoft.VisualBasic.Interaction.InputBox("Texto a buscar:", "Buscar").Trim()
            Dim view As New DataView(Table)
            If text <> "" Then
                ' Makes the text literal inside a LIKE pattern: quotes are doubled and [, * and %
                ' are wrapped in brackets, e.g. "10%" becomes "10[%]".
                Dim lit = text.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
                ' One condition per column, each converted to text and matched against the
                ' pattern, joined with OR; a "]" in a column name is escaped with a backslash
                ' inside its brackets.
                view.RowFilter = String.Join(" OR ", Table.Columns.Cast(Of DataColumn)().Select(
                    Function(c) String.Format("CONVERT([{0}], 'System.String') LIKE '%{1}%'", c.ColumnName.Replace("]", "\]"), lit)))
            End If
            ' The view filters the same table, so edits and saves made while searching still reach
            ' Table.
            Grid.DataSource = view
        End Sub

        ''' <summary>Writes the changes to the book and shows it again.</summary>
        Public Sub SaveBook()
            If m_Data Is Nothing Then Return
            ' Commits the value being edited in the grid before the dataset is written.
            Validate()
            Dim n = m_Data.Update()
            ' Reloads with the same book and filter, which also picks up values set by the
            ' database and clears any search.
            LoadBook(m_Book, m_Filter)
            ' Set after the reload, since LoadBook overwrites the message with the row count.
            Message(String.Format("{0} registros guardados", n))
        End Sub
    End Class

    ''' <summary>The clients' follow-up: the rows of the book of an integrator configuration; each change is saved at once.</summary>
    Public Class CTRL_SeguimientoEmpresas
        Inherits CTRL_BookGrid
        Public Property idConfigIntegrador As Integer
        Public Property Filterbar As Object
        Public Property FollowUpRibbonPageGroup As Object
        Public Property ProcessesRibbonPageGroup As Object
        Public Property ViewBarEditItem As Object
        Public Property ViewRepositoryItemLookUpEdit As Object

        Public Sub LoadControl()
            ' The integrator configuration is read again on each load; only its BookId is used.
            Dim cfg = New CLS_IntegradorConfigBAL().GetEntityObject(idConfigIntegrador)
            If cfg Is Nothing Then Throw New Exception(String.Format("No existe la configuración del integrador {0}.", idConfigIntegrador))
            LoadBook(cfg.BookId, "")
        End Sub
        Public Sub AddClient()
            AddRow(True)
        End Sub
        Public Sub EditClient()
            EditFocused(True)
        End Sub
        Public Sub DeleteClient()
            DeleteFocused(True)
        End Sub
        Public Sub SearchClient()
            Search()
        End Sub
    End Class

    ''' <summary>A dialog with one box per column of a row; OK writes the typed values back.</summary>
    Friend Class RowEditor
        Inherits Form

        Public Shared Function Edit(ByVal row As DataRow, ByVal title As String) As Boolean
            Using f As New RowEditor With {.Text = title, .StartPosition = FormStartPosition.CenterParent, .Size = New Size(520, 480)}
                Dim t As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
                Dim boxes As New Dictionary(Of DataColumn, TextBox)
                For Each c As DataColumn In row.Table.Columns
                    ' Reading a column of a deleted row throws, so such a row shows empty boxes.
                    Dim value = If(row.RowState = DataRowState.Deleted, Nothing, row(c))
                    Dim tb As New TextBox With {.Width = 320, .Text = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString()),
                        .ReadOnly = c.ReadOnly OrElse c.AutoIncrement OrElse c.ColumnName.Equals("NUM_DOC", StringComparison.OrdinalIgnoreCase)}
                    t.Controls.Add(New Label With {.Text = c.ColumnName, .AutoSize = True})
                    t.Controls.Add(tb)
                    boxes(c) = tb
                Next
                Dim ok As New Button With {.Text = "Aceptar", .Dock = DockStyle.Bottom}
                AddHandler ok.Click, Sub()
                                         Try
                                             For Each kv In boxes.Where(Function(x) Not x.Value.ReadOnly)
                                                 Dim s = kv.Value.Text.Trim()
                                                 ' An empty box stores DBNull; otherwise the text is
                                                 ' converted to the column's type with the current
                                                 ' culture, e.g. "12.5" into a Decimal column gives
                                                 ' 12.5.
                                                 row(kv.Key) = If(s = "", DBNull.Value, Convert.ChangeType(s, kv.Key.DataType))
                                             Next
                                             ' Setting DialogResult closes the modal dialog with
                                             ' OK.
                                             f.DialogResult = DialogResult.OK
                                         Catch ex As Exception
                                             ' A value that does not convert shows its error and
                                             ' leaves the dialog open for correction, since
                                             ' DialogResult is not set.
                                             MessageBox.Show(ex.Message, "Dato no válido")
                                         End Try
                                     End Sub
                ' The panel is added before the button so that, with docking in reverse order, the
                ' button takes the bottom edge and the panel fills the rest.
                f.Controls.Add(t)
                f.Controls.Add(ok)
                ' Enter presses OK; closing the window any other way makes Edit return False.
                f.AcceptButton = ok
                Return f.ShowDialog() = DialogResult.OK
            End Using
        End Function
    End Class

End Namespace
