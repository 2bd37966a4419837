' Stand-in for the missing LORVAVEX.PROCNASA framework: general helpers (text limits, SQL quoting, the F4 help list).
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms

Namespace LORVAVEX.PROCNASA
    Public Module Funciones
        ''' <summary>Cuts the text to maxLength characters; when cut, the tail (e.g. "...") takes the last characters.</summary>
        Public Function StringLimit(ByVal text As String, ByVal maxLength As Integer, Optional ByVal tail As String = Nothing) As String
            ' A null text becomes "", so a missing value yields "" instead of an exception, and
            ' any text already within maxLength is returned unchanged.
            text = If(text, "")
            If text.Length <= maxLength Then Return text
            tail = If(tail, "")
            ' When the tail alone would fill or exceed the limit, the tail is dropped and a plain
            ' cut is returned. For example, maxLength 2 with tail "..." gives the first two
            ' characters.
            If tail.Length >= maxLength Then Return text.Substring(0, maxLength)
            ' The result is exactly maxLength long. For example, "ABCDEFGH" with maxLength 6 and
            ' tail "..." keeps 6 - 3 = 3 characters and returns "ABC...".
            Return text.Substring(0, maxLength - tail.Length) & tail
        End Function

        ''' <summary>Doubles single quotes for a T-SQL string literal.</summary>
        Public Function sqlEscape(ByVal text As String) As String
            ' Only single quotes change, so "it's" becomes "it''s". The caller still has to put
            ' the result between quotes in the SQL text.
            Return If(text, "").Replace("'", "''")
        End Function

        ''' <summary>Drops accents and keeps letters, digits and underscores only.</summary>
        Public Function RemoveSpecialCharacters(ByVal text As String) As String
            Dim sb As New StringBuilder()
            ' FormD splits an accented letter into its base letter followed by a combining mark,
            ' so "á" arrives here as "a" plus a mark.
            For Each c In If(text, "").Normalize(NormalizationForm.FormD)
                ' Only characters below code 128 that are letters or digits pass, plus "_".
                ' Combining marks, punctuation and non-Latin letters are dropped, so "Niño-7"
                ' becomes "Nino7".
                If c = "_"c OrElse (c < ChrW(128) AndAlso Char.IsLetterOrDigit(c)) Then sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The folio-quota and service-credential encoding is not part of this build: it stays closed.</summary>
        Public Function Codifica_(ByVal text As String) As String
            ' This throws NotSupportedException for every input, so any caller must expect the
            ' exception.
            Throw New NotSupportedException("Codifica_: la codificación de licencias y folios no está disponible.")
        End Function

        ''' <summary>The product's hidden strings are not decoded in this build.</summary>
        Public Function Decodifica_(ByVal text As String) As String
            ' Like Codifica_, this always throws, whatever text is passed.
            Throw New NotSupportedException("Decodifica_: la decodificación de licencias y folios no está disponible.")
        End Function

        ''' <summary>F4 help: shows the rows of the table (the named columns with their captions) and returns the chosen row, or Nothing.</summary>
        Public Function ayudaF4x_(ByVal table As DataTable, ByVal search As String, ByVal title As String,
                                         ByVal col1 As String, ByVal caption1 As String, ByVal col2 As String, ByVal caption2 As String,
                                         ByVal col3 As String, ByVal caption3 As String, ByVal col4 As String, ByVal caption4 As String) As DataRow
            ' The names and captions are packed as alternating name/caption pairs, which is the
            ' layout ShowHelp walks two entries at a time.
            Return ShowHelp(table, search, title, {col1, caption1, col2, caption2, col3, caption3, col4, caption4})
        End Function

        ''' <summary>F4 help of the CxC screens: like ayudaF4x_ with six columns; fixedOrder keeps the table's own row order.</summary>
        Public Function ayudaF4x__CxC(ByVal table As DataTable, ByVal search As String, ByVal title As String, ByVal fixedOrder As Boolean,
                                             ByVal col1 As String, ByVal caption1 As String, ByVal col2 As String, ByVal caption2 As String,
                                             ByVal col3 As String, ByVal caption3 As String, ByVal col4 As String, ByVal caption4 As String,
                                             ByVal col5 As String, ByVal caption5 As String, ByVal col6 As String, ByVal caption6 As String) As DataRow
            ' The same pairing is used with twelve entries, and fixedOrder is passed on so the
            ' column headers cannot re-sort the rows.
            Return ShowHelp(table, search, title, {col1, caption1, col2, caption2, col3, caption3, col4, caption4, col5, caption5, col6, caption6}, fixedOrder)
        End Function

        ''' <summary>
        ''' Builds a modal picker on the fly: a filter box above a read-only grid bound to a
        ''' DataView of the table. It returns the table row under the grid's current row when the
        ''' user accepts with Enter or a double-click, and Nothing on Escape, on closing the window,
        ''' or when the table is Nothing.
        ''' </summary>
        Private Function ShowHelp(ByVal table As DataTable, ByVal search As String, ByVal title As String, ByVal cols As String(), Optional ByVal fixedOrder As Boolean = False) As DataRow
            If table Is Nothing Then Return Nothing
            ' The DataView lets RowFilter narrow the visible rows without touching the table
            ' itself.
            Dim view As New DataView(table)
            ' KeyPreview routes Enter and Escape to the form's KeyDown first, even while the
            ' filter box has focus.
            Using frm As New Form() With {.Text = title, .Width = 700, .Height = 450, .StartPosition = FormStartPosition.CenterParent, .KeyPreview = True}
                ' The search argument pre-fills the filter box, so the list opens already narrowed
                ' by it.
                Dim filter As New TextBox() With {.Dock = DockStyle.Top, .Text = If(search, "").Trim()}
                Dim grid As New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AutoGenerateColumns = False,
                                                     .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
                Dim shown As New List(Of String)
                ' cols(i) is a column name and cols(i + 1) is its caption. The Length - 2 bound
                ' ignores an odd trailing entry.
                For i = 0 To cols.Length - 2 Step 2
                    ' Empty names and names missing from the table are skipped, so callers can
                    ' pass "" for unused slots. Only the kept names are searched by the filter.
                    If String.IsNullOrEmpty(cols(i)) OrElse Not table.Columns.Contains(cols(i)) Then Continue For
                    shown.Add(cols(i))
                    grid.Columns.Add(New DataGridViewTextBoxColumn() With {.DataPropertyName = cols(i), .HeaderText = cols(i + 1),
                                     .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells, .SortMode = If(fixedOrder, DataGridViewColumnSortMode.NotSortable, DataGridViewColumnSortMode.Automatic)})
                Next
                ' Binding happens after the columns are defined; with AutoGenerateColumns off,
                ' only the listed columns appear.
                grid.DataSource = view
                Dim chosen As DataRow = Nothing
                Dim accept = Sub()
                                 ' Because the grid is bound to a DataView, DataBoundItem is a
                                 ' DataRowView whose Row is the table's own row. Setting
                                 ' DialogResult closes the modal form. When the list is empty
                                 ' there is no current row, and the form stays open.
                                 If grid.CurrentRow IsNot Nothing Then chosen = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row : frm.DialogResult = DialogResult.OK
                             End Sub
                Dim applyFilter = Sub()
                                      ' The typed text is escaped for the RowFilter expression
                                      ' language: quotes are doubled, and "[", "%" and "*" are
                                      ' wrapped in brackets so LIKE matches them literally.
                                      Dim t = filter.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
                                      ' A row stays visible when any shown column, converted to
                                      ' text, contains the typed text. For example, "ab" with
                                      ' columns A and B gives "CONVERT([A], 'System.String') LIKE
                                      ' '%ab%' OR CONVERT([B], 'System.String') LIKE '%ab%'".
                                      ' Empty text clears the filter, and so does having no shown
                                      ' columns, because the Join then gives "".
                                      view.RowFilter = If(t = "", "", String.Join(" OR ", shown.Select(Function(c) String.Format("CONVERT([{0}], 'System.String') LIKE '%{1}%'", c, t))))
                                  End Sub
                AddHandler filter.TextChanged, Sub() applyFilter()
                AddHandler grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then accept()
                AddHandler frm.KeyDown, Sub(s, e)
                                            If e.KeyCode = Keys.Enter Then accept() : e.Handled = True
                                            If e.KeyCode = Keys.Escape Then frm.DialogResult = DialogResult.Cancel
                                        End Sub
                frm.Controls.Add(grid)
                ' The grid is added before the filter, which makes the Top-docked filter claim the
                ' top strip first and leaves the Fill grid the remaining space without overlap.
                frm.Controls.Add(filter)
                ' The filter is applied once here because the initial Text was set before the
                ' TextChanged handler was attached.
                applyFilter()
                ' Only accept sets chosen, so any close other than OK returns Nothing. The Using
                ' disposes the form once ShowDialog returns.
                Return If(frm.ShowDialog() = DialogResult.OK, chosen, Nothing)
            End Using
        End Function
    End Module
End Namespace
