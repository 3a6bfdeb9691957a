''' <summary>
''' Checks Date2_NET's conversions: it reads ISO text, locale text, OLE doubles and Dates, and gives
''' ISO, display, JavaScript and SQL text. It also checks the setters that change one part of the
''' date. OutlookUtils' fields are module-wide, so each test sets the ones it relies on. The
''' constructor resets the thread culture to en-US and SystemLocale to 0 before every test.
''' </summary>
Public Class Date2Tests
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        OutlookUtils.SystemLocale = 0
    End Sub

    <Fact>
    Public Sub IsoDateComesBackInEveryForm()
        Dim d As New Date2_NET With {.ToDate = "2004-07-11T17:31:43"}
        Assert.Equal("2004-07-11T17:31:43", d.ToISO8601)
        ' The default display format gives a 12-hour clock with a two-digit hour, so 17:31 shows
        ' as "05:31:43 PM".
        Assert.Equal("7/11/2004 05:31:43 PM", d.ToString_Renamed)
        Assert.Equal("7/11/2004 05:31:43 PM", d.ToJavaScriptDate)
        ' With "dmy", Format_Date turns the SQL style's "m/d/yyyy" into "d/m/yyyy", so July 11
        ' comes out as "11/7/2004".
        OutlookUtils.SQL_MDYOrder = "dmy"
        Assert.Equal("11/7/2004 05:31:43 PM", d.ToSQLDate)
        d.dateformat = "yyyy-mm-dd hh:mm"
        Assert.Equal("2004-07-11 17:31", d.ToString_Renamed)
    End Sub

    <Fact>
    Public Sub DayAndMonthAreSwappedOnlyWhenSystemAndThreadLocalesDiffer()
        OutlookUtils.SystemLocale = 2057 ' en-GB: dmy
        OutlookUtils.ThreadLocale = 1033
        OutlookUtils.SQL_MDYOrder = "dmy"
        Dim d As New Date2_NET With {.ToDate = "11/07/2004"}
        ' The system locale (dmy) differs from the thread locale (en-US), so "11/07/2004" is read
        ' as day 11, month 7.
        Assert.Equal(#7/11/2004#, d.ToDate)
        OutlookUtils.ThreadLocale = 2057
        d.ToDate = "11-07-2004"
        ' With both locales the same, no swap happens, and the text is read month first as en-US
        ' reads it.
        Assert.Equal(#11/7/2004#, d.ToDate)
        OutlookUtils.SystemLocale = 0
    End Sub

    <Fact>
    Public Sub TakesDoublesAndDatesAndGivesOleZeroForUnparsableText()
        ' 38179 days after 12/30/1899 is 7/11/2004, and .75 of a day is 18:00.
        Dim d As New Date2_NET With {.ToDate = 38179.75}
        Assert.Equal(#7/11/2004 6:00:00 PM#, d.ToDate)
        d.ToDate = #1/2/2003#
        Assert.Equal(#1/2/2003#, d.ToDate)
        d.ToDate = "not a date"
        Assert.Equal(#12/30/1899#, d.ToDate)
        ' None of these conversions read the locales, so SystemLocale is still the 0 the
        ' constructor set.
        Assert.Equal(0, OutlookUtils.SystemLocale)
    End Sub

    <Fact>
    Public Sub PartSettersClampAndCombine()
        Dim d As New Date2_NET With {.ToDate = #1/31/2004 10:00:00 AM#}
        ' February 2004 has only 29 days, so day 31 is clamped to 29 while the time is kept.
        d.mm = 2
        Assert.Equal(#2/29/2004 10:00:00 AM#, d.ToDate)
        d.SetTimePart = "2004-01-01T08:09:10"
        Assert.Equal(#2/29/2004 8:09:10 AM#, d.ToDate)
        ' SetDateParts sets the month, day, year and hour, and keeps the minutes and seconds
        ' (09:10) from the earlier SetTimePart.
        d.SetDateParts(3, 31, 2005, 23)
        Assert.Equal(#3/31/2005 11:09:10 PM#, d.ToDate)
        Dim leap As New Date2_NET
        leap.SetDateParts(2, 29, 2024)
        Assert.Equal(#2/29/2024#, leap.ToDate)
    End Sub
End Class
