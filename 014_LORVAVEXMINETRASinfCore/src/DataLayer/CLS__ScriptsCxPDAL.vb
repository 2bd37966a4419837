' Holds upkeep routines that run against PROCNASA.GLOBAL.CONFIG.SystemConnectionString. Four of
' them look up a named object in sysobjects and, only when no row comes back, run the matching
' creation script from My.Resources, so repeat calls leave an existing object alone. The other two
' load a book dataset, fill in blank header columns row by row, and save once at the end. Every
' method catches any failure, writes a class-and-method prefixed message to the console, and
' throws a new Exception that carries only that message text.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess.SqlHelper
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports <xmlns:x="http://tempuri.org/CLS_InventarioFisicoDS.xsd">
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer


Namespace DataLayer
	Public Class CLS__ScriptsCxPDAL

		Public Sub ExecuteScript_fnt_CXP_SaldoXFactura()
			Try
				Dim myScript As String
				'fnt_CXP_SaldoXFactura
				Dim mydt As DataTable = Nothing
				' The lookup matches on name alone, so any object of that name, of any type,
				' counts as already present.
				myScript = "Select name From sysobjects Where name = 'fnt_CXP_SaldoXFactura'"
				mydt = ExecuteDatatable(myScript, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
				' If ExecuteDatatable returns Nothing, the creation script is skipped without an
				' error.
				If Not mydt Is Nothing Then
					If mydt.Rows.Count = 0 Then

						' The resource text is executed whole through ExecuteNonQuery with the
						' same connection string used for the lookup.
						myScript = My.Resources.fnt_CXP_SaldoXFactura
						ExecuteNonQuery(myScript, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
					End If
				End If
			Catch ex As Exception
				Dim strTitle As String = String.Format("CLS__ScriptsCxPDAL.ExecuteScript_fnt_CXP_SaldoXFactura: {0}", ex.Message)
				Console.WriteLine(strTitle)
				Throw New Exception(strTitle)
			End Try
		End Sub
		''' <summary>
		''' Follows the same check-then-create sequence, keyed on fnt_CXP_Iva_DeFactura.
		''' </summary>
		Public Sub ExecuteScript_fnt_CXP_Iva_DeFactura()
			Try
				Dim myScript As String
				'fnt_CXP_Iva_DeFactura
				Dim mydt As DataTable = Nothing
				myScript = "Select name From sysobjects Where name = 'fnt_CXP_Iva_DeFactura'"
				mydt = ExecuteDatatable(myScript, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
				If Not mydt Is Nothing Then
					If mydt.Rows.Count = 0 Then

						myScript = My.Resources.fnt_CXP_Iva_DeFactura
						ExecuteNonQuery(myScript, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
					End If
				End If
			Catch ex As Exception
				Dim strTitle As String = String.Format("CLS__ScriptsCxPDAL.fnt_CXP_Iva_DeFactura: {0}", ex.Message)
				Console.WriteLine(strTitle)
				Throw New Exception(strTitle)
			End Try
		End Sub
		Public Sub ExecuteScript_fnt_CXP_SaldoIva_DeFactura()
			Try
				Dim myScript As String
				'fnt_CXP_SaldoIva_DeFactura
				Dim mydt As DataTable = Nothing
				myScript = "Select name From sysobjects Where name = 'fnt_CXP_SaldoIva_DeFactura'"
				mydt = ExecuteDatatable(myScript, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
				If Not mydt Is Nothing Then
					If mydt.Rows.Count = 0 Then

						myScript = My.Resources.fnt_CXP_SaldoIva_DeFactura
						ExecuteNonQuery(myScript, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
					End If
				End If
			Catch ex As Exception
				Dim strTitle As String = String.Format("CLS__ScriptsCxPDAL.fnt_CXP_SaldoIva_DeFactura: {0}", ex.Message)
				Console.WriteLine(strTitle)
				Throw New Exception(strTitle)
			End Try
		End Sub
		Public Sub ExecuteScript_fnt_CXP_RFCProveedor()
			Try
				Dim myScript As String
				'fnt_CXP_RFCProveedor
				Dim mydt As DataTable = Nothing
				myScript = "Select name From sysobjects Where name = 'fnt_CXP_RFCProveedor'"
				mydt = ExecuteDatatable(myScript, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
				If Not mydt Is Nothing Then
					If mydt.Rows.Count = 0 Then

						myScript = My.Resources.fnt_CXP_RFCProveedor
						ExecuteNonQuery(myScript, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
					End If
				End If
			Catch ex As Exception
				Dim strTitle As String = String.Format("CLS__ScriptsCxPDAL.fnt_CXP_RFCProveedor: {0}", ex.Message)
				Console.WriteLine(strTitle)
				Throw New Exception(strTitle)
			End Try
		End Sub
		Public Sub ExecuteScript_CveBusqChequera()
			Try
				' Loads the header rows of book cxpTab20 whose num_doc is greater than 0.
				Dim eBooks As New CLS_BookDataset("cxpTab20", "num_doc > 0")
				For Each rowH As DataRow In eBooks.HeaderTable.Rows
					Dim CveBusqDefault As String
					' ToString.Trim turns a DBNull or a whitespace-only value into an empty
					' string, so both get the default below.
					CveBusqDefault = rowH("CveBusqDefault").ToString.Trim
					If String.IsNullOrEmpty(CveBusqDefault) Then
						' Only blank rows are changed, so a value already stored is never
						' overwritten with "CHE".
						rowH("CveBusqDefault") = "CHE"
					End If
				Next
				' A single Update after the loop saves every changed row. If the loop throws
				' first, nothing is saved.
				eBooks.Update()
			Catch ex As Exception
				Dim strTitle As String = String.Format("CLS__ScriptsCxPDAL.ExecuteScript_CveBusqChequera: {0}", ex.Message)
				Console.WriteLine(strTitle)
				Throw New Exception(strTitle)
			End Try
		End Sub
		Public Sub ExecuteScript_Pt18_idChequera()
			Try
				Dim eBooks As New CLS_BookDataset("cxpDB00pt18", "num_doc > 0")
				For Each rowH As DataRow In eBooks.HeaderTable.Rows
					Dim _idChequera18 As String
					' A blank or DBNull idChequera18 marks the row for lookup, and rows that
					' already have an id are skipped.
					_idChequera18 = rowH("idChequera18").ToString.Trim
					If String.IsNullOrEmpty(_idChequera18) Then
						Dim chequeras As New BusinessLayer.CLS_ChequerasBAL
						Dim chequera As New EntityObjects.CLS_ChequeraInfo
						Dim CveBan18 As String
						CveBan18 = rowH("CveBan18").ToString.Trim
						' The CLS_ChequeraInfo created above is replaced by whatever
						' GetChequeraInfo returns for the row's trimmed CveBan18.
						chequera = chequeras.GetChequeraInfo(CveBan18)
						' When no chequera is found, idChequera18 stays blank, so a later run
						' tries that row again.
						If Not chequera Is Nothing Then
							rowH("idChequera18") = chequera.Id
						End If

					End If
				Next
				eBooks.Update()
			Catch ex As Exception
				Dim strTitle As String = String.Format("CLS__ScriptsCxPDAL.ExecuteScript_Pt18_idChequera: {0}", ex.Message)
				Console.WriteLine(strTitle)
				Throw New Exception(strTitle)
			End Try
		End Sub
	End Class
End Namespace
