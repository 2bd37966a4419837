' Reads and writes transfer-type records, each stored as one header row (Clave, Descripcion, keyed
' by NUM_DOC) plus any number of detail rows (Campo, Valor) that share that NUM_DOC. A lookup by
' Id or by Clave first queries the header and queries the detail table only when a header row was
' found. When no header row is found, it returns a new, unpopulated info object rather than
' Nothing. Insert and Update turn the object into one CLS_FieldValues list for the header and one
' list per detail item, then pass them with BookName to Functions.InsertinBook or UpdateinBook.
' Every method catches any exception, prints a message prefixed with class and method name, and
' throws a new Exception that carries only that message.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG


Namespace DataLayer
Public Class CLS_TipoTransferenciaDAL

#Region "Constants"
    ''' <summary>
    ''' Only BookName goes to the book functions; the header and detail table names below are put
    ''' directly into the SQL text.
    ''' </summary>
    Public Const BookName As String = "cxp_TipoTransferencia"
    Public Const SubSetName As String = "SubSet-cxp_TipoTransferencia"
    Public Const HeaderTableName As String = "cxp_TipoTransferenciaENC"
    Public Const DetailTableName As String = "cxp_TipoTransferenciaDET"
#End Region

#Region "Constructors"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns the raw Clave/Descripcion table for every header row, with no filter, so unlike the
    ''' Clave lookup it includes rows whose num_doc is 0 or less.
    ''' </summary>
    Public Function GetEntityObject() As DataTable
        Try
            Dim strSQL As String = String.Format("Select Clave,Descripcion from {0} ", HeaderTableName)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, SystemConnectionString)

            Dim _Entity As New CLS_TipoTransferenciaInfo

            Return dt
        Catch ex As Exception
            ' The same prefix is used by all three GetEntityObject overloads, so the message does
            ' not say which overload failed; the original exception type and stack are dropped.
            Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Id is an Integer, so it goes straight into the WHERE clause; only the first matching header
    ''' row is used.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As CLS_TipoTransferenciaInfo
        Try
            ' Instrucción SQL para encabezado
            Dim strSQL As String = String.Format("Select * from {0} where NUM_DOC = {1}", HeaderTableName, Id)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, SystemConnectionString)

            ' Crear objeto de retorno
            Dim EntityObject As New CLS_TipoTransferenciaInfo

            ' Evaluar si encontró un registro
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' IIf evaluates both branches, then picks one; DBNull maps to 0 for Num_Doc and ""
                ' for the text columns.
                EntityObject.Id = IIf(IsDBNull(dt.Rows(0)("Num_Doc")), 0, dt.Rows(0)("Num_Doc"))
                EntityObject.Clave = IIf(IsDBNull(dt.Rows(0)("Clave")), "", dt.Rows(0)("Clave"))
                EntityObject.Descripcion = IIf(IsDBNull(dt.Rows(0)("Descripcion")), "", dt.Rows(0)("Descripcion"))

                ' Instrucción SQL para detalle
                strSQL = String.Format("Select * from {0} where NUM_DOC = {1}", DetailTableName, Id)
                ' The detail query reuses dt, and rows are appended to Detalle in the order the
                ' table returns them; no detail rows leaves Detalle as the constructor left it.
                dt = SqlHelper.ExecuteDatatable(strSQL, SystemConnectionString)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim _EntityChild As CLS_TipoTransferenciaDETInfo
                    For Each row As DataRow In dt.Rows
                        _EntityChild = New CLS_TipoTransferenciaDETInfo
                        _EntityChild.Campo = IIf(IsDBNull(row("Campo")), "", row("Campo"))
                        _EntityChild.Valor = IIf(IsDBNull(row("Valor")), "", row("Valor"))
                        EntityObject.Detalle.Add(_EntityChild)
                    Next
                End If
            End If

            ' Retornar objeto
            Return EntityObject
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' A Nothing Clave becomes "" and each single quote is doubled, so O'Brien is sent as
    ''' 'O''Brien'. The num_doc &gt; 0 condition skips rows numbered 0 or below. If several rows
    ''' share the Clave, the first row returned wins.
    ''' </summary>
    Public Function GetEntityObject(ByVal Clave As String) As CLS_TipoTransferenciaInfo
        Try
            ' Instrucción SQL para encabezado
            Dim strSQL As String = String.Format("Select * from {0} where  num_doc > 0 and clave = '{1}'", HeaderTableName, If(Clave, "").Replace("'", "''"))
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, SystemConnectionString)

            ' Crear objeto de retorno
            Dim EntityObject As New CLS_TipoTransferenciaInfo

            ' Evaluar si encontró un registro
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                EntityObject.Id = IIf(IsDBNull(dt.Rows(0)("Num_Doc")), 0, dt.Rows(0)("Num_Doc"))
                EntityObject.Clave = IIf(IsDBNull(dt.Rows(0)("Clave")), "", dt.Rows(0)("Clave"))
                EntityObject.Descripcion = IIf(IsDBNull(dt.Rows(0)("Descripcion")), "", dt.Rows(0)("Descripcion"))

                ' Instrucción SQL para detalle
                strSQL = String.Format("Select * from {0} where NUM_DOC = {1}", DetailTableName, EntityObject.Id)
                dt = SqlHelper.ExecuteDatatable(strSQL, SystemConnectionString)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim _EntityChild As CLS_TipoTransferenciaDETInfo
                    For Each row As DataRow In dt.Rows
                        _EntityChild = New CLS_TipoTransferenciaDETInfo
                        _EntityChild.Campo = IIf(IsDBNull(row("Campo")), "", row("Campo"))
                        _EntityChild.Valor = IIf(IsDBNull(row("Valor")), "", row("Valor"))
                        EntityObject.Detalle.Add(_EntityChild)
                    Next
                End If
            End If

            ' Retornar objeto
            Return EntityObject
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' The header list has no Num_Doc entry, so the document number comes back from InsertinBook,
    ''' and that value is returned unchanged.
    ''' </summary>
    Public Function Insert(ByVal EntityObject As CLS_TipoTransferenciaInfo) As Integer
        Try
            ' Validar que exista un objeto a insertar
            If EntityObject Is Nothing Then Throw New Exception("No recibí el parámetro de .")

            ' Crear copia local del objeto (usar alias como si fuera Using)
            Dim _EntityObject = EntityObject

            ' Objeto temporal para almacenar los valores que se van a insertar en Base de Datos
            Dim CLS_FieldValuesENC As New List(Of CLS_FieldValues)
            With EntityObject
                Dim FieldType As FieldType
                ' Clave is the only field tagged ftKey; Descripcion and both detail fields are
                ' plain strings.
                CLS_FieldValuesENC.Add(New CLS_FieldValues("Clave", .Clave, FieldType.ftKey))
                CLS_FieldValuesENC.Add(New CLS_FieldValues("Descripcion", .Descripcion, FieldType.ftString))
            End With

            ' Crear coleccion de valores de los objetos hijos
            Dim CLS_FieldValuesDET As List(Of CLS_FieldValues)
            Dim CLS_FieldValues_CXP_PROVEEDORTRANSFERENCIA_DET_Collection As New List(Of List(Of CLS_FieldValues))
            ' Each detail item becomes its own two-entry list (Campo, Valor), in Detalle order. An
            ' empty Detalle sends an empty collection, so only the header is written.
            For Each item In EntityObject.Detalle
                ' Objeto temporal
                CLS_FieldValuesDET = New List(Of CLS_FieldValues)

                ' Detalle
                With item
                    Dim FieldType As FieldType
                    CLS_FieldValuesDET.Add(New CLS_FieldValues("Campo", .Campo, FieldType.ftString))
                    CLS_FieldValuesDET.Add(New CLS_FieldValues("Valor", .Valor, FieldType.ftString))
                End With

                ' Agregar el registro a la coleccion
                CLS_FieldValues_CXP_PROVEEDORTRANSFERENCIA_DET_Collection.Add(CLS_FieldValuesDET)
            Next

            Dim NumDoc As Integer = Functions.InsertinBook(BookName, CLS_FieldValuesENC, CLS_FieldValues_CXP_PROVEEDORTRANSFERENCIA_DET_Collection, SystemConnectionString)
            Return NumDoc
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.Insert: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Unlike Insert, the header list starts with Num_Doc, and Id is also passed separately to
    ''' UpdateinBook. The full current Detalle is sent as the detail set.
    ''' </summary>
    Public Function Update(ByVal EntityObject As CLS_TipoTransferenciaInfo) As Integer
        Try
            ' Validar que exista un objeto a insertar
            If EntityObject Is Nothing Then Throw New Exception("No recibí el parámetro de .")

            ' Crear copia local del objeto (usar alias como si fuera Using)
            Dim _EntityObject = EntityObject

            ' Objeto temporal para almacenar los valores que se van a insertar en Base de Datos
            Dim CLS_FieldValuesENC As New List(Of CLS_FieldValues)
            With EntityObject
                Dim FieldType As FieldType
                ' The Id is sent as text, for example 12 becomes "12", tagged ftSmallInt.
                CLS_FieldValuesENC.Add(New CLS_FieldValues("Num_Doc", CStr(.Id), FieldType.ftSmallInt))
                CLS_FieldValuesENC.Add(New CLS_FieldValues("Clave", .Clave, FieldType.ftKey))
                CLS_FieldValuesENC.Add(New CLS_FieldValues("Descripcion", .Descripcion, FieldType.ftString))
            End With

            ' Crear coleccion de valores de los objetos hijos
            Dim CLS_FieldValuesDET As List(Of CLS_FieldValues)
            Dim CLS_FieldValues_DET_Collection As New List(Of List(Of CLS_FieldValues))
            For Each item In EntityObject.Detalle
                ' Objeto temporal
                CLS_FieldValuesDET = New List(Of CLS_FieldValues)

                ' Detalle
                With item
                    Dim FieldType As FieldType
                    CLS_FieldValuesDET.Add(New CLS_FieldValues("Campo", .Campo, FieldType.ftString))
                    CLS_FieldValuesDET.Add(New CLS_FieldValues("Valor", .Valor, FieldType.ftString))
                End With

                ' Agregar el registro a la coleccion
                CLS_FieldValues_DET_Collection.Add(CLS_FieldValuesDET)
            Next

            ' The return value is whatever UpdateinBook reports; it is passed through unchanged.
            Dim NumDoc As Integer = Functions.UpdateinBook(BookName, CLS_FieldValuesENC, CLS_FieldValues_DET_Collection,
                                                 _EntityObject.Id, SystemConnectionString)
            Return NumDoc
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.Update: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

#End Region

End Class
End Namespace
