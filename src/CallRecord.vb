''' <summary>
''' One call in the call log: who, which way ("Incoming", "Outgoing" or "Missed"), on which
''' extension, when, how long and where its recording is. The history grid binds a list of them.
''' </summary>
Public Class CallRecord
    Public Property PhoneNumber As String
    Public Property Direction As String
    Public Property ExtensionNumber As String
    Public Property StartTime As DateTime
    ''' <summary>
    ''' Empty while the call is in progress.
    ''' </summary>
    Public Property EndTime As DateTime?
    Public Property DurationSeconds As Integer
    Public Property RecordingPath As String
End Class
