' The plain frame of the Sinf screens written here from their
' callers: a row of editors and buttons on top, a grid with the data, a status line below.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid

Public Class frmSinfProceso
    Inherits XtraForm

    Protected ReadOnly Grid As New GridControl With {.Dock = DockStyle.Fill}
    Protected ReadOnly View As New Views.Grid.GridView
    Protected ReadOnly Barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(4)}
    Protected ReadOnly Estado As New Label With {.Dock = DockStyle.Bottom, .Height = 20}

    Public Sub New()
        Me.New("")
    End Sub

    Public Sub New(ByVal titulo As String)
        Text = titulo
        Size = New Size(1000, 600)
        StartPosition = FormStartPosition.CenterScreen
        Grid.MainView = View
        ' The Fill grid is added first. Docking is laid out in reverse order, so the bar and the
        ' status line claim their edges and the grid takes the rest.
        Controls.Add(Grid)
        Controls.Add(Barra)
        Controls.Add(Estado)
    End Sub

    ''' <summary>
    ''' Any exception from an action is shown as a warning prefixed with the button text, and the
    ''' Finally block always resets the wait cursor. Screen code therefore reports validation
    ''' failures by throwing. Buttons line up in the bar in the order they are added.
    ''' </summary>
    Protected Function AgregaBoton(ByVal texto As String, ByVal accion As Action) As SimpleButton
        Dim b As New SimpleButton With {.Text = texto, .AutoSize = True}
        AddHandler b.Click, Sub()
                                Try
                                    Cursor = Cursors.WaitCursor
                                    accion()
                                Catch ex As Exception
                                    MessageBox.Show(String.Format("{0}: {1}", texto, ex.Message), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Finally
                                    Cursor = Cursors.Default
                                End Try
                            End Sub
        Barra.Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' Each call adds a caption and then the control. Subclass field initializers run before their
    ''' constructor bodies, so editors sit ahead of the buttons.
    ''' </summary>
    Protected Function AgregaEditor(Of T As {Control, New})(ByVal etiqueta As String, Optional ByVal ancho As Integer = 120) As T
        Barra.Controls.Add(New Label With {.Text = etiqueta, .AutoSize = True, .Margin = New Padding(3, 8, 0, 0)})
        Dim c As New T With {.Width = ancho}
        Barra.Controls.Add(c)
        Return c
    End Function

    ''' <summary>
    ''' Columns are regenerated for every new table, and a Nothing table shows "0 registros".
    ''' </summary>
    Protected Sub Muestra(ByVal dt As DataTable)
        Grid.DataSource = dt
        View.PopulateColumns()
        View.BestFitColumns()
        Estado.Text = String.Format("{0} registros", If(dt Is Nothing, 0, dt.Rows.Count))
    End Sub

    ''' <summary>
    ''' Nothing when the grid is unbound or bound to anything other than a DataTable.
    ''' </summary>
    Protected ReadOnly Property Tabla As DataTable
        Get
            Return TryCast(Grid.DataSource, DataTable)
        End Get
    End Property

    Protected Function EligeArchivo(ByVal filtro As String, Optional ByVal carpeta As String = "") As String
        Using d As New OpenFileDialog With {.Filter = filtro, .InitialDirectory = carpeta}
            If d.ShowDialog(Me) = DialogResult.OK Then Return d.FileName
        End Using
        Return ""
    End Function

    ''' <summary>Reads an Excel sheet or a delimited text file (tab, | , ; or comma) into a table; the first row names the columns.</summary>
    Protected Shared Function LeeArchivo(ByVal archivo As String) As DataTable
        Dim ext = IO.Path.GetExtension(archivo).ToLowerInvariant()
        If ext = ".xls" OrElse ext = ".xlsx" Then
            Dim ds = LORVAVEX.PROCNASA.BusinessLayer.CLS_Excel.GetExcelData(archivo)
            Return If(ds IsNot Nothing AndAlso ds.Tables.Count > 0, ds.Tables(0), New DataTable)
        End If
        Dim dt As New DataTable
        Dim lineas = IO.File.ReadAllLines(archivo).Where(Function(l) l.Trim <> "").ToArray()
        If lineas.Length = 0 Then Return dt
        ' The first of tab, |, ; and comma found in the header line wins, with comma as the
        ' fallback: "cta;importe,ref" splits on ;.
        Dim sep = {vbTab(0), "|"c, ";"c, ","c}.First(Function(c) lineas(0).Contains(c) OrElse c = ","c)
        For Each h In lineas(0).Split(sep)
            Dim nombre = h.Trim
            Dim n = 1
            ' Empty and repeated headers get a counter: "cta,,cta" gives cta, 1 and cta1.
            While dt.Columns.Contains(nombre) OrElse nombre = ""
                nombre = h.Trim & n : n += 1
            End While
            dt.Columns.Add(nombre)
        Next
        For Each l In lineas.Skip(1)
            Dim v = l.Split(sep)
            ' Fields beyond the header are dropped, short lines leave their last columns null, and
            ' every value is a trimmed string.
            dt.Rows.Add(v.Take(dt.Columns.Count).Select(Function(x) CObj(x.Trim)).ToArray())
        Next
        Return dt
    End Function
End Class
