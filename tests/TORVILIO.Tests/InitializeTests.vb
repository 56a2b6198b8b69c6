Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Checks Initialize, and the calls made around it, through the public API only. The tests that
''' depend on store data call Reset first, so the build parameter is back at 8.20000 before the key
''' is tried.
''' </summary>
Public Class InitializeTests

    ''' <summary>
    ''' NoDatabaseIsABadConnection swaps the DBName value under this key, then restores it.
    ''' </summary>
    Private Const REGKEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Meldezo\TORVILIO"
    ' well formed, but no store's key
    Private ReadOnly mstrOtherKey As String = New String("A"c, 80)

    <Fact>
    Public Sub KeyOfWrongLengthIsRefused()
        Dim Api As New API()
        ' Eight characters are not the 80 of a well-formed key, so the error text names a bad key
        ' and the state stays NotInitialized.
        Assert.Equal(API.CallReturn.RES_BAD_ACTIVATION_CODE, Api.Initialize("SHORTKEY"))
        Assert.Equal("Bad component action code (Bad Key)", Api.LastErrorText)
        Assert.Equal(API.TORVILIOStateValues.NotInitialized, Api.TORVILIOState)
    End Sub

    <Fact>
    Public Sub CallsBeforeInitializeAreRefused()
        Dim Api As New API()
        Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.BuyFind("REF1"))
        Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.CustomerCreate("NEW1", "DOE", "JANE", "", "", ""))
        Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.LastError)
        Assert.Equal(API.TORVILIOStateValues.NotInitialized, Api.TORVILIOState)
    End Sub

    <Fact>
    Public Sub KeyOfAnotherStoreIsRefusedAfterTheVersionChecks()
        ' Reset's build value passes the version checks, so the key gets as far as matching store
        ' data, and the error source names that step.
        Reset()
        Dim Api As New API()
        Assert.Equal(API.CallReturn.RES_BAD_ACTIVATION_CODE, Api.Initialize(mstrOtherKey))
        Assert.Equal("Bad component action code (bad key : data did not match)", Api.LastErrorText)
        Assert.Equal("(Initialize)(pvGetSystemSetting)", Api.LastErrorSource)
        ' A refused key leaves the object uninitialized, so later job calls are refused as well.
        Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.BuyFind("REF1"))
    End Sub

    <Fact>
    Public Sub OldTORVILIOVersionIsUnavailable()
        Reset()
        ' A build of 8.10000 fails the version check before the key is judged, so the other
        ' store's key gets an unavailable result instead of a bad-key one.
        Scalar("UPDATE tblSysParams SET ParamValue = '8.10000' WHERE ParamName = @p0", BUILD_PARAM)
        Dim Api As New API()
        Assert.Equal(API.CallReturn.RES_TORVILIO_UNAVAILABLE, Api.Initialize(mstrOtherKey))
        Assert.Equal("(Initialize)(pvCheckTORVILIOVersion)", Api.LastErrorSource)
    End Sub

    <Fact>
    Public Sub NoDatabaseIsABadConnection()
        ' The old value is kept so Finally can restore it for later tests; parallel runs are off,
        ' so no other test sees NOSUCHDB.
        Dim strDBName As String = Registry.GetValue(REGKEY, "DBName", "")
        Registry.SetValue(REGKEY, "DBName", "NOSUCHDB")
        Try
            Dim Api As New API()
            Assert.Equal(API.CallReturn.RES_BAD_DB_CONNECTION, Api.Initialize(mstrOtherKey))
            Assert.Equal("(Initialize)(pvConnectToDB)", Api.LastErrorSource)
            ' With no connection made, DisconnectTORVILIO reports the object as not initialized.
            Assert.Equal(API.CallReturn.RES_NOT_INITIALIZED, Api.DisconnectTORVILIO())
        Finally
            Registry.SetValue(REGKEY, "DBName", strDBName)
        End Try
    End Sub

End Class
