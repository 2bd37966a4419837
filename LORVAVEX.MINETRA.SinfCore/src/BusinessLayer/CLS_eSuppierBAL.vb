' Reads supplier rows from the header table of the "eSupplier" book and sets up that book's
' template fields and lookup helps. Each data method resolves the table name through
' Functions.GetHeaderTableName. It then runs an inline SQL query through SqlHelper and returns a
' value from the first matching row, or a default when nothing matches. GetBookStructure builds a
' new book definition in memory, while ShowCamposPlantilla and ImportProveedor edit and save
' fields already stored for the existing "eSupplier" template. Help and binding ids come from
' find-or-create methods, so repeated calls can reuse a stored record instead of inserting
' another.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace BusinessLayer
Public Class CLS_eSuppierBAL


#Region "Business Methods"

    ''' <summary>
    ''' Returns the Num_doc of the first supplier row whose CveCtaContable equals the given account
    ''' key. It returns 0 when the table name cannot be resolved or no row matches. The num_doc &gt;
    ''' 0 filter means any nonzero result is a positive document number, so callers can treat 0 as
    ''' "not found". When several rows share the key, only the first row returned by the query is
    ''' used.
    ''' </summary>
    Public Function GetIdSupplier(CveCuenta As String) As Integer

        Try
            Dim _NewiIDSupplier As Integer = 0
            Dim _Ds As DataTable = Nothing
            Dim _Tablename As String = Functions.GetHeaderTableName("eSupplier", CONFIG.SystemConnectionString)
            If Not String.IsNullOrEmpty(_Tablename) Then
                ' Doubling single quotes keeps a key that contains an apostrophe inside the SQL
                ' string literal instead of ending it early.
                _Ds = SqlHelper.ExecuteDatatable(String.Concat("SELECT * FROM " + _Tablename, " WHERE CveCtaContable='" & Replace(CveCuenta, "'", "''") & "' AND num_doc > 0;"), CONFIG.SystemConnectionString)
                If _Ds IsNot Nothing Then
                    If _Ds.Rows.Count > 0 Then
                        ' The value is read as text, trimmed and converted, so " 42 " becomes 42.
                        ' A non-numeric value makes CInt throw, and the Catch below wraps that
                        ' error.
                        _NewiIDSupplier = CInt(_Ds.Rows(0)("Num_doc").ToString().Trim())

                    End If
                End If
            End If
            Return _NewiIDSupplier

        Catch ex As Exception
            ' The error is logged to the console and rethrown as a plain Exception carrying only
            ' the prefixed message. Callers lose the original exception type and inner details.
            Dim _ErrMessage As String = String.Format("CLS_eSuppierBAL.GetIdSupplier: {0}", ex.Message)
            Console.WriteLine(_ErrMessage)

            Throw New Exception(_ErrMessage)

        End Try

    End Function


    ''' <summary>
    ''' Shared reverse lookup: given a supplier number, it returns that row's trimmed RFC, or an
    ''' empty string when nothing matches. An IdSupplier of 0 or less always yields an empty string,
    ''' because the num_doc &gt; 0 condition cannot hold for it.
    ''' </summary>
    Public Shared Function GetRfcSupplier(IdSupplier As Integer) As String
        Try
            Dim _Newrfc As String = ""
            Dim _Ds As DataTable = Nothing
            Dim _Tablename As String = Functions.GetHeaderTableName("eSupplier", CONFIG.SystemConnectionString)
            If Not String.IsNullOrEmpty(_Tablename) Then
                ' The integer is concatenated inside quotes, so the database compares num_doc
                ' against the text form of the number.
                _Ds = SqlHelper.ExecuteDatatable(String.Concat("SELECT * FROM " + _Tablename, " WHERE num_doc='" & IdSupplier & "' AND num_doc > 0;"), CONFIG.SystemConnectionString)
                If _Ds IsNot Nothing Then
                    If _Ds.Rows.Count > 0 Then
                        _Newrfc = _Ds.Rows(0)("RFC").ToString().Trim()
                    End If
                End If
            End If
            Return _Newrfc
        Catch ex As Exception
            Dim _ErrMessage As String = String.Format("CLS_eSuppierBAL.GetIdSupplier: {0}", ex.Message)
            Console.WriteLine(_ErrMessage)

            Throw New Exception(_ErrMessage)
        End Try
    End Function

    ''' <summary>
    ''' Returns only the supplier number, RFC and the three SAT bank destination columns for
    ''' suppliers with the given account key. The result is Nothing only when the table name is
    ''' empty. Otherwise it is the query's table, which may have zero rows, so callers must check
    ''' Rows.Count themselves.
    ''' </summary>
    Public Function GetInfoSATProveedor(CveCuenta As String) As DataTable

        Try

            Dim _Ds As DataTable = Nothing
            Dim _Tablename As String = Functions.GetHeaderTableName("eSupplier", CONFIG.SystemConnectionString)

            If Not String.IsNullOrEmpty(_Tablename) Then

                ' These column names match the three SAT fields that GetBookStructure adds and
                ' ShowCamposPlantilla positions, so the query depends on those fields existing in
                ' the table.
                _Ds = SqlHelper.ExecuteDatatable(String.Concat("SELECT Num_Doc, RFC, CtaDestSAT, BancoDestNalSAT,BancoDestExtranjeroSAT ", _
                                                               " FROM ", _Tablename, _
                                                               " WHERE CveCtaContable='" & Replace(CveCuenta, "'", "''") & "' AND num_doc > 0;"), CONFIG.SystemConnectionString)
                If _Ds IsNot Nothing Then
                    Dim _Rows As Integer = _Ds.Rows.Count()
                    Return _Ds
                End If
            End If
            Return _Ds

        Catch ex As Exception
            Dim _ErrMessage As String = String.Format("CLS_eSuppierBAL.GetInfoSATProveedor: {0}", ex.Message)
            Console.WriteLine(_ErrMessage)

            Throw New Exception(_ErrMessage)

        End Try

    End Function

    ''' <summary>
    ''' Lists suppliers with no accounting account, meaning CveCtaContable is an empty string or
    ''' NULL, again limited to num_doc &gt; 0. The parentheses keep the OR inside the account test,
    ''' so the num_doc filter applies to both cases.
    ''' </summary>
    Public Shared Function cxp_ObtenProveedoresSinCuenta() As DataTable

        Try
            ' The empty table created here is replaced by the query result on the next statement.
            Dim _ProveedoresSc As New DataTable
            Dim _Tablename As String = Functions.GetHeaderTableName("eSupplier", CONFIG.SystemConnectionString)

            _ProveedoresSc = SqlHelper.ExecuteDatatable(String.Format("select * from {0} where (CveCtaContable = '' or CveCtaContable is null) and num_doc >0;", _Tablename), CONFIG.SystemConnectionString)

            Return _ProveedoresSc
        Catch ex As Exception
            Dim _ErrMessage As String = String.Format("CLS_eSuppierBAL.cxp_ObtenProveedoresSinCuenta: {0}", ex.Message)
            Console.WriteLine(_ErrMessage)

            Throw New Exception(_ErrMessage)

        End Try
    End Function


#End Region


#Region "Book Structure"

    ''' <summary>
    ''' Builds the eSupplier book definition without saving it; AssemblyName is passed straight into
    ''' the returned CLS_BookStructure. The template starts from the client field collection and
    ''' then appends the three SAT bank destination fields in the header section.
    ''' </summary>
    Public Shared Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
        Try

            Dim _Desc As String = "Book de Documentacion General eSupplier"

            '***************************************************************
            '  Book Information
            '***************************************************************
            Dim _BookInfo As New CLS_BookInfo
            ' Both folio counters start at 1 for a new book.
            _BookInfo.ActualFolio = 1
            _BookInfo.InitialFolio = 1
            ' Reads the global logged-in user, so gUsuario must be set before this is called.
            _BookInfo.LastUser = gUsuario.Login
            _BookInfo.Name = "eSupplier"
            _BookInfo.Description = "eSupplier"
            _BookInfo.Status = CLS_BookInfo.eStatus.Activo

            '***************************************************************
            '  Template Fields
            '***************************************************************
            Dim _Template_Fields As CLS_Template_Fields

            Dim _Template As New CLS_Template
            _Template.Description = "eClient"
            ' Later Add calls append to this collection, so the returned template holds the client
            ' fields followed by the three SAT fields.
            _Template.Fields = DefaultBooks.Client.ClientsFieldCollection()
            _Template.Version = "4.1.9.9"


            ' Aqui se agregan los campos del Template
            _Template_Fields = New CLS_Template_Fields

            _Template_Fields = New CLS_Template_Fields
            ' The three SAT fields share X 600 and step down at Y 50, 70 and 90. Their TabIndex
            ' values of 120, 125 and 130 keep that top-to-bottom order.
            _Template_Fields.Coord_X = 600
            _Template_Fields.Coord_Y = 50
            _Template_Fields.Description = "Cuenta Bancaria Destino"
            _Template_Fields.Documentation = "Cuenta Bancaria Destino SAT2015"
            _Template_Fields.FieldName = "CtaDestSAT"
            _Template_Fields.FieldType = "TEXTO"
            _Template_Fields.isMandatory = False
            _Template_Fields.Hide = False
            _Template_Fields.Length = 50
            _Template_Fields.Width = 200
            _Template_Fields.Letter = ""
            _Template_Fields.Read_Only = False
            _Template_Fields.SectionType = CLS_Template_Fields.eSection_Type.Encabezado
            _Template_Fields.TabIndex = 120
            ' Each field is added only after all of its properties are set, and a new instance is
            ' created before the next field. This stops one object from being added twice with
            ' overwritten values.
            _Template.Fields.Add(_Template_Fields)


            'Add Field BancoDestNalSAT
            _Template_Fields = New CLS_Template_Fields

            _Template_Fields.Coord_X = 600
            _Template_Fields.Coord_Y = 70
            _Template_Fields.Description = "Banco SAT Destino"
            _Template_Fields.Documentation = "Banco SAT Destino"
            _Template_Fields.FieldName = "BancoDestNalSAT"
            _Template_Fields.FieldType = "TEXTO"
            _Template_Fields.isMandatory = False
            _Template_Fields.Hide = False
            _Template_Fields.Length = 50
            _Template_Fields.Letter = "I"
            _Template_Fields.Read_Only = False
            _Template_Fields.SectionType = CLS_Template_Fields.eSection_Type.Encabezado
            _Template_Fields.TabIndex = 125

            ' Getting the help id can insert a help record when none exists, so building this
            ' structure can write to the database. The id is 0 if the eBank book is not found.
            _Template_Fields.HelpId = GetHelpCatalogoBancosSAT() '******************************************** Ayuda de Bancos**************************************
            _Template.Fields.Add(_Template_Fields)

            'Add Field BancoDestExtranjeroSAT
            _Template_Fields = New CLS_Template_Fields

            _Template_Fields.Coord_X = 600
            _Template_Fields.Coord_Y = 90
            _Template_Fields.Description = "Banco Destino Extranjero"
            _Template_Fields.Documentation = "Banco Destino Extranjero SAT2015"
            _Template_Fields.FieldName = "BancoDestExtranjeroSAT"
            _Template_Fields.FieldType = "TEXTO"
            _Template_Fields.isMandatory = False
            _Template_Fields.Hide = False
            ' The foreign bank name allows 150 characters, against 50 for the other two SAT
            ' fields, and gets a wider box to match.
            _Template_Fields.Length = 150
            _Template_Fields.Width = 300
            _Template_Fields.Letter = ""
            _Template_Fields.Read_Only = False
            _Template_Fields.SectionType = CLS_Template_Fields.eSection_Type.Encabezado
            _Template_Fields.TabIndex = 130
            _Template.Fields.Add(_Template_Fields)

            '****************Aqui termina la estructura de algun book (Template)

            '******************************************

            Return New CLS_BookStructure(AssemblyName, _BookInfo, _Desc, _Template)
        Catch ex As Exception

            Dim _ErrMessage As String = String.Format("CLS_SupplierBAL.GetBookStructure: {0}", ex.Message)
            Console.WriteLine(_ErrMessage)

            Throw New Exception(_ErrMessage)

        End Try
    End Function
#End Region

#Region "Funciones Personalizadas"

    ''' <summary>
    ''' Rearranges the stored fields of the existing eSupplier template. Each block searches by
    ''' field name, header section and template id, then edits the first match and saves it. A field
    ''' that is not found is skipped silently. The credit-days and account fields are hidden, and
    ''' the three SAT fields are made visible.
    ''' </summary>
    Public Sub ShowCamposPlantilla()

        Try
            Dim _TableName As String = ""

            ' This overload is called without a connection string, unlike the data methods above.
            _TableName = Functions.GetHeaderTableName("eSupplier")
            If _TableName <> String.Empty AndAlso _TableName <> "" Then
                ' Book.TemplateId is read below without a null check, so this code expects GetBook
                ' to return the eSupplier book.
                Dim Book As CLS_BookInfo = (New CLS_Book).GetBook("eSupplier")
                Dim DiasCreditoBAL As New CLS_DiasCreditoBAL
                ' The credit-days help id is fetched once, before the field search, and then
                ' assigned to that field.
                Dim DiasCreditoHelpId As Integer = DiasCreditoBAL.GetHelpId

                'Coordenadas para la ubicacion del campo en la captura del machote DIAS DE CREDITO
                Dim _DiasCreditoFieldCollection As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {.FieldName = "DiasCredito", .SectionType = CLS_Template_Fields.eSection_Type.Encabezado, .TemplateId = Book.TemplateId})

                If _DiasCreditoFieldCollection IsNot Nothing AndAlso _DiasCreditoFieldCollection.Count > 0 Then
                    With _DiasCreditoFieldCollection.Item(0)
                        .HelpId = DiasCreditoHelpId
                        ' Hidden fields still get coordinates and tab indexes, so their layout is
                        ' already set if they are made visible later.
                        .Hide = True
                        .Coord_X = 600
                        .Coord_Y = 250
                        .TabIndex = 115
                        .Save()
                    End With
                End If


                'Coordenadas para la ubicacion del campo en la captura del machote CUENTA CONTABLE
                Dim _CtaContCollection As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {.FieldName = "CveCtaContable", .SectionType = CLS_Template_Fields.eSection_Type.Encabezado, .TemplateId = Book.TemplateId})

                If _CtaContCollection IsNot Nothing AndAlso _CtaContCollection.Count > 0 Then
                    With _CtaContCollection.Item(0)
                        .HelpId = DefaultBooks.CLS_CuentaContableBAL.GetHelp_CuentaNivel8()
                        .Hide = True
                        .Coord_X = 600
                        .Coord_Y = 271
                        .TabIndex = 120
                        .Save()
                    End With
                End If

                'Coordenadas para la ubicacion del campo en la captura del machote Nombre de Cuenta
                Dim _dcCtaCont As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {.FieldName = "DescCtaContable", .SectionType = CLS_Template_Fields.eSection_Type.Encabezado, .TemplateId = Book.TemplateId})

                If _dcCtaCont IsNot Nothing AndAlso _dcCtaCont.Count > 0 Then
                    With _dcCtaCont.Item(0)
                        .Hide = True
                        .Coord_X = 600
                        .Coord_Y = 42
                        .TabIndex = 110
                        .Width = 200
                        .Save()
                    End With
                End If

                'Coordenadas para la ubicacion del campo en la captura del machote Entidad Financiera si es proveedor
                Dim Helpid As Integer = GetHelpChequera()
                Dim _fpCtaCont As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {.FieldName = "cxpFormaPago", .SectionType = CLS_Template_Fields.eSection_Type.Encabezado, .TemplateId = Book.TemplateId})

                If _fpCtaCont IsNot Nothing AndAlso _fpCtaCont.Count > 0 Then
                    With _fpCtaCont.Item(0)
                        .HelpId = Helpid
                        .Hide = True
                        .Coord_X = 600
                        .Coord_Y = 292
                        .TabIndex = 125
                        .Save()
                    End With
                End If

                'Cuenta Bancaria Destino SAT
                Dim _CtaDestSAT As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {.FieldName = "CtaDestSAT", .SectionType = CLS_Template_Fields.eSection_Type.Encabezado, .TemplateId = Book.TemplateId})

                If _CtaDestSAT IsNot Nothing AndAlso _CtaDestSAT.Count > 0 Then
                    With _CtaDestSAT.Item(0)
                        ' The visible SAT fields sit near X 580 to 600 at Y 130, 150 and 170, with
                        ' TabIndex 100, 105 and 110. That puts them ahead of the hidden fields at
                        ' 110 to 125; DescCtaContable also uses 110.
                        .Hide = False
                        .Coord_X = 580
                        .Coord_Y = 130
                        .TabIndex = 100
                        .Save()
                    End With
                End If

                'Banco SAT Destino
                Dim Helpid3 As Integer = GetHelpCatalogoBancosSAT()
                Dim _BancoDestNalSAT As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {.FieldName = "BancoDestNalSAT", .SectionType = CLS_Template_Fields.eSection_Type.Encabezado, .TemplateId = Book.TemplateId})
                If _BancoDestNalSAT IsNot Nothing AndAlso _BancoDestNalSAT.Count > 0 Then
                    With _BancoDestNalSAT.Item(0)
                        .HelpId = Helpid3
                        .Hide = False
                        .Coord_X = 600
                        .Coord_Y = 150
                        .TabIndex = 105
                        .Save()
                    End With
                End If


                'Banco SAT Destino Extranjero
                Dim _BancoDestExtranjeroSAT As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {.FieldName = "BancoDestExtranjeroSAT", .SectionType = CLS_Template_Fields.eSection_Type.Encabezado, .TemplateId = Book.TemplateId})

                If _BancoDestExtranjeroSAT IsNot Nothing AndAlso _BancoDestExtranjeroSAT.Count > 0 Then
                    With _BancoDestExtranjeroSAT.Item(0)
                        .Hide = False
                        .Coord_X = 577
                        .Coord_Y = 170
                        .TabIndex = 110
                        .Width = 200
                        .Save()
                    End With
                End If

            End If

        Catch ex As Exception
            ' Throw ex rethrows the same exception object, but its stack trace restarts at this
            ' line.
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Find-or-create for a binding record that points a template field at the eCuentaContable
    ''' header table. The code combines the book id and field name, so book 7 with "Descripcion"
    ''' gives "7-Descripcion". The same info object is searched for and, if nothing is found,
    ''' inserted. The method returns the stored or new id, or 0 when the eCuentaContable book id is
    ''' not positive.
    ''' </summary>
    Public Function GetBindingCuentaContable(ByVal FieldName As String, ByVal FieldDescription As String) As Integer
        Dim _BindingInfo As New CLS_TabEstInfo
        Dim _BindingInfoCollection As List(Of CLS_TabEstInfo)
        Dim clsTAB_EST As New CLS_TAB_EST
        Try
            'Buscamos el binging si es que existe
            Dim _BookId As Integer = (New CLS_Conf_Bloq).GetBookId("eCuentaContable")
            If _BookId > 0 Then
                Dim clsMaestra As New CLS_MAESTRA
                _BindingInfo.Code = String.Format("{0}-{1}", _BookId, FieldName)
                _BindingInfo.Description = "Binding-eCuentaContable"
                ' The bound table is that book's header table, resolved through CLS_MAESTRA rather
                ' than Functions.
                _BindingInfo.TableName = clsMaestra.GetHeaderTableName("eCuentaContable")
                _BindingInfo.Field1 = FieldName
                _BindingInfo.Header1 = FieldDescription

                _BindingInfoCollection = clsTAB_EST.FindBy(_BindingInfo)
                If _BindingInfoCollection IsNot Nothing AndAlso _BindingInfoCollection.Count > 0 Then
                    Return _BindingInfoCollection(0).Id
                Else
                    ' Insert's return value is used directly as the binding id for the caller.
                    Return clsTAB_EST.Insert(_BindingInfo)
                End If
            Else
                Return 0
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Binds the two account fields of the eSupplier template to the eCuentaContable book.
    ''' CveCtaContable becomes the key field bound to the CveCtaContable column, and DescCtaContable
    ''' becomes a non-key field bound to Descripcion. Each field gets its own binding id because the
    ''' binding code includes the field name.
    ''' </summary>
    Public Sub ImportProveedor()
        ' These two lookups run before the Try, so a failure here reaches the caller without
        ' passing through the Catch.
        Dim _PlantillaProveedorInfo As CLS_BookInfo = (New CLS_Book).GetBook("eSupplier")
        Dim _DefaultBook As New DefaultBooks.CLS_CuentaContableBAL()
        Try
            'CveCtaContable
            Dim _Campos As New CLS_Template_Fields()
            _Campos.FieldName = "CveCtaContable"
            _Campos.SectionType = CLS_Template_Fields.eSection_Type.Encabezado
            _Campos.TemplateId = _PlantillaProveedorInfo.TemplateId
            Dim _CamposCollection = CLS_Template_Fields.FindBy(_Campos)
            If _CamposCollection IsNot Nothing AndAlso _CamposCollection.Count > 0 Then
                ' The found stored field replaces the search object, so Save updates that field
                ' rather than the search criteria.
                _Campos = _CamposCollection.Item(0)
                ' The field's stored description becomes the binding's column header.
                _Campos.BindingTable = GetBindingCuentaContable("CveCtaContable", _Campos.Description)
                _Campos.BindingField = "CveCtaContable"
                _Campos.isKeyField = True
                _Campos.Save()
            End If


            '**************El siguiente campo debe de tener el mismo binding y binding fields que CveCtaContable*********************
            'DescCtaContable
            Dim _CampoDescrCta As New CLS_Template_Fields()
            _CampoDescrCta.FieldName = "DescCtaContable"
            _CampoDescrCta.SectionType = CLS_Template_Fields.eSection_Type.Encabezado
            _CampoDescrCta.TemplateId = _PlantillaProveedorInfo.TemplateId
            Dim _CampoDescrColl = CLS_Template_Fields.FindBy(_CampoDescrCta)
            If _CampoDescrColl IsNot Nothing AndAlso _CampoDescrColl.Count > 0 Then
                _CampoDescrCta = _CampoDescrColl.Item(0)
                _CampoDescrCta.BindingTable = GetBindingCuentaContable("Descripcion", _CampoDescrCta.Description)
                _CampoDescrCta.BindingField = "Descripcion"
                _CampoDescrCta.isKeyField = False
                _CampoDescrCta.Save()
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Find-or-create for the SAT bank help, which lists Clave and NombreCorto from the eBank
    ''' header table. It looks up by the description "AYUDA-BancosSAT". The result is 0 when the
    ''' eBank book is missing or its Id is not positive, because _HelpId is never assigned on that
    ''' path.
    ''' </summary>
    Public Shared Function GetHelpCatalogoBancosSAT() As Integer

        Try
            Dim _HelpId As Integer

            Dim _ModuleInfo As CLS_BookInfo = (New CLS_Book).GetBook("eBank")
            If _ModuleInfo IsNot Nothing AndAlso _ModuleInfo.Id > 0 Then
                Dim HelpBAL As New CLS_HELP
                'Obtenemos el id a traves del Query
                Dim sqlTabestInfo As New CLS_TabEstInfo
                sqlTabestInfo.Description = "AYUDA-BancosSAT"

                Dim _InfoColl As List(Of CLS_TabEstInfo) = HelpBAL.FindBy(sqlTabestInfo)
                If _InfoColl IsNot Nothing AndAlso _InfoColl.Count > 0 Then
                    _HelpId = _InfoColl.Item(0).Id
                Else

                    ' The columns, headers, table and code are filled only after the search fails,
                    ' so the lookup above ran with just the description set.
                    sqlTabestInfo.Field1 = "Clave"
                    sqlTabestInfo.Field2 = "NombreCorto"
                    sqlTabestInfo.Header1 = "Clave"
                    sqlTabestInfo.Header2 = "NombreCorto"
                    sqlTabestInfo.TableName = _ModuleInfo.HeaderTableName
                    ' The code joins a fixed prefix with the book id, so book id 12 gives
                    ' "AF4-12".
                    sqlTabestInfo.Code = "AF4-" & _ModuleInfo.Id.ToString()
                    sqlTabestInfo.Status = CLS_TabEstInfo.eStatus.Activo
                    ' The value returned by Save is used as the new help id.
                    _HelpId = HelpBAL.Save(sqlTabestInfo)
                End If
            End If

            Return _HelpId
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Same find-or-create pattern as GetHelpCatalogoBancosSAT, but for the checkbook book cxpTab20
    ''' under the description "AYUDA-Chequeras". It shows four columns: account, account number,
    ''' checkbook name and search key. It returns 0 when that book is missing.
    ''' </summary>
    Public Shared Function GetHelpChequera() As Integer

        Try
            Dim _HelpId As Integer

            Dim _ModuleInfo As CLS_BookInfo = (New CLS_Book).GetBook("cxpTab20")
            If _ModuleInfo IsNot Nothing AndAlso _ModuleInfo.Id > 0 Then
                Dim HelpBAL As New CLS_HELP
                'Obtenemos el id a traves del Query
                Dim sqlTabestInfo As New CLS_TabEstInfo
                sqlTabestInfo.Description = "AYUDA-Chequeras"

                Dim _InfoColl As List(Of CLS_TabEstInfo) = HelpBAL.FindBy(sqlTabestInfo)
                If _InfoColl IsNot Nothing AndAlso _InfoColl.Count > 0 Then
                    _HelpId = _InfoColl.Item(0).Id
                Else

                    ' Field1 through Field4 pair in order with Header1 through Header4, so each
                    ' display header labels the column in the same slot.
                    sqlTabestInfo.Field1 = "CveCon20"
                    sqlTabestInfo.Field2 = "NumCta20"
                    sqlTabestInfo.Field3 = "NomBan20"
                    sqlTabestInfo.Field4 = "CveBusqDefault"
                    sqlTabestInfo.Header1 = "Cuenta Contable"
                    sqlTabestInfo.Header2 = "# Cuenta"
                    sqlTabestInfo.Header3 = "Nombre Chequera"
                    sqlTabestInfo.Header4 = "Cve Búsqueda"
                    sqlTabestInfo.TableName = _ModuleInfo.HeaderTableName
                    ' This code uses the same prefix as the bank help, so the two records differ
                    ' only by book id in their codes.
                    sqlTabestInfo.Code = "AF4-" & _ModuleInfo.Id.ToString()
                    sqlTabestInfo.Status = CLS_TabEstInfo.eStatus.Activo
                    _HelpId = HelpBAL.Save(sqlTabestInfo)
                End If
            End If

            Return _HelpId
        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

End Class
End Namespace
