' Passes search-key lookups and the simple help table through to CLS_ClaveBusquedaDAL, and ensures
' a help definition exists for the eClaveBusqueda book. The shared help method resolves the book
' first, then reuses a matching definition or saves a new one built on the book's header table.
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Namespace BusinessLayer

Public Class CLS_ClaveBusquedaBAL
    ''' <summary>
    ''' Used to find the book whose header table backs the help.
    ''' </summary>
    Public Const BookName As String = "eClaveBusqueda"
    Private m_ClaveBusquedaDAL As CLS_ClaveBusquedaDAL

    Public Sub New()
        m_ClaveBusquedaDAL = New CLS_ClaveBusquedaDAL()
    End Sub

    Public Function GetEntityObject(ByVal CveBusqueda As String) As CLS_ClaveBusquedaInfo
        Return CLS_ClaveBusquedaDAL.GetEntityObject(CveBusqueda)
    End Function

    Public Function GetSimpleHelpTable() As DataTable
        Return m_ClaveBusquedaDAL.GetSimpleHelpTable()
    End Function

    ''' <summary>
    ''' Returns 0 when the book is missing or has no positive Id, since result keeps its default.
    ''' </summary>
    Public Shared Function GetHelp_ClaveBusqueda() As Integer
        Dim result As Integer
        Try
            Dim cBookInfo As CLS_BookInfo = (New CLS_Book).GetBook(BookName)
            If cBookInfo IsNot Nothing AndAlso cBookInfo.Id > 0 Then
                Dim cHELP As New CLS_HELP
                Dim cTabEstInfo As New CLS_TabEstInfo
                cTabEstInfo.Description = "AYUDA-eClaveBusqueda"
                Dim lista As List(Of CLS_TabEstInfo) = cHELP.FindBy(cTabEstInfo)
                ' With several matches, only the first Id is used.
                If lista IsNot Nothing AndAlso lista.Count > 0 Then
                    result = lista(0).Id
                Else
                    cTabEstInfo.Field1 = "CveBusqueda"
                    cTabEstInfo.Field2 = "Descripcion"
                    cTabEstInfo.Header1 = "CveBusqueda"
                    cTabEstInfo.Header2 = "Descripcion"
                    cTabEstInfo.TableName = cBookInfo.HeaderTableName
                    ' Book Id 7, for example, gives the code "AF4-7".
                    cTabEstInfo.Code = "AF4-" & cBookInfo.Id.ToString
                    cTabEstInfo.Status = CLS_TabEstInfo.eStatus.Activo
                    result = cHELP.Save(cTabEstInfo)
                End If
            End If
            Return result
        Catch EX As Exception
            Throw EX
        End Try
    End Function

End Class


End Namespace
