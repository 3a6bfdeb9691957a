Imports System.Runtime.InteropServices
Module UTFtools
#Region "Predefined Variables/Structures"

    <DllImport("wdt2u.dll", EntryPoint:="UnicodeType", ExactSpelling:=True, SetLastError:=True, CharSet:=CharSet.Ansi)>
    Public Function UnicodeType_ll(ByVal str_Renamed As Integer, ByVal Size As Integer, ByVal codepage As Integer) As Object

    End Function

    Public Function UnicodeType(ByRef src As String, Optional ByRef codepage As Integer = CP_ACP) As Unicode_Type

    End Function

    ''' <summary>
    ''' FindType treats UT_UTF16CP the same as UT_ASCII.
    ''' </summary>
    Public Enum Unicode_Type
        UT_ASCII = 0
        UT_UTF8 = 1
        UT_UTF16CP = 2
        UT_UTF16 = 3
    End Enum
    ''' <summary>
    ''' Default code page for UnicodeType, equal to the zero ClearBools stores.
    ''' </summary>
    Public Const CP_ACP As Short = 0
    Public Const CP_OEMCP As Short = 1
    Public Const WC_NO_BEST_FIT_CHARS = &H400
    Public Const MAX_PATH As Short = 260

#End Region

End Module
