' Written from the callers: cancellation requests (business layer over CLS_FacturasCancelacion_DAL), the Guardata
' vault's master book (gMaestra), and the SAT CFDI status clients.
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' A thin business layer in which every member forwards to the one data-layer instance below.
    ''' Set ConnectionString before calling any other member, because the value lives only on that
    ''' instance.
    ''' </summary>
    Public Class CLS_FacturasCancelacion_BAL
        Private ReadOnly Dal As New CLS_FacturasCancelacion_DAL
        ''' <summary>
        ''' Reads and writes the data layer's own ConnectionString, so the value set here is the one
        ''' the data layer uses.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return Dal.ConnectionString
            End Get
            Set(value As String)
                Dal.ConnectionString = value
            End Set
        End Property

        ''' <summary>Inserts (Id 0) or updates the request with its details; returns its Id.</summary>
        Public Function Save(info As CLS_FacturasCancelacion_Info) As Integer
            ' The Id picks the operation: a positive Id updates the row, while 0 or a negative Id
            ' inserts one. For example, an Id of 0 leads to Insert, and the new Id returned is
            ' written back.
            If info.Id > 0 Then
                Dal.Update(info)
            Else
                ' Writing the new Id into the caller's object means a second Save of the same
                ' object takes the update branch instead of inserting a duplicate.
                info.Id = Dal.Insert(info)
            End If
            ' After an update, the Id returned is the caller's own; the result of Dal.Update is
            ' not used.
            Return info.Id
        End Function

        Public Function GetCancelacionInfo(UUID As String) As CLS_FacturasCancelacion_Info
            Return Dal.GetCancelacionInfo(UUID)
        End Function

        Public Function GetCancelacionesInfo(ListUUID As List(Of String), Tipo As CLS_FacturasCancelacion_Info.eTipoCancelacion, EstatusCancelacion As CLS_ComprobanteInfo.eEstatusCancelacion) As List(Of CLS_FacturasCancelacion_Info)
            Return Dal.GetCancelacionesInfo(ListUUID, Tipo, EstatusCancelacion)
        End Function

        Public Function GetCancelacionesPendientes(Tipo As CLS_FacturasCancelacion_Info.eTipoCancelacion, Optional LoadOnlyInProcess As Boolean = False) As DataTable
            Return Dal.GetCancelacionesPendientes(Tipo, LoadOnlyInProcess)
        End Function

        ''' <summary>
        ''' Horas is passed through unchanged; its default of 0 is the value the data layer receives
        ''' when the caller omits it.
        ''' </summary>
        Public Function GetEntityObjects(Tipo As CLS_FacturasCancelacion_Info.eTipoCancelacion, EstatusCancelacion As CLS_ComprobanteInfo.eEstatusCancelacion, Optional Horas As Integer = 0) As List(Of CLS_FacturasCancelacion_Info)
            Return Dal.GetEntityObjects(Tipo, EstatusCancelacion, Horas)
        End Function

        Public Function UpdateEstatusCancelacion(info As CLS_FacturasCancelacion_Info) As Integer
            Return Dal.UpdateEstatusCancelacion(info)
        End Function

        Public Function GetCancelacionesPorResponderSinEmisor() As List(Of CLS_FacturasCancelacion_Info)
            Return Dal.GetCancelacionesPorResponderSinRFCEmisor()
        End Function
    End Class
End Namespace

Namespace Entity
    ''' <summary>A document of the Guardata vault (book gMaestra of its project).</summary>
    Public Class CLS_gMaestraInfo
        ''' <summary>
        ''' The string properties start as "" instead of Nothing, so readers can compare or
        ''' concatenate them without a Nothing check. The Date properties start at Date.MinValue.
        ''' </summary>
        Public Property ID As Integer
        Public Property UUID As String = ""
        Public Property TipoComprobante As String = ""
        Public Property FechaFacturacion As Date
        Public Property RFCEmisor As String = ""
        Public Property RazonSocialEmisor As String = ""
        Public Property RFCReceptor As String = ""
        Public Property RazonSocialReceptor As String = ""
        Public Property Serie As String = ""
        Public Property Folio As Integer
        Public Property Total As Decimal
        Public Property Cancelado As Boolean
        Public Property Informacion As String = ""
        Public Property AcuseCancelado As String = ""
        Public Property FechaCambioEstatus As Date
    End Class
End Namespace

Namespace Business
    Public Class CLS_gMaestraBAL
        Inherits CLS_BookEntityBAL(Of Entity.CLS_gMaestraInfo)
        ''' <summary>
        ''' The base class uses these two values to find the book and the field that identifies a
        ''' record. GetEntityObject therefore looks records up by UUID.
        ''' </summary>
        Protected Overrides ReadOnly Property BookName As String = "gMaestra"
        Protected Overrides ReadOnly Property KeyField As String = "UUID"

        Public Function GetEntityObjectsByUUID(UUID As String, Optional ConnectionString As String = "") As Entity.CLS_gMaestraInfo
            ' An empty or Nothing argument keeps the current connection. A non-empty one replaces
            ' it on this instance, so later calls also use it.
            If Not String.IsNullOrEmpty(ConnectionString) Then Me.ConnectionString = ConnectionString
            Return GetEntityObject(UUID)
        End Function

        ''' <summary>Stores the document (the other two arguments, attachments, are not used here); returns its Id.</summary>
        Public Overloads Function Save(info As Entity.CLS_gMaestraInfo, files As Object, details As Object) As Integer
            ' This calls the one-argument Save, so files and details have no effect on what is
            ' stored.
            Return Save(info)
        End Function

        Public Function ActualizarFechaCambioEstatus(info As Entity.CLS_gMaestraInfo) As Integer
            ' The whole entity is saved, not just FechaCambioEstatus, so every field on info is
            ' written.
            Return Save(info)
        End Function
    End Class
End Namespace

Namespace ConsultaCFDI
    ''' <summary>Answer of SAT's CFDI status service.</summary>
    Public Class Acuse
        Public Property CodigoEstatus As String = ""
        Public Property Estado As String = ""
        Public Property EsCancelable As String = ""
        Public Property EstatusCancelacion As String = ""
    End Class

    ''' <summary>Client of SAT's CFDI status service (answered by the SAT stand-in in stubs/Pac).</summary>
    Public Class ConsultaCFDIServiceClient
        Implements IDisposable
        ''' <summary>expresionImpresa: ?re=issuer&amp;rr=receiver&amp;tt=total&amp;id=UUID.</summary>
        Public Function Consulta(expresionImpresa As String) As Acuse
            ' Parses the query text into a dictionary. It trims a leading "?", splits on "&", and
            ' splits each pair at its first "=" only. Pairs with no "=" are dropped, and "amp;" is
            ' removed from keys. For example, "?re=A&amp;rr=B&id=X" yields the keys re, rr and id.
            ' A repeated key makes ToDictionary throw ArgumentException.
            Dim q = expresionImpresa.TrimStart("?"c).Split("&"c).Select(Function(p) p.Split({"="c}, 2)).Where(Function(p) p.Length = 2).ToDictionary(Function(p) p(0).Replace("amp;", ""), Function(p) p(1))
            ' Any key that is missing becomes "". Only re, rr and id are passed on, so a tt value
            ' is parsed but has no effect on the answer.
            Dim s = Pac.PacService.Status(If(q.ContainsKey("re"), q("re"), ""), If(q.ContainsKey("rr"), q("rr"), ""), If(q.ContainsKey("id"), q("id"), ""))
            ' CodigoEstatus depends only on Estado. The exact text "No Encontrado" gives the N -
            ' 602 code, and any other Estado gives the success code.
            Return New Acuse With {.CodigoEstatus = If(s.Estado = "No Encontrado", "N - 602: Comprobante no encontrado.", "S - Comprobante obtenido satisfactoriamente."),
                .Estado = s.Estado, .EsCancelable = s.EsCancelable, .EstatusCancelacion = s.EstatusCancelacion}
        End Function
        ''' <summary>
        ''' There is nothing to release; the method exists so callers can wrap the client in a Using
        ''' block.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Public Class CLS_CfdiStatusInfo
    Public Property RfcEmisor As String = ""
    Public Property RfcReceptor As String = ""
    Public Property Total As String = ""
    Public Property UUID As String = ""
    Public Property CodigoEstatus As String = ""
    Public Property EsCancelable As String = ""
    Public Property Estado As String = ""
    Public Property EstatusCancelacion As String = ""
End Class

Namespace BusinessLayer.Interfaces
    ''' <summary>The folios reserved for CFDIs being issued (table InvoiceControl: serie, folio, issuer RFC).</summary>
    Partial Public Class CLS_InvoiceControlBAL
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Creates the table the first time it is needed. Insert and Delete both call this first,
        ''' which costs one existence check per call.
        ''' </summary>
        Private Sub Ensure()
            If Not LORVAVEX.PROCNASA.DataAccess.SqlHelper.TableExists("InvoiceControl", ConnectionString) Then
                ExecuteNonQuery("CREATE TABLE InvoiceControl (Serie VARCHAR(25), Folio INT, Rfc VARCHAR(13), CreatedOn DATETIME)")
            End If
        End Sub

        ''' <summary>Reserves the folio, inside the caller's transaction when one is given.</summary>
        Public Sub Insert(Serie As String, Folio As Integer, Rfc As String, Optional Transaction As LORVAVEX.PROCNASA.DataAccess.CLS_SqlCommandWithTransaction = Nothing)
            ' The table check and any CREATE run through ExecuteNonQuery, not through the caller's
            ' transaction command.
            Ensure()
            Const sql As String = "INSERT INTO InvoiceControl (Serie, Folio, Rfc, CreatedOn) VALUES (@s, @f, @r, @d)"
            If Transaction Is Nothing Then
                ExecuteNonQuery(sql, {"@s", "@f", "@r", "@d"}, {Serie, Folio, Rfc, Now})
                Exit Sub
            End If
            ' The command is bound to the caller's connection and transaction, so the reservation
            ' commits or rolls back together with the caller's work. Using disposes only the
            ' command; the connection stays with the caller.
            Using cmd As New System.Data.SqlClient.SqlCommand(sql, Transaction.Connection, Transaction.Transaction)
                ' A Nothing Rfc is stored as "" on this path. CreatedOn takes the local time from
                ' Now.
                cmd.Parameters.AddWithValue("@s", Serie) : cmd.Parameters.AddWithValue("@f", Folio) : cmd.Parameters.AddWithValue("@r", If(Rfc, "")) : cmd.Parameters.AddWithValue("@d", Now)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Frees the folio; True when it was reserved.</summary>
        Public Function Delete(Serie As String, Folio As Integer, Rfc As String) As Boolean
            Ensure()
            ' The table has no key, so the same folio can be reserved more than once. This DELETE
            ' removes every matching row and returns True whenever at least one row was removed.
            Return ExecuteNonQuery("DELETE FROM InvoiceControl WHERE Serie = @s AND Folio = @f AND Rfc = @r", {"@s", "@f", "@r"}, {Serie, Folio, If(Rfc, "")}) > 0
        End Function
    End Class
End Namespace
