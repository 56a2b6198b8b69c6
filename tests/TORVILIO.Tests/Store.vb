Imports System.IO
Imports System.Reflection
Imports Npgsql
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test store in the PostgreSQL database of stubs/setup.sh: each test starts from the same
''' store data, made here, and reads its rows back from there.
''' </summary>
Friend Module Store

    Public Const BUILD_PARAM As String = "\SYSTEM\UPDATES\INSTALLED\REPORTED\USETVER\BUILD"
    Public Const MAINT_PARAM As String = "\STATIC\SYSRULES\MAINTENANCE"
    Public Const STARTUP_PARAM As String = "\SYSTEM\UPDATES\STARTUP\STATE"

    Public Function Scalar(ByVal strSQL As String, ParamArray Values() As Object) As Object
        Using Conn As New NpgsqlConnection("Host=localhost;Username=postgres;Database=TORVILIO")
            Conn.Open()
            Using Cmd As New NpgsqlCommand(strSQL, Conn)
                For intParam As Integer = 0 To Values.Length - 1
                    Cmd.Parameters.AddWithValue("p" & intParam, Values(intParam))
                Next
                Return Cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Function DataPath() As String
        Return Scalar("SELECT ParamValue FROM tblSysParams WHERE ParamName = @p0", "\SYSTEM\PATHS\DATA").ToString
    End Function

    ''' <summary>
    ''' Users 2 (active), 3 (disabled), 4 (deleted) and 5 (admin flag); today open with registers
    ''' 2 and 5 open and 7 closed; customer JOE1 with no ID attached; the counter at 0.
    ''' </summary>
    Public Sub Reset()
        Scalar("DELETE FROM tblSecUsers; DELETE FROM tblAccDayClose; DELETE FROM tblAccRegClose; DELETE FROM tblCustomers;" &
               "DELETE FROM tblTOpenHeaders; DELETE FROM tblTOpenAudits; DELETE FROM tblTOpenDetails; DELETE FROM tblSysTrack;" &
               "DELETE FROM tblSysParams WHERE ParamName IN (@p0, @p3); UPDATE tblSysParams SET ParamValue = '0' WHERE ParamName = @p1;" &
               "UPDATE tblSysParams SET ParamValue = '8.20000' WHERE ParamName = @p2;" &
               "INSERT INTO tblSecUsers (UserID, Disabled, Deleted, AdminFlag) VALUES (2, false, false, 0), (3, true, false, 0), (4, false, true, 0), (5, false, false, 1);" &
               "INSERT INTO tblAccDayClose (BusDate, Status) VALUES (current_date, 'O');" &
               "INSERT INTO tblAccRegClose (BusDate, CASHIER, CLOSETIME) VALUES (current_date, 2, ''), (current_date, 5, ''), (current_date, 7, '18:00');" &
               "INSERT INTO tblCustomers (CODE, LNAME, FNAME) VALUES ('JOE1', 'DOE', 'JOE')",
               MAINT_PARAM, "\SYSTEM\COUNTERS\TRANSACTION", BUILD_PARAM, STARTUP_PARAM)
        File.WriteAllText(Path.Combine(DataPath(), "GNDL#"), "")
    End Sub

    Public Sub AttachID(ByVal strCustCode As String, ByVal strID As String)
        File.AppendAllText(Path.Combine(DataPath(), "GNDL#"), strCustCode & vbTab & "DL" & vbTab & strID & vbLf)
    End Sub

    ''' <summary>
    ''' The real API as a passed activation key and Initialize leave it: company 615 (RESALEAI),
    ''' connected through its own pvConnectToDB, and initialized.
    ''' </summary>
    Public Function BehindKey() As API
        Dim Api As New API()
        Dim Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim Field = Function(strName As String) GetType(API).GetField(strName, Flags)

        Field("mstrCompanyIdentifier").SetValue(Api, "615")
        Field("mstrCompanyName").SetValue(Api, "RESALEAI")
        Assert.Equal(API.CallReturn.RES_OK, GetType(API).GetMethod("pvConnectToDB", Flags).Invoke(Api, New Object() {""}))
        DirectCast(Field("mSysParm").GetValue(Api), ClassSysParms).oDBAccess = DirectCast(Field("mDB").GetValue(Api), clsDB)
        Field("mblnDBIsConnected").SetValue(Api, True)
        Field("mblnAPIinitialized").SetValue(Api, True)
        Return Api
    End Function

End Module
