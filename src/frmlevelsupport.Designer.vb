<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmlevelsupport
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
        lblCode = New Label()
        txtCodeMoshtari = New TextBox()
        lblName = New Label()
        txtName = New TextBox()
        lblSemat = New Label()
        txtSemat = New TextBox()
        lblMobile = New Label()
        txtMobile = New TextBox()
        lblLevel = New Label()
        cmbLevel = New ComboBox()
        btnSave = New Button()
        btnUpdate = New Button()
        btnDelete = New Button()
        lblFilter = New Label()
        txtFilterCode = New TextBox()
        dgvLevels = New DataGridView()
        CType(dgvLevels, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblCode
        ' 
        lblCode.AutoSize = True
        lblCode.Location = New Point(20, 20)
        lblCode.Name = "lblCode"
        lblCode.Size = New Size(59, 15)
        lblCode.TabIndex = 0
        lblCode.Text = "کد مشتری:"
        ' 
        ' txtCodeMoshtari
        ' 
        txtCodeMoshtari.Location = New Point(120, 16)
        txtCodeMoshtari.Name = "txtCodeMoshtari"
        txtCodeMoshtari.Size = New Size(200, 23)
        txtCodeMoshtari.TabIndex = 1
        ' 
        ' lblName
        ' 
        lblName.AutoSize = True
        lblName.Location = New Point(20, 55)
        lblName.Name = "lblName"
        lblName.Size = New Size(24, 15)
        lblName.TabIndex = 2
        lblName.Text = "نام:"
        ' 
        ' txtName
        ' 
        txtName.Location = New Point(120, 51)
        txtName.Name = "txtName"
        txtName.Size = New Size(200, 23)
        txtName.TabIndex = 3
        ' 
        ' lblSemat
        ' 
        lblSemat.AutoSize = True
        lblSemat.Location = New Point(20, 90)
        lblSemat.Name = "lblSemat"
        lblSemat.Size = New Size(38, 15)
        lblSemat.TabIndex = 4
        lblSemat.Text = "سمت:"
        ' 
        ' txtSemat
        ' 
        txtSemat.Location = New Point(120, 86)
        txtSemat.Name = "txtSemat"
        txtSemat.Size = New Size(200, 23)
        txtSemat.TabIndex = 5
        ' 
        ' lblMobile
        ' 
        lblMobile.AutoSize = True
        lblMobile.Location = New Point(20, 125)
        lblMobile.Name = "lblMobile"
        lblMobile.Size = New Size(42, 15)
        lblMobile.TabIndex = 6
        lblMobile.Text = "موبایل:"
        ' 
        ' txtMobile
        ' 
        txtMobile.Location = New Point(120, 121)
        txtMobile.Name = "txtMobile"
        txtMobile.Size = New Size(200, 23)
        txtMobile.TabIndex = 7
        ' 
        ' lblLevel
        ' 
        lblLevel.AutoSize = True
        lblLevel.Location = New Point(20, 160)
        lblLevel.Name = "lblLevel"
        lblLevel.Size = New Size(37, 15)
        lblLevel.TabIndex = 8
        lblLevel.Text = "سطح:"
        ' 
        ' cmbLevel
        ' 
        cmbLevel.DropDownStyle = ComboBoxStyle.DropDownList
        cmbLevel.Enabled = False
        cmbLevel.FormattingEnabled = True
        cmbLevel.Items.AddRange(New Object() {"vip", "noghre", "bronz"})
        cmbLevel.Location = New Point(120, 156)
        cmbLevel.Name = "cmbLevel"
        cmbLevel.Size = New Size(200, 23)
        cmbLevel.TabIndex = 9
        ' 
        ' btnSave
        ' 
        btnSave.Location = New Point(120, 190)
        btnSave.Name = "btnSave"
        btnSave.Size = New Size(110, 32)
        btnSave.TabIndex = 10
        btnSave.Text = "ذخیره"
        btnSave.UseVisualStyleBackColor = True
        ' 
        ' btnUpdate
        ' 
        btnUpdate.Location = New Point(240, 190)
        btnUpdate.Name = "btnUpdate"
        btnUpdate.Size = New Size(110, 32)
        btnUpdate.TabIndex = 11
        btnUpdate.Text = "ویرایش"
        btnUpdate.UseVisualStyleBackColor = True
        ' 
        ' btnDelete
        ' 
        btnDelete.Location = New Point(360, 190)
        btnDelete.Name = "btnDelete"
        btnDelete.Size = New Size(110, 32)
        btnDelete.TabIndex = 12
        btnDelete.Text = "حذف"
        btnDelete.UseVisualStyleBackColor = True
        ' 
        ' lblFilter
        ' 
        lblFilter.AutoSize = True
        lblFilter.Location = New Point(360, 20)
        lblFilter.Name = "lblFilter"
        lblFilter.Size = New Size(85, 15)
        lblFilter.TabIndex = 13
        lblFilter.Text = "فیلتر کد مشتری:"
        ' 
        ' txtFilterCode
        ' 
        txtFilterCode.Location = New Point(470, 16)
        txtFilterCode.Name = "txtFilterCode"
        txtFilterCode.Size = New Size(200, 23)
        txtFilterCode.TabIndex = 14
        ' 
        ' dgvLevels
        ' 
        dgvLevels.AllowUserToAddRows = False
        dgvLevels.AllowUserToDeleteRows = False
        dgvLevels.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvLevels.Location = New Point(20, 240)
        dgvLevels.MultiSelect = False
        dgvLevels.Name = "dgvLevels"
        dgvLevels.ReadOnly = True
        dgvLevels.RowHeadersVisible = False
        dgvLevels.RowHeadersWidth = 62
        dgvLevels.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvLevels.Size = New Size(840, 300)
        dgvLevels.TabIndex = 15
        ' 
        ' frmlevelsupport
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(900, 600)
        Controls.Add(dgvLevels)
        Controls.Add(txtFilterCode)
        Controls.Add(lblFilter)
        Controls.Add(btnDelete)
        Controls.Add(btnUpdate)
        Controls.Add(btnSave)
        Controls.Add(cmbLevel)
        Controls.Add(lblLevel)
        Controls.Add(txtMobile)
        Controls.Add(lblMobile)
        Controls.Add(txtSemat)
        Controls.Add(lblSemat)
        Controls.Add(txtName)
        Controls.Add(lblName)
        Controls.Add(txtCodeMoshtari)
        Controls.Add(lblCode)
        Font = New Font("Segoe UI", 9F)
        Name = "frmlevelsupport"
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        StartPosition = FormStartPosition.CenterParent
        Text = "سطح بندی کاربران"
        CType(dgvLevels, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btnDelete As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents btnUpdate As Button
    Friend WithEvents cmbLevel As ComboBox
    Friend WithEvents dgvLevels As DataGridView
    Friend WithEvents lblCode As Label
    Friend WithEvents lblFilter As Label
    Friend WithEvents lblLevel As Label
    Friend WithEvents lblMobile As Label
    Friend WithEvents lblName As Label
    Friend WithEvents lblSemat As Label
    Friend WithEvents txtCodeMoshtari As TextBox
    Friend WithEvents txtFilterCode As TextBox
    Friend WithEvents txtMobile As TextBox
    Friend WithEvents txtName As TextBox
    Friend WithEvents txtSemat As TextBox
End Class
