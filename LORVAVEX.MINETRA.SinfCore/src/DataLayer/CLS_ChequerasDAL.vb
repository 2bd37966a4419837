' Reads and updates checkbook configuration rows stored in the header table of the book named by
' BookName; that table's physical name is looked up on every call through GetHeaderTableName with
' the system connection string. The help-table and folio methods are shared, while the
' GetChequeraInfo lookups are instance methods that fetch rows by account key, optionally also by
' document id, and pass the first row to a private mapper that fills a CLS_ChequeraInfo. Every
' query skips rows whose num_doc is not positive. Each method catches any failure, writes it to
' the console and throws a new Exception whose message starts with a method name; the original
' exception is not attached as the inner exception.
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.PROCNASA
Namespace DataLayer
Public Class CLS_ChequerasDAL

#Region "Constantes"
    ''' <summary>
    ''' Book identifier passed to GetHeaderTableName; every query in this class runs against the
    ''' table it resolves to.
    ''' </summary>
    Public Const BookName As String = "cxpTab20"
    Public Const SubSetName As String = "SubSet-CxP_ConfigChequera"
#End Region

#Region "DataTables"
    ''' <summary>
    ''' Returns every column of all checkbook rows with a positive num_doc; there is no other
    ''' filter.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable
        Dim result As DataTable = Nothing
        Try
            Dim HeaderTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(CLS_ChequerasDAL.BookName, [GLOBAL].CONFIG.SystemConnectionString)
            Dim sSQLCmd As String = ""
            sSQLCmd = String.Format("Select * FROM {0} WHERE num_doc > 0;", HeaderTableName)
            result = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQLCmd, [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return result
    End Function
#End Region

    ''' <summary>
    ''' Stores NumCheque in FolChe20 of the checkbook that matches both the account key and the
    ''' document id. This is the same field the row mapper reads back as FolChe20. NumCheque and
    ''' idChequera are Integers, so concatenating them into the statement inserts only digits.
    ''' </summary>
    Public Shared Function GrabaFolioCheque(NumCheque As Integer, CveCtaChequera As String, idChequera As Integer) As Object
        Dim result As Object
        Try
            Dim HeaderTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(CLS_ChequerasDAL.BookName, [GLOBAL].CONFIG.SystemConnectionString)
            Dim sSQLCmd As String = ""

            sSQLCmd = "UPDATE " & HeaderTableName
            sSQLCmd &= " SET FolChe20 = " & NumCheque
            ' Single quotes in the key are doubled before it goes inside the quoted literal, so a
            ' key such as ab'c is sent as 'ab''c'.
            sSQLCmd &= " WHERE CveCon20 = '" & Replace(CveCtaChequera, "'", "''") & "' AND num_Doc=" & idChequera
            sSQLCmd += " AND num_doc >0"
            result = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sSQLCmd, [GLOBAL].CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return result

    End Function

#Region "ChequeraInfo"
    ''' <summary>
    ''' Looks up a checkbook by account key alone. If several active rows share the key, only the
    ''' first row returned is mapped, and when nothing matches the method returns Nothing rather
    ''' than throwing.
    ''' </summary>
    Public Function GetChequeraInfo(CveCuentaChequera As String) As CLS_ChequeraInfo
        Dim result As CLS_ChequeraInfo = Nothing
        Try
            Dim HeaderTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(CLS_ChequerasDAL.BookName, [GLOBAL].CONFIG.SystemConnectionString)
            ' The column name comes through the format string, while the key value has its quotes
            ' doubled before it is placed in the literal.
            Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = '{2}' and num_doc > 0;", HeaderTableName, "CveCon20", Replace(CveCuentaChequera, "'", "''")), [GLOBAL].CONFIG.SystemConnectionString)
            If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
                result = Me.GetChequeraInfo(dt.Rows(0))
            End If


        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetChequeraInfo: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' This overload also pins num_doc to idChequera, so it picks one specific checkbook when
    ''' several share an account key. idChequera is formatted as a bare number.
    ''' </summary>
    Public Function GetChequeraInfo(CveCuentaChequera As String, idChequera As Integer) As CLS_ChequeraInfo
        Dim result As CLS_ChequeraInfo = Nothing
        Try
            Dim HeaderTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(CLS_ChequerasDAL.BookName, [GLOBAL].CONFIG.SystemConnectionString)
            Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = '{2}' AND {3} = {4} AND num_doc > 0;", HeaderTableName, "CveCon20", Replace(CveCuentaChequera, "'", "''"), "num_doc", idChequera), [GLOBAL].CONFIG.SystemConnectionString)
            If (dt IsNot Nothing) AndAlso (dt.Rows.Count > 0) Then
                result = Me.GetChequeraInfo(dt.Rows(0))
            End If


        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetChequeraInfo: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Copies each column into CLS_ChequeraInfo, leaving a property at its default when the value
    ''' is DBNull; a missing column or a value that cannot be cast raises an error that gets
    ''' wrapped. A Nothing row throws inside the Try and is wrapped by this Catch, and then again by
    ''' the public caller, so the final message begins with CLS_ChequerasDAL.GetChequeraInfo twice.
    ''' </summary>
    Private Function GetChequeraInfo(Row As DataRow) As CLS_ChequeraInfo
        Dim result As CLS_ChequeraInfo

        Try
            If (Row IsNot Nothing) Then
                Dim chequeraInfo As New CLS_ChequeraInfo
                If (Not IsDBNull(Row("num_doc"))) Then
                    chequeraInfo.Id = CType(Row("num_doc"), Integer)
                End If
                If (Not IsDBNull(Row("CveCon20"))) Then
                    chequeraInfo.CveCon20 = CType(Row("CveCon20"), String)
                End If
                If (Not IsDBNull(Row("NumCta20"))) Then
                    chequeraInfo.NumCta20 = CType(Row("NumCta20"), String)
                End If
                If (Not IsDBNull(Row("NomBan20"))) Then
                    chequeraInfo.NomBan20 = CType(Row("NomBan20"), String)
                End If
                If (Not IsDBNull(Row("FolChe20"))) Then
                    chequeraInfo.FolChe20 = CType(Row("FolChe20"), Integer)
                End If
                If (Not IsDBNull(Row("Sucurs20"))) Then
                    chequeraInfo.Sucurs20 = CType(Row("Sucurs20"), String)
                End If
                If (Not IsDBNull(Row("CveBusqDefault"))) Then
                    chequeraInfo.CveBusqDefault = CType(Row("CveBusqDefault"), String)
                End If
                If (Not IsDBNull(Row("idReportCheque"))) Then
                    chequeraInfo.idReportCheque = CType(Row("idReportCheque"), Integer)
                End If
                If (Not IsDBNull(Row("esTransferencia"))) Then
                    chequeraInfo.esTransferencia = CType(Row("esTransferencia"), Boolean)
                End If
                If (Not IsDBNull(Row("TipoTransferencia"))) Then
                    chequeraInfo.TipoTransferencia = CType(Row("TipoTransferencia"), String)
                End If
                result = chequeraInfo
            Else
                Throw New Exception("No recibí el renglon para poder leer la información.")
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_ChequerasDAL.GetChequeraInfo: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return result
    End Function

#End Region

End Class
End Namespace
