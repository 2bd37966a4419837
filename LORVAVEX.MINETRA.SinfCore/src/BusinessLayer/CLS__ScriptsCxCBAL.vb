' Installs and adjusts the cxc invoice and policy database functions, with one public Sub per
' function. Some Subs hand the work to CLS__ScriptsCxCDAL; those whose function depends on it also
' pass the pre-invoice header table found by GetTableNamePreFacturas. The others work inline. They
' check sysobjects for the function and create it from an embedded resource script if it is
' absent. When the client block is mapped to a table other than eClient, they rewrite that script
' and run it as an ALTER. Every member reports failure by writing a prefixed message to the
' console and throwing a new Exception.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Utility
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.DefaultBooks

Namespace BusinessLayer
Public Class CLS__ScriptsCxCBAL

#Region "Declaraciones"


#End Region

#Region "Negocios"
    ''' <summary>
    ''' Ejecuta el script de la funcion del semaforo de saldo de cxcFactura
    ''' </summary>
    Public Sub ExecuteScript_fnt_SemaforoSaldoCxCFactura()
        ' Any failure is written to the console and rethrown as a plain Exception whose message is
        ' the class and method name plus the original message. The original exception is not
        ' attached, so its type and stack do not travel with it.
        Try
            Dim cxcDAL As New CLS__ScriptsCxCDAL()
            cxcDAL.ExecuteScript_fnt_SemaforoSaldoCxCFactura()
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_fnt_SemaforoSaldoCxCFactura: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub
    ''' <summary>
    ''' Ejecuta el script para crear la funcion de dias de credito de cxcFactura
    ''' </summary>
    Public Sub ExecuteScript_fnt_DiasDeCreditoCxCFactura()
        Try
            ' Looks the function up by name in sysobjects across all user-defined function types:
            ' scalar, inline table, multi-statement table, and the CLR scalar and table kinds.
            ' When no row matches, the result is Nothing.
            Dim resp = SqlHelper.ExecuteScalar("SELECT id FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[FNT_DIASDECREDITOCXCFACTURA]') AND [type] IN ( N'FN', N'IF', N'TF', N'FS', N'FT' );", CONFIG.SystemConnectionString)
            ' Nothing, DBNull or a zero id all count as absent, and only then is the embedded
            ' CREATE script run, so repeated calls do not create the function twice.
            If resp Is Nothing _
                OrElse resp Is DBNull.Value _
                OrElse resp = 0 Then

                'crear funcion
                SqlHelper.ExecuteNonQuery(My.Resources.fnt_DiasDeCreditoCxCFactura.ToString(), CONFIG.SystemConnectionString)
            End If

            'modificar funcion
            Dim tablename as string = Convert.ToString(SqlHelper.ExecuteScalar("(select top 1 TAB_ENC FROM dbMAESTRA where CVE_BLOQ=(select top 1 CVE_BLOQ from dbconf_bloq where des_bloq='eClient'))", CONFIG.SystemConnectionString))
            ' Comes after the create step because it issues ALTER FUNCTION, which needs the
            ' function to exist. For example, if the block maps to tblClientes, every eClient in
            ' the script becomes tblClientes and CREATE FUNCTION becomes ALTER FUNCTION.
            ' String.Replace is case-sensitive, so only those exact spellings change.
            If Not String.IsNullOrEmpty(tablename) AndAlso tablename <> "eClient" Then
                ' Runs on every call whenever the mapping differs, not only right after creation,
                ' so the function follows the current client table mapping.
                SqlHelper.ExecuteScalar(My.Resources.fnt_DiasDeCreditoCxCFactura.ToString().Replace("eClient", tablename).Replace("CREATE FUNCTION", "ALTER FUNCTION"), CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_fnt_SemaforoSaldoCxCFactura: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub
    ''' <summary>
    ''' Ejecuta el script para obtener el semaforo de cxcFactura
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
        Try
            Dim cxcDAL As New CLS__ScriptsCxCDAL()
            cxcDAL.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the Subs that pass a pre-invoice table name, this one calls the data layer with no
    ''' arguments.
    ''' </summary>
    Public Sub ExecuteScript_SP_CXC_CreateCuentaContable()
        Try
            Dim cxcDAL As New CLS__ScriptsCxCDAL()
            cxcDAL.ExecuteScript_SP_CXC_CreateCuentaContable()
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_SP_CXC_CreateCuentaContable: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Ejecuta el script para obtener el semaforo de cxcFactura
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA()
        Try
            Dim TableNameFact As String = ""
            ' The table name can be an empty string when no folio book, matching row or referenced
            ' book is found; it is passed to the data layer as it is.
            TableNameFact = GetTableNamePreFacturas()

            Dim cxcDAL As New CLS__ScriptsCxCDAL()
            cxcDAL.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA(TableNameFact)
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    Public Sub ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA()
        Try

            ' Same create-then-alter sequence as the credit-days function, here for
            ' FNT_SEMAFOROIDCLIENTECXCFACTURA and its own resource script.
            Dim resp = SqlHelper.ExecuteScalar("SELECT id FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[FNT_SEMAFOROIDCLIENTECXCFACTURA]') AND [type] IN ( N'FN', N'IF', N'TF', N'FS', N'FT' );", CONFIG.SystemConnectionString)
            If resp Is Nothing _
                OrElse resp Is DBNull.Value _
                OrElse resp = 0 Then

                'crear funcion
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFOROIDCLIENTECXCFACTURA.ToString(), CONFIG.SystemConnectionString)
            End If

            'modificar funcion
            Dim tablename as string = Convert.ToString(SqlHelper.ExecuteScalar("(select top 1 TAB_ENC FROM dbMAESTRA where CVE_BLOQ=(select top 1 CVE_BLOQ from dbconf_bloq where des_bloq='eClient'))", CONFIG.SystemConnectionString))
            If Not String.IsNullOrEmpty(tablename) AndAlso tablename <> "eClient" Then
                SqlHelper.ExecuteScalar(My.Resources.FNT_SEMAFOROIDCLIENTECXCFACTURA.ToString().Replace("eClient", tablename).Replace("CREATE FUNCTION", "ALTER FUNCTION"), CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    Public Sub ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA()
        Try
            Dim TableNameFact As String = ""
            ' Depends on the pre-invoice header table in the same way as the date function above.
            TableNameFact = GetTableNamePreFacturas()

            Dim cxcDAL As New CLS__ScriptsCxCDAL()
            cxcDAL.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA(TableNameFact)
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub
    Public Sub ExecuteScript_FNT_SEMAFORORFCCXCFACTURA()
        Try

            ' Same create-then-alter sequence, for FNT_SEMAFORORFCCXCFACTURA and its resource
            ' script.
            Dim resp = SqlHelper.ExecuteScalar("SELECT id FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[FNT_SEMAFORORFCCXCFACTURA]') AND [type] IN ( N'FN', N'IF', N'TF', N'FS', N'FT' );", CONFIG.SystemConnectionString)
            If resp Is Nothing _
                OrElse resp Is DBNull.Value _
                OrElse resp = 0 Then

                'crear funcion
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFORORFCCXCFACTURA.ToString(), CONFIG.SystemConnectionString)
            End If

            'modificar funcion
            Dim tablename as string = Convert.ToString(SqlHelper.ExecuteScalar("(select top 1 TAB_ENC FROM dbMAESTRA where CVE_BLOQ=(select top 1 CVE_BLOQ from dbconf_bloq where des_bloq='eClient'))", CONFIG.SystemConnectionString))
            If Not String.IsNullOrEmpty(tablename) AndAlso tablename <> "eClient" Then
                SqlHelper.ExecuteScalar(My.Resources.FNT_SEMAFORORFCCXCFACTURA.ToString().Replace("eClient", tablename).Replace("CREATE FUNCTION", "ALTER FUNCTION"), CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFORORFCCXCFACTURA: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    Public Sub ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA()
        Try
            Dim TableNameFact As String = ""
            ' Resolves the pre-invoice table first, as the other invoice functions handled by the
            ' data layer do.
            TableNameFact = GetTableNamePreFacturas()

            Dim cxcDAL As New CLS__ScriptsCxCDAL()
            cxcDAL.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA(TableNameFact)
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    Public Sub ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA()
        Try

            ' Same create-then-alter sequence, for FNT_SEMAFOROTELEFONOCXCFACTURA and its resource
            ' script.
            Dim resp = SqlHelper.ExecuteScalar("SELECT id FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[FNT_SEMAFOROTELEFONOCXCFACTURA]') AND [type] IN ( N'FN', N'IF', N'TF', N'FS', N'FT' );", CONFIG.SystemConnectionString)
            If resp Is Nothing _
                OrElse resp Is DBNull.Value _
                OrElse resp = 0 Then

                'crear funcion
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFOROTELEFONOCXCFACTURA.ToString(), CONFIG.SystemConnectionString)
            End If

            'modificar funcion
            Dim tablename as string = Convert.ToString(SqlHelper.ExecuteScalar("(select top 1 TAB_ENC FROM dbMAESTRA where CVE_BLOQ=(select top 1 CVE_BLOQ from dbconf_bloq where des_bloq='eClient'))", CONFIG.SystemConnectionString))
            If Not String.IsNullOrEmpty(tablename) AndAlso tablename <> "eClient" Then
                SqlHelper.ExecuteScalar(My.Resources.FNT_SEMAFOROTELEFONOCXCFACTURA.ToString().Replace("eClient", tablename).Replace("CREATE FUNCTION", "ALTER FUNCTION"), CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the header table of the pre-invoice book. It reads the eFact_Folios header table,
    ''' takes the bookId of the first row with OperationType 1 and num_doc above zero, and returns
    ''' that book's HeaderTableName. It returns an empty string when the folio book, a matching row
    ''' or the referenced book is missing.
    ''' </summary>
    Public Function GetTableNamePreFacturas() As String
        Dim TableName As String = ""

        Try
            'obtiene el tablename de preFactura
            Dim bookbll As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book()
            Dim bookEO As eBook.EntityObjects.CLS_BookInfo
            'Obtenemos el book de facturación electrónica
            bookEO = bookbll.GetBook("eFact_Folios")
            If bookEO IsNot Nothing Then
                ' The header table name from book metadata is concatenated into the query. With no
                ' ORDER BY, the row used below is whichever one the server returns first.
                Dim sqlquery As String = "SELECT * FROM " & bookEO.HeaderTableName & " WHERE OperationType = 1 AND num_doc > 0"
                'Obtenemos el id del book de pre-facturas
                Dim datos As DataTable = SqlHelper.ExecuteDatatable(sqlquery, CONFIG.SystemConnectionString)
                If datos.Rows.Count <> 0 Then
                    ' bookId is trimmed and converted with CInt, so an empty or non-numeric value
                    ' throws and is rethrown with this method's prefix.
                    Dim preFacturaId As Integer = CInt(datos.Rows(0)("bookId").ToString().Trim())
                    Dim bookPreFacturaEO As eBook.EntityObjects.CLS_BookInfo
                    'Obtenemos el nombre de la tabla de pre-facturas
                    bookPreFacturaEO = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book()).GetBook(preFacturaId)
                    If bookPreFacturaEO IsNot Nothing Then
                        TableName = bookPreFacturaEO.HeaderTableName
                    End If
                End If
            End If
            Return TableName
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.GetTableNamePreFacturas: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' The policy functions take no table name and are handed to the data layer with no checks of
    ''' their own.
    ''' </summary>
    Public Sub ExecuteScript_FNT_SEMAFOROIDPOLIZA()
        Try

            Dim cxcDAL As New CLS__ScriptsCxCDAL()
            cxcDAL.ExecuteScript_FNT_SEMAFOROIDPOLIZA()
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROIDPOLIZA: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub
    Public Sub ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()
        Try

            Dim cxcDAL As New CLS__ScriptsCxCDAL()
            cxcDAL.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

#End Region

End Class
End Namespace
