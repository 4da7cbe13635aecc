' Stand-in for Windows Explorer on hosts without it. Takes Explorer's `/select,"path"` argument and
' prints the file it was asked to select, with its size; when SOFTPHONE_EXPLORER_LOG names a file,
' the selected path is also appended there.
Module Explorer
    Function Main(args As String()) As Integer
        Dim commandLine = String.Join(" ", args).Trim()
        Const SelectPrefix As String = "/select,"
        If Not commandLine.StartsWith(SelectPrefix, StringComparison.OrdinalIgnoreCase) Then
            Console.Error.WriteLine($"explorer stand-in: only {SelectPrefix}""path"" is supported")
            Return 1
        End If

        Dim selected = commandLine.Substring(SelectPrefix.Length).Trim().Trim(""""c)
        Dim info As New IO.FileInfo(selected)
        Console.WriteLine(If(info.Exists, $"Selected: {info.FullName} ({info.Length} bytes)", $"Not found: {selected}"))

        Dim logPath = Environment.GetEnvironmentVariable("SOFTPHONE_EXPLORER_LOG")
        If Not String.IsNullOrWhiteSpace(logPath) Then
            IO.File.AppendAllText(logPath, selected & Environment.NewLine)
        End If
        Return If(info.Exists, 0, 2)
    End Function
End Module
