''' <summary>The parts that need no server: the pooled connection string's rewrite, and a failed connection.</summary>
Public Class ConnectionStringTests

    ''' <summary>
    ''' Every assertion here runs without a listening server; the failed connection below uses a
    ''' port where nothing answers.
    ''' </summary>
    <Fact>
    Public Sub PoolingStringOpensOnMasterAndNamesTheDatabase()
        ' With Pooling in the string, the rewrite returns the database name first, then the string
        ' pointed at master, with the key spelled DataBase and a trailing semicolon added.
        Dim pooled As String = "Server=s;Database=Sales;Pooling=true"
        Dim expected As String() = {"Sales", "Server=s;DataBase=master;Pooling=true;"}
        Assert.Equal(expected, DataFetcher.SharedConnStrModifier(pooled))
        ' Without Pooling, the name slot is empty and the string comes back unchanged.
        Dim plain As String = "Server=s;Database=Sales"
        Assert.Equal(New String() {"", plain}, DataFetcher.SharedConnStrModifier(plain))
        ' A Nothing connection string still builds an instance, and its ConnStrModifier gives the
        ' same pairs as the shared one.
        Using df As New DataFetcher(Nothing)
            Assert.Equal(expected, df.ConnStrModifier(pooled))
            Assert.Equal(New String() {"", plain}, df.ConnStrModifier(plain))
        End Using
    End Sub

    <Fact>
    Public Sub FailedConnectionReportsMinusOne()
        ' Nothing listens on loopback port 1, and the two-second Connect Timeout keeps the failure
        ' quick.
        Using df As New DataFetcher("Server=127.0.0.1,1;Database=Sales;User Id=sa;Password=x;Connect Timeout=2")
            Assert.Equal(-1, df.GetLastErrorValue)
            Assert.NotEqual("", df.GetLastErrorMessage)
            Assert.False(df.IsConnected)
        End Using
        For Each blank As String In {Nothing, ""}
            Using df As New DataFetcher(blank)
                Assert.Equal(-1, df.GetLastErrorValue)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ErrorsCarryTheirCodeAndASpaceForABlankMessage()
        ' Connection failures carry -1 and SQL failures carry -2; a Nothing or all-blank message
        ' becomes a single space.
        Assert.Equal(-1, New DBConnectionException("lost").ErrorValue)
        Assert.Equal(" ", New DBConnectionException(Nothing).Message)
        Assert.Equal(-2, New DBSqlException("bad").ErrorValue)
        Assert.Equal(" ", New DBSqlException(Nothing).Message)
        Assert.Equal(" ", New DBSqlException("  ").Message)
    End Sub
End Class
