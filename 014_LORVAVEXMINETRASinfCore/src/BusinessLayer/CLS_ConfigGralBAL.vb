' Defines a configuration book named by BookName and keeps its single header record usable.
' GetTemplateFieldCollection lists every configuration field with its type, position and flags,
' and GetBookStructure packs that list with the book name and TemplateVersion into a
' CLS_BookStructure. Once the book exists, AyudaCampos_CuentasIVA attaches the help id from
' CLS_CuentaContableBAL.GetHelp_CuentaNivel8 to four IVA fields of the stored template.
' InsertaRegistrosDefault either seeds a first record with default account keys or repairs three
' columns of the existing one. The CLS_ConfigGralDAL built in the constructor is shared by
' ConnectionString and Save, so a connection string set on the object applies to every later Save.
Option Infer On

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf

Namespace BusinessLayer
''' <summary>
''' Extends Sinf.CLS_GeneralConfigBAL. Its Save is declared Overloads, so it is added next to any
''' inherited Save members rather than replacing them, and callers reach it by passing a
''' CLS_GeneralConfigInfo.
''' </summary>
Public Class CLS_ConfigGralBAL
    Inherits Sinf.CLS_GeneralConfigBAL

    ''' <summary>
    ''' Created once in the constructor and never reassigned, so it is never Nothing after
    ''' construction. The ConnectionString property and Save both go through this one instance,
    ''' which means state set through one is seen by the other.
    ''' </summary>
    Private m_ConfigGralDAL As CLS_ConfigGralDAL

    ''' <summary>
    ''' Serves as the book's Name, its HeaderTableName and its template Description.
    ''' AyudaCampos_CuentasIVA and InsertaRegistrosDefault use it to look up the stored book and its
    ''' dataset. Changing it therefore points all of these at a different book at once.
    ''' </summary>
    Public Const BookName As String = "eConfigGral"
    ''' <summary>
    ''' Stamped on the template in GetBookStructure. It is the only version information this class
    ''' gives the book structure, so it travels together with the field list returned by
    ''' GetTemplateFieldCollection.
    ''' </summary>
    Private Const TemplateVersion As String = "4.6.2.4"

    ''' <summary>
    ''' Holds no value of its own. Both accessors read and write the shared DAL instance directly,
    ''' so the value seen here is always whatever the DAL currently holds.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return Me.m_ConfigGralDAL.ConnectionString
        End Get
        Set(ByVal value As String)
            Me.m_ConfigGralDAL.ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Crea una nueva instancia de un objeto de la clase <see cref="CLS_ConfigGralBAL">CLS_ConfigGralBAL</see>.
    ''' </summary>
    Public Sub New()
        ' Creating the DAL here, before any other member can run, is what allows ConnectionString
        ' and Save to dereference m_ConfigGralDAL without a null check.
        Me.m_ConfigGralDAL = New CLS_ConfigGralDAL
    End Sub

    ''' <summary>
    ''' Builds a fresh collection on every call and touches no database. Fields come out in the
    ''' order they are added below. The FieldName strings are the column names that
    ''' InsertaRegistrosDefault writes and that AyudaCampos_CuentasIVA searches for, so renaming one
    ''' here must be mirrored there.
    ''' </summary>
    Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection

        Dim fieldCollection As New CLS_Template_Field_Collection
        Dim field As New CLS_Template_Fields

        'Cuenta Iva 16%
        field = New CLS_Template_Fields
        ' Fields placed at Coord_X 5 form the first column. Coord_Y grows by 20 for each entry,
        ' for example 5, 25, 45, 65.
        field.Coord_X = 5
        field.Coord_Y = 5
        field.Description = "Cuenta Iva 16%"
        field.Documentation = "Cuenta asignada para el Iva16%, en el traspaso de Facturas a Pólizas"
        field.FieldName = "CveCtaIva16"
        field.FieldType = "CLAVE"
        field.Hide = False
        ' Only this field and CveCtaGastoGeneral set isMandatory to True. Every other field in the
        ' list is either False or left at the class default.
        field.isMandatory = True
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        ' Every field in this collection uses section "E". AyudaCampos_CuentasIVA searches with
        ' SectionType "E" as well, so a different value here would stop that lookup from finding
        ' the field.
        field.SectionType = "E"
        field.TabIndex = 10
        ' Unique is set explicitly only here and on CveCtaGastoGeneral. Every other field keeps
        ' whatever default CLS_Template_Fields assigns.
        field.Unique = False
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta Iva 11%
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 25
        field.Description = "Cuenta Iva 11%"
        field.Documentation = "Cuenta asignada para el Iva11%, en el traspaso de Facturas a Pólizas"
        field.FieldName = "CveCtaIva11"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta Iva 0%
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 45
        field.Description = "Cuenta Iva 0%"
        field.Documentation = "Cuenta asignada para el Iva0%, en el traspaso de Facturas a Pólizas"
        field.FieldName = "CveCtaIva0"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta Iva Excento
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 65
        field.Description = "Cuenta Iva Excento"
        field.Documentation = "Cuenta asignada para el Iva Excento, en el traspaso de Facturas a Pólizas"
        ' The FieldName is spelled "Exento", while the description says "Excento".
        ' AyudaCampos_CuentasIVA searches for this exact FieldName spelling, not the description.
        field.FieldName = "CveCtaIvaExento"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta Mayor Clientes
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 85
        field.Description = "Cuenta Mayor Clientes"
        field.Documentation = "Cuenta asignada para crear las cuentas de Clientes dados de Alta"
        field.FieldName = "CveCtaMayorClientes"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta Mayor Productos
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 105
        field.Description = "Cuenta Mayor Productos"
        field.Documentation = "Cuenta asignada para crear las cuentas de Productos dados de Alta"
        ' InsertaRegistrosDefault writes its default value into a column with this exact spelling,
        ' "CveCtaMayorProdcts". The two strings have to stay identical.
        field.FieldName = "CveCtaMayorProdcts"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta Descuento
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 125
        field.Description = "Cuenta Descuento"
        field.Documentation = "Cuenta asignada para Descuentos, en el traspaso de Facturas a Pólizas"
        field.FieldName = "CveCtaDescuento"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta ISH
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 145
        field.Description = "Cuenta ISH"
        field.Documentation = "Cuenta asignada para ISH, en el traspaso de Facturas a Pólizas"
        field.FieldName = "CveCtaISH"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        '* Cuenta Propina Front
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 165
        field.Description = "Cuenta Propina Front"
        field.Documentation = "Cuenta asignada para Propina Front, en el traspaso de Facturas a Pólizas"
        field.FieldName = "CveCtaPropinaFront"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Folio Poliza de Apertura
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 185
        field.Description = "Folio Poliza de Apertura"
        field.Documentation = "Folio Poliza de Apertura"
        field.FieldName = "FolioPolizaApertura"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        ' This is the only field in the list that sets Read_Only to True.
        field.Read_Only = True
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta Ingreso Póliza de Apertura 
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 205
        field.Description = "Cuenta Ingreso Póliza de Apertura"
        field.Documentation = "Ingreso Póliza de Apertura"
        field.FieldName = "CveCtaIngresoPolizaApertura"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta Pago Póliza de Apertura
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 225
        field.Description = "Cuenta Pago Póliza de Apertura"
        field.Documentation = "Cuenta Pago Póliza de Apertura"
        field.FieldName = "CveCtaPagoPolizaApertura"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta Mayor Proveedores
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 245
        field.Description = "Cuenta Mayor Proveedores"
        field.Documentation = "Cuenta Mayor Proveedores"
        field.FieldName = "CveCtaMayorProveedores"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        ' Afecta IVA en Pagos recibidos en CxC (S/N)
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 280
        field.Description = "Afecta IVA en Pagos recibidos en CxC (S/N)"
        field.Documentation = "Afecta IVA en Pagos recibidos en CxC (S/N)"
        ' Although it holds an S/N answer, this flag is declared as CLAVE text rather than SINO.
        ' Any value it holds is therefore kept as a string.
        field.FieldName = "AfectaIVAenPagosCxC"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta IVA Trasladado, en Pagos recibidos en CxC
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 300
        field.Description = "Cuenta IVA Trasladado, en Pagos recibidos en CxC"
        field.Documentation = "Cuenta IVA Trasladado, en Pagos recibidos en CxC"
        field.FieldName = "CveCtaIvaTrasladado16"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        ' Afecta IVA en Cheques realizados en CxP (S/N)
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 320
        field.Description = "Afecta IVA en Cheques realizados en CxP (S/N)"
        field.Documentation = "Afecta IVA en Cheques realizados en CxP (S/N)"
        field.FieldName = "AfectaIVAenChequesCxP"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta IVA x Acreditar, en Cheques realizados
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 340
        field.Description = "Cuenta IVA x Acreditar, en Cheques realizados"
        field.Documentation = "Cuenta IVA x Acreditar, en Cheques realizados"
        field.FieldName = "CveCtaIvaXacreeditar"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta IVA Acreditable, en Cheques realizados
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 360
        field.Description = "Cuenta IVA Acreditable, en Cheques realizados"
        field.Documentation = "Cuenta IVA Acreditable, en Cheques realizados"
        field.FieldName = "CveCtaIvaXacreeditable"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Filtro metodo de pago CxC Facturas a Pólizas
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 400
        field.Description = "Filtro metodo de pago CxC Facturas a Pólizas (S/N)"
        field.Documentation = "Filtro metodo de pago CxC Facturas a Pólizas (S/N)"
        field.FieldName = "FiltraFacturasAPolizas"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        ' This is the only field given a DefaultValue. InsertaRegistrosDefault also writes "N"
        ' explicitly when it creates the first record.
        field.DefaultValue = "N"
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'CveFiltro metodo de pago CxC Facturas a Pólizas
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 420
        field.Description = "CveFiltro metodo de pago CxC Facturas a Pólizas"
        field.Documentation = "CveFiltro metodo de pago CxC Facturas a Pólizas"
        ' When a new record is seeded, InsertaRegistrosDefault stores "CXC" in this column.
        field.FieldName = "CveFiltroFacturasAPolizas"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        '20160916

        'Cta. Equivalencia Contpaq CLIENTES 
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 460
        field.Description = "Cta. Equivalencia Contpaq CLIENTES"
        field.Documentation = "Cta. Equivalencia Contpaq CLIENTES"
        field.FieldName = "ctaEquivContpaqCLIENTES"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cta. Equivalencia Contpaq PROVEEDORES 
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 480
        field.Description = "Cta. Equivalencia Contpaq PROVEEDORES"
        field.Documentation = "Cta. Equivalencia Contpaq PROVEEDORES"
        field.FieldName = "ctaEquivContpaqPROVEED"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Id proyecto guardata
        field = New CLS_Template_Fields
        ' Fields placed at Coord_X 300 form a second column, and their Coord_Y values restart at
        ' 5.
        field.Coord_X = 300
        field.Coord_Y = 5
        field.Description = "idProyectoGuardata"
        field.Documentation = "idProyectoGuardata"
        field.FieldName = "idProyectoGuardata"
        ' NUMERO fields in this list that set a Length use 10, while CLAVE fields mostly use 50 or
        ' 400.
        field.FieldType = "NUMERO"
        field.Hide = False
        field.isMandatory = False
        field.Length = 10
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 0
        field.Width = 112
        fieldCollection.Add(field)

        'Id proyecto Facturas
        field = New CLS_Template_Fields
        field.Coord_X = 300
        field.Coord_Y = 25
        field.Description = "idProyectoDalvatix"
        field.Documentation = "idProyectoDalvatix"
        field.FieldName = "idProyectoDalvatix"
        field.FieldType = "NUMERO"
        field.Hide = False
        field.isMandatory = False
        field.Length = 10
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 0
        field.Width = 112
        fieldCollection.Add(field)

        'Id proyecto Compras
        field = New CLS_Template_Fields
        field.Coord_X = 300
        field.Coord_Y = 25
        field.Description = "idProyectoCompras"
        field.Documentation = "Id de Proyecto de Compras"
        field.FieldName = "idProyectoCompras"
        ' Unlike the two idProyecto fields before it, this one is typed TEXTO instead of NUMERO.
        field.FieldType = "TEXTO"
        field.Hide = False
        field.isMandatory = False
        field.Length = 10
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 0
        field.Width = 112
        fieldCollection.Add(field)

        'Cta. Equivalencia
        field = New CLS_Template_Fields
        field.Coord_X = 300
        field.Coord_Y = 45
        field.Description = "¿Cuentas Equivalencia?"
        field.Documentation = "Utiliza cuentas de equivalencia para proceso de importacion."
        field.FieldName = "IsCuentaEquivalencia"
        ' SINO is the type used here and on BlockAutomaticPolicies. The other yes/no flags in the
        ' list are declared as CLAVE or TEXTO instead.
        field.FieldType = "SINO"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 20
        field.Width = 112
        fieldCollection.Add(field)

        'FuncionamientoPantallaDOS S/N
        field = New CLS_Template_Fields
        field.Coord_X = 300
        field.Coord_Y = 65
        field.Description = "FuncionamientoPantallaDOS S/N"
        field.Documentation = "FuncionamientoPantallaDOS S/N"
        field.FieldName = "lFuncionamientoPantallaDOS"
        field.FieldType = "CLAVE"
        ' Hidden in the template. InsertaRegistrosDefault still rewrites this column on an
        ' existing record, turning any value other than "N" into "S".
        field.Hide = True
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'lValidarUsuariosConectados S/N
        field = New CLS_Template_Fields
        field.Coord_X = 300
        field.Coord_Y = 85
        field.Description = "lValidarUsuariosConectados S/N"
        field.Documentation = "lValidarUsuariosConectados S/N"
        field.FieldName = "lValidarUsuariosConectados"
        field.FieldType = "CLAVE"
        ' Hidden in the template, and handled by InsertaRegistrosDefault the same way as
        ' lFuncionamientoPantallaDOS.
        field.Hide = True
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Gasto General
        field = New CLS_Template_Fields
        field.Coord_X = 20
        field.Coord_Y = 5
        field.Description = "Cuenta [Gasto General]"
        field.Documentation = "Cuenta puente asignada para el registro de gastos al contabilizar Facturas de Proveedores"
        field.FieldName = "CveCtaGastoGeneral"
        field.FieldType = "CLAVE"
        field.Hide = True
        ' Besides CveCtaIva16, this is the only mandatory field in the list. Its Hide is also set
        ' to True.
        field.isMandatory = True
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 50
        field.Unique = False
        field.Width = 112
        fieldCollection.Add(field)

        ' From this point some fields use object-initializer syntax. Properties left out of the
        ' initializer, such as Hide here, keep the defaults that CLS_Template_Fields sets.
        field = New CLS_Template_Fields With {
            .Coord_X = 300,
            .Coord_Y = 105,
            .Description = "ResponsableCXC",
            .Documentation = "ResponsableCXC",
            .FieldName = "ResponsableCXC",
            .FieldType = "TEXTO",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 52,
            .Width = 250
        }
        fieldCollection.Add(field)

        ' Unlike ResponsableCXC, this initializer does not set Width, so the field gets the class
        ' default width.
        field = New CLS_Template_Fields With {
            .Coord_X = 300,
            .Coord_Y = 125,
            .Description = "CXC: Dólares asiento Cta. complementaria (S/N)",
            .Documentation = "Facturas a CXC: Dólares asiento cuenta complementaria (S/N)",
            .FieldName = "FacturasAPolizasDolares",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 52
        }
        fieldCollection.Add(field)

        field = New CLS_Template_Fields With {
            .Coord_X = 300,
            .Coord_Y = 145,
            .Description = "CXC: Cuenta complementaria dólares Clientes",
            .Documentation = "Facturas a CXC: Cuenta complementaria dólares Clientes",
            .FieldName = "CveCtaDolaresComplem",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 52
        }
        fieldCollection.Add(field)


        field = New CLS_Template_Fields With {
            .Coord_X = 300,
            .Coord_Y = 165,
            .Description = "Pagos CXC: CveCtaUtilidadPerdidaDolares",
            .Documentation = "Pagos CXC: CveCtaUtilidadPerdidaDolares",
            .FieldName = "CveCtaUtilidadPerdidaDolares",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 52
        }
        fieldCollection.Add(field)


        field = New CLS_Template_Fields With {
            .Coord_X = 300,
            .Coord_Y = 186,
            .Description = "Omitir Cuentas Contables para actualizar nombre ",
            .Documentation = "Omitir Cuentas Contables para actualizar nombre",
            .FieldName = "CuentasOmitir",
            .FieldType = "TEXTO",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 52
        }
        fieldCollection.Add(field)

        field = New CLS_Template_Fields With {
            .Coord_X = 300,
            .Coord_Y = 185,
            .Description = "lValidaConsolidaCierreApertura (S/N)",
            .Documentation = "lValidaConsolidaCierreApertura (S/N)",
            .FieldName = "lValidaConsolidaCierreApertura",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 52,
            .Hide = True
        }
        fieldCollection.Add(field)


        ' If this column is found empty on an existing record, InsertaRegistrosDefault fills it,
        ' and it also writes the same default into a freshly seeded record.
        field = New CLS_Template_Fields With {
            .Coord_X = 20,
            .Coord_Y = 25,
            .Description = "Cuenta Contable Para Ajuste",
            .Documentation = "Solo para cuadrar Polizas de Procesos Automáticos",
            .FieldName = "CveCtaAjuste",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 56
        }
        fieldCollection.Add(field)

        'Cuenta ISR
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 25
        field.Description = "Cuenta ISR"
        field.Documentation = "Cuenta asignada para el ISR, en el traspaso de Facturas a Pólizas"
        field.FieldName = "CveCtaISR"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        'Cuenta IVA Retenido
        field = New CLS_Template_Fields
        field.Coord_X = 5
        field.Coord_Y = 25
        field.Description = "Cuenta IVA Retenido"
        field.Documentation = "Cuenta asignada para el IVA Retenido, en el traspaso de Facturas a Pólizas"
        field.FieldName = "CveCtaIvaRetenido"
        field.FieldType = "CLAVE"
        field.Hide = False
        field.isMandatory = False
        field.Length = 50
        field.Letter = ""
        field.Read_Only = False
        field.SectionType = "E"
        field.TabIndex = 15
        field.Width = 112
        fieldCollection.Add(field)

        field = New CLS_Template_Fields With {
            .Coord_X = 20,
            .Coord_Y = 45,
            .Description = "Cuenta Contable Para Impuesto Derecho",
            .Documentation = "Cuenta asignada para el Impuesto Local Derecho",
            .FieldName = "CveCtaImpDerecho",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 60
        }
        fieldCollection.Add(field)

        field = New CLS_Template_Fields With {
            .Coord_X = 20,
            .Coord_Y = 45,
            .Description = "Cuenta Contable Para Utilidad de dólares",
            .Documentation = "Cuenta Contable Para Utilidad de dólares",
            .FieldName = "CveCtaUtilidadUSD",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 60
        }
        fieldCollection.Add(field)

        field = New CLS_Template_Fields With {
            .Coord_X = 20,
            .Coord_Y = 45,
            .Description = "Cuenta Contable Para Perdida de dólares",
            .Documentation = "Cuenta Contable Para Perdida de dólares",
            .FieldName = "CveCtaPerdidaUSD",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 60
        }
        fieldCollection.Add(field)

        ' Hide is written as False explicitly here. The neighbouring initializers leave it at the
        ' class default.
        field = New CLS_Template_Fields With {
            .Coord_X = 20,
            .Coord_Y = 45,
            .Description = "SOLBENO: CveCuenta Complementaria BANCOS M.Extranjera",
            .Documentation = "SOLBENO: CveCuenta Complementaria BANCOS M.Extranjera",
            .FieldName = "SOLBENOCtaBancosCom",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Hide = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 60
        }
        fieldCollection.Add(field)

        field = New CLS_Template_Fields With {
            .Coord_X = 20,
            .Coord_Y = 45,
            .Description = "Cuenta Contable Para Flujo de Pagos Clientes",
            .Documentation = "Cuenta Contable Para Flujo de Pagos Clientes",
            .FieldName = "CveFlujoPagosClientes",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 60
        }
        fieldCollection.Add(field)

        field = New CLS_Template_Fields With {
            .Coord_X = 20,
            .Coord_Y = 45,
            .Description = "Cuenta Contable Para Flujo de Pagos Proveedores",
            .Documentation = "Cuenta Contable Para Flujo de Pagos Proveedores",
            .FieldName = "CveFlujoPagosProv",
            .FieldType = "CLAVE",
            .isMandatory = False,
            .Length = 400,
            .Letter = "",
            .Read_Only = False,
            .SectionType = "E",
            .TabIndex = 60
        }
        fieldCollection.Add(field)

        'Banco
        field = New CLS_Template_Fields
        ' This With-block style sets only the description, section, type, tab index, name,
        ' position and width. Length, Hide, isMandatory and Read_Only stay at their defaults,
        ' except that CMDirectorio also sets Length.
        With field
            .Description = "Banco"
            .SectionType = "E"
            .FieldType = "CLAVE"
            .TabIndex = 176
            .FieldName = "CMBanco"
            .Coord_X = 440
            .Coord_Y = 280
            .Width = 112
        End With
        fieldCollection.Add(field)

        'Referencia bancaria
        field = New CLS_Template_Fields
        With field
            .Description = "Referencia bancaria"
            .SectionType = "E"
            .FieldType = "CLAVE"
            .TabIndex = 180
            .FieldName = "CMRefBancaria"
            .Coord_X = 440
            .Coord_Y = 301
            .Width = 112
        End With
        fieldCollection.Add(field)

        'Directorio de archivos
        field = New CLS_Template_Fields
        With field
            .Description = "Directorio de archivos"
            .SectionType = "E"
            .FieldType = "TEXTO"
            ' At 5000, this is the largest Length in the collection.
            .Length = 5000
            .TabIndex = 184
            .FieldName = "CMDirectorio"
            .Coord_X = 440
            .Coord_Y = 322
            .Width = 112
        End With
        fieldCollection.Add(field)


        'Espera de respuesta
        field = New CLS_Template_Fields
        With field
            .Description = "Espera de respuesta"
            .SectionType = "E"
            .FieldType = "NUMERO"
            .TabIndex = 188
            .FieldName = "CMResponseWaitTime"
            .Coord_X = 440
            .Coord_Y = 343
            .Width = 112
        End With
        fieldCollection.Add(field)

        'CxC Contabiliza Ctas Orden S/N
        field = New CLS_Template_Fields
        With field
            .Description = "CxC Contabiliza Ctas Orden S/N"
            .Documentation = "CxC Contabiliza Ctas Orden S/N"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .TabIndex = 192
            .FieldName = "CxCContabilizaCtasOrden"
            .Coord_X = 440
            .Coord_Y = 364
            .Width = 112
        End With
        fieldCollection.Add(field)


        'CtaClienteOrden
        field = New CLS_Template_Fields
        With field
            .Description = "CtaClienteOrden"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .TabIndex = 196
            .FieldName = "CtaClienteOrden"
            .Coord_X = 440
            .Coord_Y = 385
            .Width = 112
        End With
        fieldCollection.Add(field)

        'CtaDevengarOrden
        field = New CLS_Template_Fields
        With field
            .Description = "CtaDevengarOrden"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .TabIndex = 200
            .FieldName = "CtaDevengarOrden"
            .Coord_X = 440
            .Coord_Y = 406
            .Width = 112
        End With
        fieldCollection.Add(field)


        'CtaBancoOrden
        field = New CLS_Template_Fields
        With field
            .Description = "CtaBancoOrden"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .TabIndex = 204
            .FieldName = "CtaBancoOrden"
            .Coord_X = 440
            .Coord_Y = 427
            .Width = 112
        End With
        fieldCollection.Add(field)

        'CtaChequeraDefault
        field = New CLS_Template_Fields
        With field
            .Description = "CtaChequeraDefault"
            .SectionType = "E"
            .FieldType = "NUMERO"
            .TabIndex = 204
            .FieldName = "CtaChequeraDefault"
            .Coord_X = 440
            .Coord_Y = 448
            .Width = 112
        End With
        fieldCollection.Add(field)

        'Bloquear polizas automaticas
        field = New CLS_Template_Fields
        With field
            .Description = "Bloquear polizas automaticas"
            .SectionType = "E"
            ' This field is declared as SINO, unlike CxCContabilizaCtasOrden, which holds an S/N
            ' answer but is declared as TEXTO.
            .FieldType = "SINO"
            .TabIndex = 208
            .FieldName = "BlockAutomaticPolicies"
            .Coord_X = 440
            .Coord_Y = 460
            .Width = 112
        End With
        fieldCollection.Add(field)

        ' The caller receives the same collection instance that was built above. GetBookStructure
        ' assigns it directly to template.Fields.
        Return fieldCollection

    End Function

    ''' <summary>
    ''' AssemblyName is passed straight to the CLS_BookStructure constructor and is not checked
    ''' here. All other inputs come from the constants and from GetTemplateFieldCollection.
    ''' </summary>
    Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
        ' Stays Nothing only when an exception occurs, and in that case the catch block throws. So
        ' a normal return always carries a constructed structure.
        Dim bookStructure As CLS_BookStructure = Nothing

        Try
            Dim bookInfo As New CLS_BookInfo
            Dim template As CLS_Template

            'Creamos la estructura del libro
            With bookInfo
                ' Only the description differs from the names. Name and HeaderTableName both take
                ' BookName, which is what later lookups by BookName rely on.
                .Description = "Configuracion General cxc"
                .HeaderTableName = BookName
                .Name = BookName
            End With

            'Agregamos la plantilla
            template = New CLS_Template
            With template
                .Description = BookName
                ' Assigning the fields here means each call to GetBookStructure builds a new field
                ' list, independent of any previous one.
                .Fields = GetTemplateFieldCollection()
                .Version = TemplateVersion
            End With

            'Creamos la estructura del libro
            bookStructure = New CLS_BookStructure(AssemblyName, bookInfo,
                                                  "Book para Configuracion general del sinf.",
                                                  template)

        Catch ex As Exception
            ' The original exception is kept as the InnerException. A failure message therefore
            ' reads, for example, "GetBookStructure: <original message>", with the stack trace
            ' still reachable.
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try

        Return bookStructure
    End Function

    'Llena valores default a los campos de ayudas con codigo
    Public Sub AyudaCampos_CuentasIVA()
        ' These setup statements run before the Try. In particular, GetBook(BookName) must find a
        ' stored book, because bookInfo.TemplateId is later read from its result without a check.
        Dim ctaContableDAL As CLS_CuentaContableBAL = New CLS_CuentaContableBAL
        ' A single help id is fetched once and applied to all four IVA fields.
        Dim helpId As Integer = CLS_CuentaContableBAL.GetHelp_CuentaNivel8
        Dim books As New CLS_Book
        Dim bookInfo As CLS_BookInfo = books.GetBook(BookName)
        Dim templateField As New CLS_Template_Fields

        Try
            ' This object only serves as a search probe. FieldName, SectionType and TemplateId are
            ' the criteria passed to FindBy.
            templateField.FieldName = "CveCtaIva16"
            templateField.SectionType = "E"
            templateField.TemplateId = bookInfo.TemplateId
            Dim templateFields As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(templateField)

            ' If the result is Nothing or has no items, the field is skipped silently and the
            ' method moves on to the next one without reporting anything.
            If Not templateFields Is Nothing AndAlso templateFields.Count > 0 Then
                ' Only the first match is updated. If FindBy returns more than one row, the extra
                ' rows keep their old HelpId.
                templateField = templateFields(0)
                templateField.HelpId = helpId
                ' Each field is saved on its own as soon as it is found. If a later step fails,
                ' the fields already processed keep the new HelpId.
                templateField.Save()
            End If

            ' These are the same probe, update and save steps, applied to CveCtaIva11. This field
            ' and the next two are optional in the template but receive the same help id.
            Dim templateFieldIva11 As New CLS_Template_Fields
            templateFieldIva11.FieldName = "CveCtaIva11"
            templateFieldIva11.SectionType = "E"
            templateFieldIva11.TemplateId = bookInfo.TemplateId
            templateFields = CLS_Template_Fields.FindBy(templateFieldIva11)

            If Not templateFields Is Nothing AndAlso templateFields.Count > 0 Then
                templateFieldIva11 = templateFields(0)
                templateFieldIva11.HelpId = helpId
                templateFieldIva11.Save()
            End If

            Dim templateFieldIva0 As New CLS_Template_Fields
            templateFieldIva0.FieldName = "CveCtaIva0"
            templateFieldIva0.SectionType = "E"
            templateFieldIva0.TemplateId = bookInfo.TemplateId
            templateFields = CLS_Template_Fields.FindBy(templateFieldIva0)

            If Not templateFields Is Nothing AndAlso templateFields.Count > 0 Then
                templateFieldIva0 = templateFields(0)
                templateFieldIva0.HelpId = helpId
                templateFieldIva0.Save()
            End If


            Dim templateFieldIvaExcento As New CLS_Template_Fields
            ' This must match the template's FieldName spelling "CveCtaIvaExento" exactly. The
            ' spelling in the variable name does not affect the lookup.
            templateFieldIvaExcento.FieldName = "CveCtaIvaExento"
            templateFieldIvaExcento.SectionType = "E"
            templateFieldIvaExcento.TemplateId = bookInfo.TemplateId
            templateFields = CLS_Template_Fields.FindBy(templateFieldIvaExcento)

            If Not templateFields Is Nothing AndAlso templateFields.Count > 0 Then
                templateFieldIvaExcento = templateFields(0)
                templateFieldIvaExcento.HelpId = helpId
                templateFieldIvaExcento.Save()
            End If

        Catch ex As Exception
            ' Rethrows the caught exception to the caller without wrapping it in a new one.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Does one of two things. If no header record exists, it creates one with default values. If
    ''' one does exist, it only normalizes flags and fills an empty CveCtaAjuste. A missing
    ''' HeaderTable makes the method do nothing at all.
    ''' </summary>
    Public Sub InsertaRegistrosDefault()
        Try
            ' Loads the book's header rows that match "num_doc > 0". A zero row count means no
            ' such record is stored yet.
            Dim configGralDS As New CLS_BookDataset(BookName, "num_doc > 0")
            If Not configGralDS.HeaderTable Is Nothing Then
                If configGralDS.HeaderTable.Rows.Count = 0 Then
                    'Insertamos los registros default
                    Dim rwCfg As DataRow = configGralDS.HeaderTable.NewRow

                    ' The keys used here must be FieldName values from GetTemplateFieldCollection,
                    ' spelled identically. Template columns not assigned here keep whatever the
                    ' new DataRow gives them by default.
                    rwCfg("CveCtaMayorClientes") = "1140000000"
                    rwCfg("CveCtaMayorProdcts") = "4140000000"
                    rwCfg("CveCtaDescuento") = "4240000001"
                    rwCfg("CveCtaIva16") = "2140000001"
                    rwCfg("CveCtaPropinaFront") = "2130000001"
                    rwCfg("CveCtaIngresoPolizaApertura") = "4340000001"
                    rwCfg("CveCtaPagoPolizaApertura") = "1150000001"
                    ' This matches the DefaultValue declared for the field, so a seeded record
                    ' starts with the filter turned off.
                    rwCfg("FiltraFacturasAPolizas") = "N"
                    rwCfg("CveFiltroFacturasAPolizas") = "CXC"

                    '20190108
                    rwCfg("CveCtaAjuste") = "6300000002"


                    ' The row has to be added to the table before Update. A row created with
                    ' NewRow and never added would not be written.
                    configGralDS.HeaderTable.Rows.Add(rwCfg)
                    configGralDS.Update()
                Else
                    ' Only the first row is examined and changed. Any other rows matching the
                    ' filter are left as they are.
                    Dim sPantallaDOS As String = configGralDS.HeaderTable.Rows(0).Item("lFuncionamientoPantallaDOS").ToString.Trim
                    ' Any value other than "N" becomes "S". For example, "" becomes "S" and "x"
                    ' becomes "S", while "N" stays "N". A value that is already "S" is rewritten
                    ' as "S", and Update still runs.
                    If sPantallaDOS <> "N" Then
                        configGralDS.HeaderTable.Rows(0).Item("lFuncionamientoPantallaDOS") = "S"
                        ' Update runs right after each change, so the else branch can write to the
                        ' database up to three times in one call.
                        configGralDS.Update()
                    End If

                    Dim sValidaUsuariosConectados As String = configGralDS.HeaderTable.Rows(0).Item("lValidarUsuariosConectados").ToString.Trim
                    If sValidaUsuariosConectados <> "N" Then
                        configGralDS.HeaderTable.Rows(0).Item("lValidarUsuariosConectados") = "S"
                        configGralDS.Update()
                    End If

                    'Codigo  para Cuadrar polizas automaticamente
                    Dim sCveCtaAjuste As String = configGralDS.HeaderTable.Rows(0).Item("CveCtaAjuste").ToString.Trim
                    ' The value is trimmed before the test. A DBNull reads as "" through ToString,
                    ' so both a null column and one holding only spaces count as empty and get the
                    ' default key.
                    If String.IsNullOrEmpty(sCveCtaAjuste) Then
                        configGralDS.HeaderTable.Rows(0).Item("CveCtaAjuste") = "6300000002"
                        configGralDS.Update()
                    End If

                End If
            End If
        Catch ex As Exception
            ' Rethrows whatever the dataset calls raised, leaving any changes already saved by
            ' earlier Update calls in place.
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Returns the record's id. A new record gets the id that Insert reports, and an existing
    ''' record gets its unchanged Id. A Nothing argument never returns; it raises an exception.
    ''' </summary>
    Public Overloads Function Save(EntityObject As CLS_GeneralConfigInfo) As Integer
        ' m_ConfigGralDAL is used here, so a value set through ConnectionString on this object
        ' also applies to this method.
        Dim configGralDAL As CLS_ConfigGralDAL = Me.m_ConfigGralDAL
        ' Stays 0 only on paths that throw, because both branches below assign it before the
        ' Return.
        Dim configGralId As Integer = 0

        Try
            If EntityObject IsNot Nothing Then
                With EntityObject
                    ' An Id of 0 marks an entity that has not been stored yet. Any other value is
                    ' treated as an existing record and is updated in place.
                    If .Id = 0 Then
                        configGralId = configGralDAL.Insert(EntityObject)
                    Else
                        configGralDAL.Update(EntityObject)
                        ' Update returns no id here, so the entity's own Id is passed back
                        ' unchanged.
                        configGralId = .Id
                    End If
                End With

                Return configGralId
            Else
                ' This exception is caught by the Catch below. The caller actually receives
                ' "CLS_ConfigGralBAL.Save: No recibí el parámetro correcto para guardar los
                ' datos."
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            End If

        Catch ex As Exception
            ' Every failure, including those raised by the DAL, gets this prefix before it is
            ' logged and rethrown.
            Dim sMsgEx As String = String.Format("CLS_ConfigGralBAL.Save: {0}", ex.Message)
            Console.WriteLine(sMsgEx)
            ' The new exception carries only the combined message. The original exception is not
            ' attached as InnerException, so its type and stack trace do not reach the caller.
            Throw New Exception(sMsgEx)
        End Try

    End Function


End Class
End Namespace
