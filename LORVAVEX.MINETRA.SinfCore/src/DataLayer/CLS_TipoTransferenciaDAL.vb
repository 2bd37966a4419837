' Reads and writes one header/detail record set: a header row (Num_Doc, Clave, Descripcion) owns
' detail rows of Campo/Valor pairs that share its NUM_DOC. The parameterless read returns the raw
' header table, while the two single-record reads load the header first and only then fetch its
' details by number, turning DB nulls into 0 or empty strings. Insert and Update turn the entity
' into one field list for the header and one list per detail row, and pass them to the book-level
' InsertinBook and UpdateinBook helpers under BookName. Every method logs a failure to the console
' and rethrows a plain Exception carrying only the prefixed message, so the original type and
' stack trace are lost.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects

Namespace DataLayer
Public Class CLS_TipoTransferenciaDAL

#Region "Constantes"
	''' <summary>
	''' BookName is what Insert and Update hand to the book helpers, while the header and detail
	''' table names feed the direct SELECT statements.
	''' </summary>
	Public Const BookName As String = "cxp_TipoTransferencia"
	Public Const SubSetName As String = "SubSet-cxp_TipoTransferencia"
	Public Const HeaderTableName As String = "cxp_TipoTransferenciaENC"
	Public Const DetailTableName As String = "cxp_TipoTransferenciaDET"
#End Region

#Region "Construtores"
	Public Sub New()
	End Sub
#End Region

#Region "Metodos"
	Public Function GetEntityObject() As Datatable
		Try
			' No filter is applied here, unlike the Clave lookup, which skips rows whose num_doc
			' is 0 or less.
			Dim sqlStr As String = String.Format("Select Clave,Descripcion from {0} ", HeaderTableName)
			Dim Dt As Datatable =  SqlHelper.ExecuteDatatable(sqlStr, CONFIG.SystemConnectionString)
			Dim entity As New CLS_TipoTransferenciaInfo

			Return Dt
		Catch ex As Exception
			Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.GetEntityObject: {0}", ex.Message)
			Console.WriteLine(msg)
			Throw New System.Exception(msg)
		End Try

	End Function

	Public Function GetEntityObject(ByVal Id As Integer) As CLS_TipoTransferenciaInfo

		Try

			Dim Table As DataTable
			' Id is an Integer, so the formatted SQL can only contain a number here.
			Dim sqlSTR As String = String.Format("Select * from {0} where NUM_DOC = {1}", HeaderTableName, Id)
			Table = SqlHelper.ExecuteDatatable(sqlSTR, CONFIG.SystemConnectionString)

			Dim entity As New CLS_TipoTransferenciaInfo

			' When no header row matches, a fresh entity with its default values is returned
			' instead of Nothing.
			If Table IsNot Nothing AndAlso Table.Rows.Count > 0 Then

				' A DBNull number becomes 0 and DBNull text columns become empty strings.
				entity.Id = IIF(IsDBNull(Table.Rows(0)("Num_Doc")), 0, Table.Rows(0)("Num_Doc"))
				entity.Clave = IIF(IsDBNull(Table.Rows(0)("Clave")), "", Table.Rows(0)("Clave"))
				entity.Descripcion = IIF(IsDBNull(Table.Rows(0)("Descripcion")), "", Table.Rows(0)("Descripcion"))

				' Details are read only after a header is found, and they are matched by the same
				' NUM_DOC.
				sqlSTR = String.Format("Select * from {0} where NUM_DOC = {1}", DetailTableName, Id)
				Table = SqlHelper.ExecuteDatatable(sqlSTR, CONFIG.SystemConnectionString)

				If Table IsNot Nothing AndAlso Table.Rows.Count > 0 Then

					' Rows are appended to Detalle in whatever order the query returns them, since
					' it has no ORDER BY.
					For Each row As DataRow In Table.Rows
						Dim detailEntity As New CLS_TipoTransferenciaDETInfo
						detailEntity.Campo = IIF(IsDBNull(row("Campo")), "", row("Campo"))
						detailEntity.Valor = IIF(IsDBNull(row("Valor")), "", row("Valor"))
					    entity.Detalle.Add(detailEntity)
					Next
				End If
			End If
			Return entity

		Catch ex As Exception
            Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try

	End Function

	Public Function GetEntityObject(ByVal Clave As String) As CLS_TipoTransferenciaInfo

		Try

			Dim Table As DataTable
			' Doubling single quotes keeps a key such as A'B inside one literal, giving 'A''B'. If
			' several rows share the Clave, only the first returned row is used.
			Dim sqlSTR As String = String.Format("Select * from {0} where  num_doc > 0 and clave = '{1}'", HeaderTableName, Replace(Clave, "'", "''"))
			Table = SqlHelper.ExecuteDatatable(sqlSTR, CONFIG.SystemConnectionString)

			Dim entity As New CLS_TipoTransferenciaInfo

			If Table IsNot Nothing AndAlso Table.Rows.Count > 0 Then

				entity.Id = IIF(IsDBNull(Table.Rows(0)("Num_Doc")), 0, Table.Rows(0)("Num_Doc"))
				entity.Clave = IIF(IsDBNull(Table.Rows(0)("Clave")), "", Table.Rows(0)("Clave"))
				entity.Descripcion = IIF(IsDBNull(Table.Rows(0)("Descripcion")), "", Table.Rows(0)("Descripcion"))

				' Details are looked up by the number read from the header, not by Clave. A DBNull
				' Num_Doc would therefore look up details for 0.
				sqlSTR = String.Format("Select * from {0} where NUM_DOC = {1}", DetailTableName, entity.Id)
				Table = SqlHelper.ExecuteDatatable(sqlSTR, CONFIG.SystemConnectionString)

				If Table IsNot Nothing AndAlso Table.Rows.Count > 0 Then

					For Each row As DataRow In Table.Rows
						Dim detailEntity As New CLS_TipoTransferenciaDETInfo
						detailEntity.Campo = IIF(IsDBNull(row("Campo")), "", row("Campo"))
						detailEntity.Valor = IIF(IsDBNull(row("Valor")), "", row("Valor"))
					    entity.Detalle.Add(detailEntity)
					Next
				End If
			End If
			Return entity

		Catch ex As Exception
            Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try

	End Function

	Public Function Insert(ByVal EntityObject As CLS_TipoTransferenciaInfo) As Integer

		Try
			If EntityObject IsNot Nothing Then

				Dim Fields As New List(Of CLS_FieldValues)

				With EntityObject
					' Num_Doc is not among the header fields here, unlike Update, which sends it
					' as CampoLigado.
					Fields.Add(New CLS_FieldValues("Clave", .Clave, FieldType.CampoLlave))
					Fields.Add(New CLS_FieldValues("Descripcion", .Descripcion, FieldType.Text))
				End With

				' Each detail gets its own inner list, in Detalle order. An empty Detalle gives an
				' empty outer list.
				Dim lstMulti As New List(Of List(Of CLS_FieldValues))
				For Each detail As CLS_TipoTransferenciaDETInfo In EntityObject.Detalle
					Dim dFields As New List(Of CLS_FieldValues)
					With detail
						dFields.Add(New CLS_FieldValues("Campo", .Campo, FieldType.Text))
						dFields.Add(New CLS_FieldValues("Valor", .Valor, FieldType.Text))
					End With
					lstMulti.Add(dFields)
				Next

				Return InsertinBook(BookName, Fields, lstMulti, CONFIG.SystemConnectionString)

			Else
                ' This throw is caught by the Catch below and rethrown with the Insert prefix.
                Throw New System.Exception("No recibí el parámetro de .")
			End If
		Catch ex As Exception
            Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.Insert: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try

	End Function

	Public Function Update(ByVal EntityObject As CLS_TipoTransferenciaInfo) As Integer

		Try
			If EntityObject IsNot Nothing Then
				With EntityObject
					Dim Fields As New List(Of CLS_FieldValues)
					' The Id is sent both as the linked Num_Doc field and as the separate record
					' argument to UpdateinBook.
					Fields.Add(New CLS_FieldValues("Num_Doc", .Id, FieldType.CampoLigado))
					Fields.Add(New CLS_FieldValues("Clave", .Clave, FieldType.CampoLlave))
					Fields.Add(New CLS_FieldValues("Descripcion", .Descripcion, FieldType.Text))

					Dim lstMulti As New List(Of List(Of CLS_FieldValues))
					' The full current Detalle is sent on every update, with the same Campo/Valor
					' layout as Insert.
					For Each detail As CLS_TipoTransferenciaDETInfo In EntityObject.Detalle
						Dim dFields As New List(Of CLS_FieldValues)
						With detail
							dFields.Add(New CLS_FieldValues("Campo", .Campo, FieldType.Text))
							dFields.Add(New CLS_FieldValues("Valor", .Valor, FieldType.Text))
						End With
						lstMulti.Add(dFields)
					Next

					Return UpdateinBook(BookName, Fields, lstMulti, .Id, CONFIG.SystemConnectionString)
                End With
            Else
                Throw New System.Exception("No recibí el parámetro de .")
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TipoTransferenciaDAL.Update: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New System.Exception(msg)
        End Try

	End Function
#End Region

End Class
End Namespace
