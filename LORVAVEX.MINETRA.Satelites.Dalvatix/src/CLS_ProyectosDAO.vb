Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.EntityLayer
Imports LORVAVEX.Minetra.Core
Imports LORVAVEX.Minetra.CFDI
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

''' <summary>
''' Reads and writes project records (num_doc, Clave, Descripcion) in the book named by BookName.
''' The physical header table is looked up at runtime through GetHeaderTableName, not taken from the
''' HeaderTableName constant. Reads run raw SELECT text through SqlHelper and copy the first
''' returned row onto a CLS_ProyectosInfo. Writes hand a CLS_FieldValues list to
''' Functions.InsertinBook or Functions.UpdateinBook, either on CONFIG.SystemConnectionString or on
''' a caller-supplied connection string, and Replicate uses the second pair to copy a record into
''' another database. Failures are written to the console and rethrown as a new Exception prefixed
''' with a class and method name, except in Truncate, which returns 0 instead.
''' </summary>
Public Class CLS_ProyectosDAO

#Region "Constants Definitions"

    ''' <summary>
    ''' This key goes to GetHeaderTableName, InsertinBook and UpdateinBook, and Truncate matches it
    ''' against des_bloq, so renaming it changes which table and which dbconf_bloq row every method
    ''' touches.
    ''' </summary>
    Public Const BookName As String = "INV_Proyectos"
    Public Const HeaderTableName As String = "INV_ProyectosENC"
    Public Const DetailTableName As String = "INV_ProyectosDET"
    Public Const BindingName As String = "Binding-INV_Proyectos"
    Public Const SubSetName As String = "SubSet-INV_Proyectos"

#End Region

#Region "Public Methods Definitions"

    ''' <summary>
    ''' Obtener una entidad tipo CLS_ProyectosInfo de la base de datos por medio de su ID
    ''' </summary>
    Public Function GetEntityObject(ByVal Num_Doc As Integer) As CLS_ProyectosInfo
        Try
            ' This local hides the HeaderTableName constant, so the query runs against whatever
            ' table name GetHeaderTableName resolves for the book.
            Dim HeaderTableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
            ' Num_Doc is an Integer, so it is formatted straight into the SQL text, e.g. 15 gives
            ' "where num_doc = 15".
            Dim sSql As String = String.Format("Select * from {0} where num_doc = {1}", HeaderTableName, Num_Doc)
            Dim tbl As DataTable = SqlHelper.ExecuteDatatable(sSql, CONFIG.SystemConnectionString)
            Dim EntityObject As New CLS_ProyectosInfo
            ' If no row matches, the caller still gets a newly constructed CLS_ProyectosInfo with
            ' none of these fields assigned, never Nothing.
            If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                ' num_doc is converted with CInt and no DBNull check, unlike the two text columns
                ' below, which fall back to an empty string.
                EntityObject.Id = CInt(tbl.Rows(0)("num_doc"))
                EntityObject.Clave = CStr(IIf(IsDBNull(tbl.Rows(0)("Clave")) = True, "", tbl.Rows(0)("Clave")))
                EntityObject.Descripcion = CStr(IIf(IsDBNull(tbl.Rows(0)("Descripcion")) = True, "", tbl.Rows(0)("Descripcion")))
            End If
            Return EntityObject
        Catch ex As Exception
            Dim sMsg As String = String.Format("CLS_ProyectosDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(sMsg)
            ' Only the message text is carried into the new Exception, so callers see a plain
            ' Exception and lose the original exception type.
            Throw New Exception(sMsg)
        End Try
    End Function

    ''' <summary>
    ''' Obtener una entidad tipo CLS_ProyectosInfo de la base de datos por medio de un filtro
    ''' </summary>
    Public Function GetEntityObject(ByVal Filtro As String) As CLS_ProyectosInfo
        Try
            Dim HeaderTableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
            ' Filtro is placed verbatim after "and", so it must be a complete SQL condition. For
            ' example, Filtro "Clave = 'A1'" gives "where num_doc > 0 and Clave = 'A1'", and rows
            ' with num_doc of 0 or less are never returned.
            Dim sSql As String = String.Format("Select * from {0} where num_doc > {1} and {2}", HeaderTableName, "0", Filtro)
            Dim tbl As DataTable = SqlHelper.ExecuteDatatable(sSql, CONFIG.SystemConnectionString)
            Dim EntityObject As New CLS_ProyectosInfo
            ' When the filter matches several rows, only the first row in the order the query
            ' returns them is used.
            If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                EntityObject.Id = CInt(IIf(IsDBNull(tbl.Rows(0)("num_doc")) = True, 0, tbl.Rows(0)("num_doc")))
                EntityObject.Clave = CStr(IIf(IsDBNull(tbl.Rows(0)("Clave")) = True, "", tbl.Rows(0)("Clave")))
                EntityObject.Descripcion = CStr(IIf(IsDBNull(tbl.Rows(0)("Descripcion")) = True, "", tbl.Rows(0)("Descripcion")))
            End If
            Return EntityObject
        Catch ex As Exception
            Dim sMsg As String = String.Format("CLS_ConfigGeneralInfo.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(sMsg)
            Throw New Exception(sMsg)
        End Try
    End Function

    ''' <summary>
    ''' Crear un nuevo registro en la base de datos
    ''' </summary>
    Public Function Insert(ByVal EntityObject As CLS_ProyectosInfo) As Integer
        Try

            If EntityObject IsNot Nothing Then
                With EntityObject

                    ' num_doc is not in the field list, so the document number is left to
                    ' Functions.InsertinBook, and any Id already set on the entity is not sent.
                    Dim fVals As New List(Of CLS_FieldValues)

                    With EntityObject
                        fVals.Add(New CLS_FieldValues("Clave", .Clave, eBOOK.DataLayer.ModEnums.FieldType.StringField))
                        fVals.Add(New CLS_FieldValues("Descripcion", .Descripcion, eBOOK.DataLayer.ModEnums.FieldType.StringField))
                    End With

                    ' The method returns whatever integer InsertinBook gives back for the BookName
                    ' book, on the system connection.
                    Dim iDoc As Integer = Functions.InsertinBook(BookName, fVals, Nothing, CONFIG.SystemConnectionString)
                    Return iDoc

                End With
            Else
                ' A Nothing entity raises this exception, which the Catch below wraps again, so
                ' the caller sees "CLS_ProyectosDAL.Insert: " followed by this text.
                Dim s As String = "No recibí el parámetro de Estatus."
                Throw New Exception(s)
            End If

        Catch ex As Exception
            Dim s As String = String.Format("CLS_ProyectosDAL.Insert: {0}", ex.Message)
            System.Console.WriteLine(s)
            Throw New Exception(s)
        End Try
    End Function

    ''' <summary>
    ''' Same field mapping as the overload above, but written through ConnString instead of
    ''' CONFIG.SystemConnectionString. Replicate relies on this overload to reach a different
    ''' database.
    ''' </summary>
    Public Function Insert(ByVal EntityObject As CLS_ProyectosInfo, ByVal ConnString As String) As Integer
        Try

            If EntityObject IsNot Nothing Then

                With EntityObject

                    Dim fVals As New List(Of CLS_FieldValues)

                    With EntityObject
                        fVals.Add(New CLS_FieldValues("Clave", .Clave, eBOOK.DataLayer.ModEnums.FieldType.StringField))
                        fVals.Add(New CLS_FieldValues("Descripcion", .Descripcion, eBOOK.DataLayer.ModEnums.FieldType.StringField))
                    End With

                    Dim iDoc As Integer = Functions.InsertinBook(BookName, fVals, Nothing, ConnString)

                    Return iDoc

                End With
            Else
                Dim s As String = "No recibí el parámetro de Estatus."
                Throw New Exception(s)
            End If

        Catch ex As Exception
            Dim s As String = String.Format("CLS_ProyectosDAL.Insert: {0}", ex.Message)
            System.Console.WriteLine(s)
            Throw New Exception(s)
        End Try
    End Function

    ''' <summary>
    ''' Actualizar un registro en la base de datos
    ''' </summary>
    Public Function Update(ByVal EntityObject As CLS_ProyectosInfo) As Integer
        Try

            If EntityObject IsNot Nothing Then

                With EntityObject

                    Dim fVals As New List(Of CLS_FieldValues)
                    With EntityObject
                        ' The Id goes in as text marked NumericField, and it is also passed
                        ' separately to UpdateinBook below as the record to update.
                        fVals.Add(New CLS_FieldValues("num_doc", CStr(.Id), eBOOK.DataLayer.ModEnums.FieldType.NumericField))
                        fVals.Add(New CLS_FieldValues("Clave", .Clave, eBOOK.DataLayer.ModEnums.FieldType.StringField))
                        fVals.Add(New CLS_FieldValues("Descripcion", .Descripcion, eBOOK.DataLayer.ModEnums.FieldType.StringField))
                    End With

                    ' Clave and Descripcion are both sent every time, so an empty string on the
                    ' entity overwrites the stored value.
                    Dim iDoc As Integer = Functions.UpdateinBook(BookName, fVals, Nothing, EntityObject.Id, CONFIG.SystemConnectionString)
                    Return iDoc

                End With

            Else
                Dim s As String = "No recibí el parámetro de Estatus."
                Throw New Exception(s)
            End If

        Catch ex As Exception
            Dim s As String = String.Format("CLS_ProyectosDAL.Update: {0}", ex.Message)
            System.Console.WriteLine(s)
            Throw New Exception(s)
        End Try
    End Function

    ''' <summary>
    ''' Same as the Update above, but against ConnString. Replicate calls it once a matching num_doc
    ''' is found in that database.
    ''' </summary>
    Public Function Update(ByVal EntityObject As CLS_ProyectosInfo, ByVal ConnString As String) As Integer
        Try

            If EntityObject IsNot Nothing Then

                With EntityObject

                    Dim fVals As New List(Of CLS_FieldValues)
                    With EntityObject
                        fVals.Add(New CLS_FieldValues("num_doc", CStr(.Id), eBOOK.DataLayer.ModEnums.FieldType.NumericField))
                        fVals.Add(New CLS_FieldValues("Clave", .Clave, eBOOK.DataLayer.ModEnums.FieldType.StringField))
                        fVals.Add(New CLS_FieldValues("Descripcion", .Descripcion, eBOOK.DataLayer.ModEnums.FieldType.StringField))
                    End With

                    Dim iDoc As Integer = Functions.UpdateinBook(BookName, fVals, Nothing, EntityObject.Id, ConnString)
                    Return iDoc

                End With

            Else
                Dim s As String = "No recibí el parámetro de Estatus."
                Throw New Exception(s)
            End If

        Catch ex As Exception
            Dim s As String = String.Format("CLS_ProyectosDAL.Update: {0}", ex.Message)
            System.Console.WriteLine(s)
            Throw New Exception(s)
        End Try
    End Function

    Public Function Replicate(ByVal EntityObject As CLS_ProyectosInfo, ByVal ConnString As String) As Integer
        Dim iRes As Integer = 0
        Try
            ' The table name is resolved on ConnString, so the target database's own mapping for
            ' the book is used.
            Dim HeaderTableName As String = GetHeaderTableName(BookName, ConnString)
            Dim sSql As String = String.Format("Select * from {0} where num_doc = {1}", HeaderTableName, EntityObject.Id)
            Dim tbl As DataTable = SqlHelper.ExecuteDatatable(sSql, ConnString)
            ' This is an upsert keyed on EntityObject.Id: an existing num_doc in the target
            ' database is updated, otherwise a new record is inserted.
            If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                ' The integer returned by Update is not kept.
                Update(EntityObject, ConnString)
            Else
                ' The Insert overload does not send the Id, so the new record's num_doc in the
                ' target database is not taken from EntityObject.Id.
                Insert(EntityObject, ConnString)
            End If
            Return iRes
        Catch ex As Exception
            Dim sMsg As String = String.Format("CLS_ProyectosDAL.Replicate: {0}", ex.Message)
            Console.WriteLine(sMsg)
            Throw New Exception(sMsg)
        End Try
    End Function

    Public Function Truncate() As Integer
        Dim sSql As String, iResp As Integer
        ' This lookup runs outside the Try, so an error here propagates to the caller instead of
        ' returning 0.
        Dim HeaderTableName As String = GetHeaderTableName(BookName, CONFIG.SystemConnectionString)

        Try

            ' Only the header table is emptied. The statement runs on the system connection.
            sSql = String.Format("TRUNCATE TABLE {0}", HeaderTableName)
            SqlHelper.ExecuteNonQuery(sSql, CONFIG.SystemConnectionString)

            ' After the table is cleared, fol_act is set to 1 on the dbconf_bloq row whose
            ' des_bloq equals BookName. If the TRUNCATE fails, this step is skipped.
            sSql = String.Format("Update dbconf_bloq set fol_act = 1 where des_bloq = '{0}'", BookName)
            SqlHelper.ExecuteNonQuery(sSql, CONFIG.SystemConnectionString)

            iResp = 1

        Catch ex As Exception
            Dim s As String = String.Format("CLS_ProyectosDAL.Update: {0}", ex.Message)
            System.Console.WriteLine(s)
            ' Errors from either statement are logged and turned into a result of 0 rather than
            ' rethrown. A result of 1 means both statements ran.
            iResp = 0
        End Try

        Return iResp
    End Function

#End Region


End Class
