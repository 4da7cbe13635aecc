''' <summary>
''' Program-wide values shared by the forms: the recording share's host, today's Jalali date and
''' the settings the main window is using.
''' </summary>
Public Module GlobalValues
    ''' <summary>
    ''' Host of the recording share (\\host\recordCall). A profile's network address replaces it.
    ''' </summary>
    Public AdressNetwork As String = "localhost"

    ''' <summary>
    ''' Today's Jalali date, set by CurrentFullJalaliDate.
    ''' </summary>
    Public gstrYear As Integer
    Public gstrMonth As Integer
    Public gStrDay As Integer

    ''' <summary>
    ''' The settings Form1 last initialized from; DialsWriter connects with them.
    ''' </summary>
    Public ActiveSettings As SoftPhoneSettings

    Public Sub CurrentFullJalaliDate()
        Dim calendar As New Globalization.PersianCalendar()
        Dim today = DateTime.Now
        gstrYear = calendar.GetYear(today)
        gstrMonth = calendar.GetMonth(today)
        gStrDay = calendar.GetDayOfMonth(today)
    End Sub
End Module
