' Looks up or sets up the accounting-system record for a system code and returns its id. One
' method runs the steps in order. It first makes sure the account catalog config and the
' department catalog config exist, and gets the policy capture config and the account-department
' relation book. It then either refreshes the balance report on an existing accounting-system
' record, or builds and saves a new record with every catalog, book and report id gathered before.
' Each step reads or writes the shared eBook catalog, book and report configuration through the
' eBook business and data classes.
Imports ContaNetCore
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Data
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

Namespace BusinessLayer
''' <summary>
''' Keeps no state besides two public constants, so all the work and ordering lives inside
''' GetOrCreateSistemaContable.
''' </summary>
Public Class CLS_SistemaContableBAL

#Region "Declaraciones"

    ''' <summary>
    ''' Public catalog names; GetOrCreateSistemaContable looks its catalogs up by the codes
    ''' eCuentaContable and eDepartamentoContable, not by these constants.
    ''' </summary>
    Public Const CatalogoCuentas As String = "CatalogoCuentas"
    Public Const CatalogoDeptos As String = "CatalogoDeptos"

#End Region

#Region "Negocios"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Obtiene el sistema contable específico o lo crea
    ''' </summary>
    ''' <returns>Id del sistema contable</returns>
    Public Function GetOrCreateSistemaContable(ByVal AccountSystemCode As String) As Integer
        ' Never assigned, so it still holds its default False when it is handed to
        ' VerifyBookStruct for the department book.
        Dim Pginado As Boolean
        Dim ebook As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
        Dim IdCatalogoCuentas As Integer = 0
        Dim code As String = "eCuentaContable"
        Dim ctaConfDal As New CoreFoundation.eBook.DataLayer.InternalBooks.CLS_CatalogoConfigDAL
        ' A config found with Id of zero or less leaves IdCatalogoCuentas at 0; only a config that
        ' is not found at all leads to creating one.
        Dim ctaConfEO As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_CatalogoConfigInfo = ctaConfDal.GetEntityObject(code)
        If ctaConfEO IsNot Nothing Then
            If ctaConfEO.Id > 0 Then
                IdCatalogoCuentas = ctaConfEO.Id
            End If
        Else
            Dim idCatalog As Integer
            Dim treeConfig As eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo
            ' The new config points at the existing eCuentaContable book id and at the account
            ' tree config, which is fetched or created first because its Id is stored on the
            ' config.
            idCatalog = ebook.GetId(code)
            treeConfig = (New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL).GetOrCreateCuentaContableTreeConfig()
            ctaConfEO = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_CatalogoConfigInfo()
            ctaConfEO.Code = code
            ctaConfEO.Description = "Catalogo de cuentas contables"
            ctaConfEO.IdCatalog = idCatalog
            ctaConfEO.IdTreeConfig = treeConfig.Id
            ctaConfEO.Name = "Cuentas Contables"
            ' The value returned by Insert is taken as the config id, and a newly built accounting
            ' system later stores it as IdCatalogoCuentas.
            IdCatalogoCuentas = ctaConfDal.Insert(ctaConfEO)
        End If

        Dim IdCatalogoDeptos As Integer = 0
        Dim code2 As String = "eDepartamentoContable"
        Dim ctaConfDal2 As New CoreFoundation.eBook.DataLayer.InternalBooks.CLS_CatalogoConfigDAL
        ' Same lookup as for accounts, keyed by eDepartamentoContable; a config found with Id of
        ' zero or less yields 0.
        Dim ctaConfEO2 As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_CatalogoConfigInfo = ctaConfDal2.GetEntityObject(code2)
        If ctaConfEO2 IsNot Nothing Then
            If ctaConfEO2.Id > 0 Then
                IdCatalogoDeptos = ctaConfEO2.Id
            End If
        Else
            Dim bookDeptoContable As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            Dim template As CoreFoundation.eBook.BusinessLayer.CLS_Template
            Dim bookStruct As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            ' Before its config is inserted, the department book is given the template of
            ' eCuentaContable, marked for module use and saved.
            bookDeptoContable = ebook.GetBook(code2)
            template = New CoreFoundation.eBook.BusinessLayer.CLS_Template("eCuentaContable")
            bookDeptoContable.TemplateId = template.Id
            bookDeptoContable.IsForModule = True
            ebook.Save(bookDeptoContable)
            ' The structure is built for the requested AccountSystemCode by the account business
            ' class, then tied to the saved department book before VerifyBookStruct is called.
            bookStruct = (New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL).GetBookStructure(AccountSystemCode)
            bookStruct.Book = bookDeptoContable
            'Se manda grabar bookStruct
            ebook.VerifyBookStruct(bookStruct, Pginado)
            Dim treeConfig As eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo
            treeConfig = (New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_DepartamentoBAL).GetOrCreateDeptoContableTreeConfig()

            ctaConfEO2 = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_CatalogoConfigInfo()
            ctaConfEO2.Code = code2
            ctaConfEO2.Description = "Catalogo de Departamentos contables"
            ' Here IdCatalog is the Id of the department book object after the save above, not an
            ' id looked up by code as for accounts.
            ctaConfEO2.IdCatalog = bookDeptoContable.Id
            ctaConfEO2.IdTreeConfig = treeConfig.Id
            ctaConfEO2.Name = "Departamentos Contables"
            IdCatalogoDeptos = ctaConfDal2.Insert(ctaConfEO2)
        End If

        ' The capture config is requested under PolizaCxC through a policy class built with
        ' ePoliza, whatever AccountSystemCode is passed.
        Dim BusinessSingle As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL("ePoliza")
        Dim capturaPolizas As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo = BusinessSingle.GetOrCreateCapturaPoliza("PolizaCxC")

        'Relacion BookCuenta_Depto
        Dim bookRlCtaDepto As Integer = 0
        ' Only the Id of the eRelCuentaDepto book is kept; it fills BookRelacionCuentaDepto when a
        ' new accounting system is built.
        bookRlCtaDepto = (New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetBook("eRelCuentaDepto").Id

        Dim nameSC As String = ""
        Dim nameReportes As String = ""
        ' Maps the three known codes to display names. For example, CxP gives Descripcion "Sistema
        ' de Cuentas por Pagar" and Nombre "Cuentas x Pagar", while any other code leaves both as
        ' empty strings.
        Select Case AccountSystemCode
            Case "CxC"
                nameSC = "Sistema de Cuentas por Cobrar"
                nameReportes = "Cuentas x Cobrar"
            Case "CxP"
                nameSC = "Sistema de Cuentas por Pagar"
                nameReportes = "Cuentas x Pagar"
            Case "SINF"
                nameSC = "Sistema de SINF"
                nameReportes = "SINF"
        End Select

        Dim balanzabs As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SaldoBAL
        Dim scBS As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AccountingSystemBAL
        ' A record already saved under this code (Id above zero) only has its balance report id
        ' refreshed and saved, and its existing Id is returned. The catalog, capture and relation
        ' ids gathered above are not written to it.
        Dim scEO = scBS.GetEntityObjects(AccountSystemCode)
        If scEO IsNot Nothing _
            AndAlso scEO.Id > 0 Then
            ' The report codes are the same cxc names for every AccountSystemCode; the account,
            ' department, balance and policy books are passed in that order.
            scEO.IdBalanzaComprobacion = balanzabs.GetOrCreateBalanzaComprobacionReport("cxcBalanzaDeComprobacion", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA").Id
            scBS.Save(scEO)
            Return scEO.Id
        Else
            Dim basicrpts As New CLS_BasicSINFReportBAL
            'Auxiliares y Polizas
            Dim bookPolizas As Integer = ebook.GetId("ePoliza")
            Dim bookSaldos As Integer = ebook.GetId("eSaldo")
            Dim ctaBS As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
            ' This policy class is built with AccountSystemCode, unlike the ePoliza one used for
            ' the capture config.
            Dim polBS As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL(AccountSystemCode)
            scEO = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo
            With scEO
                'Books
                .BookRelacionCuentaDepto = bookRlCtaDepto
                .Clave = AccountSystemCode
                .Descripcion = nameSC
                'Auxiliares y Polizas
                .IdAuxAnual = ctaBS.GetOrCreateAuxiliarAnualReport("cxcAuxiliarDeCuentasAnual", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA").Id
                .IdAuxMensual = ctaBS.GetOrCreateAuxiliarMensualReport("cxcAuxiliarDeCuentas", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA").Id
                .IdBalanzaComprobacion = balanzabs.GetOrCreateBalanzaComprobacionReport("cxcBalanzaDeComprobacion", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA").Id
                .IdBookPolizas = bookPolizas
                .IdBookSaldos = bookSaldos
                .IdCapturaContable = capturaPolizas.Id
                .IdCatalogoCuentas = IdCatalogoCuentas
                .IdCatalogoDeptos = IdCatalogoDeptos
                ' Must be set before the next line, which reads .IdPolizasPorFecha to build the
                ' summary report on top of the detailed one.
                .IdPolizasPorFecha = polBS.GetOrCreatePolizasPorFechaReport("cxcPolizasxFecha", "EPOLIZA", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "EPOLIZA", "ECLAVEBUSQUEDA").Id
                .IdPolizasXFechaResumen = polBS.GetOrCreatePolizasPorFechaResumidoReport("cxcPolizasXFechaResumen", .IdPolizasPorFecha).Id
                .Nombre = nameReportes
            End With
            ' The id returned by Save becomes the record's Id and the function result.
            scEO.Id = scBS.Save(scEO)
            Return scEO.Id
        End If

    End Function

#End Region

End Class
End Namespace
