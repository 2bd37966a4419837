' Runs the monthly close of account balances. It reads the trial balance for a month and year from
' CLS_SaldoDAL and keeps only the rows with activity. It then loads the "eSaldo" book rows for
' that year and the next, clears the columns for the month being closed, and posts the year's
' result through SetUtilidadPerdidaEjercicio. Next it writes each account and department's final
' balance and movement into the SaldoNN and MovMesNN columns; in December it also fills next
' year's Saldo00 and MovMes00. The account catalog must be loaded before getTipoDeCuenta is used,
' and all changes reach the database through a single Update at the end.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.ZALNOVEX.CORE.Common.CLS_CoreCommon_BPL
Imports LORVAVEX.ZALNOVEX.CORE.Common.CLS_CoreMainForm_Functions
Imports LORVAVEX.PROCNASA.Data.GeneralTables
Imports LORVAVEX.PROCNASA.Data.GeneralTables.Dictionaries
Imports LORVAVEX.PROCNASA.Data.GeneralTables.Dictionaries.CatalogoCuentas
Imports LORVAVEX.PROCNASA.Data.GeneralTables.ProgressTableDataTableAdapters

Namespace BusinessLayer
Public Class CLS_SaldoBAL

#Region "Properties"
    ''' <summary>
    ''' Backing field for ProgressTable. The constructor creates an empty table when it is Nothing.
    ''' </summary>
    Private m_ProgressTable As ProgressTableDataTable

    Public Property ProgressTable() As ProgressTableDataTable
        Get
            Return Me.m_ProgressTable
        End Get
        Set(ByVal value As ProgressTableDataTable)
            Me.m_ProgressTable = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the book that holds the saldo rows. CierreMensualSaldosIniciales opens it through
    ''' CLS_BookDataset.
    ''' </summary>
    Public Const BookName As String = "eSaldo"

    Private m_SaldoDAL As CLS_SaldoDAL

    ''' <summary>
    ''' Account catalog that getTipoDeCuenta searches. CierreMensualSaldosIniciales loads it at the
    ''' start of each close, before the reset loop calls getTipoDeCuenta.
    ''' </summary>
    Private dt_CatalogoCuentas As DataTable = Nothing

#End Region

#Region "Constructors"
    Public Sub New()
        m_SaldoDAL = New CLS_SaldoDAL
        ' The field starts as Nothing, so every new instance gets an empty progress table here.
        If Me.ProgressTable Is Nothing Then
            Me.ProgressTable = New ProgressTableDataTable
        End If
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Passes an empty result account, so SetUtilidadPerdidaEjercicio posts no year-end result even
    ''' when Mes is 12.
    ''' </summary>
    Public Function CierreMensualSaldosIniciales(ByVal Mes As Integer, ByVal Anio As Integer) As Boolean
        Return Me.CierreMensualSaldosIniciales(Mes, Anio, String.Empty)
    End Function


    Public Function CierreMensualSaldosIniciales(ByVal Mes As Integer, ByVal Anio As Integer, ByVal CuentaResultado As String) As Boolean
        Try
            Dim m_CatalogoCuentasBAL As New CLS_CuentaContableBAL
            Me.dt_CatalogoCuentas = m_CatalogoCuentasBAL.GetSimpleHelpTable

            Dim dt_Saldos As DataTable
            dt_Saldos = m_SaldoDAL.BalanzaDeComprobacion(Mes, Anio)
            ' Clone copies only the columns, so dt_Detail starts empty with the trial balance
            ' schema.
            Dim dt_Detail As DataTable = dt_Saldos.Clone
            ' Rows where all four amounts are zero are dropped. Those accounts get no new values,
            ' but the reset loop below has already zeroed their month columns.
            Dim array_Detail As DataRow() = dt_Saldos.Select("SaldoInicial <> 0 or Cargos <> 0 or Abonos <> 0 or SaldoFinal <> 0")
            If (Not array_Detail Is Nothing) AndAlso (array_Detail.Count > 0) Then
                For Each dr As DataRow In array_Detail
                    dt_Detail.ImportRow(dr)
                Next
            End If

            ' Loads TipoInfo 1 rows with NUM_DOC above zero for both Anio and Anio + 1, because a
            ' December close also writes next year's opening columns.
            Dim m_Saldos_BAL As New CLS_BookDataset(Me.BookName, String.Format("(CveAnioEjer={0} or CveAnioEjer={1}) and TipoInfo=1 and NUM_DOC>0", Anio, Anio + 1))

            Dim Campo_Saldo As String
            Dim Campo_Movimientos As String
            Dim Mes_Str As String
            ' Pads the month to two digits, so Mes 3 becomes "03" and targets Saldo03 and
            ' MovMes03, while Mes 12 stays "12".
            If Len(Mes.ToString.Trim) = 1 Then
                Mes_Str = "0" & Mes.ToString.Trim
            Else
                Mes_Str = Mes.ToString.Trim
            End If
            Campo_Saldo = "Saldo" & Mes_Str
            Campo_Movimientos = "MovMes" & Mes_Str


            'Procedimiento para resetear el saldo del mes en cierre en 0  Por si se llena accidentalmente
            For Each R As DataRow In m_Saldos_BAL.HeaderTable.Rows

                ' getTipoDeCuenta returns 0 for accounts missing from the catalog, so those rows
                ' are still reset. Only accounts whose catalog type is 8 are skipped.
                If getTipoDeCuenta(R.Item("CveCtaContable").ToString.Trim) = 8 Then
                    'No se resetean los saldos para contrar orden
                    Continue For
                End If
                'La informaciòn de ingresos y gastos se deben cerrar
                If R.Item("CveAnioEjer") = Anio Then
                    ' Zeroing first means a value written by an earlier close of this month does
                    ' not survive when the account has no activity now.
                    R.Item(Campo_Saldo) = 0
                    R.Item(Campo_Movimientos) = 0
                Else
                    'Pasar a la cuenta de resultados solo al final de ejercicio las utilidades o perdidas
                    If (Mes = 12) AndAlso R.Item("CveAnioEjer") = (Anio + 1) Then
                        ' Next year's opening columns are cleared only in a December close. In
                        ' other months, rows from Anio + 1 are left untouched.
                        R.Item("Saldo00") = 0
                        R.Item("MovMes00") = 0
                    End If
                End If
            Next
            ' Writes Saldo12 of the result account before the detail loop runs. If that account
            ' and department 50 also appear in the trial balance, the loop below then overwrites
            ' Saldo12 with that row's SaldoFinal.
            Me.SetUtilidadPerdidaEjercicio(Anio, Mes, CuentaResultado, dt_Detail, m_Saldos_BAL)

            Me.SetUtilidadPerdidaEjercicio(Anio, Mes, CuentaResultado, dt_Detail, m_Saldos_BAL)


            Dim Filtro As String

            For Each R As DataRow In dt_Detail.Rows
                Dim Cta As String = R.Item("Cuenta").ToString.Trim
                Dim Dep As String = R.Item("CveDeptoMaestro").ToString.Trim
                ' IIf turns DBNull into 0 before the value becomes a Double.
                Dim SaldoFinal As Double = IIf(IsDBNull(R.Item("SaldoFinal")), 0, R.Item("SaldoFinal"))
                Dim TipoDeCuenta As String = R.Item("TipoCuenta").ToString.Trim
                Dim Cargos As Double = IIf(IsDBNull(R.Item("CARGOS")), 0, R.Item("CARGOS"))
                Dim Abonos As Double = IIf(IsDBNull(R.Item("ABONOS")), 0, R.Item("ABONOS"))
                ' The sign of the movement depends on the account type, e.g. charges 100 and
                ' credits 30 give 70 for type 1 and -70 for type 2.
                Dim Movimientos As Double = calculaMovtosMesCierre(TipoDeCuenta, Cargos, Abonos)

                Filtro = String.Format("CveCtaContable='{0}' and CveDepartamento='{1}' and CveAnioEjer={2}", Cta, Dep, Anio)
                Dim DrSaldo() As DataRow
                DrSaldo = m_Saldos_BAL.HeaderTable.Select(Filtro)
                ' Only the first matching row is updated. When none matches, a new TipoInfo 1 row
                ' is added for the closing year.
                If (Not DrSaldo Is Nothing) AndAlso DrSaldo.Count > 0 Then
                    DrSaldo(0).Item(Campo_Saldo) = SaldoFinal
                    DrSaldo(0).Item(Campo_Movimientos) = Movimientos
                Else
                    Dim dr As DataRow
                    dr = m_Saldos_BAL.HeaderTable.NewRow
                    dr("CveAnioEjer") = Anio
                    dr("CveCtaContable") = Cta
                    dr("CveDepartamento") = Dep
                    dr("TipoInfo") = "1"
                    dr.Item(Campo_Saldo) = SaldoFinal
                    dr.Item(Campo_Movimientos) = Movimientos
                    m_Saldos_BAL.HeaderTable.Rows.Add(dr)
                End If

                ' In a December close, the final balance and movement also become next year's
                ' opening values.
                If Mes = 12 Then
                    Filtro = String.Format("CveCtaContable='{0}' and CveDepartamento='{1}' and CveAnioEjer={2}", Cta, Dep, Anio + 1)
                    Dim DrSaldo00() As DataRow
                    DrSaldo00 = m_Saldos_BAL.HeaderTable.Select(Filtro)
                    If (Not DrSaldo00 Is Nothing) AndAlso DrSaldo00.Count > 0 Then
                        DrSaldo00(0).Item("Saldo00") = SaldoFinal
                        DrSaldo00(0).Item("MovMes00") = Movimientos
                        'No abonar saldos iniciales de cuentas de resultados
                        If (TipoDeCuenta = "4") Or (TipoDeCuenta = "5") Or (TipoDeCuenta = "6") Then DrSaldo00(0).Item("Saldo00") = 0
                    Else
                        Dim dr As DataRow
                        dr = m_Saldos_BAL.HeaderTable.NewRow
                        dr("CveAnioEjer") = Anio + 1
                        dr("CveCtaContable") = Cta
                        dr("CveDepartamento") = Dep
                        dr("TipoInfo") = "1"
                        dr("Saldo00") = SaldoFinal
                        dr("MovMes00") = Movimientos

                        'No abonar saldos iniciales de cuentas de resultados
                        If (TipoDeCuenta = "4") Or (TipoDeCuenta = "5") Or (TipoDeCuenta = "6") Then dr("Saldo00") = 0
                        m_Saldos_BAL.HeaderTable.Rows.Add(dr)
                    End If
                End If
            Next

            ' Persists every change in one call. If any earlier step throws, Update is not reached
            ' and nothing is saved.
            m_Saldos_BAL.Update()
            Return True
        Catch ex As Exception
            ' Prefixes the message with the method name and keeps the original exception as
            ' InnerException.
            Dim N_Ex As New Exception(String.Format("SaldoBAL_CierreMensualSaldosIniciales: {0}", ex.Message), ex)
            Throw N_Ex
        End Try
    End Function




    ''' <summary>
    ''' Acts only when Periodo is 12 and a result account is given. Net result = type 4 total minus type 5 total minus type 6
    ''' total, summing SaldoFinal over rows with NivelSUM 8. The result goes into Saldo12 of the
    ''' result account in department 50 for this year, and into Saldo00 for next year.
    ''' </summary>
    Private Sub SetUtilidadPerdidaEjercicio(ByVal Ejercicio As Integer, ByVal Periodo As Integer, ByVal CuentaResultado As String, ByVal DtBalanza As DataTable, ByRef DsSaldos As CLS_BookDataset)
        Try

            ' The method does nothing unless the close is for December and a result account is
            ' given.
            If Periodo = 12 AndAlso Not String.IsNullOrWhiteSpace(CuentaResultado) Then
                Dim TotalVentas As Double
                Dim TotalCostoVentas As Double
                Dim TotalGastos As Double
                Dim TotalOtrosGastosOIngresos As Double
                Dim Utilidad_Perdida As Double

                Try
                    ' When no rows match, Compute returns DBNull and its conversion to Double
                    ' throws. The Catch then sets the total to 0.
                    TotalVentas = DtBalanza.Compute("SUM(SaldoFinal)", "TipoCuenta=4 and NivelSUM=8")
                Catch ex As Exception
                    TotalVentas = 0
                End Try

                Try
                    TotalVentas = DtBalanza.Compute("SUM(SaldoFinal)", "TipoCuenta=4 and NivelSUM=8")
                Catch ex As Exception
                    TotalVentas = 0
                End Try

                Try
                    TotalCostoVentas = DtBalanza.Compute("SUM(SaldoFinal)", "TipoCuenta=5 and NivelSUM=8")
                Catch ex As Exception
                    TotalCostoVentas = 0
                End Try

                Try
                    TotalGastos = DtBalanza.Compute("SUM(SaldoFinal)", "TipoCuenta=6 and NivelSUM=8")
                Catch ex As Exception
                    TotalGastos = 0
                End Try


                Try
                    TotalCostoVentas = DtBalanza.Compute("SUM(SaldoFinal)", "TipoCuenta=5 and NivelSUM=8")
                Catch ex As Exception
                    TotalCostoVentas = 0
                End Try
                Try
                    TotalGastos = DtBalanza.Compute("SUM(SaldoFinal)", "TipoCuenta=6 and NivelSUM=8")
                Catch ex As Exception
                    TotalGastos = 0
                End Try

                ' For example, sales 1000, cost of sales 600 and expenses 250 give 150. The sign
                ' of each SaldoFinal is used as stored.
                Utilidad_Perdida = TotalVentas - TotalCostoVentas - TotalGastos
                'Cuenta de Resultados ...
                Dim Filtro() As String = {CuentaResultado, "50", Ejercicio}
                Dim Filtro_Str As String = String.Format("CveCtaContable='{0}' and CveDepartamento='{1}' and CveAnioEjer={2}", Filtro)
                Dim DrSaldo() As DataRow
                DrSaldo = DsSaldos.HeaderTable.Select(Filtro_Str)
                If (Not DrSaldo Is Nothing) AndAlso DrSaldo.Count > 0 Then
                    ' An existing row has its Saldo12 overwritten and its other columns kept.
                    ' Otherwise a new row is added with only Saldo12 set.
                    DrSaldo(0).Item("Saldo12") = Utilidad_Perdida
                Else
                    Dim dr As DataRow
                    dr = DsSaldos.HeaderTable.NewRow
                    dr("CveAnioEjer") = Ejercicio
                    dr("CveCtaContable") = CuentaResultado
                    dr("CveDepartamento") = "50"
                    dr("TipoInfo") = "1"
                    dr("Saldo12") = Utilidad_Perdida
                    DsSaldos.HeaderTable.Rows.Add(dr)
                End If

                ' The same result becomes the opening balance of the result account in department
                ' 50 for the next year.
                Dim Filtro1() As String = {CuentaResultado, "50", Ejercicio + 1}
                Dim Filtro1_Str As String = String.Format("CveCtaContable='{0}' and CveDepartamento='{1}' and CveAnioEjer={2}", Filtro1)
                Dim DrSaldo1() As DataRow
                DrSaldo1 = DsSaldos.HeaderTable.Select(Filtro1_Str)
                If (Not DrSaldo1 Is Nothing) AndAlso DrSaldo1.Count > 0 Then
                    DrSaldo1(0).Item("Saldo00") = Utilidad_Perdida
                Else
                    Dim dr As DataRow
                    dr = DsSaldos.HeaderTable.NewRow
                    dr("CveAnioEjer") = Ejercicio + 1
                    dr("CveCtaContable") = CuentaResultado
                    dr("CveDepartamento") = "50"
                    dr("TipoInfo") = "1"
                    dr("Saldo00") = Utilidad_Perdida
                    DsSaldos.HeaderTable.Rows.Add(dr)
                End If

            End If
            'Cuenta de resultado del ejercicio 50 al final de año

        Catch ex As Exception
            ' Wraps the error with the method name, the same way CierreMensualSaldosIniciales
            ' does.
            Dim N_Ex As New Exception(String.Format("SaldoBAL_SetUtilidadPerdidaEjercicio: {0}", ex.Message), ex)
            Throw N_Ex
        End Try

    End Sub


    Private Function getTipoDeCuenta(ByVal CveCtaContable As Object) As Integer
        Try
            ' The key is placed inside quotes in the filter, and only the first catalog match is
            ' used.
            Dim dr_Buscar() As DataRow = dt_CatalogoCuentas.Select("CveCtaContable = '" & CveCtaContable & "'")
            If (Not dr_Buscar Is Nothing) AndAlso dr_Buscar.Length > 0 Then
                ' TipoCuenta is read as text and converted to Integer, so a non-numeric value
                ' throws and is wrapped below.
                Dim TipoDeCuenta As Integer = dr_Buscar(0).Item("TipoCuenta").ToString.Trim
                Return TipoDeCuenta
            Else
                Return 0
            End If
        Catch ex As Exception
            Dim N_Ex As New Exception(String.Format("SaldoBAL_SetUtilidadPerdidaEjercicio: {0}", ex.Message), ex)
            Throw N_Ex
        End Try

    End Function

    ''' <summary>
    ''' Converts a month's charges and credits into a signed movement by account type. Types 1, 5, 6
    ''' and 7 give charges minus credits, and types 2, 3, 4 and 8 give credits minus charges. Any
    ''' other type, including 0, gives 0. The caller passes the type as text, which Visual Basic
    ''' converts to Integer.
    ''' </summary>
    Private Function calculaMovtosMesCierre(ByVal TipoCuenta As Integer, ByVal Cargos As Double, ByVal Creditos As Double) As Double
        Dim Movimientos As Double = 0
        Try
            Select Case TipoCuenta
                Case 1, 5, 6, 7
                    Movimientos = 0 + Cargos - Creditos

                Case 2, 3, 4, 8
                    Movimientos = 0 - Cargos + Creditos
            End Select
            Return Movimientos
        Catch ex As Exception
            Dim N_Ex As New Exception(String.Format("SaldoBAL_calculaMovtosMesCierre: {0}", ex.Message), ex)
            Throw N_Ex
        End Try
    End Function

#End Region

End Class
End Namespace
