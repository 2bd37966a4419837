' Reads and writes credit-day records (a day count `Dias` plus a description) stored in the book
' named by `BookName`. Reads resolve the physical header table with `Functions.GetHeaderTableName`
' and then select by `num_doc`. Writes build a list of `CLS_FieldValues` (field name, string
' value, field type) and pass it to `Functions.InsertinBook` or `UpdateinBook`, with Nothing as
' the second list. Insert and Update each have one overload using `CONFIG.SystemConnectionString`
' and one taking an explicit connection string. `Replicate` uses the explicit-string path to
' upsert a record into another database while keeping its `num_doc`. Each method writes its error
' to the console and throws a new Exception whose message starts with the class and method name.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DataLayer
Public Class CLS_DiasCreditoDAL
#Region "Miembros"
    ''' <summary>
    ''' `BookName` is the key passed to every `Functions` call in this class, so it is what ties
    ''' these methods to the stored records.
    ''' </summary>
    Public Const BookName As String = "CXP_DiasCredito"
    Public Const HeaderTableName = "CXP_DiasCreditoENC"
    Public Const DetailTableName = "CXP_DiasCreditoDET"
    Public Const BindingName = "Binding-CXP_DiasCredito"
    Public Const SubSetName = "SubSet-CXP_DiasCredito"
#End Region

#Region "Store Procedures"

#End Region

#Region "Metodos"
    ''' <summary>
    ''' A new `CLS_DiasCreditoInfo` is returned even when no row matches, so callers cannot test for
    ''' Nothing. For example, `Num_Doc` 7 with no row yields an object holding only its default
    ''' values.
    ''' </summary>
    Public Function GetEntityObject(ByVal Num_Doc As Integer) As CLS_DiasCreditoInfo
        Try
            Dim strTableName = Functions.GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
            ' The table name is only known at run time, so the query text is built by formatting,
            ' and only the first returned row is read.
            Dim dtbControlData = SqlHelper.ExecuteDatatable(String.Format("Select * from {0} where num_doc = {1}", strTableName, Num_Doc), CONFIG.SystemConnectionString)
            Dim oControl As New CLS_DiasCreditoInfo
            With oControl
                If dtbControlData IsNot Nothing Then
                    If dtbControlData.Rows.Count > 0 Then
                        ' `CInt`, `CDbl` and `CStr` throw on `DBNull`, so a null column in the row
                        ' ends up in the Catch and is rethrown with the method prefix.
                        .Id = CInt(dtbControlData.Rows(0).Item("num_doc"))
                        .Dias = CDbl(dtbControlData.Rows(0).Item("Dias"))
                        .Descripcion = CStr(dtbControlData.Rows(0).Item("Descripcion"))
                    End If
                End If
            End With
            Return oControl
        Catch ex As Exception
            Dim strMessage As String = $"CLS_DiasCreditoDAL.GetEntityObject: {ex.Message}"
            Console.WriteLine(strMessage)
            ' Only the message text is carried into the new Exception, so callers see neither the
            ' original exception type nor its stack trace.
            Throw New Exception(strMessage)
        End Try
    End Function

    Public Function Insert(ByVal EntityObject As CLS_DiasCreditoInfo) As Integer
        Try
            If EntityObject IsNot Nothing Then

                Dim lstFields As New List(Of CLS_FieldValues)
                With EntityObject
                    ' `num_doc` is not in the list, so the identifier is left to `InsertinBook`,
                    ' and its integer result is what Insert returns. `CStr` formats `Dias` with
                    ' the current culture, so 2.5 can become "2,5".
                    lstFields.Add(New CLS_FieldValues("Dias", CStr(.Dias), FieldType.ftFormula))
                    lstFields.Add(New CLS_FieldValues("Descripcion", .Descripcion, FieldType.ftTextW))
                End With

                Return Functions.InsertinBook(BookName, lstFields, Nothing, CONFIG.SystemConnectionString)
            Else
                ' This throw happens inside the Try, so the caller receives
                ' "CLS_DiasCreditoDAL.Insert: " followed by this text.
                Throw New Exception("No recibí el parámetro de Dias Credito.")
            End If
        Catch ex As Exception
            Dim strMessage As String = $"CLS_DiasCreditoDAL.Insert: {ex.Message}"
            Console.WriteLine(strMessage)
            Throw New Exception(strMessage)
        End Try
    End Function

    ''' <summary>
    ''' The body matches the overload above, except that the insert goes to `ConnString` instead of
    ''' the system connection.
    ''' </summary>
    Public Function Insert(ByVal EntityObject As CLS_DiasCreditoInfo, ByVal ConnString As String) As Integer
        Try
            If EntityObject IsNot Nothing Then

                Dim lstFields As New List(Of CLS_FieldValues)
                With EntityObject
                    lstFields.Add(New CLS_FieldValues("Dias", CStr(.Dias), FieldType.ftFormula))
                    lstFields.Add(New CLS_FieldValues("Descripcion", .Descripcion, FieldType.ftTextW))
                End With

                Return Functions.InsertinBook(BookName, lstFields, Nothing, ConnString)
            Else
                Throw New Exception("No recibí el parámetro de Dias Credito.")
            End If
        Catch ex As Exception
            Dim strMessage As String = $"CLS_DiasCreditoDAL.Insert: {ex.Message}"
            Console.WriteLine(strMessage)
            Throw New Exception(strMessage)
        End Try
    End Function

    Public Function Update(ByVal EntityObject As CLS_DiasCreditoInfo) As Integer
        Try
            If EntityObject IsNot Nothing Then

                Dim lstFields As New List(Of CLS_FieldValues)
                With EntityObject
                    ' `num_doc` is sent as a field, and `Id` is also passed separately to
                    ' `UpdateinBook` as the record to update.
                    lstFields.Add(New CLS_FieldValues("num_doc", CStr(.Id), FieldType.ftFormula))
                    lstFields.Add(New CLS_FieldValues("Dias", CStr(.Dias), FieldType.ftFormula))
                    lstFields.Add(New CLS_FieldValues("Descripcion", .Descripcion, FieldType.ftTextW))
                End With

                Return Functions.UpdateinBook(BookName, lstFields, Nothing, EntityObject.Id, CONFIG.SystemConnectionString)
            Else
                Throw New Exception("No recibí el parámetro de Dias Credito.")
            End If
        Catch ex As Exception
            Dim strMessage As String = $"CLS_DiasCreditoDAL.Update: {ex.Message}"
            Console.WriteLine(strMessage)
            Throw New Exception(strMessage)
        End Try
    End Function

    Public Function Update(ByVal EntityObject As CLS_DiasCreditoInfo, ByVal ConnString As String) As Integer
        Try
            If EntityObject IsNot Nothing Then

                Dim lstFields As New List(Of CLS_FieldValues)
                With EntityObject
                    lstFields.Add(New CLS_FieldValues("num_doc", CStr(.Id), FieldType.ftFormula))
                    lstFields.Add(New CLS_FieldValues("Dias", CStr(.Dias), FieldType.ftFormula))
                    lstFields.Add(New CLS_FieldValues("Descripcion", .Descripcion, FieldType.ftTextW))
                End With

                Return Functions.UpdateinBook(BookName, lstFields, Nothing, EntityObject.Id, ConnString)
            Else
                Throw New Exception("No recibí el parámetro de Dias Credito.")
            End If
        Catch ex As Exception
            Dim strMessage As String = $"CLS_DiasCreditoDAL.Update: {ex.Message}"
            Console.WriteLine(strMessage)
            Throw New Exception(strMessage)
        End Try
    End Function

    ''' <summary>
    ''' `Replicate` looks in `ConnString`'s header table for the same `num_doc`. If the row exists
    ''' it updates it; otherwise it inserts with `num_doc` listed explicitly so the copy keeps the
    ''' source identifier. `intResult` is never assigned, so the method returns 0 on both paths.
    ''' `EntityObject` is not null-checked, so Nothing fails at `EntityObject.Id` and is wrapped by
    ''' the Catch.
    ''' </summary>
    Public Function Replicate(ByVal EntityObject As CLS_DiasCreditoInfo, ByVal ConnString As String) As Integer
        Dim intResult As Integer = 0
        Try
            Dim strTableName = Functions.GetHeaderTableName(BookName, ConnString)
            Dim dtbObjectData = SqlHelper.ExecuteDatatable(String.Format("Select * from {0} where num_doc = {1}", strTableName, EntityObject.Id), ConnString)
            If dtbObjectData IsNot Nothing AndAlso dtbObjectData.Rows.Count > 0 Then
                ' Update's return value is discarded. An error raised inside Update arrives here
                ' already prefixed with "CLS_DiasCreditoDAL.Update:" and gets a second prefix
                ' naming `Replicate`.
                Update(EntityObject, ConnString)
            Else
                Dim lstFields As New List(Of CLS_FieldValues)
                lstFields.Add(New CLS_FieldValues("num_doc", CStr(EntityObject.Id), FieldType.ftFormula))
                lstFields.Add(New CLS_FieldValues("Dias", CStr(EntityObject.Dias), FieldType.ftFormula))
                lstFields.Add(New CLS_FieldValues("Descripcion", EntityObject.Descripcion, FieldType.ftTextW))
                Functions.InsertinBook(BookName, lstFields, Nothing, ConnString)
            End If

            Return intResult
        Catch ex As Exception
            Dim strMessage As String = $"CLS_DiasCreditoDAL.Replicate: {ex.Message}"
            Console.WriteLine(strMessage)
            Throw New Exception(strMessage)
        End Try
    End Function
#End Region

End Class
End Namespace
