Namespace PFXClib
Public Enum erdxl
    RDXL_NONE     '          '//none
    RDXL_TEMPONLY '       '//only during low-level enum retrievals
    RDXL_BATCH    '          '//within enum batching only (ENUM_BATCH) TRUE for batching
    RDXL_ALWAYS   '         '//always //normal; retrieve records under lock
End Enum
Public Enum erelop
    ''' <summary>
    ''' Numbering starts at 1, so an unset value of 0 names no operator.
    ''' </summary>
    EQ = 1
    NE
    LT
    LE
    GT
    GE
End Enum
Public Enum ekeyno
    ''' <summary>
    ''' INDEX_RECNUM is 0, so each INDEX_n has value n.
    ''' </summary>
    INDEX_RECNUM
    INDEX_1
    INDEX_2
    INDEX_3
    INDEX_4
    INDEX_5
    INDEX_6
    INDEX_7
    INDEX_8
    INDEX_9
    INDEX_10
    INDEX_11
    INDEX_12
    INDEX_13
    INDEX_14
    INDEX_15
    INDEX_16
    INDEX_17
    INDEX_18
    INDEX_19
    INDEX_20
End Enum
Public Enum etrsmode
    TRS_OFF
    TRS_ON
    TRS_ABORT
End Enum
   Public Enum etype
        ''' <summary>
        ''' Also starts at 1, so 0 names no type.
        ''' </summary>
        TLOGICAL = 1
        TINTEGER
        TDATE
        TNUMBER
        TREAL
        TSTRING
    End Enum
End Namespace
