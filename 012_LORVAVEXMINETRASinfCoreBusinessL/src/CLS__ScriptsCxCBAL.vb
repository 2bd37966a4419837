Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

#Region " Script Business Class "

''' <summary>
''' Installs or updates the SQL Server functions behind the invoice flags. Each public method
''' writes a failure to the console and rethrows a new Exception that holds only the prefixed
''' message text.
''' </summary>
Public Class CLS__ScriptsCxCBAL

#Region " Methods "

    ''' <summary>
    ''' Obtiene el script para crear la funcion semaforo.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 22/07/2017
    ''' </comentarios>
    Public Sub ExecuteScript_fnt_SemaforoSaldoCxCFactura()
        ' The data layer runs the script; this layer only adds the error wrapping.
        Try
            Dim FunctionsDAL As CLS__ScriptsCxCDAL = New CLS__ScriptsCxCDAL()
            FunctionsDAL.ExecuteScript_fnt_SemaforoSaldoCxCFactura()
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_fnt_SemaforoSaldoCxCFactura: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el script para crear la funcion de dias de credito.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 09/10/2019
    ''' </comentarios>
    Public Sub ExecuteScript_fnt_DiasDeCreditoCxCFactura()
        Try
            ' Looks in sysobjects for a scalar, inline or table-valued function with this
            ' name, either T-SQL or CLR. When no row matches, ExecuteScalar returns Nothing.
            Dim sqlBase As String = "SELECT id FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[FNT_DIASDECREDITOCXCFACTURA]') AND [type] IN ( N'FN', N'IF', N'TF', N'FS', N'FT' );"
            Dim objResult As Object = SqlHelper.ExecuteScalar(sqlBase, CONFIG.SystemConnectionString)
            Dim scriptModificate As String

            ' Creamos la funcion que necesitamos.
            If objResult Is Nothing OrElse objResult Is DBNull.Value Then
                ' The embedded script refers to the table named eClient. It is first created
                ' exactly as written.
                SqlHelper.ExecuteNonQuery(My.Resources.fnt_DiasDeCreditoCxCFactura.ToString(), CONFIG.SystemConnectionString)
            End If
            ' Actualizamos la funcion que necesitamos.
            sqlBase = "(select top 1 TAB_ENC FROM dbMAESTRA where CVE_BLOQ=(select top 1 CVE_BLOQ from dbconf_bloq where des_bloq='eClient'))"
            Dim TableName As String = Convert.ToString(SqlHelper.ExecuteScalar(sqlBase, CONFIG.SystemConnectionString))
            ' When the configured table differs, every occurrence of the text eClient in the
            ' script is replaced. For example, with table tblClientes, "eClient.RFC" becomes
            ' "tblClientes.RFC", and any identifier that contains eClient changes too.
            If Not String.IsNullOrEmpty(TableName) AndAlso TableName <> "eClient" Then
                ' CREATE becomes ALTER because by this point the function already exists,
                ' either from before or from the step above. Replace is case-sensitive, so
                ' only this exact spelling is switched.
                scriptModificate = My.Resources.fnt_DiasDeCreditoCxCFactura.ToString().Replace("eClient", TableName).Replace("CREATE FUNCTION", "ALTER FUNCTION")
                objResult = SqlHelper.ExecuteScalar(scriptModificate, CONFIG.SystemConnectionString)
            End If

        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_fnt_SemaforoSaldoCxCFactura: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub


    ''' <summary>
    ''' Obtiene el script para crear el sp que llena el diferido en la venta.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 23/07/2017
    ''' </comentarios>
    Public Sub ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
        Try
            Dim FunctionsDAL As CLS__ScriptsCxCDAL = New CLS__ScriptsCxCDAL()
            FunctionsDAL.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA()
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROCLIENTECXCFACTURA: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el script para crear las cuentas contables necesarias en las captura que generan cxc.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 05/01/2018
    ''' </comentarios>
    Public Sub ExecuteScript_SP_CXC_CreateCuentaContable()
        Try
            Dim FunctionsDAL As CLS__ScriptsCxCDAL = New CLS__ScriptsCxCDAL()
            FunctionsDAL.ExecuteScript_SP_CXC_CreateCuentaContable()
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_SP_CXC_CreateCuentaContable: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el script de la funcion que marca las facturas con problema con una fecha anterior a la actual.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 05/01/2018
    ''' </comentarios>
    Public Sub ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA()
        Try
            Dim HeaderTable As String = ""
            ' Passes the prefactura header table name to the data layer. It is an empty string
            ' when no folio book, folio row or invoice book is found.
            HeaderTable = GetTableNamePreFacturas()
            Dim FunctionsDAL As CLS__ScriptsCxCDAL = New CLS__ScriptsCxCDAL()
            FunctionsDAL.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA(HeaderTable)
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el script de la funcion que marca las facturas con problema debido a que se asigno un beneficiario sin aplicar.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 01/08/2019
    ''' </comentarios>
    Public Sub ExecuteScript_FNT_SEMAFOROIDCLIENTECXCFACTURA()
        Try
            ' Uses the same create-then-adapt sequence as
            ' ExecuteScript_fnt_DiasDeCreditoCxCFactura, applied to
            ' FNT_SEMAFOROIDCLIENTECXCFACTURA.
            Dim sqlBase As String = "SELECT id FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[FNT_SEMAFOROIDCLIENTECXCFACTURA]') AND [type] IN ( N'FN', N'IF', N'TF', N'FS', N'FT' );"
            Dim objResult As Object = SqlHelper.ExecuteScalar(sqlBase, CONFIG.SystemConnectionString)
            Dim scriptModificate As String

            ' Creamos la funcion que necesitamos.
            If objResult Is Nothing OrElse objResult Is DBNull.Value Then
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFOROIDCLIENTECXCFACTURA.ToString(), CONFIG.SystemConnectionString)
            End If
            ' Actualizamos la funcion que necesitamos.
            sqlBase = "(select top 1 TAB_ENC FROM dbMAESTRA where CVE_BLOQ=(select top 1 CVE_BLOQ from dbconf_bloq where des_bloq='eClient'))"
            Dim TableName As String = Convert.ToString(SqlHelper.ExecuteScalar(sqlBase, CONFIG.SystemConnectionString))
            ' Runs on every call, so the function is altered again whenever the configured
            ' client table is not eClient.
            If Not String.IsNullOrEmpty(TableName) AndAlso TableName <> "eClient" Then
                scriptModificate = My.Resources.FNT_SEMAFOROIDCLIENTECXCFACTURA.ToString().Replace("eClient", TableName).Replace("CREATE FUNCTION", "ALTER FUNCTION")
                objResult = SqlHelper.ExecuteScalar(scriptModificate, CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el script de la funcion que marca las facturas con problema debido a que alguna prefactura no es la que aparece
    ''' en las prefacturas asociadas. Incluye el numero de la prefacura asociada.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 06/01/2018
    ''' </comentarios>
    Public Sub ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA()
        Try
            Dim HeaderTable As String = ""
            ' Uses the same header table lookup as ExecuteScript_FNT_SEMAFOROFECHACXCFACTURA.
            ' An empty name is passed on as is.
            HeaderTable = GetTableNamePreFacturas()
            Dim FunctionsDAL As CLS__ScriptsCxCDAL = New CLS__ScriptsCxCDAL()
            FunctionsDAL.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA(HeaderTable)
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROIDPREFACTURACXCFACTURA: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el script de la funcion que marca las facturas con problema debido a que el rfc del beneficiario asociado es distinto
    ''' al rfc del CFDI.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 05/10/2018
    ''' </comentarios>
    Public Sub ExecuteScript_FNT_SEMAFORORFCCXCFACTURA()
        Try


            ' Uses the same create-then-adapt sequence, applied to FNT_SEMAFORORFCCXCFACTURA.
            Dim sqlBase As String = "SELECT id FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[FNT_SEMAFORORFCCXCFACTURA]') AND [type] IN ( N'FN', N'IF', N'TF', N'FS', N'FT' );"
            Dim objResult As Object = SqlHelper.ExecuteScalar(sqlBase, CONFIG.SystemConnectionString)
            Dim scriptModificate As String

            ' Creamos la funcion que necesitamos.
            If objResult Is Nothing OrElse objResult Is DBNull.Value Then
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFORORFCCXCFACTURA.ToString(), CONFIG.SystemConnectionString)
            End If
            ' Actualizamos la funcion que necesitamos.
            sqlBase = "(select top 1 TAB_ENC FROM dbMAESTRA where CVE_BLOQ=(select top 1 CVE_BLOQ from dbconf_bloq where des_bloq='eClient'))"
            Dim TableName As String = Convert.ToString(SqlHelper.ExecuteScalar(sqlBase, CONFIG.SystemConnectionString))
            If Not String.IsNullOrEmpty(TableName) AndAlso TableName <> "eClient" Then
                ' Both replacements work on the embedded script, not on the function already
                ' in the database, so any changes made to it in the database are overwritten.
                scriptModificate = My.Resources.FNT_SEMAFORORFCCXCFACTURA.ToString().Replace("eClient", TableName).Replace("CREATE FUNCTION", "ALTER FUNCTION")
                objResult = SqlHelper.ExecuteScalar(scriptModificate, CONFIG.SystemConnectionString)
            End If

        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFORORFCCXCFACTURA: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el script de la funcion que marca las facturas con problema debido a que el estatus de la prefactura no
    ''' ha cumplido los requisitos para poder generar el CFDI.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 06/01/2018
    ''' </comentarios>
    Public Sub ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA()
        Try
            Dim HeaderTable As String = ""
            ' Uses the same header table lookup. The data layer receives an empty string when
            ' no prefactura book is found.
            HeaderTable = GetTableNamePreFacturas()
            Dim FunctionsDAL As CLS__ScriptsCxCDAL = New CLS__ScriptsCxCDAL()
            FunctionsDAL.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA(HeaderTable)
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROSTATUSCXCFACTURA: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el script de la funcion que verifica si existe telefono en el beneficiario asociado.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 20/06/2018
    ''' </comentarios>
    Public Sub ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA()
        Try
            ' Uses the same create-then-adapt sequence, applied to
            ' FNT_SEMAFOROTELEFONOCXCFACTURA.
            Dim sqlBase As String = "SELECT id FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[FNT_SEMAFOROTELEFONOCXCFACTURA]') AND [type] IN ( N'FN', N'IF', N'TF', N'FS', N'FT' );"
            Dim objResult As Object = SqlHelper.ExecuteScalar(sqlBase, CONFIG.SystemConnectionString)
            Dim scriptModificate As String

            ' Creamos la funcion que necesitamos.
            If objResult Is Nothing OrElse objResult Is DBNull.Value Then
                SqlHelper.ExecuteNonQuery(My.Resources.FNT_SEMAFOROTELEFONOCXCFACTURA.ToString(), CONFIG.SystemConnectionString)
            End If
            ' Actualizamos la funcion que necesitamos.
            sqlBase = "(select top 1 TAB_ENC FROM dbMAESTRA where CVE_BLOQ=(select top 1 CVE_BLOQ from dbconf_bloq where des_bloq='eClient'))"
            Dim TableName As String = Convert.ToString(SqlHelper.ExecuteScalar(sqlBase, CONFIG.SystemConnectionString))
            If Not String.IsNullOrEmpty(TableName) AndAlso TableName <> "eClient" Then
                scriptModificate = My.Resources.FNT_SEMAFOROTELEFONOCXCFACTURA.ToString().Replace("eClient", TableName).Replace("CREATE FUNCTION", "ALTER FUNCTION")
                objResult = SqlHelper.ExecuteScalar(scriptModificate, CONFIG.SystemConnectionString)
            End If
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROTELEFONOCXCFACTURA: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el nombre de la tabla relacionada con las prefacturas.
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 26/12/2017
    ''' </comentarios>
    Public Function GetTableNamePreFacturas() As String
        ' Returns an empty string, never Nothing, when the folio book, a matching folio row or
        ' the invoice book is missing. Callers receive that empty name without a check.
        Dim HeaderTable As String = ""
        Try


            ' The folio book is the starting point: its rows record which book holds the
            ' prefactura headers.
            Dim pf_bookInfo As CLS_BookInfo = New CLS_Book().GetBook("eFact_Folios")
            If pf_bookInfo Is Nothing Then Return HeaderTable

            ' The header table name comes from book metadata and is concatenated directly into
            ' the SQL text.
            Dim query As String = "SELECT * FROM " & pf_bookInfo.HeaderTableName
            ' Only folios with OperationType 1 and a positive num_doc are considered. Only the
            ' first row returned decides the invoice book.
            query &= " WHERE OperationType = 1 AND num_doc > 0"

            Dim dt_folios As DataTable = SqlHelper.ExecuteDatatable(query, CONFIG.SystemConnectionString)
            If dt_folios.Rows.Count = 0 Then Return HeaderTable

            ' bookId must parse as an integer. A blank or non-numeric value throws and reaches
            ' the caller as the wrapped exception below.
            Dim bookId As Integer = CType(dt_folios.Rows(0)("bookId").ToString().Trim(), Integer)

            ' The same name is resolved here by Id instead of by code, so the book found is
            ' the one the folio row points to.
            Dim facBookInfo As CLS_BookInfo = New CLS_Book().GetBook(bookId)
            If facBookInfo Is Nothing Then Return HeaderTable

            HeaderTable = facBookInfo.HeaderTableName

            Return HeaderTable
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.GetTableNamePreFacturas: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Function

    ''' <summary>
    ''' Obtiene el script para la funcion que obtiene el Id de la poliza de Provision para las facturas de Ventas.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 13/03/2018
    ''' </comentarios>
    Public Sub ExecuteScript_FNT_SEMAFOROIDPOLIZA()
        Try
            Dim FunctionsDAL As CLS__ScriptsCxCDAL = New CLS__ScriptsCxCDAL()
            FunctionsDAL.ExecuteScript_FNT_SEMAFOROIDPOLIZA()
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROIDPOLIZA: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el script para la funcion que obtiene la serie de la poliza de Provision para las facturas de Ventas.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <comentarios>
    ''' Creado: 13/03/2018
    ''' </comentarios>
    Public Sub ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()
        Try
            Dim FunctionsDAL As CLS__ScriptsCxCDAL = New CLS__ScriptsCxCDAL()
            FunctionsDAL.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA()
        Catch ex As Exception
            Dim message As String = String.Format("CLS__ScriptsCxCBAL.ExecuteScript_FNT_SEMAFOROSERIEPOLIZA: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

#End Region

End Class

#End Region
