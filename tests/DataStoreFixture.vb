''' <summary>
''' Makes each test a new, empty database in one temporary folder, and a clsDataStore set to it: an
''' Access file, or the same file through the SQL Server stand-in started on a free port.
''' </summary>
Public Class DataStoreFixture
    Implements IDisposable

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("lansara").FullName
    Private ReadOnly server As New SqlServer.TdsServer(0, "tester", "secret", Folder)

    Public Function NewStore(ByVal engine As String) As clsDataStore
        Dim name As String = Guid.NewGuid.ToString("N")
        Dim store As New clsDataStore
        File.WriteAllBytes(Path.Combine(Folder, name & ".db"), New Byte() {})
        If engine = "Access" Then
            store.Dbtype = clsDataStore.edbtype.Access
            store.Dbname = Path.Combine(Folder, name & ".db")
        Else
            store.Dbtype = clsDataStore.edbtype.Sql
            store.DbServer = "127.0.0.1," & server.Port
            store.Dbname = name
            store.Dblogin = "tester"
            store.Dbpassword = "secret"
        End If
        Return store
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class
