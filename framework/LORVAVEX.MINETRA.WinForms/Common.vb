' Stand-in for LORVAVEX.MINETRA.WinForms (the program's missing forms framework), written from its callers:
' the menu options' base, the grid's check-mark selection and the grid layout store.
Imports DevExpress.XtraGrid.Views.Grid

Namespace Common

    ''' <summary>Base of the menu dispatchers: the option's key, its parameters and the calling form.</summary>
    Public Class BaseMenuOptions
        ''' <summary>
        ''' Key of the option this object was built for; the default PerformOption puts it in its
        ''' message.
        ''' </summary>
        Public Property OptionKeys As String = ""
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so dispatchers can read it or add to it
        ''' without a check.
        ''' </summary>
        Public Property ParameterList As New List(Of String)
        Public Property ParentForm As Form

        Public Sub New()
        End Sub
        Public Sub New(ByVal optionKeys As String)
            Me.OptionKeys = optionKeys
        End Sub

        ''' <summary>Runs the option; each dispatcher overrides it.</summary>
        Public Overridable Sub PerformOption()
            ' Reached only when a dispatcher does not override PerformOption, so an unhandled key
            ' is reported to the user by its key instead of doing nothing.
            MessageBox.Show(String.Format("La opción {0} no existe.", OptionKeys))
        End Sub
    End Class

    ''' <summary>A check box column at the head of a grid; the checked rows are the selection.</summary>
    Public Class GridCheckMarksSelection
        Private Const ColumnName As String = "CheckMarkSelection"
        ''' <summary>
        ''' Holds the bound row objects of the checked rows in the order they were checked;
        ''' GetSelectedRow indexes into this list.
        ''' </summary>
        Private ReadOnly m_Selected As New List(Of Object)
        Private ReadOnly m_Grid As DataGridView
        Public ReadOnly Property View As GridView

        Public Sub New(ByVal view As GridView)
            Me.View = view
            ' The check boxes live in a DataGridView found among the grid control's child
            ' controls; when there is none, the constructor stops here and attaches no handlers.
            m_Grid = view.GridControl?.Controls.OfType(Of DataGridView)().FirstOrDefault()
            If m_Grid Is Nothing Then Return
            ' Binding a new data source rebuilds the rows, so the column and the check states are
            ' applied again after every binding.
            AddHandler m_Grid.DataBindingComplete, Sub() ShowColumn()
            AddHandler m_Grid.CellContentClick, AddressOf OnCellClick
            ShowColumn()
        End Sub

        Public ReadOnly Property SelectedCount As Integer
            Get
                Return m_Selected.Count
            End Get
        End Property

        Public Function GetSelectedRow(ByVal index As Integer) As Object
            ' index runs from 0 to SelectedCount - 1 in check order; an index outside that range
            ' raises the list's ArgumentOutOfRangeException.
            Return m_Selected(index)
        End Function

        Public Sub ClearSelection()
            ' Only the list is cleared; ShowColumn then redraws every box as unchecked.
            m_Selected.Clear()
            ShowColumn()
        End Sub

        ''' <summary>
        ''' A DataRowView is replaced by its DataRow, so the same data row reached through two
        ''' different views counts as one selection; any other object is its own key.
        ''' </summary>
        Private Shared Function Key(ByVal row As Object) As Object
            Dim drv = TryCast(row, DataRowView)
            Return If(drv IsNot Nothing, drv.Row, row)
        End Function

        Private Function IndexOf(ByVal row As Object) As Integer
            Dim k = Key(row)
            ' Compared by reference with Is, not by value, so two rows with equal contents stay
            ' distinct.
            Return m_Selected.FindIndex(Function(x) Key(x) Is k)
        End Function

        Private Sub ShowColumn()
            ' The column is inserted at position 0 only once; later calls find it by name and only
            ' refresh the check values.
            If Not m_Grid.Columns.Contains(ColumnName) Then
                m_Grid.Columns.Insert(0, New DataGridViewCheckBoxColumn With {.Name = ColumnName, .HeaderText = "", .Width = 24, .ReadOnly = True, .AutoSizeMode = DataGridViewAutoSizeColumnMode.None})
            End If
            For Each r As DataGridViewRow In m_Grid.Rows
                r.Cells(ColumnName).Value = IndexOf(View.GetRow(r.Index)) >= 0
            Next
        End Sub

        Private Sub OnCellClick(sender As Object, e As DataGridViewCellEventArgs)
            ' Clicks on headers (row index -1) and on any other column are ignored.
            If e.RowIndex < 0 OrElse m_Grid.Columns(e.ColumnIndex).Name <> ColumnName Then Return
            Dim row = View.GetRow(e.RowIndex)
            Dim i = IndexOf(row)
            If i >= 0 Then m_Selected.RemoveAt(i) Else m_Selected.Add(row)
            ' i < 0 means the row was just added, so the box shows checked; otherwise it was just
            ' removed and shows unchecked.
            m_Grid.Rows(e.RowIndex).Cells(ColumnName).Value = i < 0
        End Sub
    End Class

    ''' <summary>The same check-mark selection under its other name.</summary>
    Public Class GridCheckBoxRowSelector
        Inherits GridCheckMarksSelection
        Public Sub New(ByVal view As GridView)
            MyBase.New(view)
        End Sub
    End Class

End Namespace

Namespace Common.Classes

    ''' <summary>Keeps a grid's column layout (order, visibility, width) per user in an XML file.</summary>
    Public Class CLS_xtraGridControl

        Public Shared Function GetLayoutName(ByVal formName As String, ByVal suffix As Object) As String
            ' Example: ("frmClientes", 2) gives "frmClientes_2"; a Nothing suffix gives
            ' "frmClientes" alone.
            Return formName & If(suffix Is Nothing, "", "_" & suffix.ToString())
        End Function

        Private Shared Function LayoutFile(ByVal layoutName As String) As String
            ' Per-user folder under the roaming application data folder; CreateDirectory does
            ' nothing when the folder already exists.
            Dim dir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Minetra", "Layouts")
            IO.Directory.CreateDirectory(dir)
            ' Every character not allowed in a file name becomes "_", e.g. "a\b" gives "a_b.xml".
            Return IO.Path.Combine(dir, String.Join("_", layoutName.Split(IO.Path.GetInvalidFileNameChars())) & ".xml")
        End Function

        Public Sub SaveDevexpressLayout(ByVal layoutName As String, ByVal view As GridView)
            ' One Column element per column, hidden or not; VisibleIndex carries both order and
            ' visibility, since DevExpress gives hidden columns a negative index.
            Dim doc As New XElement("Layout", view.Columns.Select(Function(c) New XElement("Column",
                New XAttribute("FieldName", c.FieldName), New XAttribute("VisibleIndex", c.VisibleIndex), New XAttribute("Width", c.Width))))
            doc.Save(LayoutFile(layoutName))
        End Sub

        Public Sub RestoreDevexpressLayout(ByVal layoutName As String, ByVal view As GridView)
            Dim file = LayoutFile(layoutName)
            ' With no saved file the view keeps its current layout.
            If Not IO.File.Exists(file) Then Return
            For Each el In XElement.Load(file).Elements("Column")
                Dim col = view.Columns.ColumnByFieldName(CStr(el.@FieldName))
                ' Columns saved earlier but no longer in the view are skipped, and columns missing
                ' from the file keep their current settings.
                If col Is Nothing Then Continue For
                col.Width = CInt(el.@Width)
                col.VisibleIndex = CInt(el.@VisibleIndex)
            Next
        End Sub
    End Class

End Namespace
