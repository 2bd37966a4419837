' Ensures an accounting system exists for a code such as CxC, CxP or SINF and returns its Id.
' GetOrCreateSistemaContable first resolves the account catalog config and the department catalog
' config by code. Each config is inserted only when no record with a positive Id is found. It then
' obtains the PolizaCxC capture config and the account-department relation book. If a system with
' the code already exists, only its trial balance report Id is refreshed before saving; otherwise
' a new record is built from the catalog, book and report Ids and saved.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Public Class CLS_SistemaContableBAL
#Region " Constants "
    Public Const CatalogoCuentas As String = "CatalogoCuentas"
    Public Const CatalogoDeptos As String = "CatalogoDeptos"
#End Region
#Region " Methods "
    ''' <summary>
    ''' Returns the existing system's Id, or for a new system the value returned by
    ''' sistContBal.Save. The catalog, capture and report steps run before the existence check, so
    ''' they may create records even when the system already exists.
    ''' </summary>
    Public Function GetOrCreateSistemaContable(ByVal AccountSystemCode As String) As Integer
        Dim Book As CLS_Book = New CLS_Book()
        Dim ret As Integer = 0
        Dim CatalogoCode As String = "eCuentaContable"
        Dim CatalogoDAL As CLS_CatalogoConfigDAL = New CLS_CatalogoConfigDAL()
        Dim CatalogoConfig As CLS_CatalogoConfigInfo = CatalogoDAL.GetEntityObject(CatalogoCode)
        ' A config counts as existing only if it was found and its Id is positive; an Id of 0 or
        ' below falls through and a new config row is inserted.
        If Not CatalogoConfig Is Nothing AndAlso Not CatalogoConfig.Id <= 0 Then
            ret = CatalogoConfig.Id()
        Else
            Dim id As Integer = Book.GetId(CatalogoCode)
            Dim CuentaContableBAL As CLS_CuentaContableBAL = New CLS_CuentaContableBAL()
            Dim treeconfig As CLS_BookTreeStructCfgInfo = CuentaContableBAL.GetOrCreateCuentaContableTreeConfig()
            CatalogoConfig = New CLS_CatalogoConfigInfo()
            With CatalogoConfig
                .Code = CatalogoCode
                .Description = "Catalogo de cuentas contables"
                .IdCatalog = id
                .IdTreeConfig = treeconfig.Id()
                .Name = "Cuentas Contables"
            End With
            ' ret takes the Id returned by Insert and is later stored as IdCatalogoCuentas.
            ret = CatalogoDAL.Insert(CatalogoConfig)
        End If

        Dim CatalogoDeptosCode As String = "eDepartamentoContable"
        Dim _CatalogoDAL As CLS_CatalogoConfigDAL = New CLS_CatalogoConfigDAL()
        Dim CatalogoDeptosConfig As CLS_CatalogoConfigInfo = _CatalogoDAL.GetEntityObject(CatalogoDeptosCode)
        Dim IdCatalogoDeptos As Integer = 0
        If Not CatalogoDeptosConfig Is Nothing AndAlso Not CatalogoDeptosConfig.Id <= 0 Then
            IdCatalogoDeptos = CatalogoDeptosConfig.Id
        Else
            ' The department book is bound to the eCuentaContable template and flagged for module
            ' use, then saved before it is linked to the account structure for AccountSystemCode.
            Dim DeptosBook As CLS_BookInfo = Book.GetBook(CatalogoDeptosCode)
            Dim bookTemp As New CLS_Template("eCuentaContable")
            DeptosBook.TemplateId = bookTemp.Id
            DeptosBook.IsForModule = True
            Book.Save(DeptosBook)
            Dim RelCuentaDepto As CLS_BookStructure = New CLS_CuentaContableBAL().GetBookStructure(AccountSystemCode)
            RelCuentaDepto.Book = DeptosBook
            Dim EnableForModule As Boolean
            ' Verification runs only after RelCuentaDepto.Book has been replaced by the saved
            ' department book.
            Book.VerifyBookStruct(RelCuentaDepto, EnableForModule)
            Dim DeptoBAL As CLS_DepartamentoBAL = New CLS_DepartamentoBAL()
            Dim deptoconfig As CLS_BookTreeStructCfgInfo = DeptoBAL.GetOrCreateDeptoContableTreeConfig()

            CatalogoDeptosConfig = New CLS_CatalogoConfigInfo()
            With CatalogoDeptosConfig
                .Code = CatalogoDeptosCode
                .Description = "Catalogo de Departamentos contables"
                ' IdCatalog takes the department book's own Id, whereas the account catalog takes
                ' the value of Book.GetId for its code.
                .IdCatalog = DeptosBook.Id
                .IdTreeConfig = deptoconfig.Id
                .Name = "Departamentos Contables"
            End With
            IdCatalogoDeptos = _CatalogoDAL.Insert(CatalogoDeptosConfig)
        End If

        Dim PolizasBal As CLS_PolizaBAL = New CLS_PolizaBAL("ePoliza")
        ' The capture config is always requested under PolizaCxC, whatever AccountSystemCode is;
        ' its Id is used only when a new system is built.
        Dim capture As CLS_PolicyConfigInfo = PolizasBal.GetOrCreateCapturaPoliza("PolizaCxC")
        Dim relDeptoCta As Integer = 0
        Dim book2 As CLS_BookInfo = New CLS_Book().GetBook("eRelCuentaDepto")
        relDeptoCta = book2.Id

        Dim strDes As String = ""
        Dim strName As String = ""
        ' Codes other than CxC, CxP and SINF leave strDes and strName empty; for example "CxP"
        ' gives the description Sistema de Cuentas por Pagar and the name Cuentas x Pagar.
        Select Case AccountSystemCode
            Case "CxC"
                strDes = "Sistema de Cuentas por Cobrar"
                strName = "Cuentas x Cobrar"
            Case "CxP"
                strDes = "Sistema de Cuentas por Pagar"
                strName = "Cuentas x Pagar"
            Case "SINF"
                strDes = "Sistema de SINF"
                strName = "SINF"
        End Select

        Dim SaldoBal As CLS_SaldoBAL = New CLS_SaldoBAL()
        Dim sistContBal As CLS_AccountingSystemBAL = New CLS_AccountingSystemBAL
        Dim AccSystemInfo As CLS_AccountingSystemInfo = sistContBal.GetEntityObjects(AccountSystemCode)
        ' For an existing system only the trial balance report Id is reassigned and saved;
        ' catalog, book and other report Ids keep their stored values.
        If Not AccSystemInfo Is Nothing AndAlso Not AccSystemInfo.Id <= 0 Then
            With AccSystemInfo

                .IdBalanzaComprobacion = SaldoBal.GetOrCreateBalanzaComprobacionReport("cxcBalanzaDeComprobacion", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA").Id
            End With
            sistContBal.Save(AccSystemInfo)
            Return AccSystemInfo.Id
        Else
            Dim Report As CLS_BasicSINFReportBAL = New CLS_BasicSINFReportBAL()

            Dim bookpoliza As Integer = Book.GetId("ePoliza")
            Dim booksaldo As Integer = Book.GetId("eSaldo")
            Dim CuentaBal As CLS_CuentaContableBAL = New CLS_CuentaContableBAL()

            ' This poliza BAL is keyed by AccountSystemCode, unlike PolizasBal above, which is
            ' keyed by ePoliza; it builds both poliza-by-date reports.
            Dim PolizasBalance As CLS_PolizaBAL = New CLS_PolizaBAL(AccountSystemCode)
            AccSystemInfo = New CLS_AccountingSystemInfo()
            With AccSystemInfo
                .BookRelacionCuentaDepto = relDeptoCta
                .Clave = AccountSystemCode
                .Descripcion = strDes
                .IdAuxAnual = CuentaBal.GetOrCreateAuxiliarAnualReport("cxcAuxiliarDeCuentasAnual", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA").Id
                .IdAuxMensual = CuentaBal.GetOrCreateAuxiliarMensualReport("cxcAuxiliarDeCuentas", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA").Id
                .IdBalanzaComprobacion = SaldoBal.GetOrCreateBalanzaComprobacionReport("cxcBalanzaDeComprobacion", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "ESALDO", "EPOLIZA").Id
                .IdBookPolizas = bookpoliza
                .IdBookSaldos = booksaldo
                .IdCapturaContable = capture.Id
                .IdCatalogoCuentas = ret
                .IdCatalogoDeptos = IdCatalogoDeptos
                .IdPolizasPorFecha = PolizasBalance.GetOrCreatePolizasPorFechaReport("cxcPolizasxFecha", "EPOLIZA", "ECUENTACONTABLE", "EDEPARTAMENTOCONTABLE", "EPOLIZA", "ECLAVEBUSQUEDA").Id
                ' This line must follow the previous assignment, because the summary report is
                ' created from the IdPolizasPorFecha value set just before.
                .IdPolizasXFechaResumen = PolizasBalance.GetOrCreatePolizasPorFechaResumidoReport("cxcPolizasXFechaResumen", .IdPolizasPorFecha).Id
                .Nombre = strName
            End With
            ' The Id returned by Save is written back onto the new object before it is returned.
            AccSystemInfo.Id = sistContBal.Save(AccSystemInfo)
            Return AccSystemInfo.Id
        End If
    End Function
#End Region
End Class
