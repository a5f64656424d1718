<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Describing a connection and its connection string, with no server.
Public Class ConnectionTests

    <Fact>
    Sub DescribesAConnection()
        ' Expects the names trimmed, this machine's name shown as "." and a 2-second timeout
        ' raised to 5.
        Dim Cnn As New MyConnection(" " & Environment.MachineName & " ", " SQLEXPRESS ", " Sales ", 2)
        Assert.Equal(".\SQLEXPRESS ; Sales ; 5", Cnn.CnnStringDisplay)
        Assert.Equal(".\SQLEXPRESS", Cnn.ComputerServer)
        ' A 300-second timeout is expected to be capped at 200.
        Assert.Equal(200, New MyConnection("", "S", "D", 300).ConnectionTimeOut)

        Dim Back As New MyConnection("Server1\SQLEXPRESS ; Sales ; 30")
        Assert.Equal("Server1\SQLEXPRESS ; Sales ; 30", Back.CnnStringDisplay)
        ' An empty string is expected to leave ServerName Nothing, while a missing backslash or a
        ' timeout that is not a number must throw.
        Assert.Null(New MyConnection("").ServerName)
        Assert.ThrowsAny(Of Exception)(Function() New MyConnection("Server1 SQLEXPRESS ; Sales ; 30"))
        Assert.ThrowsAny(Of Exception)(Function() New MyConnection("Server1\SQLEXPRESS ; Sales ; soon"))
    End Sub

    <Fact>
    Sub MakesTheConnectionString()
        ' With no computer name, "." is expected; the timeout defaults to 30, and with no user the
        ' string turns on integrated security.
        Assert.Equal("Data Source=.\S;Initial Catalog=D;Connect Timeout=30;Integrated Security=true;",
                     MyConnection.CnnStringMaker(Nothing, "S", "D"))
        Assert.Equal("Data Source=H\S;Initial Catalog=D;Connect Timeout=9;Integrated Security=false;;user id=u;password=p;Pooling=false",
                     MyConnection.CnnStringMaker("H", "S", "D", 9, "u", "p", "Pooling=false"))

        Dim Cnn As New MyConnection("Server1", "S", "D", 10)
        Try
            ' These strings are shared: the first is expected only when there is no user ID, and
            ' the second only when there is one; the Finally resets them so later tests start
            ' clean.
            CustomCommand.UnUserAdditionalString = "Pooling=false"
            CustomCommand.UserAdditionalString = "Application Name=Shop"
            Assert.Equal("Data Source=Server1\S;Initial Catalog=D;Connect Timeout=10;Integrated Security=true;Pooling=false", Cnn.ConnectionString)
            CustomCommand.ConnectionUserID = "sa"
            CustomCommand.ConnectionUserPass = "pw"
            Assert.Equal("Data Source=Server1\S;Initial Catalog=D;Connect Timeout=10;Integrated Security=false;;user id=sa;password=pw;Application Name=Shop", Cnn.ConnectionString)
            Dim Sql As SqlClient.SqlConnection = Cnn.SqlConnection
            Assert.Equal("D", Sql.Database)
            Assert.Equal(10, Sql.ConnectionTimeout)
            ' SuspendUser is expected to bring back integrated security even though a user ID is
            ' still set.
            Cnn.SuspendUser = True
            Assert.True(Cnn.NoUser)
            Assert.Contains("Integrated Security=true", Cnn.ConnectionString)
        Finally
            CustomCommand.ConnectionUserID = Nothing
            CustomCommand.UnUserAdditionalString = ""
            CustomCommand.UserAdditionalString = ""
        End Try
        ' IsSqlClient is expected to be false for a connection naming this machine and true for
        ' one naming Server1.
        Assert.True(Cnn.IsSqlClient)
        Assert.False(New MyConnection(Environment.MachineName, "S", "D", 10).IsSqlClient)
    End Sub

    <Fact>
    Sub ReadsAConnectionBackFromItsString()
        Dim Cnn As MyConnection = MyConnection.GetConnectionFromCnnStr("Data Source=Server1\SQLEXPRESS;Initial Catalog=Sales;Connect Timeout=45;Integrated Security=True")
        ' Reading a connection back is expected to lowercase the names and to set SuspendUser for
        ' integrated security.
        Assert.Equal("server1\sqlexpress ; sales ; 45", Cnn.CnnStringDisplay)
        Assert.True(Cnn.SuspendUser)
        ' A missing timeout is expected to read back as 30; an empty string, SSPI security or a
        ' server with no instance each give Nothing.
        Assert.Equal(30, MyConnection.GetConnectionFromCnnStr("Data Source=.\S;Initial Catalog=D").ConnectionTimeOut)
        Assert.Null(MyConnection.GetConnectionFromCnnStr(""))
        Assert.Null(MyConnection.GetConnectionFromCnnStr("Data Source=.\S;Initial Catalog=D;Integrated Security=SSPI"))
        Assert.Null(MyConnection.GetConnectionFromCnnStr("Data Source=Server1;Initial Catalog=D"))
    End Sub

End Class
