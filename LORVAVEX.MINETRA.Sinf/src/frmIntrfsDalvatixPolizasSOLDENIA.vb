' A partial Windows form class, built on the shared ribbon form base, that declares the private
' state for the form: data tables, account-code strings, configuration and business-layer objects,
' and the current processing month and year. The constructor runs the designer's
' InitializeComponent, and Dispose releases the designer's component container before handing off
' to the base form.
Imports System.Data.SqlClient
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors.Repository
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports CoreDataAccess = LORVAVEX.MINETRA.CoreFoundation.DataAccess
Imports Entities = LORVAVEX.MINETRA.CoreFoundation.EntityObjects
Imports Common = LORVAVEX.MINETRA.CoreFoundation.Common

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmIntrfsDalvatixPolizasSOLDENIA
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

#Region "Variables Privadas"
    ''' <summary>
    ''' Declared without New, so it is Nothing until something assigns it.
    ''' </summary>
    Private CheckMarkSelection As WinForms.Common.GridCheckMarksSelection
    ''' <summary>
    ''' All the DataTable fields start as Nothing and must be filled before their rows are read.
    ''' </summary>
    Private dtFacturas As DataTable = Nothing
    Private dtFacturasDetalles As DataTable = Nothing
    Private dtTiposOperacion As DataTable = Nothing
    Private dtSeries As DataTable = Nothing
    Private dt_eClient As DataTable = Nothing
    Private dt_Productos As DataTable = Nothing
    ''' <summary>
    ''' An Integer rather than a Boolean, starting at 0.
    ''' </summary>
    Private HasAnError As Integer = 0

    Private _IdProyectoDalvatix As Integer = 0
    Private _DalvatixConnectionString As String = String.Empty


    ''' <summary>
    ''' ConfigBAL and PolicyConfigBAL are created with New during construction, while the other
    ''' configuration and Info fields stay Nothing.
    ''' </summary>
    Private ConfigBAL As New LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ConfigGralBAL
    Private ConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf.CLS_GeneralConfigInfo
    Private ConfiguracionPolizaSoldeniaBAL As LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ConfiguracionPolizaExpecialBAL
    Private ConfiguracionPolizaSoldeniaInfo As LORVAVEX.MINETRA.SinfCore.EntityObjects.CLS_ConfiguracionPolizaEspecialInfo

    ''' <summary>
    ''' Account-code strings start empty.
    ''' </summary>
    Private cuenta_IVA16 As String = ""
    Private cuenta_IVA11 As String = ""
    Private cuenta_Desctos As String = ""
    Private cuenta_ISH As String = ""
    Private cuenta_Propina As String = ""
    Private dt_CatalogoCuentas As DataTable = Nothing
    Private dt_CatalogoDeptos As DataTable = Nothing

    Private ePoliza_Dataset As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
    Private PolicyConfigBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_PolicyBAL
    Private PolicyConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo

    Private cxc_PolicyConfigBAL As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL
    Private idCaptura_PolizaCxC As Integer = 0
    ''' <summary>
    ''' Field initializers run when the instance is constructed, so these hold the local clock's
    ''' month and year at the moment the form is created, not when it is shown.
    ''' </summary>
    Private MesProceso As Integer = Now.Month
    Private AnioProceso As Integer = Now.Year
    ''' <summary>
    ''' Both constants hold the same text.
    ''' </summary>
    Private Const ProgramName As String = "Polizas"
    Private Const SectionName As String = "Polizas"

    Private bookPrefacturas As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
    ''' <summary>
    ''' Each of these flags starts False.
    ''' </summary>
    Private lMsjeCveCtaClienteVacia As Boolean = False
    Private lMsjeCveCtaProductosVacia As Boolean = False
    Private lMsjeCveDeptoProductosVacio As Boolean = False
    Private dtFacturasPdtesContabilizar As DataTable = Nothing
    Private versPoliza As String = "26agosto2015"
    ''' <summary>
    ''' Assigning Nothing to a Date gives the type's default value, not a null.
    ''' </summary>
    Private fechaPoliza_ As Date = Nothing
    Private m_lPend_Conta_Mostrar As Boolean = False
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is disposed only on an explicit dispose and only when it was created. The
        ' base form is then disposed in every case.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
