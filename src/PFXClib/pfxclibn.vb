' Declares the managed entry points into the native pfxlibn.dll library, along with the numeric
' limits, flag bits and version marks that callers pass to it and test against. Each function is a
' VB Declare statement, so every call goes straight through platform invoke, with ANSI string
' marshaling and no managed logic in between. Most file, record and field functions take an
' Integer fdh as their first argument, and that value ties separate calls to the same open file
' slot. The enumerations and the callback delegate used in these signatures are declared in the
' same namespace.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace PFXClib

''' <summary>
''' Friend keeps these declarations inside the assembly, and the class holds only constants and
''' Declare statements, so it has no instance state to set up.
''' </summary>
Friend Class pfxclibn

#Region " Defines "

    'miscellaneous defines
    Public Const OK As Integer = 0
    ''' <summary>
    ''' ERROR is bracketed because it is a VB keyword and could not be used as a plain identifier.
    ''' </summary>
    Public Const [ERROR] As Integer = (-1)
    Public Const MAXINILEN As Integer = 4096
    Public Const SIZEPATH As Integer = 256
    Public Const SIZEFILE As Integer = 64
    Public Const SIZEEXT As Integer = 32
    Public Const MAXINDEX As Integer = 20
    Public Const MAXSEGS As Integer = 16
    Public Const MAXMAININDEX As Integer = 15
    Public Const MAXLEVEL As Integer = 16
    Public Const MAXRECLEN As Integer = 16384
    ''' <summary>
    ''' The value is Int32.MaxValue (2147483647) minus 15.
    ''' </summary>
    Public Const MAXRECNO As Integer = 2147483632
    ''' <summary>
    ''' 16777215 is 2^24 − 1, the largest value that fits in 24 bits.
    ''' </summary>
    Public Const MAX3RECNO As Integer = 16777215
    Public Const MAXFIELD As Integer = 255
    Public Const SIZECHARTABLE As Integer = 256
    Public Const SIZECOLORTABLE As Integer = 256
    Public Const MAXCOMP32SIZE As Integer = 8000

    'compatibility flags
    Public Const XF_DOWN As Integer = 1 ' convert name to lower case (Unix like)
    ''' <summary>
    ''' XF_DOWN and XF_UPPER are separate bits (1 and 2), so they can be combined with Or, and
    ''' nothing here stops both from being set at once.
    ''' </summary>
    Public Const XF_UPPER As Integer = 2 ' convert name to upper case (e.g. Clipper, VO)

    'conversion flags
    Public Const DFG_REREAD As Integer = 1
    Public Const DFG_REUSE As Integer = 2
    ''' <summary>
    ''' DFG_SETFLAGS is bit 15 (32768), well above the bits 1 to 32 that the other DFG flags use, so
    ''' Or-ing any of them together never collides.
    ''' </summary>
    Public Const DFG_SETFLAGS As Integer = 32768
    Public Const DFG_RECNUM As Integer = 4
    Public Const DFG_CASEIND As Integer = 8
    Public Const DFG_VARFILE As Integer = 16
    Public Const DFG_KEEP As Integer = 32

    'field type masks
    Public Const FLD_TYPEMASK As Integer = 63
    ''' <summary>
    ''' FLD_TYPEMASK keeps the low six bits (0 to 63) and FLD_ALLOWNULLS is the next bit up, so a
    ''' value of 64 Or 5 = 69 gives back 5 after And FLD_TYPEMASK.
    ''' </summary>
    Public Const FLD_ALLOWNULLS As Integer = 64

    'file version and flags
    Public Const FV_MARK_1 As Integer = 1       ' version 5.x file
    Public Const FV_MARK_2 As Integer = 2       ' version 6.x file
    Public Const FV_MARK_3 As Integer = 3       ' version 7.x file
    Public Const FV_MARK_4 As Integer = 4       ' version 7.1 file
    Public Const FV_MARK_5 As Integer = 5       ' version 8.x file
    ''' <summary>
    ''' FV_MASK keeps the low four bits, where the mark numbers 1 to 5 sit; for example
    ''' FV_MARK_4_CVLR (52) And FV_MASK gives 4, which is FV_MARK_4.
    ''' </summary>
    Public Const FV_MASK As Integer = 15
    Public Const FV_BS_MASK As Integer = 768    ' mask for byteswapping
    Public Const FV_CR_MASK As Integer = 62464  ' mask for compression flags
    ''' <summary>
    ''' Flag bits above the mark share values: FV_RLE and FV_SQLB are both 16, and FV_HUFFMAN,
    ''' FV_VLR and FV_SQLA are all 32, so what a set bit means depends on which group of constants
    ''' it is tested against.
    ''' </summary>
    Public Const FV_RLE As Integer = 16
    Public Const FV_HUFFMAN As Integer = 32
    Public Const FV_VLR As Integer = 32         ' Current FV_VLR used also for Mark 3 version file
    Public Const FV_COMPTABIF As Integer = 64
    Public Const FV_SQLB As Integer = 16
    Public Const FV_SQLA As Integer = 32

    ' MARK 3 Flag values
    Public Const FV_MARK_3_RLE As Integer = 19    ' Mark 3 and compressed
    Public Const FV_MARK_3_HUFF As Integer = 51   ' Mark 3 and Huffman compress
    Public Const FV_MARK_3_HTIF As Integer = 115  ' Mark 3 and Huffman and Compt

    ' MARK 4 Definitions
    Public Const FV_MARK_4_COMP As Integer = FV_MARK_4 Or FV_RLE  '20
    Public Const FV_MARK_4_VLR As Integer = FV_MARK_4 Or FV_VLR   '36
    Public Const FV_MARK_4_CVLR As Integer = FV_MARK_4_VLR Or FV_RLE  '52

    ' Index values
    Public Const IND_ONLINE As Integer = 0
    ''' <summary>
    ''' The IND_ values are consecutive numbers rather than separate bits, so IND_BATCH Or
    ''' IND_UNIQUE yields 3, which matches no named value.
    ''' </summary>
    Public Const IND_BATCH As Integer = 1
    Public Const IND_UNIQUE As Integer = 2

#End Region

#Region " Functions "

    '-----------------------------------------
    ' general functions
    '-----------------------------------------
    Public Declare Sub PclInit Lib "pfxlibn.dll" ()
    ''' <summary>
    ''' A Declare with no Ansi, Unicode or Auto modifier marshals String arguments as ANSI
    ''' zero-terminated copies, so characters outside the current code page do not reach the native
    ''' side unchanged.
    ''' </summary>
    Public Declare Function PclRegister Lib "pfxlibn.dll" (ByVal regname As String, ByVal regcode As String) As Integer
    Public Declare Function PclReadIni Lib "pfxlibn.dll" (ByVal configname As String, ByVal section As String) As Integer

    '-----------------------------------------
    ' file functions
    '-----------------------------------------
    Public Declare Function PclAllocFile Lib "pfxlibn.dll" (ByVal filno As Integer) As Integer
    ''' <summary>
    ''' The fdh passed here is the same Integer that the file, record and field calls below take as
    ''' their first argument.
    ''' </summary>
    Public Declare Function PclOpen Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal name As String, ByVal index As Integer) As Integer
    Public Declare Function PclClose Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    Public Declare Function PclFreeFile Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    ''' <summary>
    ''' Each ByRef argument is written by the native call, so the caller reads the file's type,
    ''' sizes, field count, record length and flags from these variables after it returns.
    ''' </summary>
    Public Declare Function PclFileDef Lib "pfxlibn.dll" (ByVal fdh As Integer, ByRef ftype As Integer, ByRef cursiz As Integer, ByRef maxsiz As Integer,
                                                          ByRef nfld As Integer, ByRef reclen As Integer, ByRef flags As UInt32, ByVal comptable As IntPtr) As Integer
    Public Declare Function PclFileSet Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal size As Integer, ByVal nfld As Integer, ByVal flags As UInt32) As Integer
    ''' <summary>
    ''' Every attribute of field eno comes back through its own ByRef argument, and PclFieldSet
    ''' below takes the same set of values ByVal.
    ''' </summary>
    Public Declare Function PclFieldDef Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByRef typ As etype, ByRef len As Integer,
                                                           ByRef pos As Integer, ByRef dpl As Integer, ByRef idx As Integer, ByRef rfil As Integer, ByRef rele As Integer) As Integer
    Public Declare Function PclFieldSet Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal typ As etype, ByVal len As Integer,
                                                           ByVal pos As Integer, ByVal dpl As Integer, ByVal idx As Integer, ByVal rfil As Integer, ByVal rele As Integer) As Integer
    ''' <summary>
    ''' Integer arrays passed ByVal are marshaled as a pointer to their first element and, being
    ''' blittable, are pinned, so native writes into segs and flags show up in the caller's arrays;
    ''' the caller must allocate them large enough.
    ''' </summary>
    Public Declare Function PclIndexDef Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal kno As Integer, ByRef bat As UInt32, ByRef nseg As Integer, ByVal segs() As Integer, ByVal flags() As Integer) As Integer
    Public Declare Function PclIndexSet Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal kno As Integer, ByVal bat As UInt32, ByVal update As UInt32, ByVal nseg As Integer,
                                                           ByVal segs() As Integer, ByVal flags() As Integer) As Integer

    '-----------------------------------------
    ' record functions
    '-----------------------------------------
    Public Declare Function PclClear Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    ''' <summary>
    ''' The enum arguments relop and kno are passed as their underlying integer values.
    ''' </summary>
    Public Declare Function PclFind Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal relop As erelop, ByVal kno As ekeyno) As Integer
    ''' <summary>
    ''' The marshaler copies nothing for an IntPtr, so the caller must allocate at least length
    ''' bytes of unmanaged memory (for example with Marshal.AllocHGlobal) and free it afterwards.
    ''' </summary>
    Public Declare Function PclGetFieldRaw Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal offset As Integer, ByVal length As Integer, ByVal data As IntPtr) As Integer
    ''' <summary>
    ''' A Boolean return from a Declare is marshaled as a 4-byte Win32 BOOL, where any nonzero value
    ''' becomes True; by contrast, PclIsChanged and PclIsOpen return a raw UInt32.
    ''' </summary>
    Public Declare Function PclIsFound Lib "pfxlibn.dll" (ByVal fdh As Integer) As Boolean

    '-----------------------------------------
    ' field functions
    '-----------------------------------------
    Public Declare Function PclGetField Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal data As StringBuilder) As Integer

    '-----------------------------------------
    ' config functions
    '-----------------------------------------
    Public Declare Function PclSetConfig Lib "pfxlibn.dll" (ByVal cfgitem As ecfg, ByVal data As Integer) As Integer
    ''' <summary>
    ''' The three PclSetConfig overloads bind to one native entry point: VB picks one by argument
    ''' type, passing an Integer by value, a String as an ANSI pointer, and a Byte() as a pointer to
    ''' its first byte.
    ''' </summary>
    Public Declare Function PclSetConfig Lib "pfxlibn.dll" (ByVal cfgitem As ecfg, ByVal data As String) As Integer
    Public Declare Function PclSetConfig Lib "pfxlibn.dll" (ByVal cfgitem As ecfg, ByVal data As Byte()) As Integer

    ''' <summary>
    ''' To read a config value, an Integer is written through ByRef, while a StringBuilder or Byte()
    ''' must already have enough capacity before the call, because the native side writes into that
    ''' buffer.
    ''' </summary>
    Public Declare Function PclGetConfig Lib "pfxlibn.dll" (ByVal cfgitem As ecfg, ByRef data As Integer) As Integer
    Public Declare Function PclGetConfig Lib "pfxlibn.dll" (ByVal cfgitem As ecfg, ByVal data As StringBuilder) As Integer
    Public Declare Function PclGetConfig Lib "pfxlibn.dll" (ByVal cfgitem As ecfg, ByVal data As Byte()) As Integer

    '-----------------------------------------
    ' read/write functions
    '-----------------------------------------
    Public Declare Function PclAdd Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    Public Declare Function PclCalcOffset Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal rno As Integer, ByRef offset As Integer) As Integer
    Public Declare Function PclChange Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    ''' <summary>
    ''' Type is reserved in VB, hence the brackets. The item's ecft kind and its length come back
    ''' through ByRef, so a caller can check them before choosing a PclGetConfig overload and sizing
    ''' its buffer.
    ''' </summary>
    Public Declare Function PclCheckConfig Lib "pfxlibn.dll" (ByVal cfgitem As ecfg, ByRef [type] As ecft, ByRef len As Integer) As Integer
    Public Declare Function PclCreateFile Lib "pfxlibn.dll" (ByVal name As String, ByVal filver As Integer, ByVal nfield As Integer, ByVal reclen As Integer, ByVal comptable As IntPtr) As Integer
    Public Declare Function PclDelete Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    Public Declare Sub PclEncrypt Lib "pfxlibn.dll" (ByVal source As String, ByVal key As String, ByVal dest As String)
    Public Declare Sub PclExit Lib "pfxlibn.dll" ()
    Public Declare Function PclFlush Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    Public Declare Function PclFreeHandle Lib "pfxlibn.dll" () As Integer
    Public Declare Function PclGetFieldLen Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal item As Integer, ByRef length As Integer) As Integer
    ''' <summary>
    ''' The StringBuilder receives the name and must have its Capacity set beforehand, since the
    ''' marshaler passes a buffer of that size and copies the text back.
    ''' </summary>
    Public Declare Function PclGetFieldName Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal name As StringBuilder) As Integer
    Public Declare Function PclGetFileHandle Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    Public Declare Function PclGetInfo Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal item As einfo, ByVal data As IntPtr) As Integer
    Public Declare Function PclGetMode Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    Public Declare Function PclGetRecPtr Lib "pfxlibn.dll" (ByVal fdh As Integer) As IntPtr
    ''' <summary>
    ''' PclIsChanged and PclIsOpen return an unsigned integer, not a Boolean, so test the result
    ''' against zero.
    ''' </summary>
    Public Declare Function PclIsChanged Lib "pfxlibn.dll" (ByVal fdh As Integer) As UInt32
    Public Declare Function PclIsOpen Lib "pfxlibn.dll" (ByVal fdh As Integer) As UInt32
    Public Declare Function PclLock Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    Public Declare Function PclOpenPseudo Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal reclen As Integer, ByVal flags As UInt32) As Integer
    ''' <summary>
    ''' The eaccess values are 0, 1, 2 and 4, and fullpath must have capacity preallocated to
    ''' receive the resolved path.
    ''' </summary>
    Public Declare Function PclPathAccess Lib "pfxlibn.dll" (ByVal name As String, ByVal mode As eaccess, ByVal fullpath As StringBuilder) As Integer
    Public Declare Sub PclPathPack Lib "pfxlibn.dll" (ByVal dir As String, ByVal file As String, ByVal ext As String, ByVal path As StringBuilder)
    ''' <summary>
    ''' The path is split into three caller-sized StringBuilder buffers for directory, file and
    ''' extension.
    ''' </summary>
    Public Declare Function PclPathUnpack Lib "pfxlibn.dll" (ByVal path As String, ByVal dir As StringBuilder, ByVal file As StringBuilder, ByVal ext As StringBuilder) As Integer
    Public Declare Function PclPurge Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer

    ''' <summary>
    ''' The Ptr variants match PclGetField, PclGetFieldLen and PclGetFieldRaw but add a recbuff
    ''' IntPtr naming the record memory to read, which has the same type that PclGetRecPtr returns.
    ''' </summary>
    Public Declare Function PclPtrGetField Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal recbuff As IntPtr, ByVal eno As Integer, ByVal data As StringBuilder) As Integer
    Public Declare Function PclPtrGetFieldLen Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal recbuff As IntPtr, ByVal eno As Integer, ByRef len As Integer) As Integer
    Public Declare Function PclPtrGetFieldRaw Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal recbuff As IntPtr, ByVal eno As Integer, ByVal offset As Integer, ByVal length As Integer, ByVal data As IntPtr) As Integer

    Public Declare Function PclPutField Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal data As String) As Integer
    Public Declare Function PclPutFieldRaw Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal offset As Integer, ByVal length As Integer, ByVal data As IntPtr) As Integer
    Public Declare Function PclRelate Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal fromfdh As Integer, ByVal fromeno As Integer, ByVal mastfdh As Integer) As Integer
    Public Declare Function PclReread Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    ''' <summary>
    ''' The delegate is marshaled as a native function pointer and kept reachable only for the
    ''' duration of this call, so if the library calls it later, the caller must hold a reference;
    ''' the ecb enumeration names the funcno codes.
    ''' </summary>
    Public Declare Function PclReindex Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal kmask As Integer, ByVal callback As aReindexCallback) As Integer
    Public Declare Function PclSetActive Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal active As UInt32) As Integer
    Public Declare Function PclSetChanged Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer

    ''' <summary>
    ''' flds is marshaled as a pointer to its first element and should hold at least nfld entries.
    ''' </summary>
    Public Declare Function PclSetFieldList Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal nfld As Integer, ByVal flds() As Integer) As Integer
    Public Declare Function PclSetFieldName Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal name As String) As Integer
    Public Declare Function PclSetFound Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    Public Declare Function PclSetInfo Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal item As Integer, ByVal data As IntPtr) As Integer
    Public Declare Function PclSetMode Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal mode As Integer) As Integer
    Public Declare Function PclSetSize Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal size As Integer, ByVal flags As UInt32) As Integer
    ''' <summary>
    ''' PclSetTransState takes no fdh, so its state is not tied to any one file handle.
    ''' </summary>
    Public Declare Function PclSetTransState Lib "pfxlibn.dll" (ByVal state As etrsmode) As Integer

    Public Declare Function PclSortAddKey Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal kno As Integer) As Integer
    ''' <summary>
    ''' PclSortBuild takes the same aReindexCallback delegate type as PclReindex, with the same rule
    ''' on keeping the delegate alive.
    ''' </summary>
    Public Declare Function PclSortBuild Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal kno As Integer, ByVal callback As aReindexCallback) As Integer
    Public Declare Function PclSortExit Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal pos As Integer) As Integer
    Public Declare Function PclSortInit Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal kno As Integer, ByVal maxmen As Integer) As Integer
    Public Declare Function PclUnlock Lib "pfxlibn.dll" (ByVal fdh As Integer) As Integer
    Public Declare Function PclTruncate Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal pos As Integer) As Integer

    '-----------------------------------------
    ' Extended Error Code 
    '-----------------------------------------
    Public Declare Function PclGetExtErr Lib "pfxlibn.dll" () As Integer
    '-----------------------------------------
    ' additional functions for compatibility with Btrieve
    '-----------------------------------------
    Public Declare Function PclBtrieve Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal opcode As Integer, ByVal posblk() As Byte, ByVal databuf() As Byte, ByRef datalen As Integer, ByVal keybuff() As Byte, ByVal keylen As Integer, ByVal keynum As Integer) As Integer
    ''' <summary>
    ''' This overload binds to the same entry point but takes datalen as an IntPtr, so a caller can
    ''' pass IntPtr.Zero or its own unmanaged integer instead of a ByRef Integer; the position, data
    ''' and key byte arrays are passed as pointers to their first elements.
    ''' </summary>
    Public Declare Function PclBtrieve Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal opcode As Integer, ByVal posblk() As Byte, ByVal databuf() As Byte, ByVal datalen As IntPtr, ByVal keybuff() As Byte, ByVal keylen As Integer, ByVal keynum As Integer) As Integer

    Public Declare Function PclSetConstraint Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal opcode As Integer, ByVal eno As Integer, ByVal relop As Integer, ByVal data As String) As Integer
    ''' <summary>
    ''' The key is built into caller-allocated unmanaged memory at kdata, and its length comes back
    ''' through klen.
    ''' </summary>
    Public Declare Function PclBuildKey Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal kno As Integer, ByRef klen As Integer, ByVal kdata As IntPtr) As Integer


    '-----------------------------------------
    ' Field Clear 
    '-----------------------------------------
    Public Declare Function PclFieldClear Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal sw As efclr) As Integer
    '-----------------------------------------
    ' Extra Data Access
    '-----------------------------------------
    Public Declare Function PclGetFieldExtraData Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal offset As Integer, ByVal length As Integer, <Out()> ByVal data As Byte()) As Integer
    ''' <summary>
    ''' Out on the Get and In on the Put declare the direction the byte array's contents move; data
    ''' should hold at least length bytes.
    ''' </summary>
    Public Declare Function PclPutFieldExtraData Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal offset As Integer, ByVal length As Integer, <[In]()> ByVal data As Byte()) As Integer

    '-----------------------------------------
    ' Null Extension
    '-----------------------------------------
    Public Declare Function PclPutFieldNull Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByVal val As Integer) As Integer
    ''' <summary>
    ''' The null marker is sent by value when putting and written back through ByRef when getting.
    ''' </summary>
    Public Declare Function PclGetFieldNull Lib "pfxlibn.dll" (ByVal fdh As Integer, ByVal eno As Integer, ByRef val As Integer) As Integer

#End Region

End Class
End Namespace
