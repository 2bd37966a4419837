' The constructor that Sinf's start and the main window call, and the
' shared routines that Sinf's forms call.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace Classes
    Partial Public Class CLS_MenuOption
        Inherits BaseMenuOptions

        Public Sub New(ByVal optionKeys As String)
            MyBase.New(optionKeys)
        End Sub

        Private Shared ReadOnly Property Cnn As String
            Get
                Return [GLOBAL].CONFIG.SystemConnectionString
            End Get
        End Property

        ''' <summary>Runs SQL with @p0, @p1… bound to args; returns the rows (empty table for a command).</summary>
        Friend Shared Function Consulta(ByVal sql As String, ParamArray args() As Object) As DataTable
            ' Each call opens its own connection, which the Using block closes, and binds args(i)
            ' as @p{i}, so a null argument is sent as DBNull. A command with no result set, such
            ' as ALTER or UPDATE, loads an empty table.
            Using cn As New SqlConnection(Cnn), cmd As New SqlCommand(sql, cn)
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
                Next
                Dim dt As New DataTable
                cn.Open()
                Using rd = cmd.ExecuteReader()
                    dt.Load(rd)
                End Using
                Return dt
            End Using
        End Function

        ''' <summary>
        ''' Fills the auxiliary level columns of the chart of accounts: for every account, NivelN holds
        ''' the key and TextoNivelN the name of its ancestor at depth N (1 = root, up to 8).
        ''' </summary>
        Public Shared Function ExecuteFillLevelColumns(ByVal silencioso As Boolean) As Boolean
            Try
                Dim tabla = New CLS_Book().GetBook("eCuentaContable")?.HeaderTableName
                If String.IsNullOrEmpty(tabla) Then Throw New Exception("No existe el book: [eCuentaContable].")
                ' The rows are read before any column is added, so the Contains checks below see
                ' the table as it was before this run.
                Dim dt = Consulta(String.Format("SELECT * FROM [{0}] WHERE num_doc > 0", tabla))
                For n = 1 To 8
                    If Not dt.Columns.Contains("Nivel" & n) Then Consulta(String.Format("ALTER TABLE [{0}] ADD Nivel{1} NVARCHAR(50) NULL", tabla, n))
                    If Not dt.Columns.Contains("TextoNivel" & n) Then Consulta(String.Format("ALTER TABLE [{0}] ADD TextoNivel{1} NVARCHAR(200) NULL", tabla, n))
                Next
                ' Keys are trimmed, and when two rows share a key only the first is used as a
                ' parent.
                Dim porClave = dt.Rows.Cast(Of DataRow)().GroupBy(Function(r) r("CveCtaContable").ToString.Trim).ToDictionary(Function(g) g.Key, Function(g) g.First())
                For Each r As DataRow In dt.Rows
                    Dim cadena As New List(Of DataRow)
                    Dim actual = r
                    ' The walk goes up through CveCuentaPadre and inserts each row at the front,
                    ' so the top ancestor ends at index 0. It stops at a blank or unknown parent,
                    ' at 8 rows, or when a row repeats in a cycle. For example, C under B under A
                    ' gives [A, B, C]. With more than 8 levels, only the account and its 7 nearest
                    ' ancestors are kept.
                    While actual IsNot Nothing AndAlso cadena.Count < 8 AndAlso Not cadena.Contains(actual)
                        cadena.Insert(0, actual)
                        Dim padre = actual("CveCuentaPadre").ToString.Trim
                        actual = If(padre <> "" AndAlso porClave.ContainsKey(padre), porClave(padre), Nothing)
                    End While
                    Dim sets As New List(Of String)
                    Dim args As New List(Of Object)
                    For n = 1 To 8
                        ' Level n binds @p(2n-2) and @p(2n-1). Level 1 uses @p0 and @p1, level 8
                        ' uses @p14 and @p15, and num_doc becomes @p16.
                        sets.Add(String.Format("Nivel{0} = @p{1}, TextoNivel{0} = @p{2}", n, args.Count, args.Count + 1))
                        ' Levels deeper than the chain are written as empty strings, not NULL.
                        args.Add(If(n <= cadena.Count, cadena(n - 1)("CveCtaContable").ToString.Trim, ""))
                        args.Add(If(n <= cadena.Count, cadena(n - 1)("Descripcion").ToString.Trim, ""))
                    Next
                    args.Add(r("num_doc"))
                    Consulta(String.Format("UPDATE [{0}] SET {1} WHERE num_doc = @p{2}", tabla, String.Join(", ", sets), args.Count - 1), args.ToArray())
                Next
                If Not silencioso Then MessageBox.Show("Columnas de nivel actualizadas: " & dt.Rows.Count & " cuentas.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            Catch ex As Exception
                ' Each UPDATE runs on its own connection, so rows updated before a failure keep
                ' their new values. In silent mode the only signal of failure is the False result.
                If Not silencioso Then MessageBox.Show("ExecuteFillLevelColumns: " & ex.Message)
                Return False
            End Try
        End Function

        Public Shared Sub Execute_PolizaApertura()
            Using frm As New frmPolizaApertura()
                frm.ShowDialog()
            End Using
        End Sub

        Public Shared Sub Execute_IntefaseDalvatixPolizas_Pend_Cont()
            ' The flag is set in the initializer, so it already holds when the dialog opens.
            Using frm As New frmIntrfsDalvatixPolizas With {.lPend_Conta_Mostrar = True}
                frm.ShowDialog()
            End Using
        End Sub

        Public Shared Function Execute_CuentaContable_ClientesProductosProveed(ByVal TipoAlta As String) As Boolean
            Try
                Using frm As New frmClientesCtaAltaAutomatica()
                    frm.TipoDeAlta = TipoAlta
                    frm.ShowDialog()
                End Using
                ' The result is True whenever the dialog closes without an exception, whatever the
                ' user did in it.
                Return True
            Catch ex As Exception
                MessageBox.Show("Execute_CuentaContable_ClientesProductos: " & ex.Message)
            End Try
            Return False
        End Function
    End Class
End Namespace
