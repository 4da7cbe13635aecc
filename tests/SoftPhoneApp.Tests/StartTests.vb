''' <summary>Job 1: the main window opens and loads the last profile; job 26: the log file is written.</summary>
Public Class StartTests
    <Fact>
    Public Sub MainWindowOpensAndLoadsTheLastProfile()
        Dim log = IO.Path.Combine(BaseDir, "Logs", $"softphone_{DateTime.Now:yyyy-MM-dd}.log")
        IO.File.Delete(log)
        Dim form = OpenMainWindow(NewSettings("7101", 5162))
        Try
            Assert.True(form.IsHandleCreated)
            Assert.Equal("127.0.0.1", Field(Of TextBox)(form, "txtSipServer").Text)
            Assert.Equal("7101", Field(Of TextBox)(form, "txtSipUser").Text)
            Assert.Equal("5162", Field(Of TextBox)(form, "txtSipLocalPort").Text)
            ' The phone initialized from the profile and registered with the PBX.
            Assert.True(Registered(form))
            Assert.Contains("Registration state changed: ثبت‌نام موفق", IO.File.ReadAllText(log))
        Finally
            form.Close()
        End Try
    End Sub
End Class
