Imports Xunit

''' <summary>
''' One test a job, behind the activation key, through the public methods of the real API.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own API
    ''' object.
    ''' </summary>
    Private ReadOnly Api As API

    Public Sub New()
        ' Reset comes first, so every test sees the same store: user 2 active, register 2 open
        ' today, customer JOE1, counter at 0.
        Reset()
        Api = BehindKey()
    End Sub

    <Fact>
    Public Sub BuyCreateWritesTheBuyUnderTheNextNumber()
        ' Register 0 is passed, yet LastBuyRegisterID and the header location are 2, the user's
        ' ID. The TransID is 1 because Reset left the counter at 0.
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyCreate("JOE1", 2, 0, "PROP-77"))
        Assert.Equal(1, Api.LastBuyTransIDCreated)
        Assert.Equal(2, Api.LastBuyRegisterID)
        ' One concatenated value checks class, status, reference type (the company name set by
        ' BehindKey), ref code, location and customer at once.
        Assert.Equal("BUY ACTIVE RESALEAI PROP-77 2 JOE1", Scalar("SELECT TransClass || ' ' || TransStatus || ' ' || XRefType || ' ' || XRefCode || ' ' || LocationID || ' ' || EntityXRefCode FROM tblTOpenHeaders WHERE TransID = @p0", 1))
        Assert.Equal("SAVED", Scalar("SELECT AuditType FROM tblTOpenAudits WHERE TransID = @p0 AND AuditOrder = 1", 1))
        ' The usage counter for the buy job is now 1, and the transaction counter holds 1, the
        ' number just handed out.
        Assert.Equal(1, Scalar("SELECT UsageCount FROM tblSysTrack WHERE FeaturePath = @p0", "DRSAPI\RESALEAI\CreatBuy"))
        Assert.Equal("1", Scalar("SELECT ParamValue FROM tblSysParams WHERE ParamName = @p0", "\SYSTEM\COUNTERS\TRANSACTION"))
    End Sub

    <Fact>
    Public Sub BuyFindFindsTheRefCodeInAnyCase()
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyCreate("JOE1", 2, 5, "PROP-77"))
        ' The lowercase ref code still finds the buy stored as PROP-77, and the found TransID is
        ' the one just created.
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyFind("prop-77"))
        Assert.Equal(Api.LastBuyTransIDCreated, Api.LastBuyFindTransID)
        Assert.Equal(API.CallReturn.RES_NOT_FOUND_REFCODE, Api.BuyFind("PROP-78"))
        ' A miss sets LastBuyFindTransID back to 0 rather than keeping the earlier hit.
        Assert.Equal(0, Api.LastBuyFindTransID)
        ' A ref code of only a space is refused as bad, not reported as not found.
        Assert.Equal(API.CallReturn.RES_BAD_REFCODE, Api.BuyFind(" "))
    End Sub

    <Fact>
    Public Sub BuyCancelVoidsTheBuyOnce()
        Api.BuyCreate("JOE1", 2, 0, "PROP-77")
        Dim intTransID As Integer = Api.LastBuyTransIDCreated
        ' User 2 cancels at register 5, which is open in Reset. The void shows up as a mode on the
        ' header and as a second audit row that carries the cancel's register.
        Assert.Equal(API.CallReturn.RES_OK, Api.BuyCancel(intTransID, 2, 5))
        Assert.Equal("VOIDSAVED", Scalar("SELECT TransVoidMode FROM tblTOpenHeaders WHERE TransID = @p0", intTransID))
        Assert.Equal("VOIDED 5", Scalar("SELECT AuditType || ' ' || LocationID FROM tblTOpenAudits WHERE TransID = @p0 AND AuditOrder = 2", intTransID))
        ' A second cancel of the same TransID is refused as already voided.
        Assert.Equal(API.CallReturn.RES_VOIDED_TRANSID, Api.BuyCancel(intTransID, 2, 5))
    End Sub

    <Fact>
    Public Sub CustomerCreateWritesANewCustomerOnly()
        ' The loyalty flag " y " is stored as Y. GST holds C plus the company name for a created
        ' customer.
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerCreate("ANN2", "SMITH", "ANN", "555-0101", "ann@example.com", " y "))
        Assert.Equal("SMITH ANN 555-0101 ann@example.com Y C,RESALEAI", Scalar("SELECT LNAME || ' ' || FNAME || ' ' || PH || ' ' || Unused26 || ' ' || Unused25 || ' ' || GST FROM tblCustomers WHERE CODE = @p0", "ANN2"))
        ' Creating the same code a second time is a duplicate, whatever the other fields hold.
        Assert.Equal(API.CallReturn.RES_DUP_CUSTOMER, Api.CustomerCreate("ANN2", "SMITH", "ANN", "", "", ""))
        ' Nothing for phone, email and loyalty is accepted, just as empty strings are.
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerCreate("CAL4", "JONES", "CAL", Nothing, Nothing, Nothing))
        ' A lowercase letter in the last name fails the field check, and the source names
        ' pvValidateField.
        Assert.Equal(API.CallReturn.RES_CUST_BAD_DATA, Api.CustomerCreate("BOB3", "Smith", "BOB", "", "", ""))
        Assert.Equal("(CustomerCreate)(pvValidateField)", Api.LastErrorSource)
    End Sub

    <Fact>
    Public Sub CustomerUpdateKeepsTheNamesOfACustomerWithAnID()
        ' An update writes U plus the company name to GST, where a create writes C.
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerUpdate("JOE1", "DOE", "JOE", "555-0102", "joe@example.com", "n"))
        Assert.Equal("555-0102 joe@example.com N U,RESALEAI", Scalar("SELECT PH || ' ' || Unused26 || ' ' || Unused25 || ' ' || GST FROM tblCustomers WHERE CODE = @p0", "JOE1"))
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerUpdate("JOE1", "DOE", "JOE", Nothing, Nothing, Nothing))
        ' AttachID appends a row to the GNDL# file in the data folder. After that, a name change
        ' is refused, while the same names with a new loyalty flag still succeed.
        AttachID("JOE1", "D1234")
        Assert.Equal(API.CallReturn.RES_CUST_CANT_UPDATE, Api.CustomerUpdate("JOE1", "DOE", "JOSEPH", "", "", ""))
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerUpdate("JOE1", "DOE", "JOE", "", "", "Y"))
        Assert.Equal("DOE JOE Y", Scalar("SELECT LNAME || ' ' || FNAME || ' ' || Unused25 FROM tblCustomers WHERE CODE = @p0", "JOE1"))
    End Sub

    <Fact>
    Public Sub CustomerHasAttachedIDReadsTheIDFile()
        ' ANN2 is inserted directly, so it exists without going through CustomerCreate.
        Scalar("INSERT INTO tblCustomers (CODE, LNAME, FNAME) VALUES (@p0, 'SMITH', 'ANN')", "ANN2")
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerHasAttachedID("JOE1"))
        AttachID("ANN2", "A12")
        ' The test expects these rows to make ANN2 read as having an attached ID, and JOE1, with
        ' value AB, still not.
        AttachID("JOE1", "AB")
        Assert.Equal(API.CallReturn.RES_CUST_CANT_UPDATE, Api.CustomerHasAttachedID("ANN2"))
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerHasAttachedID("JOE1"))
        ' Each failed read must free its PFX handle, or the native library runs out of them.
        IO.File.Delete(IO.Path.Combine(DataPath(), "GNDL#"))
        ' The loop only proves anything if handles run out. The call after the file is written
        ' again must still succeed.
        For intCall As Integer = 1 To 64
            Assert.Equal(API.CallReturn.RES_FAILED, Api.CustomerHasAttachedID("JOE1"))
        Next
        ' AppendAllText creates the file the delete removed, so JOE1 has its row again.
        AttachID("JOE1", "AB")
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerHasAttachedID("JOE1"))
    End Sub

    <Fact>
    Public Sub DisconnectTORVILIOEndsTheSession()
        Assert.Equal(API.CallReturn.RES_OK, Api.DisconnectTORVILIO())
        ' Once disconnected, each job call and a second disconnect report RES_NOT_INITIALIZED.
        Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.BuyFind("PROP-77"))
        Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.CustomerHasAttachedID("JOE1"))
        Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.DisconnectTORVILIO())
    End Sub

    <Fact>
    Public Sub MaintenanceIsReportedAndForcesADisconnect()
        ' With the maintenance value 10, the next call reports a maintenance request and the state
        ' becomes RequestDisconnect.
        Scalar("INSERT INTO tblSysParams (ParamName, ParamValue) VALUES (@p0, '10')", MAINT_PARAM)
        Assert.Equal(API.CallReturn.RES_TORVILIO_MAINT_REQUESTED, Api.BuyFind("PROP-77"))
        Assert.Equal(API.TORVILIOStateValues.RequestDisconnect, Api.TORVILIOState)
        ' With the value 11, the next call reports the API unavailable and the state follows.
        Scalar("UPDATE tblSysParams SET ParamValue = '11' WHERE ParamName = @p0", MAINT_PARAM)
        Assert.Equal(API.CallReturn.RES_TORVILIO_UNAVAILABLE, Api.CustomerCreate("ANN2", "SMITH", "ANN", "", "", ""))
        Assert.Equal(API.TORVILIOStateValues.TORVILIOUnavailable, Api.TORVILIOState)
        Scalar("DELETE FROM tblSysParams WHERE ParamName = @p0", MAINT_PARAM)
        ' Deleting the parameter does not restore the session: the object stays uninitialized.
        Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.BuyFind("PROP-77"))
    End Sub

    <Fact>
    Public Sub AClosedDayStopsBuysButNotCustomers()
        ' A closed day makes BuyCreate fail in the per-call refresh, while CustomerCreate on the
        ' same object still succeeds.
        Scalar("UPDATE tblAccDayClose SET Status = 'C'")
        Assert.Equal(API.CallReturn.RES_DAY_IS_CLOSED, Api.BuyCreate("JOE1", 2, 0, "PROP-77"))
        Assert.Equal(API.TORVILIOStateValues.DayIsClosed, Api.TORVILIOState)
        Assert.Equal("(BuyCreate)(pvPerCallRefresh)", Api.LastErrorSource)
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerCreate("ANN2", "SMITH", "ANN", "", "", ""))
    End Sub

    <Fact>
    Public Sub ErrorsNameTheirFailure()
        ' User 3 is the disabled one in Reset.
        Assert.Equal(API.CallReturn.RES_BAD_USER, Api.BuyCreate("JOE1", 3, 0, "PROP-77"))
        Assert.Equal(API.CallReturn.RES_BAD_USER, Api.LastError)
        Assert.Equal("(BuyCreate)(pvValidateUser)", Api.LastErrorSource)
        Assert.Equal("User ID doesn't exist, or is deleted or disabled (User disabled)", Api.LastErrorText)
        ' Reading LastErrorText a second time gives the same text, so reading it does not clear
        ' it.
        Assert.Equal("User ID doesn't exist, or is deleted or disabled (User disabled)", Api.LastErrorText)
        Assert.Equal(API.CallReturn.RES_NO_CUSTOMER, Api.CustomerUpdate("ANN2", "SMITH", "ANN", "", "", ""))
        Assert.Equal("(CustomerUpdate)(pvValidateCustomer)", Api.LastErrorSource)
        Assert.Equal("Customer code doesn't exist (Customer not found)", Api.LastErrorText)
        ' A successful call clears both LastError and LastErrorText.
        Assert.Equal(API.CallReturn.RES_OK, Api.CustomerHasAttachedID("JOE1"))
        Assert.Equal(API.CallReturn.RES_OK, Api.LastError)
        Assert.Equal("", Api.LastErrorText)
    End Sub

End Class
