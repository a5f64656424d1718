Imports System.IO

' Starts the SQL Server stand-in once for the tests, on a fresh data folder, and makes its databases.
Friend Module StubServer
    Private Folder As String

    ''' <summary>A connection to the stand-in's database Name, made empty, with a SQL login set.</summary>
    Function Connect(ByVal Name As String) As MyConnection
        SyncLock GetType(StubServer)
            If Folder Is Nothing Then
                Folder = Path.Combine(Path.GetTempPath, "stub-" & Guid.NewGuid.ToString("N"))
                Directory.CreateDirectory(Folder)
                SqlServerStub.SqlServerStub.Start(Folder, 14331)
            End If
        End SyncLock
        File.WriteAllBytes(Path.Combine(Folder, Name & ".db"), New Byte() {})
        CustomCommand.ConnectionUserID = "sa"
        CustomCommand.ConnectionUserPass = "secret"
        Return New MyConnection(".\STUB ; " & Name & " ; 5")
    End Function
End Module
