Imports Microsoft.Data.SqlClient

''' <summary>
''' Runs the callers' SQL as written on the database of the settings the main window is using
''' (GlobalValues.ActiveSettings), one connection per call.
''' </summary>
Public Class DialsWriter
    ''' <summary>
    ''' Executes a statement. Errors, including missing or incomplete settings, are thrown.
    ''' </summary>
    Public Sub gAp(sql As String)
        Using conn As New SqlConnection(GetConnectionString())
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the rows of a query. Errors, including missing or incomplete settings, are thrown.
    ''' </summary>
    Public Function GDtTB(sql As String) As DataTable
        Using conn As New SqlConnection(GetConnectionString())
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                Using adapter As New SqlDataAdapter(cmd)
                    Dim dt As New DataTable()
                    adapter.Fill(dt)
                    Return dt
                End Using
            End Using
        End Using
    End Function

    Private Shared Function GetConnectionString() As String
        If ActiveSettings Is Nothing Then
            Throw New InvalidOperationException("تنظیمات پایگاه‌داده بارگذاری نشده است.")
        End If
        Return ActiveSettings.GetSqlConnectionString()
    End Function
End Class
