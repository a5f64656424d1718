' Shows the library's main use: Example.exe "Computer\Server ; Database ; Timeout" LOGIN PASSWORD
Module Example

    Sub Main(ByVal Args As String())
        ' ConnectionUserID and ConnectionUserPass are shared values set before the connection is
        ' made; the tests show that once a user ID is set, the connection string uses an SQL login
        ' instead of integrated security.
        CustomCommand.ConnectionUserID = Args(1)
        CustomCommand.ConnectionUserPass = Args(2)
        ' Args(0) must be "Computer\Server ; Database ; Timeout"; the tests show that a missing
        ' backslash or a timeout that is not a number throws here.
        CustomCommand.DefaultConnection = New CustomCommand.MyConnection(Args(0))
        Dim Cnn As CustomCommand.MyConnection = CustomCommand.DefaultConnection
        Console.WriteLine("Connection " & Cnn.CnnStringDisplay & ": " & Cnn.TestConectivity.ToString)

        Cnn.Execute("CREATE TABLE Items (Id INTEGER PRIMARY KEY, Name TEXT, Price DECIMAL)")
        Cnn.Execute("CREATE PROCEDURE AddItem @Name NVARCHAR(50), @Price DECIMAL, @Id INT OUTPUT AS " &
                    "INSERT INTO Items (Name, Price) VALUES (@Name, @Price); SET @Id = last_insert_rowid()")
        Cnn.Execute("CREATE PROCEDURE ItemsFrom @MinPrice DECIMAL AS SELECT Id, Name, Price FROM Items WHERE Price >= @MinPrice ORDER BY Id")

        Dim Add As New CustomCommand("AddItem")
        Add.Parameters("@Name", "Pen", "@Price", 1.5D)
        Add.Parameter("@Id", 0, ParameterDirection.Output)
        Add.Execute()
        Console.WriteLine("Added Pen as item " & Add.Parameter("@Id").ToString)
        ' Only the named input values change; @Id stays an output parameter, so the second Execute
        ' overwrites it with Ink's id.
        Add.ChangeParameters("@Name", "Ink", "@Price", 4.25D)
        Add.Execute()
        Console.WriteLine("Added Ink as item " & Add.Parameter("@Id").ToString)

        Dim Items As New CustomCommand("ItemsFrom")
        Items.Parameters("@MinPrice", 1D)
        While Items.Read
            Console.WriteLine("Row: " & Items.Field("Id").ToString & " " & Items.Field("Name").ToString & " " & Items.Field("Price").ToString)
        End While

        Dim Raise As New CustomCommand("UPDATE Items SET Price = Price * 2 WHERE Name = @Name", , CommandType.Text)
        Raise.Parameters("@Name", "Pen")
        Raise.BeginTrans()
        Raise.Execute(True)
        ' Passing Raise as the last argument joins its transaction, so the single Commit below
        ' makes both updates permanent together.
        Dim Rename As New CustomCommand("UPDATE Items SET Name = 'Pen (2x)' WHERE Name = @Name", , CommandType.Text, Raise)
        Rename.Parameters("@Name", "Pen")
        Rename.Execute(True)
        Raise.Commit()
        ' Item 1 is Pen: its price was doubled from 1.5 to 3 and it was renamed "Pen (2x)".
        Console.WriteLine("Committed: " & Cnn.ExecuteScalar("SELECT Name || ' costs ' || Price FROM Items WHERE Id = 1").ToString)
    End Sub

End Module
