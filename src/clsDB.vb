Imports Pervasive.Data.SqlClient

''' <summary>
''' The API's connection to the store's Pervasive.SQL database, and the locks on the legacy PFX
''' files that keep the legacy programs and other API callers from writing at the same time.
''' Every member that returns False leaves the reason in ErrMsg.
''' </summary>
Friend Class clsDB

    Private mConn As PsqlConnection
    Private mDataPath As String = ""
    ' PFX handles of the files this object holds locked, by file name
    Private mLocks As New Dictionary(Of String, Integer)

    Public Property ErrMsg As String = ""

    Public ReadOnly Property ConnectionString As String
        Get
            Return mConn.ConnectionString
        End Get
    End Property

    Public ReadOnly Property PsqlServerVersion As String
        Get
            Return mConn.ServerVersion
        End Get
    End Property

    ''' <summary>
    ''' The PFX data folder, read once for each connection from the SYSPARAM_DATA_PATH sysparam.
    ''' </summary>
    Public ReadOnly Property DataPath As String
        Get
            If mDataPath = "" Then
                Dim SysParm As New ClassSysParms
                SysParm.oDBAccess = Me
                SysParm.GetValue(SYSPARAM_DATA_PATH, mDataPath)
            End If
            Return mDataPath
        End Get
    End Property

    Public Function DBConnect(ByVal strDBName As String, ByVal strDBHost As String) As Boolean
        Try
            ErrMsg = ""
            mDataPath = ""
            mConn = New PsqlConnection("Server=" & strDBHost & ";Database=" & strDBName)
            mConn.Open()
            Return True
        Catch Excep As Exception
            ErrMsg = Excep.Message
            Return False
        End Try
    End Function

    Public Sub DBDisconnect()
        If Not mConn Is Nothing Then mConn.Close()
    End Sub

    Public Function DBGetDataReader(ByVal strSQL As String, ByRef dbReader As PsqlDataReader) As Boolean
        Try
            ErrMsg = ""
            dbReader = New PsqlCommand(strSQL, mConn).ExecuteReader()
            Return True
        Catch Excep As Exception
            ErrMsg = Excep.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs every non-empty statement in one transaction, all or none, while the named PFX files
    ''' are locked.
    ''' </summary>
    Public Function ExecuteSQL(ByVal Sql() As String, ByVal lockFiles() As String) As Boolean
        Dim Names As String() = If(lockFiles, New String() {})
        Dim Trans As PsqlTransaction = Nothing

        ErrMsg = ""
        If PFXLockTables(Names) = False Then Return False
        Try
            Trans = mConn.BeginTransaction()
            For Each strSQL As String In Sql
                If strSQL <> "" Then Call New PsqlCommand(strSQL, mConn).ExecuteNonQuery()
            Next
            Trans.Commit()
            ExecuteSQL = True
        Catch Excep As Exception
            If Not Trans Is Nothing Then Trans.Rollback()
            ErrMsg = Excep.Message
            ExecuteSQL = False
        End Try
        PFXUnlockTables(Names)
    End Function

    ''' <summary>
    ''' Locks the PFX files of the given names; a lock that can't be taken releases those taken
    ''' here and returns False.
    ''' </summary>
    Public Function PFXLockTables(ByVal names() As String) As Boolean
        Dim Taken As New List(Of String)
        Dim Handle As Integer
        Dim strPath As String

        ErrMsg = ""
        For Each strName As String In names
            If strName = "" Then Continue For
            strPath = DataPath & "\" & strName
            Handle = PFXClib.pfxclibn.PclAllocFile(0)
            If Handle = PFXClib.pfxclibn.ERROR Then
                ErrMsg = "Error Allocating PFX Handle for " & strPath
            ElseIf PFXClib.pfxclibn.PclOpen(Handle, strPath, 0) <> PFXClib.pfxclibn.OK Then
                PFXClib.pfxclibn.PclFreeFile(Handle)
                ErrMsg = "Error Opening PFX File:" & strPath
            ElseIf PFXClib.pfxclibn.PclLock(Handle) <> PFXClib.pfxclibn.OK Then
                PFXClib.pfxclibn.PclClose(Handle)
                PFXClib.pfxclibn.PclFreeFile(Handle)
                ErrMsg = "Error locking PFX File:" & strPath
            Else
                mLocks(strName) = Handle
                Taken.Add(strName)
                Continue For
            End If
            PFXUnlockTables(Taken.ToArray())
            Return False
        Next
        Return True
    End Function

    Public Function PFXUnlockTables(ByVal names() As String) As Boolean
        Dim Handle As Integer

        PFXUnlockTables = True
        For Each strName As String In names
            If strName = "" OrElse Not mLocks.TryGetValue(strName, Handle) Then Continue For
            mLocks.Remove(strName)
            ' Or, not OrElse: the file is closed and freed even when a step before fails
            If PFXClib.pfxclibn.PclUnlock(Handle) <> PFXClib.pfxclibn.OK Or PFXClib.pfxclibn.PclClose(Handle) <> PFXClib.pfxclibn.OK Or PFXClib.pfxclibn.PclFreeFile(Handle) <> PFXClib.pfxclibn.OK Then
                PFXUnlockTables = False
                ErrMsg = "Error unlocking PFX File:" & strName
            End If
        Next
    End Function

    Public Sub PFXUnlockALL()
        PFXUnlockTables(mLocks.Keys.ToArray())
    End Sub

End Class
