<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConnect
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
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl3 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl4 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl5 = New DevExpress.XtraEditors.LabelControl()
        Me.cmbServers = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.cmbDataBases = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.lblCompanyName = New DevExpress.XtraEditors.LabelControl()
        Me.txtFenbenexUser = New DevExpress.XtraEditors.TextEdit()
        Me.txtFenbenexPassword = New DevExpress.XtraEditors.TextEdit()
        Me.cmdChange = New DevExpress.XtraEditors.SimpleButton()
        Me.cmdOK = New DevExpress.XtraEditors.SimpleButton()
        Me.cmdCancel = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.cmbServers.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbDataBases.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtFenbenexUser.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtFenbenexPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(12, 17)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(80, 13)
        Me.LabelControl1.TabIndex = 0
        Me.LabelControl1.Text = "Server:"
        '
        'cmbServers
        '
        Me.cmbServers.Location = New System.Drawing.Point(98, 14)
        Me.cmbServers.Name = "cmbServers"
        Me.cmbServers.Size = New System.Drawing.Size(220, 20)
        Me.cmbServers.TabIndex = 1
        '
        'LabelControl2
        '
        Me.LabelControl2.Location = New System.Drawing.Point(12, 43)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Size = New System.Drawing.Size(80, 13)
        Me.LabelControl2.TabIndex = 2
        Me.LabelControl2.Text = "Database:"
        '
        'cmbDataBases
        '
        Me.cmbDataBases.Location = New System.Drawing.Point(98, 40)
        Me.cmbDataBases.Name = "cmbDataBases"
        Me.cmbDataBases.Size = New System.Drawing.Size(220, 20)
        Me.cmbDataBases.TabIndex = 3
        '
        'LabelControl3
        '
        Me.LabelControl3.Location = New System.Drawing.Point(12, 69)
        Me.LabelControl3.Name = "LabelControl3"
        Me.LabelControl3.Size = New System.Drawing.Size(80, 13)
        Me.LabelControl3.TabIndex = 4
        Me.LabelControl3.Text = "Company:"
        '
        'lblCompanyName
        '
        Me.lblCompanyName.Location = New System.Drawing.Point(98, 69)
        Me.lblCompanyName.Name = "lblCompanyName"
        Me.lblCompanyName.Size = New System.Drawing.Size(220, 13)
        Me.lblCompanyName.TabIndex = 5
        '
        'LabelControl4
        '
        Me.LabelControl4.Location = New System.Drawing.Point(12, 95)
        Me.LabelControl4.Name = "LabelControl4"
        Me.LabelControl4.Size = New System.Drawing.Size(80, 13)
        Me.LabelControl4.TabIndex = 6
        Me.LabelControl4.Text = "User:"
        '
        'txtFenbenexUser
        '
        Me.txtFenbenexUser.Enabled = False
        Me.txtFenbenexUser.Location = New System.Drawing.Point(98, 92)
        Me.txtFenbenexUser.Name = "txtFenbenexUser"
        Me.txtFenbenexUser.Size = New System.Drawing.Size(220, 20)
        Me.txtFenbenexUser.TabIndex = 7
        '
        'LabelControl5
        '
        Me.LabelControl5.Location = New System.Drawing.Point(12, 121)
        Me.LabelControl5.Name = "LabelControl5"
        Me.LabelControl5.Size = New System.Drawing.Size(80, 13)
        Me.LabelControl5.TabIndex = 8
        Me.LabelControl5.Text = "Password:"
        '
        'txtFenbenexPassword
        '
        Me.txtFenbenexPassword.Enabled = False
        Me.txtFenbenexPassword.Location = New System.Drawing.Point(98, 118)
        Me.txtFenbenexPassword.Name = "txtFenbenexPassword"
        Me.txtFenbenexPassword.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtFenbenexPassword.Size = New System.Drawing.Size(220, 20)
        Me.txtFenbenexPassword.TabIndex = 9
        '
        'cmdChange
        '
        Me.cmdChange.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdChange.CausesValidation = False
        Me.cmdChange.Location = New System.Drawing.Point(12, 152)
        Me.cmdChange.Name = "cmdChange"
        Me.cmdChange.Size = New System.Drawing.Size(90, 26)
        Me.cmdChange.TabIndex = 10
        Me.cmdChange.Text = "Change"
        Me.cmdChange.Visible = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(132, 152)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(90, 26)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.CausesValidation = False
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(228, 152)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(90, 26)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "Cancel"
        '
        'frmConnect
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(330, 190)
        Me.Controls.Add(Me.LabelControl1)
        Me.Controls.Add(Me.cmbServers)
        Me.Controls.Add(Me.LabelControl2)
        Me.Controls.Add(Me.cmbDataBases)
        Me.Controls.Add(Me.LabelControl3)
        Me.Controls.Add(Me.lblCompanyName)
        Me.Controls.Add(Me.LabelControl4)
        Me.Controls.Add(Me.txtFenbenexUser)
        Me.Controls.Add(Me.LabelControl5)
        Me.Controls.Add(Me.txtFenbenexPassword)
        Me.Controls.Add(Me.cmdChange)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConnect"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Connect"
        CType(Me.cmbServers.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbDataBases.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtFenbenexUser.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtFenbenexPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl3 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl4 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl5 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cmbServers As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents cmbDataBases As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents lblCompanyName As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtFenbenexUser As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtFenbenexPassword As DevExpress.XtraEditors.TextEdit
    Friend WithEvents cmdChange As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents cmdOK As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents cmdCancel As DevExpress.XtraEditors.SimpleButton
End Class
