' Classifies a string by the range of its character codes. Each char below 256 is treated as one
' byte, so UTF-8 bytes stored in a string can be recognised. A first pass rules out pure ASCII and
' wide text, and a second pass walks the UTF-8 lead and continuation bytes.
Imports System.Runtime.InteropServices
Module UTFtools
#Region "Predefined Variables/Structures"

    <DllImport("wdt2u.dll", EntryPoint:="UnicodeType", ExactSpelling:=True, SetLastError:=True, CharSet:=CharSet.Ansi)>
    Public Function UnicodeType_ll(ByVal str_Renamed As Integer, ByVal Size As Integer, ByVal codepage As Integer) As Object

    End Function

    ''' <summary>
    ''' UT_ASCII when every char is below 128, UT_UTF16 when any is above 255; otherwise UT_UTF8 when
    ''' the chars 128-255 form valid UTF-8 sequences, else UT_UTF16CP (text in the code page).
    ''' </summary>
    Public Function UnicodeType(ByRef src As String, Optional ByRef codepage As Integer = CP_ACP) As Unicode_Type
        Dim highChars As Boolean
        For Each c As Char In If(src, "")
            If AscW(c) > 255 Then Return Unicode_Type.UT_UTF16
            If AscW(c) > 127 Then highChars = True
        Next
        ' A null or empty string also ends here as UT_ASCII, before src.Length is read.
        If Not highChars Then Return Unicode_Type.UT_ASCII
        Dim i As Integer = 0, follow As Integer
        Do While i < src.Length
            Dim b As Integer = AscW(src(i))
            If b < &H80 Then
                follow = 0
            ElseIf b >= &HC2 And b <= &HDF Then
                follow = 1
            ElseIf b >= &HE0 And b <= &HEF Then
                follow = 2
            ElseIf b >= &HF0 And b <= &HF4 Then
                follow = 3
            Else
                Return Unicode_Type.UT_UTF16CP
            End If
            For j As Integer = 1 To follow
                ' Example: the chars &HC3 &HA9 pass, since &HA9 And &HC0 = &H80, and give UT_UTF8.
                ' A lone &HE9 expects two followers past the end of the string and gives
                ' UT_UTF16CP.
                If i + j >= src.Length OrElse (AscW(src(i + j)) And &HC0) <> &H80 Then Return Unicode_Type.UT_UTF16CP
            Next
            i += follow + 1
        Loop
        Return Unicode_Type.UT_UTF8
    End Function

    Public Enum Unicode_Type
        UT_ASCII = 0
        UT_UTF8 = 1
        UT_UTF16CP = 2
        UT_UTF16 = 3
    End Enum
    Public Const CP_ACP As Short = 0
    Public Const CP_OEMCP As Short = 1
    Public Const WC_NO_BEST_FIT_CHARS = &H400
    Public Const MAX_PATH As Short = 260

#End Region

End Module
