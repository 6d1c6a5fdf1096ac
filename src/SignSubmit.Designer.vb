Partial Class SignSubmit
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents cmbFacility As System.Windows.Forms.ComboBox
    Friend WithEvents btnSubmit As System.Windows.Forms.Button
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents chkSavePassword As System.Windows.Forms.CheckBox
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblFacilityId As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents statusStrip As Infragistics.Win.UltraWinStatusBar.UltraStatusBar

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim StatusBarPanel1 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel
        Dim StatusBarPanel2 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel
        Me.lblUsername = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.lblPassword = New System.Windows.Forms.Label
        Me.chkSavePassword = New System.Windows.Forms.CheckBox
        Me.txtUser = New System.Windows.Forms.TextBox
        Me.lblFacilityId = New System.Windows.Forms.Label
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnSave = New System.Windows.Forms.Button
        Me.cmbFacility = New System.Windows.Forms.ComboBox
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        Me.statusStrip = New Infragistics.Win.UltraWinStatusBar.UltraStatusBar
        Me.btnSubmit = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Location = New System.Drawing.Point(23, 11)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(63, 13)
        Me.lblUsername.TabIndex = 0
        Me.lblUsername.Text = "User Name:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(89, 40)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(153, 21)
        Me.txtPassword.TabIndex = 2
        Me.toolTip.SetToolTip(Me.txtPassword, "Enter the password for the data submitter")
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(29, 43)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(57, 13)
        Me.lblPassword.TabIndex = 0
        Me.lblPassword.Text = "Password:"
        '
        'chkSavePassword
        '
        Me.chkSavePassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkSavePassword.Location = New System.Drawing.Point(17, 112)
        Me.chkSavePassword.Name = "chkSavePassword"
        Me.chkSavePassword.Size = New System.Drawing.Size(104, 23)
        Me.chkSavePassword.TabIndex = 6
        Me.chkSavePassword.Text = "Save Password"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(89, 8)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(153, 21)
        Me.txtUser.TabIndex = 1
        Me.toolTip.SetToolTip(Me.txtUser, "Enter the username for the data submitter account")
        '
        'lblFacilityId
        '
        Me.lblFacilityId.AutoSize = True
        Me.lblFacilityId.Location = New System.Drawing.Point(14, 75)
        Me.lblFacilityId.Name = "lblFacilityId"
        Me.lblFacilityId.Size = New System.Drawing.Size(72, 13)
        Me.lblFacilityId.TabIndex = 0
        Me.lblFacilityId.Text = "Organization:"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(167, 113)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 22)
        Me.btnSave.TabIndex = 7
        Me.btnSave.Text = "Save"
        Me.toolTip.SetToolTip(Me.btnSave, "Click to save EDD as a file.")
        '
        'cmbFacility
        '
        Me.cmbFacility.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFacility.FormattingEnabled = True
        Me.cmbFacility.Items.AddRange(New Object() {"MTWTRSHD_WQX", "MTVOLWQM_WQX", "TSWQC_WQX", "MBMG_WQX", "MONT_PPL_WQX", "MDEQ_REM_WQX", "MDEQ_WQ_WQX", "R8MONTWQ"})
        Me.cmbFacility.Location = New System.Drawing.Point(89, 72)
        Me.cmbFacility.Name = "cmbFacility"
        Me.cmbFacility.Size = New System.Drawing.Size(153, 21)
        Me.cmbFacility.TabIndex = 3
        Me.toolTip.SetToolTip(Me.cmbFacility, "Select an organization.")
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'statusStrip
        '
        Me.statusStrip.Location = New System.Drawing.Point(0, 144)
        Me.statusStrip.Name = "statusStrip"
        StatusBarPanel1.Key = "statusText"
        StatusBarPanel1.Width = 200
        StatusBarPanel2.Key = "progressBar"
        StatusBarPanel2.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.Progress
        StatusBarPanel2.Visible = False
        Me.statusStrip.Panels.AddRange(New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel() {StatusBarPanel1, StatusBarPanel2})
        Me.statusStrip.Size = New System.Drawing.Size(252, 20)
        Me.statusStrip.TabIndex = 11
        Me.statusStrip.Text = "UltraStatusBar1"
        Me.statusStrip.Visible = False
        '
        'btnSubmit
        '
        Me.btnSubmit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSubmit.Location = New System.Drawing.Point(86, 128)
        Me.btnSubmit.Name = "btnSubmit"
        Me.btnSubmit.Size = New System.Drawing.Size(75, 22)
        Me.btnSubmit.TabIndex = 8
        Me.btnSubmit.Text = "Submit"
        Me.btnSubmit.Visible = False
        '
        'SignSubmit
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(252, 164)
        Me.Controls.Add(Me.cmbFacility)
        Me.Controls.Add(Me.statusStrip)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.lblFacilityId)
        Me.Controls.Add(Me.btnSubmit)
        Me.Controls.Add(Me.chkSavePassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblUsername)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblPassword)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SignSubmit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Sign and Submit"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
