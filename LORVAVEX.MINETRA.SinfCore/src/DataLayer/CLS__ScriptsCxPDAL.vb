' Prepares the database for the accounts-payable queries and fills in missing header data. Each
' ExecuteScript_fnt_* method looks a function name up in sysobjects and, when nothing has that
' name, runs the SQL text stored in the project resources to create it. fnt_CXP_Iva_DeFactura is
' instead re-sent as ALTER FUNCTION when it exists, so its body is refreshed on every call. The
' two remaining methods load a header table through CLS_BookDataset, fill blank fields in memory
' and write the changes back with Update. Each method logs a failure to the console and rethrows
' it as a new Exception prefixed with a method label.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DataLayer
Public Class CLS__ScriptsCxPDAL
    ''' <summary>
    ''' Validar si existe la funcion fnt_CXP_SaldoXFactura, si no existe la crea
    ''' </summary>
    Public Sub ExecuteScript_fnt_CXP_SaldoXFactura()
        Dim dt As DataTable = Nothing

        Try
            ' Any object with this name, of any type, counts as present. An existing function is
            ' left untouched even if the resource script has changed.
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'fnt_CXP_SaldoXFactura'", SystemConnectionString)
            ' A Nothing result skips creation without raising an error.
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(My.Resources.fnt_CXP_SaldoXFactura, SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPDAL.ExecuteScript_fnt_CXP_SaldoXFactura: {0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Crea o Actualiza fnt_CXP_Iva_DeFactura
    ''' </summary>
    Public Sub ExecuteScript_fnt_CXP_Iva_DeFactura()
        Dim dt As DataTable = Nothing

        Try
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'fnt_CXP_Iva_DeFactura'", SystemConnectionString)
            ' The script is read before the branch because both branches send it.
            Dim sql As String = My.Resources.fnt_CXP_Iva_DeFactura
            'La funcion no existe, entonces se crea
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(sql, SystemConnectionString)
            Else
                'La funcion existe, entonces se actualiza
                sql = sql.Replace("CREATE FUNCTION", "ALTER FUNCTION")
                SqlHelper.ExecuteNonQuery(sql, SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPDAL.fnt_CXP_Iva_DeFactura: {0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Crea fnt_CXP_SaldoIva_DeFactura si no existe
    ''' </summary>
    Public Sub ExecuteScript_fnt_CXP_SaldoIva_DeFactura()
        Dim dt As DataTable = Nothing

        Try
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'fnt_CXP_SaldoIva_DeFactura'", SystemConnectionString)
            Dim sql As String = My.Resources.fnt_CXP_SaldoIva_DeFactura
            'La funcion no existe, entonces se crea
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(sql, SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPDAL.fnt_CXP_SaldoIva_DeFactura: {0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Crea fnt_CXP_Total_DeFactura si no existe
    ''' </summary>
    Public Sub ExecuteScript_fnt_CXP_Total_DeFactura()
        Dim dt As DataTable = Nothing

        Try
            ' The name is written in capitals here, so finding a function created with other
            ' casing depends on a case-insensitive database collation.
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'fnt_CXP_TOTAL_DEFACTURA'", SystemConnectionString)
            Dim sql As String = My.Resources.fnt_CXP_TOTAL_DEFACTURA
            'La funcion no existe, entonces se crea
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(sql, SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPDAL.ExecuteScript_fnt_CXP_Total_DeFactura: {0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Crea fnt_CXP_RFCProveedor
    ''' </summary>
    Public Sub ExecuteScript_fnt_CXP_RFCProveedor()
        Dim dt As DataTable = Nothing

        Try
            dt = SqlHelper.ExecuteDatatable("Select name From sysobjects Where name = 'fnt_CXP_RFCProveedor'", SystemConnectionString)
            Dim sql As String = My.Resources.fnt_CXP_RFCProveedor
            'La funcion no existe, entonces se crea
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                SqlHelper.ExecuteNonQuery(sql, SystemConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPDAL.fnt_CXP_RFCProveedor: {0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Actualiza el encabezado de cxpTab20 si la chequera no traia la clave de busqueda, la pone por default con con CHE
    ''' </summary>
    Public Sub ExecuteScript_CveBusqChequera()
        Dim dt As Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset

        Try
            ' Only rows with num_doc > 0 are loaded. Edits below change HeaderTable in memory and
            ' reach the database only through Update.
            dt = New Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("cxpTab20", "num_doc > 0")
            For Each row As DataRow In dt.HeaderTable.Rows
                ' ToString turns DBNull into an empty string, so null, empty and all-blank keys
                ' all receive CHE.
                If String.IsNullOrEmpty(row("CveBusqDefault").ToString.Trim) Then
                    row("CveBusqDefault") = "CHE"
                End If
            Next
            dt.Update()
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPDAL.ExecuteScript_CveBusqChequera: {0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Actualiza el campo idChequera18 de chequeras que no lo tiene si este campo se agrego recientemente en la creacion de tablas
    ''' </summary>
    Public Sub ExecuteScript_Pt18_idChequera()
        Dim dt As Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset

        Try
            dt = New Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("cxpDB00pt18", "num_doc > 0")
            For Each row As DataRow In dt.HeaderTable.Rows
                ' Rows that already have an id are skipped, so running this again touches only
                ' rows still lacking one.
                If String.IsNullOrEmpty(row("idChequera18").ToString.Trim) Then
                    Dim objChqbal As New Global.LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ChequerasBAL
                    Dim ctaChqInfo As New Global.LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_ChequeraInfo
                    ' CveBan18 is the lookup key. When GetChequeraInfo finds no chequera, the row
                    ' stays blank and is tried again on the next run.
                    Dim ctaContable As String = row("CveBan18").ToString.Trim
                    ctaChqInfo = objChqbal.GetChequeraInfo(ctaContable)
                    If ctaChqInfo IsNot Nothing Then
                        row("idChequera18") = ctaChqInfo.Id
                    End If
                End If
            Next
            ' A single Update after the loop saves every filled row together.
            dt.Update()
        Catch ex As Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPDAL.ExecuteScript_Pt18_idChequera: {0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub
End Class
End Namespace
