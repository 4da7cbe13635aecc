<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ExtensionsForm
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
        dgvExtensions = New DataGridView()
        colTitle = New DataGridViewTextBoxColumn()
        colExtension = New DataGridViewTextBoxColumn()
        btnRemove = New Button()
        btnSave = New Button()
        btnCancel = New Button()
        CType(dgvExtensions, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' dgvExtensions
        ' 
        dgvExtensions.AllowUserToAddRows = True
        dgvExtensions.AllowUserToDeleteRows = True
        dgvExtensions.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvExtensions.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvExtensions.Columns.AddRange(New DataGridViewColumn() {colTitle, colExtension})
        dgvExtensions.Location = New Point(12, 12)
        dgvExtensions.Name = "dgvExtensions"
        dgvExtensions.RowHeadersWidth = 30
        dgvExtensions.Size = New Size(416, 240)
        dgvExtensions.TabIndex = 0
        ' 
        ' colTitle
        ' 
        colTitle.HeaderText = "Title"
        colTitle.Name = "colTitle"
        ' 
        ' colExtension
        ' 
        colExtension.HeaderText = "Extension"
        colExtension.Name = "colExtension"
        ' 
        ' btnRemove
        ' 
        btnRemove.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnRemove.Location = New Point(12, 262)
        btnRemove.Name = "btnRemove"
        btnRemove.Size = New Size(90, 28)
        btnRemove.TabIndex = 1
        btnRemove.Text = "Remove"
        ' 
        ' btnSave
        ' 
        btnSave.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnSave.Location = New Point(242, 262)
        btnSave.Name = "btnSave"
        btnSave.Size = New Size(90, 28)
        btnSave.TabIndex = 2
        btnSave.Text = "Save"
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(338, 262)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(90, 28)
        btnCancel.TabIndex = 3
        btnCancel.Text = "Cancel"
        ' 
        ' ExtensionsForm
        ' 
        AcceptButton = btnSave
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(440, 302)
        Controls.Add(btnCancel)
        Controls.Add(btnSave)
        Controls.Add(btnRemove)
        Controls.Add(dgvExtensions)
        Font = New Font("Segoe UI", 9F)
        MinimizeBox = False
        Name = "ExtensionsForm"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Extensions"
        CType(dgvExtensions, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents dgvExtensions As DataGridView
    Friend WithEvents colTitle As DataGridViewTextBoxColumn
    Friend WithEvents colExtension As DataGridViewTextBoxColumn
    Friend WithEvents btnRemove As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
End Class
