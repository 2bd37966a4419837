' Written from the callers (Procesos/Aldevia/CLS_ContabilizaBAL): what the posting base class loads before it builds entries.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

Namespace BusinessLayer.Procesos
    Partial Public Class CLS_ContabilizaBAL
        Public Property ConfigGralCxCInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo
        Public Property MesProceso As Integer
        Public Property AnioProceso As Integer
        Public Property IdCapturaContable As Integer

        Public Sub CargaConfiguracionGeneralCxC()
            ConfigGralCxCInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Sinf.CLS_GeneralConfigBAL().GetEntityObject()
        End Sub

        ''' <summary>Month and year in process: project variables Polizas/Polizas/MesProceso and AnioProceso.</summary>
        Public Sub CargaMesAñoProceso()
            Dim v As New CLS_ProjectVariableBAL With {.ConnectionString = ConnectionString}
            MesProceso = CInt(v.GetProjectVariable("Polizas", "Polizas", "MesProceso").NumeroValue)
            AnioProceso = CInt(v.GetProjectVariable("Polizas", "Polizas", "AnioProceso").NumeroValue)
        End Sub

        ''' <summary>Id of the CxC journal capture configuration (0 when there is none).</summary>
        Public Function ObtenIdCapturaDePoliza() As Integer
            Dim c = New DefaultBooks.CLS_PolizaBAL("ePoliza").GetCapturaPolizaCxC_CxP("PolizaCxC")
            Return If(c Is Nothing, 0, c.Id)
        End Function

        ''' <summary>The operation (invoice) of that series and folio as a book document; a subclass's ObtenInfoFACTURA(document) reads its header.</summary>
        Public Function ObtenInfoFACTURA(Serie As String, Folio As Integer) As CLS_Book_Document
            Dim s = New CLS_SerieBAL().GetSeriesBySerie(Serie)
            If s Is Nothing Then Throw New Exception(String.Format("No existe la serie {0}", Serie))
            Dim op = New CLS_OperacionDAO With {.ConnectionString = ConnectionString}.GetOperacionPolizaCXCByFolioNumber(s, Folio.ToString())
            If op Is Nothing Then Throw New Exception(String.Format("No existe la factura {0}-{1}", Serie, Folio))
            Dim doc As New CLS_Book_Document(New CLS_Book().GetBook(s.BookId), ConnectionString)
            doc.SetNumDocto(op.Id)
            Me.GetType().GetMethod("ObtenInfoFACTURA", {GetType(CLS_Book_Document)})?.Invoke(Me, {doc})
            Return doc
        End Function

        ''' <summary>The product's row of book eProduct (Nothing when the key is unknown).</summary>
        Public Shared Function ObtenProducto(Clave As String) As DataRow
            Dim ds As New CLS_BookDataset("eProduct", String.Format("Clave = '{0}'", If(Clave, "").Replace("'", "''")))
            Return If(ds.HeaderTable IsNot Nothing AndAlso ds.HeaderTable.Rows.Count > 0, ds.HeaderTable.Rows(0), Nothing)
        End Function
    End Class
End Namespace
