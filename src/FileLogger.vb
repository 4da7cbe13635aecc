Imports System.IO

''' <summary>
''' Appends time-stamped lines to one log file a day in the given folder, created when missing.
''' </summary>
Public Class FileLogger
    Private Shared ReadOnly _writeLock As New Object()
    Private ReadOnly _directory As String

    Public Sub New(directory As String)
        _directory = directory
    End Sub

    Public Sub Log(message As String)
        Directory.CreateDirectory(_directory)
        Dim filePath = Path.Combine(_directory, $"softphone_{DateTime.Now:yyyy-MM-dd}.log")
        SyncLock _writeLock
            File.AppendAllText(filePath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {message}{Environment.NewLine}")
        End SyncLock
    End Sub
End Class
