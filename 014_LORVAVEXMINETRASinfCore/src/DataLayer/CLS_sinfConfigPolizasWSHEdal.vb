' Reads the configuration record of the sinfConfigPolizasWSHE book. The public GetConfigInfo
' resolves the book's header table name, selects its rows with num_doc greater than 0, and hands
' only the first row to the private overload, which copies the non-null columns into a
' CLS_sinfConfigPolizasWSHEinfo. When the query returns no rows, the caller gets Nothing instead
' of an exception.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.DataAccess.SqlHelper
Imports LORVAVEX.MINETRA.SinfCore.DataLayer

Namespace DataLayer
	Public Class CLS_sinfConfigPolizasWSHEdal
		Public Const BookName As String = "sinfConfigPolizasWSHE"
		Public Function GetConfigInfo() As EntityObjects.CLS_sinfConfigPolizasWSHEinfo
			Dim results As EntityObjects.CLS_sinfConfigPolizasWSHEinfo = Nothing
			Try
				Dim HeaderTableName As String
				Dim sql As String
				HeaderTableName = MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
				' The table name is formatted straight into the SQL text and is taken from the
				' book lookup, not from caller input.
				sql = String.Format("SELECT * FROM {0} WHERE num_doc > 0;", HeaderTableName)
				Dim dt As DataTable = ExecuteDatatable(sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
				If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
					' The SELECT has no ORDER BY, so when several rows qualify, which one comes
					' first depends on the database.
					results = GetConfigInfo(dt.Rows(0))
				End If
			Catch ex As Exception
				Dim strTitle As String = String.Format("CLS_sinfConfigPolizasWSHEdal.GetConfigInfo: {0}", ex.Message)
				Console.WriteLine(strTitle)
				Throw New Exception(strTitle)
			End Try
			Return results
		End Function
		Private Function GetConfigInfo(ByVal Row As DataRow) As EntityObjects.CLS_sinfConfigPolizasWSHEinfo
			Try
				If Row IsNot Nothing Then
					Dim _Info As New EntityObjects.CLS_sinfConfigPolizasWSHEinfo
					' Each column is copied only when it is not DBNull, so a null column leaves
					' that property at its default.
					If Not IsDBNull(Row("num_doc")) Then _Info.Id = CInt(Row("num_doc"))
					If Not IsDBNull(Row("DirectorioFront")) Then _Info.DirectorioFront = CStr(Row("DirectorioFront"))
					If Not IsDBNull(Row("DirectorioAyB")) Then _Info.DirectorioAyB = CStr(Row("DirectorioAyB"))
					If Not IsDBNull(Row("DirectorioNomina")) Then _Info.DirectorioNomina = CStr(Row("DirectorioNomina"))
					If Not IsDBNull(Row("DirectorioAlmacen")) Then _Info.DirectorioAlmacen = CStr(Row("DirectorioAlmacen"))
					If Not IsDBNull(Row("DirectorioAlmacen2")) Then _Info.DirectorioAlmacen2 = CStr(Row("DirectorioAlmacen2"))
					Return _Info
				Else
					' A Nothing row raises this message, which the Catch below rethrows with the
					' class-and-method prefix added.
					Throw New Exception("No recibí el renglon para poder leer la información.")
				End If
			Catch ex As Exception
				Dim strTitle As String = String.Format("CLS_sinfConfigPolizasWSHEdal.GetConfigInfo: {0}", ex.Message)
				Console.WriteLine(strTitle)
				Throw New Exception(strTitle)
			End Try
		End Function
	End Class
End Namespace
