''' <summary>Job 1: the main window opens and loads the last profile.</summary>
Public Class StartTests
    <Fact>
    Public Sub MainWindowOpensAndLoadsTheLastProfile()
        Dim form = OpenMainWindow(NewSettings("7101", 5162))
        Try
            Assert.True(form.IsHandleCreated)
            Assert.Equal("127.0.0.1", Field(Of TextBox)(form, "txtSipServer").Text)
            Assert.Equal("7101", Field(Of TextBox)(form, "txtSipUser").Text)
            Assert.Equal("5162", Field(Of TextBox)(form, "txtSipLocalPort").Text)
            ' No global hot keys on this host: the user32 stand-in refuses and the code logs it.
            Assert.Contains("Global hotkey CTRL+F1 registration failed.", LogText())
            ' The phone initialized from the profile and registered with the PBX.
            Assert.True(Registered(form))
        Finally
            form.Close()
        End Try
    End Sub
End Class
