<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTrxAudit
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
        Me.lblListName = New DevExpress.XtraEditors.LabelControl()
        Me.XtraTabControl1 = New DevExpress.XtraTab.XtraTabControl()
        Me.tpAudit = New DevExpress.XtraTab.XtraTabPage()
        Me.lvAudit = New System.Windows.Forms.ListView()
        Me.chType = New System.Windows.Forms.ColumnHeader()
        Me.chTime = New System.Windows.Forms.ColumnHeader()
        Me.chText = New System.Windows.Forms.ColumnHeader()
        Me.tpStartup = New DevExpress.XtraTab.XtraTabPage()
        Me.vgStartup = New DevExpress.XtraVerticalGrid.VGridControl()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabControl1.SuspendLayout()
        Me.tpAudit.SuspendLayout()
        Me.tpStartup.SuspendLayout()
        CType(Me.vgStartup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblListName
        '
        Me.lblListName.Appearance.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblListName.Appearance.Options.UseFont = True
        Me.lblListName.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblListName.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblListName.Location = New System.Drawing.Point(0, 0)
        Me.lblListName.Name = "lblListName"
        Me.lblListName.Padding = New System.Windows.Forms.Padding(6, 4, 0, 0)
        Me.lblListName.Size = New System.Drawing.Size(634, 24)
        Me.lblListName.TabIndex = 0
        Me.lblListName.Text = "Transaction Audit List"
        '
        'XtraTabControl1
        '
        Me.XtraTabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.XtraTabControl1.Location = New System.Drawing.Point(0, 24)
        Me.XtraTabControl1.Name = "XtraTabControl1"
        Me.XtraTabControl1.SelectedTabPage = Me.tpAudit
        Me.XtraTabControl1.Size = New System.Drawing.Size(634, 397)
        Me.XtraTabControl1.TabIndex = 1
        Me.XtraTabControl1.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.tpAudit, Me.tpStartup})
        '
        'tpAudit
        '
        Me.tpAudit.Controls.Add(Me.lvAudit)
        Me.tpAudit.Name = "tpAudit"
        Me.tpAudit.Size = New System.Drawing.Size(628, 369)
        Me.tpAudit.Text = "Audit"
        '
        'lvAudit
        '
        Me.lvAudit.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chType, Me.chTime, Me.chText})
        Me.lvAudit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvAudit.FullRowSelect = True
        Me.lvAudit.HideSelection = False
        Me.lvAudit.Location = New System.Drawing.Point(0, 0)
        Me.lvAudit.Name = "lvAudit"
        Me.lvAudit.Size = New System.Drawing.Size(628, 369)
        Me.lvAudit.TabIndex = 0
        Me.lvAudit.UseCompatibleStateImageBehavior = False
        Me.lvAudit.View = System.Windows.Forms.View.Details
        '
        'chType
        '
        Me.chType.Text = "Type"
        Me.chType.Width = 80
        '
        'chTime
        '
        Me.chTime.Text = "Time"
        Me.chTime.Width = 90
        '
        'chText
        '
        Me.chText.Text = "Text"
        Me.chText.Width = 440
        '
        'tpStartup
        '
        Me.tpStartup.Controls.Add(Me.vgStartup)
        Me.tpStartup.Name = "tpStartup"
        Me.tpStartup.PageVisible = False
        Me.tpStartup.Size = New System.Drawing.Size(628, 369)
        Me.tpStartup.Text = "Start-up values"
        '
        'vgStartup
        '
        Me.vgStartup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.vgStartup.Location = New System.Drawing.Point(0, 0)
        Me.vgStartup.Name = "vgStartup"
        Me.vgStartup.Size = New System.Drawing.Size(628, 369)
        Me.vgStartup.TabIndex = 0
        '
        'frmTrxAudit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(634, 421)
        Me.Controls.Add(Me.XtraTabControl1)
        Me.Controls.Add(Me.lblListName)
        Me.Name = "frmTrxAudit"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Transaction Audit"
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabControl1.ResumeLayout(False)
        Me.tpAudit.ResumeLayout(False)
        Me.tpStartup.ResumeLayout(False)
        CType(Me.vgStartup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblListName As DevExpress.XtraEditors.LabelControl
    Friend WithEvents XtraTabControl1 As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents tpAudit As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents lvAudit As System.Windows.Forms.ListView
    Friend WithEvents chType As System.Windows.Forms.ColumnHeader
    Friend WithEvents chTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents chText As System.Windows.Forms.ColumnHeader
    Friend WithEvents tpStartup As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents vgStartup As DevExpress.XtraVerticalGrid.VGridControl
End Class
