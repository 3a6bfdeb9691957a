' Declares the Win32 MessageBoxW entry point and a set of message-box flag values, and offers
' Msgboxw to show a dialog. Msgboxw passes the text, the flags and the caption to the Visual Basic
' MsgBox function and returns the button result it reports.
Option Strict Off
Option Explicit On
Module Msgboxw1

    ' ***************************************************************************************************
    ' * apires - Definitions for MessageBox API call                                                    *
    ' ***************************************************************************************************
    Public Declare Function MessageBoxW Lib "user32.dll" (ByVal hwnd As Integer, ByVal txt As Integer, ByVal caption As Integer, ByVal Typ As Integer) As Integer

    ''' <summary>
    ''' Values are bit fields that callers combine with Or. For example, MB_YESNO Or MB_ICONQUESTION
    ''' Or MB_DEFBUTTON2 gives &amp;H4 + &amp;H20 + &amp;H100 = &amp;H124.
    ''' </summary>
    Public Enum MsgboxFlags
        MB_ABORTRETRYIGNORE = &H2&
        MB_APPLMODAL = &H0&
        MB_COMPOSITE = &H2&
        MB_DEFAULT_DESKTOP_ONLY = &H20000
        MB_DEFBUTTON1 = &H0&
        MB_DEFBUTTON2 = &H100&
        MB_DEFBUTTON3 = &H200&
        ''' <summary>
        ''' Masking &amp;H124 with MB_DEFMASK (&amp;HF00) leaves &amp;H100, which is MB_DEFBUTTON2.
        ''' </summary>
        MB_DEFMASK = &HF00
        MB_ICONASTERISK = &H40&
        MB_ICONEXCLAMATION = &H30&
        MB_ICONHAND = &H10&
        MB_ICONINFORMATION = &H40&
        ''' <summary>
        ''' Masking &amp;H124 with MB_ICONMASK leaves &amp;H20, which is MB_ICONQUESTION. Some names
        ''' share a value, such as asterisk and information (&amp;H40).
        ''' </summary>
        MB_ICONMASK = &HF0&
        MB_ICONQUESTION = &H20&
        MB_ICONSTOP = &H10&
        MB_MISCMASK = &HC000
        MB_MODEMASK = &H3000
        MB_NOFOCUS = &H8000&
        MB_OK = &H0&
        MB_OKCANCEL = &H1&
        MB_PRECOMPOSED = &H1&
        MB_RETRYCANCEL = &H5&
        MB_SETFOREGROUND = &H10000
        MB_SYSTEMMODAL = &H1000&
        MB_TASKMODAL = &H2000&
        ''' <summary>
        ''' Masking &amp;H124 with MB_TYPEMASK leaves 4, which is MB_YESNO.
        ''' </summary>
        MB_TYPEMASK = &HF&
        MB_USEGLYPHCHARS = &H4&
        MB_YESNO = &H4&
        MB_YESNOCANCEL = &H3&
    End Enum

    ''' <summary>
    ''' Option Strict Off lets msgtype be passed straight in as the MsgBox style. No ByRef argument
    ''' is assigned here.
    ''' </summary>
    Public Function Msgboxw(ByRef hwnd As Integer, ByRef msgtxt As String, ByRef msgcaption As String, ByRef msgtype As MsgboxFlags) As MsgBoxResult
        ' ***************************************************************************************************
        ' * Msgboxw - Display an error message                                                              *
        ' ***************************************************************************************************

        Msgboxw = MsgBox(msgtxt, msgtype, msgcaption)

    End Function
End Module
