' Each public method creates its own CLS__ScriptsCxPDAL and runs one matching script method on it;
' the methods share no state and need no particular order. On failure, each writes "class.method:
' message" to the console and throws a new Exception carrying that same text. The original
' exception is not attached as InnerException, so callers receive only the message and not its
' type or stack.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace BusinessLayer
Public Class CLS__ScriptsCxPBAL


    ''' <summary>
    ''' Runs the matching data-layer script for invoice balances; any failure is reported and
    ''' rethrown as described above.
    ''' </summary>
    Public Sub ExecuteScript_fnt_CXP_SaldoXFactura()

        Try
            Dim Dal As New CLS__ScriptsCxPDAL
            Dal.ExecuteScript_fnt_CXP_SaldoXFactura()

        Catch oEx As Exception
            ' For example, a failure with message "timeout" gives
            ' "CLS__ScriptsCxPBAL.ExecuteScript_fnt_CXP_SaldoXFactura: timeout".
            Dim EResult As String = String.Format("{0}.{1}: {2}", _
                    "CLS__ScriptsCxPBAL", _
                    "ExecuteScript_fnt_CXP_SaldoXFactura", _
                    oEx.Message)

            Console.WriteLine(EResult)
            ' Callers catching this see a plain Exception whose Message is exactly the text
            ' printed above.
            Throw New Exception(EResult)
        End Try

    End Sub

    Public Sub ExecuteScript_fnt_CXP_Iva_DeFactura()

        Try
            Dim Dal As New CLS__ScriptsCxPDAL
            Dal.ExecuteScript_fnt_CXP_Iva_DeFactura()

        Catch oEx As Exception
            Dim EResult As String = String.Format("{0}.{1}: {2}", _
                    "CLS__ScriptsCxPBAL", _
                    "ExecuteScript_fnt_CXP_Iva_DeFactura", _
                    oEx.Message)

            Console.WriteLine(EResult)
            Throw New Exception(EResult)
        End Try

    End Sub

    Public Sub ExecuteScript_fnt_CXP_SaldoIva_DeFactura()

        Try
            Dim Dal As New CLS__ScriptsCxPDAL
            Dal.ExecuteScript_fnt_CXP_SaldoIva_DeFactura()

        Catch oEx As Exception
            Dim EResult As String = String.Format("{0}.{1}: {2}", _
                    "CLS__ScriptsCxPBAL", _
                    "ExecuteScript_fnt_CXP_SaldoIva_DeFactura", _
                    oEx.Message)

            Console.WriteLine(EResult)
            Throw New Exception(EResult)
        End Try

    End Sub

    ''' <summary>
    ''' Same wrap-and-rethrow steps as the other methods, but for the supplier RFC script.
    ''' </summary>
    Public Sub ExecuteScript_fnt_CXP_RFCProveedor()

        Try
            Dim Dal As New CLS__ScriptsCxPDAL
            Dal.ExecuteScript_fnt_CXP_RFCProveedor()


        Catch oEx As Exception
            Dim EResult As String = String.Format("{0}.{1}: {2}", _
                    "CLS__ScriptsCxPBAL", _
                    "ExecuteScript_fnt_CXP_RFCProveedor", _
                    oEx.Message)

            Console.WriteLine(EResult)
            Throw New Exception(EResult)
        End Try

    End Sub


    Public Sub ExecuteScript_CveBusqChequera()


        Try
            Dim Dal As New CLS__ScriptsCxPDAL
            Dal.ExecuteScript_CveBusqChequera()


        Catch oEx As Exception
            Dim EResult As String = String.Format("{0}.{1}: {2}", _
                    "CLS__ScriptsCxPBAL", _
                    "ExecuteScript_CveBusqChequera", _
                    oEx.Message)

            Console.WriteLine(EResult)
            Throw New Exception(EResult)
        End Try

    End Sub


    ''' <summary>
    ''' Same wrap-and-rethrow steps; the class and method names in the message text are typed
    ''' literals, so renaming the method does not update them.
    ''' </summary>
    Public Sub ExecuteScript_Pt18_idChequera()


        Try
            Dim Dal As New CLS__ScriptsCxPDAL
            Dal.ExecuteScript_Pt18_idChequera()


        Catch oEx As Exception
            Dim EResult As String = String.Format("{0}.{1}: {2}", _
                    "CLS__ScriptsCxPBAL", _
                    "ExecuteScript_Pt18_idChequera", _
                    oEx.Message)

            Console.WriteLine(EResult)
            Throw New Exception(EResult)
        End Try

    End Sub


End Class
End Namespace
