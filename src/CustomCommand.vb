' Runs SQL Server commands through a wrapper around SqlCommand, with connection settings kept in
' the nested MyConnection class. MyConnection builds connection strings from a computer, server,
' database and timeout. It uses integrated security or the shared
' ConnectionUserID/ConnectionUserPass credentials, and it can run one-off statements on a
' connection of its own. A CustomCommand takes a MyConnection, or DefaultConnection when none is
' given, and collects parameters. Its Fill, Read, Execute and ExecuteScalar each open the
' connection, retrying as needed, and close it again afterwards. A connection and its transaction
' can be shared between commands by passing one command as CurrentCmd to another's constructor, so
' both run inside one BeginTrans/Commit pair.
Imports PelvaVel.MyObjects
Imports PelvaVel.UserCom
Imports PelvaVel.myTools

Public Class CustomCommand


    ''' <summary>
    ''' Thrown by Open when the connection cannot be opened in silent mode, or when the user gives
    ''' up retrying; the original failure is kept as the inner exception.
    ''' </summary>
    Public Class NoConnectionException
        Inherits CustomException
        Sub New(ByVal MSG As String, ByVal EX As Exception)
            MyBase.New(MSG, EX)
        End Sub
    End Class

    ''' <summary>
    ''' Thrown by Execute when MustAffect is set and the statement changed zero rows.
    ''' </summary>
    Public Class EXCNoRowAffected
        Inherits CustomException
        Sub New()
            MyBase.New(My.Resources.EXPNoRowAffected)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one database target; every command or connection it makes rebuilds its connection
    ''' string from these fields and the shared credentials.
    ''' </summary>
    Public Class MyConnection
        Public ComputerName, ServerName, DatabaseName As String
        Public ConnectionTimeOut As Int32
        Public SuspendUser As Boolean

        Public ClearPoolEachConnection As Boolean
        Public SilentConnection As Boolean
        ''' <summary>
        ''' Copied into each CustomCommand's CommandTimeout by its constructor; the shared
        ''' QueryTimeOut is not read here.
        ''' </summary>
        Public QueryTimeOut As Integer = 30


        ''' <summary>
        ''' Produces the text the string constructor parses back, e.g. ".\SQLEXPRESS ; Shop ; 15".
        ''' </summary>
        Function CnnStringDisplay() As String
            Return ComputerName & "\" & ServerName & " ; " & DatabaseName & " ; " & ConnectionTimeOut.ToString
        End Function
        Function ComputerServer() As String
            Return ComputerName & "\" & ServerName
        End Function

        Sub New(ByVal _ComputerName As String, _
                ByVal _ServerName As String, _
                ByVal _DatabaseName As String, _
                ByVal _ConnectionTimeOut As Integer, _
                Optional ByVal _SuspendUser As Boolean = False)

            ComputerName = _ComputerName.Trim

            ServerName = _ServerName.Trim


            DatabaseName = _DatabaseName.Trim

            ConnectionTimeOut = _ConnectionTimeOut

            ' Timeouts are clamped to 5..200 seconds, so 3 becomes 5 and 500 becomes 200.
            If ConnectionTimeOut < 5 Then ConnectionTimeOut = 5
            If ConnectionTimeOut > 200 Then ConnectionTimeOut = 200

            ' The local machine's name and an empty name both become ".", so IsSqlClient treats
            ' them alike.
            If ComputerName = "" Or ComputerName = My.Computer.Name Then
                ComputerName = "."
            End If

            SuspendUser = _SuspendUser
        End Sub

        ''' <summary>
        ''' Parses the CnnStringDisplay format; null or empty input leaves every field at its
        ''' default.
        ''' </summary>
        Sub New(ByVal _CnnStringDisplay As String, _
                Optional ByVal _SuspendUser As Boolean = False)

            If _CnnStringDisplay Is Nothing Then Exit Sub
            If _CnnStringDisplay.Length = 0 Then Exit Sub

            ComputerName = _CnnStringDisplay.Split("\")(0).Trim
            ' Takes the text after the backslash up to the first semicolon, e.g. ".\SQLEXPRESS ;
            ' Shop ; 15" gives "SQLEXPRESS"; input without a backslash or with fewer than two
            ' semicolons throws here or below.
            ServerName = _CnnStringDisplay.Split("\")(1).Split(";")(0).Trim


            DatabaseName = _CnnStringDisplay.Split(";")(1).Trim

            ' The trimmed text is converted implicitly to an integer, so non-numeric text throws.
            ConnectionTimeOut = _CnnStringDisplay.Split(";")(2).Trim
            If ConnectionTimeOut < 5 Then ConnectionTimeOut = 5
            If ConnectionTimeOut > 200 Then ConnectionTimeOut = 200

            If ComputerName = "" Or ComputerName = My.Computer.Name Then
                ComputerName = "."
            End If

            SuspendUser = _SuspendUser
        End Sub

        Public Shared Function CnnStringMaker(ByVal ComputerName As String, _
                                              ByVal ServerName As String, _
                                              ByVal DatabaseName As String, _
                                              Optional ByVal ConnectionTimeOut As Int32 = 30, _
                                              Optional ByVal UserID As String = Nothing, _
                                              Optional ByVal Pass As String = Nothing, _
                                              Optional ByVal AdditionalStr As String = "" _
                                              ) As String
            ' A missing computer name means the local machine, so the data source becomes
            ' ".\ServerName".
            If ComputerName Is Nothing OrElse ComputerName = "" Then
                ComputerName = "."
            End If
            Dim IsUserStr As String
            ' No user ID selects Windows integrated security; otherwise SQL login credentials are
            ' appended.
            If UserID Is Nothing Then
                IsUserStr = ";Integrated Security=true"
            Else
                IsUserStr = ";Integrated Security=false;" & ";user id=" & UserID & ";password=" & Pass
            End If
            ' Guarantees a separator, e.g. "Pooling=false" becomes ";Pooling=false"; an empty
            ' string ends the result with a bare ";".
            If AdditionalStr.StartsWith(";") = False Then AdditionalStr = ";" & AdditionalStr

            Return "Data Source=" _
                                   & ComputerName & "\" & ServerName & ";Initial Catalog=" & DatabaseName & ";Connect Timeout=" & ConnectionTimeOut.ToString & IsUserStr & AdditionalStr
        End Function

        ''' <summary>
        ''' Returns a closed connection; the caller opens and owns it.
        ''' </summary>
        Function SqlConnection() As System.Data.SqlClient.SqlConnection
            Return New System.Data.SqlClient.SqlConnection(ConnectionString)
        End Function
        ''' <summary>
        ''' The returned connection is already open, and the caller must close it.
        ''' </summary>
        Function LiveConnection() As System.Data.SqlClient.SqlConnection
            Dim ConnectionObj As System.Data.SqlClient.SqlConnection
            ConnectionObj = SqlConnection()
            ConnectionObj.Open()
            Return ConnectionObj
        End Function

        Function LiveSQLCMD(ByVal Text As String) As System.Data.SqlClient.SqlCommand
            Dim LiveSQLCMDVar As System.Data.SqlClient.SqlCommand

            ' The command holds the only reference to its freshly opened connection, so callers
            ' close it through the command's Connection.
            LiveSQLCMDVar = New System.Data.SqlClient.SqlCommand(Text, LiveConnection())
            LiveSQLCMDVar.CommandType = CommandType.Text

            Return LiveSQLCMDVar
        End Function

        ''' <summary>
        ''' True only when the target is another machine, neither "." nor this computer's name.
        ''' </summary>
        Function IsSqlClient() As Boolean
            Return ComputerName <> My.Computer.Name And ComputerName <> "."
        End Function

        Function NoUser() As Boolean
            ' Integrated security is used either when no shared user ID is set or when this
            ' connection suspends the user.
            Return CustomCommand.ConnectionUserID Is Nothing Or SuspendUser
        End Function

        Function ExecuteScalar(ByVal Text As String) As Object

            ' Each call opens its own connection and closes it in Finally, even when the query
            ' fails.
            Dim CmdVar As System.Data.SqlClient.SqlCommand = Nothing
            Try
                CmdVar = LiveSQLCMD(Text)

                Return CmdVar.ExecuteScalar

            Catch ex As Exception
                Throw ex
            Finally
                ' The inner empty Catch lets Finally complete when LiveSQLCMD threw and CmdVar is
                ' still Nothing.
                Try
                    CmdVar.Connection.Close()
                Catch
                End Try
            End Try

        End Function

        ''' <summary>
        ''' Returns the ExecuteNonQuery row count, boxed as Object, using the same open-and-close
        ''' pattern as ExecuteScalar.
        ''' </summary>
        Function Execute(ByVal Text As String) As Object

            Dim CmdVar As System.Data.SqlClient.SqlCommand = Nothing
            Try
                CmdVar = LiveSQLCMD(Text)

                Return CmdVar.ExecuteNonQuery()

            Catch ex As Exception
                Throw ex
            Finally
                Try
                    CmdVar.Connection.Close()
                Catch
                End Try
            End Try
        End Function


        ''' <summary>
        ''' Returns the first physical_name row of the current database's files, or Nothing on any
        ''' failure.
        ''' </summary>
        Function PhyisicalName() As String
            Try
                Return ExecuteScalar("select physical_name from sys.database_files")

            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Chooses the extra string by mode: UnUserAdditionalString with integrated security,
        ''' UserAdditionalString with credentials.
        ''' </summary>
        Function ConnectionString() As String
            If NoUser() Then
                Return CnnStringMaker(ComputerName, ServerName, DatabaseName, ConnectionTimeOut, , , _
                                UnUserAdditionalString)
            Else
                Return CnnStringMaker(ComputerName, ServerName, DatabaseName, ConnectionTimeOut, ConnectionUserID, ConnectionUserPass, _
                                UserAdditionalString)
            End If
        End Function

        Enum ConectionConectivityEnum
            NotAvailable = 0
            Connected = 1
        End Enum

        ''' <summary>
        ''' Reports NotAvailable for blank server or database names and for any failure to open, and
        ''' Connected otherwise.
        ''' </summary>
        Function TestConectivity() As ConectionConectivityEnum

            Dim MCursor As New MyWindow.MouseCursor(Nothing, Nothing)
            Try
                If ServerName Is Nothing Or DatabaseName Is Nothing OrElse ServerName = "" Or DatabaseName = "" Then
                    Return ConectionConectivityEnum.NotAvailable
                End If
                Dim CnnTmp As System.Data.SqlClient.SqlConnection
                CnnTmp = LiveConnection()
                ' Clears the pool for this connection string after the test connection opens, so
                ' later opens start new physical connections rather than reuse pooled ones.
                System.Data.SqlClient.SqlConnection.ClearPool(CnnTmp)
                CnnTmp.Close()

                Return ConectionConectivityEnum.Connected

            Catch ex As Exception
                Return ConectionConectivityEnum.NotAvailable
            Finally
                MCursor.Release()
            End Try

        End Function

        ''' <summary>
        ''' Rebuilds a MyConnection from a full connection string by pulling out four keys; returns
        ''' Nothing for empty input or any parse failure.
        ''' </summary>
        Public Shared Function GetConnectionFromCnnStr(ByVal Cnnstr As String) As MyConnection
            Try
                If Cnnstr Is Nothing OrElse Cnnstr.Length = 0 Then
                    Return Nothing
                End If
                Dim ConnectionTimeOut As Integer = 30
                Dim SuspendUser As Boolean = False
                Dim i As Integer
                Dim CnnStringDisplayText As String

                ' Lowercasing lets key lookups ignore case, but the extracted names come out
                ' lowercase too.
                Cnnstr = Cnnstr.ToLower
                ' If "data source=" is absent, IndexOf gives -1 and i becomes 11, so the value is
                ' taken from a wrong position rather than failing.
                i = Cnnstr.IndexOf("data source=") + "data source=".Length
                CnnStringDisplayText = Cnnstr.Substring(i).Split(";")(0)

                i = Cnnstr.IndexOf("initial catalog=") + "initial catalog=".Length
                CnnStringDisplayText += ";" & Cnnstr.Substring(i).Split(";")(0)

                Dim SubStr As String
                i = Cnnstr.IndexOf("integrated security=")
                If i <> -1 Then
                    SubStr = Cnnstr.Substring(i + "integrated security=".Length)
                    ' "true" gives SuspendUser True, which makes NoUser pick integrated security
                    ' again; text CBool cannot read throws and the method returns Nothing.
                    SuspendUser = CBool(SubStr.Split(";")(0))
                End If

                i = Cnnstr.IndexOf("connect timeout=")
                If i <> -1 Then
                    SubStr = Cnnstr.Substring(i + "connect timeout=".Length)
                    ConnectionTimeOut = Int(SubStr.Split(";")(0))
                End If


                ' E.g. "Data Source=PC1\SQL;Initial Catalog=Shop;Connect Timeout=15" becomes
                ' "pc1\sql;shop;15"; a data source without a backslash fails inside the
                ' constructor and Nothing is returned.
                Dim ConnectionObj As New MyConnection(CnnStringDisplayText & ";" & ConnectionTimeOut.ToString)
                ConnectionObj.SuspendUser = SuspendUser
                Return ConnectionObj

            Catch
                Return Nothing
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Used by every CustomCommand built without a connection object, so it must be set before such
    ''' a command is created.
    ''' </summary>
    Public Shared DefaultConnection As MyConnection

    ''' <summary>
    ''' Shared by all MyConnection instances; while this is Nothing, ConnectionString always uses
    ''' integrated security.
    ''' </summary>
    Public Shared ConnectionUserID As String
    Public Shared ConnectionUserPass As String

    Public Shared QueryTimeOut As Int32 = 30

    Public Shared UnUserAdditionalString As String = ""
    Public Shared UserAdditionalString As String = ""

    Dim ConnectionObject As MyConnection
    Dim DataRow As DataRow

    ''' <summary>
    ''' Only the constructor's CurrentCmd parameter shares a connection and transaction; this field
    ''' is not assigned in the code shown.
    ''' </summary>
    Dim ParentCmd As CustomCommand
    Dim Silent As Boolean
    Dim ClearPool As Boolean
    Sub New(ByVal CmdStr As String, _
            Optional ByVal _ConnectionObj As MyConnection = Nothing, _
            Optional ByVal CommandType As CommandType = CommandType.StoredProcedure, _
            Optional ByVal CurrentCmd As CustomCommand = Nothing, _
            Optional ByVal SilentMode As Boolean = False, _
            Optional ByVal ClearPoolVar As Boolean = False)

        ' IIf evaluates both branches and returns Object, converted back to MyConnection here.
        ConnectionObject = IIf(_ConnectionObj Is Nothing, DefaultConnection, _ConnectionObj)

        ' Sharing the other command's connection and transaction lets both commands run in one
        ' transaction; otherwise each command gets its own closed connection.
        If CurrentCmd IsNot Nothing Then
            Connection = CurrentCmd.Connection
            CurrentTrans = CurrentCmd.CurrentTrans
        Else
            Connection = ConnectionObject.SqlConnection
        End If

        Command.CommandText = CmdStr
        Command.CommandType = CommandType
        Command.CommandTimeout = ConnectionObject.QueryTimeOut

        ' Either the caller or the connection settings can turn on silent mode or pool clearing.
        Silent = SilentMode Or ConnectionObject.SilentConnection
        ClearPool = ClearPoolVar Or ConnectionObject.ClearPoolEachConnection

    End Sub
    Sub Dispose()
    End Sub


    Dim Trans As System.Data.SqlClient.SqlTransaction = Nothing
    Public Command As New System.Data.SqlClient.SqlCommand
    Public Tag As Object
    ''' <summary>
    ''' The connection lives only on Command, so changing it here changes what the command runs on.
    ''' </summary>
    Private Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Command.Connection
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlConnection)
            Command.Connection = value
        End Set
    End Property
    ReadOnly Property CmdParameters() As System.Data.SqlClient.SqlParameterCollection
        Get
            Return Command.Parameters
        End Get
    End Property
    ReadOnly Property Commandtext() As String
        Get
            Return Command.CommandText
        End Get
    End Property
    ''' <summary>
    ''' The setter keeps Trans and Command.Transaction in step, so the command always runs in the
    ''' current transaction.
    ''' </summary>
    Private Property CurrentTrans() As System.Data.SqlClient.SqlTransaction
        Get
            Return Trans
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlTransaction)
            Command.Transaction = value
            Trans = value
        End Set
    End Property
    Public Shared Sub ClearAllPools()
        System.Data.SqlClient.SqlConnection.ClearAllPools()
    End Sub

    ''' <summary>
    ''' Loops until the connection opens or an exception is thrown: silent mode throws at once;
    ''' otherwise the pools are cleared and the Retry prompt decides. Cancel followed by No loops
    ''' back and tries again.
    ''' </summary>
    Private Sub Open()
        If Connection.State = ConnectionState.Open Then Exit Sub

        While True
            Try
                Connection.Open()
                Exit While
            Catch EX As Exception
                If Silent Then
                    Throw New NoConnectionException(My.Resources.CnnTestNotSuccess, EX)
                Else
                    ClearAllPools()
                    If MyMsg.MyMsgBox(My.Resources.ConnectionErrorMsg, MsgBoxStyle.RetryCancel Or MsgBoxStyle.Question, EX.Message, Nothing) <> MsgBoxResult.Retry Then
                        If MyMsg.MyMsgBox(My.Resources.NoConnectionExitMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "", Nothing) = MsgBoxResult.Yes Then
                            Throw New NoConnectionException(My.Resources.CnnTestNotSuccess, EX)
                        End If
                    End If
                End If
                Continue While
            End Try
        End While
    End Sub

    Sub Parameters(ByVal ParamArray Param_Name_Value() As Object)
        For i As Integer = Param_Name_Value.GetLowerBound(0) To Param_Name_Value.GetUpperBound(0) Step 2
            Command.Parameters.Add(New System.Data.SqlClient.SqlParameter(Param_Name_Value(i).ToString, Param_Name_Value(i + 1)))
        Next
    End Sub

    ''' <summary>
    ''' Updates the first parameter matching each name; names that match nothing are ignored.
    ''' </summary>
    Sub ChangeParameters(ByVal ParamArray Param_Name_Value() As Object)
        For i As Integer = Param_Name_Value.GetLowerBound(0) To Param_Name_Value.GetUpperBound(0) Step 2
            For Each SqlParameterVar As SqlClient.SqlParameter In Command.Parameters
                If (SqlParameterVar.ParameterName = Param_Name_Value(i)) Then
                    SqlParameterVar.Value = Param_Name_Value(i + 1)
                    Exit For
                End If
            Next
        Next
    End Sub
    Sub Parameter(ByVal ParName As String, _
                  ByVal ParValue As Object, _
                  ByVal Direction As System.Data.ParameterDirection)
        Dim TmpPar As New System.Data.SqlClient.SqlParameter(ParName, ParValue)
        TmpPar.Direction = Direction
        Command.Parameters.Add(TmpPar)
    End Sub

    ''' <summary>
    ''' Always builds a nullable NVarChar parameter of the given size, so string output parameters
    ''' have room for their result.
    ''' </summary>
    Sub Parameter(ByVal ParName As String, _
                  ByVal ParValue As Object, _
                  ByVal Paramsize As Integer, _
                  ByVal Direction As System.Data.ParameterDirection)

        Dim TmpPar As New System.Data.SqlClient.SqlParameter(ParName, SqlDbType.NVarChar)
        TmpPar.Size = Paramsize
        TmpPar.Direction = Direction
        TmpPar.IsNullable = True
        TmpPar.Value = ParValue
        Command.Parameters.Add(TmpPar)
    End Sub

    ''' <summary>
    ''' Reads a parameter's value back, e.g. an output parameter after Execute.
    ''' </summary>
    Function Parameter(ByVal ParName As String) As Object
        Return Command.Parameters(ParName).Value
    End Function

    ''' <summary>
    ''' While a transaction is active the connection stays open, because the transaction needs it
    ''' until Commit or RollBack.
    ''' </summary>
    Private Sub Close()
        If CurrentTrans IsNot Nothing Then Exit Sub
        Connection.Close()
        If ClearPool Then System.Data.SqlClient.SqlConnection.ClearPool(Connection)
    End Sub

    ''' <summary>
    ''' Open runs first so its retry handling applies; Close runs in Finally even when Fill throws.
    ''' </summary>
    Function Fill() As DataTable
        Dim SQLAdapter As New System.Data.SqlClient.SqlDataAdapter(Command)
        Dim DataTable As New DataTable
        Try
            Open()
            SQLAdapter.Fill(DataTable)

        Catch ex As Exception
            Throw ex
        Finally
            Close()
        End Try
        Return DataTable
    End Function


    ''' <summary>
    ''' The first call runs Fill once. Later calls step through the same rows, so parameter changes
    ''' are not re-queried.
    ''' </summary>
    Function Read() As Boolean
        ' Static locals belong to this instance and are never reset, so after the last row every
        ' later call returns False.
        Static ReadTable As DataTable
        Static RowCount As Int32
        If ReadTable Is Nothing Then
            ReadTable = Fill()
        End If
        If ReadTable.Rows.Count > RowCount Then
            ' Sets the row that Field reads from.
            DataRow = ReadTable.Rows(RowCount)
            RowCount += 1
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Needs a successful Read first, since DataRow is Nothing before that; the column value and
    ''' NullToVal are passed to DataTools.NullFilter.
    ''' </summary>
    Function Field(ByVal FieldName As String, Optional ByVal NullToVal As Object = Nothing) As Object
        Return DataTools.NullFilter(DataRow.Item(FieldName), NullToVal)
    End Function

    Function Execute(Optional ByVal MustAffect As Boolean = False) As Integer
        Try
            Open()
            Dim AffectedRows As Integer = Command.ExecuteNonQuery()
            ' The exception leaves any open transaction untouched, so the caller decides whether
            ' to roll back.
            If MustAffect And AffectedRows = 0 Then Throw New EXCNoRowAffected
            Return AffectedRows

        Catch ex As Exception
            Throw ex
        Finally
            Close()
        End Try
    End Function


    Sub BeginTrans()
        ' Only one transaction per command; commands that share it must be built with this one as
        ' CurrentCmd.
        If CurrentTrans IsNot Nothing Then Throw New MyObjects.CustomException("More than 1 transaction")

        Open()
        ' Opens the connection first, since BeginTransaction needs an open one; Close keeps it
        ' open until Commit or RollBack.
        CurrentTrans = Connection.BeginTransaction

    End Sub

    Sub RollBack(Optional ByVal SavePointName As String = "")

        ' A save point name undoes only the work after that save point; the transaction and its
        ' connection stay open.
        If SavePointName <> "" Then
            CurrentTrans.Rollback(SavePointName)
            Exit Sub
        End If
        ' CurrentTrans is cleared before Close, so Close actually closes the connection.
        CurrentTrans.Rollback()
        CurrentTrans.Dispose()
        CurrentTrans = Nothing
        Close()

    End Sub

    Sub Commit()

        ' The same order as RollBack: commit, dispose, clear the transaction, then close the
        ' connection.
        CurrentTrans.Commit()
        CurrentTrans.Dispose()
        CurrentTrans = Nothing
        Close()

    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, using the same open, retry and close handling as
    ''' Execute.
    ''' </summary>
    Function ExecuteScalar() As Object

        Try
            Open()
            Return Command.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            Close()
        End Try

    End Function

End Class
