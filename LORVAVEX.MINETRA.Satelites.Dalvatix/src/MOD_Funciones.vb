' Written from the callers: base of the Dalvatix DAOs and the module MOD_Funciones they call.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

''' <summary>Book helpers shared by the DAOs.</summary>
Public Module MOD_Funciones

    ''' <summary>Locks a book's document (row NUM_DOC = id) for the rest of the transaction.</summary>
    Public Sub LockBookByUpdate(bookName As String, id As Integer, cmd As LORVAVEX.PROCNASA.DataAccess.CLS_SqlCommandWithTransaction)
        ' Looks up the book's header table using the caller's connection and transaction, so the
        ' lookup and the lock belong to the same transaction.
        Using c As New SqlClient.SqlCommand("SELECT m.TAB_ENC FROM dbCONF_BLOQ b INNER JOIN dbMAESTRA m ON b.CVE_BLOQ = m.CVE_BLOQ WHERE b.DES_BLOQ = @b", cmd.Connection, cmd.Transaction)
            c.Parameters.AddWithValue("@b", bookName)
            ' The same command is reused for a no-op UPDATE. SQL Server holds the row lock it
            ' takes until the transaction ends, so other writers of that document wait. The @b
            ' parameter remains on the command, but the new text does not use it.
            c.CommandText = "UPDATE [" & Convert.ToString(c.ExecuteScalar()) & "] SET NUM_DOC = NUM_DOC WHERE NUM_DOC = @id"
            c.Parameters.AddWithValue("@id", id)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>True for a SQL Server version ("8.00.2039", "9.01"...) older than 2005 (major 9).</summary>
    Public Function SQLIsLowerThan2005(version As String) As Boolean
        ' Reads the text before the first dot with Val. "8.00.2039" gives 8, which returns True;
        ' "10.50" gives 10, which returns False. Nothing is treated as "9" and returns False,
        ' while an empty string gives 0 and returns True.
        Return Val(If(version, "9").Split("."c)(0)) < 9
    End Function

    ''' <summary>The columns (no rows) of a book's header table; Nothing when the book has none.</summary>
    Public Function GetHeaderTableSchema(bookName As String, Optional connectionString As String = "") As DataTable
        Try
            ' Any failure in the lookup or the query is swallowed and returns Nothing, the same
            ' result as a book without a table.
            Dim table As String = Functions.GetHeaderTableName(bookName, connectionString)
            If String.IsNullOrEmpty(table) Then Return Nothing
            ' TOP 0 brings back the table's columns and no rows. Cs substitutes the system
            ' connection string when none was given.
            Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT TOP 0 * FROM [" & table & "]", Cs(connectionString))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Connection string of a project, as the licence service describes it.</summary>
    Public Function GetProjectConnectionString(projectId As Integer) As String
        ' The connection string is built from the server, user, password and database that the
        ' licence service returns for the project.
        With New LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer.CLS_LicenseServiceProxy().GetProject(projectId)
            Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(.EbookServer, .EbookUser, .EbookPassword, .EbookDatabase)
        End With
    End Function

    ''' <summary>Nothing when the satellite is active in the project's database (dbSatellites), else the reason.</summary>
    Public Function GetSatelliteAlert(connectionString As String, programCode As String) As String
        Dim active = New LORVAVEX.MINETRA.CoreFoundation.CLS_BaseDataObject With {.ConnectionString = connectionString}.ExecuteScalar("SELECT IsActive FROM dbSatellites WHERE ProgramCode = @p", {"@p"}, {programCode})
        ' Only a non-null value that converts to True counts as active. No row (Nothing), a DB
        ' null or False all lead to the message.
        If active IsNot Nothing AndAlso Not IsDBNull(active) AndAlso CBool(active) Then Return Nothing
        Return String.Format("El satélite {0} no está instalado o activo en el proyecto.", programCode)
    End Function

    Public Function GetHeaderTableName(bookName As String, Optional connectionString As String = "") As String
        Return Functions.GetHeaderTableName(bookName, connectionString)
    End Function

    Private Function Cs(connectionString As String) As String
        ' An empty or Nothing connection string falls back to the system connection string.
        Return If(String.IsNullOrEmpty(connectionString), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, connectionString)
    End Function

    ''' <summary>
    ''' Maps the numeric FieldType to the template's kind text: 1 and 2 give NUMERO, 3 gives FECHA,
    ''' 4 gives SINO, and any other value, including 0, gives TEXTO.
    ''' </summary>
    Private Function Kind(type As ModEnums.FieldType) As String
        Select Case CInt(type)
            Case 1, 2 : Return "NUMERO"
            Case 3 : Return "FECHA"
            Case 4 : Return "SINO"
            Case Else : Return "TEXTO"
        End Select
    End Function

    ''' <summary>Adds the field to the book's template (cveDoc) when the template lacks it.</summary>
    Public Sub CheckFieldinTemplate(order As Integer, type As ModEnums.FieldType, fieldName As String, cveDoc As Integer, description As String, length As Integer)
        ' Uses the field name as its caption and leaves width, read-only, help id and default
        ' value at their defaults.
        CheckFieldinTemplate(order, type, fieldName, fieldName, cveDoc, description, length)
    End Sub

    Public Sub CheckFieldinTemplate(order As Integer, type As ModEnums.FieldType, fieldName As String, caption As String, cveDoc As Integer, description As String, length As Integer,
                                    Optional width As Integer = 0, Optional readOnly_ As Boolean = False, Optional helpId As Integer = 0, Optional defaultValue As String = "")
        ' A template id of zero or less means there is no template, so nothing is done.
        If cveDoc <= 0 Then Exit Sub
        ' The search matches only template, field name and section "E". An existing field
        ' therefore keeps its type, length and caption even when the arguments differ, and calling
        ' this again adds nothing.
        Dim found = CLS_Template_Fields.FindBy(New CLS_Template_Fields With {.TemplateId = cveDoc, .FieldName = fieldName, .SectionType = "E"})
        If found.Count > 0 Then Exit Sub
        ' The caption goes to Description and the description argument goes to Documentation; a
        ' Nothing default value is stored as empty text.
        Call New CLS_Template_Fields With {.TemplateId = cveDoc, .FieldName = fieldName, .Description = caption, .Documentation = description,
            .FieldType = Kind(type), .Length = length, .SectionType = "E", .TabIndex = order, .Width = width, .Read_Only = readOnly_,
            .HelpId = helpId, .DefaultValue = If(defaultValue, "")}.Save()
    End Sub

    ''' <summary>Registers a book with an empty template of its own and creates its tables; returns its id.</summary>
    Public Function CreateBook(bookName As String, description As String, isInternal As Boolean, isForModule As Boolean, imageIndex As Integer, Optional connectionString As String = "") As Integer
        Dim book As New CLS_BookInfo With {.Name = bookName, .Description = description, .IsInternalBook = isInternal, .IsForModule = isForModule}
        ' Pairs the book with a new template that carries the same description as the book.
        Dim struct As New CLS_BookStructure("LORVAVEX.MINETRA.Satelites.Dalvatix", book, description, New CLS_Template With {.Description = description})
        ' The id that VerifyBookStruct returns is passed straight back to the caller.
        Return New CLS_Book With {.ConnectionString = connectionString}.VerifyBookStruct(struct)
    End Function
End Module

Namespace DataLayer
    ''' <summary>The book functions as the Dalvatix.DataLayer callers name them (detail rows optional).</summary>
    Public Class Functions
        ''' <summary>
        ''' Each shared method forwards its arguments unchanged to the CoreFoundation eBOOK method
        ''' of the same name.
        ''' </summary>
        Public Shared Function GetHeaderTableName(bookName As String, Optional connectionString As String = "") As String
            Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(bookName, connectionString)
        End Function
        Public Shared Function GetDetailTableName(bookName As String, Optional connectionString As String = "") As String
            Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetDetailTableName(bookName, connectionString)
        End Function
        Public Shared Function InsertinBook(book As Object, headerFields As List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues), Optional detailRows As List(Of List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)) = Nothing, Optional connectionString As String = "") As Integer
            Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(book, headerFields, detailRows, connectionString)
        End Function
        Public Shared Function UpdateinBook(book As Object, headerFields As List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues), Optional detailRows As List(Of List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)) = Nothing, Optional numDoc As Integer = 0, Optional connectionString As String = "") As Integer
            Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(book, headerFields, detailRows, numDoc, connectionString)
        End Function
    End Class
End Namespace
