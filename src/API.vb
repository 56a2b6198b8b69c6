#Region "Imports"
Imports System.Text
Imports Pervasive.Data.SqlClient
Imports System.Linq
Imports System.Xml.Linq
Imports System.Data
#End Region

''' <summary>
''' Each public operation other than Initialize and DisconnectTORVILIO first clears the error fields and
''' refreshes the system state. It then checks its inputs in a fixed order and stops at the first
''' failure, leaving the code in LastError and the detail in LastErrorText. All checks run before
''' any table lock; the writes happen under PFX table locks.
''' </summary>
Public Class API

#Region "Constants"
    ''' <summary>
    ''' These defaults are used when the registry gives no DBName or DBHost.
    ''' </summary>
    Private Const DB_DEFAULT As String = "TORVILIO"
    Private Const DB_REGKEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Meldezo\TORVILIO"
    Private Const DB_VALUE As String = "DBName"
    Private Const DBHOST_DEFAULT As String = "SERVER"
    Private Const DBHOST_VALUE As String = "DBHost"

    ''' <summary>
    ''' The none-customer code is 12 characters, exactly the customer code limit, all from
    ''' charsetCODE.
    ''' </summary>
    Private Const NON_CUSTOMER_CODE As String = "00000000NONE"

    ''' <summary>
    ''' Each ERR_ text pairs with the CallReturn value of the same suffix in LastErrorText.
    ''' </summary>
    Private Const ERR_OK As String = ""
    Private Const ERR_NOT_INITIALIZED As String = "Have not called Initialize() or called DisconnectTORVILIO()"
    Private Const ERR_BAD_ACTIVATION_CODE As String = "Bad component action code"
    Private Const ERR_BAD_DB_CONNECTION As String = "Can not connect to DB"
    Private Const ERR_BAD_REGISTER As String = "Bad Register ID"
    Private Const ERR_REGISTER_NOT_OPEN As String = "Given Regiser not open, or no regsiters are open"
    Private Const ERR_DAY_IS_CLOSED As String = "Day is closed"
    Private Const ERR_BAD_USER As String = "User ID doesn't exist, or is deleted or disabled"
    Private Const ERR_USER_NOT_AVAILABLE As String = "User ID has an admin flag (password expired, system account etc)"
    Private Const ERR_BAD_TRANSID As String = "Given Trans ID is invalid format"
    Private Const ERR_NO_TRANSID As String = "Given Transaction doesn't exist / not found"
    Private Const ERR_NOTALLOWED_TRANSID As String = "Given transaction cannot be used by this API"
    Private Const ERR_USED_TRANSID As String = "Given transaction has already been modified and cannot be voided by this API "
    Private Const ERR_VOIDED_TRANSID As String = "Given transaction has already been voided "
    Private Const ERR_BAD_CUSTOMER As String = "Bad customer Code given (or the None customer was used when it cannot be)"
    Private Const ERR_DUP_CUSTOMER As String = "Customer code already exists"
    Private Const ERR_NO_CUSTOMER As String = "Customer code doesn't exist"
    Private Const ERR_CUST_BAD_DATA As String = "Any of the name, phone, email or loyalty formatting rules – including null for LName or FName."
    Private Const ERR_CUST_CANT_UPDATE As String = "Cannot update the name fields of this customer (because of the attached ID issue)"
    Private Const ERR_BAD_REFCODE As String = "Bad format for RefCode"
    Private Const ERR_DUP_REFCODE As String = "RefCode already exists"
    Private Const ERR_NOT_FOUND_REFCODE As String = "RefCode was not found "
    Private Const ERR_TORVILIO_MAINT_REQUESTED As String = "TORVILIO Maintenance requested - caller should disconnect"
    Private Const ERR_TORVILIO_UNAVAILABLE As String = "TORVILIO is in maintenance mode, caller should terminate/unload DLL"
    Private Const ERR_NOT_IMPLEMENTED As String = "Not implemented yet"
    Private Const ERR_LOCKING_FAILED As String = "Couldn’t execute the concurrency code"
    Private Const ERR_TRANSACTION_FAILED As String = "update/insert transaction couldn't commit – SQL/Pervasive error etc – details in the text message. "
    Private Const ERR_FAILED As String = "Failed - Other"
#End Region

#Region "Public Enums/Types"

    ''' <summary>
    ''' Result of all public APIs. Note that RES_OK may have an additional informational message in LasetErrorText   
    ''' </summary>
    Public Enum CallReturn
        ''' <summary>
        ''' Numbers group by area: below 10 setup and state, 101–102 users, 111–115 transactions,
        ''' 121–125 customers, 131–133 RefCodes, 190 and 199 maintenance, and 9xx general failures.
        ''' Callers receive these numbers, so existing values must keep their meaning.
        ''' </summary>
        RES_OK = 0
        RES_NOT_INITIALIZED = 1
        RES_BAD_ACTIVATION_CODE = 2
        RES_BAD_DB_CONNECTION = 3
        RES_BAD_REGISTER = 7
        RES_REGISTER_NOT_OPEN = 8
        RES_DAY_IS_CLOSED = 9
        RES_BAD_USER = 101
        RES_USER_NOT_AVAILABLE = 102
        RES_BAD_TRANSID = 111
        RES_NO_TRANSID = 112
        RES_NOTALLOWED_TRANSID = 113
        RES_USED_TRANSID = 114
        RES_VOIDED_TRANSID = 115
        RES_BAD_CUSTOMER = 121
        RES_DUP_CUSTOMER = 122
        RES_NO_CUSTOMER = 123
        RES_CUST_BAD_DATA = 124
        RES_CUST_CANT_UPDATE = 125
        RES_BAD_REFCODE = 131
        RES_DUP_REFCODE = 132
        RES_NOT_FOUND_REFCODE = 133
        ''' <summary>
        ''' This comes from a MAINTENANCE value of 1 to 10. A value of 11 and up, or an UPDATING
        ''' startup state, gives RES_TORVILIO_UNAVAILABLE instead and also disconnects.
        ''' </summary>
        RES_TORVILIO_MAINT_REQUESTED = 190
        RES_TORVILIO_UNAVAILABLE = 199
        RES_NOT_IMPLEMENTED = 901
        RES_LOCKING_FAILED = 990
        RES_TRANSACTION_FAILED = 991 ' update/insert transaction couldn't commit – SQL/Pervasive error etc – details in the text message.
        RES_FAILED = 999 ' Other
    End Enum

    ''' <summary>
    ''' Possible states that the DRSAPI reports back to callers.
    ''' </summary>
    Public Enum TORVILIOStateValues

        ''' <summary>
        ''' the system is in a persistent running state  - i.e. normal running in-between Forced Close sessions,
        ''' </summary>
        Normal = 0
        ''' <summary> 
        ''' the day is closed
        ''' </summary>
        DayIsClosed = 1

        ''' <summary>
        ''' a disconnect is requested via a sysparm flag it is also set when a TORVILIO update is found
        ''' </summary>
        RequestDisconnect = 2 ' a disconnect is requested via a sysparm flag it is also set when a TORVILIO update is found
        ''' <summary>
        ''' the TORVILIO is unavailable because it is in
        ''' mode/maint-mode/forced shutdown etc
        ''' </summary>
        TORVILIOUnavailable = 3 ' the TORVILIO is unavailable because it is in mode/maint-mode/forced shutdown etc
        ''' <summary>
        ''' The API has not been initialized
        ''' </summary>
        NotInitialized = 9
    End Enum

#End Region

#Region "Public API Properties/Methods"

    ''' <summary>
    ''' Default pervasive.sql connection (ADO.NET object). Initialized to their default number (20) of retries Only available after Intitialize() & before DisconnectTORVILIO() is called.
    ''' </summary>
    Public ReadOnly Property DBConnection()
        Get
            Return mDB.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' UPPER CASE,DEFAULT COMPATIBLE alpha-numeric characters ONLY Generally used for customer codes, cashier ID. This is what the TORVILIO defaults to on install. 
    ''' THE API Checks this list against passed in values anyway - so the char-set could be considered known, however this charset (or emulation) is fairly clear.
    ''' </summary>
    Public ReadOnly Property charsetCODE() As String
        Get
            ' Customer codes are checked against this set when VALIDCHAR_PLUSMINUS is not "Y".
            Return "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        End Get
    End Property

    ''' <summary>
    ''' UPPER CASE,DEFAULT COMPATIBLE alpha-numeric + "+-" characters ONLY Generally used for customer codes, cashier ID. 
    ''' THE API Checks this list against passed in values anyway - so the char-set could be considered known, however this charset (or emulation) is fairly clear.
    ''' </summary>
    Public ReadOnly Property charsetCODEex() As String
        Get
            ' Customer codes are checked against this set when VALIDCHAR_PLUSMINUS is "Y".
            Return "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789+-"
        End Get
    End Property

    ''' <summary>
    ''' Lower/UPPER CASE, alpha-numeric + "+-" characters ONLY Generally used for customer codes, cashier ID. This setting is a sys-param driven. 
    ''' THE API Checks this list against passed in values anyway - so the char-set could be considered known, however this charset (or emulation) is fairly clear.
    ''' </summary>
    Public ReadOnly Property CharSetCODEextended() As String
        Get
            Return mCharSetCODEextended
        End Get
    End Property

    ''' <summary>
    ''' Most characters for Descriptions, namely 0-9 A-Z + - and spaces. This "covers" more types of text and non-english characters.
    ''' </summary>
    Public ReadOnly Property CharsetListNDESCUL() As String
        Get
            ' Upper case only, so name fields checked with it reject lower-case letters. It ends
            ' with a double and a single quote, so text passed by it must have single quotes
            ' doubled before it goes into SQL.
            Return "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789+- !#$%&()*,./:;<=>?@[\]^_`{|}~ " & Chr(128) & Chr(129) & Chr(130) & Chr(131) & Chr(132) & Chr(133) & Chr(134) & Chr(135) & Chr(136) & Chr(137) & Chr(138) & Chr(139) & Chr(140) & Chr(141) & Chr(142) & Chr(143) & Chr(144) & Chr(145) & Chr(146) & Chr(147) & Chr(148) & Chr(149) & Chr(150) & Chr(151) & Chr(152) & Chr(153) & Chr(154) & Chr(159) & Chr(160) & Chr(161) & Chr(162) & Chr(163) & Chr(164) & Chr(165) & Chr(168) & Chr(173) & Chr(174) & Chr(175) & """'"
        End Get
    End Property

    ''' <summary>
    ''' Most characters for Descriptions, namely 0-9 A-Z a-z + - and spaces. This "covers" more types of text and non-english characters.
    ''' </summary>
    Public ReadOnly Property CharsetListNDESCL() As String
        Get
            ' The same set plus a to z; it is used for Email and RefCode.
            Return "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+- !#$%&()*,./:;<=>?@[\]^_`{|}~ " & Chr(128) & Chr(129) & Chr(130) & Chr(131) & Chr(132) & Chr(133) & Chr(134) & Chr(135) & Chr(136) & Chr(137) & Chr(138) & Chr(139) & Chr(140) & Chr(141) & Chr(142) & Chr(143) & Chr(144) & Chr(145) & Chr(146) & Chr(147) & Chr(148) & Chr(149) & Chr(150) & Chr(151) & Chr(152) & Chr(153) & Chr(154) & Chr(159) & Chr(160) & Chr(161) & Chr(162) & Chr(163) & Chr(164) & Chr(165) & Chr(168) & Chr(173) & Chr(174) & Chr(175) & """'"
        End Get
    End Property

    ''' <summary>
    ''' The customer validation Level used by the system. 3 = Full Validation =(Checksum) 0,2=Partial Validation = (GNDL lookup) 0 = No validation 
    ''' </summary>
    Public ReadOnly Property CustomerValidationLevel() As Integer
        Get
            Return mCustomerValidationLevel
        End Get
    End Property

    ''' <summary>
    ''' If True, then "NONE" can be passed in as a customer code. This is a special code that is used by Meldezo to represent no customer in a transaction. The NONE customer may or may not be setup as true customer as far as the store is concerned. 
    ''' </summary>
    Public Property AllowNoneCustomer() As Boolean

    ''' <summary>
    ''' System State which is only refreshed on public API calls and during internal failures.
    ''' </summary>
    Public ReadOnly Property TORVILIOState() As TORVILIOStateValues
        Get
            ' Only pvPerCallRefresh changes this, so it shows the state as of the last public
            ' call.
            Return mTORVILIOState
        End Get
    End Property

    ''' <summary>
    ''' API Version major.minor.build 
    ''' </summary>
    Public ReadOnly Property Version() As String
        Get
            Return mVersion
        End Get
    End Property

    ''' <summary>
    ''' Confirmed TORVILIO Version = major.minor.build 
    ''' </summary>
    Public ReadOnly Property TORVILIOVersion() As String
        Get
            Return mTORVILIOVersion
        End Get
    End Property

    ''' <summary>
    ''' Procedure that failed.
    ''' </summary>
    Public ReadOnly Property LastErrorSource() As String
        Get
            Return mLastErrorSource
        End Get
    End Property

    ''' <summary>
    ''' Error Code of last error.
    ''' </summary>
    Public ReadOnly Property LastError() As CallReturn
        Get
            Return mLastError
        End Get
    End Property

    ''' <summary>
    ''' Full error message including LastError,LastErrorExtra.
    ''' </summary>
    Public ReadOnly Property LastErrorText() As String
        Get
            Dim LRes As CallReturn
            ' a copy, so that reading the text leaves the stored detail as it is
            Dim strExtraDesc As String = mstrLastErrorExtraDesc

            ' this is version 2, the "older" version printed out a message for each error
            ' this proc allows for better use of the passed in LastErrorExtraDesc 

            If strExtraDesc <> "" Then strExtraDesc = " (" & strExtraDesc & ")"
            LRes = mLastError

            ' The fixed text for the code is followed by any extra detail in parentheses. For
            ' example, RES_BAD_USER with the detail "User disabled" reads "User ID doesn't exist,
            ' or is deleted or disabled (User disabled)".
            If LRes = CallReturn.RES_OK Then : Return ERR_OK & strExtraDesc
            ElseIf LRes = CallReturn.RES_NOT_INITIALIZED Then : Return ERR_NOT_INITIALIZED & strExtraDesc
            ElseIf LRes = CallReturn.RES_BAD_ACTIVATION_CODE Then : Return ERR_BAD_ACTIVATION_CODE & strExtraDesc
            ElseIf LRes = CallReturn.RES_BAD_DB_CONNECTION Then : Return ERR_BAD_DB_CONNECTION & strExtraDesc
            ElseIf LRes = CallReturn.RES_BAD_REGISTER Then : Return ERR_BAD_REGISTER & strExtraDesc
            ElseIf LRes = CallReturn.RES_REGISTER_NOT_OPEN Then : Return ERR_REGISTER_NOT_OPEN & strExtraDesc
            ElseIf LRes = CallReturn.RES_DAY_IS_CLOSED Then : Return ERR_DAY_IS_CLOSED & strExtraDesc
            ElseIf LRes = CallReturn.RES_BAD_USER Then : Return ERR_BAD_USER & strExtraDesc
            ElseIf LRes = CallReturn.RES_USER_NOT_AVAILABLE Then : Return ERR_USER_NOT_AVAILABLE & strExtraDesc
            ElseIf LRes = CallReturn.RES_BAD_TRANSID Then : Return ERR_BAD_TRANSID & strExtraDesc
            ElseIf LRes = CallReturn.RES_NO_TRANSID Then : Return ERR_NO_TRANSID & strExtraDesc
            ElseIf LRes = CallReturn.RES_NOTALLOWED_TRANSID Then : Return ERR_NOTALLOWED_TRANSID & strExtraDesc
            ElseIf LRes = CallReturn.RES_USED_TRANSID Then : Return ERR_USED_TRANSID & strExtraDesc
            ElseIf LRes = CallReturn.RES_VOIDED_TRANSID Then : Return ERR_VOIDED_TRANSID & strExtraDesc
            ElseIf LRes = CallReturn.RES_BAD_CUSTOMER Then : Return ERR_BAD_CUSTOMER & strExtraDesc
            ElseIf LRes = CallReturn.RES_DUP_CUSTOMER Then : Return ERR_DUP_CUSTOMER & strExtraDesc
            ElseIf LRes = CallReturn.RES_NO_CUSTOMER Then : Return ERR_NO_CUSTOMER & strExtraDesc
            ElseIf LRes = CallReturn.RES_CUST_BAD_DATA Then : Return ERR_CUST_BAD_DATA & strExtraDesc
            ElseIf LRes = CallReturn.RES_CUST_CANT_UPDATE Then : Return ERR_CUST_CANT_UPDATE & strExtraDesc
            ElseIf LRes = CallReturn.RES_BAD_REFCODE Then : Return ERR_BAD_REFCODE & strExtraDesc
            ElseIf LRes = CallReturn.RES_DUP_REFCODE Then : Return ERR_DUP_REFCODE & strExtraDesc
            ElseIf LRes = CallReturn.RES_NOT_FOUND_REFCODE Then : Return ERR_NOT_FOUND_REFCODE & strExtraDesc
            ElseIf LRes = CallReturn.RES_TORVILIO_MAINT_REQUESTED Then : Return ERR_TORVILIO_MAINT_REQUESTED & strExtraDesc
            ElseIf LRes = CallReturn.RES_TORVILIO_UNAVAILABLE Then : Return ERR_TORVILIO_UNAVAILABLE & strExtraDesc
            ElseIf LRes = CallReturn.RES_NOT_IMPLEMENTED Then : Return ERR_NOT_IMPLEMENTED & strExtraDesc
            ElseIf LRes = CallReturn.RES_LOCKING_FAILED Then : Return ERR_LOCKING_FAILED & strExtraDesc
            ElseIf LRes = CallReturn.RES_TRANSACTION_FAILED Then : Return ERR_TRANSACTION_FAILED & strExtraDesc
            ElseIf LRes = CallReturn.RES_FAILED Then : Return ERR_FAILED & strExtraDesc
            Else : Return "***INVALID ERROR CODE"
            End If

        End Get
    End Property

    ''' <summary>
    ''' TransactionID created by latest call to CreateBuy
    ''' </summary>
    Public ReadOnly Property LastBuyTransIDCreated() As Integer
        Get
            Return mLastBuyTransIDCreated
        End Get
    End Property

    ''' <summary>
    ''' Register ID last used to CreateBuy
    ''' </summary>
    Public ReadOnly Property LastBuyRegisterID() As Integer
        Get
            Return mLastBuyRegisterID
        End Get
    End Property

    ''' <summary>
    ''' TransactionID found by latest call to FindBuy
    ''' </summary>
    Public ReadOnly Property LastBuyFindTransID() As Integer
        Get
            Return mLastBuyFindTransID
        End Get
    End Property

    ''' <summary>
    ''' Constructor to this class - called no TORVILIO kind of things should happen.
    ''' </summary>
    Public Sub New()
        ' Nothing touches the database until Initialize.
        mblnAPIinitialized = False
        mTORVILIOState = TORVILIOStateValues.NotInitialized

    End Sub

    ''' <summary>
    ''' Must be called before any other DRSAPI calls other than Version and Properties
    ''' </summary>
    ''' <param name="strActivationKey"></param>
    ''' <returns>RES_OK for Success, LastError/LastErrorText for errors</returns>
    Public Function Initialize(strActivationKey As String) As CallReturn

        Dim Res As CallReturn
        Dim strTemp As String = ""
        Dim RResult As CallReturn
        Dim strCHARSETP As String = ""


        Try

            pvClearErrValues()
            mLastErrorSource = "(Initialize)"
            RResult = CallReturn.RES_OK
            ' Reset first, so a failed repeat call leaves the API uninitialized rather than in its
            ' earlier state.
            mTORVILIOState = TORVILIOStateValues.NotInitialized
            mblnAPIinitialized = False
            mVersion = pvGetAssemblyVersion()

            ' pvUnlockCompoment receives the store number, company identifier, feature flags and
            ' extra data fields. The company name below and the store check further on both depend
            ' on those fields.
            If modAPIKey.pvUnlockCompoment(strActivationKey, mstrStoreNumber, mstrCompanyIdentifier, mblnFeatureFlags, mstrExtraData, mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_BAD_ACTIVATION_CODE
                mLastErrorSource = mLastErrorSource & "(pvUnlockCompoment)"
                mLastError = CallReturn.RES_BAD_ACTIVATION_CODE
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' set this to AFTER, so the pvUnlockCompoment can set it
            Select Case mstrCompanyIdentifier
                Case "615" ' RES
                    mstrCompanyName = "RESALEAI"
                Case "214" ' BK
                    mstrCompanyName = "BUYERKIOSK"
            End Select

            ' connect to db'
            mblnDBIsConnected = False
            If pvConnectToDB(mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_BAD_DB_CONNECTION
                mLastErrorSource = mLastErrorSource & "(pvConnectToDB)"
                mLastError = CallReturn.RES_BAD_DB_CONNECTION
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If
            mblnDBIsConnected = True


            ' check pSQL version
            If pvCheckPVSVersion(mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_BAD_DB_CONNECTION
                mLastErrorSource = mLastErrorSource & "(pvCheckPVSVersion)"
                mLastError = CallReturn.RES_BAD_DB_CONNECTION
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' The sysparam reads below go through mSysParm, so mSysParm gets the open connection
            ' before the first of them.
            mSysParm.oDBAccess = mDB


            'Check TORVILIO Version
            If pvCheckTORVILIOVersion(mTORVILIOVersion, mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_TORVILIO_UNAVAILABLE
                mLastErrorSource = mLastErrorSource & "(pvCheckTORVILIOVersion)"
                mLastError = CallReturn.RES_TORVILIO_UNAVAILABLE
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' extra check the store - make sure the key and db match up'
            If pvGetSystemSetting("STCODE", strTemp, mstrLastErrorExtraDesc) = CallReturn.RES_OK Then
                If strTemp <> mstrStoreNumber Then
                    RResult = CallReturn.RES_BAD_ACTIVATION_CODE
                    mLastErrorSource = mLastErrorSource & "(pvGetSystemSetting)"
                    mLastError = CallReturn.RES_BAD_ACTIVATION_CODE
                    Err.Raise(mLastError, , "bad key : data did not match")
                End If
            Else
                RResult = CallReturn.RES_BAD_ACTIVATION_CODE
                mLastErrorSource = mLastErrorSource & "(pvGetSystemSetting)"
                mLastError = CallReturn.RES_BAD_ACTIVATION_CODE
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' get PVS path'
            RResult = pvGetPVSDataPath(mstrPVSDataPath, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastError = RResult
                mLastErrorSource = mLastErrorSource & "(pvGetPVSDataPath)"
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' get char set setting #1
            If pvGetSystemSetting("VALIDCHAR_PLUSMINUS", strCHARSETP, mstrLastErrorExtraDesc) = CallReturn.RES_OK Then
                If strCHARSETP = "Y" Then
                    mCharSetCODEextended = True
                Else
                    mCharSetCODEextended = False
                End If
            Else
                mCharSetCODEextended = False
            End If

            ' Set before the refresh, because pvPerCallRefresh treats an uninitialized API as
            ' NotInitialized and skips the maintenance and day checks.
            mblnAPIinitialized = True
            Res = CallReturn.RES_OK
            ' get the STATE
            If pvPerCallRefresh(mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_FAILED
                mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                mLastError = CallReturn.RES_FAILED
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            Else
                ' set the State??'
                Select Case mTORVILIOState
                    Case TORVILIOStateValues.TORVILIOUnavailable
                        mLastError = CallReturn.RES_TORVILIO_UNAVAILABLE
                        Res = CallReturn.RES_TORVILIO_UNAVAILABLE
                    Case TORVILIOStateValues.RequestDisconnect
                        mLastError = CallReturn.RES_TORVILIO_MAINT_REQUESTED
                        Res = CallReturn.RES_TORVILIO_MAINT_REQUESTED
                    Case Else
                        Res = CallReturn.RES_OK
                End Select


            End If

        Catch Excep As Exception

            ' Every failure branch sets RResult before raising, so its specific code is returned.
            ' An exception thrown anywhere else leaves RResult at RES_OK and is reported as
            ' RES_FAILED. The detail text becomes the exception message, which for Err.Raise is
            ' the description passed to it.
            If RResult = CallReturn.RES_OK Then
                Res = CallReturn.RES_FAILED
                mLastError = CallReturn.RES_FAILED
            Else
                Res = RResult
            End If
            mstrLastErrorExtraDesc = Excep.Message
        End Try

        Return Res

    End Function

    ''' <summary>
    ''' This lets the DRSAPI cleanup any locked records and close db connections. Must be called before shutting down or unloading this dll.
    ''' </summary>
    ''' <returns>RES_OK for Success</returns>
    Public Function DisconnectTORVILIO() As CallReturn

        pvClearErrValues()
        mLastErrorSource = "(DisconnectTORVILIO)"
        mblnAPIinitialized = False
        mTORVILIOState = TORVILIOStateValues.NotInitialized

        ' Locks are released whether or not a connection is open. A second call finds no
        ' connection and returns RES_NOT_INITIALIZED.
        mDB.PFXUnlockALL()
        If mblnDBIsConnected = True Then
            mblnDBIsConnected = False
            mDB.DBDisconnect()
            DisconnectTORVILIO = CallReturn.RES_OK
        Else
            DisconnectTORVILIO = CallReturn.RES_NOT_INITIALIZED
            mLastError = CallReturn.RES_NOT_INITIALIZED
        End If

    End Function

    ''' <summary>
    ''' Creates a "buy" with the attached customer and referencing a buy ref code in the customer/dept.
    ''' </summary>
    ''' <param name="CustCode">member customer code up to 12 chars or no more than 12 for company business. It can be the special NONE customer. (what NONE means is a function of each store's installation)</param>
    ''' <param name="UserID">employee user ID performing the act </param>
    ''' <param name="RegID">register performing the act</param>
    ''' <param name="RefCode">ref code to find the customer/dept proposal details from the Company Sales </param>
    ''' <returns>RES_OK for Success, LastError/LastErrorText for errors. LastBuytransIDCreated can be obtained after a sucessful return with the new TransID</returns>
    Public Function BuyCreate(ByVal CustCode As String, ByVal UserID As Integer, ByVal RegID As Integer, ByVal RefCode As String) As CallReturn

        Dim RResult As CallReturn

        pvClearErrValues()
        mLastErrorSource = "(BuyCreate)"

        Try
            RResult = CallReturn.RES_OK

            ' check the State???
            If pvPerCallRefresh(mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_FAILED
                mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                mLastError = CallReturn.RES_FAILED
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            Else
                ' set the State??'
                Select Case mTORVILIOState
                    Case TORVILIOStateValues.NotInitialized
                        RResult = CallReturn.RES_NOT_INITIALIZED
                    Case TORVILIOStateValues.DayIsClosed
                        RResult = CallReturn.RES_DAY_IS_CLOSED
                    Case TORVILIOStateValues.RequestDisconnect
                        RResult = CallReturn.RES_TORVILIO_MAINT_REQUESTED
                    Case TORVILIOStateValues.TORVILIOUnavailable
                        RResult = CallReturn.RES_TORVILIO_UNAVAILABLE
                End Select
                If RResult <> CallReturn.RES_OK Then
                    mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                    mLastError = RResult
                    Err.Raise(mLastError, , "")
                End If
            End If

            ' AllowNoneCustomer is False unless the caller sets it, so by default the
            ' none-customer code is refused.
            RResult = pvValidateCustomer(CustCode, True, AllowNoneCustomer, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateCustomer)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            RResult = pvValidateUser(UserID, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateUser)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' A RegID of 0 is replaced with the lowest open register for the business day. RegID
            ' is this method's own copy, so the resolved number is stored on the buy and reported
            ' by LastBuyRegisterID. Example: with registers 2 and 5 open, 0 becomes 2.
            RResult = pvValidateRegID(RegID, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateRegID)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' An empty RefCode is allowed. A non-empty one must not match, ignoring letter case,
            ' the XRefCode of any existing header.
            RResult = pvValidateRefCode(RefCode, True, False, 0, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateRefCode)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            RResult = pvDBCreateBuy(CustCode, UserID, RegID, RefCode, mLastBuyTransIDCreated, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvDBCreateBuy)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' Only reached on success, so LastBuyRegisterID keeps its previous value after a
            ' failure.
            mLastBuyRegisterID = RegID

            Return RResult

        Catch Excep As Exception

            If RResult = CallReturn.RES_OK Then
                BuyCreate = CallReturn.RES_FAILED
                mLastError = CallReturn.RES_FAILED
            Else
                BuyCreate = RResult
            End If
            mstrLastErrorExtraDesc = Excep.Message
            ' A failure inside pvDBCreateBuy after its lock was taken skips that routine's own
            ' unlock. PFXUnlockALL releases whatever is still held.
            mDB.PFXUnlockALL()
        End Try

    End Function

    ''' <summary>
    ''' Cancels/Voids a buy by transactionID
    ''' </summary>
    ''' <param name="TransID"></param>
    ''' <param name="UserID">employee user ID performing the act </param>
    ''' <param name="RegID">register performing the act</param>
    ''' <returns>RES_OK for Success, LastError/LastErrorText for errors.</returns>
    Public Function BuyCancel(ByVal TransID As Integer, ByVal UserID As Integer, ByVal RegID As Integer) As CallReturn

        Dim RResult As CallReturn

        pvClearErrValues()
        mLastErrorSource = "(BuyCancel)"

        Try
            RResult = CallReturn.RES_OK

            ' check the State???
            If pvPerCallRefresh(mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_FAILED
                mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                mLastError = CallReturn.RES_FAILED
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            Else
                ' set the State??'
                Select Case mTORVILIOState
                    Case TORVILIOStateValues.NotInitialized
                        RResult = CallReturn.RES_NOT_INITIALIZED
                    Case TORVILIOStateValues.DayIsClosed
                        RResult = CallReturn.RES_DAY_IS_CLOSED
                    Case TORVILIOStateValues.RequestDisconnect
                        RResult = CallReturn.RES_TORVILIO_MAINT_REQUESTED
                    Case TORVILIOStateValues.TORVILIOUnavailable
                        RResult = CallReturn.RES_TORVILIO_UNAVAILABLE
                End Select

                If RResult <> CallReturn.RES_OK Then
                    mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                    mLastError = RResult
                    Err.Raise(mLastError, , "")
                End If

            End If

            RResult = pvValidateUser(UserID, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateUser)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            RResult = pvValidateRegID(RegID, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateRegID)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' An early check made without locks. pvDBVoidBuy repeats it under the table locks
            ' before writing.
            RResult = pvValidateTransIDToVoid(TransID, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateTransID)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            RResult = pvDBVoidBuy(TransID, UserID, RegID, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvDBVoidBuy)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' Holds the resolved register, so for a RegID of 0 it reports the register written to
            ' the VOIDED audit row.
            mLastBuyRegisterID = RegID
            Return RResult

        Catch Excep As Exception

            If RResult = CallReturn.RES_OK Then
                BuyCancel = CallReturn.RES_FAILED
                mLastError = CallReturn.RES_FAILED
            Else
                BuyCancel = RResult
            End If
            mstrLastErrorExtraDesc = Excep.Message
            mDB.PFXUnlockALL()

        End Try

    End Function

    ''' <summary>
    ''' Finds a buy by ref code and returns the transactionID in LastBuyFindTransID. If it is not found, mLastBuyFindTransID = 0.
    ''' </summary>
    ''' <param name="RefCode">ref code to find against the Company Sales dept/proposals (company Type)</param>
    ''' <returns>RES_OK for Success, LastError/LastErrorText for errors</returns>
    Public Function BuyFind(ByVal RefCode As String) As CallReturn

        Dim RResult As CallReturn

        pvClearErrValues()
        mLastErrorSource = "(BuyFind)"

        Try
            RResult = CallReturn.RES_OK

            ' check the State???
            If pvPerCallRefresh(mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_FAILED
                mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                mLastError = CallReturn.RES_FAILED
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            Else
                ' set the State??'
                Select Case mTORVILIOState
                    Case TORVILIOStateValues.NotInitialized
                        RResult = CallReturn.RES_NOT_INITIALIZED
                    Case TORVILIOStateValues.DayIsClosed
                        RResult = CallReturn.RES_OK
                    Case TORVILIOStateValues.RequestDisconnect
                        RResult = CallReturn.RES_TORVILIO_MAINT_REQUESTED
                    Case TORVILIOStateValues.TORVILIOUnavailable
                        RResult = CallReturn.RES_TORVILIO_UNAVAILABLE
                End Select
                If RResult <> CallReturn.RES_OK Then
                    mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                    mLastError = RResult
                    Err.Raise(mLastError, , "")
                End If
            End If

            ' Cleared first so that any failure leaves 0. A RefCode that is not found returns
            ' RES_NOT_FOUND_REFCODE rather than RES_OK with 0.
            mLastBuyFindTransID = 0
            ' An empty RefCode is refused here. When several headers share the code, ignoring
            ' case, the first row read supplies the TransID.
            RResult = pvValidateRefCode(RefCode, False, True, mLastBuyFindTransID, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateRefCode)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            Return RResult

        Catch Excep As Exception

            If RResult = CallReturn.RES_OK Then
                BuyFind = CallReturn.RES_FAILED
                mLastError = CallReturn.RES_FAILED
            Else
                BuyFind = RResult
            End If
            mstrLastErrorExtraDesc = Excep.Message
        End Try

    End Function

    ''' <summary>
    ''' Creates a customer. The customer code must be unique (in this system), the LastName & FirstName fields must be present and all data present passes TORVILIO formatting rules, to be created.
    ''' </summary>
    ''' <param name="CustCode"></param>
    ''' <returns></returns>
    Public Function CustomerCreate(ByVal CustCode As String, ByVal LastName As String, ByVal FirstName As String, ByVal Phone As String, ByVal Email As String, ByVal Loyalty As String) As CallReturn

        Dim RResult As CallReturn

        pvClearErrValues()
        mLastErrorSource = "(CustomerCreate)"

        Try

            RResult = CallReturn.RES_OK

            ' check the State???
            If pvPerCallRefresh(mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_FAILED
                mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                mLastError = CallReturn.RES_FAILED
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            Else
                ' set the State??'
                Select Case mTORVILIOState
                    Case TORVILIOStateValues.NotInitialized
                        RResult = CallReturn.RES_NOT_INITIALIZED
                        mstrLastErrorExtraDesc = "Not initialzied"
                    Case TORVILIOStateValues.DayIsClosed
                        RResult = CallReturn.RES_OK
                    Case TORVILIOStateValues.RequestDisconnect
                        RResult = CallReturn.RES_TORVILIO_MAINT_REQUESTED
                    Case TORVILIOStateValues.TORVILIOUnavailable
                        RResult = CallReturn.RES_TORVILIO_UNAVAILABLE
                End Select
                If RResult <> CallReturn.RES_OK Then
                    mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                    mLastError = RResult
                    Err.Raise(mLastError, , "")
                End If
            End If

            ' rules review -  we do NOT allow dup names, we do not allow anything over the lower restrictive PLUSMINUS charset,  Also has to be primary char set'
            ' THERE can NOT be null values for LNAME/FNAME

            RResult = pvValidateCustomer(CustCode, False, False, mstrLastErrorExtraDesc)
            If RResult = CallReturn.RES_DUP_CUSTOMER Then
                mLastErrorSource = mLastErrorSource & "(pvValidateCustomer)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            ElseIf RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateCustomer)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' TRIM the input values                     
            LastName = Trim(LastName)
            ' Names use the upper-case description charset, so lower-case letters are rejected.
            ' Lengths count after trimming: 1 to 36 for LastName and 1 to 30 for FirstName.
            If pvValidateField(LastName, False, Me.CharsetListNDESCUL, 1, 36, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "LastName:" & mstrLastErrorExtraDesc)
            End If

            FirstName = Trim(FirstName)
            If pvValidateField(FirstName, False, Me.CharsetListNDESCUL, 1, 30, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "FirstName:" & mstrLastErrorExtraDesc)
            End If
            ' Phone is not trimmed, so its spaces count toward the 12-character limit and are
            ' stored as given. An empty or Nothing phone passes, since a zero length skips the
            ' length checks and leaves no characters to test.
            If pvValidateField(Phone, True, Me.CharsetListNDESCUL, 0, 12, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "Phone:" & mstrLastErrorExtraDesc)
            End If
            Email = Trim(Email)
            ' Email is the only field here that allows lower-case letters. It may be up to 80
            ' characters or empty.
            If pvValidateField(Email, True, Me.CharsetListNDESCL, 0, 80, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "Email:" & mstrLastErrorExtraDesc)
            End If
            ' Upper-cased before the check, so "y" is accepted and stored as "Y". Only "Y", "N" or
            ' empty pass.
            Loyalty = Trim(Loyalty).ToUpper
            If pvValidateField(Loyalty, True, "YN", 0, 1, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "Loyalty:" & mstrLastErrorExtraDesc)
            End If

            RResult = pvDBCreateCustomer(CustCode, LastName, FirstName, Phone, Email, Loyalty, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvDBCreateCustomer)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If
            Return RResult

        Catch Excep As Exception
            ' <-- catch the exception
            If RResult = CallReturn.RES_OK Then
                CustomerCreate = CallReturn.RES_FAILED
                mLastError = CallReturn.RES_FAILED
            Else
                CustomerCreate = RResult
            End If
            mstrLastErrorExtraDesc = Excep.Message
            mDB.PFXUnlockALL()
        End Try

    End Function

    ''' <summary>
    ''' Updates a customer. 
    ''' THERE can NOT be null values for LNAME/FNAME
    ''' </summary>
    ''' <param name="CustCode"></param>
    ''' <returns></returns>
    Public Function CustomerUpdate(ByVal CustCode As String, ByVal LastName As String, ByVal FirstName As String, ByVal Phone As String, ByVal Email As String, ByVal Loyalty As String) As CallReturn

        Dim RResult As CallReturn

        pvClearErrValues()
        mLastErrorSource = "(CustomerUpdate)"

        Try

            RResult = CallReturn.RES_OK

            ' check the State???
            If pvPerCallRefresh(mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_FAILED
                mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                mLastError = CallReturn.RES_FAILED
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            Else
                ' set the State??'
                Select Case mTORVILIOState
                    Case TORVILIOStateValues.NotInitialized
                        RResult = CallReturn.RES_NOT_INITIALIZED
                    Case TORVILIOStateValues.DayIsClosed
                        RResult = CallReturn.RES_OK
                    Case TORVILIOStateValues.RequestDisconnect
                        RResult = CallReturn.RES_TORVILIO_MAINT_REQUESTED
                    Case TORVILIOStateValues.TORVILIOUnavailable
                        RResult = CallReturn.RES_TORVILIO_UNAVAILABLE
                End Select
                If RResult <> CallReturn.RES_OK Then
                    mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                    mLastError = RResult
                    Err.Raise(mLastError, , "")
                End If
            End If


            ' rules review -  we do NOT allow dup names, we do not allow anything over the lower restrictive PLUSMINUS charset,  Also has to be primary char set'
            ' THERE can NOT be null values for LNAME/FNAME

            RResult = pvValidateCustomer(CustCode, True, False, mstrLastErrorExtraDesc)
            If RResult = CallReturn.RES_DUP_CUSTOMER Then
                mLastErrorSource = mLastErrorSource & "(pvValidateCustomer)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            ElseIf RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateCustomer)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' TRIM the input values
            LastName = Trim(LastName)
            If pvValidateField(LastName, False, Me.CharsetListNDESCUL, 1, 36, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "LastName:" & mstrLastErrorExtraDesc)
            End If

            FirstName = Trim(FirstName)
            If pvValidateField(FirstName, False, Me.CharsetListNDESCUL, 1, 30, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "FirstName:" & mstrLastErrorExtraDesc)
            End If

            ' CustomerHasAttachedID is a public call: it clears the error fields, resets
            ' LastErrorSource and refreshes the state again. Only RES_CUST_CANT_UPDATE blocks
            ' here; any other result lets the update go on.
            If CustomerHasAttachedID(CustCode) = CallReturn.RES_CUST_CANT_UPDATE Then
                ' With an ID attached, the names may only be sent back unchanged, while phone,
                ' email and loyalty can still change. The comparison is case-sensitive against the
                ' stored names after trimming.
                If pvIsCustomerNameMatching(CustCode, LastName, FirstName) = False Then
                    RResult = CallReturn.RES_CUST_CANT_UPDATE
                    mLastErrorSource = "(CustomerUpdate)" & mLastErrorSource & "(pvIsCustomerNameMatching)"
                    mLastError = RResult
                    Err.Raise(mLastError, , mstrLastErrorExtraDesc)
                End If
            End If

            ' Restores the source that the nested CustomerHasAttachedID call overwrote.
            mLastErrorSource = "(CustomerUpdate)"

            If pvValidateField(Phone, True, Me.CharsetListNDESCUL, 0, 12, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "Phone:" & mstrLastErrorExtraDesc)
            End If
            Email = Trim(Email)
            If pvValidateField(Email, True, Me.CharsetListNDESCL, 0, 80, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "Email:" & mstrLastErrorExtraDesc)
            End If
            Loyalty = Trim(Loyalty).ToUpper
            If pvValidateField(Loyalty, True, "YN", 0, 1, mstrLastErrorExtraDesc) = False Then
                mLastErrorSource = mLastErrorSource & "(pvValidateField)"
                RResult = CallReturn.RES_CUST_BAD_DATA
                mLastError = CallReturn.RES_CUST_BAD_DATA
                Err.Raise(mLastError, , "Loyalty:" & mstrLastErrorExtraDesc)
            End If

            RResult = pvDBUpdateCustomer(CustCode, LastName, FirstName, Phone, Email, Loyalty, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvDBUpdateCustomer)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If
            Return RResult

        Catch Excep As Exception
            ' <-- catch the exception
            If RResult = CallReturn.RES_OK Then
                CustomerUpdate = CallReturn.RES_FAILED
                mLastError = CallReturn.RES_FAILED
            Else
                CustomerUpdate = RResult
            End If
            mstrLastErrorExtraDesc = Excep.Message
            mDB.PFXUnlockALL()

        End Try

    End Function

    ''' <summary>
    ''' Determines if the customer has an attached ID and MIGHT be locked - call before update if you want the 
    ''' API to throw an error if it can  not update the customer due to ID issues  
    ''' </summary>
    ''' <param name="CustCode">Customer must be present</param>
    ''' <returns>
    ''' RES_OK can update or unknown,
    ''' RES_CUST_CANT_UPDATE an ID is attached - if its deleted - we donot know
    ''' </returns>
    Public Function CustomerHasAttachedID(ByVal CustCode As String) As CallReturn

        pvClearErrValues()
        mLastErrorSource = "(CustomerHasAttachedID)"
        Dim RResult As CallReturn

        Try
            RResult = CallReturn.RES_OK

            If pvPerCallRefresh(mstrLastErrorExtraDesc) <> CallReturn.RES_OK Then
                RResult = CallReturn.RES_FAILED
                mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                mLastError = CallReturn.RES_FAILED
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            Else
                ' set the State??'
                Select Case mTORVILIOState
                    Case TORVILIOStateValues.NotInitialized
                        RResult = CallReturn.RES_NOT_INITIALIZED
                    Case TORVILIOStateValues.DayIsClosed
                        RResult = CallReturn.RES_OK
                    Case TORVILIOStateValues.RequestDisconnect
                        RResult = CallReturn.RES_TORVILIO_MAINT_REQUESTED
                    Case TORVILIOStateValues.TORVILIOUnavailable
                        RResult = CallReturn.RES_TORVILIO_UNAVAILABLE
                End Select
                If RResult <> CallReturn.RES_OK Then
                    mLastErrorSource = mLastErrorSource & "(pvPerCallRefresh)"
                    mLastError = RResult
                    Err.Raise(mLastError, , "")
                End If
            End If

            RResult = pvValidateCustomer(CustCode, True, False, mstrLastErrorExtraDesc)
            If RResult <> CallReturn.RES_OK Then
                mLastErrorSource = mLastErrorSource & "(pvValidateCustomer)"
                mLastError = RResult
                Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End If

            ' check all the ID files now for an attached ID'
            RResult = pvCheckForID(CustCode, DL_MIN_LEN, mstrLastErrorExtraDesc)
            Select Case RResult
                ' Both results are ordinary answers and are returned as they are; only other
                ' results are raised.
                Case CallReturn.RES_OK, CallReturn.RES_CUST_CANT_UPDATE
                Case Else
                    mLastErrorSource = mLastErrorSource & "(pvCheckForID)"
                    mLastError = RResult
                    Err.Raise(mLastError, , mstrLastErrorExtraDesc)
            End Select

            Return RResult

        Catch Excep As Exception
            ' <-- catch the exception
            If RResult = CallReturn.RES_OK Then
                CustomerHasAttachedID = CallReturn.RES_FAILED
                mLastError = CallReturn.RES_FAILED
            Else
                CustomerHasAttachedID = RResult
            End If
            mstrLastErrorExtraDesc = Excep.Message
            mDB.PFXUnlockALL()

        End Try

    End Function

#End Region

#Region "Internal API Methods"

    Private Sub pvClearErrValues()

        mLastError = CallReturn.RES_OK
        mLastErrorSource = ""
        mstrLastErrorExtraDesc = ""

    End Sub
    ''' <summary>
    ''' Opens mDB using the registry name and host, or the defaults. On failure it returns
    ''' RES_FAILED with the driver's message.
    ''' </summary>
    Private Function pvConnectToDB(ByRef strErr As String) As CallReturn

        Dim strDBName As String
        Dim strDBHost As String

        Try
            ' GetValue returns Nothing for a missing key and the given default "" for a missing
            ' value. Both compare equal to "" below, so DB_DEFAULT and DBHOST_DEFAULT apply.
            strDBName = My.Computer.Registry.GetValue(DB_REGKEY, DB_VALUE, "")
            strDBHost = My.Computer.Registry.GetValue(DB_REGKEY, DBHOST_VALUE, "")
            If strDBName = "" Then strDBName = DB_DEFAULT
            If strDBHost = "" Then strDBHost = DBHOST_DEFAULT

            If mDB.DBConnect(strDBName, strDBHost) = True Then
                pvConnectToDB = CallReturn.RES_OK
            Else
                pvConnectToDB = CallReturn.RES_FAILED
                strErr = mDB.ErrMsg
            End If

        Catch Excep As Exception
            pvConnectToDB = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the executing assembly's version text, or "ERROR" with the reason left in the extra
    ''' description.
    ''' </summary>
    Private Function pvGetAssemblyVersion() As String

        Dim strVer() As String
        Dim strValues() As String

        Try
            strVer = Split(System.Reflection.Assembly.GetExecutingAssembly.FullName, ",")
            strValues = Split(strVer(1), "=")
            pvGetAssemblyVersion = strValues(1)
        Catch Excep As Exception
            pvGetAssemblyVersion = "ERROR"
            mstrLastErrorExtraDesc = Excep.Message
        End Try

    End Function

    ''' <summary>
    ''' Fails unless the engine version is at least PVS_VER_MIN.
    ''' </summary>
    Private Function pvCheckPVSVersion(ByRef strErr As String) As CallReturn

        Dim strPSQL As String = ""
        Dim VerPSQL As Version

        Try
            ' Only the first five characters are parsed. A server string such as "11.30.049" gives
            ' "11.30", which is at or above 11.0 and passes; "10.10.012" gives 10.10 and fails.
            ' Text that Version cannot parse throws, which also returns RES_FAILED.
            strPSQL = Left(mDB.PsqlServerVersion, 5)
            VerPSQL = New Version(strPSQL)
            ' current MIN = "< V11" required
            If VerPSQL.CompareTo(PVSMINVersion) < 0 Then
                pvCheckPVSVersion = CallReturn.RES_FAILED
                strErr = "Installed Pervasive engine Version not supported, current installed : " & mDB.PsqlServerVersion
            Else
                pvCheckPVSVersion = CallReturn.RES_OK
            End If
        Catch Excep As Exception
            pvCheckPVSVersion = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try
    End Function

    ''' <summary>
    ''' Checks the TORVILIO Version against the Version STAMP in the database. (call AFTER pvConnect to DB)
    ''' </summary>
    ''' <param name="strCurrentVersion"></param>
    ''' <param name="strErr"></param>
    ''' <returns></returns>
    Private Function pvCheckTORVILIOVersion(ByRef strCurrentVersion As String, ByRef strErr As String) As CallReturn
        Dim strTORVILIO_VER_DB As String = ""
        Dim CurrentTORVILIOVer As Version

        Try
            ' An unreadable or too-old TORVILIO version makes Initialize return RES_TORVILIO_UNAVAILABLE.
            ' mTORVILIOVersion is set only when the check passes.
            If mSysParm.GetValue(SYSPARAM_BUILD, strTORVILIO_VER_DB) <> ClassSysParms.SysParamResults.OK Then
                pvCheckTORVILIOVersion = CallReturn.RES_FAILED
                strErr = "Error getting TORVILIO Version check sysparam"
            Else

                CurrentTORVILIOVer = New Version(strTORVILIO_VER_DB)

                If CurrentTORVILIOVer.CompareTo(DRSMINVersion) < 0 Then
                    ' DRSMINVersion is "8.20000", which parses as major 8, minor 20000. Minor
                    ' numbers compare as integers, so a stored "8.3" counts as older than the
                    ' minimum and "8.20001" as newer.
                    pvCheckTORVILIOVersion = CallReturn.RES_FAILED
                    strErr = "Installed TORVILIO Version not supported"
                Else
                    strCurrentVersion = CurrentTORVILIOVer.ToString
                    pvCheckTORVILIOVersion = CallReturn.RES_OK
                End If

            End If
        Catch Excep As Exception
            pvCheckTORVILIOVersion = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

    End Function

    ''' <summary>
    ''' A missing DATA path sysparam stops Initialize with RES_FAILED.
    ''' </summary>
    Private Function pvGetPVSDataPath(ByRef strDataPath As String, ByRef strErr As String) As CallReturn

        Dim strTemp As String = ""
        Try
            If mSysParm.GetValue(SYSPARAM_DATA_PATH, strTemp) <> ClassSysParms.SysParamResults.OK Then
                pvGetPVSDataPath = CallReturn.RES_FAILED
                strErr = "Error getting TORVILIO DATA path"
            Else
                strDataPath = strTemp
                pvGetPVSDataPath = CallReturn.RES_OK
            End If
        Catch Excep As Exception
            pvGetPVSDataPath = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

    End Function

    Private Function pvGetSystemSetting(strFieldName As String, ByRef strFieldValue As String, ByRef strErr As String) As CallReturn
        Dim dbReader As PsqlDataReader = Nothing
        ' strFieldName is placed into the SQL text as a column name, so callers pass fixed column
        ' names of tblSystemSetting. Only the first row is read.
        Dim Sql As String = "SELECT " & strFieldName & "  FROM tblSystemSetting"
        If mDB.DBGetDataReader(Sql, dbReader) = True Then
            If dbReader.HasRows = True Then
                If dbReader.Read = True Then
                    ' In VB a string compared with Nothing is compared with "". An empty or null
                    ' column therefore counts as missing here, and the same holds for the other
                    ' "<> Nothing" tests in this class.
                    If dbReader(strFieldName).ToString <> Nothing Then
                        pvGetSystemSetting = CallReturn.RES_OK
                        strFieldValue = Trim(dbReader(strFieldName).ToString)
                    Else
                        pvGetSystemSetting = CallReturn.RES_FAILED
                        strErr = "Can not get " & strFieldName
                    End If
                Else
                    pvGetSystemSetting = CallReturn.RES_FAILED
                    strErr = "Can not get " & strFieldName
                End If
            Else
                pvGetSystemSetting = CallReturn.RES_FAILED
                strErr = "Can not get " & strFieldName
            End If
        Else
            pvGetSystemSetting = CallReturn.RES_FAILED
            strErr = "Can not get " & strFieldName
        End If

    End Function

    ''' <summary>
    ''' // Here is where we check sysparams /system/updates/startup with state of NORMAL IS
    ''' 'value 0
    '''             and check the system-day-close status.. also with out same value nor state field.. 
    '''          'If 0 then status =O, if > 0 and < 11 then status <> "O"
    '''            'If value is 11 or ""<> value then that is the meaning point of the whole sysparam for ADrive 
    '''             'SO  WE MUST DISCONNECT IMMEDIATELY, if nothing is found then nothing is disconnected.
    '''             ' if sys errors happen - that is a fail of the call = TORVILIO is unavailable
    '''             ' so then the SDK user must Disconnect. that auto fails all code here.
    '''              
    ''' this must be called before each api call to double check the system state 
    ''' </summary>
    ''' <param name="strErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function pvPerCallRefresh(ByRef strErr As String) As CallReturn
        Dim CurrentDayClose As DayCloseValues
        Dim CurrentMode As TORVILIOMaintValues

        Try
            ' initial set to normal and day is open, then relax the rules if they are NOT the rules'
            mTORVILIOState = TORVILIOStateValues.Normal

            ' Before Initialize succeeds, or after DisconnectTORVILIO, the refresh reports success with
            ' NotInitialized. The public methods then turn that state into RES_NOT_INITIALIZED.
            If mblnAPIinitialized = False Then
                ' special check here'
                mTORVILIOState = TORVILIOStateValues.NotInitialized
                Return CallReturn.RES_OK
            End If

            If pvGetTORVILIOMaintenanceStatus(CurrentMode, strErr) <> CallReturn.RES_OK Then
                Err.Raise(CallReturn.RES_FAILED, , "(pvGetTORVILIOMaintenanceStatus) failed" & strErr)
            End If

            Select Case CurrentMode
                Case TORVILIOMaintValues.IsUpdating, TORVILIOMaintValues.InMaintMode
                    ' A maintenance or updating state closes the connection right here, inside
                    ' whatever public call is running. DisconnectTORVILIO clears the error fields and
                    ' sets LastErrorSource to "(DisconnectTORVILIO)", so the caller's
                    ' "(pvPerCallRefresh)" suffix is added to that rather than to its own method
                    ' name. The API then stays uninitialized until Initialize succeeds again.
                    DisconnectTORVILIO()
                    ' This must come after DisconnectTORVILIO, which sets the state to NotInitialized.
                    ' Setting it here is what lets the current call report RES_TORVILIO_UNAVAILABLE
                    ' instead of RES_NOT_INITIALIZED.
                    mTORVILIOState = TORVILIOStateValues.TORVILIOUnavailable

                Case TORVILIOMaintValues.MaintRequest
                    mTORVILIOState = TORVILIOStateValues.RequestDisconnect
                Case Else ' all  other status fall here 
                    ' get current busday
                    mTORVILIOBusinessDay = pvGetCurrentBusinessDay()

                    If pvGetDayCloseState(CurrentDayClose, strErr) <> CallReturn.RES_OK Then
                        Err.Raise(CallReturn.RES_FAILED, , "(pvGetDayCloseState) failed" & strErr)
                    End If

                    If CurrentDayClose <> DayCloseValues.DayIsOpen Then mTORVILIOState = TORVILIOStateValues.DayIsClosed


                    'SO WE MUST DISCONNECT IMMEDIATELY, if nothing is found then nothing is disconnected.
                    'if sys errors happen - that is a fail of the call = TORVILIO is unavailable
                    'so then the SDK user must Disconnect. that auto fails all code here, they must call DisconnectTORVILIO() 
            End Select
            Return CallReturn.RES_OK

        Catch Excep As Exception
            pvPerCallRefresh = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

    End Function
    ''' <summary>
    ''' SysOps Teams communication system to disconnect the TORVILIO from ALL clients.
    ''' Here is where we check sysparams /system/updates/startup with state of NORMAL IS
    ''' 'value  0, MAINT status - False
    ''' 'If value is 11 or "" <> value,   then updating Status = true (TORVILIO unavailable)
    ''' 'If value > 0 and < 11, then status = true, False if < 0
    ''' 'SO WE MUST DISCONNECT IMMEDIATELY, if nothing is found then nothing is disconnected.
    '''  if sys errors happen - that is a fail of the call = TORVILIO is unavailable
    '''  so then the SDK user must Disconnect. that auto fails all code here, they must call DisconnectTORVILIO() 
    ''' </summary>
    ''' <param name="strErr"></param>
    ''' <returns></returns>
    Private Function pvGetTORVILIOMaintenanceStatus(ByRef CurrentMode As TORVILIOMaintValues, ByRef strErr As String) As CallReturn
        Dim strSP As String = ""
        Dim intVal As Integer

        Try
            ' Defaults to Normal, so a missing sysparam means no maintenance rather than an error.
            CurrentMode = TORVILIOMaintValues.Normal
            ' must have a value'
            If mSysParm.GetValue(SYSPARM_UPDATES_STARTUP_STATE, strSP) = ClassSysParms.SysParamResults.OK Then
                If UCase(strSP) = "UPDATING" Then
                    CurrentMode = TORVILIOMaintValues.IsUpdating
                    Return CallReturn.RES_OK
                End If
            End If

            ' Worked values: a missing or blank setting, "0" or "-3" leave Normal. "1" to "10" ask
            ' callers to disconnect, and "11" and up make the TORVILIO unavailable. Non-numeric text
            ' fails the call.
            If mSysParm.GetValue(SYSPARM_MAINT, strSP) = ClassSysParms.SysParamResults.OK Then
                If strSP <> "" Then
                    ' must be a number if used'
                    If IsNumeric(strSP) = True Then
                        ' IsNumeric also accepts decimals, so CInt rounds them: "10.6" becomes 11
                        ' and means maintenance mode. A number beyond Integer range makes CInt
                        ' throw, and the call returns RES_FAILED.
                        intVal = CInt(strSP)
                        If intVal <= 0 Then
                            Return CallReturn.RES_OK
                        ElseIf intVal >= 11 Then
                            CurrentMode = TORVILIOMaintValues.InMaintMode
                            Return CallReturn.RES_OK
                        ElseIf intVal <= 10 Then
                            CurrentMode = TORVILIOMaintValues.MaintRequest
                            Return CallReturn.RES_OK
                        End If
                    Else
                        Err.Raise(CallReturn.RES_FAILED, , "Sysparam error: value must be numeric\STATIC\SYSRULES\MAINTENANCE")
                    End If
                End If
            End If
            Return CallReturn.RES_OK
        Catch Excep As Exception
            pvGetTORVILIOMaintenanceStatus = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try
    End Function
    ''' <summary>
    ''' Picks the latest OPEN busdate in the table
    ''' </summary>
    ''' <returns></returns>
    Private Function pvGetCurrentBusinessDay() As DateTime

        Dim dbReader As PsqlDataReader = Nothing

        pvGetCurrentBusinessDay = Now()

        ' The business day is the latest open BusDate within seven days either side of today's
        ' date. With no such row, Now() is kept and its date is used for the day-close and
        ' register lookups.
        Dim Sql As String = "SELECT TOP 1 BusDate FROM tblAccDayClose WHERE (BusDate > current_date()-8) and (BusDate < current_date()+8) AND Status = 'O' ORDER BY BusDate DESC"
        If mDB.DBGetDataReader(Sql, dbReader) = True Then
            If dbReader.HasRows = True Then
                If dbReader.Read = True Then
                    If dbReader("BusDate").ToString <> Nothing Then
                        pvGetCurrentBusinessDay = dbReader("BusDate")
                    End If
                End If
            End If
        End If
        dbReader = Nothing

    End Function

    Private Function pvGetDayCloseState(ByRef CurrentDayClose As DayCloseValues, ByRef strErr As String) As CallReturn

        Dim strStatus As String
        Dim dbReader As PsqlDataReader = Nothing
        Dim Res As CallReturn = CallReturn.RES_OK

        ' defualt to most restrictive case'
        CurrentDayClose = DayCloseValues.DayIsNotOpen

        ' No row for the business day leaves DayIsNotOpen with RES_OK, so a missing row closes the
        ' day instead of failing the call. A failed query, a row that cannot be read, or a null
        ' Status returns RES_FAILED.
        Dim Sql As String = "SELECT Status FROM tblAccDayClose WHERE BusDate = '" & Format(mTORVILIOBusinessDay, "yyyy-MM-dd") & "'"
        If mDB.DBGetDataReader(Sql, dbReader) = True Then
            If dbReader.HasRows = True Then
                If dbReader.Read = True Then
                    If dbReader("Status").ToString <> Nothing Then
                        strStatus = Trim(dbReader("Status").ToString)
                        ' Only an exact "O" after trimming opens the day; any other status keeps
                        ' it closed.
                        If strStatus = "O" Then
                            CurrentDayClose = DayCloseValues.DayIsOpen
                        End If
                    Else
                        Res = CallReturn.RES_FAILED
                    End If
                Else
                    Res = CallReturn.RES_FAILED
                End If
            End If
        Else
            Res = CallReturn.RES_FAILED
            strErr = mDB.ErrMsg
        End If
        Return Res

    End Function

    ''' <summary>
    ''' checks the given value for null (nothing or "" or write spaces)
    ''' then checks that the passed in value has a code that exists in the given sys / sys-emulation &
    ''' if blnMustExist then the value must exist on file -
    ''' otherwise 
    ''' cust code does not exist
    ''' </summary>
    ''' <param name="CustCode"></param>
    ''' <param name="blnMustExist"></param>
    ''' <param name="strErr"></param>
    ''' <returns></returns>
    Private Function pvValidateCustomer(ByVal CustCode As String, ByVal blnMustExist As Boolean, ByVal blnAllowNone As Boolean, ByRef strErr As String) As CallReturn
        Dim strTmpChar As String

        Try
            ' can not be null or empty'
            If CustCode Is Nothing Then
                strErr = "Nothing not valid cust code"
                Return CallReturn.RES_BAD_CUSTOMER
            ElseIf Trim(CustCode) = "" Then
                strErr = "Cust code can not be blank"
                Return CallReturn.RES_BAD_CUSTOMER
            ElseIf Trim(CustCode) <> RTrim(CustCode) Then
                strErr = "Leading spaces in cust code not valid"
                Return CallReturn.RES_BAD_CUSTOMER
            ElseIf Len(CustCode) > 12 Then
                strErr = "cust code longer than max allowed (" & 12 & ")"
                Return CallReturn.RES_BAD_CUSTOMER
            ElseIf CustCode = NON_CUSTOMER_CODE And blnAllowNone = False Then
                strErr = "none-customer code not allowed"
                Return CallReturn.RES_BAD_CUSTOMER
            End If

            ' now do other char checks
            ' check nulls first
            If mCharSetCODEextended Then
                strTmpChar = charsetCODEex
            Else
                strTmpChar = charsetCODE
            End If
            If pvValidChars(CustCode, strTmpChar, strErr) = False Then
                Return CallReturn.RES_BAD_CUSTOMER
            End If

            If blnMustExist = True Then
                If pvDoesCustomerExist(CustCode) = False Then
                    pvValidateCustomer = CallReturn.RES_NO_CUSTOMER
                    strErr = "Customer not found"
                    Exit Function
                End If
            Else
                If pvDoesCustomerExist(CustCode) = True Then
                    pvValidateCustomer = CallReturn.RES_DUP_CUSTOMER
                    strErr = "Duplicate Customer"
                    Exit Function
                End If
            End If
            Return CallReturn.RES_OK

        Catch Excep As Exception
            pvValidateCustomer = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

    End Function
    ''' <summary>
    ''' True when every character of strValue occurs in strCharSet.
    ''' </summary>
    Private Function pvValidChars(ByVal strValue As String, ByVal strCharSet As String, ByRef strErr As String) As Boolean

        Dim CurChar As String
        Dim intLen As Integer
        Dim X As Integer

        Try

            intLen = Len(strValue)
            ' Each character must occur in strCharSet, and the first one that does not is named in
            ' strErr. An empty value has no characters and passes.
            For X = 1 To intLen
                CurChar = Mid$(strValue, X, 1)
                If InStr(strCharSet, CurChar) = 0 Then
                    Err.Raise(CallReturn.RES_FAILED, , "Char '" & CurChar & "' is invalid for this field ")
                End If
            Next X
            Return True
        Catch Excep As Exception
            pvValidChars = False
            strErr = Excep.Message
        End Try


    End Function
    ''' <summary>
    ''' Trimming is left to callers, so any spaces passed in count toward the length and must be in
    ''' the charset.
    ''' </summary>
    Private Function pvValidateField( _
    ByVal strField As String, _
    ByVal blnAllowNull As Boolean, _
    ByVal strCharset As String, _
    ByVal MinLen As Integer, _
    ByVal MaxLen As Integer, _
    ByRef strErr As String) As Boolean

        Dim intLen As Integer
        intLen = Len(strField)
        ' A zero length skips the MinLen test, so whether an empty value passes is decided by
        ' blnAllowNull alone. For example, MinLen 1 with blnAllowNull True still accepts "". Only
        ' non-empty values get the length range check.
        If intLen = 0 Then
            If blnAllowNull = False Then
                pvValidateField = False
                strErr = "Null Value not allowed"
                Exit Function
            End If
        Else
            If intLen < MinLen Then
                pvValidateField = False
                strErr = "len can not be shorter than " & MinLen.ToString
                Exit Function
            ElseIf intLen > MaxLen Then
                pvValidateField = False
                strErr = "len can not be longer than " & MaxLen.ToString
                Exit Function
            End If
        End If
        If pvValidChars(strField, strCharset, strErr) = False Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' tests that the user exists and is usable - system and support IDs are not allowed
    ''' </summary>
    ''' <param name="intUserID"></param>
    ''' <param name="strErr"></param>
    ''' <returns></returns>
    Private Function pvValidateUser(ByVal intUserID As Integer, ByRef strErr As String) As CallReturn
        Dim dbReader As PsqlDataReader = Nothing
        Dim SQL As String

        Try
            ' IDs 0 and 1 are the system and support accounts; they are refused before any lookup.
            If intUserID = 0 Then
                strErr = "SystemID not allowed"
                Return CallReturn.RES_BAD_USER
            End If
            If intUserID = 1 Then
                strErr = "supportID not allowed"
                Return CallReturn.RES_BAD_USER
            End If

            SQL = "SELECT * FROM tblSecUsers  WHERE UserID = " & intUserID.ToString
            If mDB.DBGetDataReader(SQL, dbReader) = True Then
                If dbReader.HasRows = True Then
                    If dbReader.Read = True Then
                        If dbReader("Disabled") = True Then
                            strErr = "User disabled"
                            Return CallReturn.RES_BAD_USER
                        End If
                        If dbReader("Deleted") = True Then
                            strErr = "User deleted"
                            Return CallReturn.RES_BAD_USER
                        End If
                        ' Any non-zero AdminFlag gives RES_USER_NOT_AVAILABLE rather than
                        ' RES_BAD_USER. This separates an account that needs attention from one
                        ' that is missing, disabled or deleted.
                        If dbReader("AdminFlag") <> 0 Then
                            strErr = "User pwd expired/errors"
                            Return CallReturn.RES_USER_NOT_AVAILABLE
                        End If
                    Else
                        strErr = mDB.ErrMsg
                        Return CallReturn.RES_FAILED
                    End If
                Else
                    pvValidateUser = CallReturn.RES_BAD_USER
                    strErr = "UserID not found"
                    Exit Function
                End If
            Else
                strErr = mDB.ErrMsg
                Return CallReturn.RES_FAILED
            End If
            Return CallReturn.RES_OK

        Catch Excep As Exception
            pvValidateUser = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try
    End Function

    ''' <summary>
    ''' tests for existence of a valid register assuming the register type is other than 0
    ''' </summary>
    ''' <param name="intRegID"></param>
    ''' <param name="strErr"></param>
    ''' <returns></returns>
    Private Function pvValidateRegID(ByRef intRegID As Integer, ByRef strErr As String) As CallReturn
        ' intRegID is ByRef, so for 0 the caller's variable receives the register actually picked.
        Dim SQL As String
        Dim dbReader As PsqlDataReader = Nothing

        Try
            Select Case intRegID
                Case 0
                    ' find the min register for this day and use it returen to the caller.
                    SQL = "SELECT MIN(CASHIER) AS RegID FROM tblAccRegClose WHERE BusDate  = '" & Format(mTORVILIOBusinessDay, "yyyy-MM-dd") & "' AND CASHIER > 0 AND CLOSETIME = ''"
                    If mDB.DBGetDataReader(SQL, dbReader) = True Then
                        If dbReader.HasRows = True Then
                            If dbReader.Read = True Then
                                If dbReader("RegID").ToString <> Nothing Then
                                    intRegID = dbReader("RegID")
                                Else
                                    pvValidateRegID = CallReturn.RES_REGISTER_NOT_OPEN
                                    strErr = "Register not found for current Busdate - RegID value is nothing"
                                    Exit Function
                                End If
                            Else
                                pvValidateRegID = CallReturn.RES_REGISTER_NOT_OPEN
                                strErr = "Register not found for current Busdate - " & mDB.ErrMsg
                                Exit Function
                            End If
                        Else
                            pvValidateRegID = CallReturn.RES_REGISTER_NOT_OPEN
                            strErr = "Register not found for current Busdate"
                            Exit Function
                        End If
                    Else
                        pvValidateRegID = CallReturn.RES_REGISTER_NOT_OPEN
                        strErr = "Register not found for current Busdate - " & mDB.ErrMsg
                        Exit Function
                    End If

                ' Only registers 1 to 9 are looked up. Any other number, including a negative one,
                ' gives RES_BAD_REGISTER.
                Case 1 To 9
                    SQL = "SELECT * FROM tblAccRegClose WHERE BusDate  = '" & Format(mTORVILIOBusinessDay, "yyyy-MM-dd") & "' AND CASHIER = " & intRegID.ToString
                    If mDB.DBGetDataReader(SQL, dbReader) = True Then
                        If dbReader.HasRows = True Then
                            If dbReader.Read = True Then
                                ' A null or blank CloseTime means the register is still open for
                                ' the business day.
                                If dbReader("CloseTime").ToString <> Nothing Then
                                    If Trim(dbReader("CloseTime")) <> "" Then
                                        strErr = "Register is closed"
                                        Return CallReturn.RES_REGISTER_NOT_OPEN
                                    End If
                                End If
                            Else
                                strErr = mDB.ErrMsg
                                Return CallReturn.RES_FAILED
                            End If
                        Else
                            ' A register with no row for the business day gives RES_BAD_REGISTER.
                            ' By contrast, case 0 with no register open gives
                            ' RES_REGISTER_NOT_OPEN.
                            pvValidateRegID = CallReturn.RES_BAD_REGISTER
                            strErr = "Register not found for current Busdate"
                            Exit Function
                        End If
                    Else
                        strErr = mDB.ErrMsg
                        Return CallReturn.RES_FAILED
                    End If
                Case Else
                    pvValidateRegID = CallReturn.RES_BAD_REGISTER
                    strErr = "Invalid Register ID (" & intRegID.ToString & ")"
                    Exit Function
            End Select
            Return CallReturn.RES_OK

        Catch Excep As Exception
            ' <-- catch the exception
            pvValidateRegID = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try
    End Function

    ''' <summary>
    ''' need to check :
    '''  all tran valid type to void(nope) tran UNUSED, tran ACTIVE, tran still has modifiers atc etc file locked'
    ''' </summary>
    ''' <param name="intTransID"></param>
    ''' <param name="strErr"></param>
    ''' <returns></returns>
    Private Function pvValidateTransIDToVoid(ByVal intTransID As Integer, ByRef strErr As String) As CallReturn
        Dim SQL As String
        Dim dbReader As PsqlDataReader = Nothing

        Try

            ' TransID 0 is rejected before any query.
            If intTransID = 0 Then
                pvValidateTransIDToVoid = CallReturn.RES_BAD_TRANSID
                strErr = "TansID can not be zero"
                Exit Function
            End If

            SQL = "SELECT * FROM tblTOpenHeaders WHERE TransID = " & intTransID.ToString
            If mDB.DBGetDataReader(SQL, dbReader) = True Then
                If dbReader.HasRows = True Then
                    If dbReader.Read = True Then
                        ' The rules run in this order, and the first that fails sets the code: the
                        ' class must be BUY, the company must match this key, the transaction must
                        ' not be in use, it must be ACTIVE, and it must not already be voided.
                        If dbReader("TransClass").ToString.Trim <> TRXCLASS_BUY Then
                            strErr = "Transaction must be a BUY"
                            Return CallReturn.RES_NOTALLOWED_TRANSID
                        ElseIf dbReader("XRefType").ToString.Trim <> mstrCompanyName Then
                            strErr = "Company ID does not match"
                            Return CallReturn.RES_NOTALLOWED_TRANSID
                        ElseIf dbReader("InUse") Then
                            strErr = "Transaction InUse"
                            Return CallReturn.RES_USED_TRANSID
                        ElseIf dbReader("TransStatus").ToString.Trim <> TRXSTATUS_OPEN Then
                            strErr = "Transaction not ACTIVE"
                            Return CallReturn.RES_USED_TRANSID
                        ElseIf dbReader("TransVoidMode").ToString.Trim <> "" Then
                            strErr = "Transaction voided"
                            Return CallReturn.RES_VOIDED_TRANSID
                        End If
                    Else
                        strErr = mDB.ErrMsg
                        Return CallReturn.RES_FAILED
                    End If
                Else
                    pvValidateTransIDToVoid = CallReturn.RES_NO_TRANSID
                    strErr = "Invalid TransID"
                    Exit Function
                End If
            Else
                strErr = mDB.ErrMsg
                Return CallReturn.RES_FAILED
            End If

            ' Are the rows locked or something check??'
            SQL = "SELECT * FROM tblTOpenDetails WHERE TransID = " & intTransID.ToString
            ' Any detail, modifier or tender row means the buy has been worked on and can no
            ' longer be voided by this API.
            If mDB.DBGetDataReader(SQL, dbReader) = True Then
                If dbReader.HasRows = True Then
                    pvValidateTransIDToVoid = CallReturn.RES_USED_TRANSID
                    strErr = "Found related tblTOpenDetails records"
                    Exit Function
                Else
                    ' nothing was returned so ok'
                End If
            End If

            SQL = "SELECT * FROM tblTOpenModifiers WHERE TransID = " & intTransID.ToString
            If mDB.DBGetDataReader(SQL, dbReader) = True Then
                If dbReader.HasRows = True Then
                    pvValidateTransIDToVoid = CallReturn.RES_USED_TRANSID
                    strErr = "Found related tblTOpenModifiers  records"
                    Exit Function
                Else
                    ' nothing was returned so ok'
                End If
            End If

            SQL = "SELECT * FROM tblTOpenTenders WHERE TransID = " & intTransID.ToString
            If mDB.DBGetDataReader(SQL, dbReader) = True Then
                If dbReader.HasRows = True Then
                    pvValidateTransIDToVoid = CallReturn.RES_USED_TRANSID
                    strErr = "Found related tblTOpenTenders records"
                    Exit Function
                Else
                    ' nothing was returned so ok'
                End If
            End If

            Return CallReturn.RES_OK

        Catch Excep As Exception
            pvValidateTransIDToVoid = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try
    End Function
    ''' <summary>
    ''' blnAllowNull lets an empty code through. blnMustExist chooses between requiring a match,
    ''' whose TransID is returned, and forbidding one.
    ''' </summary>
    Private Function pvValidateRefCode(ByVal strRefCode As String, ByVal blnAllowNull As Boolean, ByVal blnMustExist As Boolean, ByRef intTransID As Integer, ByRef strErr As String) As CallReturn
        Dim dbReader As PsqlDataReader = Nothing
        Dim SQL As String

        Try

            ' strRefCode is ByVal, so the trimmed form is used only for the checks and the lookup
            ' here.
            strRefCode = Trim(strRefCode)
            If strRefCode = "" Then
                If blnAllowNull = True Then
                    Return CallReturn.RES_OK
                Else
                    strErr = "RefCode can not be null/empty"
                    Return CallReturn.RES_BAD_REFCODE
                End If
            End If

            ' Surrounding spaces do not count: a code that is 41 characters after trimming fails,
            ' while 40 passes.
            If Len(strRefCode) > 40 Then
                strErr = "RefCode can not be over " & (40).ToString & " characters"
                Return CallReturn.RES_BAD_REFCODE
            End If

            ' from here it must be alpha numeric of some kind'
            If pvValidChars(strRefCode, Me.CharsetListNDESCL, strErr) = False Then
                Return CallReturn.RES_BAD_REFCODE
            End If

            ' Both sides are upper-cased, so "ab12" and "AB12" collide. Single quotes are doubled
            ' because the NDESCL charset allows them.
            SQL = "SELECT * FROM tblTOpenHeaders WHERE UCASE(XRefCode) = '" & UCase(Replace(strRefCode, "'", "''")) & "'"
            If mDB.DBGetDataReader(SQL, dbReader) = True Then
                If dbReader.HasRows = True Then
                    ' The search covers every row in tblTOpenHeaders whatever its status, so a
                    ' voided buy still holds its RefCode.
                    If blnMustExist = False Then
                        pvValidateRefCode = CallReturn.RES_DUP_REFCODE
                        strErr = "can not have a duplicate RefCode"
                        Exit Function
                    Else
                        ' got a result code, get the transaction connected with it'
                        If dbReader.Read = True Then
                            intTransID = dbReader("TransID")
                        Else
                            pvValidateRefCode = CallReturn.RES_FAILED
                            strErr = "failed to read tblTOpenHeaders table"
                            Exit Function
                        End If
                    End If
                Else
                    If blnMustExist = True Then
                        pvValidateRefCode = CallReturn.RES_NOT_FOUND_REFCODE
                        strErr = "RefCode must exist"
                        Exit Function
                    End If
                End If
            Else
                strErr = mDB.ErrMsg
                Return CallReturn.RES_FAILED
            End If

            Return CallReturn.RES_OK

        Catch Excep As Exception
            pvValidateRefCode = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

    End Function

    ''' <summary>
    ''' Draws the next transaction number, then writes the header, its first audit and the usage
    ''' count while the tables are locked.
    ''' </summary>
    Private Function pvDBCreateBuy( _
    ByVal strCustCode As String, _
    ByVal intUserID As Integer, _
    ByVal intRegID As Integer, _
    ByVal strRefCode As String, _
    ByRef intNewTransID As Integer, _
    ByRef strErr As String _
    ) As CallReturn

        Dim strTABLES(2) As String
        Dim Sql(2) As String
        ' FFF drops trailing zero digits and, when all three are zero, the point as well. For
        ' example, half a second past noon gives "12:00:00.5", and a whole second gives
        ' "12:00:00".
        Dim NowDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.FFF")

        Try

            ' pvDBVoidBuy locks the same three tables in the same order. The transaction counter
            ' is drawn only while they are held.
            strTABLES(0) = "TOHEADER"
            strTABLES(1) = "TOAUDIT"
            strTABLES(2) = "SYSTRACK"
            If mDB.PFXLockTables(strTABLES) = True Then
                ' intNewTransID refers straight to mLastBuyTransIDCreated. Whatever the counter
                ' call writes there stays in LastBuyTransIDCreated, even if the inserts below
                ' fail.
                If mSysParm.GetNextCounter(SYSPARM_BUY_TRX_COUNTER, intNewTransID) = ClassSysParms.SysParamResults.OK Then

                    ' OpenDay and ActionDay take the business day, while Created and Modified take
                    ' the wall clock. InUse 0 and status ACTIVE are what pvValidateTransIDToVoid
                    ' later requires for a void.
                    Sql(0) = "INSERT INTO tblTOpenHeaders (InUse,TransID,TransClass,TransStatus,OpenDay,ActionDay,Created,CreatedBy,Modified,ModifiedBy,CreatorType,LocationType,LocationID,LedgerType,LedgerRefID,EntityType,EntityXRefType,EntityXRefCode,XRefType,XRefCode) VALUES ( 0," & intNewTransID & ",'BUY','ACTIVE','" & mTORVILIOBusinessDay.ToString("yyyy-MM-dd") & "','" & mTORVILIOBusinessDay.ToString("yyyy-MM-dd") & "','" & NowDate & "'," & intUserID.ToString & ",'" & NowDate & "'," & intUserID.ToString & ",'STORE','REGISTER'," & intRegID.ToString & ",'REGISTER'," & intRegID.ToString & ",'CUSTOMER','CODE','" & strCustCode & "','" & mstrCompanyName & "','" & Replace(strRefCode, "'", "''") & "')"
                    ' A new buy's header audits start at order 1, and pvGetNextAuditOrder
                    ' continues from there.
                    Sql(1) = "INSERT INTO tblTOpenAudits (AttachMode,TransID,AuditOrder,Created,CreatedBy,LocationType,LocationID,AuditType) VALUES ('HEADER'," & intNewTransID & "," & 1 & ",'" & NowDate & "'," & intUserID.ToString & ",'REGISTER'," & intRegID.ToString & ",'SAVED')"
                    Sql(2) = pvGetSysTrackSQL("DRSAPI\" & mstrCompanyName & "\CreatBuy")

                    ' All three statements go to ExecuteSQL in one call. Sql(2) is an empty string
                    ' when tblSysTrack could not be read.
                    If mDB.ExecuteSQL(Sql, Nothing) = True Then
                        pvDBCreateBuy = CallReturn.RES_OK
                    Else
                        pvDBCreateBuy = CallReturn.RES_TRANSACTION_FAILED
                        strErr = "Failed updating table(s):" & mDB.ErrMsg
                    End If

                    ' Unlock is tried whether or not the inserts worked. A failed unlock replaces
                    ' the result with RES_LOCKING_FAILED, even after a successful insert.
                    If mDB.PFXUnlockTables(strTABLES) = False Then
                        pvDBCreateBuy = CallReturn.RES_LOCKING_FAILED
                        strErr = "Failed to unlock table(s):" & mDB.ErrMsg
                    End If
                Else
                    pvDBCreateBuy = CallReturn.RES_TRANSACTION_FAILED
                    strErr = "Failed creating next transaction ID"
                    If mDB.PFXUnlockTables(strTABLES) = False Then
                        pvDBCreateBuy = CallReturn.RES_LOCKING_FAILED
                        strErr = "Failed to unlock table(s):" & mDB.ErrMsg
                    End If
                End If
            Else
                pvDBCreateBuy = CallReturn.RES_LOCKING_FAILED
                strErr = "Failed to lock table(s):" & mDB.ErrMsg
            End If

        Catch Excep As Exception
            pvDBCreateBuy = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

    End Function
    Private Function pvGetSysTrackSQL(ByVal strFeaturePath As String) As String

        Dim dbReader As PsqlDataReader = Nothing
        Dim strSql As String
        Dim NowDate As String = Now.ToString("yyyy-MM-dd")

        ' There is one row per feature path. The first use inserts it with a count of 1; later
        ' uses add 1 and set LastCount to today's date. The text returned is SQL to be run by the
        ' caller, and it is "" when the table cannot be read.
        strSql = "SELECT * FROM tblSysTrack WHERE FeaturePath = '" & strFeaturePath & "'"
        If mDB.DBGetDataReader(strSql, dbReader) = True Then
            If dbReader.HasRows = True Then
                Return "UPDATE tblSysTrack SET UsageCount = UsageCount + 1 , LastCount = '" & NowDate & "'  WHERE FeaturePath = '" & strFeaturePath & "'"
            Else
                Return "INSERT INTO tblSysTrack (FeaturePath,UsageCount,FirstCount,LastCount) VALUES ('" & strFeaturePath & "',1,'" & NowDate & "','" & NowDate & "')"
            End If
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' returns RES_OK,RES_FAILED,RES_TRANSACTION_FAILED,RES_LOCKING_FAILED 
    ''' </summary>
    ''' <param name="intTransID"></param>
    ''' <param name="intUserID"></param>
    ''' <param name="intRegID"></param>
    ''' <param name="strErr"></param>
    ''' <returns></returns>
    Private Function pvDBVoidBuy( _
    ByVal intTransID As Integer, _
    ByVal intUserID As Integer, _
    ByVal intRegID As Integer, _
    ByRef strErr As String _
    ) As CallReturn

        Dim strTABLES(2) As String
        Dim Sql(2) As String
        Dim NowDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.FFF")
        Dim Res As CallReturn
        Dim ResValidate As CallReturn
        Dim intAuditOrder As Integer


        Try

            strTABLES(0) = "TOHEADER"
            strTABLES(1) = "TOAUDIT"
            strTABLES(2) = "SYSTRACK"
            If mDB.PFXLockTables(strTABLES) = True Then
                ' The void rules are checked again while the header, audit and tracking tables are
                ' locked. The check in BuyCancel ran without locks and only gives an early answer,
                ' so this one decides.
                ResValidate = pvValidateTransIDToVoid(intTransID, strErr)
                If ResValidate = CallReturn.RES_OK Then 'Then continue with the void
                    ' CloseDay and ActionDay take the business day. TransVoidMode 'VOIDSAVED' is
                    ' what a later void attempt sees as already voided.
                    Sql(0) = "UPDATE tblTOpenHeaders SET  TransVoidMode = 'VOIDSAVED', CloseDay = '" & mTORVILIOBusinessDay.ToString("yyyy-MM-dd") & "', ActionDay = '" & mTORVILIOBusinessDay.ToString("yyyy-MM-dd") & "', Closed = '" & mTORVILIOBusinessDay.ToString("yyyy-MM-dd HH:mm:ss.FFF") & "', ClosedBy = " & intUserID.ToString & ", Modified = '" & NowDate & "', ModifiedBy = " & intUserID.ToString & " WHERE TransID = " & intTransID
                    ' Example: a buy whose only header audit is the SAVED row at order 1 gets its
                    ' VOIDED row at order 2.
                    intAuditOrder = pvGetNextAuditOrder(intTransID, "HEADER")
                    Sql(1) = "INSERT INTO tblTOpenAudits (AttachMode,TransID,AuditOrder,Created,CreatedBy,LocationType,LocationID,AuditType) VALUES ('HEADER'," & intTransID & "," & intAuditOrder & ",'" & NowDate & "'," & intUserID.ToString & ",'REGISTER'," & intRegID.ToString & ",'VOIDED')"
                    Sql(2) = pvGetSysTrackSQL("DRSAPI\" & mstrCompanyName & "\BuyCancel")

                    If mDB.ExecuteSQL(Sql, Nothing) = True Then
                        Res = CallReturn.RES_OK
                    Else
                        Res = CallReturn.RES_TRANSACTION_FAILED
                        strErr = "Failed updating table(s):" & mDB.ErrMsg
                    End If

                    If mDB.PFXUnlockTables(strTABLES) = False Then
                        Res = CallReturn.RES_LOCKING_FAILED
                        strErr = "Failed to unlock table(s):" & mDB.ErrMsg
                    End If
                Else
                    ' A rule that fails under the lock returns its own code, unless the unlock
                    ' then fails as well.
                    Res = ResValidate
                    If mDB.PFXUnlockTables(strTABLES) = False Then
                        Res = CallReturn.RES_LOCKING_FAILED
                        strErr = "Failed to unlock table(s):" & mDB.ErrMsg
                    End If
                End If
            Else
                Res = CallReturn.RES_LOCKING_FAILED
                strErr = "Failed to lock table(s):" & mDB.ErrMsg
            End If

        Catch Excep As Exception
            Res = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

        Return Res

    End Function

    Private Function pvGetNextAuditOrder(ByVal intTransID As Integer, ByVal strAttachMode As String) As Integer
        Dim dbReader As PsqlDataReader = Nothing
        ' The next order is the highest existing order plus 1, so orders 1 and 2 give 3. No row
        ' gives 1; a failed query or read gives 0.
        Dim Sql As String = "SELECT MAX(AuditOrder+1) AS NewOrder FROM tblTOpenAudits WHERE AttachMode = '" & strAttachMode & "' AND TransID = " & intTransID

        If mDB.DBGetDataReader(Sql, dbReader) = True Then
            If dbReader.HasRows = True Then
                If dbReader.Read = True Then
                    Return dbReader("NewOrder")
                Else
                    Return 0
                End If
            Else
                Return 1
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' - Routine to establish if there is enough data for a GNDL# or a VOXID id-scan attached to customer.
    '''   Returns error code RES_CUST_CANT_UPDATE if the customer is attached to an ID since - at this time -we can not tell
    '''   if the ID is inactive/deleted. Once that function is provided, the code here must be updated.
    '''   The theory here is not worry too much about the bad  (fail,no buy if customer attached) than the good,
    '''   as the GNDL# or VOXID # are considered good, etc & not worth updating their attached customers.
    ''' </summary>
    ''' <param name="strCustID">Customer code attached</param>
    ''' <param name="intMinDLLength">some minimum length after which any GNDL# length value indicated a VALID DL#, was NEVER established</param>
    ''' <param name="strErr">Error message returned on fail</param>
    ''' <returns>RES_OK - if attached ID information is not found or can-not-be-found
    ''' RES_CUST_CANT_UPDATE if attached / or deleted (not distinguished) RES_FAILED - Ahh network or owl data error</returns>
    Private Function pvCheckForID(ByVal strCustID As String, ByVal intMinDLLength As Integer, ByRef strErr As String) As CallReturn
        Dim Handle As Integer = PFXClib.pfxclibn.ERROR, Res As Integer
        Dim FName As String = "GNDL#"
        Dim strDLData As New System.Text.StringBuilder(21) ' room for the whole field before the call, as pfxclibn asks
        Dim strDL As String = ""

        Try
            ' since this is a padded field, must pre-pad this value, this is the length of the DL # field'
            strDLData.Append(Space(21))

            Handle = PFXClib.pfxclibn.PclAllocFile(0)
            If Handle = PFXClib.pfxclibn.ERROR Then
                Err.Raise(CallReturn.RES_FAILED, , "Error Allocating PFX Handle")
            End If

            ' The file is opened from the connection's DataPath, not from mstrPVSDataPath.
            Res = PFXClib.pfxclibn.PclOpen(Handle, mDB.DataPath & "\" & FName, 0)
            If Res <> PFXClib.pfxclibn.OK Then
                Err.Raise(CallReturn.RES_FAILED, , "Error Opening PFX File:" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
            End If

            Res = PFXClib.pfxclibn.PclLock(Handle)
            If Res <> PFXClib.pfxclibn.OK Then
                Err.Raise(CallReturn.RES_FAILED, , "Error locking PFX File:" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
            End If


            Res = PFXClib.pfxclibn.PclClear(Handle)
            If Res <> PFXClib.pfxclibn.OK Then
                Err.Raise(CallReturn.RES_FAILED, , "Error clearing PFX File buffer:" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
            End If

            ' fill CustCode, this will ALWAYS be the INDEX 1 key (lookup field)
            Res = PFXClib.pfxclibn.PclPutField(Handle, 1, strCustID)
            If Res <> PFXClib.pfxclibn.OK Then
                Err.Raise(CallReturn.RES_FAILED, , "Error filling field buffer value:" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
            End If

            ' fill CustCode, this will ALWAYS be the INDEX 1 key (lookup field)
            Res = PFXClib.pfxclibn.PclPutField(Handle, 1, strCustID)
            If Res <> PFXClib.pfxclibn.OK Then
                Err.Raise(CallReturn.RES_FAILED, , "Error filling field buffer value:" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
            End If

            ' 0 means a record exists for this customer, 25 is treated as no record, and anything
            ' else is an error.
            Res = PFXClib.pfxclibn.PclFind(Handle, PFXClib.erelop.EQ, PFXClib.ekeyno.INDEX_1)
            Select Case Res
                Case PFXClib.pfxclibn.OK
                    ' got a record :  NOW actually examine the ID Data field and make the CORRECT determination'
                    Res = PFXClib.pfxclibn.PclGetField(Handle, 3, strDLData)
                    If Res <> PFXClib.pfxclibn.OK Then
                        Err.Raise(CallReturn.RES_FAILED, , "Error getting field (DL#) value:" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
                    End If
                    ' Padding is trimmed first. With intMinDLLength 3, a stored "AB" returns RES_OK
                    ' and "A12" returns RES_CUST_CANT_UPDATE.
                    strDL = strDLData.ToString.Trim
                    If Len(strDL) >= intMinDLLength Then
                        pvCheckForID = CallReturn.RES_CUST_CANT_UPDATE
                    Else
                        pvCheckForID = CallReturn.RES_OK
                    End If
                Case 25 ' file empty
                    ' no id attached
                    pvCheckForID = CallReturn.RES_OK
                Case Else
                    pvCheckForID = CallReturn.RES_FAILED
                    Err.Raise(CallReturn.RES_FAILED, , "Error finding :" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
            End Select

            Res = PFXClib.pfxclibn.PclUnlock(Handle)
            If Res <> PFXClib.pfxclibn.OK Then
                Err.Raise(CallReturn.RES_FAILED, , "Error unlocking PFX File:" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
            End If

            Res = PFXClib.pfxclibn.PclClose(Handle)
            If Res <> PFXClib.pfxclibn.OK Then
                Err.Raise(CallReturn.RES_FAILED, , "Error closing PFX File:" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
            End If

            Res = PFXClib.pfxclibn.PclFreeFile(Handle)
            If Res <> PFXClib.pfxclibn.OK Then
                Err.Raise(CallReturn.RES_FAILED, , "Error freeing PFX File:" & mDB.DataPath & "\" & FName & " -PFX Error Code:" & Res.ToString)
            End If

        Catch Excep As Exception
            ' <-- catch the exception
            pvCheckForID = CallReturn.RES_FAILED
            strErr = Excep.Message
            ' whatever step failed, the file is unlocked, closed and its handle freed, results ignored
            If Handle <> PFXClib.pfxclibn.ERROR Then
                PFXClib.pfxclibn.PclUnlock(Handle)
                PFXClib.pfxclibn.PclClose(Handle)
                PFXClib.pfxclibn.PclFreeFile(Handle)
            End If
        End Try

    End Function


    ''' <summary>
    ''' Inserts one customer row under a GNCST lock, together with a usage count.
    ''' </summary>
    Private Function pvDBCreateCustomer( _
    ByVal strCustCode As String, _
    ByVal strLastName As String, _
    ByVal strFirstName As String, _
    ByVal strPhone As String, _
    ByVal strEmail As String, _
    ByVal strLoyalty As String, _
    ByRef strErr As String _
    ) As CallReturn

        Dim strTABLES(1) As String
        Dim Sql(1) As String
        Dim Res As CallReturn

        Try

            strTABLES(0) = "GNCST"
            strTABLES(1) = "SYSTRACK"
            If mDB.PFXLockTables(strTABLES) = True Then
                ' Existence is checked again now that GNCST is locked, because the check in
                ' CustomerCreate ran before the lock was taken. A customer added between the two
                ' checks gives RES_DUP_CUSTOMER here.
                If pvDoesCustomerExist(strCustCode) = False Then

                    ' de-single quote text fields'
                    strLastName = Replace(strLastName, "'", "''")
                    strFirstName = Replace(strFirstName, "'", "''")
                    strPhone = Replace(strPhone, "'", "''")
                    strEmail = Replace(strEmail, "'", "''")

                    ' Email goes to Unused26 and loyalty to Unused25, and ENT_DATE is the business
                    ' day. GST gets "C," followed by the company name, while pvDBUpdateCustomer
                    ' writes "U," instead.
                    Sql(0) = "INSERT INTO tblCustomers (CODE,LNAME,FNAME,PH,Unused26,Unused25,ENT_DATE,GST,ARLimit,BALANCE,PURCHAMT,MAIL_LST) VALUES ( '" & strCustCode & "','" & strLastName & "','" & strFirstName & "','" & strPhone & "','" & strEmail & "','" & strLoyalty & "','" & mTORVILIOBusinessDay.ToString("yyyy-MM-dd") & "','C," & mstrCompanyName & "',0,0,0,'N')"
                    Sql(1) = pvGetSysTrackSQL("DRSAPI\" & mstrCompanyName & "\CustomerCreate")

                    If mDB.ExecuteSQL(Sql, Nothing) = True Then
                        Res = CallReturn.RES_OK
                    Else
                        Res = CallReturn.RES_TRANSACTION_FAILED
                        strErr = "Failed updating table(s):" & mDB.ErrMsg
                    End If

                    ' As in pvDBCreateBuy, a failed unlock overrides any earlier result.
                    If mDB.PFXUnlockTables(strTABLES) = False Then
                        Res = CallReturn.RES_LOCKING_FAILED
                        strErr = "Failed to unlock table(s):" & mDB.ErrMsg
                    End If
                Else
                    Res = CallReturn.RES_DUP_CUSTOMER
                    strErr = "Duplicate Customer"
                    If mDB.PFXUnlockTables(strTABLES) = False Then
                        Res = CallReturn.RES_LOCKING_FAILED
                        strErr = "Failed to unlock table(s):" & mDB.ErrMsg
                    End If
                End If
            Else
                Res = CallReturn.RES_LOCKING_FAILED
                strErr = "Failed to lock table(s):" & mDB.ErrMsg
            End If
        Catch Excep As Exception
            Res = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

        Return Res

    End Function

    ''' <summary>
    ''' Does not TEST for CUSTOMER existence, that must be done before calling this sub-
    ''' </summary>
    ''' <param name="strCustCode"></param>
    ''' <param name="strLastName"></param>
    ''' <param name="strFirstName"></param>
    ''' <param name="strPhone"></param>
    ''' <param name="strEmail"></param>
    ''' <param name="strLoyalty"></param>
    ''' <param name="strErr"></param>
    ''' <returns></returns>
    Private Function pvDBUpdateCustomer( _
    ByVal strCustCode As String, _
    ByVal strLastName As String, _
    ByVal strFirstName As String, _
    ByVal strPhone As String, _
    ByVal strEmail As String, _
    ByVal strLoyalty As String, _
    ByRef strErr As String _
    ) As CallReturn

        Dim strTABLES(1) As String
        Dim Sql(1) As String
        Dim Res As CallReturn

        Try

            strTABLES(0) = "GNCST"
            strTABLES(1) = "SYSTRACK"
            If mDB.PFXLockTables(strTABLES) = True Then

                ' de-single quote text fields'
                strLastName = Replace(strLastName, "'", "''")
                strFirstName = Replace(strFirstName, "'", "''")
                strPhone = Replace(strPhone, "'", "''")
                strEmail = Replace(strEmail, "'", "''")

                ' Matches on the exact code, so a code with no row is not changed. GST becomes
                ' "U," followed by the company name.
                Sql(0) = "UPDATE tblCustomers SET LNAME = '" & strLastName & "',FNAME = '" & strFirstName & "',PH = '" & strPhone & "',Unused26 = '" & strEmail & "',Unused25 = '" & strLoyalty & "',GST = 'U," & mstrCompanyName & "' WHERE CODE = '" & strCustCode & "'"
                Sql(1) = pvGetSysTrackSQL("DRSAPI\" & mstrCompanyName & "\CustomerUpdate")

                If mDB.ExecuteSQL(Sql, Nothing) = True Then
                    Res = CallReturn.RES_OK
                Else
                    Res = CallReturn.RES_TRANSACTION_FAILED
                    strErr = "Failed updating table(s):" & mDB.ErrMsg
                End If

                If mDB.PFXUnlockTables(strTABLES) = False Then
                    Res = CallReturn.RES_LOCKING_FAILED
                    strErr = "Failed to unlock table(s):" & mDB.ErrMsg
                End If
            Else
                Res = CallReturn.RES_LOCKING_FAILED
                strErr = "Failed to lock table(s):" & mDB.ErrMsg
            End If
        Catch Excep As Exception
            Res = CallReturn.RES_FAILED
            strErr = Excep.Message
        End Try

        Return Res

    End Function
    Private Function pvDoesCustomerExist(ByVal strCustCode As String) As Boolean

        Dim dbReader As PsqlDataReader = Nothing
        Dim Sql As String
        pvDoesCustomerExist = False

        ' Returns True only when a row with exactly this code is found; a failed query counts as
        ' not found.
        Sql = "SELECT * FROM tblCustomers  WHERE CODE = '" & strCustCode & "'"
        If mDB.DBGetDataReader(Sql, dbReader) = True Then
            If dbReader.HasRows = True Then
                pvDoesCustomerExist = True
            End If
        End If
    End Function


    Private Function pvIsCustomerNameMatching(ByVal strCustCode As String, ByVal strLName As String, ByVal strFName As String) As Boolean

        'Is used in update customer.. 

        Dim dbReader As PsqlDataReader = Nothing
        Dim Sql As String
        Dim strTmpLname As String = ""
        Dim strTmpFname As String = ""

        Sql = "SELECT * FROM tblCustomers  WHERE CODE = '" & strCustCode & "'"

        If mDB.DBGetDataReader(Sql, dbReader) = True Then
            If dbReader.HasRows = True Then
                If dbReader.Read = True Then

                    strTmpLname = dbReader("LNAME").ToString.Trim
                    strTmpFname = dbReader("FNAME").ToString.Trim

                    ' Stored names are trimmed before this case-sensitive comparison. The given
                    ' names arrive already trimmed from CustomerUpdate.
                    If strTmpLname = strLName And strTmpFname = strFName Then
                        Return True
                    Else
                        Return False
                    End If

                Else
                    ' A row that exists but cannot be read counts as matching. No row, or a failed
                    ' query, counts as different.
                    Return True
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

#End Region

#Region "Private Members"

    ' internal properties and variables
    Private mblnFeatureFlags(64) As Boolean
    Private mstrExtraData As String = ""

    ' connection related'
    Private mDB As New clsDB
    ''' <summary>
    ''' DisconnectTORVILIO closes the connection only when this is set.
    ''' </summary>
    Private mblnDBIsConnected As Boolean
    Private mblnAPIinitialized As Boolean
    Private mstrPVSDataPath As String

    Private mTORVILIOState As TORVILIOStateValues

    Private mVersion As String
    Private mTORVILIOVersion As String

    Private mLastErrorSource As String
    Private mLastError As CallReturn
    Private mstrLastErrorExtraDesc As String


    Private mLastBuyTransIDCreated As Integer
    Private mLastBuyRegisterID As Integer
    Private mLastBuyFindTransID As Integer

    ' func data'
    Private mstrCompanyIdentifier As String
    Private mstrCompanyName As String
    Private mstrStoreNumber As String


    ' sysparms'
    Private mSysParm As New ClassSysParms
    Private mCharSetCODEextended As Boolean
    Private mCustomerValidationLevel As Integer


    ' for minimum TORVILIO ver checking - make sure all features are compatible - check all features for future (6-ever)
    ' keep in sync with ALL API Routines - there is a log for that
    Private Const TORVILIO_VER_MIN As String = "8.20000"
    ''' <summary>
    ''' Parsed once per instance from TORVILIO_VER_MIN.
    ''' </summary>
    Private DRSMINVersion As New Version(TORVILIO_VER_MIN)
    Private Const PVS_VER_MIN As String = "11.00"
    Private PVSMINVersion As New Version(PVS_VER_MIN)

    Private mTORVILIOBusinessDay As Date

    ' system internals - slowly countdown to these part of the pub-states
    Private Enum TORVILIOMaintValues
        Normal = 0
        IsUpdating = 1
        ''' <summary>
        ''' InMaintMode and MaintRequest take 2 and 3 implicitly; these values are used only inside
        ''' this class.
        ''' </summary>
        InMaintMode
        MaintRequest
    End Enum

    '' last check state
    Private Enum DayCloseValues
        DayIsOpen
        DayIsNotOpen
    End Enum

    ' our most minimal driver license length - ensures at least 1-char + numeric checkdigit (Non reggies)'
    Private Const DL_MIN_LEN As Integer = 3

    'txt file used for logging
    Private Const LOG_FILE_NAME As String = "DRSAPI.LOG"
    Private mAppLogger As New clsLogger(LOG_FILE_NAME, LogLevel.DefaultMode)


#End Region



End Class
