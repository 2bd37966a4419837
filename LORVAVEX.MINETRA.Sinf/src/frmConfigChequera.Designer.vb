<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfigChequera
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfigChequera))
        Me.lblCtaBanco = New System.Windows.Forms.Label()
        Me.lblChequera = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupControl1 = New DevExpress.XtraEditors.GroupControl()
        Me.FolioChequesTextBox = New System.Windows.Forms.TextBox()
        Me.SucursalTextBox = New System.Windows.Forms.TextBox()
        Me.NombreChequeraTextBox = New System.Windows.Forms.TextBox()
        Me.CuentaBancoTextBox = New System.Windows.Forms.TextBox()
        Me.GroupControl2 = New DevExpress.XtraEditors.GroupControl()
        Me.IdFormatoChequeTextBox = New System.Windows.Forms.TextBox()
        Me.CveBusquedaTextBox = New System.Windows.Forms.TextBox()
        Me.CtaContableTextBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblCtaContable = New System.Windows.Forms.Label()
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ClientPanel.SuspendLayout()
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl1.SuspendLayout()
        CType(Me.GroupControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl2.SuspendLayout()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Size = New System.Drawing.Size(477, 49)
        Me.RibbonControl.Toolbar.ShowCustomizeItem = False
        '
        'ClientPanel
        '
        Me.ClientPanel.Controls.Add(Me.GroupControl2)
        Me.ClientPanel.Controls.Add(Me.GroupControl1)
        Me.ClientPanel.Location = New System.Drawing.Point(0, 49)
        Me.ClientPanel.Size = New System.Drawing.Size(477, 273)
        '
        'GeneralSmallImageCollection
        '
        Me.GeneralSmallImageCollection.ImageStream = CType(resources.GetObject("GeneralSmallImageCollection.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.GeneralSmallImageCollection.Images.SetKeyName(0, "exit_24_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(1, "user_32.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(2, "win_32_hot.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(3, "Help.png")
        Me.GeneralSmallImageCollection.Images.SetKeyName(4, "1412975925_Revert.png")
        '
        'lblCtaBanco
        '
        Me.lblCtaBanco.AutoSize = True
        Me.lblCtaBanco.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblCtaBanco.Location = New System.Drawing.Point(14, 39)
        Me.lblCtaBanco.Name = "lblCtaBanco"
        Me.lblCtaBanco.Size = New System.Drawing.Size(116, 13)
        Me.lblCtaBanco.TabIndex = 1
        Me.lblCtaBanco.Text = "# Cuenta de Banco:"
        '
        'lblChequera
        '
        Me.lblChequera.AutoSize = True
        Me.lblChequera.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblChequera.Location = New System.Drawing.Point(14, 66)
        Me.lblChequera.Name = "lblChequera"
        Me.lblChequera.Size = New System.Drawing.Size(128, 13)
        Me.lblChequera.TabIndex = 3
        Me.lblChequera.Text = "Nombre de Chequera:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(14, 120)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(153, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Folio Inicial para Cheques:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(14, 93)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(141, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "# de Sucursal de Banco:"
        '
        'GroupControl1
        '
        Me.GroupControl1.Controls.Add(Me.FolioChequesTextBox)
        Me.GroupControl1.Controls.Add(Me.SucursalTextBox)
        Me.GroupControl1.Controls.Add(Me.NombreChequeraTextBox)
        Me.GroupControl1.Controls.Add(Me.CuentaBancoTextBox)
        Me.GroupControl1.Controls.Add(Me.lblCtaBanco)
        Me.GroupControl1.Controls.Add(Me.Label2)
        Me.GroupControl1.Controls.Add(Me.Label1)
        Me.GroupControl1.Controls.Add(Me.lblChequera)
        Me.GroupControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupControl1.Location = New System.Drawing.Point(0, 0)
        Me.GroupControl1.Name = "GroupControl1"
        Me.GroupControl1.Size = New System.Drawing.Size(477, 157)
        Me.GroupControl1.TabIndex = 8
        Me.GroupControl1.Text = "Datos de Banco"
        '
        'FolioChequesTextBox
        '
        Me.FolioChequesTextBox.Location = New System.Drawing.Point(173, 117)
        Me.FolioChequesTextBox.Name = "FolioChequesTextBox"
        Me.FolioChequesTextBox.Size = New System.Drawing.Size(250, 21)
        Me.FolioChequesTextBox.TabIndex = 3
        '
        'SucursalTextBox
        '
        Me.SucursalTextBox.Location = New System.Drawing.Point(173, 90)
        Me.SucursalTextBox.Name = "SucursalTextBox"
        Me.SucursalTextBox.Size = New System.Drawing.Size(250, 21)
        Me.SucursalTextBox.TabIndex = 2
        '
        'NombreChequeraTextBox
        '
        Me.NombreChequeraTextBox.Location = New System.Drawing.Point(173, 63)
        Me.NombreChequeraTextBox.Name = "NombreChequeraTextBox"
        Me.NombreChequeraTextBox.Size = New System.Drawing.Size(250, 21)
        Me.NombreChequeraTextBox.TabIndex = 1
        '
        'CuentaBancoTextBox
        '
        Me.CuentaBancoTextBox.Location = New System.Drawing.Point(173, 36)
        Me.CuentaBancoTextBox.Name = "CuentaBancoTextBox"
        Me.CuentaBancoTextBox.Size = New System.Drawing.Size(250, 21)
        Me.CuentaBancoTextBox.TabIndex = 0
        '
        'GroupControl2
        '
        Me.GroupControl2.Controls.Add(Me.IdFormatoChequeTextBox)
        Me.GroupControl2.Controls.Add(Me.CveBusquedaTextBox)
        Me.GroupControl2.Controls.Add(Me.CtaContableTextBox)
        Me.GroupControl2.Controls.Add(Me.Label4)
        Me.GroupControl2.Controls.Add(Me.Label3)
        Me.GroupControl2.Controls.Add(Me.lblCtaContable)
        Me.GroupControl2.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupControl2.Location = New System.Drawing.Point(0, 157)
        Me.GroupControl2.Name = "GroupControl2"
        Me.GroupControl2.Size = New System.Drawing.Size(477, 110)
        Me.GroupControl2.TabIndex = 9
        Me.GroupControl2.Text = "Datos de Sistema (CxP)"
        '
        'IdFormatoChequeTextBox
        '
        Me.IdFormatoChequeTextBox.Location = New System.Drawing.Point(172, 81)
        Me.IdFormatoChequeTextBox.Name = "IdFormatoChequeTextBox"
        Me.IdFormatoChequeTextBox.Size = New System.Drawing.Size(250, 21)
        Me.IdFormatoChequeTextBox.TabIndex = 6
        '
        'CveBusquedaTextBox
        '
        Me.CveBusquedaTextBox.Location = New System.Drawing.Point(173, 54)
        Me.CveBusquedaTextBox.Name = "CveBusquedaTextBox"
        Me.CveBusquedaTextBox.Size = New System.Drawing.Size(250, 21)
        Me.CveBusquedaTextBox.TabIndex = 5
        '
        'CtaContableTextBox
        '
        Me.CtaContableTextBox.Location = New System.Drawing.Point(173, 27)
        Me.CtaContableTextBox.Name = "CtaContableTextBox"
        Me.CtaContableTextBox.Size = New System.Drawing.Size(250, 21)
        Me.CtaContableTextBox.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Label4.Location = New System.Drawing.Point(14, 84)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(152, 13)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "Id de Formato de Cheque:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Label3.Location = New System.Drawing.Point(14, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(116, 13)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Clave de Búsqueda:"
        '
        'lblCtaContable
        '
        Me.lblCtaContable.AutoSize = True
        Me.lblCtaContable.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblCtaContable.Location = New System.Drawing.Point(14, 30)
        Me.lblCtaContable.Name = "lblCtaContable"
        Me.lblCtaContable.Size = New System.Drawing.Size(103, 13)
        Me.lblCtaContable.TabIndex = 9
        Me.lblCtaContable.Text = "Cuenta Contable:"
        '
        'frmConfigChequera
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(477, 353)
        Me.Name = "frmConfigChequera"
        Me.Text = "Configuración de Chequera"
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ClientPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ClientPanel.ResumeLayout(False)
        CType(Me.GeneralSmallImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemProgressBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl1.ResumeLayout(False)
        Me.GroupControl1.PerformLayout()
        CType(Me.GroupControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl2.ResumeLayout(False)
        Me.GroupControl2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupControl2 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblCtaContable As System.Windows.Forms.Label
    Friend WithEvents GroupControl1 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents lblCtaBanco As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblChequera As System.Windows.Forms.Label
    Friend WithEvents IdFormatoChequeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CveBusquedaTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CtaContableTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FolioChequesTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SucursalTextBox As System.Windows.Forms.TextBox
    Friend WithEvents NombreChequeraTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CuentaBancoTextBox As System.Windows.Forms.TextBox
End Class
