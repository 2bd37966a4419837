' Stores and reads certificate records in a book whose physical header table is looked up at run
' time from the prefix eFact_Certificates through CLS_MAESTRA.GetHeaderTableName. Insert writes
' the scalar fields through InsertinBook, takes the generated id, and then runs four separate
' UPDATE statements keyed on num_doc to attach file content, so the id must be known before those
' steps run. The read methods fetch one row by date, id or serial and map it through
' GetCertificado(DataRow), or return raw DataTables. Schema helpers add missing columns to the
' header table and its template, and a separate SATSellos table is filled by a resource script and
' queried by RFC.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.PRESENTACION.Utils.FileService
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.L_CE

''' <summary>
''' Data-access object for certificate rows; ConnectionString, ExecuteDatatable, ExecuteNonQuery and
''' GetHeaderTableSchema are reached through this instance, so ConnectionString must be set before
''' any non-shared method is called.
''' </summary>
Public Class CLS_CertificadoDAO
    Inherits CLS_BaseDataObject

    ''' <summary>
    '''  Prefijo de archivo FxP
    ''' </summary>
    Const m_BookNamePrefix = "eFact_Certificates"

    ''' <summary>
    ''' Obtiene el nombre del prefijo de archivo FxP
    ''' </summary>
    Public Shared ReadOnly Property BookName()
        Get
            ' The property has no declared type, so it returns Object; assigning to the property
            ' name sets the value returned.
            BookName = m_BookNamePrefix
        End Get
    End Property

    ''' <summary>
    ''' Obtiene el nombre del prefijo que contiene los sellos digitales emitidos por el SAT
    ''' </summary>
    Private Const m_BookNameCertificadosSAT = "SATSellos"
    ''' <summary>
    ''' Only SatCertificateTableExists uses this constant; GetCertificatesSATbyRFC and
    ''' GetListadoCertificatesSAT write their own "SATsellos" literal, so renaming the table means
    ''' changing both places.
    ''' </summary>
    Public Shared ReadOnly Property BookNameSatSellos()
        Get
            BookNameSatSellos = m_BookNameCertificadosSAT
        End Get
    End Property

#Region "Constructors"

    ''' <summary>
    ''' Inicializa una nueva instancia del objeto DAO de certificados.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Metodos para Tablas Catalogadas"


    ''' <summary>
    ''' Inserta un nuevo registro en la base de datos.
    ''' </summary>
    ''' <param name="CertificadoInfo">Objeto CertificadoInfo que contiene la información que se insertará en la base de datos.</param>
    Public Function Insert(ByVal CertificadoInfo As CLS_CertificadoInfo) As Integer
        ' Stays 0 unless InsertinBook returns an id.
        Dim _insertedId As Integer = 0
        Try
            Dim Fields As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)

            ' ValidFrom and ValidTo are sent as Cadena (text), while CheckFields creates those
            ' columns as datetime, so the server converts the text when it stores it.
            With CertificadoInfo
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("SerialNumber", .SerialNumber))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ValidFrom", .ValidFrom, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ValidTo", .ValidTo, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Data", .Data))
                ' The Boolean is stored as 1 or 0, which matches the Active=1 filter in
                ' GetCertificadoActivo.
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Active", IIf(.Active, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("PfxPassword", .PfxPassword))
                ' Password is written only here; Update sends the same fields minus Password, so
                ' an updated Password on the object is not saved.
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Password", .Password))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("PrivateKeyLength", .PrivateKeyLength, eBOOK.DataLayer.ModEnums.FieldType.Numero))
            End With

            ' InsertinBook returns the num_doc of the new row, which is the key used by every
            ' later lookup and update.
            _insertedId = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(m_BookNamePrefix, Fields)
            ' The id has to be set here, because each of the four helpers below builds its WHERE
            ' num_doc= clause from CertificadoInfo.Id.
            CertificadoInfo.Id = _insertedId ' Asigna el id generado

            ' Each helper runs its own statement and no transaction is opened here, so if a later
            ' helper throws, the row stays inserted with only the earlier file columns filled in.
            InsertCertificadoFileToDb(CertificadoInfo)
            InsertCertificadoPfxFile(CertificadoInfo)
            InsertOriginalCertificadoFile(CertificadoInfo)
            InsertOriginalKeyFile(CertificadoInfo)

            Return _insertedId

        Catch ex As Exception
            ' Rethrows to the caller without adding context.
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Actualiza un registro en la base de datos.
    ''' </summary>
    ''' <param name="CertificadoInfo">Objeto CertificadoInfo que contiene la información que se actualizará en la base de datos.</param>
    Public Function Update(ByVal CertificadoInfo As CLS_CertificadoInfo) As Integer
        Try
            Dim _resul As Integer = 0

            Dim Fields As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)

            With CertificadoInfo
                ' num_doc is part of the field list and is also passed to UpdateinBook as the id
                ' that selects the row.
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("num_doc", .Id, eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("SerialNumber", .SerialNumber))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ValidFrom", .ValidFrom, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ValidTo", .ValidTo, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Data", .Data))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Active", IIf(.Active, 1, 0), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("PfxPassword", .PfxPassword))
                Fields.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("PrivateKeyLength", .PrivateKeyLength, eBOOK.DataLayer.ModEnums.FieldType.Numero))
            End With

            ' The third argument is skipped, so UpdateinBook uses its default for it. File columns
            ' (PfxFile, KeyFileBytes, CetificateFileBytes, KeyConfigFile) are not touched by
            ' Update.
            _resul = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(m_BookNamePrefix, Fields, , CertificadoInfo.Id)

            ' Returns whatever UpdateinBook reports; this method does not check it.
            Return _resul

        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region "Metodos para Tablas No Catalogadas"

    ''' <summary>
    ''' Reads the file at the path in ResultKeyFile and stores its bytes in the KeyConfigFile column
    ''' of the row just inserted; GetCertificadoFileFromDb reads the same column back.
    ''' </summary>
    Private Function InsertCertificadoFileToDb(CertificadoInfo As CLS_CertificadoInfo) As Integer
        ' ResultKeyFile must not be Nothing, because Trim is called on it. With an empty path or a
        ' missing file, nothing is stored.
        If CertificadoInfo.ResultKeyFile.Trim() <> String.Empty And System.IO.File.Exists(CertificadoInfo.ResultKeyFile) Then
            Dim result As Integer
            Dim _Db As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            Dim _TableName As String = _Db.GetHeaderTableName(m_BookNamePrefix)

            Dim FileStream As New System.IO.FileStream(CertificadoInfo.ResultKeyFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ' The buffer is exactly the file length (a 1,200-byte file gives indexes 0 to 1199),
            ' and CInt means the file must fit in an Int32 length.
            Dim RawData() As Byte = New Byte(CInt(FileStream.Length) - 1) {}
            ' A single Read call fills the buffer; the count it returns is kept in result, which
            ' is overwritten by the update result below.
            result = FileStream.Read(RawData, 0, RawData.Length)
            FileStream.Close()

            ' The column name fills both {1} slots, so the text becomes "update T set
            ' KeyConfigFile=@KeyConfigFile where (num_doc=5)" for id 5, and the bytes go in as a
            ' parameter instead of as text.
            Dim _query As String = String.Format("update {0} set {1}=@{1} where (num_doc={2})", _TableName, "KeyConfigFile", CertificadoInfo.Id.ToString())
            Dim _Columns As String() = {"@KeyConfigFile"}
            Dim _values() = {RawData}

            ' Parameter names and values are passed as parallel arrays, so index 0 of _Columns
            ' pairs with index 0 of _values.
            result = ExecuteNonQuery(_query, _Columns, _values)
        End If
    End Function

    Private Function InsertCertificadoPfxFile(CertificadoInfo As CLS_CertificadoInfo) As Integer
        ' With no PFX bytes on the object, the column is left as it is, NULL after a fresh insert.
        If CertificadoInfo.PfxFile IsNot Nothing Then
            Dim _Db As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            Dim _TableName As String = _Db.GetHeaderTableName(m_BookNamePrefix)

            ' Same pattern as above, writing the in-memory PfxFile bytes rather than reading a
            ' file.
            Dim _query As String = String.Format("update {0} set {1}=@{1} where (num_doc={2})", _TableName, "PfxFile", CertificadoInfo.Id.ToString())
            Dim _Columns As String() = {String.Format("@{0}", "PfxFile")}
            Dim _values() = {CertificadoInfo.PfxFile}

            Dim result As Integer = ExecuteNonQuery(_query, _Columns, _values)
        End If
    End Function

    Private Function InsertOriginalCertificadoFile(CertificadoInfo As CLS_CertificadoInfo) As Integer
        ' Only the object itself is checked, not CetificateFileBytes, so the UPDATE runs whatever
        ' that property holds.
        If CertificadoInfo IsNot Nothing Then
            Dim _Db As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            Dim _TableName As String = _Db.GetHeaderTableName(m_BookNamePrefix)

            ' The spelling CetificateFileBytes must match CheckFields and GetCertificado, since
            ' all three refer to the same column by that name.
            Dim _query As String = String.Format("UPDATE {0} SET {1}=@{1} WHERE (num_doc={2})", _TableName, "CetificateFileBytes", CertificadoInfo.Id.ToString())
            Dim _Columns As String() = {String.Format("@{0}", "CetificateFileBytes")}
            Dim _values() = {CertificadoInfo.CetificateFileBytes}

            Dim result As Integer = ExecuteNonQuery(_query, _Columns, _values)
        End If
    End Function

    Private Function InsertOriginalKeyFile(CertificadoInfo As CLS_CertificadoInfo) As Integer
        ' Like the certificate helper, this checks only the object, not KeyFileBytes.
        If CertificadoInfo IsNot Nothing Then
            Dim _Db As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            Dim _TableName As String = _Db.GetHeaderTableName(m_BookNamePrefix)

            Dim _query As String = String.Format("UPDATE {0} SET {1}=@{1} WHERE (num_doc={2})", _TableName, "KeyFileBytes", CertificadoInfo.Id.ToString())
            Dim _Columns As String() = {String.Format("@{0}", "KeyFileBytes")}
            Dim _values() = {CertificadoInfo.KeyFileBytes}

            Dim result As Integer = ExecuteNonQuery(_query, _Columns, _values)
        End If
    End Function

    ''' <summary>
    ''' Returns one active certificate whose validity window contains InvoiceDate, or Nothing when
    ''' none does.
    ''' </summary>
    Public Function GetCertificadoActivo(InvoiceDate As Date) As CLS_CertificadoInfo
        Dim CertificadoInfo As CLS_CertificadoInfo = Nothing
        Try
            Dim _DB As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            Dim _TableName As String = _DB.GetHeaderTableName(m_BookNamePrefix)

            ' Both comparisons are strict, so a date exactly equal to ValidFrom or ValidTo matches
            ' no row. The date is sent as text, month first with a 24-hour clock, so the server
            ' must read that order. Only rows with Active = 1 are considered, and there is no ORDER BY, so when
            ' several active rows cover the date the one returned is whichever the server yields first.
            Dim sql As String = String.Format("select top 1 * from {0} where (num_doc>0) and (Active=1) and ValidFrom < '{1}' and ValidTo > '{1}';", _TableName, Format(InvoiceDate, "MM/dd/yyyy HH:mm:ss"))
            ' Runs through the shared SqlHelper with this instance's connection string, not
            ' through the instance's ExecuteDatatable.
            Dim dtResults As DataTable = SqlHelper.ExecuteDatatable(sql, Me.ConnectionString)

            ' No table or no rows leaves CertificadoInfo as Nothing, which the caller must handle.
            If dtResults IsNot Nothing AndAlso dtResults.Rows.Count > 0 Then
                Dim Row As DataRow = dtResults.Rows(0)
                CertificadoInfo = GetCertificado(Row)
            End If

            Return CertificadoInfo


        Catch ex As System.Exception
            ' Only the message is kept, prefixed with the method name; the original exception type
            ' and inner details are not passed on.
            Throw New System.Exception(String.Format("CLS_CertificadoDAO.GetCertificadoActivo: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Obtiene un objeto Certificado a partir de un DataRow
    ''' </summary>
    Public Function GetCertificado(Row As DataRow) As CLS_CertificadoInfo
        ' Maps a header-table row to a CLS_CertificadoInfo; every lookup method in this class goes
        ' through here.
        Try
            If Row IsNot Nothing Then
                Dim CertificadoInfo As New CLS_CertificadoInfo()

                ' These six columns are assigned without the DBNull checks used below and depend
                ' on implicit conversion. DataRow lookup falls back to a case-insensitive match,
                ' so "serialNumber" finds SerialNumber.
                CertificadoInfo.Id = Row("num_doc")
                CertificadoInfo.SerialNumber = Row("serialNumber")
                CertificadoInfo.ValidFrom = Row("validFrom")
                CertificadoInfo.ValidTo = Row("validTo")
                CertificadoInfo.Active = Row("active")
                CertificadoInfo.Data = Row("data")

                ' The file columns can be NULL because Insert fills them with separate updates,
                ' and the PFX, key-config and file-bytes helpers may skip theirs.
                If Not IsDBNull(Row.Item("PfxFile")) Then
                    CertificadoInfo.PfxFile = Row.Item("PfxFile")
                End If

                If Not IsDBNull(Row.Item("KeyFileBytes")) Then
                    CertificadoInfo.KeyFileBytes = Row.Item("KeyFileBytes")
                End If

                If Not IsDBNull(Row.Item("CetificateFileBytes")) Then
                    CertificadoInfo.CetificateFileBytes = Row.Item("CetificateFileBytes")
                End If

                ' ToString turns DBNull into an empty string, so the password properties are never
                ' left unset by a NULL column; Trim drops padding.
                CertificadoInfo.Password = Row("Password").ToString().Trim()
                CertificadoInfo.PfxPassword = Row("PfxPassword").ToString().Trim()

                If Not IsDBNull(Row.Item("PrivateKeyLength")) Then
                    CertificadoInfo.PrivateKeyLength = Row("PrivateKeyLength")
                End If

                Return CertificadoInfo
            Else
                ' This throw is caught by the handler below, so the caller gets the message with
                ' the method prefix added.
                Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función.")
            End If
        Catch ex As Exception
            Dim msg = String.Format("CLS_CertificadoDAO.GetCertificado: {0}", ex.Message)
            ' The message is written to the console before it is rethrown.
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try

    End Function

    ''' <summary>
    ''' Looks up one certificate by num_doc and returns Nothing when no row has that id.
    ''' </summary>
    Public Function GetCertificado(IdCertificado As Integer) As CLS_CertificadoInfo
        Dim CertificadoInfo As CLS_CertificadoInfo = Nothing
        Try
            Dim _DB As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            Dim _TableName As String = _DB.GetHeaderTableName(m_BookNamePrefix)

            ' The id is an Integer turned into text, so only digits (and a sign) can appear in the
            ' query.
            Dim sql As String = String.Format("select * from {0} where (num_doc={1});", _TableName, IdCertificado.ToString())
            Dim dtResults As DataTable = SqlHelper.ExecuteDatatable(sql, Me.ConnectionString)

            If dtResults IsNot Nothing AndAlso dtResults.Rows.Count > 0 Then
                Dim Row As DataRow = dtResults.Rows(0)
                CertificadoInfo = GetCertificado(Row)
            End If

            Return CertificadoInfo


        Catch ex As System.Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Looks up a certificate by serial number and returns Nothing when none matches.
    ''' </summary>
    Public Function GetCertificadoBySerial(SerialNumber As String) As CLS_CertificadoInfo
        Dim CertificadoInfo As CLS_CertificadoInfo = Nothing
        Try
            Dim _DB As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            Dim _TableName As String = _DB.GetHeaderTableName(m_BookNamePrefix)

            ' With no ORDER BY, when several rows share a serial, the one returned is whichever
            ' the server yields first; num_doc>0 skips rows with a zero or negative key.
            Dim sql As String = String.Format("select top 1 * from {0} where (num_doc>0) and (SerialNumber=@SerialNumber);", _TableName)
            Dim _Columns As String() = {"@SerialNumber"}
            ' SerialNumber must not be Nothing, because Trim is called on it; trimming means " 123
            ' " and "123" match the same row.
            Dim _values() As Object = {SerialNumber.Trim()}
            Dim dtResults As DataTable = Me.ExecuteDatatable(sql, _Columns, _values)

            If dtResults IsNot Nothing AndAlso dtResults.Rows.Count > 0 Then
                Dim Row As DataRow = dtResults.Rows(0)
                CertificadoInfo = GetCertificado(Row)
            End If

            Return CertificadoInfo


        Catch ex As System.Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns every row with num_doc&gt;0 and all columns, including the file and password
    ''' columns.
    ''' </summary>
    Public Function GetCetificadosTable() As DataTable
        Try
            Dim _DB As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            Dim _TableName As String = _DB.GetHeaderTableName(m_BookNamePrefix)

            Dim sql As String = String.Format("select * from {0} where (num_doc>0);", _TableName)
            Dim dtResults As DataTable = ExecuteDatatable(sql)

            Return dtResults

        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    Public Function GetCertificadoFileFromDb(CertificadoInfo As CLS_CertificadoInfo) As Byte()
        ' The result starts as Nothing and stays that way when there is no row or the column is
        ' NULL.
        GetCertificadoFileFromDb = Nothing

        Try

            Dim _Db As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            Dim _TableName As String = _Db.GetHeaderTableName(m_BookNamePrefix)
            Dim _Column As String = "KeyConfigFile"
            ' Reads the single KeyConfigFile column written by InsertCertificadoFileToDb.
            Dim _sql As String = String.Format("select {0} from {1} where (num_doc={2})",
                                               "KeyConfigFile",
                                               _TableName,
                                               CertificadoInfo.Id)

            Dim dtResults As DataTable = SqlHelper.ExecuteDatatable(_sql, Me.ConnectionString)

            ' Unlike the other lookups, the table is not checked for Nothing before Rows is read.
            If dtResults.Rows.Count > 0 Then
                If Not IsDBNull(dtResults.Rows(0)(_Column)) Then
                    ' The column value is converted to Byte() by implicit conversion.
                    Dim _image As Byte() = dtResults.Rows(0)(_Column)

                    If Not _image Is Nothing Then
                        Try
                            GetCertificadoFileFromDb = _image
                        Catch ex As Exception
                            Dim result As Object = Nothing
                        End Try
                    End If
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Makes sure the header table has all ten certificate columns and that each one has an entry
    ''' in the book template.
    ''' </summary>
    Public Function CheckFields() As Integer
        Dim result As Integer = 0
        Dim _sql As String = ""
        Dim _Fields As String = ""

        Try

            ' The current schema is used only to decide which columns the ALTER below must add.
            Dim table As DataTable = GetHeaderTableSchema(m_BookNamePrefix)
            _sql = String.Format("select cve_doc from dbconf_bloq where des_bloq = '{0}' and estatus = 'A';", m_BookNamePrefix)
            ' If no active dbconf_bloq row exists, the scalar is Nothing, which converts to 0, and
            ' the whole check is skipped.
            Dim cve_catalogo As Integer = SqlHelper.ExecuteScalar(_sql, ConnectionString)

            If Not table Is Nothing AndAlso table.Columns.Count > 0 AndAlso cve_catalogo > 0 Then
                ' Each column's position in the template, passed to CheckFieldinTemplate in a
                ' fixed order from 0 (SerialNumber) to 9 (PrivateKeyLength); reordering these
                ' blocks changes those positions.
                Dim _cont As Integer = 0
                Dim _column As String = ""
                Dim _Type As String = ""
                Dim _description As String = ""

                _column = "SerialNumber"
                _Type = String.Format("[{0}] varchar (20)", _column)
                _description = "Número de serie del certificado asignado por SAT."
                ' Adds the definition only when the column is missing, with ", " between entries.
                ' If only ValidTo and Active are missing, _Fields ends as "[ValidTo] datetime,
                ' [Active] bit".
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                ' CheckFieldinTemplate runs for every column, whether or not the table already had
                ' it.
                CheckFieldinTemplate(_cont, FieldType.Texto, _column, cve_catalogo, _description, 10)
                _cont += 1

                _column = "ValidFrom"
                _Type = String.Concat("[", _column, "] datetime")
                _description = "Fecha de inicio de vigencia."
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                CheckFieldinTemplate(_cont, FieldType.Fecha, _column, cve_catalogo, _description, 0)
                _cont += 1

                _column = "ValidTo"
                _Type = String.Concat("[", _column, "] datetime")
                _description = "Fecha de vencimiento del certificado."
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                CheckFieldinTemplate(_cont, FieldType.Fecha, _column, cve_catalogo, _description, 0)
                _cont += 1

                _column = "Active"
                _Type = String.Concat("[", _column, "] bit")
                _description = "Status que indica si el certificado esta activo."
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                CheckFieldinTemplate(_cont, FieldType.Numero, _column, cve_catalogo, _description, 0)
                _cont += 1


                _column = "Data"
                _Type = String.Concat("[", _column, "] varchar(8000)")
                _description = "Campo para almacenar los datos del certificado."
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                CheckFieldinTemplate(_cont, FieldType.Texto, _column, cve_catalogo, _description, 8000)
                _cont += 1


                _column = "PfxPassword"
                _Type = String.Concat("[", _column, "] nvarchar(50)")
                _description = "Almacena la contraseña del certificado."
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                CheckFieldinTemplate(_cont, FieldType.Texto, _column, cve_catalogo, _description, 50)
                _cont += 1

                _column = "KeyFileBytes"
                ' KeyConfigFile and PfxFile are not in this list; AlterTableCertificateTable adds
                ' them, and it must run before Insert tries to write them.
                _Type = String.Concat("[", _column, "] image")
                _description = "Almacena el archivo del KEY."
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                CheckFieldinTemplate(_cont, FieldType.Texto, _column, cve_catalogo, _description, 50)
                _cont += 1

                _column = "CetificateFileBytes"
                _Type = String.Concat("[", _column, "] image")
                _description = "Almacena la archivo del CER."
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                CheckFieldinTemplate(_cont, FieldType.Texto, _column, cve_catalogo, _description, 50)
                _cont += 1

                _column = "Password"
                _Type = String.Concat("[", _column, "] nvarchar(50)")
                _description = "Almacena la llave privada"
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                CheckFieldinTemplate(_cont, FieldType.Texto, _column, cve_catalogo, _description, 50)
                _cont += 1

                _column = "PrivateKeyLength"
                _Type = String.Concat("[", _column, "] int")
                _description = "Almacena la longitud de la llave privada"
                If Not table.Columns.Contains(_column) Then _Fields = String.Concat(_Fields, IIf(_Fields.Trim() = "", _Type, ", " & _Type))
                ' Last column, so _cont is not incremented afterwards.
                CheckFieldinTemplate(_cont, FieldType.Numero, _column, cve_catalogo, _description, 50)

                ' When nothing is missing, no ALTER is sent.
                If _Fields.Trim() <> "" Then
                    Dim _DB As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
                    Dim _TableName As String = _DB.GetHeaderTableName(m_BookNamePrefix)
                    ' All missing columns are added in one statement, for example "alter table T
                    ' add [ValidTo] datetime, [Active] bit".
                    _sql = String.Format("alter table {0} add {1}", _TableName, _Fields)

                    ' Runs on this instance's connection string, which differs from
                    ' AlterTableCertificateTable and the SAT methods, which use the system
                    ' connection string.
                    Dim rows_affected As Integer = SqlHelper.ExecuteNonQuery(_sql, ConnectionString)
                End If
            End If

        Catch ex As System.Exception
            Throw ex
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Runs the CertfSATBulkInsert resource script with the given path put in place, on the system
    ''' connection string.
    ''' </summary>
    Public Shared Function CreateCertfSATDatabaseTables(completeLocalPath As String) As Boolean
        ' Nothing assigned to a Boolean result gives False, which is what the method returns when
        ' the script is empty.
        CreateCertfSATDatabaseTables = Nothing

        Try
            Dim _query As String = My.Resources.CertfSATBulkInsert
            ' Replace changes every occurrence of @@FilePath, so the script can use the path more
            ' than once; the path is pasted in as plain text.
            _query = Replace(_query, "@@FilePath", completeLocalPath)

            If Not String.IsNullOrEmpty(_query) Then
                Dim rows = Minetra.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteNonQuery(_query, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString, 999)
                ' True only means the statement ran without throwing; the row count in rows is not
                ' checked.
                Return True
            End If

        Catch ex As Exception
            Dim msg = String.Format("CLS_CertificadoDAO.CreateCertfSATDatabaseTables: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Returns every SATsellos row whose rfc equals emisorRFC, with the value passed as a
    ''' parameter.
    ''' </summary>
    Public Function GetCertificatesSATbyRFC(emisorRFC As String) As DataTable
        Try
            Dim tableName = "SATsellos"
            Dim sql = String.Format("SELECT * FROM {0} WHERE rfc=@rfc", tableName)
            Dim _Columns As String() = {"@rfc"}
            Dim _values() As Object = {emisorRFC}

            Dim tbCertificados As DataTable = Me.ExecuteDatatable(sql, _Columns, _values)

            Return tbCertificados

        Catch ex As Exception
            Throw New System.Exception(String.Format("CLS_CertificadoDAO.GetCertificatesSATbyRFC: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole SATsellos table without any filter.
    ''' </summary>
    Public Function GetListadoCertificatesSAT() As DataTable
        Try
            Dim tableName = "SATsellos"
            Dim sql = "SELECT * FROM " & tableName & ""

            Dim tbCertificados As DataTable = Me.ExecuteDatatable(sql)

            Return tbCertificados

        Catch ex As Exception
            Throw New System.Exception(String.Format("CLS_CertificadoDAO.GetListadoCertificatesSAT: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Adds the KeyConfigFile and PfxFile image columns to the header table when they are missing,
    ''' so it can be run repeatedly.
    ''' </summary>
    Public Sub AlterTableCertificateTable()
        Try
            Dim _DB As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
            ' BookName returns the same prefix as m_BookNamePrefix, so this resolves the same
            ' table as the other methods.
            Dim _TableName As String = _DB.GetHeaderTableName(BookName)

            Dim _query As StringBuilder = New StringBuilder()


            ' The check matches on table_name and column_name only, not on schema, so a table with
            ' the same name in another schema also counts as having the column.
            _query.AppendLine(String.Format("if (not exists(select top 1 data_type from INFORMATION_SCHEMA.COLUMNS where (table_name='{0}')and(column_name='{1}'))) ", _TableName, "KeyConfigFile"))
            _query.AppendLine("begin ")
            _query.AppendLine(String.Format("     ALTER TABLE {0} ADD {1} image ", _TableName, "KeyConfigFile"))
            _query.AppendLine("end")

            _query.AppendLine(String.Format("if (not exists(select top 1 data_type from INFORMATION_SCHEMA.COLUMNS where (table_name='{0}')and(column_name='{1}'))) ", _TableName, "PfxFile"))
            _query.AppendLine("begin ")
            _query.AppendLine(String.Format("     ALTER TABLE {0} ADD {1} image ", _TableName, "PfxFile"))
            _query.AppendLine("end")

            ' The batch goes to the system connection string, while the table name above was
            ' resolved through this instance's connection string.
            Dim rows_affected As Integer = Minetra.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteNonQuery(_query.ToString, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Checks the SATSellos table on the system connection string, the same database that
    ''' CreateCertfSATDatabaseTables loads.
    ''' </summary>
    Public Function SatCertificateTableExists() As Boolean
        Return SqlHelper.TableExists(m_BookNameCertificadosSAT, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Function

End Class
