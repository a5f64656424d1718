' Commands run against a server: the SQL Server stand-in.
Public Class ServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so every test leaves
    ''' the shared user ID and default connection cleared for the next one.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        CustomCommand.ConnectionUserID = Nothing
        CustomCommand.DefaultConnection = Nothing
    End Sub

    <Fact>
    Sub TestsConnectivity()
        Dim Cnn As MyConnection = StubServer.Connect("Connectivity")
        ' The cursor is set beforehand so the check after TestConectivity shows that whatever
        ' cursor it shows is put back.
        Cursor.Current = Cursors.Hand
        Assert.Equal(MyConnection.ConectionConectivityEnum.Connected, Cnn.TestConectivity)
        Assert.Same(Cursors.Hand, Cursor.Current)
        Assert.Equal(MyConnection.ConectionConectivityEnum.NotAvailable, New MyConnection(".\STUB ; Missing ; 5").TestConectivity)
        Assert.Equal(MyConnection.ConectionConectivityEnum.NotAvailable, New MyConnection(".", "", "Connectivity", 5).TestConectivity)
        Assert.Equal(MyConnection.ConectionConectivityEnum.NotAvailable, New MyConnection("127.0.0.2", "STUB", "Connectivity", 5).TestConectivity)
    End Sub

    <Fact>
    Sub RunsPlainSql()
        Dim Cnn As MyConnection = StubServer.Connect("PlainSql")
        Cnn.Execute("CREATE TABLE Items (Id INT, Name TEXT)")
        ' A single INSERT with two value rows reports 2 affected rows through the stub's DONE
        ' count.
        Assert.Equal(2, Cnn.Execute("INSERT INTO Items VALUES (1, 'a'), (2, 'b')"))
        Assert.Equal(2, Cnn.ExecuteScalar("SELECT COUNT(*) FROM Items"))
        ' Expects the path of the stub's SQLite file for this database, which ends in PlainSql.db.
        Assert.EndsWith("PlainSql.db", Cnn.PhyisicalName)
    End Sub

    <Fact>
    Sub ReadsAProcedureAsRows()
        CustomCommand.DefaultConnection = StubServer.Connect("Rows")
        CustomCommand.DefaultConnection.Execute("CREATE TABLE Items (Id INT, Name TEXT)")
        CustomCommand.DefaultConnection.Execute("INSERT INTO Items VALUES (1, 'Pen'), (2, NULL), (3, 'Ink')")
        CustomCommand.DefaultConnection.Execute("CREATE PROCEDURE ItemsFrom @First INT AS SELECT Id, Name FROM Items WHERE Id >= @First ORDER BY Id")
        Dim Cmd As New CustomCommand("ItemsFrom")
        Cmd.Parameters("@First", 2)
        ' Fill and Read are expected to run the procedure independently: Fill returns rows 2 and
        ' 3, and Read then walks the same two rows from the start.
        Dim Table As DataTable = Cmd.Fill
        Assert.Equal(2, Table.Rows.Count)
        Assert.Equal("Ink", Table.Rows(1)("Name"))
        Assert.True(Cmd.Read)
        ' Row 2 has a NULL Name, so the default given to Field is expected back.
        Assert.Equal("none", Cmd.Field("Name", "none"))
        Assert.True(Cmd.Read)
        Assert.Equal(3, Cmd.Field("Id"))
        Assert.False(Cmd.Read)
        ' With 32768 rows of one 8-byte integer, each ROW token takes 10 bytes, so the reply is
        ' over 320,000 bytes and has to be split into more than 80 packets.
        Dim Many As New CustomCommand("WITH RECURSIVE N(I) AS (SELECT 1 UNION ALL SELECT I + 1 FROM N WHERE I < 32768) SELECT I FROM N", CommandType:=CommandType.Text)
        Do While Many.Read
        Loop
        Assert.Equal(32768, Many.Field("I"))
    End Sub

    <Fact>
    Sub ExecutesForRowsAndOneValue()
        Dim Cnn As MyConnection = StubServer.Connect("Execute")
        Cnn.Execute("CREATE TABLE Items (Id INT, Name TEXT)")
        Cnn.Execute("INSERT INTO Items VALUES (1, 'Pen')")
        Dim Update As New CustomCommand("UPDATE Items SET Name = @Name WHERE Id = @Id", Cnn, CommandType.Text)
        Update.Parameters("@Name", "Ink", "@Id", 1)
        ' Execute(True) is expected to return the affected-row count and to throw EXCNoRowAffected
        ' only when that count is 0; plain Execute() returns 0 instead.
        Assert.Equal(1, Update.Execute(True))
        ' Only @Id changes here; @Name keeps "Ink".
        Update.ChangeParameters("@Id", 9)
        Assert.Equal(0, Update.Execute())
        Assert.Equal("No Rows affected on the commmand.", Assert.Throws(Of EXCNoRowAffected)(Function() Update.Execute(True)).Message)
        Dim Count As New CustomCommand("SELECT COUNT(*) FROM Items WHERE Name = @Name", Cnn, CommandType.Text)
        Count.Parameters("@Name", "Ink")
        Assert.Equal(1, Count.ExecuteScalar)
    End Sub

    <Fact>
    Sub ReadsOutputParameters()
        Dim Cnn As MyConnection = StubServer.Connect("Output")
        Cnn.Execute("CREATE TABLE Items (Id INTEGER PRIMARY KEY, Name TEXT)")
        Cnn.Execute("CREATE PROCEDURE AddItem @Name NVARCHAR(20), @Id INT OUTPUT, @Said NVARCHAR(40) OUTPUT AS " &
                    "INSERT INTO Items (Name) VALUES (@Name); SET @Id = last_insert_rowid(); SET @Said = 'added ' || @Name")
        Dim Cmd As New CustomCommand("AddItem", Cnn)
        Cmd.Parameters("@Name", "Pen")
        Cmd.Parameter("@Id", 0, ParameterDirection.Output)
        ' A string output parameter is given a size of 40 so that the returned text fits.
        Cmd.Parameter("@Said", Nothing, 40, ParameterDirection.Output)
        Cmd.Execute()
        ' The stub evaluates each SET @x = expression as a SELECT, so @Id receives
        ' last_insert_rowid(), which is 1 for the first row.
        Assert.Equal(1, Cmd.Parameter("@Id"))
        Assert.Equal("added Pen", Cmd.Parameter("@Said"))
        Cmd.ChangeParameters("@Name", "Ink")
        Cmd.Execute()
        Assert.Equal(2, Cmd.Parameter("@Id"))
        Assert.Equal("added Ink", Cmd.Parameter("@Said"))
    End Sub

    <Fact>
    Sub JoinsCommandsInOneTransaction()
        Dim Cnn As MyConnection = StubServer.Connect("Transaction")
        Cnn.Execute("CREATE TABLE T (N INT)")
        Dim Main As New CustomCommand("INSERT INTO T VALUES (1)", Cnn, CommandType.Text)
        Main.BeginTrans()
        Main.Execute()
        ' Passing Main as the last argument runs this command inside Main's transaction, and a
        ' second BeginTrans on Main is expected to throw.
        Call New CustomCommand("INSERT INTO T VALUES (2)", Cnn, CommandType.Text, Main).Execute()
        Assert.Equal("More than 1 transaction", Assert.Throws(Of MyObjects.CustomException)(Sub() Main.BeginTrans()).Message)
        Main.RollBack()
        ' The rollback is expected to undo both inserts, leaving 0 rows; after the commit below, 2
        ' rows remain.
        Assert.Equal(0, Cnn.ExecuteScalar("SELECT COUNT(*) FROM T"))
        Main.BeginTrans()
        Main.Execute()
        Call New CustomCommand("INSERT INTO T VALUES (2)", Cnn, CommandType.Text, Main).Execute()
        Main.Commit()
        Assert.Equal(2, Cnn.ExecuteScalar("SELECT COUNT(*) FROM T"))
        Main.BeginTrans()
        Main.Execute()
        ' Rolling back to the save point "Second" undoes only the later insert and keeps the
        ' transaction open, so the commit adds 1 row to the earlier 2, for 3 in all.
        Main.Command.Transaction.Save("Second")
        Call New CustomCommand("INSERT INTO T VALUES (2)", Cnn, CommandType.Text, Main).Execute()
        Main.RollBack("Second")
        Main.Commit()
        Assert.Equal(3, Cnn.ExecuteScalar("SELECT COUNT(*) FROM T"))
    End Sub

    <Fact>
    Sub ServerErrorsReachTheCallerAndTheConnectionGoesOn()
        Dim Cnn As MyConnection = StubServer.Connect("Errors")
        ' The stub reports SQLite's "no such table" text, and the caller is expected to receive it
        ' as an SqlException.
        Assert.Contains("no such table", Assert.Throws(Of SqlClient.SqlException)(Function() New CustomCommand("SELECT * FROM Missing", Cnn, CommandType.Text).Fill).Message)
        Assert.Equal(2812, Assert.Throws(Of SqlClient.SqlException)(Function() New CustomCommand("NoSuchProcedure", Cnn).Execute).Number)
        ' After both errors, the same connection is expected to keep working.
        Assert.Equal(1, New CustomCommand("SELECT 1", Cnn, CommandType.Text).ExecuteScalar)
        ' PhyisicalName is expected to be Nothing when the database cannot be opened.
        Assert.Null(New MyConnection(".\STUB ; Missing ; 5").PhyisicalName)
    End Sub

    <Fact>
    Sub SilentCommandsThrowWhenTheServerIsUnreachable()
        Dim Down As New MyConnection("127.0.0.2", "STUB", "Down", 5)
        ' SilentMode on the command is expected to turn a failed connection into
        ' NoConnectionException with the SqlException kept inside; SilentConnection on the
        ' connection does the same for Fill.
        Dim Ex As NoConnectionException = Assert.Throws(Of NoConnectionException)(Function() New CustomCommand("P", Down, SilentMode:=True).Execute)
        Assert.Equal("error in connection to Sql server." & vbLf & "Please check the sql server.", Ex.Message.Replace(vbCr, ""))
        Assert.IsType(Of SqlClient.SqlException)(Ex.InnerException)
        Down.SilentConnection = True
        Assert.Throws(Of NoConnectionException)(Function() New CustomCommand("P", Down).Fill)
    End Sub
End Class
