' Builds the ledger movements for a credit note described by rowFactura. There is a customer-side
' movement (number 1), an IVA movement (number 2) and one movement per concept line, whose number
' is chosen by the caller. The builders come in two forms: functions that return CLS_PolizaInfo
' objects, and subs that append rows straight to the shared ePoliza_Dataset.HeaderTable. A status
' of "C" switches every builder to its cancellation form: search keys become "CAN", the entry date
' becomes CancelledOn, the text gains "CANCELA" and Cargo and Credito swap. Each builder stamps
' the nextPolizaFolio it receives, so movements meant to share one folio need the same number
' passed to each. Small lookups check for existing credit-note entries and fetch a Guardata id for
' a UUID.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Dalvatix
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Dalvatix
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
    Partial Public Class CLS_ContabilizaDalvatixBAL


#Region "Variables Globales"

#End Region


#Region "Metodos Privados"
        ''' <summary>
        ''' Builds the customer-side movements for the note and returns them as a List(Of
        ''' CLS_PolizaInfo) typed as Object. If the note relates to several invoices, it builds one
        ''' entry per related invoice. Otherwise it builds a single entry for the note's
        ''' TotalAPagar.
        ''' </summary>
        Private Function inserta_NotaAbono(ByVal TipoMovto As String, _
                                       ByVal StatusNotaCredito As String, _
                                       ByVal rowFactura As DataRow, _
                                       ByVal CveCtaContable As String, _
                                       ByVal nextPolizaFolio As Integer) As Object

            Try


                Dim oPoliza As New CLS_PolizaInfo()
                Dim ListaPolizas As New List(Of CLS_PolizaInfo)()

                Dim objComprobante As New CLS_ComprobanteBAL()
                Dim dtRelacion As New DataTable()

                ' Looks up the documents related to the note, keyed by its CVE_BLOQ and NUM_DOC
                ' columns. Both are converted to Integer, so a DBNull in either throws and is
                ' rewrapped below.
                dtRelacion = objComprobante.GetDocumentoRelacionTable(CType(rowFactura("CVE_BLOQ"), Integer), _
                                                                      CType(rowFactura("NUM_DOC"), Integer))

                ' Only more than one related row splits the amount. With a null table, zero rows
                ' or exactly one row, control goes to the single-entry branch. Example: three
                ' related rows with Monto 100, 50 and 25 give three entries, all movement 1,
                ' crediting 100, 50 and 25.
                If Not dtRelacion Is Nothing AndAlso dtRelacion.Rows.Count > 1 Then
                    For Each item As DataRow In dtRelacion.Rows
                        oPoliza = New CLS_PolizaInfo()
                        With oPoliza
                            .CveBusqueda1 = "FAC"
                            .CveBusqueda2 = "FAC"

                            If StatusNotaCredito = "C" Then
                                .CveBusqueda1 = "CAN"
                                .CveBusqueda2 = "CAN"
                            End If

                            .Estatus = "P"
                            .CveCtaContable = CveCtaContable
                            .CveDepartamento = "50"
                            .EstatusDet = 0
                            .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)
                            ' Each split entry names the related invoice's series and folio after
                            ' the note's own. The text is passed through StringLimit with 150 in
                            ' both the normal and the cancelling form.
                            .ReferenciaMovto = StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial") & " Factura:   " & item("FolioSeries") & item("FolioNumber"), 150)
                            If StatusNotaCredito = "C" Then
                                .ReferenciaMovto = StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial") & " Factura: " & item("FolioSeries") & item("FolioNumber"), 150)
                            End If
                            ' A cancelled note is dated by its CancelledOn value. FechaDocumento,
                            ' below, keeps InvoiceDate either way.
                            .FechaPoliza = rowFactura("InvoiceDate")
                            If StatusNotaCredito = "C" Then
                                .FechaPoliza = rowFactura("CancelledOn")
                            End If
                            .FechaMovto = Now
                            .FechaDocumento = rowFactura("InvoiceDate")
                            .FolioPoliza = nextPolizaFolio
                            .NumPoliza = rowFactura("FolioNumber")
                            .SerieReferencia = rowFactura("FolioSerie")
                            .IdCapturaContable = idCaptura_PolizaCxC

                            ' Every split entry carries movement number 1, so they are told apart
                            ' only by amount and NumReferencia.
                            .NumMovimiento = 1

                            ' A normal note credits the customer side. Cancellation reverses it
                            ' with a debit of the same amount, which is the opposite of the IVA
                            ' and concept legs.
                            If StatusNotaCredito <> "C" Then
                                .Cargo = 0
                                .Credito = item("Monto")
                            Else
                                .Cargo = item("Monto")
                                .Credito = 0
                            End If

                            .NumReferencia = item("FolioNumber")
                            .ReferPoliza = ""
                            ' The process month and year always come from InvoiceDate, even when
                            ' FechaPoliza is CancelledOn. Example: a note invoiced in March and
                            ' cancelled in April is filed under month 3.
                            .MesProceso = Month(rowFactura("InvoiceDate"))
                            .AnioProceso = Year(rowFactura("InvoiceDate"))
                            .UUIDxml = rowFactura("UUID").ToString.Trim
                        End With

                        ListaPolizas.Add(oPoliza)
                    Next
                Else
                    ' Fills the instance created at the top of the method, since the split branch
                    ' did not run.
                    With oPoliza
                        .CveBusqueda1 = "FAC"
                        .CveBusqueda2 = "FAC"

                        If StatusNotaCredito = "C" Then
                            .CveBusqueda1 = "CAN"
                            .CveBusqueda2 = "CAN"
                        End If

                        .Estatus = "P"
                        .CveCtaContable = CveCtaContable
                        .CveDepartamento = "50"
                        .EstatusDet = 0
                        .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaContable)
                        .ReferenciaMovto = StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & rowFactura("NombreComercial"), 150)
                        If StatusNotaCredito = "C" Then
                            .ReferenciaMovto = StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & rowFactura("NombreComercial"), 150)
                        End If
                        .FechaPoliza = rowFactura("InvoiceDate")
                        If StatusNotaCredito = "C" Then
                            .FechaPoliza = rowFactura("CancelledOn")
                        End If
                        .FechaMovto = Now
                        .FechaDocumento = rowFactura("InvoiceDate")
                        .FolioPoliza = nextPolizaFolio
                        .NumPoliza = rowFactura("FolioNumber")
                        .SerieReferencia = rowFactura("FolioSerie")
                        .IdCapturaContable = idCaptura_PolizaCxC

                        .NumMovimiento = 1

                        If StatusNotaCredito <> "C" Then
                            .Cargo = 0
                            ' The single entry uses the note's whole TotalAPagar, converted to
                            ' Double. A DBNull here throws and is rewrapped by the handler.
                            .Credito = CType(rowFactura("TotalAPagar"), Double)
                        Else
                            .Cargo = CType(rowFactura("TotalAPagar"), Double)
                            .Credito = 0
                        End If

                        ' When the note carries a related CFDI UUID, the reference folio is the
                        ' one GetFolioxUUID returns for that UUID. Without one, the note's own
                        ' FolioNumber is used.
                        If Not IsDBNull(rowFactura("UUIDCFDIRelacionado")) Then
                            Dim factBal As New CLS_ComprobanteBAL()
                            .NumReferencia = factBal.GetFolioxUUID(rowFactura("UUIDCFDIRelacionado").ToString.Trim)
                        Else
                            .NumReferencia = rowFactura("FolioNumber")
                        End If

                        .ReferPoliza = ""
                        .MesProceso = Month(rowFactura("InvoiceDate"))
                        .AnioProceso = Year(rowFactura("InvoiceDate"))
                        .UUIDxml = rowFactura("UUID").ToString.Trim
                    End With

                    ListaPolizas.Add(oPoliza)
                End If

                ' Callers receive Object and must cast it back to the list to read the entries.
                Return ListaPolizas
            Catch ex As Exception
                ' Any failure is rethrown as a new Exception whose message is prefixed with a
                ' label, carrying only the original message.
                Throw New Exception(String.Format("insertaMovto_NotaAbono:     {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Appends the IVA movement (number 2) for the note directly to
        ''' ePoliza_Dataset.HeaderTable, instead of returning an object.
        ''' </summary>
        Private Sub insertaMovto_NotaIVA(ByVal StatusNotaCredito As String, _
                                         ByVal rowFactura As DataRow, _
                                         ByVal CveCtaIVA As String, _
                                         ByVal nextPolizaFolio As Integer)

            Try

                Dim ePoliza_Row As DataRow

                ' NewRow only gives the row the table's schema. The row joins the table at
                ' Rows.Add at the end, so a failure before that leaves the table unchanged.
                ePoliza_Row = ePoliza_Dataset.HeaderTable.NewRow

                ePoliza_Row("CveBusqueda1") = "FAC"
                ePoliza_Row("CveBusqueda2") = "FAC"

                If StatusNotaCredito = "C" Then
                    ePoliza_Row("CveBusqueda1") = "CAN"
                    ePoliza_Row("CveBusqueda2") = "CAN"
                End If

                ePoliza_Row("Estatus") = "P"
                ePoliza_Row("CveCtaContable") = CveCtaIVA
                ePoliza_Row("CveDepartamento") = "50"
                ePoliza_Row("EstatusDet") = 0
                ePoliza_Row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)

                ' No customer name goes into the IVA text, just the note's series and folio
                ' followed by "IVA".
                ePoliza_Row("ReferenciaMovto") = StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150)

                If StatusNotaCredito = "C" Then
                    ePoliza_Row("ReferenciaMovto") = StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150)
                End If

                ePoliza_Row("FechaPoliza") = rowFactura("InvoiceDate")
                If StatusNotaCredito = "C" Then
                    ePoliza_Row("FechaPoliza") = rowFactura("CancelledOn")
                End If
                ePoliza_Row("FechaMovto") = Now
                ePoliza_Row("FolioPoliza") = nextPolizaFolio
                ePoliza_Row("NumPoliza") = rowFactura("FolioNumber")
                ePoliza_Row("IdCapturaContable") = idCaptura_PolizaCxC

                ePoliza_Row("NumMovimiento") = 2
                ' The tax is rounded to two decimals by Math.Round, which rounds a midpoint to the
                ' even digit. Example: 0.125 becomes 0.12, not 0.13.
                ePoliza_Row("Cargo") = Math.Round(rowFactura("IVACalculado"), 2)
                ePoliza_Row("Credito") = 0

                ' Cancellation moves the same rounded tax from debit to credit.
                If StatusNotaCredito = "C" Then
                    ePoliza_Row("Cargo") = 0
                    ePoliza_Row("Credito") = Math.Round(rowFactura("IVACalculado"), 2)
                End If

                ' The IVA row points at no invoice, since NumReferencia is 0. Unlike the
                ' customer-side entries, it sets no UUID, series or document date.
                ePoliza_Row("NumReferencia") = 0
                ePoliza_Row("ReferPoliza") = ""

                ePoliza_Row("MesProceso") = Month(rowFactura("InvoiceDate"))
                ePoliza_Row("AnioProceso") = Year(rowFactura("InvoiceDate"))

                ePoliza_Dataset.HeaderTable.Rows.Add(ePoliza_Row)

            Catch ex As Exception
                Throw New Exception(String.Format("insertaMovto_NotaIVA: {0}", ex.Message))
            End Try

        End Sub

        ''' <summary>
        ''' Appends one movement for a single concept line of the note to
        ''' ePoliza_Dataset.HeaderTable. The account, department and text come from the product
        ''' named by the line's ClaveProducto.
        ''' </summary>
        Private Sub insertaMovto_NotaConcepto(ByVal StatusNotaCredito As String, _
                                       ByVal rowFactura As DataRow, _
                                       ByVal rowConcepto As DataRow, _
                                       ByVal nextPolizaFolio As Integer, _
                                       ByVal numMovto As Integer)

            Try
                Dim claveProducto As String = CStr(rowConcepto("ClaveProducto"))
                Dim rowsProducto() As DataRow
                ' Only the first returned product row is read below. An empty result makes the
                ' indexing throw, which surfaces as the wrapped insertaMovto_NotaConcepto error.
                rowsProducto = obtenProducto(claveProducto)

                Dim ePoliza_Row As DataRow
                ePoliza_Row = ePoliza_Dataset.HeaderTable.NewRow
                ePoliza_Row("CveBusqueda1") = "FAC"
                ePoliza_Row("CveBusqueda2") = "FAC"

                If StatusNotaCredito = "C" Then
                    ePoliza_Row("CveBusqueda1") = "CAN"
                    ePoliza_Row("CveBusqueda2") = "CAN"
                End If
                ePoliza_Row("Estatus") = "P"
                ePoliza_Row("CveCtaContable") = rowsProducto(0).Item("CveCtaContable").ToString.Trim
                ' A blank department on the product falls back to "01". The customer and IVA legs
                ' use a fixed "50".
                ePoliza_Row("CveDepartamento") = IIf(String.IsNullOrEmpty(rowsProducto(0)("CveDeptoContable").ToString.Trim), "01", rowsProducto(0)("CveDeptoContable").ToString.Trim)
                ePoliza_Row("EstatusDet") = 0
                ePoliza_Row("DescripCuenta") = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(rowsProducto(0).Item("CveCtaContable").ToString.Trim)

                ' The text joins the note's series and folio, the product key and the product
                ' description, passed through StringLimit with 150.
                ePoliza_Row("ReferenciaMovto") = StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & claveProducto & "/" & rowsProducto(0).Item("Descripcion").ToString.Trim, 150)

                If StatusNotaCredito = "C" Then
                    ePoliza_Row("ReferenciaMovto") = StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & claveProducto & "/" & rowsProducto(0).Item("Descripcion").ToString.Trim, 150)
                End If

                ePoliza_Row("FechaPoliza") = rowFactura("InvoiceDate")
                If StatusNotaCredito = "C" Then
                    ePoliza_Row("FechaPoliza") = rowFactura("CancelledOn")
                End If

                ePoliza_Row("FechaMovto") = Now
                ePoliza_Row("FolioPoliza") = nextPolizaFolio
                ePoliza_Row("NumPoliza") = rowFactura("FolioNumber")
                ePoliza_Row("IdCapturaContable") = idCaptura_PolizaCxC

                ' The movement number is taken from the caller, unlike the fixed 1 and 2 of the
                ' customer and IVA builders.
                ePoliza_Row("NumMovimiento") = numMovto
                ' The line's Importe is rounded to two decimals as a debit, or as a credit when
                ' the note is cancelled.
                ePoliza_Row("Cargo") = Math.Round(rowConcepto("Importe"), 2)
                ePoliza_Row("Credito") = 0

                If StatusNotaCredito = "C" Then
                    ePoliza_Row("Cargo") = 0
                    ePoliza_Row("Credito") = Math.Round(rowConcepto("Importe"), 2)
                End If

                ePoliza_Row("NumReferencia") = 0
                ePoliza_Row("ReferPoliza") = ""
                ePoliza_Row("MesProceso") = Month(rowFactura("InvoiceDate"))
                ePoliza_Row("AnioProceso") = Year(rowFactura("InvoiceDate"))
                ePoliza_Dataset.HeaderTable.Rows.Add(ePoliza_Row)

            Catch ex As Exception
                Throw New Exception(String.Format("insertaMovto_NotaConcepto: {0}", ex.Message))
            End Try

        End Sub

        ''' <summary>
        ''' Object-returning counterpart of insertaMovto_NotaIVA. It builds the same movement number
        ''' 2 with the same keys and text. Here IVACalculado is assigned without Math.Round, so the
        ''' stored amount keeps whatever precision the source column has.
        ''' </summary>
        Private Function inserta_NotaIVA(ByVal StatusNotaCredito As String, _
                                        ByVal rowFactura As DataRow, _
                                        ByVal CveCtaIVA As String, _
                                        ByVal nextPolizaFolio As Integer) As Object

            Try
                Dim oPoliza As New CLS_PolizaInfo()

                With oPoliza
                    .CveBusqueda1 = "FAC"
                    .CveBusqueda2 = "FAC"

                    If StatusNotaCredito = "C" Then
                        .CveBusqueda1 = "CAN"
                        .CveBusqueda2 = "CAN"
                    End If

                    .Estatus = "P"
                    .CveCtaContable = CveCtaIVA
                    .CveDepartamento = "50"
                    .EstatusDet = 0
                    .DescripCuenta = CLS_ImportaPolizaBAL.obtenDescripcionCuenta(CveCtaIVA)
                    .ReferenciaMovto = StringLimit("NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150)

                    If StatusNotaCredito = "C" Then
                        .ReferenciaMovto = StringLimit("CANCELA NOTA/" & rowFactura("FolioSerie") & rowFactura("FolioNumber") & " " & "IVA", 150)
                    End If

                    .FechaPoliza = rowFactura("InvoiceDate")
                    If StatusNotaCredito = "C" Then
                        .FechaPoliza = rowFactura("CancelledOn")
                    End If
                    .FechaMovto = Now
                    .FolioPoliza = nextPolizaFolio
                    .NumPoliza = rowFactura("FolioNumber")
                    .IdCapturaContable = idCaptura_PolizaCxC

                    .NumMovimiento = 2
                    .Cargo = rowFactura("IVACalculado")
                    .Credito = 0

                    If StatusNotaCredito = "C" Then
                        .Cargo = 0
                        .Credito = rowFactura("IVACalculado")
                    End If

                    .NumReferencia = 0
                    .ReferPoliza = ""

                    .MesProceso = Month(rowFactura("InvoiceDate"))
                    .AnioProceso = Year(rowFactura("InvoiceDate"))
                End With

                ' Returns a single CLS_PolizaInfo typed as Object, not a list like
                ' inserta_NotaAbono.
                Return oPoliza

            Catch ex As Exception
                Throw New Exception(String.Format("insertaMovto_NotaIVA: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Passes the folio and series straight to the data layer and returns its rows unchanged.
        ''' Exceptions are rethrown as they are.
        ''' </summary>
        Private Function Existe_NotaDeCreditoEnPolizas(ByVal FolioFactura As String, ByVal SerieFacrura As String) As DataRow()

            Try
                Return CLS_ContabilizaDalvatixDAL.Existe_NotaDeCreditoEnPolizas(FolioFactura, SerieFacrura)
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Same pass-through as Existe_NotaDeCreditoEnPolizas, but through the data layer's
        ''' cancelled-note lookup.
        ''' </summary>
        Private Function Existe_NotaDeCreditoCanceladaEnPolizas(ByVal FolioFactura As String, ByVal SerieFacrura As String) As DataRow()

            Try
                Return CLS_ContabilizaDalvatixDAL.Existe_NotaDeCreditoCanceladaEnPolizas(FolioFactura, SerieFacrura)
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Resolves the Guardata id for a CFDI UUID in three steps. It finds the Guardata project
        ''' id, then that project's connection string, then asks for the id of the UUID through that
        ''' connection. It returns 0 whenever a step yields nothing or anything throws.
        ''' </summary>
        Private Function GetIdGuardataComprobante(ByVal UUID As String) As Integer

            Try
                Dim IdGuardataProject As Integer = 0
                Dim IdStringConnection As String = ""
                Dim objCND As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_ContabilidadElectronicaSINFbal
                ' Both locals start at 0 and empty, so both lookups run on every call. The
                ' connection-string lookup runs even when the project id came back 0.
                If IdGuardataProject = 0 Then
                    IdGuardataProject = objCND.GetIdGuardataProject
                End If

                If IdStringConnection = "" Then
                    IdStringConnection = objCND.GetStringConexionGuardata(IdGuardataProject)
                End If

                ' A missing project or connection string ends the call with 0 before the UUID
                ' query is attempted.
                If IdGuardataProject = 0 Then Return 0
                If IdStringConnection = "" Then Return 0

                Return objCND.IdGudardata(UUID, IdStringConnection)

            Catch ex As Exception
                ' Errors are swallowed, so a result of 0 means either "not found" or "lookup
                ' failed". Callers cannot tell the two apart.
                Return 0
            End Try

        End Function

#End Region


    End Class
End Namespace
