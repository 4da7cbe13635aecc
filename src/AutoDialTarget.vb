''' <summary>
''' One number on the auto-dialer's list, with the columns its filters match (user, activity and
''' type of activity), the digits the callee last pressed and the time of the last attempt. Id 0
''' marks a test call that has no row. The targets grid binds a list of them.
''' </summary>
Public Class AutoDialTarget
    Public Property Id As Long
    Public Property PhoneNumber As String
    Public Property User As String
    Public Property Faaliat As String
    Public Property NoeFaaliat As String
    Public Property DtmfValue As String
    Public Property LastCallTime As DateTime?
End Class
