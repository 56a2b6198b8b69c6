Imports Xunit

''' <summary>
''' The rules, branches and error paths that the jobs rest on.
''' </summary>
Public Class RuleTests

    Private ReadOnly Api As API

    ''' <summary>
    ''' Same setup as JobTests: a freshly reset store and an API object already past the key.
    ''' </summary>
    Public Sub New()
        Reset()
        Api = BehindKey()
    End Sub

    <Fact>
    Public Sub OnlyActiveUsersWithoutAdminFlagMayAct()
        ' Users 0, 1 and 9 have no row, user 4 is deleted, and user 5 has the admin flag, which
        ' gets a code of its own.
        Assert.Equal(API.CallReturn.RES_BAD_USER, Api.BuyCreate("JOE1", 0, 0, ""))
        Assert.Equal(API.CallReturn.RES_BAD_USER, Api.BuyCreate("JOE1", 1, 0, ""))
        ' TransID 1 does not exist yet, but the deleted user is what gets reported, so the user
        ' check comes first.
        Assert.Equal(API.CallReturn.RES_BAD_USER, Api.BuyCancel(1, 4, 0))
        Assert.Equal("User ID doesn't exist, or is deleted or disabled (User deleted)", Api.LastErrorText)
        Assert.Equal(API.CallReturn.RES_BAD_USER, Api.BuyCreate("JOE1", 9, 0, ""))
        Assert.Equal(API.CallReturn.RES_USER_NOT_AVAILABLE, Api.BuyCreate("JOE1", 5, 0, ""))
    End Sub

    <Fact>
    Public Sub RegistersMustBeOpenToday()
        ' Register 7 has a close time today, so it is not open. Registers 3 and 10 have no row at
        ' all, so they are bad.
        Assert.Equal(API.CallReturn.RES_REGISTER_NOT_OPEN, Api.BuyCreate("JOE1", 2, 7, ""))
        Assert.Equal(API.CallReturn.RES_BAD_REGISTER, Api.BuyCreate("JOE1", 2, 3, ""))
        Assert.Equal(API.CallReturn.RES_BAD_REGISTER, Api.BuyCancel(1, 2, 10))
        ' Giving every register a close time also closes register 2, the one used when register 0
        ' is passed.
        Scalar("UPDATE tblAccRegClose SET CLOSETIME = '18:00'")
        Assert.Equal(API.CallReturn.RES_REGISTER_NOT_OPEN, Api.BuyCreate("JOE1", 2, 0, ""))
    End Sub

    <Fact>
    Public Sub TheBusinessDayIsTheLatestOpenDay()
        ' With today's rows moved to yesterday, the buy still goes through, and its OpenDay is
        ' yesterday's date.
        Scalar("UPDATE tblAccDayClose SET BusDate = current_date - 1; UPDATE tblAccRegClose SET BusDate = current_date - 1")
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyCreate("JOE1", 2, 0, "PROP-77"))
        Assert.Equal(True, Scalar("SELECT OpenDay = current_date - 1 FROM tblTOpenHeaders WHERE TransID = @p0", Api.LastBuyTransIDCreated))
    End Sub

    <Fact>
    Public Sub StartupStateAndMaintenanceValues()
        ' A maintenance value that is not a number makes the per-call refresh fail outright.
        Scalar("INSERT INTO tblSysParams (ParamName, ParamValue) VALUES (@p0, 'SOON')", MAINT_PARAM)
        Assert.Equal(API.CallReturn.RES_FAILED, Api.BuyFind("PROP-77"))
        Assert.Equal("(BuyFind)(pvPerCallRefresh)", Api.LastErrorSource)
        ' A negative value lets the call go on, so the search runs and reports the ref code as not
        ' found.
        Scalar("UPDATE tblSysParams SET ParamValue = '-3' WHERE ParamName = @p0", MAINT_PARAM)
        Assert.Equal(API.CallReturn.RES_NOT_FOUND_REFCODE, Api.BuyFind("PROP-77"))
        ' Any startup state row here makes the API unavailable and ends the session, so the
        ' disconnect that follows finds it uninitialized.
        Scalar("INSERT INTO tblSysParams (ParamName, ParamValue) VALUES (@p0, 'Updating')", STARTUP_PARAM)
        Assert.Equal(API.CallReturn.RES_TORVILIO_UNAVAILABLE, Api.BuyFind("PROP-77"))
        Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.DisconnectTORVILIO())
    End Sub

    <Fact>
    Public Sub TheNoneCustomerNeedsAllowNoneCustomer()
        ' The customer row exists, yet this code is refused until AllowNoneCustomer is set. A
        ' missing customer is still RES_NO_CUSTOMER after that.
        Scalar("INSERT INTO tblCustomers (CODE, LNAME, FNAME) VALUES (@p0, 'NONE', 'NONE')", "00000000NONE")
        Assert.Equal(API.CallReturn.RES_BAD_CUSTOMER, Api.BuyCreate("00000000NONE", 2, 0, ""))
        Api.AllowNoneCustomer = True
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyCreate("00000000NONE", 2, 0, ""))
        Assert.Equal(API.CallReturn.RES_NO_CUSTOMER, Api.BuyCreate("ANN2", 2, 0, ""))
    End Sub

    <Fact>
    Public Sub CustomerFieldsFollowTheirCharsetsAndLengths()
        ' A lowercase code, a leading space and a 13-character code are each refused, while the
        ' 12-character code above was accepted.
        Assert.Equal(API.CallReturn.RES_BAD_CUSTOMER, Api.CustomerCreate("ann2", "SMITH", "ANN", "", "", ""))
        Assert.Equal(API.CallReturn.RES_BAD_CUSTOMER, Api.CustomerCreate(" ANN2", "SMITH", "ANN", "", "", ""))
        Assert.Equal(API.CallReturn.RES_BAD_CUSTOMER, Api.CustomerCreate("ANN200000000X", "SMITH", "ANN", "", "", ""))
        ' A last name of only spaces counts as null, as the error text says.
        Assert.Equal(API.CallReturn.RES_CUST_BAD_DATA, Api.CustomerCreate("ANN2", "  ", "ANN", "", "", ""))
        Assert.Equal("Any of the name, phone, email or loyalty formatting rules – including null for LName or FName. (LastName:Null Value not allowed)", Api.LastErrorText)
        ' A 37-character last name is too long; a 30-character first name passes below.
        Assert.Equal(API.CallReturn.RES_CUST_BAD_DATA, Api.CustomerCreate("ANN2", New String("S"c, 37), "ANN", "", "", ""))
        ' The 13-character phone fails, while 555-0101 passes in JobTests.
        Assert.Equal(API.CallReturn.RES_CUST_BAD_DATA, Api.CustomerCreate("ANN2", "SMITH", "ANN", "555-0101-0000", "", ""))
        ' A tab inside the email fails; 80 plain letters pass below.
        Assert.Equal(API.CallReturn.RES_CUST_BAD_DATA, Api.CustomerCreate("ANN2", "SMITH", "ANN", "", "ann" & vbTab & "smith@example.com", ""))
        ' Loyalty X fails, where Y, N and empty pass.
        Assert.Equal(API.CallReturn.RES_CUST_BAD_DATA, Api.CustomerUpdate("JOE1", "DOE", "JOE", "", "", "X"))
        ' The apostrophe in O'NEIL is stored unchanged.
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerCreate("ANN2", "O'NEIL", New String("A"c, 30), "", New String("a"c, 80), ""))
        Assert.Equal("O'NEIL", Scalar("SELECT LNAME FROM tblCustomers WHERE CODE = @p0", "ANN2"))
    End Sub

    <Fact>
    Public Sub RefCodesAreUniqueAndShort()
        ' Ref codes compare after trimming and ignoring case, so " PROP 77 " duplicates "Prop 77",
        ' and 41 characters is too long. Empty codes never clash, and the failed calls took no
        ' number, so the third buy is TransID 3.
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyCreate("JOE1", 2, 0, "Prop 77"))
        Assert.Equal(API.CallReturn.RES_DUP_REFCODE, Api.BuyCreate("JOE1", 2, 0, " PROP 77 "))
        Assert.Equal(API.CallReturn.RES_BAD_REFCODE, Api.BuyCreate("JOE1", 2, 0, New String("R"c, 41)))
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyCreate("JOE1", 2, 0, ""))
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyCreate("JOE1", 2, 0, ""))
        Assert.Equal(3, Api.LastBuyTransIDCreated)
    End Sub

    <Fact>
    Public Sub OnlyUntouchedBuysOfThisCompanyAreVoided()
        ' Each header breaks one rule: 11 is a sale, 12 has another reference type, 13 is in use,
        ' 14 is posted, and 15 has a detail row.
        Scalar("INSERT INTO tblTOpenHeaders (TransID, InUse, TransClass, TransStatus, XRefType) VALUES " &
               "(11, 0, 'SALE', 'ACTIVE', 'RESALEAI'), (12, 0, 'BUY', 'ACTIVE', 'BUYERKIOSK'), (13, 1, 'BUY', 'ACTIVE', 'RESALEAI')," &
               "(14, 0, 'BUY', 'POSTED', 'RESALEAI'), (15, 0, 'BUY', 'ACTIVE', 'RESALEAI'); INSERT INTO tblTOpenDetails (TransID) VALUES (15)")
        ' TransID 0 is refused as bad; 10 has no header at all.
        Assert.Equal(API.CallReturn.RES_BAD_TRANSID, Api.BuyCancel(0, 2, 0))
        Assert.Equal(API.CallReturn.RES_NO_TRANSID, Api.BuyCancel(10, 2, 0))
        Assert.Equal(API.CallReturn.RES_NOTALLOWED_TRANSID, Api.BuyCancel(11, 2, 0))
        Assert.Equal(API.CallReturn.RES_NOTALLOWED_TRANSID, Api.BuyCancel(12, 2, 0))
        Assert.Equal(API.CallReturn.RES_USED_TRANSID, Api.BuyCancel(13, 2, 0))
        Assert.Equal(API.CallReturn.RES_USED_TRANSID, Api.BuyCancel(14, 2, 0))
        Assert.Equal(API.CallReturn.RES_USED_TRANSID, Api.BuyCancel(15, 2, 0))
        Assert.Equal("Given transaction has already been modified and cannot be voided by this API  (Found related tblTOpenDetails records)", Api.LastErrorText)
    End Sub

    <Fact>
    Public Sub WritesWaitForThePFXLocks()
        ' A second clsDB holds the header file lock, as another writer would. The buy then cannot
        ' lock it, and the source names the write step.
        Dim Other As New clsDB
        Assert.True(Other.DBConnect("TORVILIO", "localhost"))
        Assert.True(Other.PFXLockTables({"TOHEADER"}))
        Assert.Equal(API.CallReturn.RES_LOCKING_FAILED, Api.BuyCreate("JOE1", 2, 0, "PROP-77"))
        Assert.Equal("(BuyCreate)(pvDBCreateBuy)", Api.LastErrorSource)
        Other.PFXUnlockALL()
        ' A lock on SYSPARAM alone is reported as a transaction failure, not a locking failure.
        Assert.True(Other.PFXLockTables({"SYSPARAM"}))
        Assert.Equal(API.CallReturn.RES_TRANSACTION_FAILED, Api.BuyCreate("JOE1", 2, 0, "PROP-77"))
        Other.PFXUnlockALL()
        ' Neither failed attempt used up a number, so the buy that goes through is still TransID
        ' 1.
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyCreate("JOE1", 2, 0, "PROP-77"))
        Assert.Equal(1, Api.LastBuyTransIDCreated)
        Other.DBDisconnect()
    End Sub

    <Fact>
    Public Sub AFailedStatementWritesNothing()
        ' The preset audit row for TransID 1 makes the buy's write fail. The counts after it show
        ' that the header and usage rows were rolled back with it.
        Scalar("INSERT INTO tblTOpenAudits (TransID, AttachMode, AuditOrder, AuditType) VALUES (1, 'HEADER', 1, 'SAVED')")
        Assert.Equal(API.CallReturn.RES_TRANSACTION_FAILED, Api.BuyCreate("JOE1", 2, 0, "PROP-77"))
        Assert.StartsWith("update/insert transaction couldn't commit", Api.LastErrorText)
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tblTOpenHeaders"))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tblSysTrack"))
    End Sub

    <Fact>
    Public Sub SysParamsWriteTheRowTheyRead()
        Dim DB As New clsDB
        Assert.True(DB.DBConnect("TORVILIO", "localhost"))
        Dim SysParms As New ClassSysParms With {.oDBAccess = DB}
        Dim intNextValue As Integer
        ' Counter names match in any case: both spellings advance the same row, giving 1, then 2.
        Assert.Equal(ClassSysParms.SysParamResults.OK, SysParms.GetNextCounter("\System\Counters\Transaction", intNextValue))
        Assert.Equal(1, intNextValue)
        Assert.Equal(ClassSysParms.SysParamResults.OK, SysParms.GetNextCounter("\SYSTEM\COUNTERS\TRANSACTION", intNextValue))
        Assert.Equal(2, intNextValue)
        ' A row with an empty value already exists, so AddUpdateParam has to update it, and the
        ' read returns 0.
        Scalar("INSERT INTO tblSysParams (ParamName, ParamValue) VALUES (@p0, '')", MAINT_PARAM)
        Assert.Equal(ClassSysParms.SysParamResults.OK, SysParms.AddUpdateParam(MAINT_PARAM, "0", "N"))
        Assert.Equal("0", Scalar("SELECT ParamValue FROM tblSysParams WHERE ParamName = @p0", MAINT_PARAM))
        DB.DBDisconnect()
    End Sub

End Class
