' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which is not on
' Mono: only VB6.Format, with VB6's meaning for the date styles and values that its callers pass.
Namespace Microsoft.VisualBasic.Compatibility.VB6
    Public Module Support
        ''' <summary>
        ''' A string is converted first: to a number when it reads as one ("&amp;h2A" is 42), else to
        ''' a date when it reads as one. With no style the value's own text is given.
        ''' </summary>
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "", Optional ByVal DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday, Optional ByVal WeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As String
            If TypeOf Expression Is String Then
                If IsNumeric(Expression) Then
                    Expression = CDbl(Expression)
                ElseIf IsDate(Expression) Then
                    Expression = CDate(Expression)
                End If
            End If
            If Style = "" Then Return CStr(Expression)
            If TypeOf Expression Is Date Then Return FormatDate(CDate(Expression), Style)
            Return Strings.Format(Expression, Style)
        End Function

        ' Date tokens: yyyy, yy, m/mm (minutes right after h/hh), d/dd, h/hh (12-hour when the style
        ' holds AM/PM or AMPM), n/nn, s/ss, AM/PM ("AM" or "PM"), AMPM (the culture's designators);
        ' any other character is copied as it is.
        Private Function FormatDate(ByVal value As Date, ByVal style As String) As String
            Dim twelveHour As Boolean = InStr(1, style, "AM/PM", CompareMethod.Text) > 0 Or InStr(1, style, "AMPM", CompareMethod.Text) > 0
            Dim result As New System.Text.StringBuilder
            Dim afterHour As Boolean
            Dim i As Integer = 0
            Do While i < style.Length
                Dim c As Char = Char.ToLowerInvariant(style(i))
                Dim run As Integer = 1
                Do While i + run < style.Length AndAlso Char.ToLowerInvariant(style(i + run)) = c AndAlso "ymdhns".IndexOf(c) >= 0
                    run += 1
                Loop
                If String.Compare(style, i, "AM/PM", 0, 5, True) = 0 Then
                    result.Append(If(value.Hour < 12, style.Substring(i, 2), style.Substring(i + 3, 2)))
                    i += 5
                    Continue Do
                ElseIf String.Compare(style, i, "AMPM", 0, 4, True) = 0 Then
                    Dim info = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat
                    result.Append(If(value.Hour < 12, info.AMDesignator, info.PMDesignator))
                    i += 4
                    Continue Do
                End If
                Select Case c
                    Case "y"c
                        result.Append(If(run >= 4, value.Year.ToString("0000"), (value.Year Mod 100).ToString("00")))
                    Case "m"c
                        result.Append(Digits(If(afterHour, value.Minute, value.Month), run))
                    Case "d"c
                        result.Append(Digits(value.Day, run))
                    Case "h"c
                        Dim hour As Integer = value.Hour
                        If twelveHour Then hour = If(hour Mod 12 = 0, 12, hour Mod 12)
                        result.Append(Digits(hour, run))
                    Case "n"c
                        result.Append(Digits(value.Minute, run))
                    Case "s"c
                        result.Append(Digits(value.Second, run))
                    Case Else
                        result.Append(style, i, run)
                End Select
                If "ymdns".IndexOf(c) >= 0 Then afterHour = False
                If c = "h"c Then afterHour = True
                i += run
            Loop
            Return result.ToString()
        End Function

        Private Function Digits(ByVal value As Integer, ByVal width As Integer) As String
            Return If(width >= 2, value.ToString("00"), value.ToString())
        End Function
    End Module
End Namespace
