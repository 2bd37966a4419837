' Written from the callers: the folio quota (CFDI 3.3 purchased pool), the series' next folio, the folio reservations
' and the branches' time zones used when issuing.
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace BusinessLayer
    ''' <summary>
    ''' Keeps the purchased folio pool, and mails the administrator when that pool, or a series'
    ''' folio range, is running low.
    ''' </summary>
    Public Class CLS_FoliosControlBAL
        Public Property ConnectionString As String = ""

        ''' <summary>Counts one folio as used (inside the transaction) and returns the pool.</summary>
        Public Function GetFoliosControl(Transaction As CLS_SqlCommandWithTransaction) As CLS_FoliosControlInfo
            ' A new DAO is built for each call with this class's ConnectionString, and it works
            ' inside the caller's transaction.
            Return New CLS_FoliosControlDAO With {.ConnectionString = ConnectionString}.GetFoliosControl(Transaction)
        End Function

        ''' <summary>Mails the administrator when 10 % or less of the purchased folios are left.</summary>
        Public Sub NotifyCantidadFolios(FoliosControl As CLS_FoliosControlInfo, Config As CLS_EstuderConfigurationInfo)
            ' With no pool there is nothing to measure, so no mail is sent.
            If FoliosControl Is Nothing Then Exit Sub
            ' Folios left are purchased minus consumed. The empty series makes the message leave
            ' out the series suffix.
            Notify(FoliosControl.FoliosComprados - FoliosControl.FolioConsumidos, FoliosControl.FoliosComprados, "", Config)
        End Sub

        ''' <summary>
        ''' Shared low-folio check for both the pool and a series. Mail goes only when left*10 &lt;=
        ''' total: with total 500, left 50 gives 500 and mails, but left 51 gives 510 and skips. It
        ''' also skips without config, when total &lt;= 0, or without an administrator email or SMTP
        ''' server.
        ''' </summary>
        Friend Shared Sub Notify(left As Integer, total As Integer, serie As String, Config As CLS_EstuderConfigurationInfo)
            If Config Is Nothing OrElse total <= 0 OrElse left * 10 > total OrElse String.IsNullOrEmpty(Config.AdministratorEmail) OrElse String.IsNullOrEmpty(Config.SmtpServer) Then Exit Sub
            Try
                CLS_Email.SendEmailMessage(Config.SmtpServer, Config.SmtpPort, Config.SmtpLogin, Config.SmtpPass, Config.AdministratorEmail, "Dalvatix", New List(Of String) From {Config.AdministratorEmail},
                                           "Folios por agotarse", String.Format("Quedan {0} de {1} folios{2}.", left, total, If(serie = "", "", " de la serie " & serie)), True, False, Nothing, Config.SmtpSSL)
            Catch ex As Exception
                ' A mail failure is only written to the console and is not rethrown, so issuing
                ' goes on.
                Console.WriteLine("NotifyCantidadFolios: " & ex.Message)
            End Try
        End Sub
    End Class

    Partial Public Class CLS_SerieBAL
        ''' <summary>The series; unless Reuse, its next folio moves past the folio issued (given, or the series' next one), inside the transaction.</summary>
        Public Function GetSerieFolio(Serie As String, FolioNumber As Integer, Transaction As CLS_SqlCommandWithTransaction, Reuse As Boolean) As CLS_SerieInfo
            ' The series is read on the transaction, so the update below sees the same row state.
            Dim s As CLS_SerieInfo = GetSeriesBySerieWithTransact(Serie, Transaction)
            ' Reuse, or an unknown series, returns without moving NextFolio.
            If s Is Nothing OrElse Reuse Then Return s
            ' A FolioNumber of zero or less means the series' own next folio is the one issued.
            Dim used As Integer = If(FolioNumber > 0, FolioNumber, s.NextFolio)
            ' NextFolio only moves forward. With NextFolio 120: folio 118 changes nothing, folio
            ' 125 sets 126, and folio 0 uses 120 and sets 121. The returned object keeps the
            ' NextFolio that was read.
            If used >= s.NextFolio Then
                ' The update runs on the caller's transaction, so it commits or rolls back with
                ' the issued document.
                Using cmd As New SqlClient.SqlCommand("UPDATE [" & MOD_Funciones.GetHeaderTableName(CLS_SerieDAO.BookName, ConnectionString) & "] SET NextFolio = @n WHERE NUM_DOC = @d", Transaction.Connection, Transaction.Transaction)
                    cmd.Parameters.AddWithValue("@n", used + 1) : cmd.Parameters.AddWithValue("@d", s.Id)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Return s
        End Function

        ''' <summary>The series read on the transaction's connection.</summary>
        Public Function GetSeriesBySerieWithTransact(Serie As String, Transaction As CLS_SqlCommandWithTransaction) As CLS_SerieInfo
            Dim id As Object
            ' NUM_DOC > 0 limits the match to positive ids. When several rows match, ExecuteScalar
            ' returns the first.
            Using cmd As New SqlClient.SqlCommand("SELECT NUM_DOC FROM [" & MOD_Funciones.GetHeaderTableName(CLS_SerieDAO.BookName, ConnectionString) & "] WHERE NUM_DOC > 0 AND Series = @s", Transaction.Connection, Transaction.Transaction)
                cmd.Parameters.AddWithValue("@s", If(Serie, ""))
                id = cmd.ExecuteScalar()
            End Using
            ' An unknown series gives Nothing.
            If id Is Nothing OrElse IsDBNull(id) Then Return Nothing
            ' GetSerie gets no transaction, so NextFolio is read again below on the transaction's
            ' connection.
            Dim s As CLS_SerieInfo = GetSerie(CInt(id))
            Using cmd As New SqlClient.SqlCommand("SELECT NextFolio FROM [" & MOD_Funciones.GetHeaderTableName(CLS_SerieDAO.BookName, ConnectionString) & "] WHERE NUM_DOC = @d", Transaction.Connection, Transaction.Transaction)
                cmd.Parameters.AddWithValue("@d", s.Id)
                Dim n = cmd.ExecuteScalar()
                ' A NULL NextFolio keeps the value GetSerie loaded.
                If n IsNot Nothing AndAlso Not IsDBNull(n) Then s.NextFolio = CInt(n)
            End Using
            Return s
        End Function

        ''' <summary>Mails the administrator when 10 % or less of the series' range is left.</summary>
        Public Sub NotifyCantidadFolios(FolioNumber As Integer, SerieInfo As CLS_SerieInfo, Config As CLS_EstuderConfigurationInfo)
            ' A LastFolio of zero or less means the range has no end, so there is nothing to warn
            ' about.
            If SerieInfo Is Nothing OrElse SerieInfo.LastFolio <= 0 Then Exit Sub
            ' For a range of 1 to 1000 with folio 900, left is 100 and total is 1000, so a mail is
            ' sent.
            CLS_FoliosControlBAL.Notify(SerieInfo.LastFolio - FolioNumber, SerieInfo.LastFolio - SerieInfo.FirstFolio + 1, SerieInfo.Serie, Config)
        End Sub
    End Class

    Public Class CLS_SucursalBAL
        Public Function GetSucursales() As List(Of CLS_SurcursalInfo)
            Return New CLS_SucursalDAO().GetSucursales()
        End Function
    End Class
End Namespace

Namespace BusinessLayer.Interfaces
    Partial Public Class CLS_InvoiceControlBAL
        ''' <summary>The folio's CFDI was stored: its reservation is released, inside the transaction.</summary>
        Public Sub SetAsProcessed(Serie As String, Folio As Integer, Rfc As String, Transaction As CLS_SqlCommandWithTransaction)
            ' Every row matching series, folio and RFC is deleted. A Nothing RFC is matched as an
            ' empty string, and no match changes nothing.
            Using cmd As New SqlClient.SqlCommand("DELETE FROM InvoiceControl WHERE Serie = @s AND Folio = @f AND Rfc = @r", Transaction.Connection, Transaction.Transaction)
                cmd.Parameters.AddWithValue("@s", Serie) : cmd.Parameters.AddWithValue("@f", Folio) : cmd.Parameters.AddWithValue("@r", If(Rfc, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
