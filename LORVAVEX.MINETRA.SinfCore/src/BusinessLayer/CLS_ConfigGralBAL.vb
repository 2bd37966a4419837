' Describes a configuration book named by BookName and keeps its stored data in shape.
' GetTemplateFieldCollection lists the header fields with their names, types, positions and flags.
' GetBookStructure packages that list with the book name and TemplateVersion into the
' CLS_BookStructure handed to the book framework. AyudaCampos_CuentasIVA attaches an account help
' id to four IVA account fields of the template registered under BookName, and
' InsertaRegistrosDefault seeds an empty header table or patches its first row. Field names are
' the key shared by these steps: the same strings are searched in the template and used as
' header-table columns, so renaming a field means changing every place it appears. Save writes a
' CLS_GeneralConfigInfo through the data-access object made in the constructor, the same object
' whose connection string the ConnectionString property exposes.
Imports System.text
Imports System.Linq
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataAccessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace BusinessLayer
  ''' <summary>
  ''' Extends the general configuration business class. Save below is declared Shadows, so a caller
  ''' holding this object through a base-class variable reaches the base Save, not this one.
  ''' </summary>
  Public Class CLS_ConfigGralBAL
    Inherits CoreFoundation.eBook.BusinessLayer.Sinf.CLS_GeneralConfigBAL

#Region "Propiedades"

    ''' <summary>
    ''' Assigned only in the constructor and never replaced, so the ConnectionString property and
    ''' Save always work with this one instance. A connection string set through the property lands
    ''' on the same object that Save calls Insert or Update on.
    ''' </summary>
    Private m_ConfigGralDAL As DataLayer.CLS_ConfigGralDAL

    ''' <summary>
    ''' Holds no value of its own: both accessors forward to m_ConfigGralDAL, so reading it returns
    ''' whatever the data-access object currently holds, including any value it started with.
    ''' </summary>
    Public Property ConnectionString() As String
      Get
        Return m_ConfigGralDAL.ConnectionString
      End Get
      Set(ByVal value As String)
        m_ConfigGralDAL.ConnectionString = value
      End Set
    End Property

#End Region

#Region "Constructores"

    ''' <summary>
    ''' Creating the data-access object here is what makes ConnectionString and Save usable right
    ''' after construction; neither of them checks m_ConfigGralDAL for Nothing.
    ''' </summary>
    Public Sub New()
      m_ConfigGralDAL = New DataLayer.CLS_ConfigGralDAL()
    End Sub

#End Region

#Region "Constantes"

    ''' <summary>
    ''' The one name that ties the methods together. GetBookStructure uses it as book name, header
    ''' table name and template description, AyudaCampos_CuentasIVA looks the book up by it, and
    ''' InsertaRegistrosDefault opens the book dataset with it. Changing it points all of them at a
    ''' different book.
    ''' </summary>
    Public Const BookName As String = "eConfigGral"
    ''' <summary>
    ''' Stamped on the template built in GetBookStructure as the version string that template
    ''' reports.
    ''' </summary>
    Private Const TemplateVersion As String = "4.6.2.5"

#End Region

#Region "Miembros de CoreFoundation.eBook.BusinessLayer.Sinf.IConfigGralBAL"

#Region "Ayuda"

    ''' <summary>
    ''' Gives the fields CveCtaIva16, CveCtaIva11, CveCtaIva0 and CveCtaIvaExento in the registered
    ''' template the same account help id. Each field is searched by name, section type 'E' and the
    ''' template id of the book found under BookName; a field that is not found is skipped without
    ''' error. The body is four copies of one find-update-save step, so another field needing this
    ''' help means adding another such block with its name.
    ''' </summary>
    Public Sub AyudaCampos_CuentasIVA()
      Dim cuentaContableBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL()
      ' Fetched once and reused for all four fields, so they all end up pointing at the same help.
      Dim CveHelpID As Integer = CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL.GetHelp_CuentaNivel8()
      ' The TemplateId read here limits every search below to this book's template, so fields with
      ' the same names in other templates are left alone.
      Dim oBookConfigAjuste As CLS_BookInfo = (New CLS_Book()).GetBook(BookName)
      Dim TemplateVentasField As CLS_Template_Fields = New CLS_Template_Fields()
      Try

        ' The first search reuses TemplateVentasField as the search criteria. If a match is found
        ' the variable is replaced by that stored field, so what gets saved is the found record,
        ' not the criteria object.
        TemplateVentasField.FieldName() = "CveCtaIva16"
        TemplateVentasField.SectionType() = "E"c
        TemplateVentasField.TemplateId() = oBookConfigAjuste.TemplateId
        ' FindBy returning Nothing and returning an empty collection are both treated as "field
        ' not present", and nothing is saved for this name.
        Dim collectionTFC As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(TemplateVentasField)
        If collectionTFC IsNot Nothing Then
          If collectionTFC.Count > 0 Then
            ' Only the first match is updated; if the search ever returned several fields, the
            ' rest would keep their previous HelpId.
            TemplateVentasField = collectionTFC.Item(0)
            TemplateVentasField.HelpId() = CveHelpID
            ' Each Save persists on its own, so if a later field fails, the fields already
            ' processed keep their new help id.
            TemplateVentasField.Save()
          End If
        End If

        ' Same find-update-save step for CveCtaIva11, this time with a fresh criteria object built
        ' inline.
        collectionTFC = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {
          .FieldName = "CveCtaIva11",
          .SectionType = "E"c,
          .TemplateId = oBookConfigAjuste.TemplateId})
        If collectionTFC IsNot Nothing Then
          If collectionTFC.Count > 0 Then
            TemplateVentasField = collectionTFC.Item(0)
            TemplateVentasField.HelpId() = CveHelpID
            TemplateVentasField.Save()
          End If
        End If
        ' Same step for CveCtaIva0.
        collectionTFC = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {
          .FieldName = "CveCtaIva0",
          .SectionType = "E"c,
          .TemplateId = oBookConfigAjuste.TemplateId})
        If collectionTFC IsNot Nothing Then
          If collectionTFC.Count > 0 Then
            TemplateVentasField = collectionTFC.Item(0)
            TemplateVentasField.HelpId() = CveHelpID
            TemplateVentasField.Save()
          End If
        End If
        ' Same step for CveCtaIvaExento, the last of the four.
        collectionTFC = CLS_Template_Fields.FindBy(New CLS_Template_Fields() With {
          .FieldName = "CveCtaIvaExento",
          .SectionType = "E"c,
          .TemplateId = oBookConfigAjuste.TemplateId})
        If collectionTFC IsNot Nothing Then
          If collectionTFC.Count > 0 Then
            TemplateVentasField = collectionTFC.Item(0)
            TemplateVentasField.HelpId() = CveHelpID
            TemplateVentasField.Save()
          End If
        End If
      Catch ex As Exception
        ' Any failure ends the method at that point and reaches the caller; fields after the
        ' failing one are not processed.
        Throw ex
      End Try

    End Sub

#End Region

#End Region

#Region "eBook"

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Obtiene la colecccion de los campos que conformaran el grupo 
    ''' </summary>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
      ' Entries are appended in the order of the blocks below, and that order is what the caller
      ' receives. It differs from screen order: CveCtaISR sits at Y 380 in the first column but is
      ' added long after the field at Y 400.
      Dim TemplateCampos As CLS_Template_Field_Collection = New CLS_Template_Field_Collection
      Dim TemplateCampo As CLS_Template_Fields = New CLS_Template_Fields()


      ' A new instance per field is required. Reusing one object would add the same reference
      ' several times, and every entry would end up with the last field's values.
      TemplateCampo = New CLS_Template_Fields()
      ' First column (X 5), whose rows advance by 20 in Y: 5, 25, 45 and so on, up to 245 for
      ' CveCtaMayorProveedores.
      TemplateCampo.Coord_X = 5
      TemplateCampo.Coord_Y = 5
      TemplateCampo.Description = "Cuenta Iva 16%"
      TemplateCampo.Documentation = "Cuenta asignada para el Iva16%, en el traspaso de Facturas a Pólizas"
      ' One of the four names searched by AyudaCampos_CuentasIVA; the strings must match exactly
      ' for the help id to be applied. InsertaRegistrosDefault also seeds this column.
      TemplateCampo.FieldName = "CveCtaIva16"
      TemplateCampo.FieldType = "CLAVE"
      TemplateCampo.Hide = False
      ' Marked mandatory, unlike the rest of the X 5 column.
      TemplateCampo.isMandatory() = True
      TemplateCampo.Length = 50
      TemplateCampo.Letter = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 10
      ' Unique is set explicitly only here and on CveCtaGastoGeneral; the other blocks leave it at
      ' the class default.
      TemplateCampo.Unique() = False
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' Differs from the block above in FieldName, texts, Y, TabIndex (15 instead of 10) and the
      ' mandatory flag; Unique is not set here.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 25
      TemplateCampo.Description() = "Cuenta Iva 11%"
      TemplateCampo.Documentation() = "Cuenta asignada para el Iva11%, en el traspaso de Facturas a Pólizas"
      TemplateCampo.FieldName() = "CveCtaIva11"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' CveCtaIva0, and CveCtaIvaExento in the next block, are also looked up by
      ' AyudaCampos_CuentasIVA, so their FieldName strings must stay as written.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 45
      TemplateCampo.Description() = "Cuenta Iva 0%"
      TemplateCampo.Documentation() = "Cuenta asignada para el Iva0%, en el traspaso de Facturas a Pólizas"
      TemplateCampo.FieldName() = "CveCtaIva0"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 65
      TemplateCampo.Description() = "Cuenta Iva Excento"
      TemplateCampo.Documentation() = "Cuenta asignada para el Iva Excento, en el traspaso de Facturas a Pólizas"
      TemplateCampo.FieldName() = "CveCtaIvaExento"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' InsertaRegistrosDefault writes a fixed default account key into this column when it seeds
      ' an empty header table. It does the same for CveCtaMayorProdcts, CveCtaDescuento,
      ' CveCtaIva16, CveCtaPropinaFront, CveCtaIngresoPolizaApertura and CveCtaPagoPolizaApertura.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 85
      TemplateCampo.Description() = "Cuenta Mayor Clientes"
      TemplateCampo.Documentation() = "Cuenta asignada para crear las cuentas de Clientes dados de Alta"
      TemplateCampo.FieldName() = "CveCtaMayorClientes"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 105
      TemplateCampo.Description() = "Cuenta Mayor Productos"
      TemplateCampo.Documentation() = "Cuenta asignada para crear las cuentas de Productos dados de Alta"
      ' The spelling CveCtaMayorProdcts is also the column key InsertaRegistrosDefault writes to.
      ' Both strings must stay identical, or the DataRow indexer throws on a missing column while
      ' seeding.
      TemplateCampo.FieldName() = "CveCtaMayorProdcts"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 125
      TemplateCampo.Description() = "Cuenta Descuento"
      TemplateCampo.Documentation() = "Cuenta asignada para Descuentos, en el traspaso de Facturas a Pólizas"
      TemplateCampo.FieldName() = "CveCtaDescuento"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' Y 145. InsertaRegistrosDefault seeds no value for this column.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 145
      TemplateCampo.Description() = "Cuenta ISH"
      TemplateCampo.Documentation() = "Cuenta asignada para ISH, en el traspaso de Facturas a Pólizas"
      TemplateCampo.FieldName() = "CveCtaISH"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 165
      TemplateCampo.Description() = "Cuenta Propina Front"
      TemplateCampo.Documentation() = "Cuenta asignada para Propina Front, en el traspaso de Facturas a Pólizas"
      TemplateCampo.FieldName() = "CveCtaPropinaFront"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 185
      TemplateCampo.Description() = "Folio Poliza de Apertura"
      TemplateCampo.Documentation() = "Folio Poliza de Apertura"
      TemplateCampo.FieldName() = "FolioPolizaApertura"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      ' Flagged read-only. Nothing in this class writes a value to it.
      TemplateCampo.Read_Only() = True
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' Seeded by InsertaRegistrosDefault, together with CveCtaPagoPolizaApertura in the next
      ' block.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 205
      TemplateCampo.Description() = "Cuenta Ingreso Póliza de Apertura"
      TemplateCampo.Documentation() = "Ingreso Póliza de Apertura"
      TemplateCampo.FieldName() = "CveCtaIngresoPolizaApertura"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 225
      TemplateCampo.Description() = "Cuenta Pago Póliza de Apertura"
      TemplateCampo.Documentation() = "Cuenta Pago Póliza de Apertura"
      TemplateCampo.FieldName() = "CveCtaPagoPolizaApertura"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)


      ' Y 245 closes the regular 20-step run of the first column; the next field jumps to Y 280.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 245
      TemplateCampo.Description() = "Cuenta Mayor Proveedores"
      TemplateCampo.Documentation() = "Cuenta Mayor Proveedores"
      TemplateCampo.FieldName() = "CveCtaMayorProveedores"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' Labelled S/N yet typed CLAVE. The SINO type is used only by IsCuentaEquivalencia and
      ' BlockAutomaticPolicies in this list.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 280
      TemplateCampo.Description() = "Afecta IVA en Pagos recibidos en CxC (S/N)"
      TemplateCampo.Documentation() = "Afecta IVA en Pagos recibidos en CxC (S/N)"
      TemplateCampo.FieldName() = "AfectaIVAenPagosCxC"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 300
      TemplateCampo.Description() = "Cuenta IVA Trasladado, en Pagos recibidos en CxC"
      TemplateCampo.Documentation() = "Cuenta IVA Trasladado, en Pagos recibidos en CxC"
      TemplateCampo.FieldName() = "CveCtaIvaTrasladado16"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 320
      TemplateCampo.Description() = "Afecta IVA en Cheques realizados en CxP (S/N)"
      TemplateCampo.Documentation() = "Afecta IVA en Cheques realizados en CxP (S/N)"
      TemplateCampo.FieldName() = "AfectaIVAenChequesCxP"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' CveCtaIvaXacreeditar and CveCtaIvaXacreeditable below differ only in their last letters;
      ' any code reading them by name must use these exact spellings.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 340
      TemplateCampo.Description() = "Cuenta IVA x Acreditar, en Cheques realizados"
      TemplateCampo.Documentation() = "Cuenta IVA x Acreditar, en Cheques realizados"
      TemplateCampo.FieldName() = "CveCtaIvaXacreeditar"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 360
      TemplateCampo.Description() = "Cuenta IVA Acreditable, en Cheques realizados"
      TemplateCampo.Documentation() = "Cuenta IVA Acreditable, en Cheques realizados"
      TemplateCampo.FieldName() = "CveCtaIvaXacreeditable"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)


      ' Y jumps from 360 to 400. The row at 380 is filled by CveCtaISR near the end of the list,
      ' and the row at 440 by CveCtaIvaRetenido.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 400
      TemplateCampo.Description() = "Filtro metodo de pago CxC Facturas a Pólizas (S/N)"
      TemplateCampo.Documentation() = "Filtro metodo de pago CxC Facturas a Pólizas (S/N)"
      TemplateCampo.FieldName() = "FiltraFacturasAPolizas"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      ' The only field in this list given a DefaultValue. InsertaRegistrosDefault also writes "N"
      ' here when seeding, so the template default and the seeded row agree.
      TemplateCampo.DefaultValue = "N"
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 420
      TemplateCampo.Description() = "CveFiltro metodo de pago CxC Facturas a Pólizas"
      TemplateCampo.Documentation() = "CveFiltro metodo de pago CxC Facturas a Pólizas"
      ' Seeded with "CXC" by InsertaRegistrosDefault.
      TemplateCampo.FieldName() = "CveFiltroFacturasAPolizas"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' Y 460, and 480 in the next block, continue the first column past the row at 440 that
      ' CveCtaIvaRetenido takes.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 460
      TemplateCampo.Description() = "Cta. Equivalencia Contpaq CLIENTES"
      TemplateCampo.Documentation() = "Cta. Equivalencia Contpaq CLIENTES"
      TemplateCampo.FieldName() = "ctaEquivContpaqCLIENTES"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 480
      TemplateCampo.Description() = "Cta. Equivalencia Contpaq PROVEEDORES"
      TemplateCampo.Documentation() = "Cta. Equivalencia Contpaq PROVEEDORES"
      TemplateCampo.FieldName() = "ctaEquivContpaqPROVEED"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' The second column starts here at X 300. This is a NUMERO field with Length 10 and TabIndex
      ' 0, like idProyectoDalvatix; idProyectoCompras uses the same length but type TEXTO.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 300
      TemplateCampo.Coord_Y() = 5
      TemplateCampo.Description() = "idProyectoGuardata"
      TemplateCampo.Documentation() = "idProyectoGuardata"
      TemplateCampo.FieldName() = "idProyectoGuardata"
      TemplateCampo.FieldType() = "NUMERO"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 10
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 0
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)


      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 300
      TemplateCampo.Coord_Y() = 25
      TemplateCampo.Description() = "idProyectoDalvatix"
      TemplateCampo.Documentation() = "idProyectoDalvatix"
      TemplateCampo.FieldName() = "idProyectoDalvatix"
      TemplateCampo.FieldType() = "NUMERO"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 10
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 0
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 300
      TemplateCampo.Coord_Y() = 205
      TemplateCampo.Description() = "idProyectoCompras"
      TemplateCampo.Documentation() = "Id de Proyecto de Compras"
      TemplateCampo.FieldName() = "idProyectoCompras"
      TemplateCampo.FieldType() = "TEXTO"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 10
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 0
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' One of the two SINO fields, with its own TabIndex 20.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 300
      TemplateCampo.Coord_Y() = 45
      TemplateCampo.Description() = "¿Cuentas Equivalencia?"
      TemplateCampo.Documentation() = "Utiliza cuentas de equivalencia para proceso de importacion."
      TemplateCampo.FieldName() = "IsCuentaEquivalencia"
      TemplateCampo.FieldType() = "SINO"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 20
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' Hidden. InsertaRegistrosDefault sets it to "S" whenever the stored value is anything other
      ' than "N".
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 300
      TemplateCampo.Coord_Y() = 65
      TemplateCampo.Description() = "FuncionamientoPantallaDOS S/N"
      TemplateCampo.Documentation() = "FuncionamientoPantallaDOS S/N"
      TemplateCampo.FieldName() = "lFuncionamientoPantallaDOS"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = True
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)


      ' Hidden like the previous field and normalized the same way by InsertaRegistrosDefault.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 300
      TemplateCampo.Coord_Y() = 85
      TemplateCampo.Description() = "lValidarUsuariosConectados S/N"
      TemplateCampo.Documentation() = "lValidarUsuariosConectados S/N"
      TemplateCampo.FieldName() = "lValidarUsuariosConectados"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = True
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' Hidden yet mandatory, placed at X 20, Y 5 with TabIndex 50; it also carries an explicit
      ' Unique = False.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 20
      TemplateCampo.Coord_Y() = 5
      TemplateCampo.Description() = "Cuenta [Gasto General]"
      TemplateCampo.Documentation() = "Cuenta puente asignada para el registro de gastos al contabilizar Facturas de Proveedores"
      TemplateCampo.FieldName() = "CveCtaGastoGeneral"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = True
      TemplateCampo.isMandatory() = True
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 50
      TemplateCampo.Unique() = False
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)


      ' Width 250 and Length 400. Hide is not assigned, so it keeps the class default.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X = 300
      TemplateCampo.Coord_Y = 105
      TemplateCampo.Description = "ResponsableCXC"
      TemplateCampo.Documentation = "ResponsableCXC"
      TemplateCampo.FieldName = "ResponsableCXC"
      TemplateCampo.FieldType = "TEXTO"
      TemplateCampo.isMandatory = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter = ""
      TemplateCampo.Read_Only = False
      TemplateCampo.SectionType = "E"c
      TemplateCampo.TabIndex = 52
      TemplateCampo.Width = 250
      TemplateCampos.Add(TemplateCampo)

      ' Width is not assigned in this block and in several that follow, so those fields keep
      ' whatever width CLS_Template_Fields starts with.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X = 300
      TemplateCampo.Coord_Y = 125
      TemplateCampo.Description = "CXC: Dólares asiento Cta. complementaria (S/N)"
      TemplateCampo.Documentation = "Facturas a CXC: Dólares asiento cuenta complementaria (S/N)"
      TemplateCampo.FieldName = "FacturasAPolizasDolares"
      TemplateCampo.FieldType = "CLAVE"
      TemplateCampo.isMandatory = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter = ""
      TemplateCampo.Read_Only = False
      TemplateCampo.SectionType = "E"c
      TemplateCampo.TabIndex = 52
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X = 300
      TemplateCampo.Coord_Y = 145
      TemplateCampo.Description = "CXC: Cuenta complementaria dólares Clientes"
      TemplateCampo.Documentation = "Facturas a CXC: Cuenta complementaria dólares Clientes"
      TemplateCampo.FieldName = "CveCtaDolaresComplem"
      TemplateCampo.FieldType = "CLAVE"
      TemplateCampo.isMandatory = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter = ""
      TemplateCampo.Read_Only = False
      TemplateCampo.SectionType = "E"c
      TemplateCampo.TabIndex = 52
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X = 300
      TemplateCampo.Coord_Y = 165
      TemplateCampo.Description = "Pagos CXC: CveCtaUtilidadPerdidaDolares"
      TemplateCampo.Documentation = "Pagos CXC: CveCtaUtilidadPerdidaDolares"
      TemplateCampo.FieldName = "CveCtaUtilidadPerdidaDolares"
      TemplateCampo.FieldType = "CLAVE"
      TemplateCampo.isMandatory = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter = ""
      TemplateCampo.Read_Only = False
      TemplateCampo.SectionType = "E"c
      TemplateCampo.TabIndex = 52
      TemplateCampos.Add(TemplateCampo)


      ' Free text with declared length 400; nothing in this class reads or parses its content.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X = 300
      TemplateCampo.Coord_Y = 186
      TemplateCampo.Description = "Omitir Cuentas Contables para actualizar nombre "
      TemplateCampo.Documentation = "Omitir Cuentas Contables para actualizar nombre"
      TemplateCampo.FieldName = "CuentasOmitir"
      TemplateCampo.FieldType = "TEXTO"
      TemplateCampo.isMandatory = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter = ""
      TemplateCampo.Read_Only = False
      TemplateCampo.SectionType = "E"c
      TemplateCampo.TabIndex = 52
      TemplateCampos.Add(TemplateCampo)

      ' Hidden, and InsertaRegistrosDefault neither seeds nor normalizes it, unlike the two hidden
      ' flags above.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X = 300
      TemplateCampo.Coord_Y = 185
      TemplateCampo.Description = "lValidaConsolidaCierreApertura (S/N)"
      TemplateCampo.Documentation = "lValidaConsolidaCierreApertura (S/N)"
      TemplateCampo.FieldName = "lValidaConsolidaCierreApertura"
      TemplateCampo.FieldType = "CLAVE"
      TemplateCampo.isMandatory = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter = ""
      TemplateCampo.Read_Only = False
      TemplateCampo.SectionType = "E"c
      TemplateCampo.TabIndex = 52
      TemplateCampo.Hide = True
      TemplateCampos.Add(TemplateCampo)

      ' InsertaRegistrosDefault seeds this column with a fixed account key and fills it again on
      ' later runs whenever it is found empty. It is the one seeded value that gets restored.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X = 20
      TemplateCampo.Coord_Y = 25
      TemplateCampo.Description = "Cuenta Contable Para Ajuste"
      TemplateCampo.Documentation = "Solo para cuadrar Polizas de Procesos Automáticos"
      TemplateCampo.FieldName = "CveCtaAjuste"
      TemplateCampo.FieldType = "CLAVE"
      TemplateCampo.isMandatory = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter = ""
      TemplateCampo.Read_Only = False
      TemplateCampo.SectionType = "E"c
      TemplateCampo.TabIndex = 56
      TemplateCampos.Add(TemplateCampo)

      ' Placed in a free row of the first column. Only the X and Y values set here decide placement.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 380
      TemplateCampo.Description() = "Cuenta ISR"
      TemplateCampo.Documentation() = "Cuenta asignada para el ISR, en el traspaso de Facturas a Pólizas"
      TemplateCampo.FieldName() = "CveCtaISR"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' Fills the row at Y 440 in the first column.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 5
      TemplateCampo.Coord_Y() = 440
      TemplateCampo.Description() = "Cuenta IVA Retenido"
      TemplateCampo.Documentation() = "Cuenta asignada para el IVA Retenido, en el traspaso de Facturas a Pólizas"
      TemplateCampo.FieldName() = "CveCtaIvaRetenido"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.Hide() = False
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 50
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 15
      TemplateCampo.Width() = 112
      TemplateCampos.Add(TemplateCampo)

      ' Third column at X 550, with rows from Y 45 in steps of 20 up to 145. Y 25 of this column
      ' is taken by CveCtaRetencionlocal at the end of the list.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 550
      TemplateCampo.Coord_Y() = 45
      TemplateCampo.Description() = "Cuenta Contable Para Impuesto Derecho"
      TemplateCampo.Documentation() = "Cuenta asignada para el Impuesto Local Derecho"
      TemplateCampo.FieldName() = "CveCtaImpDerecho"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 60
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 550
      TemplateCampo.Coord_Y() = 65
      TemplateCampo.Description() = "Cuenta Contable Para Utilidad de dólares"
      TemplateCampo.Documentation() = "Cuenta Contable Para Utilidad de dólares"
      TemplateCampo.FieldName() = "CveCtaUtilidadUSD"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 60
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 550
      TemplateCampo.Coord_Y() = 85
      TemplateCampo.Description() = "Cuenta Contable Para Perdida de dólares"
      TemplateCampo.Documentation() = "Cuenta Contable Para Perdida de dólares"
      TemplateCampo.FieldName() = "CveCtaPerdidaUSD"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 60
      TemplateCampos.Add(TemplateCampo)

      ' Hide is set explicitly here, unlike the other blocks in this column.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 550
      TemplateCampo.Coord_Y() = 105
      TemplateCampo.Description() = "SOLBENO: CveCuenta Complementaria BANCOS M.Extranjera"
      TemplateCampo.Documentation() = "SOLBENO: CveCuenta Complementaria BANCOS M.Extranjera"
      TemplateCampo.FieldName() = "SOLBENOCtaBancosCom"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.isMandatory() = False
      TemplateCampo.Hide() = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 60
      TemplateCampos.Add(TemplateCampo)

      ' This block and the next differ only in name, texts and Y (125 and 145).
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 550
      TemplateCampo.Coord_Y() = 125
      TemplateCampo.Description() = "Cuenta Contable Para Flujo de Pagos Clientes"
      TemplateCampo.Documentation() = "Cuenta Contable Para Flujo de Pagos Clientes"
      TemplateCampo.FieldName() = "CveFlujoPagosClientes"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 60
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Coord_X() = 550
      TemplateCampo.Coord_Y() = 145
      TemplateCampo.Description() = "Cuenta Contable Para Flujo de Pagos Proveedores"
      TemplateCampo.Documentation() = "Cuenta Contable Para Flujo de Pagos Proveedores"
      TemplateCampo.FieldName() = "CveFlujoPagosProv"
      TemplateCampo.FieldType() = "CLAVE"
      TemplateCampo.isMandatory() = False
      TemplateCampo.Length() = 400
      TemplateCampo.Letter() = ""
      TemplateCampo.Read_Only() = False
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.TabIndex() = 60
      TemplateCampos.Add(TemplateCampo)

      ' Start of a group at X 440 built with fewer properties. Documentation (except on
      ' CxCContabilizaCtasOrden), Length (except on CMDirectorio), Hide, Letter, Read_Only and
      ' isMandatory stay at the class defaults. Rows step by 21 in Y from 280 to 448, and TabIndex
      ' rises by 4 from 176 to 204.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "Banco"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "CLAVE"
      TemplateCampo.TabIndex = 176
      TemplateCampo.FieldName = "CMBanco"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 280
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "Referencia bancaria"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "CLAVE"
      TemplateCampo.TabIndex = 180
      TemplateCampo.FieldName = "CMRefBancaria"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 301
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      ' Length 5000, the largest in the list.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "Directorio de archivos"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "TEXTO"
      TemplateCampo.Length = 5000
      TemplateCampo.TabIndex = 184
      TemplateCampo.FieldName = "CMDirectorio"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 322
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      ' NUMERO with no Length assigned.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "Espera de respuesta"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "NUMERO"
      TemplateCampo.TabIndex = 188
      TemplateCampo.FieldName = "CMResponseWaitTime"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 343
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "CxC Contabiliza Ctas Orden S/N"
      TemplateCampo.Documentation = "CxC Contabiliza Ctas Orden S/N"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "TEXTO"
      TemplateCampo.TabIndex = 192
      TemplateCampo.FieldName = "CxCContabilizaCtasOrden"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 364
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "CtaClienteOrden"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "TEXTO"
      TemplateCampo.TabIndex = 196
      TemplateCampo.FieldName = "CtaClienteOrden"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 385
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "CtaDevengarOrden"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "TEXTO"
      TemplateCampo.TabIndex = 200
      TemplateCampo.FieldName = "CtaDevengarOrden"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 406
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "CtaBancoOrden"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "TEXTO"
      TemplateCampo.TabIndex = 204
      TemplateCampo.FieldName = "CtaBancoOrden"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 427
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      ' Shares TabIndex 204 with CtaBancoOrden above.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "CtaChequeraDefault"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "NUMERO"
      TemplateCampo.TabIndex = 204
      TemplateCampo.FieldName = "CtaChequeraDefault"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 448
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      ' Y 460 is only 12 below the previous row, breaking the 21-unit step of this group.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "Bloquear polizas automaticas"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "SINO"
      TemplateCampo.TabIndex = 208
      TemplateCampo.FieldName = "BlockAutomaticPolicies"
      TemplateCampo.Coord_X = 440
      TemplateCampo.Coord_Y = 460
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      ' The last field added. It is placed at the top row of the third column (X 550, Y 25) even
      ' though it is appended last.
      TemplateCampo = New CLS_Template_Fields()
      TemplateCampo.Description = "Cuenta Retencion Locales"
      TemplateCampo.SectionType() = "E"c
      TemplateCampo.FieldType = "TEXTO"
      TemplateCampo.TabIndex = 220
      TemplateCampo.FieldName = "CveCtaRetencionlocal"
      TemplateCampo.Coord_X = 550
      TemplateCampo.Coord_Y = 25
      TemplateCampo.Width = 112
      TemplateCampos.Add(TemplateCampo)

      ' A new collection is built on every call, so callers can change the returned list without
      ' affecting later calls.
      Return TemplateCampos
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Devuelve un objeto CLS_BookStructure con la plantilla del libro de Configuracion general cxc
    ''' </summary>
    ''' <returns>CLS_BookStructure que describe la plantilla del libro.</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure

      Dim oBookInfo As CLS_BookInfo
      Dim oBookStructure As CLS_BookStructure = Nothing
      Dim oTemplateInfo As CLS_Template

      Try
        'Construye el LibroInfo con las caracteristicas del libro a crear
        oBookInfo = New CLS_BookInfo
        ' HeaderTableName and Name both take BookName, the same string that
        ' InsertaRegistrosDefault passes to CLS_BookDataset and AyudaCampos_CuentasIVA passes to
        ' GetBook.
        With oBookInfo
          .Description = "Configuracion General cxc"
          .HeaderTableName = BookName
          .Name = BookName
        End With

        'Construye la plantilla asignada a este libro.
        oTemplateInfo = New CLS_Template()
        With oTemplateInfo
          .Description = BookName
          ' The fields are rebuilt by GetTemplateFieldCollection on each call, so changes to that
          ' list show up here with no other edit.
          .Fields = GetTemplateFieldCollection()
          .Version = TemplateVersion
        End With

        ' AssemblyName is passed through unchanged; this method does not inspect it.
        oBookStructure = New CLS_BookStructure(AssemblyName, oBookInfo, _
                                               "Book para Configuracion general del sinf.", oTemplateInfo)

      Catch ex As Exception
        'Se cacha para indicar que falló la inicialización del libro 
        'Es usual encontrar una excepción en este punto porque los maestros no se han creado
        Throw New Exception("GetBookStructure: " & ex.Message, ex)
      End Try

      ' Reached only when every step above succeeded. Any failure leaves as an exception whose
      ' message starts with "GetBookStructure: " and whose InnerException is the original error,
      ' so Nothing is never returned.
      Return oBookStructure

    End Function

    ''' <summary>
    ''' Makes sure the book holds a usable header record. With no rows it adds one filled with fixed
    ''' defaults. With rows it adjusts only the first one: the two hidden flags become "S" unless
    ''' stored as "N", and an empty CveCtaAjuste gets its default account. Running it again on a
    ''' prepared book changes nothing except re-writing flags that are already "S".
    ''' </summary>
    Public Sub InsertaRegistrosDefault()
      Try
        ' The filter "num_doc > 0" decides which header rows are loaded; when none match, the
        ' table is treated as empty and a new default row is added.
        Dim dataSetEst As New CLS_BookDataset(BookName, "num_doc > 0")
        ' A missing header table means nothing is done and no error is raised.
        If dataSetEst.HeaderTable IsNot Nothing Then
          If dataSetEst.HeaderTable.Rows.Count = 0 Then
            ' NewRow gives a row with the table's columns. Every column not assigned below keeps
            ' its DataTable default, which is DBNull unless the column defines one.
            Dim row As DataRow = dataSetEst.HeaderTable.NewRow()
            row("CveCtaMayorClientes") = "1140000000"
            row("CveCtaMayorProdcts") = "4140000000"
            row("CveCtaDescuento") = "4240000001"
            row("CveCtaIva16") = "2140000001"
            row("CveCtaPropinaFront") = "2130000001"
            row("CveCtaIngresoPolizaApertura") = "4340000001"
            row("CveCtaPagoPolizaApertura") = "1150000001"
            row("FiltraFacturasAPolizas") = "N"
            row("CveFiltroFacturasAPolizas") = "CXC"
            row("CveCtaAjuste") = "6300000002"
            ' Without the Update call that follows, the row would exist only in the in-memory
            ' table.
            dataSetEst.HeaderTable.Rows.Add(row)
            dataSetEst.Update()
          Else
            ' ToString on DBNull gives "", so a missing value becomes "S" too. Stored "N" stays
            ' "N"; stored "" or DBNull becomes "S"; stored "S" is written again and Update still
            ' runs. The seeding branch leaves this column unassigned, so the first run after
            ' seeding is the one that sets it.
            If dataSetEst.HeaderTable.Rows(0)("lFuncionamientoPantallaDOS").ToString().Trim() <> "N" Then
              dataSetEst.HeaderTable.Rows(0)("lFuncionamientoPantallaDOS") = "S"
              dataSetEst.Update()
            End If
            ' Same rule for lValidarUsuariosConectados, saved with its own separate Update.
            If dataSetEst.HeaderTable.Rows(0)("lValidarUsuariosConectados").ToString().Trim() <> "N" Then
              dataSetEst.HeaderTable.Rows(0)("lValidarUsuariosConectados") = "S"
              dataSetEst.Update()
            End If

            'SI LA CUENTA DE AJUSTE NO ESTA REGISTRADA LA AGREGA
            If String.IsNullOrEmpty(dataSetEst.HeaderTable.Rows(0)("CveCtaAjuste").ToString.Trim()) Then
              ' A DBNull value reads as "" after ToString, so a column that was never set gets the
              ' default here too. Because of Trim, a value made only of spaces also counts as
              ' empty.
              dataSetEst.HeaderTable.Rows(0)("CveCtaAjuste") = "6300000002"
              dataSetEst.Update()
            End If
          End If
        End If
      Catch ex As Exception
        ' The caught exception object is rethrown as is, so callers see the original type and
        ' message.
        Throw ex
      End Try
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Almacena la informacion de la configuración general
    ''' </summary>
    ''' <param name="EntityObject"></param>
    ''' ----------------------------------------------------------------------------
    Public Shadows Function Save(ByVal EntityObject As CLS_GeneralConfigInfo) As Integer
      ' Shadows hides the base Save by name, so only callers whose variable is typed as this class
      ' reach this version. It uses the data-access object shared with ConnectionString.
      Dim oConfigGralDAL As DataLayer.CLS_ConfigGralDAL = m_ConfigGralDAL
      Dim Id As Integer = 0
      Try
        If EntityObject IsNot Nothing Then
          With EntityObject
            ' An Id of 0 marks a record not yet stored, which is inserted; any other Id is updated
            ' in place.
            If .Id = 0 Then
              ' The returned id is whatever Insert gives back; this method does not write it into
              ' EntityObject.Id.
              Id = oConfigGralDAL.Insert(EntityObject)
            Else
              oConfigGralDAL.Update(EntityObject)
              ' For updates the caller's own Id is returned unchanged: for example, Id 7 leads to
              ' Update and then a return value of 7.
              Id = .Id
            End If
            Return Id
          End With
        Else
          ' This throw is caught by the Catch below, so a Nothing argument surfaces as
          ' "CLS_ConfigGralBAL.Save: No recibí el parámetro correcto para guardar los datos."
          Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
        End If
      Catch ex As Exception
        Dim mensaje As String = String.Format("CLS_ConfigGralBAL.Save: {0}", ex.Message)
        ' The prefixed message is written to the console before the new exception is raised.
        Console.WriteLine(mensaje)
        ' The replacement exception carries only the prefixed message. The original exception is
        ' not attached as InnerException, so its type and stack trace do not reach the caller.
        Throw New Exception(mensaje)
      End Try
    End Function

#End Region

  End Class

End Namespace
