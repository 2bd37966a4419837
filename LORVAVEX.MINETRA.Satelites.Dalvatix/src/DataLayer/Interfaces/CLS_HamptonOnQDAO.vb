Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Interfaces
Namespace DataLayer.Interfaces
    ''' <summary>
    ''' Reads the interface settings and product list from the header and detail tables registered
    ''' for the HamptonOnQCfg book.
    ''' </summary>
    Public Class CLS_HamptonOnQDAO
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Book name passed to the master-table lookup, which returns the actual header and detail
        ''' table names this class queries.
        ''' </summary>
        Public Const BookName As String = "HamptonOnQCfg"
        ''' <summary>
        ''' Nothing is set up here; every method creates its own table lookup from
        ''' Me.ConnectionString at call time.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Starts from a new info object, so any field whose column is null, or all fields when no
        ''' header row exists, keeps that object's own default.
        ''' </summary>
        Public Function HamptonOnQConfiguration() As CLS_HamptonOnQInfo
            'es la ruta por defecto
            Return HamptonOnQConfiguration(New CLS_HamptonOnQInfo)
        End Function

        ''' <summary>
        ''' Only fills fields whose columns are non-null; with no matching row the passed object is
        ''' returned as it came, apart from Detalle.
        ''' </summary>
        Public Function HamptonOnQConfiguration(ByVal HamptonOnQConfigurationInfo As CLS_HamptonOnQInfo) As CLS_HamptonOnQInfo
            Dim mSQLCmd As String = ""
            Try
                ' The master lookup uses this object's connection string, so the table names come
                ' from the same database that the header query below runs against.
                Dim mMaestraDAO As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim mtablaencabezado As String = mMaestraDAO.GetHeaderTableName(BookName)
                ' When the name is empty, the call stops here before any query runs, and the Catch
                ' passes the exception on to the caller.
                If String.IsNullOrEmpty(mtablaencabezado) Then
                    Throw New Exception("No existe book eFact_GralConfig...")
                Else
                    ' With several rows having num_doc > 0, SQL Server does not guarantee which
                    ' one "top 1" returns without an ORDER BY.
                    mSQLCmd = String.Format("select top 1 * from {0} where (num_doc>0);", mtablaencabezado)
                    ' This goes through SqlHelper directly with this object's connection string,
                    ' while the detail methods use the inherited ExecuteDatatable.
                    Dim mTabla As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(mSQLCmd, Me.ConnectionString)
                    ' A table of Nothing or one with zero rows skips every assignment, so the
                    ' passed object keeps its incoming values.
                    If mTabla IsNot Nothing AndAlso mTabla.Rows.Count > 0 Then
                        Dim mRow As DataRow = mTabla.Rows(0)
                        With HamptonOnQConfigurationInfo
                            ' When a column is null, the property is left untouched rather than
                            ' cleared. A caller that passes a pre-filled object therefore keeps
                            ' its earlier directory values.
                            If Not IsDBNull(mRow("DirectorioDeEntrada")) Then .DirectorioDeEntrada = mRow("DirectorioDeEntrada")
                            If Not IsDBNull(mRow("DirectorioDeSalida")) Then .DirectorioDeSalida = mRow("DirectorioDeSalida")
                            ' These two columns are assigned without a null check, so they must
                            ' hold a value.
                            .IVA = mRow("IVAPorcentaje")
                            ' Both percentages are taken as stored, with no scaling. The target
                            ' property's type decides how the column value is converted.
                            .ISH = mRow("ISHPorcentaje")
                            If Not IsDBNull(mRow("Serie")) Then .Serie = mRow("Serie")
                            ' Each flag is True only when the column equals 1; any other value
                            ' gives False.
                            If Not IsDBNull(mRow("PreFactPorUser")) AndAlso mRow("PreFactPorUser") = 1 Then
                                .PreFactPorUser = True
                            Else
                                .PreFactPorUser = False
                            End If
                            If Not IsDBNull(mRow("TipoInterfaz")) Then .TipoInterfaz = mRow("TipoInterfaz")
                            ' The column name differs from the property it sets. It follows the
                            ' same rule as PreFactPorUser: a stored 2 or a null both give False.
                            If Not IsDBNull(mRow("FacturaMasDeUnaRazon")) AndAlso mRow("FacturaMasDeUnaRazon") = 1 Then
                                .FacturaMasDeUnaRazonSocial = True
                            Else
                                .FacturaMasDeUnaRazonSocial = False
                            End If

                            ' The remaining columns are copied one to one when non-null, through
                            ' implicit conversion to each property's type.
                            If Not IsDBNull(mRow("TipoBusqueda")) Then .TipoBusqueda = mRow("TipoBusqueda")
                            If Not IsDBNull(mRow("RFCPublicoGral")) Then .RFCPublicoGral = mRow("RFCPublicoGral")
                            If Not IsDBNull(mRow("SeriePublicoGral")) Then .SeriePublicoGral = mRow("SeriePublicoGral")
                            If Not IsDBNull(mRow("SerieCXC")) Then .SerieCXC = mRow("SerieCXC")
                            If Not IsDBNull(mRow("SerieBoletos")) Then .SerieBoletos = mRow("SerieBoletos")
                            If Not IsDBNull(mRow("SerieConsumos")) Then .SerieConsumos = mRow("SerieConsumos")
                            If Not IsDBNull(mRow("HoraGeneraFG")) Then .HoraGeneraFG = mRow("HoraGeneraFG")
                            If Not IsDBNull(mRow("CorreoFG")) Then .CorreoFG = mRow("CorreoFG")
                            If Not IsDBNull(mRow("ServidorTCA")) Then .ServidorTCA = mRow("ServidorTCA")
                            If Not IsDBNull(mRow("UsuarioTCA")) Then .UsuarioTCA = mRow("UsuarioTCA")
                            If Not IsDBNull(mRow("PassTCA")) Then .PassTCA = mRow("PassTCA")
                            If Not IsDBNull(mRow("dbTCA")) Then .dbTCA = mRow("dbTCA")
                            If Not IsDBNull(mRow("AgruparDetalle")) Then .AgruparDetalle = mRow("AgruparDetalle")
                            If Not IsDBNull(mRow("EditarDetalle")) Then .EditarDetalle = mRow("EditarDetalle")
                            If Not IsDBNull(mRow("ImprimirFactura")) Then .ImprimirFactura = mRow("ImprimirFactura")
                        End With

                    End If
                End If
                ' The product list is loaded even when the header table returned no row.
                HamptonOnQConfigurationInfo.Detalle = HamptonOnQConfigurationDetails()
                ' The same instance that came in is returned, so the caller's object is changed in
                ' place as well.
                Return HamptonOnQConfigurationInfo
            Catch ex As Exception
                ' Any failure reaches the caller, including a missing table name or a column
                ' absent from the header row.
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns one entry per detail row with num_doc &gt; 0, or an empty list when there are
        ''' none.
        ''' </summary>
        Public Function HamptonOnQConfigurationDetails() As List(Of CLS_HamptomOnQDetalleInfo)
            Dim mSQLCmd As String = ""

            Try
                Dim mMaestraDAO As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                ' The detail table is resolved from the same book, so header and detail always
                ' belong to one configuration book.
                Dim mtablaDetalle As String = mMaestraDAO.GetDetailTableName(BookName)
                If String.IsNullOrEmpty(mtablaDetalle) Then
                    Throw New Exception("No existe book eFact_GralConfig...")
                Else
                    mSQLCmd = String.Format("select * from {0} where (num_doc>0);", mtablaDetalle)
                    ' The num_doc filter matches the header query, so only numbered rows become
                    ' products.
                    Dim mTabla As DataTable = ExecuteDatatable(mSQLCmd, Nothing, Nothing)
                    Dim mlist As New List(Of CLS_HamptomOnQDetalleInfo)
                    ' When no rows come back, the result is an empty list rather than Nothing, so
                    ' callers can loop over Detalle without a null check.
                    If mTabla IsNot Nothing AndAlso mTabla.Rows.Count > 0 Then
                        For Each mRow As DataRow In mTabla.Rows
                            Dim newCFDconf As New CLS_HamptomOnQDetalleInfo
                            Dim mRowD As DataRow = mRow
                            ' Both columns are read without a null check, so each detail row must
                            ' hold a product key and a description.
                            newCFDconf.ClaveProducto = mRowD("ClaveProducto")
                            newCFDconf.Descripcion = mRowD("Descripcion")

                            mlist.Add(newCFDconf)
                        Next
                    End If
                    Return mlist
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Same query as HamptonOnQConfigurationDetails, returned as the raw table.
        ''' </summary>
        Public Function HamptonOnQConfigurationDetailsTable() As DataTable
            Dim mSQLCmd As String = ""
            Try
                Dim mMaestraDAO As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim mtablaDetalle As String = mMaestraDAO.GetDetailTableName(BookName)
                If String.IsNullOrEmpty(mtablaDetalle) Then
                    Throw New Exception("No existe book eFact_GralConfig...")
                Else
                    ' The query is identical to the one in HamptonOnQConfigurationDetails. A
                    ' change to one filter should be mirrored in the other so that list and table
                    ' agree.
                    mSQLCmd = String.Format("select * from {0} where (num_doc>0);", mtablaDetalle)
                    Dim mTabla As DataTable = ExecuteDatatable(mSQLCmd, Nothing, Nothing)

                    ' There is no row check here, so the caller receives whatever ExecuteDatatable
                    ' returned, including an empty table.
                    Return mTabla
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Returns the num_doc of a header row with num_doc &gt; 0, or 0 when none exists. The
        ''' table name is resolved through this object's connection, but the query runs on the
        ''' system connection.
        ''' </summary>
        Public Function GetDocumentId() As Integer
            Try
                Dim mMaestraDAO As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim mtableName As String = mMaestraDAO.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(mtableName) Then
                    Dim msqlcmd As New Text.StringBuilder
                    ' The T-SQL IF EXISTS/ELSE always yields one scalar. If a numbered row exists,
                    ' its num_doc comes back (without an ORDER BY, which one is not fixed).
                    ' Otherwise the ELSE branch returns 0.
                    msqlcmd.AppendLine(String.Format("if exists(select top 1 num_doc from {0} where num_Doc > 0)", mtableName))
                    msqlcmd.AppendLine(String.Format("select top 1 num_doc from {0} where num_Doc > 0;", mtableName))
                    msqlcmd.AppendLine("else")
                    msqlcmd.AppendLine("select 0;")
                    ' ExecuteScalar returns an Object, which is converted implicitly to Integer on
                    ' return. The query never yields an empty result, so a 0 means no numbered
                    ' header row exists.
                    Return PROCNASA.DataAccess.SqlHelper.ExecuteScalar(msqlcmd.ToString, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Else
                    ' A missing header table is reported with the book name. It then goes through
                    ' the Catch below, so the caller sees it with the method prefix added.
                    Throw New Exception(String.Format("No pude encontrar la tabla de encabezado del book {0}", BookName))
                End If
            Catch ex As Exception
                ' Each failure is prefixed with the class and method, written to the console and
                ' raised again as a new exception. Only the message text is carried forward, not
                ' the original exception.
                Dim mMensaje As String = String.Format("CLS_HamptonOnQDAO.GetDocumentId: {0}", ex.Message)
                Console.WriteLine(mMensaje)
                Throw New Exception(mMensaje)
            End Try
        End Function

        ''' <summary>
        ''' Maps a payment-method description to its key. The query joins the detail rows to their
        ''' header through CVE_ENC and matches the description exactly.
        ''' </summary>
        Public Function GetClaveMetododePago(ByVal DescMetodoPago As String) As String
            Dim msqlcmd As String = ""
            Try
                ' Single quotes in the description are doubled, so a description containing an
                ' apostrophe stays inside the SQL string literal.
                msqlcmd = String.Format("SELECT eMetodoDePago.Clave AS ClaveSAT FROM eMetodoDePago INNER JOIN eMetodoDePagoDet ON eMetodoDePago.CVE_ENC = eMetodoDePagoDet.CVE_ENC Where eMetodoDePagoDet.DescripcionDet = '{0}'", Replace(DescMetodoPago, "'", "''"))
                Dim mClaveSAT As String = ""
                ' The query runs on the system connection, not this object's ConnectionString. If
                ' several detail rows share the description, the query has no ORDER BY, so which
                ' header key is returned is not fixed.
                mClaveSAT = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(msqlcmd, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Return mClaveSAT
            Catch ex As Exception
                ' The message includes the SQL built above, so the searched description appears in
                ' both the console output and the raised exception.
                Dim mMensaje As String = String.Format("CLS_HamptonOnQDAO.GetDocumentId: {0}-{1}", ex.Message, msqlcmd)
                Console.WriteLine(mMensaje)
                Throw New Exception(mMensaje)
            End Try
        End Function


    End Class

End Namespace
