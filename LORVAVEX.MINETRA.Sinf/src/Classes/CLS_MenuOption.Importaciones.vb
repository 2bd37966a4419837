' Menu handlers that open import, export, budget, closing and consolidation dialogs, plus one
' routine that turns an authorized requisition into purchase orders. Most handlers create a form,
' set at most one property, and show it modally, so control returns only after the user closes the
' dialog. Many of the import handlers reuse frmImportaPolizaDiariaWSHE and differ only in the
' TipoDeSistema string assigned before it is shown. Every handler catches its own exceptions and
' reports them in a MessageBox, but the Boolean result differs: some return True only on success,
' and others return True whatever happens. Execute_GeneraOrdenDeCompra reads two books by fixed
' name, checks the requisition's flags, writes one order per distinct supplier, and then marks the
' requisition as processed.
Imports System.Data
Imports System.Data.DataTable
Imports System.Data.OleDb
Imports System.Security.Cryptography.CryptoStream
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.ExceptionsBase
Imports LORVAVEX.MINETRA.CoreFoundation.Common.Constantes
Imports LORVAVEX.PROCNASA.BasicDataTypes
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.GLOBAL.API
Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG
Imports LORVAVEX.PROCNASA.ArtExports
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.Sinf.Database
Imports LORVAVEX.MINETRA.Sinf.Forms
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.MINETRA.Sinf.Common
Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.SinfCore.SinfCore
Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer

Imports DevExpress
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports DevExpress.LookAndFeel

Imports FirebirdSql.Data.FirebirdClient

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore
'Imports LORVAVEX.MINETRA.SinfCore.BusinessLayer (repeats line 21: BC31051)
Imports System.Linq


Namespace Classes
Partial Public Class CLS_MenuOption
    Inherits LORVAVEX.MINETRA.WinForms.Common.BaseMenuOptions

#Region "Fields Declarations"

#End Region ' Fields Declarations

#Region "Optional Methods Definitions"

    ''' <summary>
    ''' Shows frmImportaSINF modally. _result starts as the Boolean default False and becomes True
    ''' only after ShowDialog returns without an exception.
    ''' </summary>
    Private Function Exec_ImportaSINFDOSaMINETRA() As Boolean
        Dim _result As Boolean
        Try
            Dim frmINFasistencia As New frmImportaSINF
            frmINFasistencia.ShowDialog()


            _result = True
        Catch ex As Exception
            ' The handler's name is the message prefix, so the user can see which menu action
            ' failed.
            MessageBox.Show("Exec_Importa_SINF_DOS_MINETRA: " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' TipoDeSistema is set before ShowDialog, so the value is in place when the modal dialog
    ''' starts. This handler passes "FRONT".
    ''' </summary>
    Private Function Exec_ImportaPolizaDiariaFront() As Boolean
        Dim _result As Boolean
        Try
            Dim frmINFasistencia As New frmImportaPolizaDiariaWSHE
            frmINFasistencia.TipoDeSistema = "FRONT"
            frmINFasistencia.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show("Exec_ImportaPolizaDiariaFront: " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Same shared dialog and flow as the FRONT handler, but it passes "AYB".
    ''' </summary>
    Private Function Exec_ImportaPolizaDiariaAyB() As Boolean
        Dim _result As Boolean
        Try
            Dim frmINFasistencia As New frmImportaPolizaDiariaWSHE
            frmINFasistencia.TipoDeSistema = "AYB"
            frmINFasistencia.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show("Exec_ImportaPolizaDiariaAyB: " & ex.Message)
        End Try
        Return _result
    End Function
    ''' <summary>
    ''' Passes "FRONTPMO" to the shared dialog. The result is True only if showing the dialog does
    ''' not throw.
    ''' </summary>
    Private Function Exec_ImportaPolizaDiariaFrontPMO() As Boolean
        Dim _result As Boolean
        Try
            Dim frmINFasistencia As New frmImportaPolizaDiariaWSHE
            frmINFasistencia.TipoDeSistema = "FRONTPMO"
            frmINFasistencia.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show("Exec_ImportaPolizaDiariaFrontPMO: " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Passes "AYBPMO" to the shared dialog. The dialog receives the string exactly as written.
    ''' </summary>
    Private Function Exec_ImportaPolizaDiariaAybPMO() As Boolean
        Dim _result As Boolean
        Try
            Dim frmINFasistencia As New frmImportaPolizaDiariaWSHE
            frmINFasistencia.TipoDeSistema = "AYBPMO"
            frmINFasistencia.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show("Exec_ImportaPolizaDiariaFrontPMO: " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Passes "CXCFRONT". From here on, the handlers prefix their error text with only ": ", so the
    ''' message does not name the handler.
    ''' </summary>
    Private Function Exec_ImportaPolizaCXCFRONT() As Boolean
        Dim _result As Boolean
        Try
            Dim frmPolizasWSHE As New frmImportaPolizaDiariaWSHE
            frmPolizasWSHE.TipoDeSistema = "CXCFRONT"
            frmPolizasWSHE.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show(": " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Passes "CXCAYB" to the shared dialog. Otherwise it is the same as the CXCFRONT handler.
    ''' </summary>
    Private Function Exec_ImportaPolizaCXCAYB() As Boolean
        Dim _result As Boolean
        Try
            Dim frmPolizasWSHE As New frmImportaPolizaDiariaWSHE
            frmPolizasWSHE.TipoDeSistema = "CXCAYB"
            frmPolizasWSHE.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show(": " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Passes "NOMINA" to the shared dialog.
    ''' </summary>
    Private Function Exec_ImportaPolizaNOMINA() As Boolean
        Dim _result As Boolean
        Try
            Dim frmPolizasWSHE As New frmImportaPolizaDiariaWSHE
            frmPolizasWSHE.TipoDeSistema = "NOMINA"
            frmPolizasWSHE.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show(": " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Passes "ALME" to the shared dialog. It pairs with the "ALMS" handler below.
    ''' </summary>
    Private Function Exec_ImportaPolizaAlmacenEnt() As Boolean
        Dim _result As Boolean
        Try
            Dim frmPolizasWSHE As New frmImportaPolizaDiariaWSHE
            frmPolizasWSHE.TipoDeSistema = "ALME"
            frmPolizasWSHE.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show(": " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Passes "ALMS" to the shared dialog.
    ''' </summary>
    Private Function Exec_ImportaPolizaAlmacenSal() As Boolean
        Dim _result As Boolean
        Try
            Dim frmPolizasWSHE As New frmImportaPolizaDiariaWSHE
            frmPolizasWSHE.TipoDeSistema = "ALMS"
            frmPolizasWSHE.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show(": " & ex.Message)
        End Try
        Return _result
    End Function
    ''' <summary>
    ''' Passes "ALME2". This is a separate string from "ALME", so any comparison made on
    ''' TipoDeSistema tells the two apart.
    ''' </summary>
    Private Function Exec_ImportaPolizaAlmacenEnt2() As Boolean
        Dim _result As Boolean
        Try
            Dim frmPolizasWSHE As New frmImportaPolizaDiariaWSHE
            frmPolizasWSHE.TipoDeSistema = "ALME2"
            frmPolizasWSHE.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show(": " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Passes "ALMS2", separate from "ALMS".
    ''' </summary>
    Private Function Exec_ImportaPolizaAlmacenSal2() As Boolean
        Dim _result As Boolean
        Try
            Dim frmPolizasWSHE As New frmImportaPolizaDiariaWSHE
            frmPolizasWSHE.TipoDeSistema = "ALMS2"
            frmPolizasWSHE.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show(": " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Passes "ALMEfecha" in mixed case, exactly as written, so any comparison on the value sees
    ''' this casing.
    ''' </summary>
    Private Function Exec_ImportaPolizaAlmacen_EntFecha() As Boolean
        Dim _result As Boolean
        Try
            Dim frmPolizasWSHE As New frmImportaPolizaDiariaWSHE
            frmPolizasWSHE.TipoDeSistema = "ALMEfecha"
            frmPolizasWSHE.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show(": " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Passes "ALMSfecha", the counterpart of the ALMEfecha handler.
    ''' </summary>
    Private Function Exec_ImportaPolizaAlmacen_SalFecha() As Boolean
        Dim _result As Boolean
        Try
            Dim frmPolizasWSHE As New frmImportaPolizaDiariaWSHE
            frmPolizasWSHE.TipoDeSistema = "ALMSfecha"
            frmPolizasWSHE.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show(": " & ex.Message)
        End Try
        Return _result
    End Function


    ''' <summary>
    ''' Uses frmImportaPolizaDiariaNATURA, not the shared dialog. The result is set by assigning to
    ''' the function name, and both the success and catch paths set it explicitly.
    ''' </summary>
    Private Function Exec_ImportaPolizaDiariaAyBNATURA() As Boolean
        Try
            Dim frmImportaPolizaWSHE_NATURA As New frmImportaPolizaDiariaNATURA
            frmImportaPolizaWSHE_NATURA.ShowDialog()
            Exec_ImportaPolizaDiariaAyBNATURA = True
        Catch ex As Exception
            MessageBox.Show("Exec_ImportaPolizaDiariaAyBNATURA: " & ex.Message)
            Exec_ImportaPolizaDiariaAyBNATURA = False
        End Try
    End Function

    ''' <summary>
    ''' Opens frmImportaPolizaDiariaOPERA. The result is set the same way as the NATURA handler:
    ''' True after the dialog closes, and False in the catch.
    ''' </summary>
    Private Function Exec_ImportaPolizaDiariaTXTOPERA() As Boolean
        Try
            Dim frmOPERAPolizaWSHE As New frmImportaPolizaDiariaOPERA
            frmOPERAPolizaWSHE.ShowDialog()
            Exec_ImportaPolizaDiariaTXTOPERA = True
        Catch ex As Exception
            MessageBox.Show("Exec_ImportaPolizaDiariaTXTOPERA: " & ex.Message)
            Exec_ImportaPolizaDiariaTXTOPERA = False
        End Try
    End Function
    ''' <summary>
    ''' claveSistemaContable has no declared type, so it is Object and is converted when assigned to
    ''' prop_claveSistemaContable. On an exception the function name is never assigned, so the
    ''' result is False.
    ''' </summary>
    Private Function Execute_ExportarXLSpresupuesto(ByVal claveSistemaContable) As Boolean
        Try
            Dim _Frm As New frmExportaXLSpresupuesto
            _Frm.prop_claveSistemaContable = claveSistemaContable
            _Frm.ShowDialog()
            Execute_ExportarXLSpresupuesto = True
        Catch ex As Exception
            MessageBox.Show("Execute_ExportarXLSpresupuesto: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The import counterpart of the export handler. It takes the same untyped key and returns
    ''' False through _result if anything throws.
    ''' </summary>
    Private Function Execute_ImportarXLSpresupuesto(ByVal claveSistemaContable) As Boolean
        Dim _result As Boolean
        Try
            Dim frmimportaXLS_presupuesto As New frmImportaXLSpresupuesto()
            frmimportaXLS_presupuesto.prop_claveSistemaContable = claveSistemaContable
            frmimportaXLS_presupuesto.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show("Execute_ImportarXLSpresupuesto: " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Opens the statistics capture dialog modally. It follows the True-on-success pattern.
    ''' </summary>
    Private Function Execute_CapturaEstadisticas() As Boolean
        Dim _result As Boolean
        Try
            Dim _capEstadisticas As New frmEstadisticas
            _capEstadisticas.ShowDialog()
            _result = True
        Catch ex As Exception
            MessageBox.Show("Execute_CapturaEstadisticas: " & ex.Message)
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Returns True even when the catch block ran, so callers cannot tell whether the dialog failed
    ''' to open.
    ''' </summary>
    Private Function Execute_EF_PrepararInformacion() As Boolean
        Try
            Dim frmEFpreparaInfoBackMinetra_ As New frmEFpreparaInfoBackMinetra
            frmEFpreparaInfoBackMinetra_.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Execute_EF_PrepararInformacion: " & ex.Message)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Multi-company version of the preparation dialog. Like the single-company handler, it returns
    ''' True unconditionally.
    ''' </summary>
    Private Function Execute_EF_PrepararInformacion_MultiEmpresa() As Boolean
        Try
            Dim _frm As New frmEFpreparaInfoBackMinetraMultiple
            _frm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Execute_EF_PrepararInformacion_MultiEmpresa: " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Unlike the budget handlers, this one types the key as String before handing it to the
    ''' dialog. It also returns True regardless of errors.
    ''' </summary>
    Private Function Execute_EF_Cierre_Completo(ByVal claveSistemaContable As String) As Boolean
        Try
            Dim frmEFcierreCompleto1 As New frmEFcierreCompleto
            frmEFcierreCompleto1.prop_claveSistemaContable = claveSistemaContable
            frmEFcierreCompleto1.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Execute_EF_Cierre_Completo: " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Assigns True to the function name and then also returns True explicitly, so the result is
    ''' True on every path.
    ''' </summary>
    Private Function Execute_EF_GenerarCatalogoMaestroBackOfficeMINETRA() As Boolean
        'EF_GenerarCatalogoMaestroBackOfficeMINETRA
        Try
            Dim frmEFpreparaInfoBackMinetra_ As New frmCatalogoMaestroBackMinetra
            frmEFpreparaInfoBackMinetra_.ShowDialog()
            Execute_EF_GenerarCatalogoMaestroBackOfficeMINETRA = True
        Catch ex As Exception
            MessageBox.Show("Execute_EF_GenerarCatalogoMaestroBackOfficeMINETRA: " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Passes the String key to frmConsolidaEmpresa. It returns True even after an exception
    ''' message.
    ''' </summary>
    Private Function Execute_ConsolidaEmpresa(ByVal claveSistemaContable As String) As Boolean
        Try
            Dim _Frm As New frmConsolidaEmpresa
            _Frm.prop_claveSistemaContable = claveSistemaContable
            _Frm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Execute_ConsolidaEmpresa: " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Takes no key and returns True unconditionally after the modal dialog.
    ''' </summary>
    Private Function Execute_ConsolidaPresupuesto() As Boolean
        Try
            Dim _Frm As New frmConsolidaPresupuesto
            _Frm.ShowDialog()

        Catch ex As Exception
            MessageBox.Show("Execute_ConsolidaPresupuesto: " & ex.Message)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Opens frmConsolidaLORVAVEX and returns True on every path.
    ''' </summary>
    Private Function ConsolidaLORVAVEX() As Boolean

        Try
            Dim _ConsolidaLORVAVEX As New frmConsolidaLORVAVEX
            _ConsolidaLORVAVEX.ShowDialog()

        Catch ex As Exception
            MessageBox.Show("Execute_ConsolidaEmpresa: " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Converts a requisition into purchase orders. It first checks that both books exist, then
    ''' asks for confirmation, loads the requisition, and requires Autorizada = "S" and ProcesadaOC
    ''' other than "S". It then saves one order per distinct docProveedor and finally flags the
    ''' requisition as processed. Num_Book is not read by this code.
    ''' </summary>
    Private Function Execute_GeneraOrdenDeCompra(Num_Book As Integer, Num_Doc As Integer) As Boolean
        'Requerimientos
        Try
            ' If Num_Doc is zero or negative, nothing runs and no message is shown, so the
            ' function returns the Boolean default False.
            If Num_Doc > 0 Then
                Dim book_Req, book_OC As String
                book_Req = "sc_DocumentoGeneral"
                book_OC = "DocumentoGeneralOC"
                ' Both books are resolved by fixed name before the user is asked anything. If
                ' either is missing, the user is told and the method stops with False.
                Dim BookReq As CLS_BookInfo = (New CLS_Book).GetBook(book_Req)
                If BookReq Is Nothing Then
                    MessageBox.Show("No existe el book: [sc_DocumentoGeneral] para Requisiones.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
                Dim BookOC As CLS_BookInfo = (New CLS_Book).GetBook(book_OC)
                If BookOC Is Nothing Then
                    MessageBox.Show("No existe el book: [DocumentoGeneralOC] para Ordenes de Compra.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

                ' Any answer other than Yes skips the whole conversion and shows the "not carried
                ' out" message.
                If MessageBox.Show("La Requisición se pasará a Ordenes de Compra, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then

                    Dim req As New CLS_Book_Document(BookReq)
                    ' After SetNumDocto, the requisition header is expected in dtEnc row 0. An
                    ' empty header table is reported as a missing requisition.
                    req.SetNumDocto(Num_Doc)
                    If Not req Is Nothing AndAlso req.dtEnc.Rows.Count > 0 Then
                        ' A DBNull Autorizada becomes "" and therefore fails the check. Only the
                        ' exact value "S" allows the conversion.
                        If CStr(IIf(IsDBNull(req.dtEnc.Rows(0).Item("Autorizada")), "", req.dtEnc.Rows(0).Item("Autorizada"))) <> "S" Then
                            MessageBox.Show("Requisición no ha sido preeviamente Autorizada, favor de verificar.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return False
                        End If
                        If CStr(IIf(IsDBNull(req.dtEnc.Rows(0).Item("ProcesadaOC")), "", req.dtEnc.Rows(0).Item("ProcesadaOC"))) <> "S" Then
                            ' The supplier list is queried from the detail table in the database,
                            ' while the line items come from req.dtDet in memory. Num_Doc is an
                            ' Integer, so it is concatenated as a plain number.
                            Dim dtProveedores As DataTable = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable("SELECT DISTINCT docProveedor FROM " & BookReq.DetailTableName & " WHERE num_doc = " & Num_Doc, SystemConnectionString)
                            ' The warning appears only when exactly one distinct supplier exists
                            ' and it is 0 or null. For example, suppliers {0} prompt the user,
                            ' while {0, 15} do not prompt and produce two orders.
                            If dtProveedores.Rows.Count = 1 AndAlso CInt(IIf(IsDBNull(dtProveedores.Rows(0).Item("docProveedor")), 0, dtProveedores.Rows(0).Item("docProveedor"))) = 0 Then
                                If MessageBox.Show("El detalle de la Requisición tiene todos los Proveedores en CERO, ¿Desea continuar?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.Yes Then
                                    MessageBox.Show("Proceso no fué llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Return False
                                End If
                            End If
                            ' Each distinct supplier gets its own order document with one header
                            ' row and its matching detail rows.
                            For Each row As DataRow In dtProveedores.Rows
                                ' A null supplier is coerced to 0, so null-supplier lines are
                                ' handled as supplier 0.
                                Dim codigoProveedor As Integer = CInt(IIf(IsDBNull(row!docProveedor), 0, row!docProveedor))
                                ' The numeric supplier code is translated into the string key
                                ' stored in ClaveProveedor. The commercial name is fetched
                                ' separately for NombreProveedor.
                                Dim clave_sinf_Proveedor As String = CLS_eSuppierBAL.GetRfcSupplier(codigoProveedor)
                                Dim nombre_proveedor As New CLS_SupplierBAL
                                Dim _suplierinfo As New CLS_SupplierInfo
                                _suplierinfo = nombre_proveedor.GetSupplier(codigoProveedor)
                                ' A new document is created for each supplier, so rows from one
                                ' supplier's order never enter another's tables.
                                Dim OC As New CLS_Book_Document(BookOC)

                                '-Agregando encabezado de Ordenes Compras------------------
                                Dim dr As DataRow
                                dr = OC.dtEnc.NewRow()
                                dr("ClaveDepartamen") = req.dtEnc.Rows(0).Item("ClaveDepartamen")
                                dr("NombreDepartame") = req.dtEnc.Rows(0).Item("NombreDepartame")
                                dr("ClaveProveedor") = clave_sinf_Proveedor
                                ' Observaciones2 records the source requisition, for example
                                ' "#REQ:125" for requisition 125.
                                dr("Observaciones2") = "#REQ:" & Num_Doc
                                ' An order with supplier 0 gets document type "2", and any real
                                ' supplier gets "1".
                                dr("TipoDeDocumento") = IIf(codigoProveedor = 0, "2", "1")
                                dr("Documento") = 0
                                dr("Estatus") = "N"
                                dr("REF1") = 0
                                dr("REF2") = 0
                                dr("TipodeIVA") = 1
                                dr("TipoDescuento") = 0
                                dr("Descuento") = 0
                                dr("NombreProveedor") = _suplierinfo.NombreComercial
                                OC.dtEnc.Rows.Add(dr)
                                '--------------------------------------------

                                '-Agregando detalle de Oredenes Compras------------------
                                Dim detDR() As DataRow
                                If codigoProveedor = 0 Then
                                    detDR = req.dtDet.Select("docProveedor= " & codigoProveedor & " or docProveedor IS NULL")
                                Else
                                    detDR = req.dtDet.Select("docProveedor= " & codigoProveedor)
                                End If
                                ' The running totals restart for each supplier, so each order's
                                ' header reflects only its own lines.
                                Dim SubTotal As Double = 0.0, ValorIVA As Double = 0.0, ValorIEPS As Double = 0.0
                                For Each detRow As DataRow In detDR
                                    dr = OC.dtDet.NewRow
                                    ' The order quantity comes from CantAutorizada, while prices,
                                    ' descriptions and tax amounts are copied unchanged from the
                                    ' requisition line.
                                    dr("Cantidad") = detRow!CantAutorizada
                                    dr("Codigo") = detRow!Codigo
                                    dr("PrecioUnitario") = detRow!PrecioUnitario
                                    dr("Descripcion") = detRow!Descripcion
                                    dr("SubTotal") = detRow!SubTotal
                                    dr("PorcIVA") = detRow!PorcIVA
                                    dr("ValorIVA") = detRow!ValorIVA
                                    dr("PorcIEPS") = detRow!PorcIEPS
                                    dr("ValorIEPS") = detRow!ValorIEPS

                                    ' The totals add up the requisition's own SubTotal, ValorIVA
                                    ' and ValorIEPS values rather than recomputing them from
                                    ' quantity and price.
                                    SubTotal = SubTotal + detRow!SubTotal
                                    ValorIVA = ValorIVA + detRow!ValorIVA
                                    ValorIEPS = ValorIEPS + detRow!ValorIEPS

                                    OC.dtDet.Rows.Add(dr)
                                Next

                                OC.dtEnc.Rows(OC.dtEnc.Rows.Count - 1).Item("TotalSubTotal") = SubTotal
                                OC.dtEnc.Rows(OC.dtEnc.Rows.Count - 1).Item("TotalImpuestos") = ValorIVA
                                OC.dtEnc.Rows(OC.dtEnc.Rows.Count - 1).Item("IEPS") = ValorIEPS
                                OC.dtEnc.Rows(OC.dtEnc.Rows.Count - 1).Item("TotalGeneral") = SubTotal + ValorIVA + ValorIEPS
                                OC.dtEnc.Rows(OC.dtEnc.Rows.Count - 1).Item("GranTotal") = SubTotal + ValorIVA + ValorIEPS

                                ' Each order is saved inside the loop, before the next supplier is
                                ' processed.
                                OC.Save()
                            Next
                            ' The processed flag is written only after every order has been saved.
                            ' An exception inside the loop jumps to the catch without marking the
                            ' requisition.
                            req.dtEnc.Rows(0).Item("ProcesadaOC") = "S"
                            req.Update()
                            MessageBox.Show("Proceso terminado correctamente.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            ' Reached when ProcesadaOC is already "S". No new orders are created.
                            MessageBox.Show("Requisición ya fué Procesada como Orden de Compra.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        ' Reached when the requisition header table has no rows after SetNumDocto.
                        MessageBox.Show("No existe Requisición.?; proceso no llevado a cabo", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Else
                    MessageBox.Show("Proceso no fué llevado a cabo.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            ' Any exception, including one from a save or a supplier lookup, ends here with the
            ' handler's name as the message prefix.
            MessageBox.Show("Execute_GeneraOrdenDeCompra: " & ex.Message)
        End Try
    End Function

#End Region ' Optional Methods Definitions

End Class ' CLS_MenuOption

End Namespace
