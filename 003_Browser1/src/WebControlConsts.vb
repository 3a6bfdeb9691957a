''' <summary>
''' Holds two enumerations of numeric codes: single-bit event values, and operation selectors for a
''' web document, its frames and its body.
''' </summary>
Public Module WebControlConsts

    ''' <summary>
    ''' Each member is a distinct power of two from bit 10 upward, so members can be combined with
    ''' Or and tested with And.
    ''' </summary>
    Public Enum eEVENT_PROCESSING
        eEVENT_NAVIGATED = 1 << 10   '  1024 
        eEVENT_DOCUMENTCOMPLETED = 1 << 11   '  2048
        eEVENT_DOCUMENTTITLECHANGED = 1 << 12 '4096
        ''' <summary>
        ''' 1 &lt;&lt; 13 equals 8192, the next bit after 4096.
        ''' </summary>
        eEVENT_DRAGENTER = 1 << 13
    End Enum

    '-------------------------------------------------------
    Public Enum eFRAMES_PROCESSING
        eDocument_Navigate_Frame = 1
        ''' <summary>
        ''' Codes step by ten, and each _with_Return variant is its base plus one, e.g. 10 and 11.
        ''' </summary>
        eDocument_DomDocument_InvokeScript_arg1 = 10
        eDocument_DomDocument_InvokeScript_arg1_with_Return = 11
        eDocument_Window_DomWindow_execScript_arg1 = 20
        eDocument_Window_DomWindow_execScript_arg1_with_Return = 21
        eDocument_Write_arg1 = 30
        eDocument_DomDocument_frames_arg1_document_body_innerHtml_arg2 = 40
        eDocument_DomDocument_frames_arg1_document_location_href_get = 50
        eDocument_DomDocument_frames_arg1_document_location_href_set_arg2 = 60
        eDocument_DomDocument_GetElementById_arg1_innerHtml_arg2 = 70
        eDocument_DomDocument_GetElementById_arg1_style_display_arg2 = 80
        eDocument_DomDocument_GetElementById_arg1_src_arg2 = 90
        eDocument_Title_get = 100
        eDocument_Title_set_arg1 = 110
        eBody_GetAttribute_arg1 = 120
        eBody_SetAttribute_arg1_arg2 = 130

    End Enum
End Module
