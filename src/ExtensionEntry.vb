''' <summary>
''' One extension shown as a button in the main window's extensions panel.
''' </summary>
Public Class ExtensionEntry
    Public Property Title As String
    Public Property Extension As String
End Class
