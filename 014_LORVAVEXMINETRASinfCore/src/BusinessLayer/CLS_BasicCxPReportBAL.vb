' Registers a fixed set of report definitions in the catalog managed by CLS_ReportBAL, and stores
' a Crystal format file next to most of them. Each private builder follows the same path. It
' fetches the SQL text from CLS_BasicCxPReportDAL, looks the report up by a fixed name, and reuses
' that record or starts a new CLS_ReportInfo. It then fills in name, description, type and SQL,
' builds a list of CLS_ReportQuestionInfo prompts, and saves only when ActualizarPorChk is set.
' The id it settles on then keys a CLS_FileAttach record under "dbCONF_REPORTES" that holds format
' bytes embedded in the project resources. CreateBasicReports is the single entry point and runs
' the builders one after another.
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
''' <summary>
''' Holds no fields, so each builder creates its own data-layer, catalog and attachment objects, and
''' no builder depends on another's result. Running CreateBasicReports again rebuilds every
''' definition in memory and reuses whatever rows GetReport finds by name.
''' </summary>
Public Class CLS_BasicCxPReportBAL

    ''' <summary>
    ''' Calls every builder in a fixed order and discards the ids they return. The builders do not
    ''' read each other's output, so the order matters only in one way: nothing here catches
    ''' exceptions, and a failure in one builder stops all the builders after it.
    ''' </summary>
    Public Sub CreateBasicReports()

        ' The four aging variants all prompt for @CUENTA, @FHACORTE, @TIPODRIVER and three
        ' cutoffs. The Principal variant is the only one of the four that stores no format file.
        cxp_AntiguedadSaldosPrincipal()
        cxp_AntiguedadSaldosResumido()
        cxp_AntiguedadSaldosDetallado()
        cxp_AntiguedadSaldosDetalladoSinFactCeros()

        ' The two statement variants use the same six prompts as the aging reports. Here only the
        ' three cutoffs are set explicitly to optional, and @TIPODRIVER defaults to 1 instead of
        ' 0.
        cxp_EstadoDeCuentaDetallado()
        cxp_EstadoDeCuentaDetalladoSinFactCeros()

        ' This report is saved with an empty prompt list, unlike every other builder here.
        DoctosParaPago()

        ' Cheque printing and policy printing are separate catalog entries. Only the cheque entry
        ' receives a format file in this class.
        ImpresionCheque()
        ImpresionPolizaCheque()

        ' The last builder asks only for a cutoff date.
        ReporteDIOT()

    End Sub

    ''' <summary>
    ''' Registers the main aging query. Unlike its siblings, it sets no HelpId and no defaults, its
    ''' cutoff prompts show the raw filter names as their text, and it attaches no format file. It
    ''' returns the stored Id when that Id is positive, otherwise the value Save returned, or 0 when
    ''' Save was skipped.
    ''' </summary>
    Private Function cxp_AntiguedadSaldosPrincipal() As Integer
        ' Stays 0 when ActualizarPorChk is off and the record's Id is not positive, because in
        ' that case neither assignment at the end of the With block changes it.
        Dim rtn As Integer = 0

        Dim cxp_AntSal_DAL As New CLS_BasicCxPReportDAL
        Dim strSQL As String
        ' The SQL text is read from the data layer on every run and overwrites the loaded
        ' SQLStatement. Any edit made to the stored query is therefore replaced the next time this
        ' runs with the save flag set.
        strSQL = cxp_AntSal_DAL.GetAntiguedadSaldosPrincipalScript()

        Dim repBAL As New CLS_ReportBAL

        ' This lookup key must match the string assigned to .Name below. If the two drift apart,
        ' the lookup never finds the saved row, and every run starts from a fresh CLS_ReportInfo.
        Dim rInfo As CLS_ReportInfo = repBAL.GetReport("cxpAntiguedadDeSaldosQueryPrincipal")
        ' Nothing and a non-positive Id are treated alike: either one means there is no usable
        ' stored definition. An existing record keeps its own Id and its own ActualizarPorChk
        ' value, and both carry through to the save decision below.
        If (rInfo Is Nothing OrElse rInfo.Id <= 0) Then
            rInfo = New CLS_ReportInfo
        End If

        ' Everything assigned inside this block changes only the in-memory object. It reaches
        ' storage only through the Save call near the end of the block, and only when the flag
        ' allows it.
        With rInfo
            .Name = "cxpAntiguedadDeSaldosQueryPrincipal"
            .Description = "Reporte Antigüedad de Saldos (Reporte Principal)"
            .ReportType = CLS_ReportInfo.eReportType.Query
            ' The statement is replaced as a whole; nothing here merges it with the text already
            ' stored.
            .SQLStatement = strSQL
            ' •••. AGREGA LOS PARAMETROS .... / 
            Dim listaParametros As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)

            ' Cuenta
            Dim RQInfo_Cuenta As New CLS_ReportQuestionInfo
            With RQInfo_Cuenta
                ' Prompts are added in a fixed sequence: account, cutoff date, format, then the
                ' three cutoffs. Every aging builder uses this sequence, and the list order is the
                ' only ordering information Save receives.
                .FilterName = "@CUENTA"
                .FilterPrompt = "Cuenta"
                .FieldType = "TEXTO"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_Cuenta)

            ' Fecha Corte
            Dim RQInfo_FechaCorte As New CLS_ReportQuestionInfo
            With RQInfo_FechaCorte
                ' Field types are the plain strings "TEXTO", "FECHA" and "NUMERO", spelled the
                ' same way in every builder. A new prompt should reuse one of these spellings.
                .FilterName = "@FHACORTE"
                .FilterPrompt = "Fecha Corte"
                .FieldType = "FECHA"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_FechaCorte)

            ' Formato estado de cuenta
            Dim RQInfo_TipoDriver As New CLS_ReportQuestionInfo
            With RQInfo_TipoDriver
                ' This format prompt has no default and no help link in this builder, although it
                ' is marked as required.
                .FilterName = "@TIPODRIVER"
                .FilterPrompt = "Formato Estado De Cuenta"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_TipoDriver)

            Dim RQInfo_Corte1 As New CLS_ReportQuestionInfo
            With RQInfo_Corte1
                ' The prompt text repeats the filter name, so the user sees "@CORTE1" here where
                ' the other aging reports show "Límite 1".
                .FilterName = "@CORTE1"
                .FilterPrompt = "@CORTE1"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_Corte1)

            Dim RQInfo_Corte2 As New CLS_ReportQuestionInfo
            With RQInfo_Corte2
                .FilterName = "@CORTE2"
                .FilterPrompt = "@CORTE2"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_Corte2)

            Dim RQInfo_Corte3 As New CLS_ReportQuestionInfo
            With RQInfo_Corte3
                .FilterName = "@CORTE3"
                .FilterPrompt = "@CORTE3"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_Corte3)

            ' The flag on the loaded or newly built record decides whether anything is written.
            ' When it is False, the prompt list built above is discarded and storage is left
            ' untouched.
            If .ActualizarPorChk Then
                rtn = repBAL.Save(rInfo, listaParametros)
            End If
            ' A positive stored Id takes precedence over Save's return value. For example, a
            ' report found with Id 12 returns 12 whatever Save returns. A new record whose Id is
            ' still 0 after saving returns whatever Save gave, say 57.
            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If
        End With

        Return rtn

    End Function

    ''' <summary>
    ''' Registers the summary aging report. It links the account and format prompts to help lookups,
    ''' gives default cutoffs of 30, 60 and 90 and a default format of 0, and then stores its format
    ''' file keyed by the id it settles on.
    ''' </summary>
    Private Function cxp_AntiguedadSaldosResumido() As Integer
        Dim rtn As Integer = 0

        Dim cxp_AntSal_DAL As New CLS_BasicCxPReportDAL
        Dim strSQL As String
        strSQL = cxp_AntSal_DAL.GetAntiguedaSaldosResumidoScript()

        Dim repBAL As New CLS_ReportBAL

        Dim rInfo As CLS_ReportInfo = repBAL.GetReport("cxpAntiguedadDeSaldosResumido")
        If (rInfo Is Nothing OrElse rInfo.Id <= 0) Then
            rInfo = New CLS_ReportInfo
        End If

        With rInfo
            .Name = "cxpAntiguedadDeSaldosResumido"
            .Description = "Reporte de Antigüedad de Saldos Resumido."
            .ReportType = CLS_ReportInfo.eReportType.Query
            .SQLStatement = strSQL
            ' •••. AGREGA LOS PARAMETROS .... / 
            Dim listaParametros As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
            ' Cuenta
            Dim RQInfo_Cuenta As New CLS_ReportQuestionInfo
            With RQInfo_Cuenta
                .FilterName = "@CUENTA"
                .FilterPrompt = "Cuenta"
                .FieldType = "TEXTO"
                .CompareOperator = "="
                ' HelpId links this prompt to the account help exposed by
                ' DefaultBooks.CLS_CuentaContableBAL. All aging builders except Principal set it.
                .HelpId = DefaultBooks.CLS_CuentaContableBAL.GetHelp_Cuenta
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_Cuenta)

            ' Fecha Corte
            Dim RQInfo_FechaCorte As New CLS_ReportQuestionInfo
            With RQInfo_FechaCorte
                .FilterName = "@FHACORTE"
                .FilterPrompt = "Fecha Corte"
                .FieldType = "FECHA"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_FechaCorte)

            ' Formato estado de cuenta
            Dim RQInfo_TipoDriver As New CLS_ReportQuestionInfo
            With RQInfo_TipoDriver
                .FilterName = "@TIPODRIVER"
                .FilterPrompt = "Formato Estado De Cuenta"
                .FieldType = "NUMERO"
                .CompareOperator = "Igual a"
                ' The format prompt defaults to 0 in the aging reports; both statement reports
                ' default it to 1.
                .DefaultValue = 0
                .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_TipoDriver)

            Dim RQInfo_Corte1 As New CLS_ReportQuestionInfo
            With RQInfo_Corte1
                .FilterName = "@CORTE1"
                .FilterPrompt = "Límite 1"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
                ' The three cutoff defaults rise 30, 60, 90. A user who accepts them submits those
                ' values as @CORTE1, @CORTE2 and @CORTE3, so any change to them should keep the
                ' same increasing order.
                .DefaultValue = 30
            End With
            listaParametros.Add(RQInfo_Corte1)

            Dim RQInfo_Corte2 As New CLS_ReportQuestionInfo
            With RQInfo_Corte2
                .FilterName = "@CORTE2"
                .FilterPrompt = "Límite 2"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
                .DefaultValue = 60
            End With
            listaParametros.Add(RQInfo_Corte2)

            Dim RQInfo_Corte3 As New CLS_ReportQuestionInfo
            With RQInfo_Corte3
                .FilterName = "@CORTE3"
                .FilterPrompt = "Límite 3"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
                .DefaultValue = 90
            End With
            listaParametros.Add(RQInfo_Corte3)

            If .ActualizarPorChk Then
                rtn = repBAL.Save(rInfo, listaParametros)
            End If
            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If
        End With

        ' Se agrega el formato Crystal al reporte anterior
        If (rInfo.ActualizarPorChk) Then
            ' Se graba el archivo que se utilizará como formato de CrystalReports
            Dim FormatoAnterior() As Byte = My.Resources.cxpAntiguedadDeSaldosRESUMIDO16_39_R
            ' The format bytes come from the project resources compiled into the assembly. A
            ' changed .rpt file reaches the catalog only after a rebuild followed by another run
            ' with the flag set.
            Dim attBAL As New CLS_FileAttach
            ' Runs only under the same flag that allowed the report save. The attachment is looked
            ' up by owner name and by rtn, so rtn must already hold this report's positive id;
            ' otherwise both the lookup and a new record would be keyed on 0.
            Dim fInfo As CLS_FileAttachInfo = attBAL.GetFileAttach("dbCONF_REPORTES", rtn, False)
            ' When no attachment exists yet, the owner keys are set once here. An existing
            ' attachment keeps its keys and has only its date, name and bytes replaced, so
            ' repeated runs overwrite the record the lookup returns instead of adding another.
            If (fInfo Is Nothing OrElse fInfo.Id <= 0) Then
                fInfo = New CLS_FileAttachInfo
                fInfo.ProgramSec = "dbCONF_REPORTES"
                fInfo.IdSec = rtn
            End If
            With fInfo
                ' Stamped with the local time of every run that saves, even when the bytes have
                ' not changed.
                .AttachDate = Now
                ' The stored file name is the resource name plus .rpt. Keep the two in step when
                ' replacing the resource.
                .FileName = "cxpAntiguedadDeSaldosRESUMIDO16_39_R.rpt"
                .FileData = FormatoAnterior
                attBAL.Save(fInfo)
            End With
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Matches the summary builder except for the SQL script, the catalog name and description, the
    ''' operator on the format prompt ("=" here), and the embedded format file.
    ''' </summary>
    Private Function cxp_AntiguedadSaldosDetallado() As Integer
        Dim rtn As Integer = 0

        Dim cxp_AntSal_DAL As New CLS_BasicCxPReportDAL
        Dim strSQL As String
        strSQL = cxp_AntSal_DAL.GetAntiguedaSaldosDetalladoScript()

        Dim repBAL As New CLS_ReportBAL

        ' The lookup key and .Name are the same string, so repeated runs reuse the stored detailed
        ' row.
        Dim rInfo As CLS_ReportInfo = repBAL.GetReport("cxpAntiguedadDeSaldosDetallado")
        If (rInfo Is Nothing OrElse rInfo.Id <= 0) Then
            rInfo = New CLS_ReportInfo
        End If

        With rInfo
            .Name = "cxpAntiguedadDeSaldosDetallado"
            .Description = "Reporte de Antigüedad de Saldos Detallado"
            .ReportType = CLS_ReportInfo.eReportType.Query
            .SQLStatement = strSQL
            ' •••. AGREGA LOS PARAMETROS .... / 
            Dim listaParametros As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
            ' Cuenta
            Dim RQInfo_Cuenta As New CLS_ReportQuestionInfo
            With RQInfo_Cuenta
                .FilterName = "@CUENTA"
                .FilterPrompt = "Cuenta"
                .FieldType = "TEXTO"
                .CompareOperator = "="
                .HelpId = DefaultBooks.CLS_CuentaContableBAL.GetHelp_Cuenta
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_Cuenta)

            ' Fecha Corte
            Dim RQInfo_FechaCorte As New CLS_ReportQuestionInfo
            With RQInfo_FechaCorte
                .FilterName = "@FHACORTE"
                .FilterPrompt = "Fecha Corte"
                .FieldType = "FECHA"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_FechaCorte)

            ' Formato estado de cuenta
            Dim RQInfo_TipoDriver As New CLS_ReportQuestionInfo
            With RQInfo_TipoDriver
                .FilterName = "@TIPODRIVER"
                .FilterPrompt = "Formato Estado De Cuenta"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .DefaultValue = 0
                .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_TipoDriver)

            Dim RQInfo_Corte1 As New CLS_ReportQuestionInfo
            With RQInfo_Corte1
                .FilterName = "@CORTE1"
                .FilterPrompt = "Límite 1"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
                .DefaultValue = 30
            End With
            listaParametros.Add(RQInfo_Corte1)

            Dim RQInfo_Corte2 As New CLS_ReportQuestionInfo
            With RQInfo_Corte2
                .FilterName = "@CORTE2"
                .FilterPrompt = "Límite 2"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
                .DefaultValue = 60
            End With
            listaParametros.Add(RQInfo_Corte2)

            Dim RQInfo_Corte3 As New CLS_ReportQuestionInfo
            With RQInfo_Corte3
                .FilterName = "@CORTE3"
                .FilterPrompt = "Límite 3"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
                .DefaultValue = 90
            End With
            listaParametros.Add(RQInfo_Corte3)

            ' Same save rule as the other builders: nothing is written unless the stored or new
            ' record has ActualizarPorChk set.
            If .ActualizarPorChk Then
                rtn = repBAL.Save(rInfo, listaParametros)
            End If

            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If
        End With

        ' The attachment step uses rtn as its owner key, so it has to come after the id is settled
        ' in the block above; moving it earlier would key the file on 0.
        If (rInfo.ActualizarPorChk) Then
            ' Formato Crystal
            Dim Formato() As Byte = My.Resources.cxpAntiguedadDeSaldosDETALLADO11_6_R
            Dim attBAL As New CLS_FileAttach
            Dim fInfo As CLS_FileAttachInfo = attBAL.GetFileAttach("dbCONF_REPORTES", rtn, False)
            If (fInfo Is Nothing OrElse fInfo.Id <= 0) Then
                fInfo = New CLS_FileAttachInfo
                fInfo.ProgramSec = "dbCONF_REPORTES"
                fInfo.IdSec = rtn
            End If
            With fInfo
                .AttachDate = Now
                .FileName = "cxpAntiguedadDeSaldosDETALLADO11_6_R.rpt"
                .FileData = Formato
                attBAL.Save(fInfo)
            End With
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Its prompts, defaults and required flags are the same as the detailed aging report's. Only
    ''' the SQL script, the catalog name and description, and the embedded format file differ.
    ''' </summary>
    Private Function cxp_AntiguedadSaldosDetalladoSinFactCeros() As Integer
        Dim rtn As Integer = 0

        Dim cxp_AntSal_DAL As New CLS_BasicCxPReportDAL
        Dim strSQL As String
        strSQL = cxp_AntSal_DAL.GetAntiguedaSaldosDetalladoSinFactCerosScript()

        Dim repBAL As New CLS_ReportBAL

        Dim rInfo As CLS_ReportInfo = repBAL.GetReport("cxpAntiguedadDeSaldosDetalladoSinFactCeros")
        If (rInfo Is Nothing OrElse rInfo.Id <= 0) Then
            rInfo = New CLS_ReportInfo
        End If

        With rInfo
            .Name = "cxpAntiguedadDeSaldosDetalladoSinFactCeros"
            .Description = "Reporte de Antigüedad de Saldos Detallado sin Facturas en Ceros."
            .ReportType = CLS_ReportInfo.eReportType.Query
            .SQLStatement = strSQL
            ' •••. AGREGA LOS PARAMETROS .... / 
            Dim listaParametros As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
            ' Cuenta
            Dim RQInfo_Cuenta As New CLS_ReportQuestionInfo
            With RQInfo_Cuenta
                .FilterName = "@CUENTA"
                .FilterPrompt = "Cuenta"
                .FieldType = "TEXTO"
                .CompareOperator = "="
                .HelpId = DefaultBooks.CLS_CuentaContableBAL.GetHelp_Cuenta
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_Cuenta)

            ' Fecha Corte
            Dim RQInfo_FechaCorte As New CLS_ReportQuestionInfo
            With RQInfo_FechaCorte
                .FilterName = "@FHACORTE"
                .FilterPrompt = "Fecha Corte"
                .FieldType = "FECHA"
                .CompareOperator = "="
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_FechaCorte)

            ' Formato estado de cuenta
            Dim RQInfo_TipoDriver As New CLS_ReportQuestionInfo
            With RQInfo_TipoDriver
                .FilterName = "@TIPODRIVER"
                .FilterPrompt = "Formato Estado De Cuenta"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .DefaultValue = 0
                .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
                .Obligatorio = True
            End With
            listaParametros.Add(RQInfo_TipoDriver)

            Dim RQInfo_Corte1 As New CLS_ReportQuestionInfo
            With RQInfo_Corte1
                .FilterName = "@CORTE1"
                .FilterPrompt = "Límite 1"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
                .DefaultValue = 30
            End With
            listaParametros.Add(RQInfo_Corte1)

            Dim RQInfo_Corte2 As New CLS_ReportQuestionInfo
            With RQInfo_Corte2
                .FilterName = "@CORTE2"
                .FilterPrompt = "Límite 2"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
                .DefaultValue = 60
            End With
            listaParametros.Add(RQInfo_Corte2)

            Dim RQInfo_Corte3 As New CLS_ReportQuestionInfo
            With RQInfo_Corte3
                .FilterName = "@CORTE3"
                .FilterPrompt = "Límite 3"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = True
                .DefaultValue = 90
            End With
            listaParametros.Add(RQInfo_Corte3)

            If .ActualizarPorChk Then
                rtn = repBAL.Save(rInfo, listaParametros)
            End If

            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If
        End With

        If (rInfo.ActualizarPorChk) Then
            ' Formato Crystal
            Dim Formato() As Byte = My.Resources.cxpAntiguedadDeSaldosDETALLAD_SnFc17_21
            Dim attBAL As New CLS_FileAttach
            ' Keyed by this report's own id, which keeps its format file separate from the other
            ' aging variants even though all of them share the "dbCONF_REPORTES" owner name.
            Dim fInfo As CLS_FileAttachInfo = attBAL.GetFileAttach("dbCONF_REPORTES", rtn, False)
            If (fInfo Is Nothing OrElse fInfo.Id <= 0) Then
                fInfo = New CLS_FileAttachInfo
                fInfo.ProgramSec = "dbCONF_REPORTES"
                fInfo.IdSec = rtn
            End If
            With fInfo
                .AttachDate = Now
                .FileName = "cxpAntiguedadDeSaldosDETALLAD_SnFc17_21.rpt"
                .FileData = Formato
                attBAL.Save(fInfo)
            End With
        End If

        Return rtn
    End Function

    Private Function cxp_EstadoDeCuentaDetallado() As Integer
        Dim rtn As Integer = 0

        Dim cxp_AntSal_DAL As New CLS_BasicCxPReportDAL
        Dim strSQL As String
        strSQL = cxp_AntSal_DAL.GetEstadoDeCuentaDetalladoScript()

        Dim repBAL As New CLS_ReportBAL

        Dim rInfo As CLS_ReportInfo = repBAL.GetReport("cxpEstadoDeCuentaDetallado")
        If (rInfo Is Nothing OrElse rInfo.Id <= 0) Then
            rInfo = New CLS_ReportInfo
        End If

        With rInfo
            .Name = "cxpEstadoDeCuentaDetallado"
            .Description = "Reporte de Estado de Cuenta Detallado."
            .ReportType = CLS_ReportInfo.eReportType.Query
            .SQLStatement = strSQL
            ' •••. AGREGA LOS PARAMETROS .... / 
            Dim listaParametros As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
            ' Cuenta
            Dim RQInfo_Cuenta As New CLS_ReportQuestionInfo
            With RQInfo_Cuenta
                .FilterName = "@CUENTA"
                .FilterPrompt = "Cuenta"
                .FieldType = "TEXTO"
                .CompareOperator = "="
                ' There is no Obligatorio assignment here, unlike in the aging reports, so whether
                ' this prompt is required depends on CLS_ReportQuestionInfo's own default.
                .HelpId = DefaultBooks.CLS_CuentaContableBAL.GetHelp_Cuenta
            End With
            listaParametros.Add(RQInfo_Cuenta)

            ' Fecha Corte
            Dim RQInfo_FechaCorte As New CLS_ReportQuestionInfo
            With RQInfo_FechaCorte
                .FilterName = "@FHACORTE"
                .FilterPrompt = "Fecha Corte"
                .FieldType = "FECHA"
                .CompareOperator = "="
            End With
            listaParametros.Add(RQInfo_FechaCorte)

            ' Formato estado de cuenta
            Dim RQInfo_TipoDriver As New CLS_ReportQuestionInfo
            With RQInfo_TipoDriver
                .FilterName = "@TIPODRIVER"
                .FilterPrompt = "Formato Estado De Cuenta"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .DefaultValue = 1
                .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
            End With
            listaParametros.Add(RQInfo_TipoDriver)

            Dim RQInfo_Corte1 As New CLS_ReportQuestionInfo
            With RQInfo_Corte1
                .FilterName = "@CORTE1"
                .FilterPrompt = "Límite 1"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                ' The cutoffs are explicitly optional here but still default to 30, 60 and 90, so
                ' leaving them blank and accepting the defaults are different inputs.
                .Obligatorio = False
                .DefaultValue = 30
            End With
            listaParametros.Add(RQInfo_Corte1)

            Dim RQInfo_Corte2 As New CLS_ReportQuestionInfo
            With RQInfo_Corte2
                .FilterName = "@CORTE2"
                .FilterPrompt = "Límite 2"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = False
                .DefaultValue = 60
            End With
            listaParametros.Add(RQInfo_Corte2)

            Dim RQInfo_Corte3 As New CLS_ReportQuestionInfo
            With RQInfo_Corte3
                .FilterName = "@CORTE3"
                .FilterPrompt = "Límite 3"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = False
                .DefaultValue = 90
            End With
            listaParametros.Add(RQInfo_Corte3)

            If .ActualizarPorChk Then
                rtn = repBAL.Save(rInfo, listaParametros)
            End If
            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If
        End With


        ' The statement format is attached only after the save decision. With the flag off,
        ' neither the report nor its attachment changes.
        If (rInfo.ActualizarPorChk) Then
            ' Formato Crystal
            Dim Formato() As Byte = My.Resources.cxpEstadoDeCuentaDETALLADO6
            Dim attBAL As New CLS_FileAttach
            Dim fInfo As CLS_FileAttachInfo = attBAL.GetFileAttach("dbCONF_REPORTES", rtn, False)
            If (fInfo Is Nothing OrElse fInfo.Id <= 0) Then
                fInfo = New CLS_FileAttachInfo
                fInfo.ProgramSec = "dbCONF_REPORTES"
                fInfo.IdSec = rtn
            End If
            With fInfo
                .AttachDate = Now
                .FileName = "cxpEstadoDeCuentaDETALLADO6.rpt"
                .FileData = Formato
                attBAL.Save(fInfo)
            End With
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Mirrors cxp_EstadoDeCuentaDetallado with its own SQL, catalog name, description and format
    ''' file. Prompts, defaults and optional flags are identical, so a change to one builder's
    ''' prompts usually belongs in both.
    ''' </summary>
    Private Function cxp_EstadoDeCuentaDetalladoSinFactCeros() As Integer
        Dim rtn As Integer = 0

        Dim cxp_EstCta_DAL As New CLS_BasicCxPReportDAL
        Dim strSQL As String
        strSQL = cxp_EstCta_DAL.GetEstadoDeCuentaDetalladoSinFactCerosScript()

        Dim repBAL As New CLS_ReportBAL

        ' The lookup key matches the .Name assigned below, which lets repeated runs reuse the same
        ' stored row.
        Dim rInfo As CLS_ReportInfo = repBAL.GetReport("cxpEstadoDeCuentaDetalladoSinFactCeros")
        If (rInfo Is Nothing OrElse rInfo.Id <= 0) Then
            rInfo = New CLS_ReportInfo
        End If

        With rInfo
            .Name = "cxpEstadoDeCuentaDetalladoSinFactCeros"
            .Description = "Estado de Cuenta Detallado sin facturas en Cero."
            .ReportType = CLS_ReportInfo.eReportType.Query
            .SQLStatement = strSQL
            ' •••. AGREGA LOS PARAMETROS .... / 
            Dim listaParametros As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
            ' Cuenta
            Dim RQInfo_Cuenta As New CLS_ReportQuestionInfo
            With RQInfo_Cuenta
                .FilterName = "@CUENTA"
                .FilterPrompt = "Cuenta"
                .FieldType = "TEXTO"
                .CompareOperator = "="
                .HelpId = DefaultBooks.CLS_CuentaContableBAL.GetHelp_Cuenta
            End With
            listaParametros.Add(RQInfo_Cuenta)

            ' Fecha Corte
            Dim RQInfo_FechaCorte As New CLS_ReportQuestionInfo
            With RQInfo_FechaCorte
                .FilterName = "@FHACORTE"
                .FilterPrompt = "Fecha Corte"
                .FieldType = "FECHA"
                .CompareOperator = "="
            End With
            listaParametros.Add(RQInfo_FechaCorte)

            ' Formato estado de cuenta
            Dim RQInfo_TipoDriver As New CLS_ReportQuestionInfo
            With RQInfo_TipoDriver
                .FilterName = "@TIPODRIVER"
                .FilterPrompt = "Formato Estado De Cuenta"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .DefaultValue = 1
                .HelpId = CLS__DriverEstadoDeCuentaBAL.GetHelp_DriverEstadoDeCuenta
            End With
            listaParametros.Add(RQInfo_TipoDriver)

            Dim RQInfo_Corte1 As New CLS_ReportQuestionInfo
            With RQInfo_Corte1
                .FilterName = "@CORTE1"
                .FilterPrompt = "Límite 1"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = False
                .DefaultValue = 30
            End With
            listaParametros.Add(RQInfo_Corte1)

            Dim RQInfo_Corte2 As New CLS_ReportQuestionInfo
            With RQInfo_Corte2
                .FilterName = "@CORTE2"
                .FilterPrompt = "Límite 2"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = False
                .DefaultValue = 60
            End With
            listaParametros.Add(RQInfo_Corte2)

            Dim RQInfo_Corte3 As New CLS_ReportQuestionInfo
            With RQInfo_Corte3
                .FilterName = "@CORTE3"
                .FilterPrompt = "Límite 3"
                .FieldType = "NUMERO"
                .CompareOperator = "="
                .Obligatorio = False
                .DefaultValue = 90
            End With
            listaParametros.Add(RQInfo_Corte3)

            If .ActualizarPorChk Then
                rtn = repBAL.Save(rInfo, listaParametros)
            End If
            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If
        End With

        If (rInfo.ActualizarPorChk) Then
            ' Formato Crystal
            Dim Formato() As Byte = My.Resources.cxpEstadoDeCuentaDETALLADOSnFctCero7
            Dim attBAL As New CLS_FileAttach
            Dim fInfo As CLS_FileAttachInfo = attBAL.GetFileAttach("dbCONF_REPORTES", rtn, False)
            If (fInfo Is Nothing OrElse fInfo.Id <= 0) Then
                fInfo = New CLS_FileAttachInfo
                fInfo.ProgramSec = "dbCONF_REPORTES"
                fInfo.IdSec = rtn
            End If
            With fInfo
                .AttachDate = Now
                .FileName = "cxpEstadoDeCuentaDETALLADOSnFctCero7.rpt"
                .FileData = Formato
                attBAL.Save(fInfo)
            End With
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Registers the payment-documents report without prompts and attaches its format file. rtn has
    ''' no initializer, but an Integer local starts at 0 in Visual Basic, so the result is 0 when
    ''' nothing is saved and the stored Id is not positive.
    ''' </summary>
    Private Function DoctosParaPago() As Integer
        Dim rtn As Integer
        Dim DoctosParaPago_DAL As New CLS_BasicCxPReportDAL
        Dim strSQL As String
        strSQL = DoctosParaPago_DAL.GetDoctosParaPago_Script()

        Dim repBAL As New CLS_ReportBAL

        ' The name passed here and the .Name set below are the same string, which keeps the lookup
        ' finding the saved row on later runs.
        Dim rInfo As CLS_ReportInfo = repBAL.GetReport("cxpRpteDoctosPago")
        If rInfo Is Nothing OrElse rInfo.Id <= 0 Then
            rInfo = New CLS_ReportInfo
        End If

        With rInfo
            .Name = "cxpRpteDoctosPago"
            .Description = "Reporte Documentos para Pago"

            .ReportType = CLS_ReportInfo.eReportType.Query
            .SQLStatement = strSQL
            ' •••. AGREGA LOS PARAMETROS .... / 
            Dim listaParametros As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)

            ' The prompt list handed to Save is empty. This builder relies on the saved definition
            ' having no filters.
            If .ActualizarPorChk Then
                rtn = repBAL.Save(rInfo, listaParametros)
            End If
            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If
        End With

        If (rInfo.ActualizarPorChk) Then
            ' Formato Crystal
            Dim Formato() As Byte = My.Resources.cxpRpteDoctosPago2
            Dim attBAL As New CLS_FileAttach
            Dim fInfo As CLS_FileAttachInfo = attBAL.GetFileAttach("dbCONF_REPORTES", rtn, False)
            If (fInfo Is Nothing OrElse fInfo.Id <= 0) Then
                fInfo = New CLS_FileAttachInfo
                fInfo.ProgramSec = "dbCONF_REPORTES"
                fInfo.IdSec = rtn
            End If
            With fInfo
                .AttachDate = Now
                .FileName = "cxpRpteDoctosPago2.rpt"
                .FileData = Formato
                attBAL.Save(fInfo)
            End With
        End If

        Return rtn
    End Function

    ''' <summary>Realiza la creación del Reporte de Cxp imprimir Cheques</summary>
    ''' <remarks></remarks>
    Private Function ImpresionCheque() As Integer
        ' An Integer local starts at 0, so if the save is skipped and the record has no positive
        ' Id, this builder returns 0.
        Dim rtn As Integer
        Dim _isNew As Boolean = False

        Dim DAL As New CLS_BasicCxPReportDAL
        Dim strSQL As String
        strSQL = DAL.GetImpresionCheque_Script()

        Dim repBAL As New CLS_ReportBAL
        ' The catalog key "cxpCheque1" must stay identical to the .Name set below for repeated
        ' runs to reuse the same row.
        Dim rInfo As CLS_ReportInfo = repBAL.GetReport("cxpCheque1")

        If rInfo Is Nothing OrElse rInfo.Id <= 0 Then
            rInfo = New CLS_ReportInfo
            _isNew = True
        End If

        With rInfo
            .Name = "cxpCheque1"
            .Description = "Reporte Impresion de Cheque CXP"
            .ReportType = CLS_ReportInfo.eReportType.Query
            .SQLStatement = strSQL

            ' •••. AGREGA LOS PARAMETROS .... / '
            Dim listaParametros As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)
            'cheque inicial
            Dim RQInfo_Cheque1 As New CLS_ReportQuestionInfo
            With RQInfo_Cheque1
                ' The three text prompts here are the first cheque, the last cheque and the
                ' chequebook key. None of them sets Obligatorio or a default, and all use "=" as
                ' their operator.
                .FilterName = "@CHEQUEINICIAL"
                .FilterPrompt = "Cheque Inicial"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            listaParametros.Add(RQInfo_Cheque1)

            'cheque final
            Dim RQInfo_Cheque2 As New CLS_ReportQuestionInfo
            With RQInfo_Cheque2
                .FilterName = "@CHEQUEFINAL"
                .FilterPrompt = "Cheque Final"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            listaParametros.Add(RQInfo_Cheque2)

            'Id de la chequera
            Dim RQInfo_Cheque3 As New CLS_ReportQuestionInfo
            With RQInfo_Cheque3
                .FilterName = "@CVECHEQUERA"
                .FilterPrompt = "IdChequera"
                .FieldType = "TEXTO"
                .CompareOperator = "="
            End With
            listaParametros.Add(RQInfo_Cheque3)

            ' Same gate as every builder: the prompts and report are written only when
            ' ActualizarPorChk is set.
            If .ActualizarPorChk Then
                rtn = repBAL.Save(rInfo, listaParametros)
            End If

            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If

        End With

        If (rInfo.ActualizarPorChk) Then
            ' Formato Crystal
            Dim Formato() As Byte = My.Resources.cxpChequePoliza5_02
            ' The bytes come from the cxpChequePoliza5_02 resource and are stored under that name
            ' plus .rpt. This file belongs to the cheque report; cxpChequePoliza1 receives no
            ' attachment in this class.
            Dim attBAL As New CLS_FileAttach()
            Dim fInfo As CLS_FileAttachInfo = attBAL.GetFileAttach("dbCONF_REPORTES", rtn, False)
            If (fInfo Is Nothing OrElse fInfo.Id <= 0) Then
                fInfo = New CLS_FileAttachInfo
                fInfo.ProgramSec = "dbCONF_REPORTES"
                fInfo.IdSec = rtn
            End If
            With fInfo
                .AttachDate = Now
                .FileName = "cxpChequePoliza5_02.rpt"
                .FileData = Formato
                attBAL.Save(fInfo)
            End With
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Crea el reporte para la impresión de las polizas relacionadas a un Cheque de Cxp
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ImpresionPolizaCheque() As Integer
        ' Registers the cheque policy report with a single numeric @FOLIOPOLIZA prompt. It stops
        ' after the save and id steps, so this builder attaches no format file.
        Dim rtn As Integer = 0
        Dim CxsChequePolizaDAL As New CLS_BasicCxPReportDAL
        ' The script getter is called without parentheses, which Visual Basic allows for a call
        ' with no arguments.
        Dim strSQL As String = CxsChequePolizaDAL.GetImpresionPolizaCheque_Script

        Dim rBAL As New CLS_ReportBAL
        Dim rInfo As CLS_ReportInfo = rBAL.GetReport("cxpChequePoliza1")
        If (rInfo Is Nothing OrElse rInfo.Id <= 0) Then
            rInfo = New CLS_ReportInfo
        End If

        With rInfo
            .Name = "cxpChequePoliza1"
            .Description = "Reporte Impresion de la Póliza de un Cheque CXP"
            .ReportType = CLS_ReportInfo.eReportType.Query
            .SQLStatement = strSQL
            '••• AGREGA LOS PARAMETROS • ••• 
            Dim listParams As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)

            ' FolioPoliza
            Dim paramFolioPolizaInicial As New CLS_ReportQuestionInfo
            With paramFolioPolizaInicial
                .FilterName = "@FOLIOPOLIZA"
                .FilterPrompt = "FolioPoliza"
                .FieldType = "NUMERO"
                .CompareOperator = "="
            End With
            listParams.Add(paramFolioPolizaInicial)

            ' The save is gated on the record's own flag, as in the other builders.
            If .ActualizarPorChk Then
                rtn = rBAL.Save(rInfo, listParams)
            End If
            ' A positive stored Id takes precedence over Save's return value, exactly as in the
            ' other builders.
            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If

        End With


        ' Returns the catalog id, or Save's value when the Id is not positive. CreateBasicReports
        ' ignores it.
        Return rtn
    End Function

    Private Function ReporteDIOT() As Integer
        Dim rtn As Integer = 0

        Dim DAL As New CLS_BasicCxPReportDAL
        Dim strSQL As String = DAL.GetReporteDIOT_Script

        Dim rBAL As New CLS_ReportBAL
        Dim rInfo As CLS_ReportInfo = rBAL.GetReport("cxpRerporteDIOT")
        If (rInfo Is Nothing OrElse rInfo.Id <= 0) Then
            rInfo = New CLS_ReportInfo
        End If

        With rInfo
            .Name = "cxpRerporteDIOT"
            .Description = "Reporte DIOT"
            .ReportType = CLS_ReportInfo.eReportType.Query
            .SQLStatement = strSQL

            Dim listParams As List(Of CLS_ReportQuestionInfo) = New List(Of CLS_ReportQuestionInfo)

            ' Fecha Corte
            Dim paramFechaCorte As New CLS_ReportQuestionInfo
            ' This date prompt sets no Obligatorio, so whether it is required depends on
            ' CLS_ReportQuestionInfo's default.
            With paramFechaCorte
                .FilterName = "@FHACORTE"
                .FilterPrompt = "Fecha Corte"
                .FieldType = "FECHA"
                .CompareOperator = "="
            End With
            listParams.Add(paramFechaCorte)

            ' Nothing is written unless the loaded or new record has ActualizarPorChk set.
            If .ActualizarPorChk Then
                rtn = rBAL.Save(rInfo, listParams)
            End If

            If .Id > 0 Then
                rtn = .Id
            Else
                rtn = rtn
            End If
        End With

        ' The attachment step is the same as in the other builders and is keyed by the DIOT
        ' report's settled id, so it must run after the id is settled.
        If (rInfo.ActualizarPorChk) Then
            ' Formato Crystal
            Dim Formato() As Byte = My.Resources.cxpReporteDIOT00
            Dim attBAL As New CLS_FileAttach
            Dim fInfo As CLS_FileAttachInfo = attBAL.GetFileAttach("dbCONF_REPORTES", rtn, False)
            If (fInfo Is Nothing OrElse fInfo.Id <= 0) Then
                fInfo = New CLS_FileAttachInfo
                fInfo.ProgramSec = "dbCONF_REPORTES"
                fInfo.IdSec = rtn
            End If
            With fInfo
                .AttachDate = Now
                .FileName = "cxpReporteDIOT00.rpt"
                .FileData = Formato
                ' Saving the attachment replaces the bytes of an existing record, or creates a new
                ' record keyed to this report.
                attBAL.Save(fInfo)
            End With
        End If

        ' The return value is discarded by CreateBasicReports, as for every builder.
        Return rtn
    End Function


End Class
End Namespace
