Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Text

''' <summary>
''' Reads fixed invoices with their client, sales-executive and note data, and turns one fixed
''' invoice into a new order with its line items. Each method takes its connection string per call
''' and gets the physical table names from CLS_MAESTRA by book name. It then builds the SQL text and
''' runs it through SqlHelper. GeneratePedido sends one transactional T-SQL batch that reads the
''' folio of block 465 under lock, inserts the order header and its details, and advances the folio.
''' Both methods rethrow errors prefixed with their own name.
''' </summary>
Public Class CLS_FacturasFijasDAL

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns every fixed invoice with NUM_DOC &gt; 0. Each row also carries the client's
    ''' executive code, both executive names and its note. Filtro is appended as raw SQL after the
    ''' base condition, so it must be a valid condition over the joined tables. An empty or Nothing
    ''' filter adds nothing.
    ''' </summary>
    Public Function GetFacturasFijas(Filtro As String, ConnectionString As String) As DataTable
        Dim dtResultados As DataTable = Nothing

        Try
            Dim cwhere As String = ""

            ' Table names come from book names, so the query follows whatever physical tables the
            ' books map to.
            Dim CONS_BLOQ As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim TBL_FacturasFijas = CONS_BLOQ.GetHeaderTableName("eFact_FacturasFijas")
            Dim TBL_Empresas = CONS_BLOQ.GetHeaderTableName("eClient")
            Dim TBL_EjecutivosVentas = CONS_BLOQ.GetHeaderTableName("Ejecutivo Ventas")

            Dim SQLcommand As New StringBuilder

            SQLcommand.AppendFormat("SELECT {0}.*,{1}.cveEjecutivo,db2.EjecutivoVentas as Ejecutivo, {2}.EjecutivoVentas as EjecutivoCliente, dbNotas.NOTA FROM {0} ", TBL_FacturasFijas, TBL_Empresas, TBL_EjecutivosVentas)
            ' The num_doc > 0 condition sits in the join, so an invoice whose only matching client
            ' row has num_doc <= 0 still appears, with nulls for the client columns.
            SQLcommand.AppendFormat("left outer join {0} on {0}.num_doc = {1}.idEmpresa and {0}.num_doc > 0 ", TBL_Empresas, TBL_FacturasFijas)
            SQLcommand.AppendFormat("left outer join {0} on {0}.cveEjecutivo = {1}.cveEjecutivo and {0}.num_doc > 0 ", TBL_EjecutivosVentas, TBL_Empresas)
            ' The executive table is joined twice: through the client's cveEjecutivo
            ' (EjecutivoCliente) and, as db2, through the invoice's quienvende (Ejecutivo).
            SQLcommand.AppendFormat("left outer join {0} as db2 on db2.cveEjecutivo = {1}.quienvende and db2.num_doc > 0 ", TBL_EjecutivosVentas, TBL_FacturasFijas)
            ' dbNotas holds notes for many tables, so both num_doc and tabname must match.
            SQLcommand.AppendFormat("left outer join {0} on {0}.num_doc = {1}.num_doc and {0}.tabname = '{1}' ", "dbNotas", TBL_FacturasFijas)
            SQLcommand.AppendFormat("where {0}.NUM_DOC > 0 ", TBL_FacturasFijas)

            If Not String.IsNullOrEmpty(Filtro) Then
                If Filtro IsNot Nothing Then
                    ' With Filtro "x = 1" the text ends "where T.NUM_DOC > 0 And", then a line
                    ' break, then "x = 1".
                    SQLcommand.AppendLine("And ")
                    SQLcommand.AppendFormat("{0}", Filtro)
                End If
            End If

            dtResultados = SqlHelper.ExecuteDatatable(SQLcommand.ToString(), ConnectionString)

        Catch ex As Exception
            Throw New Exception(String.Format("GetFacturasFijas: {0}", ex.Message))
        End Try

        Return dtResultados
    End Function

    ''' <summary>
    ''' Copies fixed invoice IDFacturaFija into a new order header and its details. Returns the
    ''' folio used as the order's NUM_DOC, or 0 when the scalar result does not parse.
    ''' </summary>
    Public Function GeneratePedido(IDFacturaFija As Integer, ConnectionString As String) As Integer
        Dim iPEDNumDoc As Integer = 0
        Try
            Dim CONS_BLOQ As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim TBL_FacturasFijas = CONS_BLOQ.GetHeaderTableName("eFact_FacturasFijas")
            Dim TBL_partidasFijas = CONS_BLOQ.GetDetailTableName("eFact_FacturasFijas")
            Dim TBL_Pedidos = CONS_BLOQ.GetHeaderTableName("Pedido")
            Dim TBL_PartidasPedidos = CONS_BLOQ.GetDetailTableName("Pedido")
            ' Single quotes are doubled because the initials are embedded in SQL string literals
            ' below.
            Dim INI_Usuario As String = Replace([GLOBAL].gUsuario.Iniciales, "'", "''")


            Dim SqlCommand As New StringBuilder
            SqlCommand.AppendLine("BEGIN TRY ")
            SqlCommand.AppendLine("  BEGIN TRAN GPEDIDO ")
            SqlCommand.AppendLine("      DECLARE @FOL_ACT AS INT;")
            ' UPDLOCK with HOLDLOCK keeps the folio row locked until commit, so concurrent calls
            ' cannot take the same folio before the increment below.
            SqlCommand.AppendLine("      SELECT @FOL_ACT = FOL_ACT FROM dbCONF_BLOQ WITH (UPDLOCK, HOLDLOCK) WHERE CVE_BLOQ = 465;")

            SqlCommand.AppendFormat("      INSERT INTO {0}", TBL_Pedidos)
            SqlCommand.AppendLine("      (CVE_BLOQ,NUM_DOC,FHA_ALTA, USUARIO, CONT_ENC,")
            SqlCommand.AppendLine("      RazonSocial, ResponsableVent, IdCliente, Equipo, FechaInicio, ")
            SqlCommand.AppendLine("      Notas, ValordeOperacio, FormasdePago, TOT_Precio, RFC, Sucursal,")
            SqlCommand.AppendLine("      Estatus, ValorPedido, NombreComercial,eMailaCobrar,TelefonoaCobrar,TipoPedido)")
            ' TOP 1 keeps a single header even when the RFC join matches several clients.
            SqlCommand.AppendLine("      Select TOP 1 ")
            SqlCommand.AppendFormat("    465,@FOL_ACT,GETDATE(),'{0}',1,", INI_Usuario)
            SqlCommand.AppendLine("      ISNULL(f.RazonSocial,e.RazonSocial), f.quienvende, e.NUM_DOC, f.equipo, f.fechainstala,")
            SqlCommand.AppendLine("      f.Observaciones9, CONCAT(f.TOT_Importe,' MAS IVA'),FormadePago ,TOT_Importe,f.RFC, f.ExpedidoEn,")
            SqlCommand.AppendLine("      'PENDIENTE DE PAGO', f.TOT_Importe, ISNULL(f.RazonSocial,e.RazonSocial),")
            SqlCommand.AppendLine("      Case WHEN CHARINDEX(';',ISNULL(f.Email,e.Email)) = 0 THEN ISNULL(f.Email,e.Email) ")
            ' Keeps only the first address. For "a@x;b@y", CHARINDEX is 4 and SUBSTRING(...,0,4)
            ' yields "a@x".
            SqlCommand.AppendLine("      Else SUBSTRING(ISNULL(f.Email,e.Email),0,CHARINDEX(';',ISNULL(f.Email,e.Email))) END,")
            SqlCommand.AppendLine("      ISNULL(e.Telefono,e.Telefono2),'RENOVACION'")
            SqlCommand.AppendFormat("      FROM {0} As f ", TBL_FacturasFijas)
            SqlCommand.AppendLine("      LEFT JOIN eclient As e On f.RFC=e.RFC ")
            SqlCommand.AppendFormat("    WHERE f.NUM_DOC={0};", IDFacturaFija)

            SqlCommand.AppendLine("      Declare @INS_CVEENC AS FLOAT")
            ' The header's identity is captured right after its insert, so the detail rows can
            ' link to it through CVE_ENC.
            SqlCommand.AppendLine("      Select @INS_CVEENC = @@IDENTITY")
            SqlCommand.AppendFormat("      INSERT INTO {0}", TBL_PartidasPedidos)
            SqlCommand.AppendLine("      (CVE_BLOQ, CVE_ENC, NUM_DOC, FHA_ALTA, USUARIO, CONT_DET,")
            SqlCommand.AppendLine("      Clave, DefinicionDetal, Precio, Medida, Cantidad, preciounitario)")
            SqlCommand.AppendLine("      Select ")
            SqlCommand.AppendFormat("    465,@INS_CVEENC,@FOL_ACT, GETDATE(),'{0}', 1,", INI_Usuario)
            SqlCommand.AppendLine("      ClaveProducto, Descripcion, Importe, Medida, Cantidad, ValorUnitario")
            ' Every detail row of the fixed invoice is copied with the same folio as the order
            ' header.
            SqlCommand.AppendFormat("    FROM {0} As f WHERE NUM_DOC={1};", TBL_partidasFijas, IDFacturaFija)

            SqlCommand.AppendLine("      UPDATE dbCONF_BLOQ Set FOL_ACT = @FOL_ACT + 1 WHERE CVE_BLOQ =465;")
            ' The folio read before the increment is the batch's scalar result, which is the
            ' NUM_DOC given to the new order.
            SqlCommand.AppendLine("      Select @FOL_ACT;")
            SqlCommand.AppendLine("      COMMIT TRAN GPEDIDO;")
            SqlCommand.AppendLine("  END TRY")
            ' Any error rolls back all three writes and is re-raised at severity 16, so
            ' ExecuteScalar throws and the error is wrapped below.
            SqlCommand.AppendLine("BEGIN CATCH")
            SqlCommand.AppendLine("  ROLLBACK TRAN GPEDIDO;")
            SqlCommand.AppendLine("  DECLARE @ERRORMESSAGE NVARCHAR(4000) = ERROR_MESSAGE();")
            SqlCommand.AppendLine("  RAISERROR(@ERRORMESSAGE, 16, 1);")
            SqlCommand.AppendLine("END CATCH")

            Dim obj = SqlHelper.ExecuteScalar(SqlCommand.ToString, ConnectionString)

            Dim intResult As Integer = 0
            Dim intValue As String = CStr(obj)
            Dim shortNumber As Integer = intResult
            ' If obj is Nothing or not numeric, TryParse sets shortNumber to 0, and 0 is returned.
            Integer.TryParse(intValue, shortNumber)
            intResult = shortNumber

            iPEDNumDoc = intResult

        Catch ex As Exception
            Throw New Exception(String.Format("GeneratePedido: {0}", ex.Message))
        End Try
        Return iPEDNumDoc
    End Function


End Class
