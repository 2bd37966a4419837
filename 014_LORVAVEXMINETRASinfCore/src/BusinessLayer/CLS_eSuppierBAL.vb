' Reads and configures the "eSupplier" book's supplier records and template fields. The query
' methods resolve the book's header table through Functions.GetHeaderTableName on each call, build
' a SELECT against it that keeps only rows with num_doc above zero, and return either the first
' match or the whole DataTable. The template methods follow one pattern: they fill a probe
' CLS_Template_Fields with a field name, section "E" and the book's TemplateId, pass it to FindBy,
' then edit the first result and call Save. GetHelpCatalogoBancosSAT, GetHelpChequera and
' GetBindingCuentaContable look up a help or binding record and create it when none is found, so
' ShowCamposPlantilla, ImportProveedor and GetBookStructure get an Id to store on a field. The
' query methods write errors to the console and rethrow them as a new Exception prefixed with a
' class and method label.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer

Namespace BusinessLayer
Public Class CLS_eSuppierBAL

    ''' <summary>
    ''' Maps an accounting account key to a supplier number. Returns Num_doc from the first supplier
    ''' row whose CveCtaContable equals CveCuenta, or 0 when the header table name is empty or no
    ''' row matches. Single quotes are doubled before the key goes into the literal, so "10'1"
    ''' becomes '10''1'.
    ''' </summary>
    Public Function GetIdSupplier(ByVal CveCuenta As String) As Integer
        Try
            Dim IdSupplier As Integer = 0
            Dim dtSup As DataTable = Nothing
            Dim StrSql As String = ""
            Dim NombreTabla As String = Functions.GetHeaderTableName("eSupplier", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If (Not String.IsNullOrEmpty(NombreTabla)) Then
                StrSql = "SELECT * FROM " & NombreTabla
                ' The num_doc > 0 filter means any value this method returns from a row is
                ' positive, so callers can read 0 as "no supplier found".
                StrSql = StrSql & " WHERE CveCtaContable='" & Replace(CveCuenta, "'", "''") & "' AND num_doc > 0;"
                dtSup = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(StrSql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                If (Not dtSup Is Nothing AndAlso dtSup.Rows.Count > 0) Then
                    ' If several suppliers share the same account, only the first row is used. The
                    ' cell is converted as trimmed text, so " 42 " gives 42. Text that is not
                    ' numeric makes CInt throw, and the Catch below reports it.
                    IdSupplier = CInt(dtSup.Rows(0)("Num_doc").ToString.Trim)
                End If
            End If
            Return IdSupplier
        Catch ex As Exception
            ' The new exception carries only the original message text. The original exception is
            ' not attached as an inner exception.
            Dim msg As String = String.Format("CLS_eSuppierBAL.GetIdSupplier: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Does the reverse of GetIdSupplier. Given a supplier number, it returns that row's trimmed
    ''' RFC, or "" when nothing matches. Because of the num_doc &gt; 0 filter, an argument of 0 or
    ''' less never matches.
    ''' </summary>
    Public Shared Function GetRfcSupplier(ByVal IdSupplier As Integer) As String
        Try
            Dim RfcSupplier As String = ""
            Dim dtSup As DataTable = Nothing
            Dim StrSql As String = ""
            Dim NombreTabla As String = Functions.GetHeaderTableName("eSupplier", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If (Not String.IsNullOrEmpty(NombreTabla)) Then
                StrSql = "SELECT * FROM " & NombreTabla
                ' The integer is placed inside quotes, so 42 produces WHERE num_doc='42' AND
                ' num_doc > 0.
                StrSql = StrSql & " WHERE num_doc='" & IdSupplier & "' AND num_doc > 0;"
                dtSup = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(StrSql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                If (Not dtSup Is Nothing AndAlso dtSup.Rows.Count > 0) Then
                    RfcSupplier = dtSup.Rows(0)("RFC").ToString.Trim
                End If
            End If
            Return RfcSupplier
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_eSuppierBAL.GetIdSupplier: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

#Region "Cfdi"
    ''' <summary>
    ''' Returns Num_Doc, RFC, CtaDestSAT, BancoDestNalSAT and BancoDestExtranjeroSAT for every
    ''' supplier whose CveCtaContable matches. Unlike GetIdSupplier, it returns all matching rows,
    ''' not just the first. The result is Nothing when the header table name is empty, and can be an
    ''' empty table when nothing matches, so callers must check for both.
    ''' </summary>
    Public Function GetInfoSATProveedor(ByVal CveCuenta As String) As DataTable
        Try
            Dim dt As DataTable = Nothing
            Dim strSql As New System.Text.StringBuilder
            Dim NombreTabla As String = Functions.GetHeaderTableName("eSupplier", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If (Not String.IsNullOrEmpty(NombreTabla)) Then
                strSql.Append("SELECT Num_Doc, RFC, CtaDestSAT, BancoDestNalSAT,BancoDestExtranjeroSAT ")
                strSql.Append(" FROM " & NombreTabla)
                strSql.Append(" WHERE CveCtaContable='" & Replace(CveCuenta, "'", "''") & "' AND num_doc > 0;")
                dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSql.ToString, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                ' Both this branch and the final Return hand back the same dt, so an empty result
                ' table also reaches the caller.
                If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
                    Return dt
                End If
            End If
            Return dt
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_eSuppierBAL.GetInfoSATProveedor: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Lists active-number suppliers with no accounting account. Both an empty string and NULL in
    ''' CveCtaContable count as missing. The table created at declaration is replaced by the query
    ''' result.
    ''' </summary>
    Public Shared Function cxp_ObtenProveedoresSinCuenta() As DataTable
        Try
            Dim dt As New DataTable
            Dim st_Book As String = "eSupplier"
            Dim st_Header As String = Functions.GetHeaderTableName(st_Book, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Dim strsql As String
            ' The header table name is put into the SQL as-is through String.Format.
            strsql = String.Format("select * from {0} where (CveCtaContable = '' or CveCtaContable is null) and num_doc >0;", st_Header)
            dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strsql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Return dt
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_eSuppierBAL.cxp_ObtenProveedoresSinCuenta: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
#Region "Estructuras"
    ''' <summary>
    ''' Builds the definition used to create the "eSupplier" book. The book info starts at folio 1/1
    ''' with Active status and records the current user's login. The template takes its field
    ''' collection from DefaultBooks.Client.ClientsFieldCollection, and three header fields for
    ''' destination account and banks are then appended to it.
    ''' </summary>
    Public Shared Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
        Try
            Dim Description As String = "Book de Documentacion General eSupplier"
            Dim oEntity As New CLS_BookInfo
            With oEntity
                .ActualFolio = 1
                .InitialFolio = 1
                .LastUser = PROCNASA.GLOBAL.gUsuario.Login
                .Name = "eSupplier"
                .Description = "eSupplier"
                .Status = CLS_BookInfo.eStatus.Active
            End With

            Dim oTemplate As New CLS_Template
            With oTemplate
                .Description = "eClient"
                .Fields = DefaultBooks.Client.ClientsFieldCollection
                .Version = "4.1.9.9"
            End With

            Dim oField As New CLS_Template_Fields

            oField = New CLS_Template_Fields
            With oField
                .Coord_X = 600
                .Coord_Y = 50
                .Description = "Cuenta Bancaria Destino"
                .Documentation = "Cuenta Bancaria Destino SAT2015"
                .FieldName = "CtaDestSAT"
                .FieldType = "TEXTO"
                .isMandatory = False
                .Hide = False
                .Length = 50
                .Width = 200
                .Letter = ""
                .Read_Only = False
                ' Section "E" is the same section that ShowCamposPlantilla and ImportProveedor
                ' search when they later look these fields up by name.
                .SectionType = "E"c
                .TabIndex = 120
            End With
            oTemplate.Fields.Add(oField)

            oField = New CLS_Template_Fields
            With oField
                .Coord_X = 600
                .Coord_Y = 70
                .Description = "Banco SAT Destino"
                .Documentation = "Banco SAT Destino"
                .FieldName = "BancoDestNalSAT"
                .FieldType = "TEXTO"
                .isMandatory = False
                .Hide = False
                .Length = 50
                .Letter = "I"
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 125
                ' Calling GetHelpCatalogoBancosSAT here can create the bank help record as a side
                ' effect. It yields 0 when no "eBank" book exists.
                .HelpId = GetHelpCatalogoBancosSAT()
            End With
            oTemplate.Fields.Add(oField)

            oField = New CLS_Template_Fields
            With oField
                .Coord_X = 600
                .Coord_Y = 90
                .Description = "Banco Destino Extranjero"
                .Documentation = "Banco Destino Extranjero SAT2015"
                .FieldName = "BancoDestExtranjeroSAT"
                .FieldType = "TEXTO"
                .isMandatory = False
                .Hide = False
                .Length = 150
                .Width = 300
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 120
            End With
            oTemplate.Fields.Add(oField)

            ' AssemblyName is passed through unchanged, together with the book info, description
            ' and the template with its added fields.
            Dim BookStruct As New CLS_BookStructure(AssemblyName, oEntity, Description, oTemplate)
            Return BookStruct
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_SupplierBAL.GetBookStructure: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Repositions and re-helps existing header fields of the "eSupplier" book. Each block looks a
    ''' field up by name; a field that is not found is skipped, and the others are still processed.
    ''' The book returned by GetBook is used without a null check, so the book must already exist.
    ''' </summary>
    Public Sub ShowCamposPlantilla()
        Try
            Dim NombreTabla As String = ""
            NombreTabla = Functions.GetHeaderTableName("eSupplier")
            If NombreTabla <> String.Empty And NombreTabla <> "" Then

                Dim oBook As New CLS_Book
                Dim _book As CLS_BookInfo = oBook.GetBook("eSupplier")

                Dim oDC As New CLS_DiasCreditoBAL
                ' The credit-days help Id comes from CLS_DiasCreditoBAL and is stored on the
                ' DiasCredito field below.
                Dim _helpid As Integer = oDC.GetHelpId
                Dim oFields As New CLS_Template_Fields
                With oFields
                    .FieldName = "DiasCredito"
                    .SectionType = "E"c
                    .TemplateId = _book.TemplateId
                End With
                ' FindBy receives the probe object as its criteria. Only the first match is
                ' edited, and Save persists the change.
                Dim col As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oFields)
                If Not col Is Nothing AndAlso col.Count > 0 Then
                    oFields = col(0)
                    oFields.HelpId = _helpid
                    ' DiasCredito, CveCtaContable, DescCtaContable and cxpFormaPago are set hidden
                    ' here. The three bank and account fields further down are set visible.
                    oFields.Hide = True
                    oFields.Coord_X = 600
                    oFields.Coord_Y = 250
                    oFields.TabIndex = 115
                    oFields.Save()
                End If


                Dim oFieldsCta As New CLS_Template_Fields
                With oFieldsCta
                    .FieldName = "CveCtaContable"
                    .SectionType = "E"c
                    .TemplateId = _book.TemplateId
                End With
                Dim colFld As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oFieldsCta)
                If Not colFld Is Nothing AndAlso colFld.Count > 0 Then
                    oFieldsCta = colFld(0)
                    ' Account-key help comes from CLS_CuentaContableBAL.GetHelp_CuentaNivel8.
                    oFieldsCta.HelpId = DefaultBooks.CLS_CuentaContableBAL.GetHelp_CuentaNivel8
                    oFieldsCta.Hide = True
                    oFieldsCta.Coord_X = 600
                    oFieldsCta.Coord_Y = 271
                    oFieldsCta.TabIndex = 120
                    oFieldsCta.Save()
                End If

                Dim oFieldsDesc As New CLS_Template_Fields
                With oFieldsDesc
                    .FieldName = "DescCtaContable"
                    .SectionType = "E"c
                    .TemplateId = _book.TemplateId
                End With
                Dim colFldD As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oFieldsDesc)
                If Not colFldD Is Nothing AndAlso colFldD.Count > 0 Then
                    oFieldsDesc = colFldD(0)
                    oFieldsDesc.Hide = True
                    oFieldsDesc.Coord_X = 600
                    oFieldsDesc.Coord_Y = 42
                    oFieldsDesc.TabIndex = 110
                    oFieldsDesc.Width = 200
                    oFieldsDesc.Save()
                End If

                'FormaPago Default Chequera
                Dim _helpIdChe As Integer = GetHelpChequera()
                ' The chequera help Id was resolved before this lookup. The help record is
                ' therefore created even when the cxpFormaPago field is not found.
                Dim oFcxpFormaPago As New CLS_Template_Fields
                With oFcxpFormaPago
                    .FieldName = "cxpFormaPago"
                    .SectionType = "E"c
                    .TemplateId = _book.TemplateId
                End With
                Dim colFcxpFormaPago As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oFcxpFormaPago)
                If Not colFcxpFormaPago Is Nothing AndAlso colFcxpFormaPago.Count > 0 Then
                    oFcxpFormaPago = colFcxpFormaPago(0)
                    oFcxpFormaPago.HelpId = _helpIdChe
                    oFcxpFormaPago.Hide = True
                    oFcxpFormaPago.Coord_X = 600
                    oFcxpFormaPago.Coord_Y = 292
                    oFcxpFormaPago.TabIndex = 125
                    oFcxpFormaPago.Save()
                End If


                'SAT CFDi
                Dim oFieldsCtaDestSAT As New CLS_Template_Fields
                With oFieldsCtaDestSAT
                    .FieldName = "CtaDestSAT"
                    .SectionType = "E"c
                    .TemplateId = _book.TemplateId
                End With
                Dim colFldCtaDestSAT As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oFieldsCtaDestSAT)
                If Not colFldCtaDestSAT Is Nothing AndAlso colFldCtaDestSAT.Count > 0 Then
                    oFieldsCtaDestSAT = colFldCtaDestSAT(0)
                    ' CtaDestSAT gets no HelpId here, only position and visibility. It keeps
                    ' whatever help it already had.
                    oFieldsCtaDestSAT.Hide = False
                    oFieldsCtaDestSAT.Coord_X = 580
                    oFieldsCtaDestSAT.Coord_Y = 130
                    oFieldsCtaDestSAT.TabIndex = 100
                    oFieldsCtaDestSAT.Save()
                End If
                ' Banco default
                Dim _helpIdBnSat As Integer = GetHelpCatalogoBancosSAT()
                ' Because the help is resolved before the lookup, GetHelpCatalogoBancosSAT runs on
                ' every call. This happens even if the BancoDestNalSAT field is absent.
                Dim oFieldsBcoDestNalSAT As New CLS_Template_Fields
                With oFieldsBcoDestNalSAT
                    .FieldName = "BancoDestNalSAT"
                    .SectionType = "E"c
                    .TemplateId = _book.TemplateId
                End With
                Dim colFldBcoDestNalSAT As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oFieldsBcoDestNalSAT)
                If Not colFldBcoDestNalSAT Is Nothing AndAlso colFldBcoDestNalSAT.Count > 0 Then
                    oFieldsBcoDestNalSAT = colFldBcoDestNalSAT(0)
                    oFieldsBcoDestNalSAT.HelpId = _helpIdBnSat
                    oFieldsBcoDestNalSAT.Hide = False
                    oFieldsBcoDestNalSAT.Coord_X = 600
                    oFieldsBcoDestNalSAT.Coord_Y = 150
                    oFieldsBcoDestNalSAT.TabIndex = 105
                    oFieldsBcoDestNalSAT.Save()
                End If
                ' Banco
                Dim oFieldsBcoDestExtranjeroSAT As New CLS_Template_Fields
                With oFieldsBcoDestExtranjeroSAT
                    .FieldName = "BancoDestExtranjeroSAT"
                    .SectionType = "E"c
                    .TemplateId = _book.TemplateId
                End With
                Dim colFldBcoDestExtranjeroSAT As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oFieldsBcoDestExtranjeroSAT)
                If Not colFldBcoDestExtranjeroSAT Is Nothing AndAlso colFldBcoDestExtranjeroSAT.Count > 0 Then
                    oFieldsBcoDestExtranjeroSAT = colFldBcoDestExtranjeroSAT(0)
                    oFieldsBcoDestExtranjeroSAT.Hide = False
                    oFieldsBcoDestExtranjeroSAT.Coord_X = 577
                    oFieldsBcoDestExtranjeroSAT.Coord_Y = 170
                    oFieldsBcoDestExtranjeroSAT.TabIndex = 110
                    oFieldsBcoDestExtranjeroSAT.Width = 200
                    oFieldsBcoDestExtranjeroSAT.Save()
                End If

            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Id of a binding record that links FieldName to the "eCuentaContable" book. The
    ''' code is "{bookId}-{FieldName}", so book 7 and "Descripcion" give "7-Descripcion". An
    ''' existing match found by FindBy is reused; otherwise the value returned by Insert is used.
    ''' The result is 0 when the book Id is not positive.
    ''' </summary>
    Public Function GetBindingCuentaContable(ByVal FieldName As String, ByVal FieldDescription As String) As Integer
        Dim oEntity As New CLS_TabEstInfo
        Dim FieldCol As List(Of CLS_TabEstInfo)
        Dim oData As New CLS_TAB_EST
        Try
            Dim tableconn As New CLS_Conf_Bloq
            Dim _idBook As Integer = tableconn.GetBookId("eCuentaContable")
            If _idBook > 0 Then
                Dim otable As New CLS_MAESTRA
                With oEntity
                    .Code = String.Format("{0}-{1}", _idBook, FieldName)
                    .Description = "Binding-eCuentaContable"
                    .TableName = otable.GetHeaderTableName("eCuentaContable")
                    .Field1 = FieldName
                    ' FieldDescription becomes the column header shown for the bound field.
                    .Header1 = FieldDescription
                End With
                FieldCol = oData.FindBy(oEntity)
                If (Not FieldCol Is Nothing) AndAlso (FieldCol.Count > 0) Then
                    Return FieldCol(0).Id
                Else
                    ' The same entity used as search criteria is inserted, so a later call with
                    ' the same arguments can find this record.
                    Return oData.Insert(oEntity)
                End If
            End If
            Return 0
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Binds the supplier's account key and account description fields to the "eCuentaContable"
    ''' book. CveCtaContable maps to its CveCtaContable column and DescCtaContable to its
    ''' Descripcion column.
    ''' </summary>
    Public Sub ImportProveedor()
        Dim oBook As New CLS_Book
        Dim _book As CLS_BookInfo = oBook.GetBook("eSupplier")
        Dim cuentasBAL As New DefaultBooks.CLS_CuentaContableBAL
        Try

            'CveCtaContable
            Dim oFieldsCta As New CLS_Template_Fields
            With oFieldsCta
                .FieldName = "CveCtaContable"
                .SectionType = "E"c ' vbTipoSeccion_Encabezado
                .TemplateId = _book.TemplateId
            End With
            Dim colFld As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oFieldsCta)
            If Not colFld Is Nothing AndAlso colFld.Count > 0 Then
                oFieldsCta = colFld(0)
                ' The field's current Description is passed on as the binding header.
                oFieldsCta.BindingTable = GetBindingCuentaContable("CveCtaContable", oFieldsCta.Description)
                oFieldsCta.BindingField = "CveCtaContable"
                ' Only the account key is marked as a key field. The description binding below
                ' sets isKeyField to False.
                oFieldsCta.isKeyField = True
                oFieldsCta.Save()
            End If

            'Descripcion de la cuenta
            Dim oFieldsDesc As New CLS_Template_Fields
            With oFieldsDesc
                .FieldName = "DescCtaContable"
                .SectionType = "E"c ' vbTipoSeccion_Encabezado
                .TemplateId = _book.TemplateId
            End With
            Dim colFldD As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(oFieldsDesc)
            If Not colFldD Is Nothing AndAlso colFldD.Count > 0 Then
                oFieldsDesc = colFldD(0)
                oFieldsDesc.BindingTable = GetBindingCuentaContable("Descripcion", oFieldsDesc.Description)
                oFieldsDesc.BindingField = "Descripcion"
                oFieldsDesc.isKeyField = False
                oFieldsDesc.Save()
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Returns the Id of the help record described "AYUDA-BancosSAT", creating it on first use. The
    ''' new record lists the Clave and NombreCorto columns of the "eBank" header table, with the
    ''' code "AF4-" plus the book Id, e.g. "AF4-12" for book 12. The result is 0 when the eBank book
    ''' is missing or has a non-positive Id, because CtaSatFound keeps its default.
    ''' </summary>
    Public Shared Function GetHelpCatalogoBancosSAT() As Integer
        Try
            Dim oBook As New CLS_Book
            Dim CtaSatFound As Integer
            Dim abookeBank As CLS_BookInfo = oBook.GetBook("eBank")
            If Not abookeBank Is Nothing AndAlso abookeBank.Id > 0 Then
                Dim oHelp As New CLS_HELP
                Dim oItem As New CLS_TabEstInfo
                With oItem
                    .Description = "AYUDA-BancosSAT"
                End With
                Dim col As List(Of CLS_TabEstInfo) = oHelp.FindBy(oItem)
                If Not col Is Nothing AndAlso col.Count > 0 Then
                    'Existe el Help, entonces obtener el ID
                    CtaSatFound = col(0).Id
                Else
                    'Crear el Help y obtener el ID
                    With oItem
                        ' The item already carries the search description. Filling in the same
                        ' object keeps that description on the saved record, so the next FindBy
                        ' returns it.
                        .Field1 = "Clave"
                        .Field2 = "NombreCorto"
                        .Header1 = "Clave"
                        .Header2 = "NombreCorto"
                        .TableName = abookeBank.HeaderTableName
                        .Code = "AF4-" & abookeBank.Id.ToString
                        .Status = CLS_TabEstInfo.eStatus.Active
                    End With
                    CtaSatFound = oHelp.Save(oItem)
                End If
            End If
            Return CtaSatFound
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as GetHelpCatalogoBancosSAT, but for the "cxpTab20" book. It finds or
    ''' creates the help described "AYUDA-Chequeras" and returns its Id, or 0 when that book is
    ''' absent.
    ''' </summary>
    Public Shared Function GetHelpChequera() As Integer
        Try
            Dim oBook As New CLS_Book
            Dim ChequeraFound As Integer
            Dim chequeras As CLS_BookInfo = oBook.GetBook("cxpTab20")
            If Not chequeras Is Nothing AndAlso chequeras.Id > 0 Then
                Dim oHelp As New CLS_HELP
                Dim oItem As New CLS_TabEstInfo
                With oItem
                    .Description = "AYUDA-Chequeras"
                End With
                Dim col As List(Of CLS_TabEstInfo) = oHelp.FindBy(oItem)
                If Not col Is Nothing AndAlso col.Count > 0 Then
                    'Existe el Help, entonces obtener el ID
                    ChequeraFound = col(0).Id
                Else
                    'Crear el Help y obtener el ID
                    With oItem
                        ' The four columns pair with Header1 to Header4 in order: CveCon20 is
                        ' shown as "Cuenta Contable", NumCta20 as "# Cuenta", and so on.
                        .Field1 = "CveCon20"
                        .Field2 = "NumCta20"
                        .Field3 = "NomBan20"
                        .Field4 = "CveBusqDefault"
                        .Header1 = "Cuenta Contable"
                        .Header2 = "# Cuenta"
                        .Header3 = "Nombre Chequera"
                        .Header4 = "Cve Búsqueda"
                        .TableName = chequeras.HeaderTableName
                        .Code = "AF4-" & chequeras.Id.ToString
                        .Status = CLS_TabEstInfo.eStatus.Active
                    End With
                    ChequeraFound = oHelp.Save(oItem)
                End If
            End If
            ' The value is either the Id of an existing help, the value returned by Save for a new
            ' one, or 0 when no chequera book was found.
            Return ChequeraFound
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
End Namespace
