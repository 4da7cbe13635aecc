''' <summary>
''' Edits the extensions list in a grid: rows are added on the new-row line, edited in place and
''' removed with Remove or the Delete key. Save writes the list and raises Saved.
''' </summary>
Public Class ExtensionsForm
    Public Event Saved As EventHandler

    Public Sub New(items As List(Of ExtensionEntry))
        InitializeComponent()

        For Each entry In If(items, New List(Of ExtensionEntry))
            If entry Is Nothing Then Continue For
            dgvExtensions.Rows.Add(entry.Title, entry.Extension)
        Next

        AddHandler btnRemove.Click, AddressOf btnRemove_Click
        AddHandler btnSave.Click, AddressOf btnSave_Click
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs)
        Dim row = dgvExtensions.CurrentRow
        If row IsNot Nothing AndAlso Not row.IsNewRow Then
            dgvExtensions.Rows.Remove(row)
        End If
    End Sub

    ''' <summary>
    ''' Rows with neither a title nor an extension are dropped. An entry without an extension is
    ''' kept in the list, and Form1 shows no button for it.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        dgvExtensions.EndEdit()
        Dim items As New List(Of ExtensionEntry)
        For Each row As DataGridViewRow In dgvExtensions.Rows
            If row.IsNewRow Then Continue For
            Dim title = Convert.ToString(row.Cells(colTitle.Index).Value).Trim()
            Dim extension = Convert.ToString(row.Cells(colExtension.Index).Value).Trim()
            If title = String.Empty AndAlso extension = String.Empty Then Continue For
            items.Add(New ExtensionEntry With {.Title = title, .Extension = extension})
        Next

        LocalExtensionStore.Save(items)
        RaiseEvent Saved(Me, EventArgs.Empty)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
