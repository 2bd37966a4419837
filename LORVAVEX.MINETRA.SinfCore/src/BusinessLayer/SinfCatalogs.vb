' Stand-in: SinfCore catalogue books that no copy holds, written from the installer CLS_ChkSINFbal and the books' DALs and Info classes.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace BusinessLayer

    ''' <summary>A catalogue book whose text fields are the constants of an Info class's FieldNames (num_doc left out).</summary>
    Public MustInherit Class CLS_SinfCatalogBAL
        Inherits CLS_BookCatalogBAL
        ''' <summary>
        ''' The type whose constant fields list the book's column names, which Fields reads by
        ''' reflection.
        ''' </summary>
        Private ReadOnly names As Type
        Protected Sub New(ByVal bookName As String, ByVal fieldNames As Type)
            MyBase.New(bookName)
            names = fieldNames
        End Sub
        ''' <summary>
        ''' Fields reads the value of each public field of the names type, drops num_doc in any
        ''' letter case, and makes every other name a TEXTO field of length 100. For example,
        ''' constants "CveMes", "NUM_DOC" and "Mes" give two fields, CveMes and Mes.
        ''' </summary>
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            Return Coll(names.GetFields().Select(Function(f) CStr(f.GetValue(Nothing))).Where(Function(n) Not n.Equals("num_doc", StringComparison.OrdinalIgnoreCase)).Select(Function(n) Fld(n, "TEXTO", 100)).ToArray())
        End Function
    End Class

    Public Class CLS_FormulasTempoBAL
        Inherits CLS_SinfCatalogBAL
        Public Sub New()
            MyBase.New(CLS_ConfigFormulasTempoDAL.BookName, GetType(CLS_ConfigFormulasTempoInfo.FieldNames))
        End Sub
        ''' <summary>One row a month (CveMes 01-12 with its name).</summary>
        Protected Overrides Function DefaultRows() As Object()()
            ' Builds twelve two-value rows, one per month. The first value is the two-digit month
            ' number and the second is the es-MX month name passed through ProperCase. For
            ' example, m = 1 gives "01" and the January name with its first letter in upper case.
            Return Enumerable.Range(1, 12).Select(Function(m) New Object() {m.ToString("00"), StrConv(Globalization.CultureInfo.GetCultureInfo("es-MX").DateTimeFormat.GetMonthName(m), VbStrConv.ProperCase)}).ToArray()
        End Function
    End Class

    Public Class CLS_EmpresasBAL
        Inherits CLS_SinfCatalogBAL
        Public Sub New()
            MyBase.New(CLS_ConfigEmpresasDAL.BookName, GetType(CLS_ConfigEmpresasInfo.FieldNames))
        End Sub
    End Class

    Public Class CLS_BackOffice_ConfigBAL
        Inherits CLS_SinfCatalogBAL
        Public Sub New()
            MyBase.New(CLS_ConfigBackOffice_ConfigDAL.BookName, GetType(CLS_ConfigBackOffice_ConfigInfo.FieldNames))
        End Sub
    End Class

    Public Class CLS_CatalogoMestroBAL
        Inherits CLS_SinfCatalogBAL
        Public Sub New()
            MyBase.New(CLS_ConfigCatalogoMaestroDAL.BookName, GetType(CLS_ConfigCatalogoMaestroInfo.FieldNames))
        End Sub
    End Class

    Public Class CLS_sinfConfigPolizasWSHEbal
        Inherits CLS_SinfCatalogBAL
        Public Sub New()
            MyBase.New(CLS_sinfConfigPolizasWSHEdal.BookName, GetType(CLS_sinfConfigPolizasWSHEinfo.FieldNames))
        End Sub
    End Class

    ''' <summary>ERP account → Minetra account (and department) for journal import.</summary>
    Public Class CLS_CuentasEquivalentesBAL
        Inherits CLS_SinfCatalogBAL
        Public Sub New()
            ' The book name is given here as a literal string, not taken from a DAL constant as in
            ' the other catalogues.
            MyBase.New("eCuentasEquivalentes", GetType(CLS_CuentasEquivalentesInfo.FieldNames))
        End Sub
        ''' <summary>
        ''' Attaches the account help list to the CuentaMinetra field.
        ''' </summary>
        Public Sub AyudaCampo_CuentaNivel8()
            LinkHelp("CuentaMinetra", DefaultBooks.CLS_CuentaContableBAL.GetHelp_CuentaNivel8())
        End Sub
        ''' <summary>
        ''' Attaches the department help list to the Depto_Contable field.
        ''' </summary>
        Public Sub AyudaCampo_DepartamentoNivel8()
            LinkHelp("Depto_Contable", New DefaultBooks.CLS_DepartamentoBAL().GetHelp_DepartamentoNivel8())
        End Sub
        ''' <summary>
        ''' Looks up the subset whose code is "SubSet-" plus the book name and returns it if it is
        ''' found. Otherwise it builds one over this book with new, edit, delete and Excel allowed,
        ''' saves it, and returns it. For the book "eCuentasEquivalentes" the code is
        ''' "SubSet-eCuentasEquivalentes".
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo
            Dim bal As New InternalBooks.CLS_SubSet
            Dim s = bal.GetSubSetConfiguration("SubSet-" & BookName)
            If s IsNot Nothing Then Return s
            s = New CLS_SubsetInfo With {.Code = "SubSet-" & BookName, .Title = BookName, .SourceId = New CLS_Book().GetBookId(BookName),
                .SourceType = CLS_SubsetInfo.eSubSetSourceType.Book, .AllowNew = True, .AllowEdit = True, .AllowDelete = True, .DisplayExcelButton = True}
            ' The Id comes from Save, so the object returned matches the stored record.
            s.Id = bal.Save(s)
            Return s
        End Function
    End Class

    ''' <summary>Yearly budget by account and department (ePresupuesto: CveAnioEjer, TipoInfo, account, department, Saldo00-Saldo12), as frmImportaSINF and frmConsolidaPresupuesto fill it.</summary>
    Public Class CLS_PresupuestoBAL
        Inherits CLS_BookCatalogBAL
        Public Sub New()
            MyBase.New("ePresupuesto")
        End Sub
        Protected Overrides Function Fields() As CLS_Template_Field_Collection
            ' Six key and description fields come first, followed by the balance columns.
            Dim l As New List(Of CLS_Template_Fields) From {Fld("CveAnioEjer", "NUMERICO", 4), Fld("TipoInfo", "NUMERICO", 4), Fld("CveCtaContable", "TEXTO", 50), Fld("DescripCuenta", "TEXTO", 100),
                Fld("CveDepartamento", "TEXTO", 50), Fld("DescripDepto", "TEXTO", 100)}
            ' Range(0, 13) yields 0 to 12, so this adds 13 fields, Saldo00 to Saldo12, for 19
            ' fields in all.
            l.AddRange(Enumerable.Range(0, 13).Select(Function(m) Fld("Saldo" & m.ToString("00"), "NUMERICO", 18)))
            Return Coll(l.ToArray())
        End Function
        Public Sub AyudaCampo_CuentaNivel8()
            LinkHelp("CveCtaContable", DefaultBooks.CLS_CuentaContableBAL.GetHelp_CuentaNivel8())
        End Sub
        Public Sub AyudaCampo_DepartamentoNivel8()
            LinkHelp("CveDepartamento", New DefaultBooks.CLS_DepartamentoBAL().GetHelp_DepartamentoNivel8())
        End Sub
        Public Sub AyudaCampo_Anios()
            LinkHelp("CveAnioEjer", CLS__AniosBAL.GetHelp_Anios())
        End Sub
        Public Sub ImportacionDescripCuenta()
            ' Passes ImportDescription the local key and description fields, the source book, and
            ' that book's key and description columns.
            ImportDescription("CveCtaContable", "DescripCuenta", "eCuentaContable", "CveCtaContable", "Descripcion")
        End Sub
        Public Sub ImportacionDescripDepto()
            ImportDescription("CveDepartamento", "DescripDepto", "eDepartamentoContable", "CveCtaContable", "Descripcion")
        End Sub
    End Class

End Namespace
