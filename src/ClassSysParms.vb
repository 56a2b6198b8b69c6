Imports Pervasive.Data.SqlClient

''' <summary>
''' Each method returns a SysParamResults code and puts the failure text, prefixed with the method
''' name, in ErrMsg. Parameter names are upper-cased before any query.
''' </summary>
Friend Class ClassSysParms
    ' -- This class provides a set of properties and methods that allows the system to get and
    '   set system related constants.

    Public Enum SysParamResults
        ''' <summary>
        ''' Zero is ErrorConditon, so a function result that no branch assigns reads as an error.
        ''' </summary>
        ErrorConditon = 0
        OK = 1
        NotFound = 2
        BadType = 3
        InvalidNull = 4
        Overflow = 5
        InvalidName = 6
        InvalidData = 7
    End Enum

    Public Enum SysParamCallReturn
        call_Success = 0
        call_failed_other = 99
    End Enum

    Public Property ErrMsg As String

    ''' <summary>
    ''' Must be set before any method is called, since every method uses it with no Nothing check.
    ''' </summary>
    Public Property oDBAccess As clsDB

    ' -- Get a system parameter
    '    Given the parameter name, this function will return the parameter value

    Public Function GetValue(strName As String, ByRef strValue As String) As SysParamResults

        Dim MyRdr As PsqlDataReader = Nothing
        Dim calledBy As String = "(ClassSysParms.GetValue)"
        Dim strSQL As String


        ' Single quotes are doubled so the name cannot end the SQL literal. The UCASE on both
        ' sides makes the lookup ignore case.
        strName = UCase(strName)
        strSQL = "SELECT * FROM tblSysParams WHERE UCASE(ParamName) = UCASE('" & Replace(strName, "'", "''") & "')"
        strValue = ""

        GetValue = SysParamResults.OK
        ErrMsg = ""
        If oDBAccess.DBGetDataReader(strSQL, MyRdr) Then
            Try
                If MyRdr.HasRows Then
                    If MyRdr.Read Then
                        ' A database null converts to an empty string, so both null and empty
                        ' values are reported as InvalidNull and strValue stays "".
                        If MyRdr("ParamValue").ToString = vbNullString Then
                            GetValue = SysParamResults.InvalidNull
                            ErrMsg = calledBy & strName & ":Parameter has a Null value"
                        Else
                            ' Trimmed so that padding stored in the column does not reach callers.
                            strValue = Trim(MyRdr("ParamValue").ToString)
                        End If
                    Else
                        GetValue = SysParamResults.NotFound
                        ErrMsg = calledBy & strName & ":Parameter Not found"
                    End If
                Else
                    GetValue = SysParamResults.NotFound
                    ErrMsg = calledBy & strName & ":Parameter Not found"
                End If

                If Not MyRdr Is Nothing Then
                    MyRdr.Close()
                End If
            Catch ex As Exception
                GetValue = SysParamResults.ErrorConditon
                ErrMsg = calledBy & "ERROR: Parameter:" & strName & ":" & ex.Message
            End Try
        Else
            GetValue = SysParamResults.ErrorConditon
            ErrMsg = calledBy & "ERROR: Parameter:" & strName & ":" & oDBAccess.ErrMsg
        End If

    End Function


    '---------------------------------------------------------------------
    ' Param: strName, name of parameter to set
    '        strValue, the value you want to set
    ' Desc: used to set an existing parameter, 
    '       it will fail if parameter does not exist
    '
    Public Function SetValue(strName As String, strValue As String) As SysParamResults
        Dim MyRdr As PsqlDataReader
        Dim Sql(0) As String
        Dim lockFiles(0) As String

        Dim calledBy As String
        Dim nowString As String
        Dim curUser As String


        calledBy = "(ClassSysParms.SetValue)"
        MyRdr = Nothing
        ' ModifiedBy is written unquoted as "0", the numeric value of call_Success.
        curUser = CStr(SysParamCallReturn.call_Success)
        ' FFF drops trailing zeros, so 250 ms is written as ".25" rather than ".250".
        nowString = Now().ToString("yyyy-MM-dd HH:mm:ss.FFF")

        '-----  make sure name is uppercase to make queries easier
        strName = UCase(strName)
        ErrMsg = ""

        '-----  Does the parameter exist?
        Sql(0) = "SELECT * FROM tblSysParams WHERE UCASE(ParamName) = UCASE('" & Replace(strName, "'", "''") & "')"

        If oDBAccess.DBGetDataReader(Sql(0), MyRdr) Then
            '---- Param Exists, so make sure it gets updated.
            If MyRdr.HasRows = False Then
                SetValue = SysParamResults.NotFound
                ErrMsg = calledBy & strName & ":Parameter Not Found"
            Else
                Sql(0) = "UPDATE tblSysParams " & _
                         "   SET ParamValue = '" & Replace(strValue, "'", "''") & "', " & _
                         "       ModifiedBy = " & curUser & ", " & _
                         "       Modified= '" & nowString & "' " & _
                         "WHERE ParamName = '" & Replace(strName, "'", "''") & "'"
                lockFiles(0) = "SYSPARAM"

                If oDBAccess.ExecuteSQL(Sql, lockFiles) Then
                    SetValue = SysParamResults.OK
                Else
                    SetValue = SysParamResults.ErrorConditon
                    ErrMsg = calledBy & "ERROR: Parameter:" & strName & ":" & oDBAccess.ErrMsg
                End If
            End If

            ' The reader stays open across the UPDATE and is closed on both the found and
            ' not-found paths.
            If Not MyRdr Is Nothing Then MyRdr.Close()

        Else
            ErrMsg = calledBy & "ERROR: Parameter:" & strName & ":" & oDBAccess.ErrMsg
            SetValue = SysParamResults.ErrorConditon
        End If

    End Function


    Public Function RemoveParam(strName As String) As SysParamResults
        ' Removes given parameter from Sys Parms table
        Dim calledBy As String
        Dim Sql(0) As String
        Dim lockFiles(0) As String

        calledBy = "(ClassSysParms.RemoveParam)"
        strName = UCase(strName)
        ErrMsg = ""

        Sql(0) = "DELETE FROM tblSysParams WHERE ParamName = '" & Replace(strName, "'", "''") & "'"

        If oDBAccess.ExecuteSQL(Sql, lockFiles) Then
            RemoveParam = SysParamResults.OK
        Else
            RemoveParam = SysParamResults.ErrorConditon
            ErrMsg = calledBy & "ERROR: Parameter:" & strName & ":" & oDBAccess.ErrMsg
        End If
    End Function


    Public Function AddUpdateParam(strName As String, strValue As String, strType As String) As SysParamResults

        ' -- given the parameter name, value, and data type, add it to the parameter table 
        '       if it already exists, update it with the new value.
        Dim calledBy As String
        Dim Sql(0),lockfiles(0) As String
        Dim nowString As String
        Dim curUser As String
        Dim currentValue As String = ""

        calledBy = "(ClassSysParms.AddUpdateParam)"
        curUser = CStr(SysParamCallReturn.call_Success)
        nowString = Now().ToString("yyyy-MM-dd HH:mm:ss.FFF")

        strName = UCase(strName)
        ' The value is quote-escaped once here, so the UPDATE and INSERT below use it without
        ' another Replace.
        strValue = Replace(strValue, "'", "''")


        ' Only NotFound leads to the INSERT. OK, InvalidNull (an existing empty value) and
        ' ErrorConditon take the UPDATE path.
        If GetValue(strName, currentValue) <> SysParamResults.NotFound Then
            Sql(0) = "UPDATE tblSysParams " & _
                     "   SET ParamValue = '" & strValue & "', " & _
                     "       ModifiedBy = " & curUser & ", " & _
                     "       Modified = '" & nowString & "' " & _
                     "WHERE ParamName = '" & Replace(strName, "'", "''") & "'"
        Else
            Sql(0) = "INSERT INTO tblSysParams (ParamName,ParamValue,ParamType,ModifiedBy,Modified) VALUES ('" & Replace(strName, "'", "''") & "', '" & strValue & "', '" & Replace(strType, "'", "''") & "', " & curUser & ", '" & nowString & "')"
        End If

        ErrMsg = ""
        If oDBAccess.ExecuteSQL(Sql, lockfiles) Then
            AddUpdateParam = SysParamResults.OK
        Else
            AddUpdateParam = SysParamResults.ErrorConditon
            ErrMsg = calledBy & "ERROR: Parameter:" & strName & ":" & oDBAccess.ErrMsg
        End If
    End Function


    Public Function GetList(strNamePrefix As String, ByRef strList As List(Of String)) As SysParamResults
        ' -- Given a name (of search string) to match param names to, Find all Parms that match name
        '    search and add them to the stringlist in key,value pairs seperated by an '!' Like this:
        '    intCounter . paramName ! paramValue ! Reserved1 ! .....
        '    NOTE: intCounter starts out at zero, so strName prefix will be appended with .0
        '          so the first param name would like like "MyParam.0" the next "MyParam.1" and so on..
        '
        Dim MyRdr As PsqlDataReader = Nothing
        Dim calledBy As String = "(ClassSysParms.GetList)"
        Dim strSQL As String
        Dim intPosDot As Integer
        Dim strL As String
        Dim strValue As String
        Dim strOutput As String
        Dim strReserved1 As String
        Const intCounterMask As String = "0000"

        strNamePrefix = UCase(strNamePrefix)
        strSQL = "SELECT * FROM tblSysParams WHERE ParamName like '" & Replace(Replace(strNamePrefix, "\", "\\"), "'", "''") & "%'"
        If oDBAccess.DBGetDataReader(strSQL, MyRdr) Then
            If MyRdr.HasRows Then
                Try
                    ' Entries are appended to the caller's list, which must already exist and is
                    ' never cleared.
                    While MyRdr.Read
                        '----- Get our key value pair
                        strL = Trim(MyRdr("ParamName").ToString)
                        strValue = Trim(MyRdr("ParamValue").ToString)
                        strReserved1 = Trim(MyRdr("Reserved1").ToString)

                        ' InStrRev gives 0 when there is no dot, so the whole name becomes the
                        ' suffix. For example, "MYPARAM.12" gives "12" and is listed as
                        ' "0012!MYPARAM.12!value!reserved".
                        intPosDot = InStrRev(strL, ".")
                        strOutput = Mid(strL, intPosDot + 1, Len(strL) - intPosDot)
                        ' A numeric suffix beyond Integer range makes CInt throw. The Catch then
                        ' returns ErrorConditon, and any entries already added stay in strList.
                        If IsNumeric(strOutput) Then
                            strList.Add(Format(CInt(strOutput), intCounterMask) & "!" & strL & "!" & strValue & "!" & strReserved1)
                        Else
                            ' For a non-numeric suffix, the second field holds only the suffix,
                            ' not the full parameter name.
                            strList.Add("0!" & strOutput & "!" & strValue & "!" & strReserved1) ' '0' will make it search as 0000 so it is listed first
                        End If

                    End While

                    GetList = SysParamResults.OK
                Catch MyException As Exception
                    GetList = SysParamResults.ErrorConditon
                    ErrMsg = calledBy & "ERROR: Parameter:" & strNamePrefix & ":" & MyException.Message
                End Try
            Else
                ' If nothing matches the prefix, strList is left unchanged.
                GetList = SysParamResults.NotFound
                ErrMsg = calledBy & "ERROR: Parameter:" & strNamePrefix & ": Not found"
            End If
        Else
            GetList = SysParamResults.ErrorConditon
            ErrMsg = calledBy & "ERROR: Parameter:" & strNamePrefix & ":" & oDBAccess.ErrMsg
        End If
        If Not MyRdr Is Nothing Then MyRdr.Close()

    End Function


    Public Function GetFirstInList(strNamePrefix As String, intMaxToSearch As Integer, ByRef intFirstInList As Integer) As SysParamResults
        ' -- Given a name (of search string) to match param names to, find 1st param that matches name
        '     then will return the index of the 1st param found in the list.
        '     intMaxToSearch: Max number of items in list
        '     NOTE: intCounter starts out at zero, so strName prefix will be appended with .0
        '           so the first param name would like like "MyParam.0" the next "MyParam.1" and so on..
        '
        Dim MyRdr As PsqlDataReader = Nothing
        Dim calledBy As String = "(ClassSysParms.GetFirstInList)"
        Dim strSQL As String
        Dim steps As Integer
        Dim strArray() As String
        Dim intArrayMaxIndex As Integer
        Dim intCount As Integer
        Dim intCount2 As Integer
        Dim blnUsed As Boolean


        strNamePrefix = UCase(strNamePrefix)
        strSQL = "SELECT COUNT(*) AS HowMany FROM tblSysParams WHERE ParamName like '" & Replace(Replace(strNamePrefix, "\", "\\"), "'", "''") & "%'"

        If oDBAccess.DBGetDataReader(strSQL, MyRdr) Then
            If MyRdr.HasRows Then
                MyRdr.Read()
                ' The count sizes the array before the names are read into it.
                intArrayMaxIndex = CInt(MyRdr("HowMany")) - 1
                If intArrayMaxIndex < 0 Then
                    GetFirstInList = SysParamResults.NotFound
                Else
                    ' -- build an array of all of our specific params, this reduces reading thru the table. 
                    ReDim strArray(intArrayMaxIndex)
                    MyRdr.Close()
                    strSQL = "SELECT ParamName FROM tblSysParams WHERE ParamName like '" & Replace(Replace(strNamePrefix, "\", "\\"), "'", "''") & "%'"
                    If oDBAccess.DBGetDataReader(strSQL, MyRdr) Then
                        intCount = 0
                        While MyRdr.Read
                            ' RTrim removes column padding so the exact comparison below can
                            ' match.
                            strArray(intCount) = RTrim(MyRdr("ParamName").ToString)
                            intCount = intCount + 1
                        End While

                        blnUsed = False
                        ' Both ends are inclusive, so intMaxToSearch = 5 tries indexes 0 through
                        ' 5.
                        For steps = 0 To intMaxToSearch
                            For intCount2 = 0 To intArrayMaxIndex
                                ' The match is exact on prefix plus index, so the prefix must
                                ' include the dot. For example, "MYPARAM." and step 3 give
                                ' "MYPARAM.3".
                                If strArray(intCount2).ToString = strNamePrefix & steps.ToString Then
                                    blnUsed = True
                                    Exit For
                                End If
                            Next
                            If (blnUsed) Then
                                Exit For
                            End If
                        Next

                        ' When no name matches, the loop ends with steps one past the limit (6 for
                        ' a limit of 5). In that case intFirstInList is left unchanged.
                        If steps > intMaxToSearch Then
                            GetFirstInList = SysParamResults.NotFound
                        Else
                            intFirstInList = steps
                            GetFirstInList = SysParamResults.OK
                        End If

                    Else
                        GetFirstInList = SysParamResults.ErrorConditon
                        ErrMsg = calledBy & oDBAccess.ErrMsg
                    End If
                End If
            Else
                GetFirstInList = SysParamResults.NotFound
            End If
        Else
            GetFirstInList = SysParamResults.ErrorConditon
            ErrMsg = calledBy & oDBAccess.ErrMsg
        End If
        If Not MyRdr Is Nothing Then MyRdr.Close()
    End Function


    Public Function GetNextCounter(strParamName As String, ByRef intNextValue As Integer) As SysParamResults
        ' -- Next Value is so far tested on seq numbers.
        '    will return the next number in a sequence from the sysParameter table.
        Dim calledBy As String
        Dim Sql(0), lockfiles(0) As String
        Dim currentValue, newvalue As String
        Dim intCurrentValue As Integer
        Dim nowString As String
        Dim curUser As String

        calledBy = "(ClassSysParms.GetNextCounter)"
        strParamName = UCase(strParamName)
        currentValue = ""
        curUser = CStr(SysParamCallReturn.call_Success)
        nowString = Now().ToString("yyyy-MM-dd HH:mm:ss.FFF")
        ErrMsg = ""
        ' Every path that does not reach a successful UPDATE keeps this result. A non-numeric
        ' stored value returns it with ErrMsg left empty.
        GetNextCounter = SysParamResults.ErrorConditon


        '-----  Set the counter in sysParams.
        lockfiles(0) = "SYSPARAM"
        ' The table stays locked from the read through the update, so two callers cannot get the
        ' same number.
        If oDBAccess.PFXLockTables(lockfiles) Then
            If GetValue(strParamName, currentValue) = SysParamResults.OK Then
                If IsNumeric(currentValue) Then
                    ' For example, a stored "41" gives intNextValue 42, and "42" is written back.
                    intCurrentValue = CInt(currentValue)
                    ' intNextValue is assigned before the UPDATE runs. If the UPDATE fails, the
                    ' caller still receives a number that was never stored.
                    intNextValue = intCurrentValue + 1
                    newvalue = intNextValue.ToString()


                    Sql(0) = "UPDATE tblSysParams " & _
                             "   SET ParamValue = '" & newvalue & "', " & _
                             "       ModifiedBy = " & curUser & ", " & _
                             "       Modified= '" & nowString & "' " & _
                             "WHERE ParamName = '" & Replace(strParamName, "'", "''") & "'"
                    lockfiles(0) = ""

                    ' -- sysparams is locked by "PFXLockTables", so we do not have to add more locks.
                    If oDBAccess.ExecuteSQL(Sql, lockfiles) Then
                        GetNextCounter = SysParamResults.OK
                    End If
                End If
            End If

            ' The lock name was blanked for the UPDATE, so it is set again to release the same
            ' table that was locked.
            lockfiles(0) = "SYSPARAM"
            ' The unlock runs whenever the lock succeeded, whatever the outcome, and its result is
            ' ignored.
            oDBAccess.PFXUnlockTables(lockfiles)
        End If
    End Function

End Class
