' Wraps a single Date value that can be loaded from a string, a Date or an OLE Automation double,
' and read back as a double, as ISO 8601 text or as text built by OutlookUtils.Format_Date. The
' ToDate setter is the only parser, and SetTimePart reuses it through a temporary instance and
' copies its time fields. String parsing relies on OutlookUtils' locale state: when SystemLocale
' is 0 the setter calls SetDateLocale first, and afterwards sets the thread locale to SystemLocale
' and clears it again. The component setters shift the stored date with DateAdd by the difference
' from the current value.
Imports System.Runtime.InteropServices
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

<ProgId("Date2.Date2")> _
Public Class Date2_NET
    ''' <summary>
    ''' Starts as the Date default, midnight of 1 January 0001, until ToDate or a component setter
    ''' changes it.
    ''' </summary>
    Private m_date As Date
    ''' <summary>
    ''' Pattern used only by ToString_Renamed; an empty string selects the fixed m/d/yyyy hh:nn:ss
    ''' AM/PM pattern.
    ''' </summary>
    Public dateformat As String

    <DllImport("kernel32.dll", EntryPoint:="GetThreadLocale", setlasterror:=True, charset:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> Private Shared Function GetThreadLocale() As Integer
    End Function
    ''' <summary>
    ''' Called by the ToDate setter to set the thread locale to OutlookUtils.SystemLocale after a
    ''' string is parsed.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="SetThreadLocale", setlasterror:=True, charset:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> Private Shared Function SetThreadLocale(ByVal Locale As Integer) As Integer
    End Function

    ' API function for getting region-specific date/time info for USER locale
    <DllImport("kernel32.dll", EntryPoint:="GetLocaleInfoW", setlasterror:=True, charset:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> Private Shared Function GetLocaleInfo(ByVal Locale As Integer, _
      ByVal LCType As Integer, _
      ByVal lpLCData As Integer, _
      ByVal cchData As Integer) _
      As Integer
    End Function

    ' locale constants (not all are used)
    Private Const LOCALE_IDATE As Integer = 33
    Private Const LOCALE_SDATE As Integer = 29
    Private Const LOCALE_SMONDECIMALSEP As Integer = 22
    Private Const LOCALE_S1159 As Integer = 40
    Private Const LOCALE_S2359 As Integer = 41

    Public Property ToDate() As Object
        Get
            Return m_date
        End Get
        Set(ByVal value As Object)
            Dim wasNotSet As Boolean
            On Error GoTo L1
            ' Dispatches on the runtime type name; values of any other type fall through and leave
            ' m_date unchanged.
            Select Case TypeName(value)
                Case "String"
                    Dim i As Integer
                    Dim j As Integer
                    If OutlookUtils.SystemLocale = 0 Then
                        OutlookUtils.SetDateLocale()
                        wasNotSet = True
                    End If
                    ' Position 11 is the character right after a yyyy-mm-dd date, so
                    ' 2004-07-11T17:31:43 takes this branch and is parsed by CDate with the T
                    ' replaced by a space.
                    If Mid(value, 11, 1) = "T" Then
                        ' 2004-07-11T17:31:43 - ISO8601 extended
                        ' format
                        m_date = CDate(Replace(value, "T", " "))
                    Else
                        ' Dots and dashes become slashes, so 25.12.2004 and 25-12-2004 are both
                        ' handled as 25/12/2004 below.
                        value = Replace(Replace(value, ".", "/"), "-", "/")
                        If Not OutlookUtils.SystemLocale = OutlookUtils.ThreadLocale Then
                            Select Case OutlookUtils.SQL_MDYOrder
                                Case "dmy"
                                    i = InStr(1, value, "/")
                                    ' An i below 4 means the first field has one to three
                                    ' characters, so a leading four-digit year such as 2004/12/25
                                    ' gives i = 5 and is not reordered; 25/12/2004 gives i = 3 and
                                    ' j = 6 and becomes 12/25/2004.
                                    If i > 0 And i < 4 Then
                                        j = InStr(i + 1, value, "/")
                                        If j > 0 Then
                                            value = Mid(value, i + 1, j - i - 1) _
                                              & "/" & Left(value, i - 1) _
                                              & "/" & Mid(value, j + 1)
                                        End If
                                    End If
                            End Select
                        End If
                        ' VB6.Format returns a string, which is converted to a Date when it is
                        ' stored in m_date; a conversion error jumps to L1.
                        m_date = VB6.Format(value, "yyyy/mm/dd hh:nn:ss")
                    End If
                    ' The thread locale is only put back when this call set it, and SystemLocale
                    ' is cleared so the next call reads it again; a failed conversion does the same.
                    If wasNotSet Then
                        SetThreadLocale(OutlookUtils.SystemLocale)
                        OutlookUtils.SystemLocale = 0
                    End If
                ' A Double is read as an OLE Automation date, so 1.5 is noon on 31 December 1899.
                Case "Date", "Double"
                    If TypeOf value Is Double Then
                        m_date = Date.FromOADate(value)
                    Else
                        m_date = value
                    End If
            End Select
            Exit Property
L1:
            ' Any error leaves m_date at OLE Automation day 0, midnight of 30 December 1899,
            ' instead of the earlier value.
            m_date = Date.FromOADate(0)
            If wasNotSet Then
                SetThreadLocale(OutlookUtils.SystemLocale)
                OutlookUtils.SystemLocale = 0
            End If
        End Set
    End Property
    Public ReadOnly Property ToString_Renamed() As String
        Get
            Return OutlookUtils.Format_Date(m_date, IIf(dateformat = "", "m/d/yyyy hh:nn:ss AM/PM", dateformat), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1, False, False, -1, False, False)
        End Get
    End Property
    Public ReadOnly Property ToDouble() As Double
        Get
            Return m_date.ToOADate
        End Get
    End Property
    Public ReadOnly Property ToJavaScriptDate() As String
        Get
            ' Uses the same fixed pattern as the ToString_Renamed default but ignores dateformat;
            ' this and ToSQLDate differ from ToString_Renamed only in which of the last boolean
            ' arguments to Format_Date is True.
            ToJavaScriptDate = OutlookUtils.Format_Date(m_date, "m/d/yyyy hh:nn:ss AM/PM", FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1, False, False, -1, False, True)
        End Get
    End Property
    Public ReadOnly Property ToSQLDate() As String
        Get
            ToSQLDate = OutlookUtils.Format_Date(m_date, "m/d/yyyy hh:nn:ss AM/PM", FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1, False, True, -1, False, False)
        End Get
    End Property
    Public ReadOnly Property ToISO8601() As String
        Get
            ' The hh is 24-hour because the pattern has no AM/PM part, so 5:31:43 PM gives
            ' 2004-07-11T17:31:43, which the ToDate setter reads back through its T branch.
            Return VB6.Format(m_date, "yyyy-mm-ddThh:nn:ss")
        End Get
    End Property
    Public Property mm() As Integer
        Get
            Return Month(m_date)
        End Get
        Set(ByVal value As Integer)
            ' Moving by the month difference keeps the day where possible, and DateAdd clamps to
            ' the month end, so 31 January 2004 with mm = 2 gives 29 February 2004.
            m_date = DateAdd(DateInterval.Month, value - Month(m_date), m_date)
        End Set
    End Property
    Public Property dd() As Integer
        Get
            Return Microsoft.VisualBasic.Day(m_date)
        End Get
        Set(ByVal value As Integer)
            ' Values outside the month roll over: on the 15th, dd = 0 adds -15 days and lands on
            ' the last day of the previous month.
            m_date = DateAdd(DateInterval.Day, value - Microsoft.VisualBasic.Day(m_date), m_date)
        End Set
    End Property
    Public Property yyyy() As Integer
        Get
            Return Year(m_date)
        End Get
        Set(ByVal value As Integer)
            m_date = DateAdd(DateInterval.Year, value - Year(m_date), m_date)
        End Set
    End Property
    Public Property hh() As Integer
        Get
            Return Hour(m_date)
        End Get
        Set(ByVal value As Integer)
            ' As with the other setters, an out-of-range value carries into the next field, so hh
            ' = 24 moves to midnight of the following day.
            m_date = DateAdd(DateInterval.Hour, value - Hour(m_date), m_date)
        End Set
    End Property
    Public Property nn() As Integer
        Get
            Return Minute(m_date)
        End Get
        Set(ByVal value As Integer)
            m_date = DateAdd(DateInterval.Minute, value - Minute(m_date), m_date)
        End Set
    End Property
    Public Property ss() As Integer
        Get
            Return Second(m_date)
        End Get
        Set(ByVal value As Integer)
            m_date = DateAdd(DateInterval.Second, value - Second(m_date), m_date)
        End Set
    End Property
    Public WriteOnly Property SetTimePart() As String
        Set(ByVal value As String)
            ' A separate instance parses the string so this one's date part is untouched; if
            ' parsing fails, d holds midnight and the time becomes 00:00:00.
            Dim d As New Date2_NET
            ' Assign string value so date is converted to Date2 internal date format
            d.ToDate = value
            hh = d.hh
            nn = d.nn
            ss = d.ss
        End Set
    End Property
    ''' <summary>
    ''' The year is set first, so 29 February stays in a leap year, and month before day so a
    ''' clamped day is then overwritten. A time part left at -1 stays unchanged.
    ''' </summary>
    Public Sub SetDateParts(ByRef mm As Integer, ByRef dd As Integer, ByRef yyyy As Integer, _
    Optional ByRef hh As Integer = -1, Optional ByRef nn As Integer = -1, Optional ByRef ss As Integer = -1)
        Me.yyyy = yyyy
        Me.mm = mm
        Me.dd = dd
        If hh <> -1 Then Me.hh = hh
        If nn <> -1 Then Me.nn = nn
        If ss <> -1 Then Me.ss = ss
    End Sub
End Class
