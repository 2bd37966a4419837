' Stand-in: the data layer of the ePrivemexRespuestas book (no copy holds it), written from CLS_PrivemexRespuestasBAL's calls.
Imports System.Reflection
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace DataLayer
    ''' <summary>
    ''' Maps rows of the ePrivemexRespuestas header table to and from CLS_PrivemexRespuestasInfo
    ''' through the Columns map, which links property names to column names. Insert and Update also
    ''' rewrite the answer's depositors.
    ''' </summary>
    Public Class CLS_PrivemexRespuestasDAL
        Public Const BookName As String = "ePrivemexRespuestas"
        Public Property ConnectionString As String = ""

        ''' <summary>Column name of each property (CLS_PrivemexRespuestasInfo.FieldName constants).</summary>
        Private Shared ReadOnly Columns As Dictionary(Of String, String) = GetType(CLS_PrivemexRespuestasInfo.FieldName).GetFields(BindingFlags.Public Or BindingFlags.Static).ToDictionary(Function(f) f.Name, Function(f) CStr(f.GetValue(Nothing)))

        ''' <summary>
        ''' The where text is appended after "num_doc &gt; 0", so it must be empty or begin with "
        ''' AND". The args are passed on with it to SinfSql.Table.
        ''' </summary>
        Private Function Rows(ByVal where As String, ByVal ParamArray args() As Object) As DataTable
            Return SinfSql.Table(ConnectionString, "SELECT * FROM " & SinfSql.HeaderTable(BookName, ConnectionString) & " WHERE num_doc > 0" & where, args)
        End Function

        ''' <summary>
        ''' A null row gives Nothing.
        ''' </summary>
        Public Function GetEntityObject(ByVal EntityRow As DataRow) As CLS_PrivemexRespuestasInfo
            If EntityRow Is Nothing Then Return Nothing
            Dim info As New CLS_PrivemexRespuestasInfo
            For Each c In Columns
                ' A column that is missing from the row, or that holds DBNull, leaves its property
                ' at the default value.
                If EntityRow.Table.Columns.Contains(c.Value) AndAlso Not IsDBNull(EntityRow(c.Value)) Then
                    Dim p = GetType(CLS_PrivemexRespuestasInfo).GetProperty(c.Key)
                    ' ChangeType converts the stored value to the property's type. GetProperty
                    ' gives Nothing for a constant name that has no matching property.
                    p.SetValue(info, Convert.ChangeType(EntityRow(c.Value), p.PropertyType), Nothing)
                End If
            Next
            Return info
        End Function

        Public Function GetEntityObject() As List(Of CLS_PrivemexRespuestasInfo)
            ' Returns one object for each stored row with num_doc > 0.
            Return Rows("").Rows.Cast(Of DataRow).Select(AddressOf GetEntityObject).ToList()
        End Function

        Public Function GetEntityObject(ByVal Id As Integer) As CLS_PrivemexRespuestasInfo
            Return GetEntityObject(GetEntityRow(Id))
        End Function

        Public Function GetEntityObjectByResponseId(ByVal ResponseId As Integer) As CLS_PrivemexRespuestasInfo
            ' When several rows share a ResponseId, only the first row of the result is used.
            Dim t = Rows(" AND ResponseId = @p0", ResponseId)
            Return If(t.Rows.Count = 0, Nothing, GetEntityObject(t.Rows(0)))
        End Function

        ''' <summary>A copy of the stored row, not yet in its table (the answer screen adds it to the table itself).</summary>
        Public Function GetEntityRow(ByVal Id As Integer) As DataRow
            Dim t = Rows(" AND num_doc = @p0", Id)
            If t.Rows.Count = 0 Then Return Nothing
            ' Copies the values into a new row of the same table and then clears the table. The
            ' row that comes back is therefore not in the table's rows, but its Table still
            ' supplies the columns that GetEntityObject checks.
            Dim r = t.NewRow() : r.ItemArray = t.Rows(0).ItemArray : t.Rows.Clear()
            Return r
        End Function

        Public Function GetEntityRow(ByVal EntityObject As CLS_PrivemexRespuestasInfo) As DataRow
            Return GetEntityRow(EntityObject.Id)
        End Function

        ''' <summary>Responses matching the set fields of EntityObject (ResponseId, Contrato, NombreArchivo; Estado unless IgnoreStatus).</summary>
        Public Function FindResponse(ByVal EntityObject As CLS_PrivemexRespuestasInfo, ByVal IgnoreStatus As Boolean) As List(Of CLS_PrivemexRespuestasInfo)
            ' A ResponseId of 0 or an empty string turns off that filter, and null strings are
            ' sent as empty. For example, ResponseId 0, Contrato "C1" and IgnoreStatus True filter
            ' on Contrato alone.
            Dim t = Rows(" AND (@p0 = 0 OR ResponseId = @p0) AND (@p1 = '' OR Contrato = @p1) AND (@p2 = '' OR NombreArchivo = @p2) AND (@p3 = '' OR Estado = @p3)",
                         EntityObject.ResponseId, If(EntityObject.Contrato, ""), If(EntityObject.NombreArchivo, ""), If(IgnoreStatus, "", If(EntityObject.Estado, "")))
            Return t.Rows.Cast(Of DataRow).Select(AddressOf GetEntityObject).ToList()
        End Function

        Private Function Values(ByVal EntityObject As CLS_PrivemexRespuestasInfo) As List(Of CLS_FieldValues)
            ' Id is left out of the written values. Update passes it on its own as the num_doc of
            ' the row to change.
            Return Columns.Where(Function(c) c.Key <> "Id").Select(Function(c) New CLS_FieldValues(c.Value, GetType(CLS_PrivemexRespuestasInfo).GetProperty(c.Key).GetValue(EntityObject, Nothing))).ToList()
        End Function

        Public Function Insert(ByVal EntityObject As CLS_PrivemexRespuestasInfo) As Integer
            ' The depositors are saved before the answer row, so they are already replaced if the
            ' answer's own write fails.
            SaveDepositantes(EntityObject)
            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, Values(EntityObject), Nothing, SinfSql.Conn(ConnectionString))
        End Function

        Public Function Update(ByVal EntityObject As CLS_PrivemexRespuestasInfo) As Integer
            SaveDepositantes(EntityObject)
            Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, Values(EntityObject), Nothing, EntityObject.Id, SinfSql.Conn(ConnectionString))
        End Function

        ''' <summary>The depositors of the answer go to ePrivemexDepositantes under its ResponseId (replacing those stored before).</summary>
        Private Sub SaveDepositantes(ByVal EntityObject As CLS_PrivemexRespuestasInfo)
            ' A Nothing list leaves the stored depositors as they are, while an empty list deletes
            ' them all.
            If EntityObject.Depositantes Is Nothing Then Return
            Dim book = CLS_PrivemexDepositantesBAL.BookName
            SinfSql.Exec(ConnectionString, "DELETE FROM " & SinfSql.HeaderTable(book, ConnectionString) & " WHERE num_doc > 0 AND ResponseId = @p0", EntityObject.ResponseId)
            For Each d In EntityObject.Depositantes
                ' Each depositor is written by the same reflection mapping as the answer, with Id
                ' left out.
                CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(book, GetType(CLS_PrivemexDepositantesInfo.FieldName).GetFields().Where(Function(f) f.Name <> "Id").Select(Function(f) New CLS_FieldValues(CStr(f.GetValue(Nothing)), GetType(CLS_PrivemexDepositantesInfo).GetProperty(f.Name).GetValue(d, Nothing))).ToList(), Nothing, SinfSql.Conn(ConnectionString))
            Next
        End Sub

        Public Function Delete(ByVal Id As Integer) As Integer
            ' Deletes by num_doc alone and returns what Exec returns.
            Return SinfSql.Exec(ConnectionString, "DELETE FROM " & SinfSql.HeaderTable(BookName, ConnectionString) & " WHERE num_doc = @p0", Id)
        End Function
    End Class
End Namespace
