' Written from the callers: what the payment-receipt BAL (CLS_RecepcionPagosBAL) uses: the kind of CFDI, the
' operation kinds, the currency BAL it creates and the posting of a customer payment as a journal entry (ePoliza).
Namespace EntityObjects
    ''' <summary>The kind of CFDI of a document type (same members and order as the framework's eBook TypeCFD).</summary>
    Public Enum TypeCFD
        Ingreso
        Egreso
        Traslado
        Nomina
        Pago
    End Enum
End Namespace

Public Class CLS_TipoOperacionInfo
    ''' <summary>CFDLib.TipoOperacion of the kind.</summary>
    Public Property Id As Integer
End Class

Namespace Business
    Public Class CLS_CFDIMonedaBAL
    End Class
End Namespace

Namespace BusinessLayer
    Public Class CLS_TipoOperacionBAL
        ''' <summary>The operation kind (CFDLib.TipoOperacion) that issues CFDIs of that kind.</summary>
        Public Function GetTipoOperacionByTypeCFD(tipo As EntityObjects.TypeCFD) As CLS_TipoOperacionInfo
            Dim id As CFDLib.TipoOperacion
            Select Case tipo
                Case EntityObjects.TypeCFD.Egreso : id = CFDLib.TipoOperacion.NotaCredito
                Case EntityObjects.TypeCFD.Traslado : id = CFDLib.TipoOperacion.Traslado
                Case EntityObjects.TypeCFD.Pago : id = CFDLib.TipoOperacion.Pago
                Case Else : id = CFDLib.TipoOperacion.Factura
            End Select
            Return New CLS_TipoOperacionInfo With {.Id = id}
        End Function
    End Class

    Namespace Complementos
        Partial Public Class CLS_RecepcionPagosBAL
            Public Property ConnectionString As String = ""
            ''' <summary>The issued payment receipts (PUUID, IsCancelled) whose XML names that UUID as a paid document.</summary>
            Public Function GetComprobantesByUUID(UUID As String) As DataTable
                Dim dao As New CLS_ComprobanteDAO With {.ConnectionString = ConnectionString}
                Dim result As New DataTable
                For Each b As DataRow In dao.GetComprobantesTables().Rows
                    result.Merge(dao.ExecuteDatatable("SELECT UUID AS PUUID, IsCancelled FROM [" & b("TAB_ENC").ToString() & "] WHERE CFDXML LIKE @u", {"@u"}, {"%IdDocumento=""" & UUID & """%"}), False, MissingSchemaAction.Add)
                Next
                Return result
            End Function
        End Class
    End Namespace

    ''' <summary>The related CFDIs (book eFact_DocumentoRelacion) of the documents of a series and folio.</summary>
    Public Class CLS_DocumentoRelacionDAO
        Inherits CLS_BaseDataObject
        ''' <summary>filter: the caller's extra SQL condition, e.g. "and UUID = '...'".</summary>
        Public Function GetDocumentosRelacionTableBySerieAndFolio(FolioSeries As String, FolioNumber As Integer, Optional filter As String = "") As List(Of CLS_DocumentoRelacionInfo)
            Return ReadRows(Of CLS_DocumentoRelacionInfo)(ConnectionString, Complementos.CLS_DocumentoRelacionBAL.BookName, "FolioSeries = @s AND FolioNumber = @n " & filter, {"@s", "@n"}, {FolioSeries, FolioNumber})
        End Function
    End Class

    Namespace Procesos
        ''' <summary>Posts documents as journal entries in the ePoliza book.</summary>
        Public Class CLS_ContabilizaBAL
            Inherits CLS_BaseDataObject

            ''' <summary>
            ''' Posts a customer payment: each header row of the dataset (one per paid document, amount in Credito) credits
            ''' its account, and one movement charges the payment account (a code, or the Id of an eCuentaPago row) with
            ''' Importe. A cancellation swaps charges and credits. Returns the entry's folio.
            ''' </summary>
            Public Function ContabilizaPagoCxC(CveCtaCliente As String, Importe As Decimal, Moneda As String, CuentaPago As String, FechaPoliza As Date,
                                               Poliza As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset, EsCancelacion As Boolean) As Integer
                Dim t = Poliza.HeaderTable
                Dim cta = CuentaPago
                If IsNumeric(cta) Then
                    Dim c = New DataLayer.Complementos.CLS_RecepcionPagosDAO With {.ConnectionString = ConnectionString}.CuentaPago(CInt(cta))
                    If c <> "" Then cta = c
                End If
                Dim folio As Integer = CInt(Val(Convert.ToString(ExecuteScalar("SELECT MAX(FolioPoliza) FROM [" & t.TableName & "]")))) + 1
                Dim cargo = t.NewRow()
                cargo("CveCtaContable") = cta : cargo("Cargo") = Importe : cargo("Moneda") = Moneda
                If t.Rows.Count > 0 Then cargo("ReferPoliza") = t.Rows(0)("ReferPoliza")
                t.Rows.InsertAt(cargo, 0)
                Dim n As Integer = 0
                For Each r As DataRow In t.Rows
                    n += 1
                    If IsDBNull(r("Cargo")) Then r("Cargo") = 0
                    If IsDBNull(r("Credito")) Then r("Credito") = 0
                    If EsCancelacion Then
                        Dim x = r("Cargo") : r("Cargo") = r("Credito") : r("Credito") = x
                    End If
                    If IsDBNull(r("Moneda")) Then r("Moneda") = Moneda
                    If IsDBNull(r("Paridad")) Then r("Paridad") = 1
                    r("FolioPoliza") = folio : r("NumMovimiento") = n : r("FechaPoliza") = FechaPoliza.Date
                    r("AnioProceso") = FechaPoliza.Year : r("MesProceso") = FechaPoliza.Month
                    r("TipoMovimiento") = If(CDec(r("Cargo")) <> 0, "C", "A") : r("Estatus") = "A"
                Next
                Poliza.Update()
                Return folio
            End Function
        End Class
    End Namespace
End Namespace
