Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace BusinessLayer


''' <summary>
''' Each method runs one database setup script through a new CLS__ScriptsCxPDAL instance and handles
''' errors the same way.
''' </summary>
Public Class CLS__ScriptsCxPBAL
    ''' <summary>
    ''' Delegates to the data-layer method of the same name; the class keeps no fields, so each call
    ''' builds its own data-layer object and no state carries from one call to the next.
    ''' </summary>
    Public Sub ExecuteScript_fnt_CXP_SaldoXFactura()
        Try
            Dim scriptsBD As New CLS__ScriptsCxPDAL()
            scriptsBD.ExecuteScript_fnt_CXP_SaldoXFactura()

        Catch ex As System.Exception
            ' On failure, the message is prefixed with the class and method name, written to the
            ' console and rethrown as a plain System.Exception. The original exception is not
            ' attached as InnerException, so callers see only its text, not its type or stack.
            Dim msg As String = String.Format("CLS__ScriptsCxPBAL.ExecuteScript_fnt_CXP_SaldoXFactura: {0}", ex.Message)
            Console.WriteLine(msg)
            ' Because a plain System.Exception is thrown, a caller that catches only SqlException
            ' or another specific type will miss this failure and has to catch System.Exception
            ' instead.
            Throw New System.Exception(msg)
        End Try
    End Sub

    Public Sub ExecuteScript_fnt_CXP_Iva_DeFactura()
        Try
            Dim scriptsBD As New CLS__ScriptsCxPDAL()
            scriptsBD.ExecuteScript_fnt_CXP_Iva_DeFactura()

        Catch ex As System.Exception
            ' Worked example: if the data layer fails with the text "timeout", the caller receives
            ' "CLS__ScriptsCxPBAL.ExecuteScript_fnt_CXP_Iva_DeFactura: timeout", so the prefix
            ' identifies which script failed.
            Dim msg As String = String.Format("CLS__ScriptsCxPBAL.ExecuteScript_fnt_CXP_Iva_DeFactura: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try
    End Sub

    Public Sub ExecuteScript_fnt_CXP_SaldoIva_DeFactura()
        Try
            Dim scriptsBD As New CLS__ScriptsCxPDAL()
            scriptsBD.ExecuteScript_fnt_CXP_SaldoIva_DeFactura()


        Catch ex As System.Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPBAL.ExecuteScript_fnt_CXP_SaldoIva_DeFactura: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try
    End Sub

    Public Sub ExecuteScript_fnt_CXP_TOTAL_DeFactura()
        Try
            Dim scriptsBD As New CLS__ScriptsCxPDAL()
            ' The data-layer member is spelled Total while this method uses TOTAL; Visual Basic
            ' names are case-insensitive, so the call still binds to that member, and a rename on
            ' either side that changes only case has no effect.
            scriptsBD.ExecuteScript_fnt_CXP_Total_DeFactura()

        Catch ex As System.Exception
            ' The prefix uses this method's own casing, TOTAL, so the logged text differs in case
            ' from the data-layer name.
            Dim msg As String = String.Format("CLS__ScriptsCxPBAL.ExecuteScript_fnt_CXP_TOTAL_DeFactura: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try
    End Sub

    Public Sub ExecuteScript_fnt_CXP_RFCProveedor()
        Try
            Dim scriptsBD As New CLS__ScriptsCxPDAL()
            scriptsBD.ExecuteScript_fnt_CXP_RFCProveedor()

        Catch ex As System.Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPBAL.ExecuteScript_fnt_CXP_RFCProveedor: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try
    End Sub
    ''' <summary>
    ''' These last two methods call scripts whose names lack the fnt_CXP part, but they use the same
    ''' data-layer class and the same wrap-and-rethrow handling.
    ''' </summary>
    Public Sub ExecuteScript_CveBusqChequera()
        Try
            Dim scriptsBD As New CLS__ScriptsCxPDAL()
            scriptsBD.ExecuteScript_CveBusqChequera()

        Catch ex As System.Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPBAL.ExecuteScript_CveBusqChequera: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try
    End Sub
    ''' <summary>
    ''' A new script method should follow this shape and keep its message prefix equal to its own
    ''' name, so failures stay traceable.
    ''' </summary>
    Public Sub ExecuteScript_Pt18_idChequera()
        Try
            Dim scriptsBD As New CLS__ScriptsCxPDAL()
            scriptsBD.ExecuteScript_Pt18_idChequera()

        Catch ex As System.Exception
            Dim msg As String = String.Format("CLS__ScriptsCxPBAL.ExecuteScript_Pt18_idChequera: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try
    End Sub

End Class
End Namespace
