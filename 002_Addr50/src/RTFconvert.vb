' Holds a string that may or may not contain RTF and yields plain text from it. Both setters write
' str_TextRTF. The Text getter decides at read time: text containing "{\rtf1" is stripped through
' modShared.RTFToText, an empty value falls back to str_Text, and anything else is returned
' unchanged.
Option Strict Off
Option Explicit On
Class RTFconvert

	' **************************************************************************************************
	' * Use with a text string containing RTF tags and spew back out clean text.                        *
	' **************************************************************************************************

	Private Declare Function RTFToText_ll Lib "pcrrtxtc.dll" Alias "RTFToText" (ByVal src As String, ByVal dst As Integer, ByRef bytes As Integer) As Integer

    Private str_TextRTF As String
    Private str_Text As String

    Public Property TextRTF() As String
        Get
            TextRTF = str_TextRTF
        End Get
        Set(ByVal Value As String)
            str_TextRTF = Value
        End Set
    End Property

    Public Property Text() As String
        Get

            ' The check ignores case, so a value starting "{\RTF1\ansi" is also converted.
            If InStr(1, str_TextRTF, "{\rtf1", CompareMethod.Text) > 0 Then
                Text = RTFToText(str_TextRTF)
            ElseIf str_TextRTF = "" Then
                ' Example: set Text to "abc", then set TextRTF to "". Text then returns "abc".
                Text = str_Text
            Else
                Text = str_TextRTF
            End If
        End Get
        Set(ByVal Value As String)
            str_Text = Value
            str_TextRTF = Value
        End Set
	End Property

    Public Function RTFToText(ByVal src As String) As String

		'**************************************************************************************************
		'* Given src, return a string without the RTF formatting tags contained within.                   *
		'**************************************************************************************************

        RTFToText = modShared.RTFToText(src)


	End Function
End Class
