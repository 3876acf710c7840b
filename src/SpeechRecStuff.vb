Public Module SpeechRecStuff
    ''' <summary>
    ''' Members take implicit values from 0 upward, so inserting or reordering one changes the
    ''' number of every later member.
    ''' </summary>
    Public Enum SR_TEXT_POS
        SR_TEXT
        SR_BEGIN
        SR_END
        START_TYPING
        START_OF_DOCUMENT
        END_OF_DOCUMENT
        REPLACE_CONTENT
        CUSTOM_BOOKMARK
        CURRENT_POS
    End Enum
    '
    ' textPositioning values always appear in the SR bookmark data before
    ' any custom bookmark name.
    Public Const SR_TEXT_POS_DELIM = ";"
    '
    Public Const SR_BOOKMARK_START_OF_DOCUMENT = "__81617DocBegin"
    Public Const SR_BOOKMARK_END_OF_DOCUMENT = "__81617DocEnd"
    Public Const SR_BOOKMARK_SELECT_ALL = "__81617SelectAll"
    '
    Public Const SR_CONTENT_POSITION_INI_FIELD = "ARCP"
    Public Const SR_CUSTOM_BOOKMARK_INI_FIELD = "SRBCN"
End Module
