' Moves one record of the ePrivemexMT101 book between the database and a CLS_PrivemexMT101Info
' object. Reading looks up the book's header table at run time, queries it by document number and
' copies the first row's columns into a new entity. Writing packs the entity's header properties
' into a list of CLS_FieldValues and hands that list to the book's InsertinBook or UpdateinBook
' routine. All three methods use the system connection string from the global configuration. They
' report failures the same way: each writes a prefixed message to the console and throws a new
' Exception that carries only that text, so the caller does not get the original exception type or
' stack trace.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation


Namespace DataLayer
    ''' <summary>
    ''' Reads and writes records of the ePrivemexMT101 book. Insert and Update pass Nothing for detail
    ''' rows, so only header fields are written.
    ''' </summary>
    Public Class CLS_PrivemexMT101DAL

        ''' <summary>
        ''' BookName is the key passed to GetHeaderTableName, InsertinBook and UpdateinBook, so all
        ''' three methods address the same book through it.
        ''' </summary>
        Public Const BookName As String = "ePrivemexMT101"
        Public Const SubSetName As String = "SubSet-ePrivemexMT101"
        ''' <summary>
        ''' GetEntityObject gets its table name from GetHeaderTableName at run time, not from this
        ''' constant, so editing the value here does not change which table that query reads.
        ''' </summary>
        Public Const HeaderTableName As String = "ePrivemexMT101ENC"
        Public Const DetailTableName As String = "ePrivemexMT101DET"

#Region "Interface"

        ''' <summary>
        ''' Returns a new entity on every call. When no row matches, the entity keeps the default
        ''' values of its properties rather than being Nothing, so a caller cannot detect a missing
        ''' record by checking for Nothing.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_PrivemexMT101Info
            Try
                ' The header table name is resolved on each call, using the same connection that
                ' runs the query below.
                Dim strtabla As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, [GLOBAL].CONFIG.SystemConnectionString)

                ' Id is an Integer, so it is formatted as plain digits; for Id 42 the text ends
                ' with "where NUM_DOC = 42".
                Dim strSQL As String = String.Format("Select * from {0} where NUM_DOC = {1}", strtabla, Id)

                Dim dtData As DataTable = DataAccess.SqlHelper.ExecuteDatatable(strSQL, [GLOBAL].CONFIG.SystemConnectionString)
                Dim entity As New CLS_PrivemexMT101Info
                ' A missing table or an empty result skips the mapping entirely. When several rows
                ' match, only Rows(0) is read.
                If Not dtData Is Nothing AndAlso dtData.Rows.Count > 0 Then
                    With entity
                        ' IIf evaluates both of its value arguments before choosing one, so the
                        ' row item is read even when it is DBNull; only the chosen value is
                        ' assigned, with implicit conversion to the property's type.
                        .Id = IIf(IsDBNull(dtData.Rows(0).Item("num_doc")), "", dtData.Rows(0).Item("num_doc"))

                        ' HeaderFile, SenderReference and MessageIndex fall back to 0 when the
                        ' column is DBNull; every other column, including num_doc above, falls
                        ' back to an empty string.
                        .HeaderFile = IIf(IsDBNull(dtData.Rows(0).Item("HeaderFile")), 0, dtData.Rows(0).Item("HeaderFile"))
                        .SenderReference = IIf(IsDBNull(dtData.Rows(0).Item("SenderReference")), 0, dtData.Rows(0).Item("SenderReference"))
                        .MessageIndex = IIf(IsDBNull(dtData.Rows(0).Item("MessageIndex")), 0, dtData.Rows(0).Item("MessageIndex"))
                        .CustomerOrdering = IIf(IsDBNull(dtData.Rows(0).Item("CustomerOrdering")), "", dtData.Rows(0).Item("CustomerOrdering"))
                        .CustomrName = IIf(IsDBNull(dtData.Rows(0).Item("CustomrName")), "", dtData.Rows(0).Item("CustomrName"))
                        .AccountServicingInstitution = IIf(IsDBNull(dtData.Rows(0).Item("AccountServicingInstitution")), "", dtData.Rows(0).Item("AccountServicingInstitution"))
                        .RequestedExecutionDate = IIf(IsDBNull(dtData.Rows(0).Item("RequestedExecutionDate")), "", dtData.Rows(0).Item("RequestedExecutionDate"))
                        .TransactionReference = IIf(IsDBNull(dtData.Rows(0).Item("TransactionReference")), "", dtData.Rows(0).Item("TransactionReference"))
                        .CurrencyTransactionAmount = IIf(IsDBNull(dtData.Rows(0).Item("CurrencyTransactionAmount")), "", dtData.Rows(0).Item("CurrencyTransactionAmount"))
                        .AcountWithInstitution = IIf(IsDBNull(dtData.Rows(0).Item("AcountWithInstitution")), "", dtData.Rows(0).Item("AcountWithInstitution"))
                        .BeneficiaryAccount = IIf(IsDBNull(dtData.Rows(0).Item("BeneficiaryAccount")), "", dtData.Rows(0).Item("BeneficiaryAccount"))
                        .BeneficiaryName = IIf(IsDBNull(dtData.Rows(0).Item("BeneficiaryName")), "", dtData.Rows(0).Item("BeneficiaryName"))
                        .RemitanceInformation = IIf(IsDBNull(dtData.Rows(0).Item("RemitanceInformation")), "", dtData.Rows(0).Item("RemitanceInformation"))
                        .RegulatoryReporting = IIf(IsDBNull(dtData.Rows(0).Item("RegulatoryReporting")), "", dtData.Rows(0).Item("RegulatoryReporting"))
                        .DetailsOfCharges = IIf(IsDBNull(dtData.Rows(0).Item("DetailsOfCharges")), "", dtData.Rows(0).Item("DetailsOfCharges"))

                    End With
                End If

                ' This is reached both after mapping and when no row was found.
                Return entity

            Catch ex As Exception
                ' Any failure, from the table lookup, the query or a conversion, is rethrown with
                ' only its message kept, behind the method name.
                Dim msg = String.Format("CLS_PrivemexMT101DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Inserta un objeto en el libro ePrivemexMT101
        ''' </summary>
        ''' <param name="EntityObject">El objeto a insertar.</param>
        ''' <returns>El Consecutivo de la tabla del objeto insertado.</returns>
        Public Function Insert(ByVal EntityObject As CLS_PrivemexMT101Info) As Integer

            ' Returns the Integer that InsertinBook produces for the new record.
            Try
                ' A Nothing argument goes to the Else branch, which throws inside this Try so that
                ' the message gets the same prefix as other failures.
                If Not EntityObject Is Nothing Then

                    With EntityObject
                        ' The list is built fresh on each call and holds header fields only; its
                        ' entries pair a column name with the entity value and a field type.
                        Dim wpHeaderValue As New List(Of Common.DataLayer.CLS_FieldValues)
                        With EntityObject

                            ' The key column is not in this list, so the book has to supply it.
                            ' All fields are sent with FieldType.Text, and their order here is
                            ' the order handed to InsertinBook.
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("HeaderFile", .HeaderFile, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("MessageIndex", .MessageIndex, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("SenderReference", .SenderReference, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("CustomerOrdering", .CustomerOrdering, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("CustomrName", .CustomrName, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("AccountServicingInstitution", .AccountServicingInstitution, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("RequestedExecutionDate", .RequestedExecutionDate, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("TransactionReference", .TransactionReference, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("CurrencyTransactionAmount", .CurrencyTransactionAmount, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("AcountWithInstitution", .AcountWithInstitution, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("BeneficiaryAccount", .BeneficiaryAccount, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("BeneficiaryName", .BeneficiaryName, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("RemitanceInformation", .RemitanceInformation, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("RegulatoryReporting", .RegulatoryReporting, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("DetailsOfCharges", .DetailsOfCharges, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                        End With

                        ' The detail argument is Nothing here, and the connection is the same
                        ' system connection that GetEntityObject uses.
                        Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, wpHeaderValue, Nothing, [GLOBAL].CONFIG.SystemConnectionString)

                    End With

                Else
                    ' This exception is caught by the handler below and raised again with a
                    ' prefix. The caller sees "CLS_PrivemexMT101DAL.Insert: No recibí el parámetro de
                    ' ." because the argument for {0} is "".
                    Throw New Exception(String.Format("No recibí el parámetro de {0}.", ""))
                End If

            Catch ex As Exception
                ' Failures from InsertinBook and the empty-argument exception both leave this
                ' method with the "CLS_PrivemexMT101DAL.Insert:" prefix.
                Dim msg = String.Format("CLS_PrivemexMT101DAL.Insert: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try

        End Function

        ''' <summary>
        ''' Actualiza un objeto en el libro ePrivemexMT101
        ''' </summary>
        ''' <param name="EntityObject">El objeto a actualizar.</param>
        ''' <returns>El Consecutivo de la tabla del objeto actualizado.</returns>
        Public Function Update(ByVal EntityObject As CLS_PrivemexMT101Info) As Integer
            ' Uses the same field list as Insert, in the same order, plus the key entry at the
            ' front, and returns whatever UpdateinBook returns.
            Try
                ' A Nothing argument throws inside the Try and comes out through the handler
                ' below.
                If Not EntityObject Is Nothing Then

                    With EntityObject
                        Dim wpHeaderValue As New List(Of Common.DataLayer.CLS_FieldValues)
                        With EntityObject

                            ' Unlike Insert, this list starts with num_doc marked FieldType.Key,
                            ' taken from the entity's Id, so the record to change is named inside
                            ' the list as well as by the separate argument below.
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("num_doc", .Id, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Key))

                            ' These fields match the Insert list in name, value and type, so a
                            ' record read by GetEntityObject and passed back here is written with
                            ' the same columns.
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("HeaderFile", .HeaderFile, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("MessageIndex", .MessageIndex, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("SenderReference", .SenderReference, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("CustomerOrdering", .CustomerOrdering, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("CustomrName", .CustomrName, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("AccountServicingInstitution", .AccountServicingInstitution, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("RequestedExecutionDate", .RequestedExecutionDate, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("TransactionReference", .TransactionReference, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("CurrencyTransactionAmount", .CurrencyTransactionAmount, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("AcountWithInstitution", .AcountWithInstitution, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("BeneficiaryAccount", .BeneficiaryAccount, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("BeneficiaryName", .BeneficiaryName, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("RemitanceInformation", .RemitanceInformation, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("RegulatoryReporting", .RegulatoryReporting, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            wpHeaderValue.Add(New Common.DataLayer.CLS_FieldValues("DetailsOfCharges", .DetailsOfCharges, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                        End With

                        ' EntityObject.Id is passed again as its own argument. Because both copies
                        ' come from the same property, the key in the list and this argument
                        ' always agree.
                        Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, wpHeaderValue, Nothing, EntityObject.Id, [GLOBAL].CONFIG.SystemConnectionString)

                    End With

                Else
                    ' As in Insert, a Nothing argument ends up at the caller as
                    ' "CLS_PrivemexMT101DAL.Update: No recibí el parámetro de .".
                    Throw New Exception(String.Format("No recibí el parámetro de {0}.", ""))
                End If


            Catch ex As Exception
                ' As in Insert, only the message survives, prefixed with
                ' "CLS_PrivemexMT101DAL.Update:", and it is written to the console before being
                ' thrown.
                Dim msg = String.Format("CLS_PrivemexMT101DAL.Update: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

#End Region

    End Class

End Namespace
