<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDocPrintDebug
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlValues = New DevExpress.XtraEditors.PanelControl()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl3 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl4 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl5 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl6 = New DevExpress.XtraEditors.LabelControl()
        Me.lblDocType = New DevExpress.XtraEditors.LabelControl()
        Me.lblCustomer = New DevExpress.XtraEditors.LabelControl()
        Me.lblCustType = New DevExpress.XtraEditors.LabelControl()
        Me.lblItemNo = New DevExpress.XtraEditors.LabelControl()
        Me.lblProdCat = New DevExpress.XtraEditors.LabelControl()
        Me.lblCount = New DevExpress.XtraEditors.LabelControl()
        Me.txtSql = New DevExpress.XtraEditors.MemoEdit()
        Me.pnlBottom = New DevExpress.XtraEditors.PanelControl()
        Me.cmdClose = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.pnlValues, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlValues.SuspendLayout()
        CType(Me.txtSql.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlBottom, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlValues
        '
        Me.pnlValues.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.pnlValues.Controls.Add(Me.LabelControl1)
        Me.pnlValues.Controls.Add(Me.LabelControl2)
        Me.pnlValues.Controls.Add(Me.LabelControl3)
        Me.pnlValues.Controls.Add(Me.LabelControl4)
        Me.pnlValues.Controls.Add(Me.LabelControl5)
        Me.pnlValues.Controls.Add(Me.LabelControl6)
        Me.pnlValues.Controls.Add(Me.lblDocType)
        Me.pnlValues.Controls.Add(Me.lblCustomer)
        Me.pnlValues.Controls.Add(Me.lblCustType)
        Me.pnlValues.Controls.Add(Me.lblItemNo)
        Me.pnlValues.Controls.Add(Me.lblProdCat)
        Me.pnlValues.Controls.Add(Me.lblCount)
        Me.pnlValues.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlValues.Location = New System.Drawing.Point(0, 0)
        Me.pnlValues.Name = "pnlValues"
        Me.pnlValues.Size = New System.Drawing.Size(584, 124)
        Me.pnlValues.TabIndex = 0
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(12, 10)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(100, 13)
        Me.LabelControl1.TabIndex = 0
        Me.LabelControl1.Text = "Document type:"
        '
        'LabelControl2
        '
        Me.LabelControl2.Location = New System.Drawing.Point(12, 28)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Size = New System.Drawing.Size(100, 13)
        Me.LabelControl2.TabIndex = 1
        Me.LabelControl2.Text = "Customer:"
        '
        'LabelControl3
        '
        Me.LabelControl3.Location = New System.Drawing.Point(12, 46)
        Me.LabelControl3.Name = "LabelControl3"
        Me.LabelControl3.Size = New System.Drawing.Size(100, 13)
        Me.LabelControl3.TabIndex = 2
        Me.LabelControl3.Text = "Customer type:"
        '
        'LabelControl4
        '
        Me.LabelControl4.Location = New System.Drawing.Point(12, 64)
        Me.LabelControl4.Name = "LabelControl4"
        Me.LabelControl4.Size = New System.Drawing.Size(100, 13)
        Me.LabelControl4.TabIndex = 3
        Me.LabelControl4.Text = "Item number:"
        '
        'LabelControl5
        '
        Me.LabelControl5.Location = New System.Drawing.Point(12, 82)
        Me.LabelControl5.Name = "LabelControl5"
        Me.LabelControl5.Size = New System.Drawing.Size(100, 13)
        Me.LabelControl5.TabIndex = 4
        Me.LabelControl5.Text = "Product category:"
        '
        'LabelControl6
        '
        Me.LabelControl6.Location = New System.Drawing.Point(12, 100)
        Me.LabelControl6.Name = "LabelControl6"
        Me.LabelControl6.Size = New System.Drawing.Size(100, 13)
        Me.LabelControl6.TabIndex = 5
        Me.LabelControl6.Text = "Documents found:"
        '
        'lblDocType
        '
        Me.lblDocType.Location = New System.Drawing.Point(120, 10)
        Me.lblDocType.Name = "lblDocType"
        Me.lblDocType.Size = New System.Drawing.Size(450, 13)
        Me.lblDocType.TabIndex = 6
        '
        'lblCustomer
        '
        Me.lblCustomer.Location = New System.Drawing.Point(120, 28)
        Me.lblCustomer.Name = "lblCustomer"
        Me.lblCustomer.Size = New System.Drawing.Size(450, 13)
        Me.lblCustomer.TabIndex = 7
        '
        'lblCustType
        '
        Me.lblCustType.Location = New System.Drawing.Point(120, 46)
        Me.lblCustType.Name = "lblCustType"
        Me.lblCustType.Size = New System.Drawing.Size(450, 13)
        Me.lblCustType.TabIndex = 8
        '
        'lblItemNo
        '
        Me.lblItemNo.Location = New System.Drawing.Point(120, 64)
        Me.lblItemNo.Name = "lblItemNo"
        Me.lblItemNo.Size = New System.Drawing.Size(450, 13)
        Me.lblItemNo.TabIndex = 9
        '
        'lblProdCat
        '
        Me.lblProdCat.Location = New System.Drawing.Point(120, 82)
        Me.lblProdCat.Name = "lblProdCat"
        Me.lblProdCat.Size = New System.Drawing.Size(450, 13)
        Me.lblProdCat.TabIndex = 10
        '
        'lblCount
        '
        Me.lblCount.Location = New System.Drawing.Point(120, 100)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(450, 13)
        Me.lblCount.TabIndex = 11
        '
        'txtSql
        '
        Me.txtSql.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSql.Location = New System.Drawing.Point(0, 124)
        Me.txtSql.Name = "txtSql"
        Me.txtSql.Properties.ReadOnly = True
        Me.txtSql.Size = New System.Drawing.Size(584, 250)
        Me.txtSql.TabIndex = 1
        '
        'pnlBottom
        '
        Me.pnlBottom.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.pnlBottom.Controls.Add(Me.cmdClose)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 374)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(584, 38)
        Me.pnlBottom.TabIndex = 2
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(488, 6)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(90, 26)
        Me.cmdClose.TabIndex = 0
        Me.cmdClose.Text = "Close"
        '
        'frmDocPrintDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(584, 412)
        Me.Controls.Add(Me.txtSql)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlValues)
        Me.MinimizeBox = False
        Me.Name = "frmDocPrintDebug"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Document printing debug"
        CType(Me.pnlValues, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlValues.ResumeLayout(False)
        CType(Me.txtSql.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlBottom, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlValues As DevExpress.XtraEditors.PanelControl
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl3 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl4 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl5 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl6 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblDocType As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblCustomer As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblCustType As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblItemNo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblProdCat As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblCount As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtSql As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents pnlBottom As DevExpress.XtraEditors.PanelControl
    Friend WithEvents cmdClose As DevExpress.XtraEditors.SimpleButton
End Class
