''' <summary>
''' Logger of the API; it keeps the log file name and level it is given.
''' </summary>
Friend Class clsLogger

    Private mstrFileName As String
    Private mLevel As LogLevel

    Public Sub New(ByVal strFileName As String, ByVal Level As LogLevel)
        mstrFileName = strFileName
        mLevel = Level
    End Sub

End Class
