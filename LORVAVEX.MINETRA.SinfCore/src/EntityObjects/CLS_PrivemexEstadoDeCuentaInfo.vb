' Models one account statement as a header with opening and closing balances plus a list of
' movement lines, and names the column that each value pairs with. FieldName holds the header
' column names, and its nested Details class holds the movement column names. These match the
' properties of the outer class and of CLS_Movimientos_Info. Balances and movement amounts are
' Double, dates are Date, and the rest is text.
Namespace EntityObjects
Public Class CLS_PrivemexEstadoDeCuentaInfo
    Public Class FieldName
        ''' <summary>
        ''' The header Id pairs with "NUM_DOC" and the movement Id with "idDet"; every other
        ''' constant repeats its property name.
        ''' </summary>
        Public Const Id As String = "NUM_DOC"
        Public Const Cabecera1 = "Cabecera1"
        Public Const Cabecera2 = "Cabecera2"
        Public Const ClaveBanco = "ClaveBanco"
        Public Const Fecha = "Fecha"
        Public Const Secuencia = "Secuencia"
        Public Const ReferRelacionada = "ReferRelacionada"
        Public Const NumeroContrato = "NumeroContrato"
        Public Const CLABE = "CLABE"
        Public Const MesEmision = "MesEmision"
        Public Const NumeroSecuencia = "NumeroSecuencia"
        ''' <summary>
        ''' Opening-balance columns (SalIni...) and closing-balance columns (SalFin...) each carry a
        ''' type, a date, a currency and an amount.
        ''' </summary>
        Public Const SalIniTipo = "SalIniTipo"
        Public Const SalIniFecha = "SalIniFecha"
        Public Const SalIniMoneda = "SalIniMoneda"
        Public Const SaldoInicial = "SaldoInicial"
        Public Const SalFinTipo = "SalFinTipo"
        Public Const SalFinFecha = "SalFinFecha"
        Public Const SalFinMoneda = "SalFinMoneda"
        Public Const SaldoFinal = "SaldoFinal"
        Public Class Details
            Public Const Id = "idDet"
            Public Const MovtoFecha = "MovtoFecha"
            Public Const MovtoTipo = "MovtoTipo"
            Public Const MovtoImporte = "MovtoImporte"
            Public Const MovtoTipoOper = "MovtoTipoOper"
            Public Const MovtoReferTrans = "MovtoReferTrans"
            Public Const MovtoInforAdic = "MovtoInforAdic"
            Public Const MovtoClaveOper = "MovtoClaveOper"
            Public Const MovtoReferOper = "MovtoReferOper"
            Public Const ClienteOrdenante = "ClienteOrdenante"
        End Class
    End Class
    ''' <summary>
    ''' One movement line, with the same fields as FieldName.Details, each holding the value for the
    ''' matching column.
    ''' </summary>
    Public Class CLS_Movimientos_Info
        Public Property Id As Integer
        Public Property MovtoFecha As Date
        Public Property MovtoTipo As String
        Public Property MovtoImporte As Double
        Public Property MovtoTipoOper As String
        Public Property MovtoReferTrans As String
        Public Property MovtoInforAdic As String
        Public Property MovtoClaveOper As String
        Public Property MovtoReferOper As String
        Public Property ClienteOrdenante As String
    End Class
    Public Property Id As Integer
    Public Property Cabecera1 As String
    Public Property Cabecera2 As String
    Public Property ClaveBanco As String
    Public Property Fecha As Date
    Public Property Secuencia As Integer
    Public Property ReferRelacionada As String
    Public Property NumeroContrato As String
    Public Property CLABE As String
    Public Property MesEmision As Integer
    Public Property NumeroSecuencia As Integer
    Public Property SalIniTipo As String
    Public Property SalIniFecha As Date
    Public Property SalIniMoneda As String
    Public Property SaldoInicial As Double
    Public Property SalFinTipo As String
    Public Property SalFinFecha As Date
    Public Property SalFinMoneda As String
    Public Property SaldoFinal As Double
    ''' <summary>
    ''' Not initialised, so it is Nothing on a new instance; a list must be assigned before
    ''' movements can be added.
    ''' </summary>
    Public Property Movimientos As List(Of CLS_Movimientos_Info)
End Class
End Namespace
