''' <summary>
''' Makes each test a new, empty database in one temporary folder, and a clsDataStore set to it.
''' </summary>
Public Class DataStoreFixture
    Implements IDisposable

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("lansara").FullName

    Public Function NewStore(ByVal engine As String) As clsDataStore
        Dim name As String = Guid.NewGuid.ToString("N")
        Dim store As New clsDataStore
        File.WriteAllBytes(Path.Combine(Folder, name & ".db"), New Byte() {})
        store.Dbtype = clsDataStore.edbtype.Access
        store.Dbname = Path.Combine(Folder, name & ".db")
        Return store
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class
