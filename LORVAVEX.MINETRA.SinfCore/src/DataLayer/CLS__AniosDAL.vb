#Region " Imports "

Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

#End Region

Namespace DataLayer

Public Class CLS__AniosDAL

#Region " CONSTANTES "

    Public Const BookName As String = "Anios"

#End Region

#Region " Detail "

#Region " Helps "

    ''' <summary>
    ''' Obtiene lista simple para help
    ''' </summary>
    Shared Function GetSimpleHelpTable() As DataTable
        Try
            'Define el query a ejecutarse
            Dim query As String
            'Define el DataTable de repsuesta
            Dim returnTable As DataTable

            'Obtiene el nombre de la tabla
            Dim tableName As String = Functions.GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
            'Crea el query
            query = String.Format("Select {0} FROM {1} WHERE num_doc > 0 ORDER BY {2};", "NumeroAnio", tableName, "NumeroAnio")
            'Ejecuta el query
            returnTable = SqlHelper.ExecuteDatatable(query, CONFIG.SystemConnectionString)
            'Regresa la respuesta
            Return returnTable

        Catch ex As Exception
            Dim message As String = String.Format("CLS__AniosDAL.GetSimpleHelpTable: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Function

#End Region


#End Region

End Class

End Namespace
