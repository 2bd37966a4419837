' Loads the single configuration record of the sinfConfigPolizasWSHE book into a
' CLS_sinfConfigPolizasWSHEinfo holding directory paths. The public GetConfigInfo resolves the
' book's header table, selects its active rows and passes the first one to the private overload,
' which copies each non-null column into the entity. Both overloads log errors to the console and
' rethrow them with the same prefix, so a mapping failure reaches the caller carrying that prefix
' twice.
Namespace DataLayer
Public Class CLS_sinfConfigPolizasWSHEdal
    ''' <summary>
    ''' The name of the book from which the physical header table is resolved at run time.
    ''' </summary>
    Public Const BookName As String = "sinfConfigPolizasWSHE"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function GetConfigInfo() As Global.LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_sinfConfigPolizasWSHEinfo
        Dim _ConfigInfo As Global.LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_sinfConfigPolizasWSHEinfo = Nothing

        Try
            Dim headerTblName As String = Global.LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE num_doc > 0;", headerTblName), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            ' Only the first row is used. With no rows, the method returns Nothing instead of an
            ' empty entity.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                _ConfigInfo = Me.GetConfigInfo(dt.Rows(0))
            End If
        Catch ex As Exception
            Dim str As String = String.Format("CLS_sinfConfigPolizasWSHEdal.GetConfigInfo: {0}", ex.Message)

            Console.WriteLine(str)
            Throw New Exception(str)
        End Try

        Return _ConfigInfo
    End Function

    Private Function GetConfigInfo(ByVal Row As DataRow) As Global.LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_sinfConfigPolizasWSHEinfo
        Dim _ConfigInfo As Global.LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_sinfConfigPolizasWSHEinfo

        Try

            If Row IsNot Nothing Then
                _ConfigInfo = New Global.LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_sinfConfigPolizasWSHEinfo
                ' Null columns are skipped, so those properties keep whatever defaults the entity
                ' sets.
                If Not IsDBNull(Row("num_doc")) Then _ConfigInfo.Id = CType(Row("num_doc"), Integer)
                If Not IsDBNull(Row("DirectorioFront")) Then _ConfigInfo.DirectorioFront = CType(Row("DirectorioFront"), String)
                If Not IsDBNull(Row("DirectorioAyB")) Then _ConfigInfo.DirectorioAyB = CType(Row("DirectorioAyB"), String)
                If Not IsDBNull(Row("DirectorioNomina")) Then _ConfigInfo.DirectorioNomina = CType(Row("DirectorioNomina"), String)
                If Not IsDBNull(Row("DirectorioAlmacen")) Then _ConfigInfo.DirectorioAlmacen = CType(Row("DirectorioAlmacen"), String)
                If Not IsDBNull(Row("DirectorioAlmacen2")) Then _ConfigInfo.DirectorioAlmacen2 = CType(Row("DirectorioAlmacen2"), String)
            Else
                ' A missing row is raised as an exception, which the catch below wraps again with
                ' the method prefix.
                Throw New Exception("No recibí el renglon para poder leer la información.")
            End If
        Catch ex As Exception
            Dim str As String = String.Format("CLS_sinfConfigPolizasWSHEdal.GetConfigInfo: {0}", ex.Message)

            Console.WriteLine(str)
            Throw New Exception(str)
        End Try

        Return _ConfigInfo
    End Function
End Class
End Namespace
