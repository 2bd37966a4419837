' Reads and writes the single configuration row for the Beta interface process, stored in a book
' table identified by a fixed prefix. GetConfiguration asks CLS_MAESTRA for the real table name,
' reads the first row with a positive num_doc, and maps its columns onto a
' CLS_InterfaseBetaConfigInfo, turning stored 1 values into True. Insert and Update go the other
' way. They pack the same fields into CLS_FieldValues lists, with booleans written as 1 or 0, and
' hand them to the base class book helpers under the same prefix. Update also sends the record's
' Id, so it needs an Id such as the one GetConfiguration reads.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Interfaces

Namespace DataLayer.Interfaces
Public Class CLS_InterfaseBetaConfigDAO
    Inherits CLS_BaseDataObject

    ''' <summary>
    ''' The prefix is the one key shared by all three methods: GetConfiguration resolves the table
    ''' name from it, and Insert and Update pass it to the base class helpers.
    ''' </summary>
    Public Const m_BookNamePrefix As String = "InterfaseBetaCfg"

    ''' <summary>
    ''' Returns Nothing when no row has num_doc above zero, so callers must handle a missing
    ''' configuration. It throws when the book name cannot be resolved.
    ''' </summary>
    Public Function GetConfiguration() As CLS_InterfaseBetaConfigInfo
        Dim lo_return_Config As CLS_InterfaseBetaConfigInfo = Nothing
        Try
            ' The lookup object takes this DAO's connection string, so the name is resolved in the
            ' same database that the query below reads.
            Dim config_dao As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim book As String = config_dao.GetHeaderTableName(m_BookNamePrefix)

            ' An empty name means the table is not set up yet, so the message asks the user to run
            ' the Dalvatix table verification.
            If String.IsNullOrEmpty(book) Then Throw New Exception(String.Format("No existe book {0}. Favor de ejecutar la verificación de tablas de Dalvatix.", m_BookNamePrefix))

            ' Only rows with a positive num_doc qualify. With no ORDER BY, the database decides
            ' which row top 1 returns when several qualify.
            Dim lo_sql As String = String.Format("select top 1 * from {0} where (num_doc>0);", book)
            Dim res As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(lo_sql, ConnectionString)
            If Not IsNothing(res) AndAlso res.Rows.Count > 0 Then
                Dim o_dr As DataRow = res.Rows(0)
                lo_return_Config = New CLS_InterfaseBetaConfigInfo
                With lo_return_Config
                    ' num_doc is read without a DBNull check; the where clause only lets through
                    ' rows where it is above zero.
                    .Id = o_dr("num_doc")
                    ' Flags keep their default unless the stored value equals 1, so NULL, 0 or 2
                    ' never set True.
                    If Not IsDBNull(o_dr("AutoStart")) Then _
                        If o_dr("AutoStart") = 1 Then .AutoStart = True
                    If Not IsDBNull(o_dr("CloseWhenFinish")) Then
                        If o_dr("CloseWhenFinish") = 1 Then .CloseWhenFinish = True
                    End If
                    ' ToString turns DBNull into an empty string before Trim, so text columns come
                    ' back as empty strings instead of Nothing.
                    .EmailForResults = o_dr("EmailForResults").ToString.Trim
                    .ImportPath = o_dr("ImportPath").ToString.Trim
                    .ProcessedPath = o_dr("ProcessedPath").ToString.Trim
                    If Not IsDBNull(o_dr("SendResultEmail")) Then
                        If o_dr("SendResultEmail") = 1 Then .SendResultEmail = True
                    End If
                    If Not IsDBNull(o_dr("SendResultsToSuppliers")) Then
                        If o_dr("SendResultsToSuppliers") = 1 Then .SendResultsToSuppliers = True
                    End If
                    If Not IsDBNull(o_dr("OrdenarProcesadosPor")) Then
                        ' The stored integer is cast straight to the enum, and a number that
                        ' matches no member still converts. A NULL column leaves the property at
                        ' its default.
                        .OrdenarProcesadosPor = CType(o_dr("OrdenarProcesadosPor"), CLS_InterfaseBetaConfigInfo.eOrdenarProcesadosPor)
                    End If
                    If Not IsDBNull(o_dr("AttachResultFile")) Then
                        If o_dr("AttachResultFile") = 1 Then .AttachResultFile = True
                    End If
                End With
            End If

        Catch ex As Exception
            ' The caught exception is rethrown as is, with no method-name prefix, unlike Insert
            ' and Update.
            Throw ex
        End Try
        Return lo_return_Config
    End Function

    ''' <summary>
    ''' Returns whatever InsertinBook returns. Unlike Update, no NUM_DOC field is sent.
    ''' </summary>
    Public Function Insert(InterfaseConfigInfo As CLS_InterfaseBetaConfigInfo) As Integer
        Try
            If Not IsNothing(InterfaseConfigInfo) Then
                'create the parameters to store the operation information
                Dim lco_fieldsToChange As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                With InterfaseConfigInfo
                    ' Booleans are stored as 1 or 0 to match the = 1 test in GetConfiguration. For
                    ' example, AutoStart True becomes 1 and reads back as True.
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("AutoStart", IIf(.AutoStart = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CloseWhenFinish", IIf(.CloseWhenFinish = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    ' Trim is called on each text property, so one left as Nothing raises an
                    ' exception that the catch below rewraps.
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("EmailForResults", .EmailForResults.Trim))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportPath", .ImportPath.Trim))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ProcessedPath", .ProcessedPath.Trim))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SendResultEmail", IIf(.SendResultEmail = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SendResultsToSuppliers", IIf(.SendResultsToSuppliers = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    ' The enum is stored as its integer value, which GetConfiguration casts back
                    ' to the enum.
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OrdenarProcesadosPor", .OrdenarProcesadosPor, eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("AttachResultFile", IIf(.AttachResultFile = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                End With

                'use the global insert function, wich works for all.
                Return InsertinBook(m_BookNamePrefix, lco_fieldsToChange)
            Else
                ' This exception is caught at once by the block below, so the caller sees it
                ' prefixed with the class and method name.
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
            End If
        Catch ex As Exception
            Dim mensaje As String = String.Format("CLS_InterfaseBetaConfigDAO.Insert: {0}", ex.Message)
            ' The message is written to the console, then a new Exception carrying only that text
            ' is thrown. The original exception type is not kept.
            Console.WriteLine(mensaje) : Throw New Exception(mensaje)
        End Try
    End Function
    Public Function Update(InterfaseConfig As CLS_InterfaseBetaConfigInfo) As Integer
        Try
            If Not IsNothing(InterfaseConfig) Then
                With InterfaseConfig
                    'create the parameters to store the operation information
                    Dim lco_fieldsToChange As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                    ' The Id goes both into the field list as NUM_DOC and into UpdateinBook as the
                    ' key argument below.
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NUM_DOC", .Id, eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("AutoStart", IIf(.AutoStart = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CloseWhenFinish", IIf(.CloseWhenFinish = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("EmailForResults", .EmailForResults.Trim))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImportPath", .ImportPath.Trim))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ProcessedPath", .ProcessedPath.Trim))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SendResultEmail", IIf(.SendResultEmail = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SendResultsToSuppliers", IIf(.SendResultsToSuppliers = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OrdenarProcesadosPor", (.OrdenarProcesadosPor), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))
                    lco_fieldsToChange.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("AttachResultFile", IIf(.AttachResultFile = True, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT))

                    'use the global update function, wich works for all.
                    Return UpdateinBook(m_BookNamePrefix, lco_fieldsToChange, , .Id)
                End With

            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta funcion.")
            End If
        Catch ex As Exception
            ' Uses the same console-and-rethrow wrapping as Insert.
            Dim mensaje As String = String.Format("CLS_GeneralConfigDAO.Update: {0}", ex.Message)
            Console.WriteLine(mensaje) : Throw New Exception(mensaje)
        End Try
    End Function
End Class
End Namespace
