''' <summary>
''' Checks RTFconvert and RTFConvertOld, which turn RTF into plain text, and UTFDiscover.
''' UTFDiscover tells which encoding its string holds and converts it between UTF-16, UTF-8 bytes
''' (one char per byte), code pages and Base64, when one of its properties is set.
''' </summary>
Public Class TextTests
    ' "日本" as UTF-8 bytes, one char per byte.
    Private Shared ReadOnly Utf8Nihon As String = "æ" & ChrW(&H97) & "¥æ" & ChrW(&H9C) & "¬"

    <Fact>
    Public Sub RtfConvertGivesPlainTextOfRtfAndKeepsPlainText()
        Dim c As New RTFconvert With {.TextRTF = "{\rtf1\ansi Hello \b World\b0\par}"}
        ' The closing \par adds a line break, which TrimEnd removes before the compare.
        Assert.Equal("Hello World", c.Text.TrimEnd())
        c.Text = "plain"
        Assert.Equal("plain", c.Text)
        Using old As New RTFConvertOld
            ' A new RTFConvertOld's box starts empty, and plain input comes back unchanged.
            Assert.Equal("", old.RTF1.Text)
            Assert.Equal("abc", old.ConvertRTF("abc"))
            Assert.Equal("Hello World", old.ConvertRTF("{\rtf1\ansi Hello \b World\b0\par}").TrimEnd())
        End Using
    End Sub

    <Fact>
    Public Sub DiscoversEachEncoding()
        Dim d As New UTFDiscover With {.str_Renamed = "plain"}
        Assert.True(d.IsASCII)
        ' The bytes C3 A9 form a valid two-byte UTF-8 sequence, so the text counts as UTF-8 and
        ' its code page is 65001.
        d.str_Renamed = "caf" & ChrW(&HC3) & ChrW(&HA9) ' "café" in UTF-8 bytes
        Assert.True(d.IsUTF8)
        Assert.Equal(65001, d.ToCodePage)
        d.str_Renamed = "caf" & ChrW(&HE9) ' a lone 0xE9 is no UTF-8: code-page text
        Assert.True(d.IsASCII)
        d.str_Renamed = "日本"
        Assert.True(d.IsUTF16)
    End Sub

    <Fact>
    Public Sub ConvertsBetweenUtf16AndUtf8AndCodePages()
        Dim d As New UTFDiscover With {.str_Renamed = "café"}
        Assert.True(d.IsASCII)
        d.str_Renamed = "日本"
        ' Setting IsUTF8 to True re-encodes the text as UTF-8 bytes, and setting IsUTF16 decodes
        ' them back.
        d.IsUTF8 = True
        Assert.Equal(Utf8Nihon, d.str_Renamed)
        Assert.True(d.IsUTF8)
        d.IsUTF16 = True
        Assert.Equal("日本", d.str_Renamed)
        d.ToCodePage = 65001
        Assert.Equal(Utf8Nihon, d.str_Renamed)
        Assert.True(d.IsUTF8)
        d.str_Renamed = "café"
        ' Setting ToCodePage encodes the text in that code page: é is one byte in 1252.
        d.ToCodePage = 1252
        Assert.Equal("caf" & ChrW(&HE9), d.str_Renamed)
        Assert.Equal(1252, d.ToCodePage)
    End Sub

    <Fact>
    Public Sub Base64RoundTripsAndAsciiConversionRaises()
        Dim d As New UTFDiscover With {.str_Renamed = "abc"}
        d.IsBase64 = True
        Assert.Equal("YWJj", d.str_Renamed)
        d.IsBase64 = False
        Assert.Equal("abc", d.str_Renamed)
        ' Setting IsASCII to True raises an error.
        Assert.ThrowsAny(Of Exception)(Sub() d.IsASCII = True)
    End Sub
End Class
