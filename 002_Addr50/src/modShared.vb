Imports System.Text
''' <summary>
''' Shared text helpers: XML tag lookup, RTF to plain text, code page and Base64 conversions. Strings
''' that hold bytes carry one char per byte.
''' </summary>
Module modShared
    ''' <summary>
    ''' The text between the first &lt;tag&gt; and the &lt;/tag&gt; after it, "" when either is absent.
    ''' </summary>
    Public Function ParseXML(ByVal tag As String, ByVal xml As String, Optional ByVal arg3 As String = "", Optional ByVal arg4 As String = "") As String
        Dim start As Integer = InStr(1, xml, "<" & tag & ">")
        If start = 0 Then Return ""
        start += Len(tag) + 2
        Dim finish As Integer = InStr(start, xml, "</" & tag & ">")
        If finish = 0 Then Return ""
        Return Mid(xml, start, finish - start)
    End Function

    Public Function RTFToText(ByVal src As String) As String
        Using box As New RichTextBox
            box.Rtf = src
            Return box.Text
        End Using
    End Function

    ''' <summary>
    ''' The string encoded in the code page (65001 is UTF-8), one char per byte.
    ''' </summary>
    Public Function UTF16ToUTF8(ByVal str As String, ByVal codepage As Integer) As String
        Return BytesToString(Encoding.GetEncoding(codepage).GetBytes(str))
    End Function

    ''' <summary>
    ''' The reverse of UTF16ToUTF8: one char per byte, decoded from the code page.
    ''' </summary>
    Public Function UTF8ToUTF16(ByVal str As String, ByVal codepage As Integer) As String
        Return Encoding.GetEncoding(codepage).GetString(StringToBytes(str))
    End Function

    Public Function EncodeBase64(ByVal str As String) As String
        Return Convert.ToBase64String(StringToBytes(str))
    End Function

    Public Function DecodeBase64(ByVal str As String) As String
        Return BytesToString(Convert.FromBase64String(str))
    End Function

    Private Function StringToBytes(ByVal str As String) As Byte()
        Dim bytes(Len(str) - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = CByte(AscW(str(i)) And &HFF)
        Next
        Return bytes
    End Function

    Private Function BytesToString(ByVal bytes As Byte()) As String
        Dim chars(bytes.Length - 1) As Char
        For i As Integer = 0 To bytes.Length - 1
            chars(i) = ChrW(bytes(i))
        Next
        Return New String(chars)
    End Function
End Module
