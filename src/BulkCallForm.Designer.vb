<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class BulkCallForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblAudio = New System.Windows.Forms.Label()
        Me.txtAudioFile = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.btnReload = New System.Windows.Forms.Button()
        Me.btnShowOnes = New System.Windows.Forms.Button()
        Me.lblFilterActivity = New System.Windows.Forms.Label()
        Me.txtFilterActivity = New System.Windows.Forms.TextBox()
        Me.lblFilterNoeFaaliat = New System.Windows.Forms.Label()
        Me.txtFilterNoeFaaliat = New System.Windows.Forms.TextBox()
        Me.lblFilterUser = New System.Windows.Forms.Label()
        Me.txtFilterUser = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblConcurrency = New System.Windows.Forms.Label()
        Me.txtConcurrency = New System.Windows.Forms.TextBox()
        Me.lblTestCall = New System.Windows.Forms.Label()
        Me.txtTestCallNumber = New System.Windows.Forms.TextBox()
        Me.dgvTargets = New System.Windows.Forms.DataGridView()
        CType(Me.dgvTargets, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblAudio
        '
        Me.lblAudio.AutoSize = True
        Me.lblAudio.Location = New System.Drawing.Point(12, 15)
        Me.lblAudio.Name = "lblAudio"
        Me.lblAudio.Size = New System.Drawing.Size(92, 13)
        Me.lblAudio.TabIndex = 0
        Me.lblAudio.Text = "فایل صوتی (wav):"
        '
        'txtAudioFile
        '
        Me.txtAudioFile.Location = New System.Drawing.Point(120, 12)
        Me.txtAudioFile.Name = "txtAudioFile"
        Me.txtAudioFile.Size = New System.Drawing.Size(650, 21)
        Me.txtAudioFile.TabIndex = 1
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(780, 10)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(90, 23)
        Me.btnBrowse.TabIndex = 2
        Me.btnBrowse.Text = "انتخاب فایل"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(12, 44)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(80, 23)
        Me.btnStart.TabIndex = 3
        Me.btnStart.Text = "شروع"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Enabled = False
        Me.btnStop.Location = New System.Drawing.Point(100, 44)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(80, 23)
        Me.btnStop.TabIndex = 4
        Me.btnStop.Text = "توقف"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'btnReload
        '
        Me.btnReload.Location = New System.Drawing.Point(188, 44)
        Me.btnReload.Name = "btnReload"
        Me.btnReload.Size = New System.Drawing.Size(100, 23)
        Me.btnReload.TabIndex = 5
        Me.btnReload.Text = "بارگذاری مجدد"
        Me.btnReload.UseVisualStyleBackColor = True
        '
        'btnShowOnes
        '
        Me.btnShowOnes.Location = New System.Drawing.Point(300, 44)
        Me.btnShowOnes.Name = "btnShowOnes"
        Me.btnShowOnes.Size = New System.Drawing.Size(90, 23)
        Me.btnShowOnes.TabIndex = 6
        Me.btnShowOnes.Text = "نمایش ۱ها"
        Me.btnShowOnes.UseVisualStyleBackColor = True
        '
        'lblFilterActivity
        '
        Me.lblFilterActivity.AutoSize = True
        Me.lblFilterActivity.Location = New System.Drawing.Point(400, 49)
        Me.lblFilterActivity.Name = "lblFilterActivity"
        Me.lblFilterActivity.Size = New System.Drawing.Size(42, 13)
        Me.lblFilterActivity.TabIndex = 7
        Me.lblFilterActivity.Text = "فعالیت:"
        '
        'txtFilterActivity
        '
        Me.txtFilterActivity.Location = New System.Drawing.Point(460, 46)
        Me.txtFilterActivity.Name = "txtFilterActivity"
        Me.txtFilterActivity.Size = New System.Drawing.Size(160, 21)
        Me.txtFilterActivity.TabIndex = 8
        '
        'lblFilterNoeFaaliat
        '
        Me.lblFilterNoeFaaliat.AutoSize = True
        Me.lblFilterNoeFaaliat.Location = New System.Drawing.Point(630, 49)
        Me.lblFilterNoeFaaliat.Name = "lblFilterNoeFaaliat"
        Me.lblFilterNoeFaaliat.Size = New System.Drawing.Size(60, 13)
        Me.lblFilterNoeFaaliat.TabIndex = 9
        Me.lblFilterNoeFaaliat.Text = "نوع فعالیت:"
        '
        'txtFilterNoeFaaliat
        '
        Me.txtFilterNoeFaaliat.Location = New System.Drawing.Point(710, 46)
        Me.txtFilterNoeFaaliat.Name = "txtFilterNoeFaaliat"
        Me.txtFilterNoeFaaliat.Size = New System.Drawing.Size(120, 21)
        Me.txtFilterNoeFaaliat.TabIndex = 10
        '
        'lblFilterUser
        '
        Me.lblFilterUser.AutoSize = True
        Me.lblFilterUser.Location = New System.Drawing.Point(840, 49)
        Me.lblFilterUser.Name = "lblFilterUser"
        Me.lblFilterUser.Size = New System.Drawing.Size(56, 13)
        Me.lblFilterUser.TabIndex = 11
        Me.lblFilterUser.Text = "فیلتر کاربر:"
        Me.lblFilterUser.Visible = False
        '
        'txtFilterUser
        '
        Me.txtFilterUser.Location = New System.Drawing.Point(920, 46)
        Me.txtFilterUser.Name = "txtFilterUser"
        Me.txtFilterUser.Size = New System.Drawing.Size(120, 21)
        Me.txtFilterUser.TabIndex = 12
        Me.txtFilterUser.Visible = False
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(880, 15)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(26, 13)
        Me.lblPassword.TabIndex = 13
        Me.lblPassword.Text = "رمز:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(920, 12)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(120, 21)
        Me.txtPassword.TabIndex = 14
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'lblConcurrency
        '
        Me.lblConcurrency.AutoSize = True
        Me.lblConcurrency.Location = New System.Drawing.Point(858, 82)
        Me.lblConcurrency.Name = "lblConcurrency"
        Me.lblConcurrency.Size = New System.Drawing.Size(102, 13)
        Me.lblConcurrency.TabIndex = 15
        Me.lblConcurrency.Text = "تعداد تماس همزمان:"
        '
        'txtConcurrency
        '
        Me.txtConcurrency.Location = New System.Drawing.Point(958, 79)
        Me.txtConcurrency.Name = "txtConcurrency"
        Me.txtConcurrency.Size = New System.Drawing.Size(50, 21)
        Me.txtConcurrency.TabIndex = 16
        Me.txtConcurrency.Text = "1"
        '
        'lblTestCall
        '
        Me.lblTestCall.AutoSize = True
        Me.lblTestCall.Location = New System.Drawing.Point(12, 82)
        Me.lblTestCall.Name = "lblTestCall"
        Me.lblTestCall.Size = New System.Drawing.Size(65, 13)
        Me.lblTestCall.TabIndex = 17
        Me.lblTestCall.Text = "تماس تست:"
        '
        'txtTestCallNumber
        '
        Me.txtTestCallNumber.Location = New System.Drawing.Point(90, 79)
        Me.txtTestCallNumber.Name = "txtTestCallNumber"
        Me.txtTestCallNumber.Size = New System.Drawing.Size(220, 21)
        Me.txtTestCallNumber.TabIndex = 18
        '
        'dgvTargets
        '
        Me.dgvTargets.AllowUserToAddRows = False
        Me.dgvTargets.AllowUserToDeleteRows = False
        Me.dgvTargets.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvTargets.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTargets.Location = New System.Drawing.Point(12, 112)
        Me.dgvTargets.Name = "dgvTargets"
        Me.dgvTargets.ReadOnly = True
        Me.dgvTargets.Size = New System.Drawing.Size(1080, 508)
        Me.dgvTargets.TabIndex = 19
        '
        'BulkCallForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1104, 641)
        Me.Controls.Add(Me.dgvTargets)
        Me.Controls.Add(Me.txtTestCallNumber)
        Me.Controls.Add(Me.lblTestCall)
        Me.Controls.Add(Me.txtConcurrency)
        Me.Controls.Add(Me.lblConcurrency)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtFilterUser)
        Me.Controls.Add(Me.lblFilterUser)
        Me.Controls.Add(Me.txtFilterNoeFaaliat)
        Me.Controls.Add(Me.lblFilterNoeFaaliat)
        Me.Controls.Add(Me.txtFilterActivity)
        Me.Controls.Add(Me.lblFilterActivity)
        Me.Controls.Add(Me.btnShowOnes)
        Me.Controls.Add(Me.btnReload)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.txtAudioFile)
        Me.Controls.Add(Me.lblAudio)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Name = "BulkCallForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "تماس گروهی"
        CType(Me.dgvTargets, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblAudio As Label
    Friend WithEvents txtAudioFile As TextBox
    Friend WithEvents btnBrowse As Button
    Friend WithEvents btnStart As Button
    Friend WithEvents btnStop As Button
    Friend WithEvents btnReload As Button
    Friend WithEvents btnShowOnes As Button
    Friend WithEvents lblFilterActivity As Label
    Friend WithEvents txtFilterActivity As TextBox
    Friend WithEvents lblFilterNoeFaaliat As Label
    Friend WithEvents txtFilterNoeFaaliat As TextBox
    Friend WithEvents lblFilterUser As Label
    Friend WithEvents txtFilterUser As TextBox
    Friend WithEvents lblPassword As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents lblConcurrency As Label
    Friend WithEvents txtConcurrency As TextBox
    Friend WithEvents lblTestCall As Label
    Friend WithEvents dgvTargets As DataGridView
    Friend WithEvents colId As DataGridViewTextBoxColumn
    Friend WithEvents colPhoneNumber As DataGridViewTextBoxColumn
    Friend WithEvents colUser As DataGridViewTextBoxColumn
    Friend WithEvents colNoeFaaliat As DataGridViewTextBoxColumn
    Friend WithEvents colFaaliat As DataGridViewTextBoxColumn
    Friend WithEvents colCity As DataGridViewTextBoxColumn
    Friend WithEvents colDateSend As DataGridViewTextBoxColumn
    Friend WithEvents colNo As DataGridViewTextBoxColumn
    Friend WithEvents colDtmf As DataGridViewTextBoxColumn
    Friend WithEvents colLastCallTime As DataGridViewTextBoxColumn
    Public WithEvents txtTestCallNumber As TextBox
End Class
