' Stand-in: books of the CHK_SINF/CHK_CXP installers and a report wrapper that no copy of the program holds, written from their
' callers (CLS_ChkSINFbal, CLS_ChkCxP_BAL, SinfCore's cheque classes for the PO14 fields, 002 frmChequesEmision02/03).
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer

    ''' <summary>Journal lines of the WSHE interfaces (front, food and beverage, receivables, payroll, stores).</summary>
    Public MustInherit Class CLS_sinfPolizaWSHEbase
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property FieldList As String() = {"FechaPoliza:FECHA:10", "CveCtaContable:TEXTO:30", "CveDepartamento:TEXTO:20",
            "Concepto:TEXTO:200", "Referencia:TEXTO:50", "Cargo:NUMERICO:18", "Abono:NUMERICO:18", "Archivo:TEXTO:250"}
        ''' <summary>The book of that name (header/detail tables named when given) with these fields.</summary>
        Protected Function BookStruct(ByVal AssemblyName As String, ByVal name As String, ByVal header As String, ByVal detail As String) As CLS_BookStructure
            Dim s = GetBookStructure(AssemblyName)
            s.Book.Name = name : s.Book.Description = name : s.Template.Description = name
            s.Book.HeaderTableName = If(header, "").Trim : s.Book.DetailTableName = If(detail, "").Trim
            Return s
        End Function
    End Class

    Public Class CLS_sinfPolizaDiariaFrontBAL
        Inherits CLS_sinfPolizaWSHEbase
        Protected Overrides ReadOnly Property Book As String = "sinfPolizaDiariaFront"
    End Class
    Public Class CLS_sinfPolizaDiariaAYBbal
        Inherits CLS_sinfPolizaWSHEbase
        Protected Overrides ReadOnly Property Book As String = "sinfPolizaDiariaAYB"
    End Class
    Public Class CLS_sinfPolizaCxCFrontBAL
        Inherits CLS_sinfPolizaWSHEbase
        Protected Overrides ReadOnly Property Book As String = "sinfPolizaCxCFront"
    End Class
    Public Class CLS_sinfPolizaCxCAYBbal
        Inherits CLS_sinfPolizaWSHEbase
        Protected Overrides ReadOnly Property Book As String = "sinfPolizaCxCAYB"
    End Class
    Public Class CLS_sinfPolizaNominaBAL
        Inherits CLS_sinfPolizaWSHEbase
        Protected Overrides ReadOnly Property Book As String = "sinfPolizaNomina"
    End Class
    Public Class CLS_sinfPolizaAlmacenesBAL
        Inherits CLS_sinfPolizaWSHEbase
        Protected Overrides ReadOnly Property Book As String = "sinfPolizaAlmacenes"
        Public Overloads Function GetBookStructure(ByVal AssemblyName As String, ByVal BookName As String, ByVal HeaderTable As String, ByVal DetailTable As String) As CLS_BookStructure
            Return BookStruct(AssemblyName, BookName, HeaderTable, DetailTable)
        End Function
    End Class

    ''' <summary>Journal lines of a cheque (cxpDB00pt18 folio in Folio14): the fields CLS_GeneracChequesBAL writes and CLS_ImprimeContabilizChequeDAL reads.</summary>
    Public Class CLS_DB00po14BAL
        Inherits CLS_SinfBookBase
        Protected Overrides ReadOnly Property Book As String = "cxpDB00po14"
        Protected Overrides ReadOnly Property FieldList As String() = {"Folio14:NUMERICO:10", "NumPol14:NUMERICO:10", "CveBu114:TEXTO:50", "CveBu214:TEXTO:50", "NumMov14:TEXTO:20",
            "CveCon14:TEXTO:30", "DescripCuenta14:TEXTO:200", "isEditable14:TEXTO:1", "NumDep14:TEXTO:20", "CveServicio14:TEXTO:20", "SalCar14:NUMERICO:18",
            "SalCre14:NUMERICO:18", "RefMov14:TEXTO:200", "FhaMov14:FECHA:10", "FhaDoc14:FECHA:10", "ReferPoliza14:TEXTO:200", "IdSupplier:NUMERICO:10",
            "NumRes14:NUMERICO:18", "UUIDxml:TEXTO:50", "CveFlujo:TEXTO:20"}
    End Class

    ''' <summary>Yearly data books of the financial statements (R, P, H by company), sharing the template of SubirDatosPHR.</summary>
    Public Class CLS_BookDatosPHRbal
        Public Function GetBookStructure(ByVal AssemblyName As String, ByVal TemplateId As Integer, ByVal Tipo As String, ByVal Empresa As String, ByVal Anio As Integer) As CLS_BookStructure
            Dim name = String.Format("SubirDatosPHR_{0}_{1}_{2}", Tipo, Empresa, Anio)
            Dim info As New CLS_BookInfo With {.Name = name, .Description = name, .TemplateId = TemplateId, .ModuleName = AssemblyName,
                .LastUser = If(PROCNASA.GLOBAL.gUsuario Is Nothing, "", PROCNASA.GLOBAL.gUsuario.Login)}
            Return New CLS_BookStructure(AssemblyName, info, name, Nothing)
        End Function
    End Class

    ''' <summary>Account types (eTiposDeCuenta): keeps the first row of each CveTipoCuenta.</summary>
    Public Class CLS_eCuentaContableBAL
        Public Sub VerifyCuentasContables()
            Dim t = HeaderTable("eTiposDeCuenta")
            Exec("", String.Format("DELETE FROM [{0}] WHERE NUM_DOC > 0 AND EXISTS (SELECT 1 FROM [{0}] d WHERE d.NUM_DOC > 0 AND d.CveTipoCuenta = [{0}].CveTipoCuenta AND d.NUM_DOC < [{0}].NUM_DOC)", t))
        End Sub
    End Class

End Namespace

''' <summary>Cache wrapper of the daily balances report that Sinf's cheque form keeps as a component (only created there).</summary>
Public Class CachedsinfSaldosDiarios01
    Inherits System.ComponentModel.Component
End Class
