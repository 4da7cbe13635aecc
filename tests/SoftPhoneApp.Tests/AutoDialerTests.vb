Imports System.IO

''' <summary>Job 19 without a far end: the target grid, its filters (kept when the form opens again), Show-ones, and Start with nothing to call.</summary>
Public Class AutoDialerTests
    <Fact>
    Public Sub TargetGridFiltersAndNoTargets()
        ' The profile for user 7901 is the one read back below as settings_7901.json.
        Dim settings = NewSettings("7901", 5242)
        ' Only rows from earlier runs under the ad19 prefix are removed, so the grid shows exactly
        ' the four targets inserted next.
        Sql("DELETE FROM dbo.AutoDialTargets WHERE UserName LIKE 'ad19%'")
        ' Each row fails one filter: 002 has no DtmfValue, 003 has another activity and 004
        ' another user. With user ad19-a and activity sales, 001 and 002 stay; Show-ones then
        ' keeps only 001, whose DtmfValue is '1'.
        Sql("INSERT INTO dbo.AutoDialTargets (PhoneNumber, UserName, Faaliat, NoeFaaliat, DtmfValue) VALUES " &
            "('09121900001', 'ad19-a', 'sales', 'shop', '1'), ('09121900002', 'ad19-a', 'sales', 'shop', NULL), " &
            "('09121900003', 'ad19-a', 'support', 'shop', '1'), ('09121900004', 'ad19-b', 'sales', 'shop', '1')")
        Dim form = OpenMainWindow(settings)
        Dim bulk As BulkCallForm = Nothing
        Try
            Field(Of ToolStripMenuItem)(form, "autoDialerToolStripMenuItem").PerformClick()
            bulk = Application.OpenForms.OfType(Of BulkCallForm)().Last()
            Dim userFilter = Field(Of TextBox)(bulk, "txtFilterUser")
            ' The user filter stays hidden until the password box holds the expected text.
            Assert.False(userFilter.Visible)
            Field(Of TextBox)(bulk, "txtPassword").Text = "YOUR_FILTER_PASSWORD"
            Assert.True(userFilter.Visible)
            userFilter.Text = "ad19-a"
            Field(Of TextBox)(bulk, "txtFilterActivity").Text = "sales"
            Click(bulk, "btnReload")
            Dim grid = Field(Of DataGridView)(bulk, "dgvTargets")
            ' The lambda captures the variable grid, not its value, so after grid is reassigned
            ' for the reopened form it reads that form's rows.
            Dim numbers = Function() grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, AutoDialTarget).PhoneNumber).ToArray()
            Assert.Equal({"09121900001", "09121900002"}, numbers())
            Click(bulk, "btnShowOnes")
            Assert.Equal({"09121900001"}, numbers())
            ' The filters are kept in the profile.
            Dim saved = File.ReadAllText(Path.Combine(BaseDir, "settings_7901.json"))
            Assert.Contains("""AutoDialActivityFilter"":""sales""", saved)
            ' Opened again, the form shows the stored filters and keeps them.
            bulk.Close()
            Field(Of ToolStripMenuItem)(form, "autoDialerToolStripMenuItem").PerformClick()
            bulk = Application.OpenForms.OfType(Of BulkCallForm)().Last()
            ' The reopened form shows both stored filters, but the Show-ones view is not kept:
            ' Reload lists 001 and 002 again.
            Assert.Equal({"ad19-a", "sales"}, {Field(Of TextBox)(bulk, "txtFilterUser").Text, Field(Of TextBox)(bulk, "txtFilterActivity").Text})
            grid = Field(Of DataGridView)(bulk, "dgvTargets")
            Click(bulk, "btnReload")
            Assert.Equal({"09121900001", "09121900002"}, numbers())

            ' Every target already called today: Start finds nothing to call.
            Sql("UPDATE dbo.AutoDialTargets SET LastCallTime = NOW() WHERE UserName LIKE 'ad19%'")
            Dim message = Path.Combine(BaseDir, "message19.wav")
            File.WriteAllBytes(message, New Byte() {0})
            Field(Of TextBox)(bulk, "txtAudioFile").Text = message
            Messages.Clear()
            Click(bulk, "btnStart")
            ' Pump waits up to 5000 ms for the no-targets message.
            Assert.True(Pump(Function() Messages.Any(Function(m) m.Contains("موردی برای تماس پیدا نشد.")), 5000))
            ' Start being enabled again shows the run ended instead of staying busy.
            Assert.True(Field(Of Button)(bulk, "btnStart").Enabled)
        Finally
            ' bulk may still be Nothing if opening it failed, so both forms close even when an
            ' assertion throws.
            bulk?.Close()
            form.Close()
        End Try
    End Sub
End Class
