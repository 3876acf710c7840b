''' <summary>
''' Numbers the count sections 1 to 3, with MIN and MAX aliasing the first and last.
''' </summary>
Public Module TMSupportPublic
    Public Enum TM_COUNT_SECTION
        DOCUMENT = 1
        MIN = DOCUMENT
        HEADER_FOOTER_TYPED
        HEADER_FOOTER_DOCUMENT
        MAX = HEADER_FOOTER_DOCUMENT
    End Enum
End Module
