' Installs the SQL Server scalar functions and the stored procedure used by the CxC Semaforo
' queries, one object per method, on the system connection string. There are three install
' patterns. Some methods drop the object and recreate it from an embedded resource script. Some
' create the object from a resource only when sysobjects has no object of that name. Others drop
' the object and rebuild it from text assembled here, with the body chosen by whether a prefactura
' table name is given. The methods share no state, and each failure is logged to the console and
' rethrown with only the method name and message.
Imports System.Text
Imports LORVAVEX.PROCNASA.DataAccess
Imports C = LORVAVEX.MINETRA.SinfCore
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess

Namespace DataLayer

Public Class CLS__ScriptsCxCDAL
    ''' <summary>
    ''' Always replaces the function: SqlHelper.DropFunction removes it, then the embedded resource
    ''' script recreates it, so each run installs the current resource text.
    ''' </summary>
    Public Sub ExecuteScript_fnt_SemaforoSaldoCxCFactura()
        Try
            SqlHelper.DropFunction("fnt_SemaforoSaldoCxCFactura")
            ' The resource holds the full CREATE script, which runs as one non-query command.
            SqlHelper.ExecuteNonQuery(My.Resources.fnt_SemaforoSaldoCxCFactura, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            ' The new exception does not carry ex as its inner exception, so callers see only this
            ' prefixed message.
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_fnt_SemaforoSaldoCxCFactura: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub
    ''' <summary>
    ''' Creates the function only if it is missing; an existing function is left as it is, so
    ''' changes to its resource script are not applied here.
    ''' </summary>
    Public Sub ExecuteScript_fnt_DiasDeCreditoCxCFactura()
        Try
            Dim dt As DataTable = Nothing
            ' This existence check uses SQL.SQLDisconectedSchema rather than SqlHelper; any
            ' returned row means an object with this name already exists.
            dt = SQL.SQLDisconectedSchema.ExecuteDatatable("Select name From sysobjects Where name = 'fnt_DiasDeCreditoCxCFactura'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            ' If the check returns Nothing, nothing is created, because AndAlso needs a non-null
            ' table with zero rows.
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(My.Resources.fnt_DiasDeCreditoCxCFactura, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_fnt_DiasDeCreditoCxCFactura: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same create-only-if-missing pattern, for FNT_SEMAFOROCLIENTECXCFACTURA.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
        Try
            Dim dt As DataTable = Nothing
            dt = SQL.SQLDisconectedSchema.ExecuteDatatable("Select name From sysobjects Where name = 'FNT_SEMAFOROCLIENTECXCFACTURA'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFOROCLIENTECXCFACTURA, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub
    ''' <summary>
    ''' Creates or updates the procedure: a missing one is created from the resource script, and an
    ''' existing one is redefined by turning the script into an ALTER.
    ''' </summary>
    Public Sub ExecuteScript_SP_CXC_CreateCuentaContable()
        Try
            Dim _Dt As DataTable = Nothing
            ' One returned row means the procedure already exists.
            _Dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'SP_CXC_CreateCuentaContable'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            ' Here a Nothing result counts as missing, so the CREATE script runs; the function
            ' installers skip creation in that case.
            If _Dt Is Nothing OrElse _Dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(My.Resources.SP_CXC_CreateCuentaContable, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Else
                ' String.Replace is case-sensitive and changes every occurrence, so each
                ' upper-case CREATE anywhere in the script text becomes ALTER, not only the
                ' leading keyword.
                SqlHelper.ExecuteNonQuery(My.Resources.SP_CXC_CreateCuentaContable.Replace("CREATE", "ALTER"), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_SP_CXC_CreateCuentaContable: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds fnt_SemaforoFechaCxCFactura on every call. It reads the date from the given
    ''' prefactura table, or from ePoliza when no table name is given.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA(ByVal tablaNamePrefacturas As String)
        Try
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'FNT_SEMAFOROFECHACXCFACTURA'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            ' The check and the DROP use the upper-case name, but the CREATE below uses mixed
            ' case; these are one object only under a case-insensitive database collation. A
            ' Nothing result also leads to the DROP.
            If dt Is Nothing OrElse dt.Rows.Count <> 0 Then
                SqlHelper.ExecuteNonQuery("DROP FUNCTION [dbo].[FNT_SEMAFOROFECHACXCFACTURA]", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
            Dim sb As New StringBuilder
            ' In Visual Basic a Nothing string compares equal to "", so a missing table name takes
            ' the ePoliza branch.
            If tablaNamePrefacturas <> "" Then
                sb.AppendLine("CREATE FUNCTION [dbo].[fnt_SemaforoFechaCxCFactura]")
                sb.AppendLine("(")
                sb.AppendLine("	-- Add the parameters for the function here")
                ' This branch accepts folios up to 20 characters. The ePoliza branch and the other
                ' rebuilt functions declare nvarchar(10), and SQL Server cuts longer arguments to
                ' the declared length.
                sb.AppendLine("	@#FACTURA nvarchar(20)")
                sb.AppendLine(")")
                sb.AppendLine("RETURNS datetime")
                sb.AppendLine("AS")
                sb.AppendLine("BEGIN")
                sb.AppendLine("	-- Declare the return variable here")
                sb.AppendLine("	DECLARE @FechaFactura datetime;")
                sb.AppendLine("	-- Add the T-SQL statements to compute the return value here")
                sb.AppendLine("	SELECT  @FechaFactura = InvoiceDate ")
                ' The table name is inserted as given, so it must name a table in the system
                ' database that has FolioNumber, InvoiceDate, isGenerated and num_Doc columns.
                sb.AppendLine("	FROM " + tablaNamePrefacturas)
                sb.AppendLine("	where FolioNumber = @#FACTURA")
                ' Only rows with isGenerated = 1 and num_Doc above zero match. If several rows
                ' match, the variable ends up with one of their values; if none match, it stays
                ' NULL.
                sb.AppendLine("	and isGenerated = 1")
                sb.AppendLine("	And num_Doc > 0")
                sb.AppendLine("	-- Return the result of the function")
                sb.AppendLine("	RETURN @FechaFactura;")
                sb.AppendLine("END")
            Else
                ' The fallback keeps the same function name and return type, so callers of the SQL
                ' function work with either source.
                sb.AppendLine("CREATE FUNCTION [dbo].[fnt_SemaforoFechaCxCFactura]")
                sb.AppendLine("(")
                sb.AppendLine("	-- Add the parameters for the function here")
                sb.AppendLine("	@#FACTURA nvarchar(10)")
                sb.AppendLine(")")
                sb.AppendLine("RETURNS datetime")
                sb.AppendLine("AS")
                sb.AppendLine("BEGIN")
                sb.AppendLine("	-- Declare the return variable here")
                sb.AppendLine("	DECLARE @FechaFactura datetime;")
                sb.AppendLine("	-- Add the T-SQL statements to compute the return value here")
                ' In the fallback, the date is the FechaDocumento of the ePoliza row whose
                ' NumReferencia equals the folio and whose TipoMovimiento is 'F'.
                sb.AppendLine("SELECT  @FechaFactura = FechaDocumento")
                sb.AppendLine("	FROM ePoliza")
                sb.AppendLine("	Where NumReferencia = @#FACTURA")
                sb.AppendLine("	and TipoMovimiento = 'F'")
                sb.AppendLine("	And num_Doc > 0")
                sb.AppendLine("	-- Return the result of the function")
                sb.AppendLine("	RETURN @FechaFactura;")
                sb.AppendLine("END")
            End If
            ' The DROP ran as a separate command, so CREATE FUNCTION is the only statement in this
            ' batch, as SQL Server requires.
            SqlHelper.ExecuteNonQuery(sb.ToString, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub

    ''' <summary>
    ''' Installs the client-id function from its resource script only when it is missing; a Nothing
    ''' check result skips creation.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA()
        Try
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'FNT_SEMAFOROIDCLIENTECXCFACTURA'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFOROIDCLIENTECXCFACTURA, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds FNT_SEMAFOROIDPREFACTURACXCFACTURA on every call. With a table name, it returns the
    ''' NUM_DOC of the generated prefactura that matches the folio.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA(ByVal tablaNamePrefacturas As String)
        Try
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'FNT_SEMAFOROIDPREFACTURACXCFACTURA'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            ' Any existing definition is dropped so the CREATE below does not collide with it.
            If dt Is Nothing OrElse dt.Rows.Count <> 0 Then
                SqlHelper.ExecuteNonQuery("DROP FUNCTION [dbo].[FNT_SEMAFOROIDPREFACTURACXCFACTURA]", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
            Dim sb As New StringBuilder
            If tablaNamePrefacturas <> "" Then
                sb.AppendLine("CREATE FUNCTION [dbo].[FNT_SEMAFOROIDPREFACTURACXCFACTURA]")
                sb.AppendLine("(")
                sb.AppendLine("	-- Add the parameters for the function here")
                sb.AppendLine("	@#FACTURA nvarchar(10)")
                sb.AppendLine(")")
                sb.AppendLine("RETURNS integer")
                sb.AppendLine("AS")
                sb.AppendLine("BEGIN")
                sb.AppendLine("	-- Declare the return variable here")
                sb.AppendLine("	DECLARE @IdPrefactura integer;")
                sb.AppendLine("	-- Add the T-SQL statements to compute the return value here")
                sb.AppendLine("	SELECT  @IdPrefactura = NUM_DOC  ")
                ' The table name is inserted as given and the match rules are the same as in the
                ' date function: FolioNumber equal to the argument, isGenerated = 1 and num_Doc
                ' above zero.
                sb.AppendLine("	FROM " + tablaNamePrefacturas)
                sb.AppendLine("	where FolioNumber = @#FACTURA")
                sb.AppendLine("	and isGenerated = 1")
                sb.AppendLine("	And num_Doc > 0")
                sb.AppendLine("	-- Return the result of the function")
                sb.AppendLine("	RETURN @IdPrefactura;")
                sb.AppendLine("END")
            Else
                ' Without a table name, the function body never assigns the variable, so the
                ' function always returns NULL.
                sb.AppendLine("CREATE FUNCTION [dbo].[FNT_SEMAFOROIDPREFACTURACXCFACTURA]")
                sb.AppendLine("(")
                sb.AppendLine("	-- Add the parameters for the function here")
                sb.AppendLine("	@#FACTURA nvarchar(10)")
                sb.AppendLine(")")
                sb.AppendLine("RETURNS integer")
                sb.AppendLine("AS")
                sb.AppendLine("BEGIN")
                sb.AppendLine("	-- Declare the return variable here")
                sb.AppendLine("	DECLARE @IdPrefactura integer;")
                sb.AppendLine("	-- Return the result of the function")
                sb.AppendLine("	RETURN @IdPrefactura;")
                sb.AppendLine("END")
            End If
            SqlHelper.ExecuteNonQuery(sb.ToString, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub

    ''' <summary>
    ''' Installs the RFC function from its resource script only when sysobjects has no object with
    ''' that name.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFORORFCCXCFACTURA()
        Try
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'FNT_SEMAFORORFCCXCFACTURA'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFORORFCCXCFACTURA, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_FNT_SEMAFORORFCCXCFACTURA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds fnt_SemaforoStatusCxCFactura on every call, reading StatusSemaforo from the
    ''' prefactura table when one is given.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA(ByVal tablaNamePrefacturas As String)
        Try
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'FNT_SEMAFOROSTATUSCXCFACTURA'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            ' The check and the DROP use the upper-case name, but the CREATE uses mixed case; they
            ' match only under a case-insensitive collation.
            If dt Is Nothing OrElse dt.Rows.Count <> 0 Then
                SqlHelper.ExecuteNonQuery("DROP FUNCTION [dbo].[FNT_SEMAFOROSTATUSCXCFACTURA]", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
            Dim sb As New StringBuilder
            If tablaNamePrefacturas <> "" Then
                sb.AppendLine("CREATE FUNCTION [dbo].[fnt_SemaforoStatusCxCFactura]")
                sb.AppendLine("(")
                sb.AppendLine("	-- Add the parameters for the function here")
                sb.AppendLine("	@#FACTURA nvarchar(10)")
                sb.AppendLine(")")
                sb.AppendLine("RETURNS nvarchar(10)")
                sb.AppendLine("AS")
                sb.AppendLine("BEGIN")
                sb.AppendLine("	-- Declare the return variable here")
                sb.AppendLine("	DECLARE @StatusCobro nvarchar(10);")
                sb.AppendLine("	-- Add the T-SQL statements to compute the return value here")
                sb.AppendLine("	SELECT  @StatusCobro = StatusSemaforo ")
                sb.AppendLine("	FROM " + tablaNamePrefacturas)
                sb.AppendLine("	where FolioNumber = @#FACTURA")
                sb.AppendLine("	and isGenerated = 1")
                sb.AppendLine("	And num_Doc > 0")
                sb.AppendLine("	-- Return the result of the function")
                ' isnull turns both a missing row and a NULL status into an empty string, so this
                ' function never returns NULL.
                sb.AppendLine("	RETURN isnull(@StatusCobro,'');")
                sb.AppendLine("END")
            Else
                sb.AppendLine("CREATE FUNCTION [dbo].[fnt_SemaforoStatusCxCFactura]")
                sb.AppendLine("(")
                sb.AppendLine("	-- Add the parameters for the function here")
                sb.AppendLine("	@#FACTURA nvarchar(10)")
                sb.AppendLine(")")
                sb.AppendLine("RETURNS nvarchar(10)")
                sb.AppendLine("AS")
                sb.AppendLine("BEGIN")
                sb.AppendLine("	-- Declare the return variable here")
                sb.AppendLine("	DECLARE @StatusCobro nvarchar(10);")
                ' With no table name, the variable is never set, so the function always returns
                ' the empty string.
                sb.AppendLine("	-- Return the result of the function")
                sb.AppendLine("	RETURN isnull(@StatusCobro,'');")
                sb.AppendLine("END")
            End If
            SqlHelper.ExecuteNonQuery(sb.ToString, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub
    ''' <summary>
    ''' Installs the telephone function from its resource script only when it is missing.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA()
        Try
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'FNT_SEMAFOROTELEFONOCXCFACTURA'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteDatatable(My.Resources.FNT_SEMAFOROTELEFONOCXCFACTURA, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub

    ''' <summary>
    ''' Installs the policy-id function only when it is missing; an existing definition is kept
    ''' unchanged.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROIDPOLIZA()
        Try
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'FNT_SEMAFOROIDPOLIZA'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFOROIDPOLIZA, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_FNT_SEMAFOROIDPOLIZA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub

    ''' <summary>
    ''' Installs the policy-series function with the same check-then-create steps; an existing
    ''' definition is kept unchanged.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()
        Try
            Dim dt As DataTable = Nothing
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'FNT_SEMAFOROSERIEPOLIZA'", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFOROSERIEPOLIZA, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim MensajeError As String = String.Format("CLS__ScriptsCxCDAL.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA: {0}", ex.Message)
            Console.WriteLine(MensajeError)
            Throw New System.Exception(MensajeError)
        End Try
    End Sub

End Class

End Namespace
