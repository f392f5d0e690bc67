''' <summary>Starts the SQL Server stand-in once, on a free loopback port, with a new folder.</summary>
Public Class StandInFixture
    Public ReadOnly Server As New SqlServerStandIn(0, Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))

    Public Sub New()
        Server.Start()
    End Sub

    ''' <summary>
    ''' The pooling text is spliced in before User Id, so it must end with its own semicolon.
    ''' </summary>
    Public Function ConnStr(ByVal database As String, Optional ByVal pooling As String = "") As String
        Return "Server=127.0.0.1," & Server.Port & ";Database=" & database & ";" & pooling & "User Id=sa;Password=x"
    End Function
End Class

''' <summary>Each call of DataFetcher, through the stand-in, with its error path.</summary>
Public Class DataFetcherTests
    Implements IClassFixture(Of StandInFixture)
    Private ReadOnly fixture As StandInFixture
    ''' <summary>
    ''' Starts at 99, a value no test expects, so an assertion on ret shows that the call wrote it.
    ''' </summary>
    Private ret As Integer = 99
    Private err As String = Nothing

    Public Sub New(ByVal fixture As StandInFixture)
        Me.fixture = fixture
    End Sub

    Private Function Connect(Optional ByVal database As String = "master") As DataFetcher
        Return New DataFetcher(fixture.ConnStr(database))
    End Function

    <Fact>
    Public Sub PooledStringSwitchesToTheNamedDatabase()
        ' Logging in to Sales creates Sales.db. The pooled string below opens on master and then
        ' needs USE to reach Sales, and USE only switches to a database that exists.
        Connect("Sales").Dispose()
        Using df As New DataFetcher(fixture.ConnStr("Sales", "Pooling=true;"))
            df.ExecuteQuery("CREATE TABLE Pooled (Id INTEGER)", ret, err)
            Assert.Equal(0, df.GetLastErrorValue)
        End Using
        ' The table's row in sqlite_master shows which database file received it: one in Sales,
        ' none in master.
        Dim made As String = "SELECT count(*) FROM sqlite_master WHERE name = 'Pooled'"
        Using sales As DataFetcher = Connect("Sales"), master As DataFetcher = Connect()
            Assert.Equal(1L, sales.ExecuteScalar(made, ret, err))
            Assert.Equal(0L, master.ExecuteScalar(made, ret, err))
        End Using
        ' NeverMade was never created, so the switch after the master login fails. The fetcher
        ' then reports connection error -1, and later calls return Nothing with ret -1.
        Using df As New DataFetcher(fixture.ConnStr("NeverMade", "Pooling=true;"))
            Assert.Equal(-1, df.GetLastErrorValue)
            Assert.False(df.IsConnected)
            Assert.Null(df.ExecuteScalar("SELECT 1", ret, err))
            Assert.Equal(-1, ret)
        End Using
    End Sub

    <Fact>
    Public Sub FillsADataSetWithEveryResultSet()
        Using df As DataFetcher = Connect()
            ' Two result sets fill two tables, and SQLite integers come back as Long, hence 1L.
            Dim ds As DataSet = df.ExecuteDataSet("SELECT 1 AS A; SELECT 'x' AS B, NULL AS C", ret, err)
            Assert.Equal(0, ret)
            Assert.Equal("", err)
            Assert.Equal(2, ds.Tables.Count)
            Assert.Equal(1L, ds.Tables(0).Rows(0)("A"))
            Assert.Equal(Of Object)("x", ds.Tables(1).Rows(0)("B"))
            ' The SQLite syntax error surfaces as code -2, with the same text in err and in
            ' GetLastErrorMessage.
            Assert.Null(df.ExecuteDataSet("SELECT FROM", ret, err))
            Assert.Equal(-2, ret)
            Assert.Contains("syntax error", err)
            Assert.Equal(err, df.GetLastErrorMessage)
            ' The given names go to the tables in result-set order.
            ds = df.ExecuteDataSet("SELECT 1 AS A; SELECT 2 AS B", ret, err, New String() {"First", "Second"})
            Assert.Equal(1L, ds.Tables("First").Rows(0)("A"))
            Assert.Equal(2L, ds.Tables("Second").Rows(0)("B"))
        End Using
    End Sub

    <Fact>
    Public Sub FillsOneTable()
        Using df As DataFetcher = Connect()
            ' Index 1 picks the second result set, whose real value arrives as a Double; an index
            ' with no result set gives Nothing and -3.
            Dim table As DataTable = df.ExecuteTable("SELECT 1 AS A; SELECT 2.5 AS B", ret, err, 1)
            Assert.Equal(2.5, table.Rows(0)("B"))
            Assert.Null(df.ExecuteTable("SELECT 1 AS A", ret, err, 1))
            Assert.Equal(-3, ret)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsOneValue()
        Using df As DataFetcher = Connect()
            ' Only the first column of the first row is returned, and a query with no rows yields
            ' Nothing without an error code.
            Assert.Equal(Of Object)("b", df.ExecuteScalar("SELECT 'b', 'c' UNION ALL SELECT 'd', 'e'", ret, err))
            Assert.Null(df.ExecuteScalar("SELECT 1 WHERE 0", ret, err))
            Assert.Equal(0, df.GetLastErrorValue)
            Assert.Null(df.ExecuteScalar("SELECT Id FROM Nowhere", ret, err))
            Assert.Equal(-2, ret)
        End Using
    End Sub

    <Fact>
    Public Sub StreamsRows()
        Using df As DataFetcher = Connect()
            ' Rows are read one at a time and values arrive as Long; the reader is closed before
            ' the fetcher runs its next command.
            Dim reader As IDataReader = df.ExecuteReader("SELECT 1 UNION ALL SELECT 2", ret, err)
            Assert.True(reader.Read())
            Assert.True(reader.Read())
            Assert.Equal(2L, reader(0))
            Assert.False(reader.Read())
            reader.Close()
            Assert.Null(df.ExecuteReader("SELECT Id FROM Nowhere", ret, err))
            Assert.Equal(-2, ret)
        End Using
    End Sub

    <Fact>
    Public Sub TransactionsKeepOrUndoTheirStatements()
        Dim sum As String = "SELECT total(Id) FROM Kept"
        Using df As DataFetcher = Connect(), other As DataFetcher = Connect()
            ' Commit and rollback with no transaction open are expected not to throw.
            df.CommitTransaction()
            df.RollBackTransaction()
            df.ExecuteQuery("CREATE TABLE Kept (Id INTEGER)", ret, err)
            df.BeginTransaction()
            df.ExecuteQuery("INSERT INTO Kept VALUES (1)", ret, err)
            Assert.Equal(0, df.GetLastErrorValue)
            df.RollBackTransaction()
            ' SQLite's total() gives 0.0 over no rows, so the rolled-back insert left nothing.
            Assert.Equal(0.0, df.ExecuteScalar(sum, ret, err))
            df.BeginTransaction()
            df.ExecuteQuery("INSERT INTO Kept VALUES (2)", ret, err)
            df.CommitTransaction()
            ' A second connection sees the committed 2.
            Assert.Equal(2.0, other.ExecuteScalar(sum, ret, err))
            ' This transaction is still open when both fetchers are disposed; the check at the end
            ' finds the sum still 2.0, so the 4 was not kept.
            df.BeginTransaction()
            df.ExecuteQuery("INSERT INTO Kept VALUES (4)", ret, err)
        End Using
        Using df As DataFetcher = Connect()
            df.BeginTransaction()
            ' With the connection closed in the middle of a transaction, commit reports -3 and the
            ' following rollback must not throw.
            df.CloseConnection()
            df.CommitTransaction()
            Assert.Equal(-3, df.GetLastErrorValue)
            df.RollBackTransaction()
        End Using
        Using df As DataFetcher = Connect()
            Assert.Equal(2.0, df.ExecuteScalar(sum, ret, err))
        End Using
    End Sub

    <Fact>
    Public Sub RunsAStatement()
        Using df As DataFetcher = Connect()
            df.ExecuteQuery("CREATE TABLE Affected (Id INTEGER)", ret, err)
            ' ExecuteQuery returns the number of rows affected, or -1 on failure with error code
            ' -2.
            Assert.Equal(2, df.ExecuteQuery("INSERT INTO Affected VALUES (1), (2)", ret, err))
            Assert.Equal(-1, df.ExecuteQuery("INSERT INTO Missing VALUES (1)", ret, err))
            Assert.Equal(-2, df.GetLastErrorValue)
        End Using
    End Sub

    <Fact>
    Public Sub FailuresAreLoggedAndTheNextSuccessClearsTheCode()
        ' The log file name carries the current day in ddMMyyyy form.
        Dim log As String = "c:\logs\GenericDBManipulation" & Date.Now.ToString("ddMMyyyy") & ".txt"
        Using df As DataFetcher = Connect()
            df.ExecuteQuery("DROP TABLE NeverMade", ret, err)
            Assert.Equal(-2, df.GetLastErrorValue)
            ' A logged failure includes a line starting with "Message : " followed by the error
            ' text.
            Assert.Contains("Message : " & df.GetLastErrorMessage, File.ReadAllText(log))
            df.ExecuteScalar("SELECT 1", ret, err)
            Assert.Equal(0, df.GetLastErrorValue)
            Assert.Equal("", df.GetLastErrorMessage)
            ' Each of these four calls, run right after a failure, must reset ret to 0 and err to
            ' empty.
            For Each succeed As Action In {Sub() df.ExecuteScalar("SELECT 1", ret, err), Sub() df.ExecuteQuery("SELECT 1", ret, err),
                                           Sub() df.ExecuteTable("SELECT 1", ret, err), Sub() df.ExecuteReader("SELECT 1", ret, err).Close()}
                df.ExecuteQuery("DROP TABLE NeverMade", ret, err)
                succeed()
                Assert.Equal(0, ret)
                Assert.Equal("", err)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CommandsStopAtTheirTimeout()
        Using df As DataFetcher = Connect()
            df.CommandTimeOut = 1
            ' The query below still times out after this 0, so setting 0 leaves a time limit in
            ' force; counting thirty million recursive rows runs long enough to exceed it.
            df.CommandTimeOut = 0
            Assert.Null(df.ExecuteScalar("WITH RECURSIVE n(x) AS (SELECT 1 UNION ALL SELECT x + 1 FROM n WHERE x < 30000000) SELECT count(*) FROM n", ret, err))
            Assert.Equal(-2, ret)
            Assert.Contains("Timeout", err)
            ' The connection remains usable after a timeout.
            Assert.Equal(1L, df.ExecuteScalar("SELECT 1", ret, err))
        End Using
    End Sub

    <Fact>
    Public Sub ClosesReopensAndReleases()
        ' There is no Using block because the test disposes by hand, twice, to check that the
        ' second Dispose does not throw.
        Dim df As DataFetcher = Connect()
        Assert.True(df.IsConnected)
        df.CloseConnection()
        Assert.False(df.IsConnected)
        ' A call on a closed fetcher reopens its connection.
        Assert.Equal(1L, df.ExecuteScalar("SELECT 1", ret, err))
        Assert.True(df.IsConnected)
        Dim reader As IDataReader = df.ExecuteReader("SELECT 1", ret, err)
        ' Disposing the fetcher also closes a reader still open on it.
        df.Dispose()
        Assert.True(reader.IsClosed)
        Assert.False(df.IsConnected)
        df.Dispose()
    End Sub
End Class
