' Keeps application-level row locks as rows in a MACLOCKS table, keyed by session ID, server,
' database, table and row ID. The constructor prepares the parameterized insert, read and delete
' commands once. Connection must then supply the server name, connection string and session ID
' that each lock operation writes into those shared commands. Callers insert a lock, look it up to
' learn whether this session or another holds it, and delete locks by row, by table or for the
' whole session. When another session holds a lock, that session's host, login and program names
' are read from sys.sysprocesses to describe it.
Imports System.Data.SqlClient

<ComClass(MacLockFunctions.ClassId, MacLockFunctions.InterfaceId, MacLockFunctions.EventsId)> _
Public Class MacLockFunctions

    Public Const ClassId As String = "d6867b92-eae3-4400-87d8-a22d223089c5"
    Public Const InterfaceId As String = "bbdfae77-8c46-47fc-bf14-73d94df51a5d"
    Public Const EventsId As String = "8a669b18-f16f-46de-b9b9-3502408ebf6c"

    ''' <summary>
    ''' Runs every lock command; Connection gives it its connection string.
    ''' </summary>
    Private g_oSQLMacLockProcessor As New cSqlProcessorMacLock(TrxEnums.DatabaseType.Maclock)
    ''' <summary>
    ''' Session ID written into and matched against lock rows. It stays 0 until Connection or the
    ''' Spid setter assigns it, and DeleteAllForUsedSessionId does nothing while it is 0.
    ''' </summary>
    Private c_iSpid As Integer = 0
    ''' <summary>
    ''' Assigned by Connection; the lookup, insert and server-matching delete methods read
    ''' ServerRealName from it, so Connection has to run before them.
    ''' </summary>
    Private c_oDataConnection As ConnectionInfo
    Private c_eVersion As TrxEnums.MacolaVersion = TrxEnums.MacolaVersion.VersionES

    ''' <summary>
    ''' Each command is built once and reused. Every call overwrites the parameter values, so these
    ''' values are state shared by all methods of one instance, and concurrent calls on it would mix
    ''' values.
    ''' </summary>
    Private c_oCmdInsert As New SqlCommand
    Private c_oCmdRead As New SqlCommand
    Private c_oCmdDelete As New SqlCommand
    Private c_oCmdDeleteIdOnly As New SqlCommand
    Private c_oCmdSpecialDelete As New SqlCommand
    Private c_oCmdDeleteWithRowID As New SqlCommand

    Public Sub New()

        ' Builds the command text and parameter lists up front, so the lock methods only have to
        ' assign values.
        CreateQueries()
    End Sub

    ''' <summary>
    ''' Property to retrieve and set sessionId
    ''' </summary>
    Public Property Spid() As Integer
        Get
            Return c_iSpid
        End Get
        Set(ByVal Value As Integer)
            c_iSpid = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes the connection information used by the lock commands, including the SessionID.
    ''' </summary>
    ''' <returns>Returns zero if successful.</returns>
    Public Function Connection(ByRef oDataConnection As ConnectionInfo) As Integer
        ' The whole connection object is kept because each later lock call reads ServerRealName
        ' from it.
        c_oDataConnection = oDataConnection
        c_eVersion = oDataConnection.MacolaVersion
        g_oSQLMacLockProcessor.MacLockConnString = oDataConnection.MacLockConnectionString
        ' Replaces any session ID set earlier through the Spid property.
        c_iSpid = oDataConnection.SessionId

        Return 0
    End Function

    ''' <summary>
    ''' Fills the text and parameter lists of the six shared commands. Parameters.Clear runs first,
    ''' so a repeat call rebuilds the lists rather than adding parameters twice; InsertLockRecord
    ''' makes such a call when the insert text is empty. Returns -1 on any exception and otherwise
    ''' falls through with 0.
    ''' </summary>
    Private Function CreateQueries() As Integer
        Dim sSQL As String = ""

        Try
            sSQL = "INSERT INTO MACLOCKS(SessionID, ServerName, "
            sSQL &= "DBName, TableName, RowID)"
            sSQL &= "VALUES(@SessionID, @ServerName, @DBName, "
            sSQL &= "@TableName, @RowID)"

            c_oCmdInsert.CommandText = sSQL
            With c_oCmdInsert.Parameters
                .Clear()
                ' The sizes cap the values: 50 characters for the server, database and table names
                ' and 255 for the row ID.
                .Add("@SessionID", SqlDbType.Int, 4)
                .Add("@ServerName", SqlDbType.Char, 50)
                .Add("@DBName", SqlDbType.Char, 50)
                .Add("@TableName", SqlDbType.Char, 50)
                .Add("@RowID", SqlDbType.Char, 255)
            End With

            ' The match uses the lock's location only, not SessionID, so it finds a lock held by
            ' any session; the caller then compares the SessionID of the returned row.
            sSQL = "SELECT * FROM MACLOCKS "
            sSQL &= "Where "
            sSQL &= "ServerName = @ServerName and "
            sSQL &= "DBName = @DBName and "
            sSQL &= "TableName = @TableName and "
            sSQL &= "RowID = @RowID"

            c_oCmdRead.CommandText = sSQL
            With c_oCmdRead.Parameters
                .Clear()
                .Add("@ServerName", SqlDbType.Char, 50)
                .Add("@DBName", SqlDbType.Char, 50)
                .Add("@TableName", SqlDbType.Char, 50)
                .Add("@RowID", SqlDbType.Char, 255)
            End With

            'Server by server,  database by database delete of records
            sSQL = "DELETE FROM MACLOCKS "
            ' SessionID is part of the match, so only this session's own lock on the row is
            ' removed.
            sSQL &= "Where SessionID = @SessionID and "
            sSQL &= "ServerName = @ServerName and "
            sSQL &= "DBName = @DBName and "
            sSQL &= "TableName = @TableName and "
            sSQL &= "RowID = @RowID"

            c_oCmdDeleteWithRowID.CommandText = sSQL
            With c_oCmdDeleteWithRowID.Parameters
                .Clear()
                .Add("@SessionID", SqlDbType.Int, 4)
                .Add("@ServerName", SqlDbType.Char, 50)
                .Add("@DBName", SqlDbType.Char, 50)
                .Add("@TableName", SqlDbType.Char, 50)
                .Add("@RowID", SqlDbType.Char, 255)
            End With

            'Server by server,  database by database delete of records
            sSQL = "DELETE FROM MACLOCKS "
            ' With no RowID condition, this clears every row this session locked in one table.
            sSQL &= "Where SessionID = @SessionID and "
            sSQL &= "ServerName = @ServerName and "
            sSQL &= "DBName = @DBName and "
            sSQL &= "TableName = @TableName"

            c_oCmdDelete.CommandText = sSQL
            With c_oCmdDelete.Parameters
                .Clear()
                .Add("@SessionID", SqlDbType.Int, 4)
                .Add("@ServerName", SqlDbType.Char, 50)
                .Add("@DBName", SqlDbType.Char, 50)
                .Add("@TableName", SqlDbType.Char, 50)
            End With

            'Initial prep for Activity Log Module.  Only want database delete services for database ID
            sSQL = "DELETE FROM MACLOCKS "
            ' Clears this session's locks across all servers, databases and tables, except rows
            ' whose RowID is 'TRX'.
            sSQL &= "Where SessionID = @SessionID and rowID <> 'TRX'"

            c_oCmdDeleteIdOnly.CommandText = sSQL
            With c_oCmdDeleteIdOnly.Parameters
                .Clear()
                .Add("@SessionID", SqlDbType.Int, 4)
            End With

            sSQL = "DELETE FROM MACLOCKS "
            ' Any negative session ID matches, on every server, so this clears each such lock in
            ' the given database and table. GetUserSessionNo produces negative numbers of this
            ' kind.
            sSQL &= "Where SessionID < 0 and "
            sSQL &= "DBName = @DBName and "
            sSQL &= "TableName = @TableName"

            c_oCmdSpecialDelete.CommandText = sSQL
            With c_oCmdSpecialDelete.Parameters
                .Clear()
                .Add("@DBName", SqlDbType.Char, 50)
                .Add("@TableName", SqlDbType.Char, 50)
            End With
        Catch ex As Exception
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Overload for callers that don't need the blocking session's description; that text goes into
    ''' a local and is discarded.
    ''' </summary>
    Public Function LookForLockRecord(ByVal sTableName As String, ByVal sDatabase As String, ByVal sRowID As String, ByRef bRtnRecordFound As Boolean,
        ByRef bRtnLockedByThisUser As Boolean, ByRef sRtnErrMsg As String) As Long

        Dim sTemp As String = ""
        Return LookForLockRecord(sTableName, sDatabase, sRowID, bRtnRecordFound, bRtnLockedByThisUser, sTemp, sRtnErrMsg)

    End Function

    ''' <summary>
    ''' Sets the outputs to "not found" first, then reads the lock row for this server, database,
    ''' table and row. If a row exists, its SessionID is compared with this session's: equal means
    ''' the caller already holds the lock; otherwise the blocking session's details are fetched.
    ''' Returns -1 when an exception is caught and otherwise 0.
    ''' </summary>
    Public Function LookForLockRecord(ByVal sTableName As String, ByVal sDatabase As String, ByVal sRowID As String, ByRef bRtnRecordFound As Boolean, _
        ByRef bRtnLockedByThisUser As Boolean, ByRef sRtnBlockingSessionInformation As String, ByRef sRtnErrMsg As String) As Long

        Dim iProcessingReturnCode As Integer = 0
        Dim iSqlReturnCode As Integer = 0
        Dim odr As DataRow = Nothing
        Try

            bRtnLockedByThisUser = False
            bRtnRecordFound = False
            sRtnBlockingSessionInformation = ""

            With c_oCmdRead.Parameters

                .Item("@ServerName").Value = c_oDataConnection.ServerRealName
                .Item("@DBName").Value = sDatabase
                .Item("@TableName").Value = sTableName
                .Item("@RowID").Value = sRowID
                bRtnRecordFound = True

                iProcessingReturnCode = g_oSQLMacLockProcessor.ReturnSingleRow(c_oCmdRead, False, odr, bRtnRecordFound, sRtnErrMsg)

                If bRtnRecordFound Then
                    Dim iMacLockSessionID As Integer = 0
                    ' A null SessionID becomes 0. It then counts as held by this session only
                    ' while c_iSpid is also 0.
                    iMacLockSessionID = CInt(IIf(IsDBNull(odr("SessionID")) = True, 0, odr("SessionID")))

                    If iMacLockSessionID = c_iSpid Then
                        bRtnLockedByThisUser = True
                    Else
                        bRtnLockedByThisUser = False
                        ' Only a lock held by another session triggers the sys.sysprocesses
                        ' lookup.
                        iProcessingReturnCode = GetBlockingSessionInformation(iMacLockSessionID, sRtnBlockingSessionInformation, sRtnErrMsg)
                    End If
                End If

            End With

        Catch ex As Exception
            sRtnErrMsg = ex.Message
            Return -1
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Describes the session holding a lock by reading its host, login and program names from
    ''' sys.sysprocesses. A non-zero read code, a missing row or an exception all fall back to the
    ''' session ID alone, so callers get at least "Blocked By SessionID: n". Returns the read's
    ''' result code; it stays 0 if an exception is thrown before the read completes.
    ''' </summary>
    Private Function GetBlockingSessionInformation(iSessionID As Integer, ByRef sRtnBlockingSessionInformation As String, ByRef sRtnErrMsg As String) As Integer
        Dim iSqlRC As Integer = 0
        Dim bFound As Boolean = False
        Dim odr As DataRow = Nothing

        Try


            Using osqlcmd As New SqlCommand
                osqlcmd.CommandText = GetBlockingSessionInformationSQL()
                osqlcmd.Parameters.AddWithValue("@spid", iSessionID)

                iSqlRC = g_oSQLMacLockProcessor.ReturnSingleRow(osqlcmd, False, odr, bFound, sRtnErrMsg)

                If iSqlRC = 0 AndAlso bFound <> False AndAlso Not IsNothing(odr) Then

                    ' Example for session 57: four lines, starting with "Blocked By SessionID: 57"
                    ' and followed by the trimmed host, login and program names, each left empty
                    ' when its column is null.
                    sRtnBlockingSessionInformation = "Blocked By SessionID: " & iSessionID.ToString _
                   & Environment.NewLine & "Host Name: " & If(IsDBNull(odr("hostname")), "", odr("hostname").ToString.Trim) _
                   & Environment.NewLine & "Login Name: " & If(IsDBNull(odr("loginame")), "", odr("loginame").ToString.Trim) _
                   & Environment.NewLine & "Program Name: " & If(IsDBNull(odr("program_name")), "", odr("program_name").ToString.Trim)

                Else
                    'No record to get blocking sessions information from so just return the id
                    sRtnBlockingSessionInformation = "Blocked By SessionID: " & iSessionID.ToString
                End If

            End Using

        Catch ex As Exception
            sRtnBlockingSessionInformation = "Blocked By SessionID: " & iSessionID.ToString
        End Try

        Return iSqlRC

    End Function


    Private Function GetBlockingSessionInformationSQL() As String
        Dim sSQL As String = ""

        ' The session ID is passed as a parameter, and sys.sysprocesses identifies sessions by
        ' spid.
        sSQL = "select hostname,loginame, program_name from sys.sysprocesses where spid = @spid "

        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes this session's lock on a single row and leaves a lock held by another session
    ''' untouched. Parameter order here is database before table, the reverse of the lookup and
    ''' insert methods. Returns -1 on an exception and otherwise 0.
    ''' </summary>
    Public Function DeleteRecord(ByVal sDatabase As String, ByVal sTableName As String, ByVal sRowID As String, _
                              ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iProcessingReturnCode As Integer = 0
            Dim iRtnRecordCount As Short = 0
            Dim iSessionID As Integer = 0

            With c_oCmdDeleteWithRowID.Parameters

                .Item("@SessionID").Value = c_iSpid
                .Item("@ServerName").Value = c_oDataConnection.ServerRealName
                .Item("@DBName").Value = sDatabase
                .Item("@TableName").Value = sTableName
                .Item("@RowID").Value = sRowID

                iProcessingReturnCode = g_oSQLMacLockProcessor.ProcessSQL(c_oCmdDeleteWithRowID, False, iRtnRecordCount, sRtnErrMsg)

            End With

        Catch ex As Exception
            sRtnErrMsg = ex.Message
            Return -1
        Finally

        End Try

    End Function

    Public Function DeleteAllForUsedSessionId(ByRef sRtnErrMsg As String) As Integer
        'Description:  Removes all records in the MAcLocks table for the current usedSessionID.  SessionID was
        'set on the connection or other SessionID call.  An error message is passed back if something goes wrong.

        Try
            Dim iProcessingReturnCode As Integer = 0
            Dim iRtnRecordCount As Integer = 0

            ' While the session ID is 0, no statement is sent, so the method returns 0 without
            ' touching rows stored under session 0.
            With c_oCmdDeleteIdOnly.Parameters

                'Get the Currently used SessionID

                If c_iSpid <> 0 Then
                    .Item("@SessionID").Value = c_iSpid
                    iProcessingReturnCode = g_oSQLMacLockProcessor.ProcessSQL(c_oCmdDeleteIdOnly, False, iRtnRecordCount, sRtnErrMsg)
                End If

            End With

        Catch ex As Exception
            sRtnErrMsg = ex.Message
            Return -1
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Clears every lock this session holds in one table. Table comes before database here, the
    ''' reverse of the row-level DeleteRecord overload. Returns -1 with a prefixed message on an
    ''' exception and otherwise 0.
    ''' </summary>
    Public Function DeleteRecord(ByVal sTableName As String, ByVal sDatabase As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iProcessingReturnCode As Integer = 0
            Dim iRtnRecordCount As Integer = 0

            With c_oCmdDelete.Parameters

                .Item("@SessionID").Value = c_iSpid
                .Item("@ServerName").Value = c_oDataConnection.ServerRealName
                .Item("@DBName").Value = sDatabase
                .Item("@TableName").Value = sTableName

                iProcessingReturnCode = g_oSQLMacLockProcessor.ProcessSQL(c_oCmdDelete, False, iRtnRecordCount, sRtnErrMsg)

            End With

        Catch ex As Exception
            sRtnErrMsg = "MacLockFunctions: DeleteRecord: " & ex.Message
            Return -1
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Turns a user name into a negative number built from the character codes of its first four
    ''' characters, after trimming, upper-casing and padding with spaces. Example: "smith" becomes
    ''' "SMIT", whose codes 83, 77, 73 and 84 join to "83777384", giving -83777384; "AB" pads to "AB
    ''' " and gives -65663232. Returns -9999 on an exception.
    ''' </summary>
    Private Function GetUserSessionNo(ByVal sUserName As String) As Integer
        Try
            Dim c As Short = 0
            Dim iChar As Short = 0
            Dim sCodedValue As String = ""
            Dim iValue As Integer = 0

            sUserName = sUserName.Trim.ToUpper
            If sUserName.Length > 4 Then
                sUserName = sUserName.Substring(0, 4).ToUpper
            End If
            sUserName = sUserName.PadRight(4, " "c)


            c = 0
            Do

                ' A character whose code is above 99 adds three digits. Enough of them can make
                ' the number too large for CInt, which then throws and leads to the -9999 return.
                iChar = Asc(sUserName.Substring(c, 1))
                sCodedValue &= iChar.ToString.Trim
                c = CShort(c + 1)
            Loop While c <= 3

            iValue = CInt(Val(sCodedValue) * -1)

            GetUserSessionNo = iValue
        Catch ex As Exception
            Return -9999
        End Try

    End Function
    ''' <summary>
    ''' Writes a lock row for this session, retrying while no row is reported inserted: at most 11
    ''' attempts, sleeping 250 ms after each failed one, so a lasting failure takes about 2.75
    ''' seconds. Returns -1 with a message if the last attempt's processing code is non-zero or
    ''' nothing was inserted; otherwise it falls through with 0.
    ''' </summary>
    Public Function InsertLockRecord(ByVal sTableName As String, ByVal sDatabase As String, ByVal sRowID As String, ByRef iRtnRecordsInserted As Integer, ByRef iRtnSessionIDUsed As Integer, ByRef sRtnErrMsg As String) As Long
        'Lock records that are not in the MacLocks table record

        Try
            iRtnRecordsInserted = 0
            Dim iProcessingReturnCode As Integer = 0
            ' Rebuilds the commands when the insert text is empty, before its parameters are
            ' filled.
            If c_oCmdInsert.CommandText.Trim() = "" Then
                CreateQueries()
            End If

            With c_oCmdInsert.Parameters
                .Item("@SessionID").Value = c_iSpid
                .Item("@ServerName").Value = c_oDataConnection.ServerRealName
                .Item("@DBName").Value = sDatabase
                .Item("@TableName").Value = sTableName
                .Item("@RowID").Value = sRowID

                Dim iLockAttemptCount As Short = 0
                Do
                    ' Exits once the count reaches 11, so attempts run with counts 0 through 10.
                    If iLockAttemptCount > 10 Or iRtnRecordsInserted <> 0 Then
                        Exit Do
                    End If

                    iProcessingReturnCode = g_oSQLMacLockProcessor.ProcessSQL(c_oCmdInsert, False, iRtnRecordsInserted, sRtnErrMsg)

                    iLockAttemptCount += 1S

                    If iRtnRecordsInserted = 0 Then
                        Threading.Thread.Sleep(250)
                    Else
                        Exit Do
                    End If
                Loop

                ' Only the last attempt's processing code is checked, and that check comes before
                ' the inserted-row check.
                If iProcessingReturnCode <> 0 Then
                    sRtnErrMsg = "cMacLocks:InsertRecord:" & sRtnErrMsg
                    Return -1
                End If

                If iRtnRecordsInserted = 0 Then
                    sRtnErrMsg = "cMacLocks:InsertRecord:Failed"
                    Return -1
                End If

            End With

        Catch ex As Exception
            sRtnErrMsg = "cMacLocks Write Failed " & ex.Message
            Return -1
        Finally

        End Try

    End Function

End Class


''' <summary>
''' This class will be used primarily on c++ Macola what to know if a record is locked and the user name who locked it.
''' </summary>
Public Structure SessionIdUsed
    Public ServerName As String
    Public DBName As String
    Public TableName As String
    Public RowID As String
    ''' <summary>
    ''' ToString returns only this number; for example, a holder with session 57 displays as "57".
    ''' </summary>
    Public SessionID As Integer

    Sub New(ByVal sServerName As String, ByVal sDBName As String, ByVal sTableName As String, ByVal sRowID As String, ByVal iSessionID As Integer)

        ServerName = sServerName
        DBName = sDBName
        TableName = sTableName
        RowID = sRowID
        SessionID = iSessionID

    End Sub

    Public Overrides Function ToString() As String
        Return SessionID.ToString
    End Function
End Structure
