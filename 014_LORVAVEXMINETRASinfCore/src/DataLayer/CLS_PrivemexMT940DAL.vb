' Maps MT940 statement header rows to CLS_PrivemexMT940Info objects and back. Reads use a direct
' SQL query, and writes go through the eBOOK Functions helpers. GetEntityObject looks up the
' book's configured header table, selects the row whose NUM_DOC matches the id and copies each
' column into a new entity. Insert and Update both build the same list of nine string field values
' from the entity and pass it to the book helpers under BookName with no second list; Update also
' sends num_doc and passes the entity's Id separately. All three methods share
' CONFIG.SystemConnectionString and report failures the same way.
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.GLOBAL.FOUNDATION
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace DataLayer

    ''' <summary>
    ''' Reads and writes MT940 statement headers in the ePrivemexMT940 document book, identified by
    ''' document number (num_doc).
    ''' </summary>
    Public Class CLS_PrivemexMT940DAL

        ''' <summary>
        ''' Key passed to GetHeaderTableName, InsertinBook and UpdateinBook, and the base of
        ''' SubSetName.
        ''' </summary>
        Public Const BookName As String = "ePrivemexMT940"
        ''' <summary>
        ''' Evaluates to "SubSet-ePrivemexMT940".
        ''' </summary>
        Public Const SubSetName As String = "SubSet-" & BookName

        Public Const HeaderTableName As String = "ePrivemexMT940ENC"

        Public Const DetailTableName As String = "ePrivemexMT940DET"


        ''' <summary>
        ''' Returns a filled entity when a row is found, otherwise a freshly constructed one with
        ''' whatever defaults CLS_PrivemexMT940Info sets, so callers cannot test for Nothing to
        ''' detect a missing document.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_PrivemexMT940Info
            Try
                ' This local shadows the HeaderTableName constant, so the query uses the table
                ' name configured for the book rather than "ePrivemexMT940ENC".
                Dim HeaderTableName As String = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
                ' Id is an Integer, so it is formatted into the query as a bare number; for Id 15
                ' the text ends in "where NUM_DOC = 15".
                Dim SQL As String = String.Format("Select * from {0} where NUM_DOC = {1}", HeaderTableName, Id)

                Dim Dt As DataTable = SqlHelper.ExecuteDatatable(SQL, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim EntityObject As CLS_PrivemexMT940Info = New CLS_PrivemexMT940Info()

                ' Only the first row is read; any further rows with the same NUM_DOC are ignored.
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                    ' IIf evaluates both branches before choosing, so the row value is read even
                    ' when it is DBNull; a null num_doc becomes an empty string, leaving the
                    ' conversion to whatever type Id has.
                    EntityObject.Id = IIf(IsDBNull(Dt.Rows(0)("num_doc")), "", Dt.Rows(0)("num_doc"))
                    ' HeaderFile, TransactionReferenceNumber and RelatedReference fall back to 0
                    ' on DBNull, while the remaining columns fall back to an empty string.
                    EntityObject.HeaderFile = IIf(IsDBNull(Dt.Rows(0)("HeaderFile")), 0, Dt.Rows(0)("HeaderFile"))
                    EntityObject.TransactionReferenceNumber = IIf(IsDBNull(Dt.Rows(0)("TransactionReferenceNumber")), 0, Dt.Rows(0)("TransactionReferenceNumber"))
                    EntityObject.RelatedReference = IIf(IsDBNull(Dt.Rows(0)("RelatedReference")), 0, Dt.Rows(0)("RelatedReference"))
                    EntityObject.AccountIdentification = IIf(IsDBNull(Dt.Rows(0)("AccountIdentification")), "", Dt.Rows(0)("AccountIdentification"))
                    EntityObject.StatementNumber = IIf(IsDBNull(Dt.Rows(0)("StatementNumber")), "", Dt.Rows(0)("StatementNumber"))
                    EntityObject.OpeningBalance = IIf(IsDBNull(Dt.Rows(0)("OpeningBalance")), "", Dt.Rows(0)("OpeningBalance"))
                    EntityObject.StatementLine = IIf(IsDBNull(Dt.Rows(0)("StatementLine")), "", Dt.Rows(0)("StatementLine"))
                    EntityObject.OrderingCustomer = IIf(IsDBNull(Dt.Rows(0)("OrderingCustomer")), "", Dt.Rows(0)("OrderingCustomer"))
                    EntityObject.ClosingBalance = IIf(IsDBNull(Dt.Rows(0)("ClosingBalance")), "", Dt.Rows(0)("ClosingBalance"))
                End If

                Return EntityObject
            Catch ex As Exception
                ' Any failure, including an unknown column name in the row lookups above, is
                ' written to the console and rethrown as a plain Exception carrying only the
                ' prefixed message text.
                Dim strError As String = String.Format("CLS_PrivemexMT940DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Returns the value reported by InsertinBook; num_doc is not among the fields sent.
        ''' </summary>
        Public Function Insert(ByVal EntityObject As CLS_PrivemexMT940Info) As Integer
            Try
                If EntityObject IsNot Nothing Then

                    With EntityObject

                        Dim HeaderFieldValues As New List(Of CLS_FieldValues)
                        With EntityObject
                            ' Every field is tagged FieldType.String, including HeaderFile and the
                            ' two references that GetEntityObject defaults to 0.
                            HeaderFieldValues.Add(New CLS_FieldValues("HeaderFile", .HeaderFile, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("TransactionReferenceNumber", .TransactionReferenceNumber, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("RelatedReference", .RelatedReference, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("AccountIdentification", .AccountIdentification, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("StatementNumber", .StatementNumber, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("OpeningBalance", .OpeningBalance, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("StatementLine", .StatementLine, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("OrderingCustomer", .OrderingCustomer, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("ClosingBalance", .ClosingBalance, FieldType.String))
                        End With

                        ' The third argument is Nothing, so no second field list accompanies the
                        ' header values.
                        Insert = Functions.InsertinBook(BookName, HeaderFieldValues, Nothing, CONFIG.SystemConnectionString)

                    End With

                Else
                    ' The throw lands in the Catch below, so the caller sees this text behind the
                    ' "CLS_PrivemexMT940DAL.Insert:" prefix.
                    Throw New Exception("No recibí el parámetro de .")
                End If

                Return Insert

            Catch ex As Exception
                Dim strError As String = String.Format("CLS_PrivemexMT940DAL.Insert: {0}", ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Mirrors Insert, but adds num_doc as the first field and returns what UpdateinBook
        ''' reports.
        ''' </summary>
        Public Function Update(ByVal EntityObject As CLS_PrivemexMT940Info) As Integer
            Try
                If EntityObject IsNot Nothing Then

                    With EntityObject

                        Dim HeaderFieldValues As New List(Of CLS_FieldValues)
                        With EntityObject
                            ' Id is turned into text with CStr yet tagged FieldType.Integer; for
                            ' example, Id 15 travels as "15".
                            HeaderFieldValues.Add(New CLS_FieldValues("num_doc", CStr(.Id), FieldType.Integer))
                            HeaderFieldValues.Add(New CLS_FieldValues("HeaderFile", .HeaderFile, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("TransactionReferenceNumber", .TransactionReferenceNumber, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("RelatedReference", .RelatedReference, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("AccountIdentification", .AccountIdentification, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("StatementNumber", .StatementNumber, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("OpeningBalance", .OpeningBalance, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("StatementLine", .StatementLine, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("OrderingCustomer", .OrderingCustomer, FieldType.String))
                            HeaderFieldValues.Add(New CLS_FieldValues("ClosingBalance", .ClosingBalance, FieldType.String))
                        End With

                        ' .Id is passed as its own argument as well as inside the field list.
                        Update = Functions.UpdateinBook(BookName, HeaderFieldValues, Nothing, .Id, CONFIG.SystemConnectionString)

                    End With

                Else
                    ' As in Insert, this message reaches the caller behind the
                    ' "CLS_PrivemexMT940DAL.Update:" prefix.
                    Throw New Exception("No recibí el parámetro de .")
                End If

                Return Update

            Catch ex As Exception
                Dim strError As String = String.Format("CLS_PrivemexMT940DAL.Update: {0}", ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            Finally

            End Try
        End Function

    End Class
End Namespace
