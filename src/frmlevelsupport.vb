' Manages the support contacts stored for each customer code: their name, position, mobile and
' support level, listed in a grid in a per-code order. Typing a customer code mirrors it into the
' filter box, which reloads the grid. Selecting a grid row copies it into the inputs and records
' its code and mobile, and Update and Delete use those as their key. Save, update, delete and the
' up and down buttons all renumber the affected code's rows and then reload the grid. Two public
' lookups check a customer code against the software-code table and find a level and code by
' mobile pattern.
Imports System.ComponentModel
Imports Microsoft.Data.SqlClient

Public Class frmlevelsupport
    ''' <summary>
    ''' Source of the SQL connection string; every database method returns early or shows a message
    ''' when it is Nothing.
    ''' </summary>
    Private ReadOnly _settings As SoftPhoneSettings
    ''' <summary>
    ''' Code and mobile of the row last copied from the grid; Update and Delete use this pair as the
    ''' WHERE key and refuse to run while either is blank.
    ''' </summary>
    Private _selectedCode As String = String.Empty
    Private _selectedMobile As String = String.Empty
    Private _selectedId As Long = 0
    ''' <summary>
    ''' Raised only while LoadByCode rebinds the grid, so that SelectionChanged events fired by the
    ''' rebinding do not overwrite the inputs.
    ''' </summary>
    Private _suppressSelectionSync As Boolean = False

    ''' <summary>
    ''' Handlers are attached here, so each control event reaches exactly one of the methods below.
    ''' </summary>
    Public Sub New(settings As SoftPhoneSettings)
        InitializeComponent()
        _settings = settings

        AddHandler btnSave.Click, AddressOf btnSave_Click
        AddHandler btnUpdate.Click, AddressOf btnUpdate_Click
        AddHandler btnDelete.Click, AddressOf btnDelete_Click
        AddHandler dgvLevels.CellContentClick, AddressOf dgvLevels_CellContentClick
        AddHandler txtFilterCode.TextChanged, AddressOf txtFilterCode_TextChanged
        AddHandler txtCodeMoshtari.TextChanged, AddressOf txtCodeMoshtari_TextChanged
        AddHandler txtCodeMoshtari.Validating, AddressOf txtCodeMoshtari_Validating
        AddHandler dgvLevels.SelectionChanged, AddressOf dgvLevels_SelectionChanged
    End Sub

    ''' <summary>
    ''' Inserts a contact, giving it the next row number for its customer code.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            MessageBox.Show("Settings not loaded.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim code = txtCodeMoshtari.Text.Trim()
        Dim name = txtName.Text.Trim()
        Dim semat = txtSemat.Text.Trim()
        Dim mobile = txtMobile.Text.Trim()
        ' The customer-code check runs here rather than relying on focus leaving the box, so a
        ' code that is not known is rejected before anything is written.
        Dim validateArgs As New CancelEventArgs()
        Me.txtCodeMoshtari_Validating(Nothing, validateArgs)
        If validateArgs.Cancel Then Return
        ' The level is read after validation on purpose: validation may have just preselected the
        ' combo box from the customer's support type, and that choice is picked up here.
        Dim level = (If(cmbLevel.SelectedItem, String.Empty)).ToString().Trim()

        If String.IsNullOrWhiteSpace(code) OrElse String.IsNullOrWhiteSpace(name) OrElse
           String.IsNullOrWhiteSpace(semat) OrElse String.IsNullOrWhiteSpace(mobile) OrElse
           String.IsNullOrWhiteSpace(level) Then
            MessageBox.Show("همه فیلدها الزامی هستند.", "خطا", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Try
            Using conn As New SqlConnection(_settings.GetSqlConnectionString())
                conn.Open()
                ' Uses MAX+1 on the same open connection; for example, existing numbers 1, 2 and 5
                ' give 6 to the new row.
                Dim rowNo = GetNextRowNumber(conn, code)
                Dim sql = "INSERT INTO dbo.tblLevelSupport (fldCodeMoshtari, fldRowNo, fldName, fldSemat, fldMobile, fldLevel) " &
                          "VALUES (@code, @rowNo, @name, @semat, @mobile, @level)"
                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@code", If(String.IsNullOrWhiteSpace(code), DBNull.Value, CType(code, Object)))
                    cmd.Parameters.AddWithValue("@rowNo", rowNo)
                    cmd.Parameters.AddWithValue("@name", If(String.IsNullOrWhiteSpace(name), DBNull.Value, CType(name, Object)))
                    cmd.Parameters.AddWithValue("@semat", If(String.IsNullOrWhiteSpace(semat), DBNull.Value, CType(semat, Object)))
                    cmd.Parameters.AddWithValue("@mobile", mobile)
                    cmd.Parameters.AddWithValue("@level", If(String.IsNullOrWhiteSpace(level), DBNull.Value, CType(level, Object)))
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            MessageBox.Show("ذخیره شد.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The code is kept, so the filter box it mirrors keeps this customer's list on screen
            ' and the next contact can be typed at once.
            ClearInputs(keepCode:=True)
            txtName.Focus()
            ' Compacts the numbering to 1..n before the reload, so the grid shows the new row with
            ' its final number.
            ResequenceRows(code)
            ' Suppression leaves no row selected after the reload, so the inputs stay cleared and
            ' are not refilled from the first row.
            LoadByCode(txtFilterCode.Text.Trim(), suppressSelectionSync:=True)
        Catch ex As Exception
            MessageBox.Show($"خطا در ذخیره: {ex.Message}", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the row identified by the selected code and mobile with the current input values.
    ''' Any row matching that pair is changed.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            MessageBox.Show("Settings not loaded.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        If String.IsNullOrWhiteSpace(_selectedCode) OrElse String.IsNullOrWhiteSpace(_selectedMobile) Then
            MessageBox.Show("رکوردی برای ویرایش انتخاب نشده است.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim code = txtCodeMoshtari.Text.Trim()
        Dim name = txtName.Text.Trim()
        Dim semat = txtSemat.Text.Trim()
        Dim mobile = txtMobile.Text.Trim()
        ' Unlike Save, no customer-code validation runs here, so the combo box keeps whatever
        ' level the user chose.
        Dim level = (If(cmbLevel.SelectedItem, String.Empty)).ToString().Trim()

        If String.IsNullOrWhiteSpace(code) OrElse String.IsNullOrWhiteSpace(name) OrElse
           String.IsNullOrWhiteSpace(semat) OrElse String.IsNullOrWhiteSpace(mobile) OrElse
           String.IsNullOrWhiteSpace(level) Then
            MessageBox.Show("همه فیلدها الزامی هستند.", "خطا", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Try
            Using conn As New SqlConnection(_settings.GetSqlConnectionString())
                conn.Open()
                Dim sql = "UPDATE dbo.tblLevelSupport SET fldCodeMoshtari = @code, fldName = @name, fldSemat = @semat, fldMobile = @mobile, fldLevel = @level " &
                          "WHERE fldCodeMoshtari = @oldCode AND fldMobile = @oldMobile"
                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@code", code)
                    cmd.Parameters.AddWithValue("@name", name)
                    cmd.Parameters.AddWithValue("@semat", semat)
                    cmd.Parameters.AddWithValue("@mobile", mobile)
                    cmd.Parameters.AddWithValue("@level", level)
                    cmd.Parameters.AddWithValue("@oldCode", _selectedCode)
                    cmd.Parameters.AddWithValue("@oldMobile", _selectedMobile)
                    Dim rowsAffected = cmd.ExecuteNonQuery()
                    ' Zero rows means the selected pair no longer exists, for example because the
                    ' row was changed elsewhere since it was selected; nothing is renumbered or
                    ' reloaded.
                    If rowsAffected = 0 Then
                        MessageBox.Show("رکوردی برای ویرایش پیدا نشد.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                End Using
            End Using

            ' A row moved to another customer code leaves a gap in the old code and takes a number
            ' of the new one, so both are numbered 1..n again.
            If code <> _selectedCode Then
                ResequenceRows(_selectedCode)
                ResequenceRows(code)
            End If

            ' Update tracking variables with new values
            _selectedCode = code
            _selectedMobile = mobile

            ' Without suppression the rebinding may select a row and refill the inputs and the
            ' selected key from it.
            LoadByCode(txtFilterCode.Text.Trim(), suppressSelectionSync:=False)
            MessageBox.Show("ویرایش انجام شد.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show($"خطا در ویرایش: {ex.Message}", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only for a non-blank value that has at least one match in
    ''' tblcodenarmafzar.fldcodenarmafzar. Single quotes are doubled before the value is placed in
    ''' the query text.
    ''' </summary>
    Public Function IsCorerctShomareMoshtari(ShomareMoshtari) As Boolean
        Dim DtCodearmafzar As DataTable
        Dim ObjD As New DialsWriter
        DtCodearmafzar = ObjD.GDtTB("select * from tblcodenarmafzar where fldcodenarmafzar = '" & Replace(Trim(ShomareMoshtari), "'", "''") & "'")
        ' The lookup has already run by this point; a blank value is still reported as not correct
        ' whatever it returned.
        If ShomareMoshtari <> "" Then
            If DtCodearmafzar.Rows.Count = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the trimmed fldTypeSupport of the first matching software-code row, or an empty
    ''' string when no row matches or the value is DBNull.
    ''' </summary>
    Public Function LevelSupport(ShomareMoshtari) As String
        Dim DtCodearmafzar As DataTable
        Dim ObjD As New DialsWriter
        DtCodearmafzar = ObjD.GDtTB("select fldTypeSupport from tblcodenarmafzar where fldcodenarmafzar = '" & Replace(Trim(ShomareMoshtari), "'", "''") & "'")
        If DtCodearmafzar.Rows.Count = 0 Then
            Return String.Empty
        End If
        Dim level = DtCodearmafzar.Rows(0)("fldTypeSupport")
        If level Is DBNull.Value OrElse level Is Nothing Then
            Return String.Empty
        End If
        Return Convert.ToString(level).Trim()

    End Function


    ''' <summary>
    ''' Also called directly by btnSave_Click with a Nothing sender; only e.Cancel is used to report
    ''' failure.
    ''' </summary>
    Private Sub txtCodeMoshtari_Validating(sender As Object, e As CancelEventArgs)
        Dim code = txtCodeMoshtari.Text.Trim()
        ' A blank code passes here; the required-field checks in Save and Update reject it
        ' afterwards.
        If String.IsNullOrWhiteSpace(code) Then
            Exit Sub
        End If
        If Not IsCorerctShomareMoshtari(code) Then
            MessageBox.Show("شماره مشتری اشتباه است.", "خطا", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Cancelling keeps focus in the box when the event came from the form; SelectAll lets
            ' the user retype the whole code.
            e.Cancel = True
            txtCodeMoshtari.SelectAll()
            Exit Sub

        End If
        Dim level = LevelSupport(code)
        ' The support type is selected only when it matches a combo item exactly, as a string;
        ' otherwise the combo box is cleared so an old level is not carried over.
        If Not String.IsNullOrWhiteSpace(level) AndAlso cmbLevel.Items.Contains(level) Then
            cmbLevel.SelectedItem = level
        Else
            cmbLevel.SelectedIndex = -1
        End If

    End Sub
    ''' <summary>
    ''' Deletes every row matching the selected code and mobile after the user confirms, then
    ''' renumbers what is left for that code.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            MessageBox.Show("Settings not loaded.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        If String.IsNullOrWhiteSpace(_selectedCode) OrElse String.IsNullOrWhiteSpace(_selectedMobile) Then
            MessageBox.Show("رکوردی برای حذف انتخاب نشده است.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim result = MessageBox.Show("آیا از حذف این رکورد مطمئن هستید؟", "تایید حذف", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result <> DialogResult.Yes Then Return

        Try
            ' Copied before ClearInputs blanks _selectedCode, because the renumbering below still
            ' needs the deleted row's code.
            Dim oldCode = _selectedCode

            Using conn As New SqlConnection(_settings.GetSqlConnectionString())
                conn.Open()
                Dim sql = "DELETE FROM dbo.tblLevelSupport WHERE fldCodeMoshtari = @code AND fldMobile = @mobile"
                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@code", _selectedCode)
                    cmd.Parameters.AddWithValue("@mobile", _selectedMobile)
                    Dim rowsAffected = cmd.ExecuteNonQuery()
                    If rowsAffected = 0 Then
                        MessageBox.Show("رکوردی برای حذف پیدا نشد.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                End Using
            End Using

            ' The code stays, so the filter it mirrors keeps showing the customer's other contacts.
            ClearInputs(keepCode:=True)
            ResequenceRows(oldCode)
            ' Suppressing selection keeps the cleared inputs from being refilled by the first
            ' remaining row.
            LoadByCode(txtFilterCode.Text.Trim(), suppressSelectionSync:=True)
            MessageBox.Show("حذف انجام شد.", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show($"خطا در حذف: {ex.Message}", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Each change of the filter text reloads the grid, so typing a code runs one query per
    ''' keystroke.
    ''' </summary>
    Private Sub txtFilterCode_TextChanged(sender As Object, e As EventArgs)
        LoadByCode(txtFilterCode.Text.Trim(), suppressSelectionSync:=False)
    End Sub

    ''' <summary>
    ''' The inequality test avoids setting the same text again. Each real change then reloads the
    ''' grid through txtFilterCode_TextChanged.
    ''' </summary>
    Private Sub txtCodeMoshtari_TextChanged(sender As Object, e As EventArgs)
        ' Sync filter textbox with code textbox
        If txtFilterCode.Text <> txtCodeMoshtari.Text Then
            txtFilterCode.Text = txtCodeMoshtari.Text
        End If
    End Sub

    ''' <summary>
    ''' Shows the rows of one customer code ordered by row number, or empties the grid for a blank
    ''' code. The flag is set before rebinding and is always reset in the outer Finally, even when
    ''' the inner catch has shown an error.
    ''' </summary>
    Private Sub LoadByCode(code As String, Optional suppressSelectionSync As Boolean = False)
        If _settings Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(code) Then
            dgvLevels.DataSource = Nothing
            Return
        End If

        Try
            Try
                _suppressSelectionSync = suppressSelectionSync
                Using conn As New SqlConnection(_settings.GetSqlConnectionString())
                    conn.Open()
                    Dim sql = "SELECT id, fldRowNo, fldCodeMoshtari, fldName, fldSemat, fldMobile, fldLevel FROM dbo.tblLevelSupport WHERE fldCodeMoshtari = @code ORDER BY fldRowNo"
                    Using cmd As New SqlCommand(sql, conn)
                        cmd.Parameters.AddWithValue("@code", code)
                        Using adapter As New SqlDataAdapter(cmd)
                            Dim dt As New DataTable()
                            adapter.Fill(dt)
                            dgvLevels.DataSource = dt
                        End Using
                    End Using
                End Using

                ' The id column stays in the table so SelectionChanged and MoveSelectedRow can
                ' read row keys, but it is hidden from the user.
                If dgvLevels.Columns.Contains("id") Then
                    dgvLevels.Columns("id").Visible = False
                End If
                EnsureMoveColumns()

                ' Clearing both the selection and CurrentCell leaves no row selected, so clicking
                ' any row afterwards raises SelectionChanged and fills the inputs.
                If suppressSelectionSync Then
                    dgvLevels.ClearSelection()
                    dgvLevels.CurrentCell = Nothing
                End If
            Catch ex As Exception
                MessageBox.Show($"خطا در خواندن: {ex.Message}", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Finally
            _suppressSelectionSync = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the caller's open connection. With no rows ISNULL yields 0, so the first contact of
    ''' a code gets 1.
    ''' </summary>
    Private Function GetNextRowNumber(connection As SqlConnection, code As String) As Integer
        Dim sql = "SELECT ISNULL(MAX(fldRowNo), 0) + 1 FROM dbo.tblLevelSupport WHERE fldCodeMoshtari = @code"
        Using cmd As New SqlCommand(sql, connection)
            cmd.Parameters.AddWithValue("@code", code)
            Dim value = cmd.ExecuteScalar()
            Dim rowNo As Integer = 1
            ' TryParse sets rowNo to 0 when parsing fails, which the check below turns back into
            ' 1.
            Integer.TryParse(Convert.ToString(value), rowNo)
            If rowNo <= 0 Then
                rowNo = 1
            End If
            Return rowNo
        End Using
    End Function

    ''' <summary>
    ''' Renumbers one code's rows as 1..n in their current order. Ties in fldRowNo are broken by id;
    ''' for example, numbers 1, 3, 3, 7 become 1, 2, 3, 4. Each row is written by its own UPDATE
    ''' without a transaction, and any exception is ignored, so the numbering can be left partly
    ''' changed.
    ''' </summary>
    Private Sub ResequenceRows(code As String)
        If _settings Is Nothing OrElse String.IsNullOrWhiteSpace(code) Then
            Return
        End If

        Try
            Using conn As New SqlConnection(_settings.GetSqlConnectionString())
                conn.Open()
                Dim selectSql = "SELECT id FROM dbo.tblLevelSupport WHERE fldCodeMoshtari = @code ORDER BY fldRowNo, id"
                ' All ids are read first and the reader is closed before updating, since the same
                ' connection cannot run the UPDATEs while the reader is still open.
                Dim ids As New List(Of Long)
                Using selectCmd As New SqlCommand(selectSql, conn)
                    selectCmd.Parameters.AddWithValue("@code", code)
                    Using reader = selectCmd.ExecuteReader()
                        While reader.Read()
                            ids.Add(If(reader.IsDBNull(0), 0L, reader.GetInt64(0)))
                        End While
                    End Using
                End Using

                Dim updateSql = "UPDATE dbo.tblLevelSupport SET fldRowNo = @rowNo WHERE id = @id"
                Dim rowNo As Integer = 1
                For Each id In ids
                    Using cmd As New SqlCommand(updateSql, conn)
                        cmd.Parameters.AddWithValue("@rowNo", rowNo)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.ExecuteNonQuery()
                    End Using
                    rowNo += 1
                Next
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Copies the first selected row into the inputs and stores its code and mobile as the key for
    ''' Update and Delete.
    ''' </summary>
    Private Sub dgvLevels_SelectionChanged(sender As Object, e As EventArgs)
        ' Don't sync if we're suppressing selection sync
        If _suppressSelectionSync Then
            Return
        End If

        If dgvLevels.SelectedRows.Count = 0 Then
            Return
        End If

        Dim row = dgvLevels.SelectedRows(0)
        ' The null-conditional Trim keeps a Nothing result from throwing; a DBNull cell converts
        ' to an empty string and is trimmed as usual.
        Dim code = Convert.ToString(row.Cells("fldCodeMoshtari").Value)?.Trim()
        Dim name = Convert.ToString(row.Cells("fldName").Value)?.Trim()
        Dim semat = Convert.ToString(row.Cells("fldSemat").Value)?.Trim()
        Dim mobile = Convert.ToString(row.Cells("fldMobile").Value)?.Trim()
        Dim level = Convert.ToString(row.Cells("fldLevel").Value)?.Trim()

        ' Get the ID from the selected row
        Dim idValue = row.Cells("id").Value
        Dim idLong As Long = 0
        If idValue IsNot Nothing AndAlso Not (TypeOf idValue Is DBNull) Then
            Long.TryParse(Convert.ToString(idValue), idLong)
        End If

        ' Sync the controls
        txtCodeMoshtari.Text = code
        txtName.Text = name
        txtSemat.Text = semat
        txtMobile.Text = mobile
        If Not String.IsNullOrWhiteSpace(level) AndAlso cmbLevel.Items.Contains(level) Then
            cmbLevel.SelectedItem = level
        Else
            cmbLevel.SelectedIndex = -1
        End If

        ' Store the selected values for update and delete operations
        _selectedCode = code
        _selectedMobile = mobile
        _selectedId = idLong
    End Sub
    ''' <summary>
    ''' Swaps the row numbers of the clicked row and its neighbour at currentIndex+offset. Indexes
    ''' beyond either end return without any change.
    ''' </summary>
    Private Sub MoveSelectedRow(currentIndex As Integer, offset As Integer)
        Dim targetIndex = currentIndex + offset
        If targetIndex < 0 OrElse targetIndex >= dgvLevels.Rows.Count Then
            Return
        End If

        Dim currentRow = dgvLevels.Rows(currentIndex)
        Dim targetRow = dgvLevels.Rows(targetIndex)

        Dim code As String = Convert.ToString(currentRow.Cells("fldCodeMoshtari").Value)?.Trim()
        Dim currentId As Long = Convert.ToInt64(currentRow.Cells("id").Value)
        Dim targetId As Long = Convert.ToInt64(targetRow.Cells("id").Value)
        Dim currentRowNo As Integer = Convert.ToInt32(currentRow.Cells("fldRowNo").Value)
        Dim targetRowNo As Integer = Convert.ToInt32(targetRow.Cells("fldRowNo").Value)

        If String.IsNullOrWhiteSpace(code) OrElse currentId <= 0 OrElse targetId <= 0 Then
            Return
        End If

        Try
            Using conn As New SqlConnection(_settings.GetSqlConnectionString())
                conn.Open()
                ' Found before the transaction begins. It gives a negative number that no row of
                ' this code uses, so the two rows never share a number partway through the swap.
                Dim tempRowNo = GetTemporaryRowNo(conn, code)
                Using tx = conn.BeginTransaction()
                    Dim updateSql = "UPDATE dbo.tblLevelSupport SET fldRowNo = @rowNo WHERE id = @id"

                    ' Example moving row 2 up, numbers 2 and 1: the clicked row goes to -1, the
                    ' target takes 2, then the clicked row takes 1. The Commit makes all three
                    ' updates take effect together.
                    Using cmd As New SqlCommand(updateSql, conn, tx)
                        cmd.Parameters.AddWithValue("@rowNo", tempRowNo)
                        cmd.Parameters.AddWithValue("@id", currentId)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd As New SqlCommand(updateSql, conn, tx)
                        cmd.Parameters.AddWithValue("@rowNo", currentRowNo)
                        cmd.Parameters.AddWithValue("@id", targetId)
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd As New SqlCommand(updateSql, conn, tx)
                        cmd.Parameters.AddWithValue("@rowNo", targetRowNo)
                        cmd.Parameters.AddWithValue("@id", currentId)
                        cmd.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show($"خطا در جابه‌جایی: {ex.Message}", "Level Support", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The reload selects normally, and the row now at targetIndex is then marked selected, so
        ' the moved contact stays highlighted and its values fill the inputs.
        LoadByCode(code, suppressSelectionSync:=False)
        If targetIndex >= 0 AndAlso targetIndex < dgvLevels.Rows.Count Then
            dgvLevels.Rows(targetIndex).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Tries -1, -2, -3 and so on, one COUNT query each, until a number is not used by this code,
    ''' and returns that number.
    ''' </summary>
    Private Function GetTemporaryRowNo(connection As SqlConnection, code As String) As Integer
        Dim result As Integer
        Dim tempRowNo = -1
        Dim sql = "SELECT COUNT(1) FROM dbo.tblLevelSupport WHERE fldCodeMoshtari = @code AND fldRowNo = @rowNo"
        While True
            Using cmd As New SqlCommand(sql, connection)
                cmd.Parameters.AddWithValue("@code", code)
                cmd.Parameters.AddWithValue("@rowNo", tempRowNo)
                Dim inUse = Convert.ToInt32(cmd.ExecuteScalar()) > 0
                If Not inUse Then
                    result = tempRowNo
                    Exit While
                End If
            End Using
            tempRowNo -= 1
        End While
        Return result
    End Function

    ''' <summary>
    ''' Adds the up and down button columns after the data columns. Columns added in code are not
    ''' removed when DataSource changes, so the check stops reloads from adding duplicates.
    ''' </summary>
    Private Sub EnsureMoveColumns()
        If dgvLevels.Columns.Contains("MoveUp") Then
            Return
        End If

        Dim moveUp As New DataGridViewButtonColumn() With {
            .Name = "MoveUp",
            .HeaderText = "▲",
            .Text = "▲",
            .UseColumnTextForButtonValue = True,
            .Width = 40
        }
        Dim moveDown As New DataGridViewButtonColumn() With {
            .Name = "MoveDown",
            .HeaderText = "▼",
            .Text = "▼",
            .UseColumnTextForButtonValue = True,
            .Width = 40
        }
        dgvLevels.Columns.Add(moveUp)
        dgvLevels.Columns.Add(moveDown)
    End Sub

    ''' <summary>
    ''' A row index of -1 is the header row; clicks in any column except the two button columns are
    ''' ignored.
    ''' </summary>
    Private Sub dgvLevels_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then
            Return
        End If
        Dim colName = dgvLevels.Columns(e.ColumnIndex).Name
        If colName = "MoveUp" Then
            MoveSelectedRow(e.RowIndex, -1)
        ElseIf colName = "MoveDown" Then
            MoveSelectedRow(e.RowIndex, 1)
        End If
    End Sub

    ''' <summary>
    ''' Also clears the selected key, so Update and Delete refuse until a row is selected again.
    ''' Clearing the code box empties the filter and the grid through the mirror handler.
    ''' </summary>
    Private Sub ClearInputs(Optional keepCode As Boolean = False)
        If Not keepCode Then
            txtCodeMoshtari.Text = String.Empty
        End If
        txtName.Text = String.Empty
        txtSemat.Text = String.Empty
        txtMobile.Text = String.Empty
        cmbLevel.SelectedIndex = -1
        _selectedCode = String.Empty
        _selectedMobile = String.Empty
        _selectedId = 0
    End Sub

    ''' <summary>
    ''' Returns only the level from GetLevelAndCodeByMobile, or an empty string when nothing
    ''' matches.
    ''' </summary>
    Public Function GetLevelByMobile(tellLike As String) As String
        Return GetLevelAndCodeByMobile(tellLike).Item1
    End Function

    ''' <summary>
    ''' Returns (level, customer code) for the first row whose mobile matches the caller's LIKE
    ''' pattern. Any wildcards come from the caller. There is no ORDER BY, so when several rows
    ''' match, which one is returned is not fixed. A blank pattern, no match, or any error gives two
    ''' empty strings.
    ''' </summary>
    Public Function GetLevelAndCodeByMobile(tellLike As String) As Tuple(Of String, String)
        If _settings Is Nothing OrElse String.IsNullOrWhiteSpace(tellLike) Then
            Return Tuple.Create(String.Empty, String.Empty)
        End If

        Try
            Using conn As New SqlConnection(_settings.GetSqlConnectionString())
                conn.Open()
                Dim sql = "SELECT TOP 1 fldLevel, fldCodeMoshtari FROM dbo.tblLevelSupport WHERE fldMobile LIKE @mobile"
                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@mobile", tellLike.Trim())
                    Using reader = cmd.ExecuteReader()
                        If Not reader.Read() Then
                            Return Tuple.Create(String.Empty, String.Empty)
                        End If

                        ' A DBNull column becomes an empty string rather than Nothing, so callers
                        ' can compare the results without null checks.
                        Dim levelResult As String = If(reader.IsDBNull(0), String.Empty, reader.GetString(0))
                        Dim codeResult As String = If(reader.IsDBNull(1), String.Empty, reader.GetString(1))
                        Return Tuple.Create(levelResult, codeResult)
                    End Using
                End Using
            End Using
        Catch
            Return Tuple.Create(String.Empty, String.Empty)
        End Try
    End Function

End Class
