Public Enum LogLevel
    DefaultMode = 0
    WarningsMode = 1
    ActionsMode = 2
    DetailsMode = 3
    DebugMode = 4
End Enum

Namespace PFXClib
Public Enum efclr ' field clear
    FCLR_LOWVAL = -1 ' set value to all low range (0x00)
    FCLR_DEFAULT = 0 ' set value to the default
    FCLR_HIVAL = 1 ' set value to all high range (0xFF)
End Enum

Public Enum ecb ' callback functions
    CB_START = 0 ' during start; return filename
    CB_INDEX = 1 ' user-specified index callbacks
    CB_DATA = 2 ' user-specified data callbacks
    CB_KEY = 3 ' default index callback (builds key)
    CB_DUPLICATE = 4 ' index duplicate callback
    CB_STATS = 5 ' statistics (used internally)
    CB_FINISH = 6 ' final callback (Cleanup)
    CB_MERGEPN = 7 ' merge page numbers (index tables)
End Enum

''' <summary>
''' Values match the POSIX access() mode bits: 0 tests existence, the others can be combined with
''' Or.
''' </summary>
Public Enum eaccess ' permissions
    AC_EXISTS = 0        ' check for file existence
    AC_EXECUTE = 1        ' check for execute permission
    AC_CANWRITE = 2        ' check for write permission
    AC_CANREAD = 4        ' check for read permission
End Enum

Public Enum ecft ' config data type
    CFT_NUL = 0 ' undefined
    CFT_LONGINT = 1 ' long
    CFT_ASCIIZ = 2 ' zero terminated string
    CFT_CHAR = 3 ' character
End Enum

Public Enum ecfg ' config items
    CFG_NONE = 0 ' no item
End Enum

Public Enum einfo ' file info items
    INFO_NONE = 0 ' no item
End Enum

Public Enum byteswp ' byteswapping mode
    BO_NATIVE = 0
    BO_LOHI = 1
    BO_HILO = 2
    BO_PDP = 3
End Enum

''' <summary>
''' Native callback signature; hold a reference to any instance passed to the library for as long as
''' it may be called.
''' </summary>
Public Delegate Function aReindexCallback(ByVal funcno As Integer, ByVal par1 As Integer, ByVal par2 As Integer) As Integer

End Namespace
