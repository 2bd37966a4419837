' The standard Dalvatix invoice interface (INTERFASE, INTERFASE_PEND_CONT);
' ECUA, ALDEVIA and SOLDENIA are the customers' versions of it.
Imports DevExpress.XtraEditors
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer
Imports LORVAVEX.MINETRA.Sinf.Classes

''' <summary>Dalvatix invoices of a series (book) and a date range, posted one by one through CLS_ContabilizaDalvatixBAL.</summary>
Public Class frmIntrfsDalvatixPolizas
    Inherits frmSinfProceso
    Public Property lPend_Conta_Mostrar As Boolean
    Private ReadOnly Serie As TextEdit = AgregaEditor(Of TextEdit)("Serie (book)")
    Private ReadOnly Desde As DateEdit = AgregaEditor(Of DateEdit)("Desde")
    Private ReadOnly Hasta As DateEdit = AgregaEditor(Of DateEdit)("Hasta")
    Private Book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo

    Public Sub New()
        MyBase.New("Interfase Facturas a Pólizas")
        Desde.DateTime = New Date(Today.Year, Today.Month, 1) : Hasta.DateTime = Today
        AgregaBoton("Cargar", AddressOf Carga)
        AgregaBoton("Contabilizar", AddressOf Contabiliza)
    End Sub

    Private Sub Carga()
        Book = New CLS_Book().GetBook(Serie.Text.Trim)
        If Book Is Nothing Then Throw New Exception("No existe el book de la serie " & Serie.Text)
        Dim dt = CLS_MenuOption.Consulta(String.Format("SELECT * FROM [{0}] WHERE isGenerated = 1 AND num_doc > 0 AND InvoiceDate >= @p0 AND InvoiceDate < @p1 ORDER BY FolioNumber", Book.HeaderTableName), Desde.DateTime.Date, Hasta.DateTime.Date.AddDays(1))
        If lPend_Conta_Mostrar AndAlso dt.Columns.Contains("cxcFolioPoliza") Then
            For Each r In dt.Select("cxcFolioPoliza IS NOT NULL AND cxcFolioPoliza <> ''") : r.Delete() : Next
            dt.AcceptChanges()
        End If
        Muestra(dt)
    End Sub

    Private Sub Contabiliza()
        If Book Is Nothing OrElse Tabla Is Nothing Then Throw New Exception("Cargue las facturas.")
        MessageBox.Show(Contabiliza(Tabla, Function(r) Book.Id), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Carga()
    End Sub

    ''' <summary>Posts the invoice (FolioNumber) of each row in the book given for the row; tells how many were posted
    ''' (answer "&lt;SI&gt;…") and, folio by folio, every other answer.</summary>
    Friend Shared Function Contabiliza(ByVal filas As DataTable, ByVal libro As Func(Of DataRow, Integer)) As String
        If filas Is Nothing Then Throw New Exception("Cargue las facturas.")
        Dim bal As New CLS_ContabilizaDalvatixBAL()
        Dim n = 0, otras = ""
        For Each r As DataRow In filas.Rows
            Dim msg As String
            Try : msg = bal.ContabilizaFactura(r("FolioNumber").ToString, libro(r)) : Catch ex As Exception : msg = ex.Message : End Try
            If msg.StartsWith("<SI>") Then n += 1 Else otras &= String.Format("{0}{1}: {2}", vbCrLf, r("FolioNumber"), msg)
        Next
        Return String.Format("Facturas contabilizadas: {0}", n) & otras
    End Function
End Class
