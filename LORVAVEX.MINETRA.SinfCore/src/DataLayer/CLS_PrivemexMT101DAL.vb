' Loads, inserts and updates one MT101 header record through the shared eBOOK data layer. The book
' name and the system connection string from GLOBAL.CONFIG are used by every method.
' GetEntityObject resolves the physical header table from the book name, reads one row by NUM_DOC
' and copies each column into a CLS_PrivemexMT101Info, substituting "" or 0 for DBNull. Insert and
' Update turn the same entity properties into a CLS_FieldValues list and hand it to InsertinBook
' or UpdateinBook. Every method reports failures the same way: it writes a message prefixed with
' its own name to the console and throws a new Exception.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA
Namespace DataLayer
    ''' <summary>
    ''' Reads, inserts and updates MT101 transfer requests stored in the ePrivemexMT101 book, one
    ''' header row per request keyed by NUM_DOC.
    ''' </summary>
    Public Class CLS_PrivemexMT101DAL

        ''' <summary>
        ''' Every eBOOK call in this class is keyed by this book name. GetEntityObject looks up the
        ''' real header table from it at run time instead of using HeaderTableName.
        ''' </summary>
        Public Const BookName As String = "ePrivemexMT101"
        Public Const SubSetName As String = "SubSet-ePrivemexMT101"
        Public Const HeaderTableName As String = "ePrivemexMT101ENC"
        Public Const DetailTableName As String = "ePrivemexMT101DET"

        Public Function GetEntityObject(ByVal Id As Integer) As CLS_PrivemexMT101Info
            '
            ' Devuelve una entidad de ePrivemexMT101 dada la clave primaria
            '
            Try
                ' The table name is looked up on every read, so each GetEntityObject call makes
                ' one extra call before the SELECT runs.
                Dim HeaderTable As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)
                ' Id is an Integer, so it is formatted as plain digits. For example, 42 produces
                ' "where NUM_DOC = 42" against the resolved header table.
                Dim Tb As DataTable = DataAccess.SqlHelper.ExecuteDatatable(String.Format("Select * from {0} where NUM_DOC = {1}", HeaderTable, Id), [GLOBAL].CONFIG.SystemConnectionString)
                Dim CLSPrivemexMT101 As New CLS_PrivemexMT101Info
                ' When no row matches, the method returns a freshly constructed entity rather than
                ' Nothing, so a missing record does not raise an exception.
                If Tb IsNot Nothing AndAlso Tb.Rows.Count > 0 Then
                    ' IIf evaluates both branches and returns Object, and each result is
                    ' implicitly converted to the property's type. The DataRow lookup by name
                    ' "num_doc" also finds a column named NUM_DOC, because lookup falls back to a
                    ' case-insensitive match.
                    CLSPrivemexMT101.Id = IIf(IsDBNull(Tb.Rows(0)("num_doc")), "", Tb.Rows(0)("num_doc"))
                    ' HeaderFile, SenderReference and MessageIndex fall back to 0 when the column
                    ' is DBNull. Every other column falls back to "".
                    CLSPrivemexMT101.HeaderFile = IIf(IsDBNull(Tb.Rows(0)("HeaderFile")), 0, Tb.Rows(0)("HeaderFile"))
                    CLSPrivemexMT101.SenderReference = IIf(IsDBNull(Tb.Rows(0)("SenderReference")), 0, Tb.Rows(0)("SenderReference"))
                    CLSPrivemexMT101.MessageIndex = IIf(IsDBNull(Tb.Rows(0)("MessageIndex")), 0, Tb.Rows(0)("MessageIndex"))
                    CLSPrivemexMT101.CustomerOrdering = IIf(IsDBNull(Tb.Rows(0)("CustomerOrdering")), "", Tb.Rows(0)("CustomerOrdering"))
                    CLSPrivemexMT101.CustomrName = IIf(IsDBNull(Tb.Rows(0)("CustomrName")), "", Tb.Rows(0)("CustomrName"))
                    CLSPrivemexMT101.AccountServicingInstitution = IIf(IsDBNull(Tb.Rows(0)("AccountServicingInstitution")), "", Tb.Rows(0)("AccountServicingInstitution"))
                    ' The date and the amount are copied as the column holds them, with no parsing
                    ' or formatting. A DBNull value becomes "".
                    CLSPrivemexMT101.RequestedExecutionDate = IIf(IsDBNull(Tb.Rows(0)("RequestedExecutionDate")), "", Tb.Rows(0)("RequestedExecutionDate"))
                    CLSPrivemexMT101.TransactionReference = IIf(IsDBNull(Tb.Rows(0)("TransactionReference")), "", Tb.Rows(0)("TransactionReference"))
                    CLSPrivemexMT101.CurrencyTransactionAmount = IIf(IsDBNull(Tb.Rows(0)("CurrencyTransactionAmount")), "", Tb.Rows(0)("CurrencyTransactionAmount"))
                    CLSPrivemexMT101.AcountWithInstitution = IIf(IsDBNull(Tb.Rows(0)("AcountWithInstitution")), "", Tb.Rows(0)("AcountWithInstitution"))
                    CLSPrivemexMT101.BeneficiaryAccount = IIf(IsDBNull(Tb.Rows(0)("BeneficiaryAccount")), "", Tb.Rows(0)("BeneficiaryAccount"))
                    CLSPrivemexMT101.BeneficiaryName = IIf(IsDBNull(Tb.Rows(0)("BeneficiaryName")), "", Tb.Rows(0)("BeneficiaryName"))
                    CLSPrivemexMT101.RemitanceInformation = IIf(IsDBNull(Tb.Rows(0)("RemitanceInformation")), "", Tb.Rows(0)("RemitanceInformation"))
                    CLSPrivemexMT101.RegulatoryReporting = IIf(IsDBNull(Tb.Rows(0)("RegulatoryReporting")), "", Tb.Rows(0)("RegulatoryReporting"))
                    CLSPrivemexMT101.DetailsOfCharges = IIf(IsDBNull(Tb.Rows(0)("DetailsOfCharges")), "", Tb.Rows(0)("DetailsOfCharges"))
                End If
                Return CLSPrivemexMT101
            Catch ex As Exception
                ' The method name is prefixed to the original message, so "Invalid column" is
                ' reported as "CLS_PrivemexMT101DAL.GetEntityObject: Invalid column".
                Dim ErrorMessage As String = String.Format("CLS_PrivemexMT101DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(ErrorMessage)
                ' Callers receive a plain Exception that carries only the combined message. The
                ' original exception is not attached as an inner exception.
                Throw New Exception(ErrorMessage)
            End Try
        End Function

        Public Function Insert(ByVal EntityObject As CLS_PrivemexMT101Info) As Integer
            Try
                ' A Nothing entity is rejected before any field list is built. Because the check
                ' is inside the Try, the message reaches the caller with the
                ' "CLS_PrivemexMT101DAL.Insert:" prefix.
                If EntityObject Is Nothing Then Throw New Exception("No recibí el parámetro de .")
                ' No num_doc entry is added here, so the key value is left to InsertinBook. Every
                ' other column that Update writes is listed, in the same order.
                Dim FieldValues As New List(Of CLS_FieldValues)
                With EntityObject
                    FieldValues.Add(New CLS_FieldValues("HeaderFile", .HeaderFile, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("MessageIndex", .MessageIndex, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("SenderReference", .SenderReference, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("CustomerOrdering", .CustomerOrdering, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("CustomrName", .CustomrName, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("AccountServicingInstitution", .AccountServicingInstitution, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("RequestedExecutionDate", .RequestedExecutionDate, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("TransactionReference", .TransactionReference, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("CurrencyTransactionAmount", .CurrencyTransactionAmount, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("AcountWithInstitution", .AcountWithInstitution, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("BeneficiaryAccount", .BeneficiaryAccount, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("BeneficiaryName", .BeneficiaryName, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("RemitanceInformation", .RemitanceInformation, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("RegulatoryReporting", .RegulatoryReporting, ModEnums.FieldType.Normal))
                    FieldValues.Add(New CLS_FieldValues("DetailsOfCharges", .DetailsOfCharges, ModEnums.FieldType.Normal))
                End With
                ' The method returns whatever Integer InsertinBook produces. The third argument is
                ' Nothing here, just as in Update.
                Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, FieldValues, Nothing, [GLOBAL].CONFIG.SystemConnectionString)
            Catch ex As Exception
                ' Errors are wrapped in the same way as in GetEntityObject, but with the Insert
                ' prefix.
                Dim ErrorMessage As String = String.Format("CLS_PrivemexMT101DAL.Insert: {0}", ex.Message)
                Console.WriteLine(ErrorMessage)
                Throw New Exception(ErrorMessage)
            End Try

        End Function

        Public Function Update(ByVal EntityObject As CLS_PrivemexMT101Info) As Integer
            Try
                ' This null check matches Insert, and its message is wrapped with the Update
                ' prefix.
                If EntityObject Is Nothing Then Throw New Exception("No recibí el parámetro de .")
                With EntityObject
                    Dim FieldValues As New List(Of CLS_FieldValues)
                    With EntityObject
                        ' The key is sent as text through CStr and marked PrimaryKey, so
                        ' UpdateinBook can tell it apart from the Normal columns that follow. For
                        ' example, Id 42 becomes "42".
                        FieldValues.Add(New CLS_FieldValues("num_doc", CStr(.Id), ModEnums.FieldType.PrimaryKey))
                        ' This list matches Insert column for column. A new column has to be added
                        ' here, in Insert and in GetEntityObject to stay readable and writable.
                        FieldValues.Add(New CLS_FieldValues("HeaderFile", .HeaderFile, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("MessageIndex", .MessageIndex, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("SenderReference", .SenderReference, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("CustomerOrdering", .CustomerOrdering, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("CustomrName", .CustomrName, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("AccountServicingInstitution", .AccountServicingInstitution, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("RequestedExecutionDate", .RequestedExecutionDate, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("TransactionReference", .TransactionReference, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("CurrencyTransactionAmount", .CurrencyTransactionAmount, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("AcountWithInstitution", .AcountWithInstitution, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("BeneficiaryAccount", .BeneficiaryAccount, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("BeneficiaryName", .BeneficiaryName, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("RemitanceInformation", .RemitanceInformation, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("RegulatoryReporting", .RegulatoryReporting, ModEnums.FieldType.Normal))
                        FieldValues.Add(New CLS_FieldValues("DetailsOfCharges", .DetailsOfCharges, ModEnums.FieldType.Normal))
                    End With
                    ' The Id is also passed separately to UpdateinBook along with the field list.
                    ' Because the Return sits inside the With block, the method exits directly
                    ' from there.
                    Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, FieldValues, Nothing, .Id, [GLOBAL].CONFIG.SystemConnectionString)
                End With
            Catch ex As Exception
                ' A failure inside UpdateinBook reaches the caller as a new Exception with the
                ' Update prefix.
                Dim ErrorMessage As String = String.Format("CLS_PrivemexMT101DAL.Update: {0}", ex.Message)
                Console.WriteLine(ErrorMessage)
                Throw New Exception(ErrorMessage)
            End Try

        End Function

    End Class
End Namespace
