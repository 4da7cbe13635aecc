Imports System.IO
Imports System.Web.Script.Serialization

Public Class LocalExtensionStore
    Public Shared Function GetStoragePath() As String
        ' The folder sits under the current user's application-data directory, so each user keeps
        ' a separate extension list.
        Dim baseFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SoftPhoneApp")
        ' Runs on every call and does nothing if the folder exists, so Save can write without
        ' checking first.
        Directory.CreateDirectory(baseFolder)
        Return Path.Combine(baseFolder, "extensions.json")
    End Function

    Public Shared Function Load() As List(Of ExtensionEntry)
        Dim filePath As String = GetStoragePath()
        ' A missing file gives an empty list rather than an error, so callers can iterate the
        ' result without a null check.
        If Not File.Exists(filePath) Then
            Return New List(Of ExtensionEntry)
        End If
        Try
            Dim json = File.ReadAllText(filePath)
            Dim serializer As New JavaScriptSerializer()
            Dim result = serializer.Deserialize(Of List(Of ExtensionEntry))(json)
            ' A file holding JSON null deserializes to Nothing.
            If result Is Nothing Then
                Return New List(Of ExtensionEntry)
            End If
            Return result
        Catch
            Return New List(Of ExtensionEntry)
        End Try
    End Function

    Public Shared Sub Save(items As List(Of ExtensionEntry))
        Dim filePath As String = GetStoragePath()
        Dim serializer As New JavaScriptSerializer()
        Dim json = serializer.Serialize(items)
        ' WriteAllText replaces the whole file, so items must be the complete list, not only the
        ' changed entries.
        File.WriteAllText(filePath, json)
    End Sub
End Class
