' J10: record locks in msllockdb through MacLockFunctions, between two sessions on one company.
Public Class MacLockTests

    ''' <summary>
    ''' Each session opens on the MacLocks company under its own application name, which later
    ''' appears in the lock holder's description.
    ''' </summary>
    Private Shared Function Open(ByVal sAppName As String) As ConnectionInfo
        Dim ci As New ConnectionInfo, sErr As String = ""
        ci.Parameters(TestDatabase.Server, TestDatabase.MacolaCompany("MacLocks"), sAppName)
        Assert.Equal(0, ci.OpenFenbenexConnection(True, sErr))
        Return ci
    End Function

    ''' <summary>
    ''' MacLockFunctions must be bound to a session through Connection before any lock call.
    ''' </summary>
    Private Shared Function Locks(ByVal ci As ConnectionInfo) As MacLockFunctions
        Dim oLocks As New MacLockFunctions
        oLocks.Connection(ci)
        Return oLocks
    End Function

    Private Shared Function LockCount() As Integer
        ' Only lock rows for this company in msllockdb's MACLOCKS table are counted.
        Return CInt(TestDatabase.Scalar("msllockdb", "select count(*) from MACLOCKS where DBName = 'MacLocks'"))
    End Function

    <Fact>
    Public Sub ASecondSessionSeesTheLockAndWhoHoldsItAndCannotTakeIt()
        Dim a As ConnectionInfo = Open("OrderEntry"), b As ConnectionInfo = Open("Shipping")
        Dim la As MacLockFunctions = Locks(a), lb As MacLockFunctions = Locks(b)
        Dim sErr As String = "", iInserted As Integer, iSession As Integer, bFound As Boolean, bMine As Boolean, sHolder As String = ""

        ' The arguments are table, database and key; iInserted comes back as 1 when the lock row
        ' is written.
        Assert.Equal(0, la.InsertLockRecord("oeordhdr_sql", "MacLocks", "1001", iInserted, iSession, sErr))
        Assert.Equal(1, iInserted)
        Assert.Equal(0, la.LookForLockRecord("oeordhdr_sql", "MacLocks", "1001", bFound, bMine, sHolder, sErr))
        Assert.True(bFound AndAlso bMine)
        ' Session b finds the lock but not as its own. sHolder names a's SessionId and program
        ' name.
        Assert.Equal(0, lb.LookForLockRecord("oeordhdr_sql", "MacLocks", "1001", bFound, bMine, sHolder, sErr))
        Assert.True(bFound)
        Assert.False(bMine)
        Assert.StartsWith("Blocked By SessionID: " & a.SessionId, sHolder)
        Assert.Contains("Program Name: OrderEntry", sHolder)
        Assert.Equal(0, lb.LookForLockRecord("oeordhdr_sql", "MacLocks", "1002", bFound, bMine, sHolder, sErr))
        Assert.False(bFound)

        ' A second session can't take a held lock: it gets -1 and iInserted 0.
        Assert.Equal(-1, lb.InsertLockRecord("oeordhdr_sql", "MacLocks", "1001", iInserted, iSession, sErr))
        Assert.Equal(0, iInserted)

        a.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
        b.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr)
        ' Closing both sessions leaves no lock rows for the company.
        Assert.Equal(0, LockCount())
    End Sub

    <Fact>
    Public Sub LocksAreReleasedByRowByTableAndAtClose()
        Dim a As ConnectionInfo = Open("Release")
        Dim la As MacLockFunctions = Locks(a)
        Dim sErr As String = "", iInserted As Integer, iSession As Integer
        For Each sRow In {"2001", "2002", "2003"}
            Assert.Equal(0, la.InsertLockRecord("oeordhdr_sql", "MacLocks", sRow, iInserted, iSession, sErr))
        Next
        Assert.Equal(0, la.InsertLockRecord("imitmidx_sql", "MacLocks", "ITEM1", iInserted, iSession, sErr))
        Assert.Equal(4, LockCount())

        ' This three-argument form takes the database before the table, the reverse of
        ' InsertLockRecord, and frees one key: 4 locks become 3.
        Assert.Equal(0, la.DeleteRecord("MacLocks", "oeordhdr_sql", "2001", sErr))
        Assert.Equal(3, LockCount())
        ' The two-argument form (table, database) frees every lock on that table, leaving only the
        ' item lock.
        Assert.Equal(0, la.DeleteRecord("oeordhdr_sql", "MacLocks", sErr))
        Assert.Equal(1, LockCount())
        ' Closing the session releases its remaining lock.
        Assert.Equal(0, a.CloseFenbenexConnection(TrxEnums.TransactionAction.Commit, sErr))
        Assert.Equal(0, LockCount())
    End Sub

End Class
