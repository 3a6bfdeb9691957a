Imports System.Globalization
Imports System.Threading
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
''' <summary>
''' The locales that Date2_NET reads text dates with, and its date formatting.
''' </summary>
Module OutlookUtils
    ''' <summary>
    ''' The system's locale (LCID); 0 until SetDateLocale reads it.
    ''' </summary>
    Public SystemLocale As Integer
    Public ThreadLocale As Integer
    ''' <summary>
    ''' The order of day, month and year in the system locale's short date: "mdy", "dmy" or "ymd".
    ''' </summary>
    Public SQL_MDYOrder As String

    Public Sub SetDateLocale()
        Dim system As CultureInfo = CultureInfo.InstalledUICulture
        SystemLocale = system.LCID
        ThreadLocale = Thread.CurrentThread.CurrentCulture.LCID
        Dim pattern As String = LCase(system.DateTimeFormat.ShortDatePattern)
        Dim d As Integer = InStr(pattern, "d"), m As Integer = InStr(pattern, "m"), y As Integer = InStr(pattern, "y")
        If y < m And y < d Then
            SQL_MDYOrder = "ymd"
        ElseIf d < m Then
            SQL_MDYOrder = "dmy"
        Else
            SQL_MDYOrder = "mdy"
        End If
    End Sub

    ''' <summary>
    ''' Formats through VB6.Format. For SQL the day and month follow SQL_MDYOrder (mdy until it is
    ''' read); for JavaScript AM/PM stay "AM"/"PM", elsewhere they are the culture's designators.
    ''' </summary>
    Public Function Format_Date(ByVal value As Date, ByVal style As String, ByVal dayOfWeek As FirstDayOfWeek, ByVal weekOfYear As FirstWeekOfYear, ByVal arg5 As Boolean, ByVal forSQL As Boolean, ByVal arg7 As Integer, ByVal arg8 As Boolean, ByVal forJavaScript As Boolean) As String
        If forSQL Then
            Select Case SQL_MDYOrder
                Case "dmy"
                    style = Replace(style, "m/d/yyyy", "d/m/yyyy")
                Case "ymd"
                    style = Replace(style, "m/d/yyyy", "yyyy/m/d")
            End Select
        End If
        If Not forJavaScript Then style = Replace(style, "AM/PM", "AMPM")
        Return VB6.Format(value, style, dayOfWeek, weekOfYear)
    End Function
End Module
