' Maps one header record of the ePrivemexMT940 book to and from a CLS_PrivemexMT940Info object.
' GetEntityObject resolves the book's header table through Functions and copies the matching row's
' columns into the object. Insert and Update build a list of column name and value pairs from the
' same nine fields and hand it to Functions. Every method catches any exception, writes a message
' prefixed with the class and method name to the console, and throws a new exception carrying that
' message.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess


Namespace DataLayer
''' <summary>
''' Reads and writes the header record of the ePrivemexMT940 book. Every call uses the system
''' connection string from the global configuration.
''' </summary>
Public Class CLS_PrivemexMT940DAL

    ''' <summary>
    ''' BookName is the key passed to every Functions call in this class, both for the table name
    ''' lookup and for writes.
    ''' </summary>
    Public Const BookName As String = "ePrivemexMT940"
    Public Const SubSetName As String = "SubSet-ePrivemexMT940"
    Public Const HeaderTableName As String = "ePrivemexMT940ENC"
    Public Const DetailTableName As String = "ePrivemexMT940DET"


    ''' <summary>
    ''' Id is matched against the NUM_DOC column of the header table that Functions resolves at call
    ''' time.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As CLS_PrivemexMT940Info

        Try
            'Traer los datos de la tabla maestra del libro
            Dim strHeaderTableName As String = Functions.GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)
            ' Id is an Integer, so only digits are placed into the query text. If more than one
            ' row matches, only the first one is read below.
            Dim tblEntityObjects As DataTable = SqlHelper.ExecuteDatatable(String.Format("Select * from {0} where NUM_DOC = {1}", strHeaderTableName, Id), [GLOBAL].CONFIG.SystemConnectionString)

            Dim eo As New CLS_PrivemexMT940Info
            ' When nothing matches, an empty CLS_PrivemexMT940Info is returned rather than Nothing,
            ' so callers can't detect a missing record by checking for null.
            If Not tblEntityObjects Is Nothing AndAlso tblEntityObjects.Rows.Count > 0 Then
                ' IIf evaluates both branches before choosing, and its Object result is converted
                ' to the property's type on assignment. A DBNull column is replaced by an empty
                ' string here and in the later string-like fields.
                eo.Id = IIf(IsDBNull(tblEntityObjects.Rows(0)("num_doc")), "", tblEntityObjects.Rows(0)("num_doc"))
                ' Unlike the other fields, HeaderFile, TransactionReferenceNumber and
                ' RelatedReference fall back to 0 rather than an empty string when the column is
                ' DBNull.
                eo.HeaderFile = IIf(IsDBNull(tblEntityObjects.Rows(0)("HeaderFile")), 0, tblEntityObjects.Rows(0)("HeaderFile"))
                eo.TransactionReferenceNumber = IIf(IsDBNull(tblEntityObjects.Rows(0)("TransactionReferenceNumber")), 0, tblEntityObjects.Rows(0)("TransactionReferenceNumber"))
                eo.RelatedReference = IIf(IsDBNull(tblEntityObjects.Rows(0)("RelatedReference")), 0, tblEntityObjects.Rows(0)("RelatedReference"))
                eo.AccountIdentification = IIf(IsDBNull(tblEntityObjects.Rows(0)("AccountIdentification")), "", tblEntityObjects.Rows(0)("AccountIdentification"))
                eo.StatementNumber = IIf(IsDBNull(tblEntityObjects.Rows(0)("StatementNumber")), "", tblEntityObjects.Rows(0)("StatementNumber"))
                eo.OpeningBalance = IIf(IsDBNull(tblEntityObjects.Rows(0)("OpeningBalance")), "", tblEntityObjects.Rows(0)("OpeningBalance"))
                eo.StatementLine = IIf(IsDBNull(tblEntityObjects.Rows(0)("StatementLine")), "", tblEntityObjects.Rows(0)("StatementLine"))
                eo.OrderingCustomer = IIf(IsDBNull(tblEntityObjects.Rows(0)("OrderingCustomer")), "", tblEntityObjects.Rows(0)("OrderingCustomer"))
                eo.ClosingBalance = IIf(IsDBNull(tblEntityObjects.Rows(0)("ClosingBalance")), "", tblEntityObjects.Rows(0)("ClosingBalance"))
            End If
            Return eo

        Catch ex As Exception
            ' Only the message text of the caught exception is carried forward, prefixed with the
            ' class and method name, and it is also echoed to the console.
            Dim ErrorDesc As String = String.Format("CLS_PrivemexMT940DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(ErrorDesc)
            Throw New Exception(ErrorDesc)
        End Try

    End Function

    ''' <summary>
    ''' Returns whatever Functions.InsertinBook returns for the new record.
    ''' </summary>
    Public Function Insert(ByVal EntityObject As CLS_PrivemexMT940Info) As Integer

        ' A Nothing argument raises an exception here, which the Catch below rewraps with the
        ' Insert prefix.
        Try
            'Verificamos los parámetros
            If EntityObject Is Nothing Then Throw New Exception("No recibí el parámetro de .")


            ' The Id is not sent, so the record's num_doc value is left to InsertinBook. The
            ' column names must match the header table's columns, which GetEntityObject reads back
            ' by the same names.
            Dim Values As New List(Of CLS_FieldValues)
            With EntityObject
                'HEADER
                Values.Add(New CLS_FieldValues("HeaderFile", .HeaderFile))
                Values.Add(New CLS_FieldValues("TransactionReferenceNumber", .TransactionReferenceNumber))
                Values.Add(New CLS_FieldValues("RelatedReference", .RelatedReference))
                Values.Add(New CLS_FieldValues("AccountIdentification", .AccountIdentification))
                Values.Add(New CLS_FieldValues("StatementNumber", .StatementNumber))
                Values.Add(New CLS_FieldValues("OpeningBalance", .OpeningBalance))
                Values.Add(New CLS_FieldValues("StatementLine", .StatementLine))
                Values.Add(New CLS_FieldValues("OrderingCustomer", .OrderingCustomer))
                Values.Add(New CLS_FieldValues("ClosingBalance", .ClosingBalance))
            End With

            ' The second Nothing argument is passed where no further list is supplied, and the
            ' call uses the same system connection as the reads.
            Return Functions.InsertinBook(BookName, Values, Nothing, [GLOBAL].CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim ErrorDesc As String = String.Format("CLS_PrivemexMT940DAL.Insert: {0}", ex.Message)
            Console.WriteLine(ErrorDesc)
            Throw New Exception(ErrorDesc)
        End Try


    End Function

    ''' <summary>
    ''' Rewrites all nine fields of the record whose num_doc equals EntityObject.Id.
    ''' </summary>
    Public Function Update(ByVal EntityObject As CLS_PrivemexMT940Info) As Integer

        Try
            If EntityObject Is Nothing Then Throw New Exception("No recibí el parámetro de .")

            With EntityObject


                ' The list starts with num_doc tagged as the primary key, and the same Id is also
                ' passed as its own argument to UpdateinBook. The two must agree.
                Dim Values As New List(Of CLS_FieldValues)
                With EntityObject
                    'HEADER
                    Values.Add(New CLS_FieldValues("num_doc", .Id, ModEnums.FieldType.PrimaryKey))

                    ' These nine pairs mirror Insert, so a column added there also needs adding
                    ' here.
                    Values.Add(New CLS_FieldValues("HeaderFile", .HeaderFile))
                    Values.Add(New CLS_FieldValues("TransactionReferenceNumber", .TransactionReferenceNumber))
                    Values.Add(New CLS_FieldValues("RelatedReference", .RelatedReference))
                    Values.Add(New CLS_FieldValues("AccountIdentification", .AccountIdentification))
                    Values.Add(New CLS_FieldValues("StatementNumber", .StatementNumber))
                    Values.Add(New CLS_FieldValues("OpeningBalance", .OpeningBalance))
                    Values.Add(New CLS_FieldValues("StatementLine", .StatementLine))
                    Values.Add(New CLS_FieldValues("OrderingCustomer", .OrderingCustomer))
                    Values.Add(New CLS_FieldValues("ClosingBalance", .ClosingBalance))
                End With


                'Actualizamos
                Return Functions.UpdateinBook(BookName, Values, Nothing, .Id, [GLOBAL].CONFIG.SystemConnectionString)

            End With
        Catch ex As Exception
            ' Exceptions from the null check and from UpdateinBook both end up here and are
            ' rethrown with the Update prefix.
            Dim ErrorDesc As String = String.Format("CLS_PrivemexMT940DAL.Update: {0}", ex.Message)
            Console.WriteLine(ErrorDesc)
            Throw New Exception(ErrorDesc)
        End Try

    End Function


End Class
End Namespace
