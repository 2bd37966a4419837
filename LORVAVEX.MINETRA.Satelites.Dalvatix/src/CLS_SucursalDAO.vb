' Reads and maintains branch records kept in a header table whose physical name is looked up at
' run time from the fixed book prefix. The read methods select rows with num_doc greater than zero
' and map each one into CLS_SurcursalInfo, turning database nulls into empty strings. CheckFields
' compares the table's schema with a fixed list of columns, registers template field entries for
' them, and adds every missing column in a single ALTER TABLE. The help methods create lookup
' entries, either shared or per user; the per-user one first saves a name filter through
' GetFilterByUser and stores its id in the entry. Most methods build their helper objects from the
' inherited ConnectionString, so it must be set before calling them.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data.OleDb
Imports System.Data.SqlClient

''' <summary>
''' ConnectionString comes from the base class and is handed to every CLS_MAESTRA, CLS_Conf_Bloq and
''' SqlHelper call in this class.
''' </summary>
Public Class CLS_SucursalDAO
    Inherits CLS_BaseDataObject
    ''' <summary>
    ''' The logical book name. It is used as the key for GetHeaderTableName, as des_bloq in the
    ''' dbconf_bloq lookup, and for GetBookId and GetBook, so changing it points every method at a
    ''' different table and block.
    ''' </summary>
    Public Const m_BookNamePrefix As String = "eFact_Sucursales"
    ''' <summary>
    ''' Returns the same value as m_BookNamePrefix. GetSucursalHelp and GetBindingSucursal read it
    ''' through this property, and the other methods use the constant directly.
    ''' </summary>
    Public Shared ReadOnly Property BookName As String
        Get
            Return m_BookNamePrefix
        End Get
    End Property
    ''' <summary>
    ''' Description key for the shared help entry. The per-user entry appends "-" and the user, for
    ''' example "AYUDA-eFactSucursal-USR1".
    ''' </summary>
    Private Const SucursalHelp As String = "AYUDA-eFactSucursal"
    Private Const BindingSucursal As String = "Binding-eFactSucursal"
    ''' <summary>
    ''' Returns Nothing when no row matches. Because the query also requires num_doc&gt;0, any
    ''' SucursalId of zero or less returns Nothing without an error.
    ''' </summary>
    Public Function GetSucursal(ByVal SucursalId As Integer) As CLS_SurcursalInfo
        Try

            Dim Result As CLS_SurcursalInfo = Nothing
            Dim oMAESTRA As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            Dim TableName As String = ""
            Dim strQry As String = ""
            Dim Dts As DataTable
            oMAESTRA.ConnectionString = Me.ConnectionString
            ' The physical table name is resolved again on each call rather than cached.
            TableName = oMAESTRA.GetHeaderTableName(CLS_SucursalDAO.m_BookNamePrefix)
            ' SucursalId is an Integer, so only digits and a sign can reach the query text. For id
            ' 5 on table T the query is "select * from T where (num_doc>0)and(num_doc=5)".
            strQry = String.Format("select * from {0} where (num_doc>0)and(num_doc={1})", TableName, SucursalId.ToString())
            Dts = SqlHelper.ExecuteDatatable(strQry, ConnectionString)
            If Dts IsNot Nothing AndAlso Dts.Rows.Count > 0 Then
                ' If more than one row matches, only the first is mapped.
                Dim row As DataRow = Dts.Rows(0)
                Result = New CLS_SurcursalInfo
                ' num_doc cannot be null here, because the where clause drops rows whose num_doc
                ' is null.
                Result.Id = CType(row("num_doc"), Integer)
                ' Each mapped column must exist in the table, or the row indexer throws;
                ' CheckFields is what adds these columns. A null value becomes "" and any other
                ' value is assigned as returned by the row.
                Result.Nombre = IIf(Not IsDBNull(row("Nombre")), row("Nombre"), "")
                Result.Rfc = IIf(Not IsDBNull(row("Rfc")), row("Rfc"), "")
                Result.Calle = IIf(Not IsDBNull(row("Calle")), row("Calle"), "")
                Result.NoExterior = IIf(Not IsDBNull(row("NoExterior")), row("NoExterior"), "")
                Result.NoInterior = IIf(Not IsDBNull(row("NoInterior")), row("NoInterior"), "")
                Result.Colonia = IIf(Not IsDBNull(row("Colonia")), row("Colonia"), "")
                Result.Referencia = IIf(Not IsDBNull(row("Referencia")), row("Referencia"), "")
                Result.Localidad = IIf(Not IsDBNull(row("Localidad")), row("Localidad"), "")
                Result.Municipio = IIf(Not IsDBNull(row("Municipio")), row("Municipio"), "")
                Result.Estado = IIf(Not IsDBNull(row("Estado")), row("Estado"), "")
                Result.Pais = IIf(Not IsDBNull(row("Pais")), row("Pais"), "")
                Result.CodigoPostal = IIf(Not IsDBNull(row("CodigoPostal")), row("CodigoPostal"), "")
                Result.Telefono = IIf(Not IsDBNull(row("Telefono")), row("Telefono"), "")
                Result.LugarExpedicion = IIf(Not IsDBNull(row("LugarExpedicion")), row("LugarExpedicion"), "")
                Result.ZonaHoraria = IIf(Not IsDBNull(row("ZonaHoraria")), row("ZonaHoraria"), "")

            End If
            ' Nothing when the table returned no matching row.
            Return Result
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Uses the same column mapping as GetSucursal, so a new column has to be added in both places.
    ''' An empty or Nothing table gives an empty list, not Nothing.
    ''' </summary>
    Public Function GetSucursales() As List(Of CLS_SurcursalInfo)
        Try
            Dim LST As New List(Of CLS_SurcursalInfo)
            ' Row filtering (num_doc > 0) happens in GetSucursalesTable; this method maps whatever
            ' rows it gets back.
            Dim st As DataTable = Me.GetSucursalesTable()
            Dim Item As CLS_SurcursalInfo
            If st IsNot Nothing AndAlso st.Rows.Count > 0 Then
                For Each Row As DataRow In st.Rows
                    Item = New CLS_SurcursalInfo
                    ' The same null-to-empty-string rule applies to every text column here as in
                    ' GetSucursal.
                    Item.Id = CType(Row("num_doc"), Integer)
                    Item.Nombre = IIf(Not IsDBNull(Row("Nombre")), Row("Nombre"), "")
                    Item.Rfc = IIf(Not IsDBNull(Row("Rfc")), Row("Rfc"), "")
                    Item.Calle = IIf(Not IsDBNull(Row("Calle")), Row("Calle"), "")
                    Item.NoExterior = IIf(Not IsDBNull(Row("NoExterior")), Row("NoExterior"), "")
                    Item.NoInterior = IIf(Not IsDBNull(Row("NoInterior")), Row("NoInterior"), "")
                    Item.Colonia = IIf(Not IsDBNull(Row("Colonia")), Row("Colonia"), "")
                    Item.Referencia = IIf(Not IsDBNull(Row("Referencia")), Row("Referencia"), "")
                    Item.Localidad = IIf(Not IsDBNull(Row("Localidad")), Row("Localidad"), "")
                    Item.Municipio = IIf(Not IsDBNull(Row("Municipio")), Row("Municipio"), "")
                    Item.Estado = IIf(Not IsDBNull(Row("Estado")), Row("Estado"), "")
                    Item.Pais = IIf(Not IsDBNull(Row("Pais")), Row("Pais"), "")
                    Item.CodigoPostal = IIf(Not IsDBNull(Row("CodigoPostal")), Row("CodigoPostal"), "")
                    Item.Telefono = IIf(Not IsDBNull(Row("Telefono")), Row("Telefono"), "")
                    Item.LugarExpedicion = IIf(Not IsDBNull(Row("LugarExpedicion")), Row("LugarExpedicion"), "")
                    Item.ZonaHoraria = IIf(Not IsDBNull(Row("ZonaHoraria")), Row("ZonaHoraria"), "")
                    LST.Add(Item)
                Next
            End If
            ' Holds one item per returned row, in the order the query produced them.
            Return LST
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns every row with num_doc greater than zero. Rows with zero, negative or null num_doc
    ''' are left out, so such rows never show up in GetSucursales.
    ''' </summary>
    Public Function GetSucursalesTable() As DataTable
        Try
            Dim Result As DataTable
            Dim strQry As String = ""
            Dim TableName As String = ""
            Dim oMAESTRA As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            oMAESTRA.ConnectionString = Me.ConnectionString
            TableName = oMAESTRA.GetHeaderTableName(CLS_SucursalDAO.m_BookNamePrefix)
            strQry = String.Format("select * from {0} where (num_doc>0)", TableName)
            Result = SqlHelper.ExecuteDatatable(strQry, ConnectionString)
            Return Result
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Nothing is checked or changed unless the schema has columns and an active block id greater
    ''' than zero is found. Template entries are registered before the ALTER TABLE runs, so if the
    ''' ALTER fails, the exception propagates and those entries stay in place.
    ''' </summary>
    Public Function CheckFields() As Integer
        Dim Result As Integer
        Dim InsertResult As Integer
        Dim oBase As Object = New CLS_BaseDataObject


        Try
            '1.Obtener el CVE_DOC
            oBase = New CLS_BaseDataObject
            ' The schema is read by book prefix, so the column checks below compare against the
            ' table that GetHeaderTableName resolves for the same prefix.
            Dim schema As DataTable = MOD_Funciones.GetHeaderTableSchema(CLS_SucursalDAO.m_BookNamePrefix)
            ' Looks up the block id of the active ('A') block whose description equals the book
            ' prefix. That id is stored as Cve_Doc and Plantilla on every template entry.
            Dim strQry As String = String.Format("select cve_doc from dbconf_bloq where des_bloq = '{0}' and estatus = 'A';", CLS_SucursalDAO.m_BookNamePrefix)
            Dim iCve_Doc As Integer = oBase.ExecuteScalar(strQry)
            '2.Analizar la estructura de la tabla y verificar que contiene los campos que se requieren.
            Dim strAdd As String = ""
            If (schema IsNot Nothing) AndAlso (schema.Columns.Count > 0) AndAlso (iCve_Doc > 0) Then
                ' Item is the field's position in the template. The Nombre block turns it into
                ' Coord_Y = Item*20 and Idx_Tab = Item*4, and the later fields pass it as the
                ' first argument to CheckFieldinTemplate. For example, Nombre at 0 gets Coord_Y 0,
                ' and RFC at 1 is passed 1.
                Dim Item As Integer = 0
                Dim strName, strDescr, strField As String
                Dim idx_tab As Integer
                '1. Nombre de la sucursal
                Item = 0
                strName = "Nombre"
                ' The column definition is used only if the column is missing from the schema. The
                ' template entry is handled separately either way.
                strField = String.Format("[{0}] varchar (40)", strName)
                strDescr = "Nombre o descripción de la sucursal."
                If schema.Columns.Contains(strName) = False Then
                    ' Builds a comma-separated list of definitions. If Nombre and RFC are both
                    ' missing, strAdd becomes "[Nombre] varchar (40), [RFC] varchar(20)".
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                Dim x As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01
                x.Nombre = strName
                x.Cve_Doc = iCve_Doc
                ' Searches for an existing template entry with the same Nombre and Cve_Doc. An
                ' entry is inserted only when the search returns nothing, so running CheckFields
                ' again does not add duplicates for this field.
                Dim lst As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01() = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01.SimpleHelp_FindBy(x)
                If lst Is Nothing OrElse lst.Length = 0 Then
                    Dim document As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01
                    With document
                        .CmpBase = "1"c
                        ' With Item at 0, both Coord_Y and Idx_Tab are 0. Longitud 40 equals the
                        ' varchar(40) size declared for the column.
                        .Coord_Y = CType((Item * 20), Short)
                        .Cve_Doc = iCve_Doc
                        .Dato_Gen = strName
                        .Documentacion = strDescr
                        .Idx_Tab = CType((Item * 4), Short)
                        .Longitud = 40
                        .Nombre = strName
                        .O_Dato = "1"c
                        .Plantilla = iCve_Doc
                        .Tipo_Sec = "E"c
                        .Width = 112
                        .O_Dato = "1"c
                        .C_Dato = 0
                        InsertResult = .Insert()
                    End With
                End If
                '2. RFC.
                idx_tab = 0
                Item = Item + 1
                strName = "RFC"
                strField = String.Format("[{0}] varchar(20)", strName)
                strDescr = "RFC."
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                ' From RFC onward, the template-entry check and insert are handled by
                ' CheckFieldinTemplate instead of inline code. The 20 passed here equals the
                ' varchar(20) size of the column.
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 20, 112, True, idx_tab, "0")
                '3. Domicilio --> calle
                Item += 1
                strName = "Calle"
                strField = String.Format("[{0}] varchar(80)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                ' 80 matches the varchar(80) column size; the 400 in the next position is wider
                ' than the 112 used for RFC.
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 80, 400, True, 0, "0")
                '3.b. No_Exterior
                Item = Item + 1
                strName = "NoExterior"
                strField = String.Format("[{0}] varchar(30)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                ' NoExterior uses a shorter CheckFieldinTemplate overload with fewer arguments
                ' than the neighbouring fields.
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, iCve_Doc, strDescr, 30)


                '3.c No_Interior
                Item = Item + 1
                strName = "NoInterior"
                strField = String.Format("[{0}] varchar(30)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                ' Unlike RFC and Calle, NoInterior passes False in the boolean position.
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 30, 112, False, 0, "0")

                '3.d. Referencia
                Item = Item + 1
                strName = "Referencia"
                strField = String.Format("[{0}] varchar(60)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 60, 400, False, 0, "0")


                '3.e Colonia
                Item = Item + 1
                strName = "Colonia"
                strField = String.Format("[{0}] varchar(80)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                ' Colonia has the same column size and call values as Calle.
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 80, 400, True, 0, "0")
                '3.f Localidad
                Item = Item + 1
                strName = "Localidad"
                strField = String.Format("[{0}] varchar(60)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 60, 200, False, 0, "0")

                '3.g Municipio
                Item = Item + 1
                strName = "Municipio"
                strField = String.Format("[{0}] varchar(60)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                ' Municipio, Estado and Pais share one shape: varchar(60), with 60 and 200 passed
                ' and True in the boolean position.
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 60, 200, True, 0, "0")

                '3.h. Estado
                Item = Item + 1
                strName = "Estado"
                strField = String.Format("[{0}] varchar(60)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 60, 200, True, 0, "0")
                '3.i Pais
                Item = Item + 1
                strName = "Pais"
                strField = String.Format("[{0}] varchar(60)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 60, 200, True, 0, "0")
                'Codigo Postal
                Item = Item + 1
                strName = "CodigoPostal"
                strField = String.Format("[{0}] varchar(10)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 10, 112, True, 0, "0")
                'Telefono
                Item = Item + 1
                strName = "Telefono"
                strField = String.Format("[{0}] varchar(20)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 20, 112, False, 0, "0")

                'Lugar_Expedicion
                Item += 1
                strName = "LugarExpedicion"
                ' LugarExpedicion and ZonaHoraria are nvarchar columns, while all earlier fields
                ' use varchar.
                strField = String.Format("[{0}] nvarchar(1000)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 1000, 350, False, 0, "0")

                'Zona Horaria
                Item = Item + 1
                strName = "ZonaHoraria"
                strField = String.Format("[{0}] nvarchar(300)", strName)
                strDescr = ""
                If schema.Columns.Contains(strName) = False Then
                    strAdd &= IIf(strAdd.Trim = "", strField, ", " & strField)
                End If
                ' 300 is passed in both size positions, matching nvarchar(300).
                MOD_Funciones.CheckFieldinTemplate(Item, FieldType.Texto, strName, strName, iCve_Doc, strDescr, 300, 300, False, 0, "0")

                ' Only one ALTER TABLE is issued, covering all missing columns. For example,
                ' "alter table T add [Telefono] varchar(20), [ZonaHoraria] nvarchar(300)". If
                ' nothing is missing, no statement runs.
                If strAdd.Trim <> "" Then
                    Dim tb As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                    tb.ConnectionString = ConnectionString
                    ' The table name is resolved again through a new CLS_MAESTRA that has the
                    ' connection string set.
                    strQry = String.Format("alter table {0} add {1}", tb.GetHeaderTableName(CLS_SucursalDAO.m_BookNamePrefix), strAdd)
                    oBase.ExecuteNonQuery(strQry)
                End If

            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return Result
    End Function
    '---------------------------------
    '------------- AYUDAS ------------
    '---------------------------------
    Public Function GetSucursalHelp() As Integer
        ' Returns the id of the shared sucursal help entry, creating the entry the first time.
        ' Result stays 0 if the book id lookup gives zero or less.
        Dim Result As Integer
        Try
            Dim bq As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Conf_Bloq
            bq.ConnectionString = ConnectionString
            Dim id As Integer = bq.GetBookId(CLS_SucursalDAO.m_BookNamePrefix)
            If id > 0 Then
                Dim Hlp As New LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_HELP
                Dim inf As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo
                inf.Description = SucursalHelp
                ' The lookup uses only the description, and the first entry found wins.
                Dim LST As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo) = Hlp.FindBy(inf)
                If LST IsNot Nothing AndAlso LST.Count > 0 Then
                    Result = LST(0).Id
                Else
                    Dim maestra As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                    maestra.ConnectionString = Me.ConnectionString
                    With inf
                        .Field1 = "nombre"
                        .Field2 = "municipio"
                        .Field3 = "estado"
                        ' The code combines a fixed "AF4-" with the book id; book id 12 gives
                        ' "AF4-12".
                        .Code = "AF4-" & CType(id, String)
                        .Header1 = "Sucursal"
                        .Header2 = "Municipio"
                        .Header3 = "Estado"
                        ' The entry points at the physical header table, so its three fields are
                        ' read from the same table that GetSucursales reads.
                        .TableName = maestra.GetHeaderTableName(CLS_SucursalDAO.BookName)
                    End With
                    ' The value returned by Insert is what the caller receives as the help id.
                    Result = Hlp.Insert(inf)
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Passes the book name together with the caller's field name and description to GetBindingId
    ''' and returns its result unchanged.
    ''' </summary>
    Public Function GetBindingSucursal(ByVal FieldName As String, ByVal FieldDescription As String) As Integer
        Dim ds As New LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_TAB_EST
        Return ds.GetBindingId(CLS_SucursalDAO.BookName, FieldName, FieldDescription)
    End Function
    ''' <summary>
    ''' Unlike GetSucursalHelp, this method never reuses an entry. Every entry found for the user's
    ''' description is deleted and a new one is inserted, so each call returns a fresh id. Both
    ''' SucursalesList and the filter are rebuilt on each call.
    ''' </summary>
    Public Function GetSucursalByUserHelp(ByVal User As String, ByVal SucursalesList As List(Of String)) As Integer
        Dim Result As Integer
        Try
            Dim bq As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Conf_Bloq
            bq.ConnectionString = ConnectionString
            Dim id As Integer = bq.GetBookId(CLS_SucursalDAO.m_BookNamePrefix)
            If id > 0 Then
                Dim Hlp As New LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_HELP
                Dim inf As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo
                ' For user USR1 the description is "AYUDA-eFactSucursal-USR1", so each user's
                ' entry is kept apart from the shared one.
                inf.Description = SucursalHelp & "-" & User
                Dim LST As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo) = Hlp.FindBy(inf)
                If LST IsNot Nothing AndAlso LST.Count > 0 Then
                    For Each TemplateField As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo In LST
                        ' Deletes every entry the search returned, so the insert below leaves the
                        ' new entry in place of the old ones.
                        Hlp.Delete(TemplateField.Id)
                    Next
                End If
                Dim maestra As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                maestra.ConnectionString = Me.ConnectionString
                With inf
                    .Field1 = "nombre"
                    .Field2 = "municipio"
                    .Field3 = "estado"
                    ' For book id 12 and user USR1, the code is "AF4-12-USR1".
                    .Code = "AF4-" & CType(id, String) & "-" & User
                    .Header1 = "Sucursal"
                    .Header2 = "Municipio"
                    .Header3 = "Estado"
                    .TableName = maestra.GetHeaderTableName(CLS_SucursalDAO.m_BookNamePrefix)
                    ' Saves the filter before the help entry is inserted, and the returned filter
                    ' id is stored on the entry.
                    .FilterId = GetFilterByUser(User, SucursalesList)
                End With
                Result = Hlp.Insert(inf)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Saves a template filter that limits the book to branches whose Nombre equals one of the
    ''' listed names, and returns the id from Save. SucursalesList must not be Nothing because its
    ''' Count is read directly. An empty list saves a filter with an empty selection and no details.
    ''' </summary>
    Public Function GetFilterByUser(ByVal User As String, ByVal SucursalesList As List(Of String)) As Integer
        Try
            Dim Result As Integer
            Dim oBook As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book
            Dim bkinfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo = oBook.GetBook(CLS_SucursalDAO.m_BookNamePrefix)
            Dim template_id As Integer = bkinfo.TemplateId
            Dim oTempFilters As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TemplateFilters
            ' The description also works as the lookup key; for user USR1 and template 7 it is
            ' "Solo Sucursales Para Usuario: USR1 Book: 7".
            oTempFilters.FilterDescription = "Solo Sucursales Para Usuario: " & User & " Book: " & template_id.ToString
            Dim Filters As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TemplateFilters) = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_TemplateFilters.FindBy(oTempFilters)
            If Filters IsNot Nothing AndAlso Filters.Count > 0 Then
                For i As Integer = 0 To Filters.Count - 1
                    ' Clears the details of the filters found, on the objects held in memory only.
                    Filters(i).FilterCollection.Clear()
                Next
                ' The user's stored filter is saved again under its own Id instead of adding one.
                oTempFilters.Id = Filters(0).Id
            End If
            Dim strSelection As String = ""
            For i As Integer = 0 To SucursalesList.Count - 1
                ' Single quotes are doubled because the names are placed inside a quoted literal.
                ' The list {"Centro","O'Brien"} becomes "( [Nombre]='Centro' ) OR (
                ' [Nombre]='O''Brien' )".
                strSelection &= "( [Nombre]='" & SucursalesList(i).ToString.Replace("'", "''") & "' )"
                If i < SucursalesList.Count - 1 Then
                    strSelection &= " OR "
                End If
            Next
            If Filters IsNot Nothing AndAlso Filters.Count > 0 Then
                ' This clear is on the search object; its collection is replaced with a new list
                ' on the next step in any case.
                If oTempFilters.FilterCollection IsNot Nothing Then
                    oTempFilters.FilterCollection.Clear()
                End If
            End If
            oTempFilters.FilterCollection = New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_TemplateFilters_Detail)
            For i As Integer = 0 To SucursalesList.Count - 1
                Dim fltr As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_TemplateFilters_Detail

                ' Adds one detail per name, numbered from 1 (@ftro1, @ftro2, ...). Each detail is
                ' an equality test on Nombre joined with OR, matching the selection text built
                ' above.
                fltr.VariableName = "@ftro" & (i + 1).ToString
                fltr.Concatena = "OR"
                fltr.FieldName = "Nombre"
                fltr.FieldDescription = "Nombre"
                fltr.FieldBookType = "TEXTO"
                fltr.SectionType = "E"
                fltr.Operator = "="
                ' The raw name is stored as the default value here, without the quote doubling
                ' used in strSelection.
                fltr.DefValue = SucursalesList(i)
                oTempFilters.FilterCollection.Add(fltr)
            Next
            oTempFilters.TemplateId = template_id
            oTempFilters.FilterSelection = strSelection
            ' Whatever Save returns becomes the FilterId of the help entry built in
            ' GetSucursalByUserHelp.
            Result = oTempFilters.Save()
            Return Result
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns the num_doc of one row with num_doc greater than zero, or 0 when there is none. The
    ''' query has no order by, so which row is picked is not fixed by the query.
    ''' </summary>
    Public Function GetDocumentNumber() As Integer
        Dim Result As Integer
        Dim oMAESTRA As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
        oMAESTRA.ConnectionString = Me.ConnectionString
        Dim TableName As String = oMAESTRA.GetHeaderTableName(CLS_SucursalDAO.m_BookNamePrefix)
        Dim strQry As String = String.Format("select top 1 num_doc from {0} where num_Doc > 0;", TableName)
        Dim obj As Object = SqlHelper.ExecuteScalar(strQry, ConnectionString)
        ' A missing, non-numeric or non-positive result leaves Result at 0; a scalar of 5 returns
        ' 5.
        If obj IsNot Nothing AndAlso IsNumeric(obj) AndAlso CType(obj, Integer) > 0 Then
            Result = CType(obj, Integer)
        End If
        Return Result
    End Function

End Class
