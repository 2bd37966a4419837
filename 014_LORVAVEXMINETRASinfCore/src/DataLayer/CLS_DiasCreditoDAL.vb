' Reads, inserts, updates and replicates credit-day records, each a day count Dias and a
' Descripcion keyed by num_doc, stored in the CXP_DiasCredito book. Reads and the replication
' check look up the book's header table name through eBOOK GetHeaderTableName and query it with
' SqlHelper. Writes pass a list of field/value pairs to the eBOOK InsertinBook and UpdateinBook
' helpers. Insert and Update each have one overload that uses CONFIG.SystemConnectionString and
' one that takes a connection string; Replicate uses only the string it is given and calls the
' string-taking Update. Every method reports failures by writing a prefixed message to the console
' and throwing a new Exception with that message.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace DataLayer

    ''' <summary>
    ''' Holds no instance state; every method works only from its arguments and the shared CONFIG
    ''' connection string, so one instance can serve any number of calls.
    ''' </summary>
    Public Class CLS_DiasCreditoDAL

#Region "Constant Values" '*** Definición de constantes a utilizar en el DAL

        ''' <summary>
        ''' Book identifier passed to every eBOOK helper call; the derived BindingName and
        ''' SubSetName evaluate to "Binding-CXP_DiasCredito" and "SubSet-CXP_DiasCredito".
        ''' </summary>
        Public Const BookName As String = "CXP_DiasCredito"
        ''' <summary>
        ''' Queries in this class find the header table by calling GetHeaderTableName with BookName
        ''' at run time instead of reading this constant.
        ''' </summary>
        Public Const HeaderTableName As String = "CXP_DiasCreditoENC"
        Public Const DetailTableName As String = "CXP_DiasCreditoDET"
        Public Const BindingName As String = "Binding-" & BookName
        Public Const SubSetName As String = "SubSet-" & BookName

#End Region

#Region "Methods for EntityObject"

        ''' <summary>
        ''' Loads one record by num_doc from the system database; for Num_Doc 15 the query becomes
        ''' Select * from &lt;header table&gt; where num_doc = 15, and only the first returned row
        ''' is mapped. When no row matches, a new CLS_DiasCreditoInfo is still returned with no
        ''' fields filled from the database, so callers get an object rather than Nothing and must
        ''' check its fields to detect a miss.
        ''' </summary>
        Public Function GetEntityObject(ByVal Num_Doc As Integer) As CLS_DiasCreditoInfo

            Try

                Dim tableName As String

                tableName = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, CONFIG.SystemConnectionString)

                Dim strSQL As String = String.Format("Select * from {0} where num_doc = {1}", tableName, Num_Doc)

                Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, CONFIG.SystemConnectionString)

                Dim objeto As New CLS_DiasCreditoInfo

                If Not dt Is Nothing Then

                    If dt.Rows.Count > 0 Then

                        ' CInt, CDbl and CStr throw on a DBNull column value, and that exception
                        ' is rewrapped by the Catch below.
                        objeto.Id = CInt(dt.Rows(0).Item("num_doc"))
                        objeto.Dias = CDbl(dt.Rows(0).Item("Dias"))
                        objeto.Descripcion = CStr(dt.Rows(0).Item("Descripcion"))

                    End If

                End If

                Return objeto

            Catch ex As Exception

                ' Only the message text survives into the new exception, prefixed with the class
                ' and method name; the original exception is not attached as InnerException.
                Dim Message As String = String.Format("CLS_DiasCreditoDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)

            End Try

        End Function

        ''' <summary>
        ''' Inserts a new record in the system database and returns whatever InsertinBook returns.
        ''' num_doc is not among the fields sent. Dias is passed as a string tagged DECIMAL, and
        ''' Descripcion uses the constructor without a field type.
        ''' </summary>
        Public Function Insert(ByVal EntityObject As CLS_DiasCreditoInfo) As Integer

            Try

                If (Not EntityObject Is Nothing) Then

                    With EntityObject

                        Dim ListFields As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                        With EntityObject

                            ListFields.Add(New CLS_FieldValues("Dias", CStr(.Dias), eBOOK.DataLayer.FieldType.DECIMAL))
                            ListFields.Add(New CLS_FieldValues("Descripcion", .Descripcion))

                        End With

                        Return eBOOK.DataLayer.Functions.InsertinBook(BookName, ListFields, Nothing, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                    End With

                Else

                    ' A Nothing entity raises this message, which the Catch then prefixes with
                    ' CLS_DiasCreditoDAL.Insert.
                    Throw New Exception("No recibí el parámetro de Dias Credito.")

                End If

            Catch ex As Exception

                Dim Message As String = String.Format("CLS_DiasCreditoDAL.Insert: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)

            End Try

        End Function

        ''' <summary>
        ''' Builds the same field list as the other Insert but writes through the caller's
        ''' connection string, so the same record can go to a different database.
        ''' </summary>
        Public Function Insert(ByVal EntityObject As CLS_DiasCreditoInfo, ByVal ConnString As String) As Integer

            Try

                If (Not EntityObject Is Nothing) Then

                    With EntityObject

                        Dim ListFields As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                        With EntityObject

                            ListFields.Add(New CLS_FieldValues("Dias", CStr(.Dias), eBOOK.DataLayer.FieldType.DECIMAL))
                            ListFields.Add(New CLS_FieldValues("Descripcion", .Descripcion))

                        End With

                        Return eBOOK.DataLayer.Functions.InsertinBook(BookName, ListFields, Nothing, ConnString)

                    End With

                Else

                    Throw New Exception("No recibí el parámetro de Dias Credito.")

                End If

            Catch ex As Exception

                Dim Message As String = String.Format("CLS_DiasCreditoDAL.Insert: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)

            End Try

        End Function

        ''' <summary>
        ''' Updates the record whose key is .Id and returns UpdateinBook's result. Unlike Insert,
        ''' num_doc appears in the field list and is also passed as the key argument.
        ''' </summary>
        Public Function Update(ByVal EntityObject As CLS_DiasCreditoInfo) As Integer

            Try

                If (Not EntityObject Is Nothing) Then

                    With EntityObject

                        Dim ListFields As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                        With EntityObject

                            ListFields.Add(New CLS_FieldValues("num_doc", CStr(.Id), eBOOK.DataLayer.FieldType.DECIMAL))
                            ListFields.Add(New CLS_FieldValues("Dias", CStr(.Dias), eBOOK.DataLayer.FieldType.DECIMAL))
                            ListFields.Add(New CLS_FieldValues("Descripcion", .Descripcion))

                        End With

                        Return eBOOK.DataLayer.Functions.UpdateinBook(BookName, ListFields, Nothing, .Id, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                    End With

                Else

                    Throw New Exception("No recibí el parámetro de Dias Credito.")

                End If

            Catch ex As Exception

                Dim Message As String = String.Format("CLS_DiasCreditoDAL.Update: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)

            End Try

        End Function

        ''' <summary>
        ''' Connection-string overload of Update; Replicate calls it to overwrite a row that already
        ''' exists in the target database.
        ''' </summary>
        Public Function Update(ByVal EntityObject As CLS_DiasCreditoInfo, ByVal ConnString As String) As Integer

            Try

                If (Not EntityObject Is Nothing) Then

                    With EntityObject

                        Dim ListFields As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                        With EntityObject

                            ListFields.Add(New CLS_FieldValues("num_doc", CStr(.Id), eBOOK.DataLayer.FieldType.DECIMAL))
                            ListFields.Add(New CLS_FieldValues("Dias", CStr(.Dias), eBOOK.DataLayer.FieldType.DECIMAL))
                            ListFields.Add(New CLS_FieldValues("Descripcion", .Descripcion))

                        End With

                        Return eBOOK.DataLayer.Functions.UpdateinBook(BookName, ListFields, Nothing, .Id, ConnString)

                    End With

                Else

                    Throw New Exception("No recibí el parámetro de Dias Credito.")

                End If

            Catch ex As Exception

                Dim Message As String = String.Format("CLS_DiasCreditoDAL.Update: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)

            End Try

        End Function

        ''' <summary>
        ''' Makes the target database match EntityObject. If that database's header table already
        ''' has a row with the same num_doc, the row is updated; otherwise a row carrying that
        ''' num_doc is inserted. The results of Update and InsertinBook are discarded and ret is
        ''' never changed, so the method always returns 0.
        ''' </summary>
        Public Function Replicate(ByVal EntityObject As CLS_DiasCreditoInfo, ByVal ConnString As String) As Integer

            Dim ret As Integer = 0

            Try

                Dim tableName As String

                tableName = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, ConnString)

                Dim strSQL As String = String.Format("Select * from {0} where num_doc = {1}", tableName, EntityObject.Id)

                Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, ConnString)

                ' The existence check runs before any write, so a record that is already present
                ' is updated rather than inserted a second time.
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                    Update(EntityObject, ConnString)

                Else

                    ' The new row here is given the source num_doc, so later replicas find it.
                    Dim ListFields As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)
                    ' This list matches Update's, with num_doc first and both numeric values
                    ' tagged DECIMAL, unlike Insert's list, which has no key.
                    ListFields.Add(New CLS_FieldValues("num_doc", CStr(EntityObject.Id), eBOOK.DataLayer.FieldType.DECIMAL))
                    ListFields.Add(New CLS_FieldValues("Dias", CStr(EntityObject.Dias), eBOOK.DataLayer.FieldType.DECIMAL))
                    ListFields.Add(New CLS_FieldValues("Descripcion", EntityObject.Descripcion))
                    eBOOK.DataLayer.Functions.InsertinBook(BookName, ListFields, Nothing, ConnString)

                End If

                Return ret

            Catch ex As Exception

                Dim Message As String = String.Format("CLS_DiasCreditoDAL.Replicate: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)

            End Try

        End Function

#End Region

    End Class

End Namespace
