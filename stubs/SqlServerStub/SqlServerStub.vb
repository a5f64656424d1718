' A stand-in for Microsoft SQL Server, so that the library's commands can run where no SQL Server
' can be had. It is not SQL Server: it speaks just enough of TDS 7.4 (and of the SQL Server Browser's
' UDP answer) for System.Data.SqlClient, on 127.0.0.1 only, and hands every statement to SQLite.
' The database NAME is the file DATA_FOLDER/NAME.db; any SQL login is accepted.
' Start: mono SqlServerStub.exe DATA_FOLDER [PORT]
Public Module SqlServerStub

    ''' <summary>
    ''' SQL Server listens on TCP port 1433 by default; this stub defaults to 14330, and Main
    ''' accepts another port as its second argument.
    ''' </summary>
    Public Const DefaultPort As Integer = 14330

    Sub Main(ByVal Args As String())
        Dim Port As Integer = If(Args.Length > 1, CInt(Args(1)), DefaultPort)
        Start(Args(0), Port)
        Console.WriteLine("SqlServerStub listening on 127.0.0.1:" & Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts the TDS listener on 127.0.0.1:Port and the Browser answer on UDP 127.0.0.1:1434, each
    ''' on a background thread.
    ''' </summary>
    Public Sub Start(ByVal DataFolder As String, Optional ByVal Port As Integer = DefaultPort)
        Dim Tcp As New TcpListener(IPAddress.Loopback, Port)
        Tcp.Start()
        Dim Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Background(Sub() Browser(Udp, Port))
        Background(Sub()
                       While True
                           Dim Client As TcpClient = Tcp.AcceptTcpClient()
                           Background(AddressOf New Session(Client, DataFolder).Run)
                       End While
                   End Sub)
    End Sub

    Private Sub Background(ByVal Work As ThreadStart)
        Dim Worker As New Thread(Work) With {.IsBackground = True}
        Worker.Start()
    End Sub

    ' Answers every instance name with this TCP port.
    Private Sub Browser(ByVal Udp As UdpClient, ByVal Port As Integer)
        While True
            Try
                Dim From As New IPEndPoint(IPAddress.Any, 0)
                Dim Request As Byte() = Udp.Receive(From)
                Dim Instance As String = Encoding.ASCII.GetString(Request, 1, Request.Length - 1).TrimEnd(ChrW(0))
                ' The version in the reply is fixed whatever instance is asked for, whereas the
                ' SQL Server Browser does not answer for an instance that is not installed.
                Dim Text As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;" & Instance & _
                                                            ";IsClustered;No;Version;15.0.2000.5;tcp;" & Port & ";;")
                Dim Reply As New List(Of Byte) From {5, CByte(Text.Length And 255), CByte(Text.Length >> 8)}
                Reply.AddRange(Text)
                Udp.Send(Reply.ToArray, Reply.Count, From)
            Catch ex As SocketException
            End Try
        End While
    End Sub

End Module

''' <summary>A TDS type as it stands in TYPE_INFO.</summary>
Friend Class TdsType
    Public Code As Byte, Size As Integer, Prec As Byte, Scale As Byte
    Public Shared ReadOnly ServerCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Collation As Byte() = ServerCollation

    Sub New(ByVal _Code As Byte, ByVal _Size As Integer)
        Code = _Code
        Size = _Size
    End Sub

    ''' <summary>The type a column takes from the .NET value that SQLite gave.</summary>
    Shared Function ForValue(ByVal Value As Object) As TdsType
        Select Case Type.GetTypeCode(Value.GetType)
            Case TypeCode.Int64 : Return New TdsType(&H26, 8)
            Case TypeCode.Int32 : Return New TdsType(&H26, 4)
            Case TypeCode.Int16 : Return New TdsType(&H26, 2)
            Case TypeCode.Byte : Return New TdsType(&H26, 1)
            Case TypeCode.Boolean : Return New TdsType(&H68, 1)
            Case TypeCode.Double : Return New TdsType(&H6D, 8)
            Case TypeCode.Single : Return New TdsType(&H6D, 4)
            Case TypeCode.Decimal : Return New TdsType(&H6A, 17) With {.Prec = 38}
            Case TypeCode.DateTime : Return New TdsType(&H6F, 8)
        End Select
        If TypeOf Value Is Byte() Then Return New TdsType(&HA5, 8000)
        If TypeOf Value Is Guid Then Return New TdsType(&H24, 16)
        Return New TdsType(&HE7, 8000)
    End Function

    Shared Function Read(ByVal R As BinaryReader) As TdsType
        Dim T As New TdsType(R.ReadByte, 0)
        Select Case T.Code
            Case &H26, &H68, &H6D, &H6F, &H24 : T.Size = R.ReadByte
            Case &H6A, &H6C : T.Size = R.ReadByte : T.Prec = R.ReadByte : T.Scale = R.ReadByte
            Case &HE7 : T.Size = R.ReadUInt16 : T.Collation = R.ReadBytes(5)
            Case &HA5 : T.Size = R.ReadUInt16
            Case Else : Throw New NotSupportedException("TDS type " & T.Code)
        End Select
        Return T
    End Function

    Sub Write(ByVal W As BinaryWriter)
        W.Write(Code)
        Select Case Code
            Case &HE7 : W.Write(CUShort(Size)) : W.Write(Collation)
            Case &HA5 : W.Write(CUShort(Size))
            Case &H6A, &H6C : W.Write(CByte(Size)) : W.Write(Prec) : W.Write(Scale)
            Case Else : W.Write(CByte(Size))
        End Select
    End Sub

    Function ReadValue(ByVal R As BinaryReader) As Object
        Dim Bytes As Byte()
        If Code = &HE7 Or Code = &HA5 Then
            If Size = &HFFFF Then
                Bytes = ReadPlp(R)
            Else
                Dim Length As Integer = R.ReadUInt16
                Bytes = If(Length = &HFFFF, Nothing, R.ReadBytes(Length))
            End If
            If Bytes Is Nothing Then Return DBNull.Value
            If Code = &HA5 Then Return Bytes
            Return Encoding.Unicode.GetString(Bytes)
        End If
        Dim Count As Integer = R.ReadByte
        If Count = 0 Then Return DBNull.Value
        Bytes = R.ReadBytes(Count)
        Select Case Code
            Case &H26
                Select Case Count
                    Case 1 : Return Bytes(0)
                    Case 2 : Return BitConverter.ToInt16(Bytes, 0)
                    Case 4 : Return BitConverter.ToInt32(Bytes, 0)
                    Case Else : Return BitConverter.ToInt64(Bytes, 0)
                End Select
            Case &H68 : Return Bytes(0) <> 0
            Case &H6D : Return If(Count = 4, CDbl(BitConverter.ToSingle(Bytes, 0)), BitConverter.ToDouble(Bytes, 0))
            Case &H6A, &H6C
                ReDim Preserve Bytes(16)
                Return New Decimal(BitConverter.ToInt32(Bytes, 1), BitConverter.ToInt32(Bytes, 5), _
                                   BitConverter.ToInt32(Bytes, 9), Bytes(0) = 0, Scale)
            Case &H6F
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(Bytes, 0)) _
                                               .AddMilliseconds(Math.Round(BitConverter.ToUInt32(Bytes, 4) * 10 / 3))
            Case Else : Return New Guid(Bytes)
        End Select
    End Function

    Private Shared Function ReadPlp(ByVal R As BinaryReader) As Byte()
        If R.ReadUInt64 = UInt64.MaxValue Then Return Nothing
        Dim Data As New MemoryStream
        Dim Chunk As Integer = R.ReadInt32
        While Chunk > 0
            Data.Write(R.ReadBytes(Chunk), 0, Chunk)
            Chunk = R.ReadInt32
        End While
        Return Data.ToArray
    End Function

    Sub WriteValue(ByVal W As BinaryWriter, ByVal Value As Object)
        Dim Bytes As Byte(), Wide As Boolean = Code = &HE7 Or Code = &HA5
        If Value Is Nothing OrElse IsDBNull(Value) Then
            If Wide Then W.Write(UShort.MaxValue) Else W.Write(CByte(0))
            Return
        End If
        Select Case Code
            Case &HE7 : Bytes = Encoding.Unicode.GetBytes(CStr(Value))
            Case &HA5 : Bytes = CType(Value, Byte())
            Case &H26 : Bytes = BitConverter.GetBytes(CLng(Value)) : ReDim Preserve Bytes(Size - 1)
            Case &H68 : Bytes = New Byte() {CByte(If(CBool(Value), 1, 0))}
            Case &H6D : Bytes = If(Size = 4, BitConverter.GetBytes(CSng(Value)), BitConverter.GetBytes(CDbl(Value)))
            Case &H6A, &H6C
                Dim Number As Decimal = CDec(Value)
                Dim Bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(Number) * CDec(10 ^ Scale)))
                Bytes = New Byte(16) {}
                Bytes(0) = If(Number < 0, 0, 1)
                Buffer.BlockCopy(Bits, 0, Bytes, 1, 12)
                ReDim Preserve Bytes(Size - 1)
            Case &H6F
                Dim Time As DateTime = CDate(Value)
                Bytes = New Byte(7) {}
                BitConverter.GetBytes((Time.Date - New DateTime(1900, 1, 1)).Days).CopyTo(Bytes, 0)
                BitConverter.GetBytes(CUInt(Time.TimeOfDay.Ticks * 3 \ 100000)).CopyTo(Bytes, 4)
            Case Else : Bytes = If(TypeOf Value Is Guid, CType(Value, Guid), New Guid(CStr(Value))).ToByteArray
        End Select
        If Wide Then W.Write(CUShort(Bytes.Length)) Else W.Write(CByte(Bytes.Length))
        W.Write(Bytes)
    End Sub
End Class

''' <summary>One client connection, with its own SQLite connection.</summary>
Friend Class Session
    Private Class Param
        Public Name As String, Status As Byte, Type As TdsType, Value As Object
    End Class

    Dim Client As TcpClient, Net As NetworkStream, Input As BinaryReader, DataFolder As String
    Dim Db As SqliteConnection
    Dim Out As New MemoryStream
    Dim W As New BinaryWriter(Out, Encoding.Unicode)
    Dim TransactionId As Long

    Sub New(ByVal _Client As TcpClient, ByVal _DataFolder As String)
        Client = _Client
        Net = Client.GetStream
        Input = New BinaryReader(Net)
        DataFolder = _DataFolder
    End Sub

    Sub Run()
        Try
            While True
                Dim Type As Byte
                Dim Message As Byte() = ReadMessage(Type)
                If Message Is Nothing Then Exit While
                Dim R As New BinaryReader(New MemoryStream(Message))
                ' SQL batches, RPC and transaction requests start with ALL_HEADERS, which are skipped.
                If Type = &H1 Or Type = &H3 Or Type = &HE Then R.BaseStream.Position = R.ReadUInt32
                Select Case Type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(Message)
                    Case &H1 : Batch(Encoding.Unicode.GetString(R.ReadBytes(Message.Length)))
                    Case &H3 : Rpc(R)
                    Case &HE : Transaction(R)
                End Select
                Send()
                If Type = &H10 And Db Is Nothing Then Exit While
            End While
        Catch ex As Exception
            ' A broken or unreadable request ends this connection only.
        Finally
            Client.Close()
            If Db IsNot Nothing Then Db.Dispose()
        End Try
    End Sub

    Private Function ReadMessage(ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Do
            Dim Header As Byte() = Input.ReadBytes(8)
            If Header.Length < 8 Then Return Nothing
            Type = Header(0)
            Dim Length As Integer = (CInt(Header(2)) << 8 Or Header(3)) - 8
            Dim Payload As Byte() = Input.ReadBytes(Length)
            If Payload.Length < Length Then Return Nothing
            Message.Write(Payload, 0, Length)
            If (Header(1) And 1) = 1 Then Return Message.ToArray
        Loop
    End Function

    ' Sends the tokens written so far as one reply, in packets of at most 4096 bytes.
    Private Sub Send()
        Dim Data As Byte() = Out.ToArray
        Out.SetLength(0)
        Dim Offset As Integer = 0, Id As Byte = 1
        Do
            Dim Count As Integer = Math.Min(4088, Data.Length - Offset)
            Dim Last As Boolean = Offset + Count = Data.Length
            Dim Header As Byte() = {4, If(Last, 1, 0), CByte((Count + 8) >> 8), CByte((Count + 8) And 255), 0, 0, Id, 0}
            Net.Write(Header, 0, 8)
            Net.Write(Data, Offset, Count)
            Offset += Count
            Id = CByte((Id + 1) And 255)
            If Last Then Exit Do
        Loop
    End Sub

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (2: not supported, so no TLS), INSTOPT and MARS, then their data.
        W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, _
                            15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(ByVal Message As Byte())
        Dim Name As String = Encoding.Unicode.GetString(Message, BitConverter.ToUInt16(Message, 68), BitConverter.ToUInt16(Message, 70) * 2)
        Dim File As String = Path.GetFullPath(Path.Combine(DataFolder, Name & ".db"))
        ' An empty database name fails here with error 4060, whereas SQL Server would open the
        ' login's default database.
        If Name = "" OrElse Not IO.File.Exists(File) Then
            ErrorToken(4060, 11, "Cannot open database """ & Name & """ requested by the login. The login failed.")
            Done(&HFD, 2, -1)
            Return
        End If
        Db = New SqliteConnection("Data Source=" & File)
        Db.Open()
        ' In this stub, sys.database_files is a one-row in-memory table holding the SQLite file
        ' path, whereas SQL Server's view lists each data and log file of the database.
        Using Cmd As New SqliteCommand("PRAGMA busy_timeout = 5000; ATTACH ':memory:' AS sys; " & _
                                       "CREATE TABLE sys.database_files (physical_name TEXT); INSERT INTO sys.database_files VALUES (@File); " & _
                                       "CREATE TABLE IF NOT EXISTS main.stub_procedures (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)", Db)
            Cmd.Parameters.Add(New SqliteParameter("@File", File))
            Cmd.ExecuteNonQuery()
        End Using
        EnvChange(1, Encoding.Unicode.GetBytes(Name), Encoding.Unicode.GetBytes("master"), 2)
        EnvChange(7, TdsType.ServerCollation, {})
        EnvChange(4, Encoding.Unicode.GetBytes("4096"), Encoding.Unicode.GetBytes("4096"), 2)
        Dim Program As Byte() = Encoding.Unicode.GetBytes("SqlServerStub")
        W.Write(CByte(&HAD))
        W.Write(CUShort(10 + Program.Length))
        W.Write(New Byte() {1, &H74, 0, 0, 4, CByte(Program.Length \ 2)})
        W.Write(Program)
        W.Write(New Byte() {15, 0, 7, &HD0})
        Done(&HFD, 0, -1)
    End Sub

    Private Sub Batch(ByVal Text As String)
        ' The parameter list (group 2) is dropped and the body is stored as text without being
        ' parsed, so parameters take whatever types the RPC sends; SQL Server parses the body at
        ' creation and types parameters as declared.
        Dim Procedure As Match = Regex.Match(Text, "^\s*CREATE\s+PROC(?:EDURE)?\s+\[?(\w+)\]?(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Dim Ok As Boolean
        If Procedure.Success Then
            Ok = Run("INSERT INTO stub_procedures VALUES (@Name, @Body)", New Dictionary(Of String, Object) From _
                     {{"@Name", Procedure.Groups(1).Value}, {"@Body", Procedure.Groups(3).Value}}, &HFD)
        Else
            Ok = Run(Text, New Dictionary(Of String, Object), &HFD)
        End If
        Done(&HFD, If(Ok, 0, 2), -1)
    End Sub

    Private Sub Rpc(ByVal R As BinaryReader)
        Dim NameLength As Integer = R.ReadUInt16
        ' SqlClient names sp_executesql by its number, the only one it sends for a command.
        Dim Name As String = "sp_executesql"
        If NameLength = &HFFFF Then R.ReadUInt16() Else Name = Encoding.Unicode.GetString(R.ReadBytes(NameLength * 2))
        R.ReadUInt16()
        Dim Params As New List(Of Param)
        While R.BaseStream.Position < R.BaseStream.Length
            Dim P As New Param With {.Name = Encoding.Unicode.GetString(R.ReadBytes(R.ReadByte * 2)), .Status = R.ReadByte}
            P.Type = TdsType.Read(R)
            P.Value = P.Type.ReadValue(R)
            Params.Add(P)
        End While
        Dim Body As Object, First As Integer = 0
        If Name.ToLower = "sp_executesql" Then
            Body = Params(0).Value
            First = 2
        Else
            Name = Name.Replace("[", "").Replace("]", "")
            Using Cmd As New SqliteCommand("SELECT body FROM stub_procedures WHERE name = @Name", Db)
                Cmd.Parameters.Add(New SqliteParameter("@Name", Name))
                Body = Cmd.ExecuteScalar
            End Using
            If Body Is Nothing Then
                ErrorToken(2812, 16, "Could not find stored procedure '" & Name & "'.")
                Done(&HFE, 2, -1)
                Return
            End If
        End If
        Dim Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = First To Params.Count - 1
            Vars(Params(i).Name) = Params(i).Value
        Next
        ' After the output values, only a DONEPROC follows; SQL Server also sends the procedure's
        ' return status as a RETURNSTATUS token.
        If Not Run(CStr(Body), Vars, &HFF) Then
            Done(&HFE, 2, -1)
            Return
        End If
        For i As Integer = First To Params.Count - 1
            If (Params(i).Status And 1) = 0 Then Continue For
            W.Write(CByte(&HAC))
            W.Write(CUShort(i))
            W.Write(CByte(Params(i).Name.Length))
            W.Write(Params(i).Name.ToCharArray)
            W.Write(New Byte() {1, 0, 0, 0, 0, 1, 0})
            Params(i).Type.Write(W)
            Params(i).Type.WriteValue(W, Vars(Params(i).Name))
        Next
        Done(&HFE, 0, -1)
    End Sub

    Private Sub Transaction(ByVal R As BinaryReader)
        Dim Request As Integer = R.ReadUInt16
        ' The isolation level byte of a begin request is read and discarded, whereas SQL Server
        ' applies it; SQLite's plain BEGIN runs in its default deferred mode.
        If Request = 5 Then R.ReadByte()
        Dim Name As String = Encoding.Unicode.GetString(R.ReadBytes(R.ReadByte))
        Dim Statement As String = If(Request = 5, "BEGIN", If(Request = 7, "COMMIT", "ROLLBACK"))
        ' Request 9 makes a save point and a rollback naming one goes back to it; the transaction
        ' goes on after either.
        If Request = 9 Then Statement = "SAVEPOINT """ & Name & """"
        If Request = 8 And Name <> "" Then Statement = "ROLLBACK TO """ & Name & """"
        Dim Id As Byte() = BitConverter.GetBytes(TransactionId)
        Dim Ok As Boolean = Run(Statement, Nothing, &HFD)
        If Ok And Request = 5 Then
            TransactionId += 1
            EnvChange(8, BitConverter.GetBytes(TransactionId), {})
        ElseIf Ok And (Request = 7 Or Statement = "ROLLBACK") Then
            EnvChange(If(Request = 7, 9, 10), {}, Id)
        End If
        Done(&HFD, If(Ok, 0, 2), -1)
    End Sub

    ''' <summary>
    ''' Runs each statement of Text with the variables it names; SET @p = expression stores the
    ''' value of SELECT expression. Each statement ends in a DoneToken; an error ends the run.
    ''' </summary>
    Private Function Run(ByVal Text As String, ByVal Vars As Dictionary(Of String, Object), ByVal DoneToken As Byte) As Boolean
        For Each Statement As String In Statements(Text)
            Try
                ' Apart from plain SQLite statements, this is the only T-SQL form handled;
                ' DECLARE, IF and other T-SQL go to SQLite unchanged and fail there.
                Dim Assign As Match = Regex.Match(Statement, "^\s*SET\s+(@\w+)\s*=(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                Using Cmd As New SqliteCommand(If(Assign.Success, "SELECT " & Assign.Groups(2).Value, Statement), Db)
                    If Vars IsNot Nothing Then
                        For Each Var As KeyValuePair(Of String, Object) In Vars
                            If Regex.IsMatch(Cmd.CommandText, Regex.Escape(Var.Key) & "\b", RegexOptions.IgnoreCase) Then
                                Cmd.Parameters.Add(New SqliteParameter(Var.Key, Var.Value))
                            End If
                        Next
                    End If
                    If Assign.Success Then
                        Vars(Assign.Groups(1).Value) = Cmd.ExecuteScalar
                        Continue For
                    End If
                    Using Reader As SqliteDataReader = Cmd.ExecuteReader
                        If Reader.FieldCount > 0 Then
                            Done(DoneToken, 1, Rows(Reader), &HC1)
                        Else
                            Done(DoneToken, 1, If(Regex.IsMatch(Statement, "^\s*(INSERT|UPDATE|DELETE|REPLACE)\b", RegexOptions.IgnoreCase), Reader.RecordsAffected, -1))
                        End If
                    End Using
                End Using
            Catch ex As Exception
                ' Every failure is reported as error 50000 with severity 16 and SQLite's own
                ' message, where SQL Server would send its own number and wording; the statements
                ' after it are not run.
                ErrorToken(50000, 16, ex.Message)
                Return False
            End Try
        Next
        Return True
    End Function

    ' Splits on ";" outside quotes and brackets.
    Private Shared Function Statements(ByVal Text As String) As List(Of String)
        Dim Result As New List(Of String), Start As Integer = 0, Quote As Char = Nothing
        For i As Integer = 0 To Text.Length
            Dim C As Char = If(i < Text.Length, Text(i), ";"c)
            If Quote <> Nothing Then
                If C = Quote Then Quote = Nothing
            ElseIf C = "'"c Or C = """"c Then
                Quote = C
            ElseIf C = "["c Then
                Quote = "]"c
            ElseIf C = ";"c Then
                If Text.Substring(Start, i - Start).Trim <> "" Then Result.Add(Text.Substring(Start, i - Start))
                Start = i + 1
            End If
        Next
        Return Result
    End Function

    ' Writes COLMETADATA and a ROW a row, each column typed from its first value that is not NULL.
    Private Function Rows(ByVal Reader As SqliteDataReader) As Integer
        Dim Data As New List(Of Object())
        While Reader.Read
            Dim Values(Reader.FieldCount - 1) As Object
            Reader.GetValues(Values)
            Data.Add(Values)
        End While
        W.Write(CByte(&H81))
        W.Write(CUShort(Reader.FieldCount))
        Dim Types(Reader.FieldCount - 1) As TdsType
        For i As Integer = 0 To Reader.FieldCount - 1
            For Each Row As Object() In Data
                If IsDBNull(Row(i)) Then Continue For
                If Types(i) Is Nothing Then Types(i) = TdsType.ForValue(Row(i))
                ' Column types come from the values SQLite returned rather than from declared
                ' types as in SQL Server: a decimal column gets the largest scale among its
                ' values, and a column holding only NULLs becomes nvarchar(4000).
                If Types(i).Code = &H6A Then Types(i).Scale = Math.Max(Types(i).Scale, CByte((Decimal.GetBits(CDec(Row(i)))(3) >> 16) And 255))
            Next
            If Types(i) Is Nothing Then Types(i) = New TdsType(&HE7, 8000)
            W.Write(New Byte() {0, 0, 0, 0, 1, 0})
            Types(i).Write(W)
            W.Write(CByte(Reader.GetName(i).Length))
            W.Write(Reader.GetName(i).ToCharArray)
        Next
        For Each Row As Object() In Data
            W.Write(CByte(&HD1))
            For i As Integer = 0 To Row.Length - 1
                Types(i).WriteValue(W, Row(i))
            Next
        Next
        Return Data.Count
    End Function

    ' A DONE, DONEPROC or DONEINPROC token; a Count of 0 or more is sent with the count bit.
    Private Sub Done(ByVal Token As Byte, ByVal Status As Integer, ByVal Count As Long, Optional ByVal Command As Integer = 0)
        W.Write(Token)
        W.Write(CUShort(Status Or If(Count >= 0, &H10, 0)))
        W.Write(CUShort(Command))
        W.Write(Math.Max(Count, 0))
    End Sub

    Private Sub ErrorToken(ByVal Number As Integer, ByVal Severity As Byte, ByVal Text As String)
        Dim Server As String = Environment.MachineName
        W.Write(CByte(&HAA))
        W.Write(CUShort(14 + 2 * (Text.Length + Server.Length)))
        W.Write(Number)
        W.Write(New Byte() {1, Severity})
        W.Write(CUShort(Text.Length))
        W.Write(Text.ToCharArray)
        W.Write(CByte(Server.Length))
        W.Write(Server.ToCharArray)
        W.Write(CByte(0))
        W.Write(0)
    End Sub

    ' Unit is 2 where the values are B_VARCHAR (their length counted in characters).
    Private Sub EnvChange(ByVal Type As Byte, ByVal NewValue As Byte(), ByVal OldValue As Byte(), Optional ByVal Unit As Integer = 1)
        W.Write(CByte(&HE3))
        W.Write(CUShort(3 + NewValue.Length + OldValue.Length))
        W.Write(New Byte() {Type, CByte(NewValue.Length \ Unit)})
        W.Write(NewValue)
        W.Write(CByte(OldValue.Length \ Unit))
        W.Write(OldValue)
    End Sub
End Class
