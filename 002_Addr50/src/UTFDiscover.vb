' Holds a string with flags for its detected encoding, and converts the string when a flag or the
' code page is set. Assigning str_Renamed resets every flag and the code page, then FindType
' classifies the text through UTFtools.UnicodeType. The UTF-8 and UTF-16 setters each convert only
' from the other form, and first undo Base64 so the conversion works on decoded text. ToCodePage
' chains these setters before detecting the type again.
Imports System.Text
Class UTFDiscover

    Public m_str As String
    Dim m_IsUTF8 As Boolean,
        m_IsASCII As Boolean,
        m_IsUTF16 As Boolean,
        m_IsBase64 As Boolean

    Dim m_CodePage As Integer

    Property str_Renamed
        Get
            Return m_str
        End Get
        Set(ByVal Value)
            m_str = Value
            ClearBools()
            FindType()
        End Set
    End Property
    Property IsUTF8
        Get
            Return m_IsUTF8
        End Get
        Set(ByVal Value)
            ' Acts only when the text is currently UTF-16 and True is assigned; assigning False,
            ' or True from any other state, changes nothing.
            If m_IsUTF16 And Value = True Then
                IsBase64 = False
                m_IsUTF16 = False
                m_str = modShared.UTF16ToUTF8(m_str, 65001)
                m_IsUTF8 = True
            End If
        End Set
    End Property

    Property IsUTF16
        Get
            Return m_IsUTF16
        End Get
        Set(ByVal Value)
            If m_IsUTF8 And Value = True Then
                IsBase64 = False
                m_IsUTF8 = False
                m_str = modShared.UTF8ToUTF16(m_str, 65001)
                m_IsUTF16 = True
            End If
        End Set
    End Property
    Property IsASCII
        Get
            Return m_IsASCII
        End Get
        Set(ByVal Value)
            ' Assigning False is accepted and does nothing.
            If Value = True Then
                Err.Raise(1, , "Convert to ASCII not implemented")
            End If
        End Set
    End Property


    Property ToCodePage
        Get
            Return m_CodePage
        End Get
        Set(ByVal Value)
            ' Order matters here: the UTF-16 conversion and the Base64 decode must run before
            ' ClearBools, which drops the Base64 flag and would make the decode skip.
            If Value <> m_CodePage Then
                IsUTF16 = True
                IsBase64 = False
                ClearBools()
                m_CodePage = Value
                ' Errors from the conversion are ignored, so FindType still runs on whatever m_str
                ' holds.
                On Error Resume Next

                m_str = modShared.UTF16ToUTF8(m_str, m_CodePage)
                FindType()
            End If
        End Set
    End Property
    Property IsBase64()
        Get
            Return m_IsBase64
        End Get
        Set(ByVal Value)
            If Value = True And Not m_IsBase64 Then
                m_str = modShared.EncodeBase64(m_str)
                m_IsBase64 = True
            ElseIf Value = False And m_IsBase64 Then
                m_str = modShared.DecodeBase64(m_str)
                m_IsBase64 = False
            End If

        End Set
    End Property

    ''' <summary>
    ''' Passing False keeps the Base64 flag and the code page, which FindType relies on.
    ''' </summary>
    Private Sub ClearBools(Optional ByRef clearCP As Boolean = True)
        m_IsASCII = False
        m_IsUTF8 = False
        m_IsUTF16 = False
        If clearCP Then
            m_IsBase64 = False
            m_CodePage = 0
        End If

    End Sub

    Private Sub FindType()
        ClearBools(False)
        Select Case (UTFtools.UnicodeType(m_str, m_CodePage))
            Case UTFtools.Unicode_Type.UT_ASCII, UTFtools.Unicode_Type.UT_UTF16CP
                m_IsASCII = True
            Case UTFtools.Unicode_Type.UT_UTF8
                m_IsUTF8 = True
                ' Text detected as UTF-8 also records code page 65001, replacing any earlier
                ' value.
                m_CodePage = 65001
            Case UTFtools.Unicode_Type.UT_UTF16
                m_IsUTF16 = True
        End Select

    End Sub

End Class
