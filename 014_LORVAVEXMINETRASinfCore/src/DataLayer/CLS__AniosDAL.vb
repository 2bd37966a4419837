Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
   
''' <summary>
''' Data access for the Anios book, whose name is resolved to its header table on each call.
''' </summary>
Public Class CLS__AniosDAL

#Region "Constantes"
    Public Const BookName = "Anios"
#End Region

  
#Region "GetSimpleHelpTable"
    ''' <summary>
    ''' Returns NumeroAnio for every row with num_doc &gt; 0, in ascending order.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable

        Try
            Dim HeaderTableName As String = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Dim cmdS = String.Format("Select {0} FROM {1} WHERE num_doc > 0 ORDER BY {2};", _
                             "NumeroAnio", HeaderTableName, "NumeroAnio")

            Return SqlHelper.ExecuteDatatable(cmdS, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            ' Failures are written to the console and rethrown with the class and method name
            ' prefixed to the message.
            Dim mesg As String = String.Format("CLS__AniosDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(mesg)
            Throw New Exception(mesg)
        End Try

    End Function
#End Region

End Class
End Namespace
