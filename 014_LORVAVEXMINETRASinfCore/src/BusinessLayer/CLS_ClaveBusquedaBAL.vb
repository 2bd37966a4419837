' Passes search-key lookups to the data layer and keeps one help definition for the search-key
' book. GetHelp_ClaveBusqueda finds the book by name, then reuses a help entry with the matching
' description or saves a new one, returning its Id.
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
    Public Class CLS_ClaveBusquedaBAL

        ''' <summary>
        ''' The help entry is only found or created when a book with this name exists.
        ''' </summary>
        Public Const BookName = "eClaveBusqueda"

        Private m_ClaveBusquedaDAL As New DataLayer.CLS_ClaveBusquedaDAL


        Public Function GetEntityObject(ByVal CveBusqueda As String) As CLS_ClaveBusquedaInfo

            Return DataLayer.CLS_ClaveBusquedaDAL.GetEntityObject(CveBusqueda)

        End Function

        Public Function GetSimpleHelpTable() As DataTable
            Return m_ClaveBusquedaDAL.GetSimpleHelpTable
        End Function


        ''' <summary>
        ''' Returns 0, the Integer default, when the book is missing or its Id is not positive,
        ''' since no assignment happens then.
        ''' </summary>
        Public Shared Function GetHelp_ClaveBusqueda() As Integer
            Try
                Dim Book As New CoreFoundation.eBook.BusinessLayer.CLS_Book
                Dim oBookInfo = Book.GetBook(BookName)
                If oBookInfo IsNot Nothing AndAlso oBookInfo.Id > 0 Then
                    Dim H As New CoreFoundation.eBook.BusinessLayer.CLS_HELP
                    Dim oTabEst As New CLS_TabEstInfo
                    oTabEst.Description = "AYUDA-eClaveBusqueda"

                    ' Matches on Description only; when several entries match, the first one's Id
                    ' is returned.
                    Dim lista = H.FindBy(oTabEst)
                    If lista IsNot Nothing AndAlso lista.Count > 0 Then
                        GetHelp_ClaveBusqueda = lista(0).Id
                    Else
                        oTabEst.Field1 = "CveBusqueda"
                        oTabEst.Field2 = "Descripcion"

                        oTabEst.Header1 = "CveBusqueda"
                        oTabEst.Header2 = "Descripcion"

                        oTabEst.TableName = oBookInfo.HeaderTableName
                        ' Code joins the prefix and the book Id, so book Id 12 gives "AF4-12".
                        oTabEst.Code = "AF4" & "-" & oBookInfo.Id.ToString
                        oTabEst.Status = CLS_TabEstInfo.eStatus.Activo
                        GetHelp_ClaveBusqueda = H.Save(oTabEst)
                    End If
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function

    End Class
End Namespace
