' Acts as the ribbon main menu of an MDI shell, turning each ribbon click into an action. Most
' handlers pass a fixed option key to ExecuteOption, which hands it to CLS_MenuOption with this
' form as parent. The inherited bEnableEvents flag makes these clicks ignore each other while one
' runs. Other handlers first load a configuration record through a business-layer class, then open
' a dedicated form with that record's Id, either directly or through PerformIntegrador or
' PerformTree. One handler shows the active book connection string with its password removed.
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.Sinf.Classes
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace Forms
Partial Public Class xSIM100010
    Inherits MINETRA.WinForms.MinetraMainMenuRibbonMDIForm


#Region " Handle Buttons Click Methods "

    ''' <summary>
    ''' Declared WithEvents so event handlers can bind to these ribbon items with Handles clauses,
    ''' the way the handlers below bind to their buttons.
    ''' </summary>
    Friend WithEvents ImportarPolizarDEMARBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ImportarLayoutPresupuestoCARONEBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ImportarLayoutBalanzaCARONEBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents AltaAutoCatalogoCuentasGSMBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents CapturaCompaniaBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ConfigGralBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents InterfaseFac_PolizaEcuadorBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ConciliacionBancariaEcuadorBButtonItm As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarSubItem1 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem2 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem3 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem4 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem5 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem6 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem7 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents RibbonPageGroup10 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPageGroup11 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPage4 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup12 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BarSubItem8 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem12 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem13 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem14 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem15 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem9 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem10 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem11 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem16 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem17 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem18 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem19 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem20 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem21 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem22 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem23 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem24 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem25 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem26 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ParametrosUsoBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarSubItem27 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents RelacionDepositosBarButtonItem As DevExpress.XtraBars.BarButtonItem
#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Runs one menu action by key. The bEnableEvents flag is cleared before the work starts and
    ''' set again in Finally, so any click that reaches here while an action is in progress does
    ''' nothing.
    ''' </summary>
    Private Sub ExecuteOption(ByVal OptionName As String)

        ' When the flag is already False the call returns silently, with no message and no queued
        ' retry.
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                ' The option key is the only input given to CLS_MenuOption; ParentForm is set
                ' before PerformOption so the option has this form available as its parent.
                Dim oClsMenuOption As New Classes.CLS_MenuOption(OptionName)
                oClsMenuOption.ParentForm = Me
                oClsMenuOption.PerformOption()
            Catch ex As Exception
                ' Any exception from building or running the option is caught here and shown as
                ' text, so it does not propagate out of the ribbon click event.
                MessageBox.Show(String.Format("CxCTableVerificationBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                ' Finally runs on success and on failure, so the flag, status message and cursor
                ' are always reset and the menu cannot stay locked after an error.
                Me.SetProgramMessage("")
                bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Opens the follow-up form for one integrator configuration Id.
    ''' </summary>
    Private Sub PerformIntegrador(ByVal Id As Integer)
        Dim xEBC8600101 As New WinForms.eBook.Forms.xEBC860010
        xEBC8600101.CtrL_SeguimientoEmpresas1.idConfigIntegrador = Id

        ' With a parent form present, the window opens modeless as an MDI child and this method
        ' returns at once. Without one, it runs modally and is disposed here because ShowDialog
        ' does not dispose a form on close.
        If MyBase.ParentForm IsNot Nothing Then
            xEBC8600101.MdiParent = MyBase.ParentForm
            xEBC8600101.Show()
        Else
            xEBC8600101.ShowDialog()
            xEBC8600101.Dispose()
        End If

        xEBC8600101 = Nothing
    End Sub

    ''' <summary>
    ''' Expects a CLS_BookTreeStructCfgInfo passed as Object. DirectCast throws InvalidCastException
    ''' for any other type and lets Nothing through unchanged. Using disposes the modal form once it
    ''' closes.
    ''' </summary>
    Private Sub PerformTree(ByVal TreeConfigurationInfo As Object)
        Using oxEBC6700102 As New WinForms.eBook.xEBC670010
            oxEBC6700102.TreeStructCfg = DirectCast(TreeConfigurationInfo, CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo)
            oxEBC6700102.ShowDialog()
        End Using
    End Sub

#End Region

#Region " Handle Events Click Methods "


    Private Sub ConfigInicialBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConfigInicialBarButtonItem.ItemClick
        Me.ExecuteOption("ASISTENTE")
    End Sub


    ''' <summary>
    ''' Reads the integrator configuration stored under the key "eIntegradorClientes".
    ''' </summary>
    Private Sub CatalogoClientesBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles CatalogoClientesBarButtonItem.ItemClick
        Dim oBD As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_IntegradorConfigBAL
        Dim oCfg As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = oBD.GetEntityObject("eIntegradorClientes")
        ' The form opens only when a record comes back and its Id is positive. For example, an Id
        ' of 0 or a missing record ends the click silently.
        If oCfg IsNot Nothing Then
            If oCfg.Id > 0 Then
                PerformIntegrador(oCfg.Id)
            End If
        End If
    End Sub

    Private Sub AsignaCuenClientesBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles AsignaCuenClientesBarButtonItem.ItemClick
        Me.ExecuteOption("PB")
    End Sub

    Private Sub AsignaCuentaProductosBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles AsignaCuentaProductosBarButtonItem.ItemClick
        Me.ExecuteOption("PC")
    End Sub

    Private Sub CatalogodeCuentasBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles CatalogodeCuentasBarButtonItem.ItemClick
        Dim oBD As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CuentaContableBAL
        ' The business layer returns a tree configuration for the account catalog, which
        ' PerformTree casts back from Object before showing the tree editor.
        Dim oCfg As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_BookTreeStructCfgInfo = oBD.GetOrCreateCuentaContableTreeConfig()
        Me.PerformTree(oCfg)
    End Sub

    Private Sub ImportaciónPólizadeAperturaBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportaciónPólizadeAperturaBarButtonItem.ItemClick
        Me.ExecuteOption("APERTURA")
    End Sub

    Private Sub CapturadePólizaBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles CapturadePólizaBarButtonItem.ItemClick
        Dim oBD As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL
        Dim oCfg As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo
        ' Loads the policy configuration for the "PolizaCxC" key; its Id is the only value handed
        ' to the capture form.
        oCfg = oBD.GetCapturaPolizaCxC_CxP("PolizaCxC")
        ' Shown modally inside Using, so the form is disposed as soon as the user closes it.
        Using oFrm As New WinForms.eBook.xEBC790010
            oFrm.ConfigurationId = oCfg.Id
            oFrm.ShowDialog()
        End Using
    End Sub
    Private Sub ImportarFacturasaPólizasBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportarFacturasaPólizasBarButtonItem.ItemClick
        Me.ExecuteOption("INTERFASE")
    End Sub

    Private Sub BarButtonItem1_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem1.ItemClick
        Me.ExecuteOption("INTERFASE_PEND_CONT")
    End Sub


    Private Sub BarButtonItem2_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem2.ItemClick
        Me.ExecuteOption("PAGOS_CXC")
    End Sub

    Private Sub BarButtonItem4_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem4.ItemClick
        ' Loads the semaphore configuration stored under the "CxC" key, and its Id configures the
        ' form below.
        Dim o = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SemaphoreConfigBAL
        Dim oe = o.GetEntityObject("CxC")

        Dim frm2 = New WinForms.eBook.Forms.xEBC920010 With {
            .idConfigSemaforo = oe.Id
        }
        ' ShowDialog blocks until the user closes the form; the explicit Dispose then releases it,
        ' as ShowDialog does not dispose it.
        frm2.ShowDialog()
        frm2.Dispose()
    End Sub

    Private Sub BarButtonItem6_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem6.ItemClick
        ' The three closing actions share the "CIERRES " prefix and differ only in the word after
        ' the space: APERTURA here, CIERRE and RECALCULO in the next two handlers.
        Me.ExecuteOption("CIERRES APERTURA")
    End Sub

    Private Sub BarButtonItem8_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem8.ItemClick
        Me.ExecuteOption("CIERRES CIERRE")
    End Sub

    Private Sub BarButtonItem5_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem5.ItemClick
        Me.ExecuteOption("CIERRES RECALCULO")
    End Sub

    Private Sub BarButtonItem3_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem3.ItemClick
        ' Shows which database the program is on, without the password.
        Dim cadena As New System.Data.SqlClient.SqlConnectionStringBuilder(CONFIG.CONN_STRING_BOOK)
        ' Remove deletes the Password entry from the builder, so the string shown next omits it.
        ' When the connection string has no password, Remove returns False and the text is shown
        ' unchanged.
        cadena.Remove("Password")
        ' The connection string is shown only as message text; nothing opens a connection here.
        MsgBox(cadena.ConnectionString)
    End Sub

    Private Sub ConfigGralCxCBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ConfigGralCxCBButtonItm.ItemClick
        Me.ExecuteOption("CONFIG")
    End Sub

    Private Sub LlenaColumnasNivelBButtonItm_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles LlenaColumnasNivelBButtonItm.ItemClick
        Me.ExecuteOption("FILLLEVEL")
    End Sub


#End Region

End Class
End Namespace
