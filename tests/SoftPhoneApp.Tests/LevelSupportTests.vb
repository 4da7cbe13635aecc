Imports System.Data

''' <summary>Job 17: the level-support form, and the level lookups the support-level routing rests on.</summary>
Public Class LevelSupportTests
    ''' <summary>
    ''' Reads a customer's contacts back in row-number order, each as "row mobile name level" text,
    ''' so one assertion can compare the whole list against expected strings, order included.
    ''' </summary>
    Private Shared Function Rows(code As String) As List(Of String)
        Return Sql($"SELECT fldRowNo, fldMobile, fldName, fldLevel FROM dbo.tblLevelSupport WHERE fldCodeMoshtari = '{code}' ORDER BY fldRowNo").
            Rows.Cast(Of DataRow)().Select(Function(r) $"{r(0)} {r(1)} {r(2)} {r(3)}").ToList()
    End Function

    ''' <summary>
    ''' Fills the form's boxes with a customer code, name, a fixed position text and a mobile; each
    ''' save or update below reads these boxes.
    ''' </summary>
    Private Shared Sub Fill(form As frmlevelsupport, code As String, name As String, mobile As String)
        Field(Of TextBox)(form, "txtCodeMoshtari").Text = code
        Field(Of TextBox)(form, "txtName").Text = name
        Field(Of TextBox)(form, "txtSemat").Text = "manager"
        Field(Of TextBox)(form, "txtMobile").Text = mobile
    End Sub

    <Fact>
    Public Sub ContactsAreSavedEditedMovedAndDeleted()
        Dim settings = NewSettings("7801", 0)
        ActiveSettings = settings
        ' LS17 is recreated in the licence table with level noghre, which every saved row is
        ' expected to copy; NOPE17 is never inserted, so it stays unknown.
        Sql("DELETE FROM tblcodenarmafzar WHERE fldcodenarmafzar = 'LS17'")
        Sql("INSERT INTO tblcodenarmafzar (fldcodenarmafzar, fldTypeSupport) VALUES ('LS17', 'noghre')")
        Sql("DELETE FROM dbo.tblLevelSupport WHERE fldCodeMoshtari IN ('LS17', 'NOPE17')")
        StartModalWatcher()
        Dim form As New frmlevelsupport(settings)
        form.Show()
        Try
            Fill(form, "LS17", "Ali", "09120001701")
            Click(form, "btnSave")
            Fill(form, "LS17", "Reza", "09120001702")
            Click(form, "btnSave")
            ' The level comes from the licence table, the rows are numbered 1..n.
            Assert.Equal({"1 09120001701 Ali noghre", "2 09120001702 Reza noghre"}, Rows("LS17"))

            Dim grid = Field(Of DataGridView)(form, "dgvLevels")
            ' The grid's cell handler is private, so it is reached by reflection with a cell event
            ' for the named column and row.
            Dim invokeCell = Sub(column As String, row As Integer)
                                 form.GetType().GetMethod("dgvLevels_CellContentClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                                     Invoke(form, {grid, New DataGridViewCellEventArgs(grid.Columns(column).Index, row)})
                             End Sub
            ' Moving row 0 down swaps the two row numbers: Reza becomes 1 and Ali becomes 2.
            invokeCell("MoveDown", 0)
            Assert.Equal({"1 09120001702 Reza noghre", "2 09120001701 Ali noghre"}, Rows("LS17"))

            ' Update and delete act on the selected grid row, so the selection is reset to row 0
            ' (Reza) before each.
            grid.ClearSelection()
            grid.Rows(0).Selected = True
            Field(Of TextBox)(form, "txtName").Text = "Reza K"
            Click(form, "btnUpdate")
            Assert.Equal("1 09120001702 Reza K noghre", Rows("LS17")(0))

            grid.ClearSelection()
            grid.Rows(0).Selected = True
            ' After Reza is deleted, Ali, formerly row 2, is renumbered to row 1.
            Click(form, "btnDelete")
            Assert.Equal({"1 09120001701 Ali noghre"}, Rows("LS17"))

            ' An unknown customer code is refused and nothing is written.
            Messages.Clear()
            Fill(form, "NOPE17", "Sara", "09120001703")
            Click(form, "btnSave")
            Assert.Contains("شماره مشتری اشتباه است.", String.Join(" ", Messages))
            Assert.Empty(Rows("NOPE17"))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The support-level routing's lookup: the caller's level by mobile, "expire" once the
    ''' customer's Jalali expiry is today or past, "unknow" for a caller not in the list.
    ''' </summary>
    <Fact>
    Public Sub CallerLevelAndExpiry()
        Sql("DELETE FROM dbo.tblLevelSupport WHERE fldCodeMoshtari IN ('LV21', 'EX21')")
        ' Both customers start at row 1 with different levels; only the expiry dates below decide
        ' which lookup gives back its level.
        Sql("INSERT INTO dbo.tblLevelSupport (fldRowNo, fldCodeMoshtari, fldName, fldSemat, fldMobile, fldLevel) VALUES (1, 'LV21', 'a', 'b', '09121112101', 'vip'), (1, 'EX21', 'a', 'b', '09121112102', 'bronz')")
        Dim today = New Globalization.PersianCalendar()
        ' Packs a date's Persian-calendar year, month and day into one yyyymmdd number, e.g. year
        ' 1403, month 2, day 9 gives 14030209, the form written to the expiry column.
        Dim packed = Function(d As DateTime) today.GetYear(d) * 10000 + today.GetMonth(d) * 100 + today.GetDayOfMonth(d)
        Sql("DELETE FROM almasaccounting.tblTamdid WHERE fldCodeMoshtari IN ('LV21', 'EX21')")
        ' LV21 expires 30 days ahead and EX21 expired yesterday, so only EX21 falls into the
        ' expired case.
        Sql($"INSERT INTO almasaccounting.tblTamdid (fldCodeMoshtari, fldDateEngheza) VALUES ('LV21', {packed(DateTime.Now.AddDays(30))}), ('EX21', {packed(DateTime.Now.AddDays(-1))})")

        Dim form = OpenMainWindow(NewSettings("7802", 5232))
        Try
            ' The number is passed in international, spaced form, so the lookup must match it to
            ' the stored 0912 mobile.
            Assert.Equal("vip", form.TypeOfPoshtibani("+98 912 111 2101"))
            Assert.Equal("expire", form.TypeOfPoshtibani("09121112102"))
            Assert.Equal("unknow", form.TypeOfPoshtibani("09129999999"))
        Finally
            form.Close()
        End Try
    End Sub
End Class
