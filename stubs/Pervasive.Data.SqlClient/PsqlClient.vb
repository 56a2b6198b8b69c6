' Stand-in for the Pervasive.SQL ADO.NET provider (Pervasive.Data.SqlClient), which can't be had
' here. It hands every call on to Npgsql and a local PostgreSQL server, the stand-in for the
' Pervasive.SQL engine, and holds only the types and members that TORVILIO calls.
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Opens the engine's connection; Server and Database of the Pervasive connection string name
''' the PostgreSQL host and database, which the server's own user postgres opens.
''' </summary>
Public Class PsqlConnection

    Private mConnectionString As String
    Private mConn As NpgsqlConnection

    Public Sub New(ByVal strConnectionString As String)
        mConnectionString = strConnectionString
        Dim Builder As New NpgsqlConnectionStringBuilder()
        Builder.Username = "postgres"
        For Each strPart As String In strConnectionString.Split(";"c)
            Dim intEq As Integer = strPart.IndexOf("="c)
            If intEq < 0 Then Continue For
            Select Case strPart.Substring(0, intEq).Trim().ToUpperInvariant()
                Case "SERVER" : Builder.Host = strPart.Substring(intEq + 1).Trim()
                Case "DATABASE" : Builder.Database = strPart.Substring(intEq + 1).Trim()
            End Select
        Next
        mConn = New NpgsqlConnection(Builder.ConnectionString)
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return mConnectionString
        End Get
    End Property

    Public ReadOnly Property ServerVersion As String
        Get
            Return mConn.ServerVersion
        End Get
    End Property

    Friend ReadOnly Property Inner As NpgsqlConnection
        Get
            Return mConn
        End Get
    End Property

    Public Sub Open()
        mConn.Open()
    End Sub

    Public Sub Close()
        mConn.Close()
    End Sub

    Public Function BeginTransaction() As PsqlTransaction
        Return New PsqlTransaction(mConn.BeginTransaction())
    End Function

End Class

Public Class PsqlTransaction

    Private mTrans As NpgsqlTransaction

    Friend Sub New(ByVal Trans As NpgsqlTransaction)
        mTrans = Trans
    End Sub

    Public Sub Commit()
        mTrans.Commit()
    End Sub

    Public Sub Rollback()
        mTrans.Rollback()
    End Sub

End Class

''' <summary>
''' Runs Pervasive SQL on PostgreSQL, after turning the Pervasive forms that PostgreSQL lacks
''' (SELECT TOP n, current_date(), UCASE) into PostgreSQL's.
''' </summary>
Public Class PsqlCommand

    Private mCmd As NpgsqlCommand

    Public Sub New(ByVal strSQL As String, ByVal Conn As PsqlConnection)
        mCmd = New NpgsqlCommand(ToPostgreSQL(strSQL), Conn.Inner)
    End Sub

    Private Shared Function ToPostgreSQL(ByVal strSQL As String) As String
        Dim TopMatch As Match = Regex.Match(strSQL, "^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If TopMatch.Success Then
            strSQL = "SELECT " & strSQL.Substring(TopMatch.Length) & " LIMIT " & TopMatch.Groups(1).Value
        End If
        strSQL = Regex.Replace(strSQL, "current_date\(\s*\)", "current_date", RegexOptions.IgnoreCase)
        Return Regex.Replace(strSQL, "\bUCASE\(", "UPPER(", RegexOptions.IgnoreCase)
    End Function

    Public Function ExecuteNonQuery() As Integer
        Return mCmd.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Reads every row at once, so the connection is free for the next command while the reader
    ''' stays open.
    ''' </summary>
    Public Function ExecuteReader() As PsqlDataReader
        Dim Rows As New List(Of Object())
        Dim Names As New List(Of String)
        Using Rdr As NpgsqlDataReader = mCmd.ExecuteReader()
            For intCol As Integer = 0 To Rdr.FieldCount - 1
                Names.Add(Rdr.GetName(intCol))
            Next
            While Rdr.Read()
                Dim Values(Rdr.FieldCount - 1) As Object
                Rdr.GetValues(Values)
                Rows.Add(Values)
            End While
        End Using
        Return New PsqlDataReader(Names, Rows)
    End Function

End Class

''' <summary>
''' Forward-only reader over the rows that a query returned; columns are found by name, ignoring
''' case.
''' </summary>
Public Class PsqlDataReader

    Private mNames As List(Of String)
    Private mRows As List(Of Object())
    Private mRow As Integer = -1

    Friend Sub New(ByVal Names As List(Of String), ByVal Rows As List(Of Object()))
        mNames = Names
        mRows = Rows
    End Sub

    Public ReadOnly Property HasRows As Boolean
        Get
            Return mRows.Count > 0
        End Get
    End Property

    Public Function Read() As Boolean
        mRow += 1
        Return mRow < mRows.Count
    End Function

    Default Public ReadOnly Property Item(ByVal strName As String) As Object
        Get
            Dim intCol As Integer = mNames.FindIndex(Function(N) String.Equals(N, strName, StringComparison.OrdinalIgnoreCase))
            If intCol < 0 Then Throw New IndexOutOfRangeException(strName)
            Return mRows(mRow)(intCol)
        End Get
    End Property

    Public Sub Close()
        mRows = New List(Of Object())
    End Sub

End Class
