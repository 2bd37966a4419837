' Handles the "eTipoMovimiento" book of movement types. It returns the simple help table from
' CLS_TipoMovimientosDAL. It also registers a help (lookup) entry for the book only once, and
' fills the book with four default types when it has no documents.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer.eFinance
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.ZALNOVEX.CORE
Imports LORVAVEX.ZALNOVEX.CORE.Code.Definitions
Imports LORVAVEX.PROCNASA.Data.GeneralTables

Namespace BusinessLayer
Public Class CLS_TipoMovimientosBAL

#Region "Properties"

    ''' <summary>
    ''' Used to look up the book and, prefixed with "AYUDA-", as the description that marks its help
    ''' entry.
    ''' </summary>
    Public Const BookName As String = "eTipoMovimiento"

    ''' <summary>
    ''' GetSimpleHelpTable delegates to this field.
    ''' </summary>
    Private m_TipoMovimientoDal As CLS_TipoMovimientosDAL

#End Region

#Region "Constructors"

#End Region

#Region "Functions"

    Public Function GetSimpleHelpTable() As DataTable
        Return m_TipoMovimientoDal.GetSimpleHelpTable
    End Function


    ''' <summary>
    ''' Returns the Id of the existing help entry, or the value returned by Save for a newly created
    ''' one. When the book is not found or its Id is not positive, Nothing is returned, which
    ''' becomes 0 for an Integer.
    ''' </summary>
    Public Function GetHelp_TipoMovimiento() As Integer
        Try
            Dim Book_BAL As New CLS_Book
            Dim BookInfo As CLS_BookInfo = Book_BAL.GetBook(CLS_TipoMovimientosBAL.BookName)
            If (Not BookInfo Is Nothing) AndAlso BookInfo.Id > 0 Then
                Dim Help_BAL As New CLS_HELP
                Dim Help_Info As New CLS_TabEstInfo
                Help_Info.Description = "AYUDA-" & CLS_TipoMovimientosBAL.BookName 'Referencia en la descripción
                Dim ListInfo As List(Of CLS_TabEstInfo) = Help_BAL.FindBy(Help_Info)
                ' Reusing the first match means repeated calls do not create more help entries.
                If (Not ListInfo Is Nothing) AndAlso (ListInfo.Count > 0) Then
                    Return ListInfo(0).Id
                End If
                ' The new entry shows the Clave and Descripcion columns of the book's header
                ' table. Its code is "AF4-" plus the book Id, e.g. book Id 7 gives "AF4-7".
                Help_Info.Field1 = "Clave"
                Help_Info.Field2 = "Descripcion"
                Help_Info.Header1 = "Clave"
                Help_Info.Header2 = "Descripcion"
                Help_Info.TableName = BookInfo.HeaderTableName
                Help_Info.Code = "AF4-" & BookInfo.Id.ToString
                Help_Info.Status = CLS_TabEstInfo.eStatus.Active
                Return Help_BAL.Save(Help_Info)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Seeds the default movement types only when the book has no rows with num_doc above zero.
    ''' Otherwise it changes nothing.
    ''' </summary>
    Public Sub InsertaRegistrosDefault()
        Try
            Dim Book_BAL As New CLS_BookDataset(CLS_TipoMovimientosBAL.BookName, "num_doc > 0")
            If (Not Book_BAL.HeaderTable Is Nothing) Then

                ' Adds four rows, F Factura, P Pago, A Ajuste and D Descuento, and saves them
                ' together with one Update.
                If Book_BAL.HeaderTable.Rows.Count = 0 Then
                    Dim dr As DataRow = Book_BAL.HeaderTable.NewRow
                    dr.Item("Clave") = "F"
                    dr.Item("Descripcion") = "Factura"
                    Book_BAL.HeaderTable.Rows.Add(dr)

                    dr = Book_BAL.HeaderTable.NewRow
                    dr.Item("Clave") = "P"
                    dr.Item("Descripcion") = "Pago"
                    Book_BAL.HeaderTable.Rows.Add(dr)

                    dr = Book_BAL.HeaderTable.NewRow
                    dr.Item("Clave") = "A"
                    dr.Item("Descripcion") = "Ajuste"
                    Book_BAL.HeaderTable.Rows.Add(dr)

                    dr = Book_BAL.HeaderTable.NewRow
                    dr.Item("Clave") = "D"
                    dr.Item("Descripcion") = "Descuento"
                    Book_BAL.HeaderTable.Rows.Add(dr)

                    Book_BAL.Update()
                Else

                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

End Class
End Namespace
