''' <summary>
''' One test a clsDataStore job, run on each engine: each gets a new database holding Items with
''' the rows a (Qty 1), b (Qty 2) and c (Qty 0).
''' </summary>
Public Class DataStoreTests
    Implements IClassFixture(Of DataStoreFixture)

    ''' <summary>
    ''' The class fixture is shared by every test here: one temporary folder and one server. Each
    ''' wf_Store call still gets its own new database.
    ''' </summary>
    Private ReadOnly fixture As DataStoreFixture

    Public Sub New(ByVal fixture As DataStoreFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>
    ''' Each call builds a new database with three Items rows. They take ids 1 to 3, and the tests
    ''' below rely on those ids and on the Qty values 1, 2 and 0.
    ''' </summary>
    Private Function wf_Store(ByVal engine As String) As clsDataStore
        Dim store As clsDataStore = fixture.NewStore(engine)
        store.UpdateStatement("CREATE TABLE Items (Id INTEGER PRIMARY KEY, Name TEXT, Qty INTEGER)")
        store.UpdateStatement("INSERT INTO Items (Name, Qty) VALUES ('a', 1), ('b', 2), ('c', 0)")
        Return store
    End Function

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub IsDBServerConnected_TrueOnlyWhenTheDatabaseExists(ByVal engine As String)
        Assert.True(wf_Store(engine).IsDBServerConnected)
        Dim missing As clsDataStore = wf_Store(engine)
        Dim name As String = missing.Dbname
        ' Pointing Dbname at a name with no file behind it must give False. For Access the file
        ' must already exist, and for Sql the server refuses the login. Restoring the name shows
        ' the same store still works, with a count of 3.
        missing.Dbname &= "-missing"
        Assert.False(missing.IsDBServerConnected)
        missing.Dbname = name
        Assert.Equal(3L, CLng(missing.GetSingleValue("SELECT COUNT(*) FROM Items")))
    End Sub

    <Fact>
    Public Sub IsDBServerConnected_FalseOnAWrongPassword()
        Dim store As clsDataStore = wf_Store("Sql")
        ' A wrong password makes the server refuse the login, so the check gives False rather than
        ' throwing.
        store.Dbpassword = "wrong"
        Assert.False(store.IsDBServerConnected)
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub InsertStatement_GivesTheNewIdentity(ByVal engine As String)
        Dim store As clsDataStore = wf_Store(engine)
        ' Rows 1 to 3 are taken, so the next inserts get 4 and then 5. The ids come back as Long.
        Assert.Equal(4L, store.InsertStatement("INSERT INTO Items (Name, Qty) VALUES ('d', 4)"))
        Assert.Equal(5L, store.InsertStatement("INSERT INTO Items (Name, Qty) VALUES ('e', 5)"))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub UpdateStatement_GivesTheCount(ByVal engine As String)
        ' Only a (Qty 1) and b (Qty 2) have Qty above 0, so 2 rows change and c stays at 0.
        Assert.Equal(2, wf_Store(engine).UpdateStatement("UPDATE Items SET Qty = Qty + 1 WHERE Qty > 0"))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub UpdateStatement_ThrowsOnAFailedStatementAndTheNextCallWorks(ByVal engine As String)
        Dim store As clsDataStore = wf_Store(engine)
        ' The failing statement must throw. The count of 3 on the next call shows the store is
        ' still usable after the failure.
        Assert.ThrowsAny(Of Exception)(Function() store.UpdateStatement("UPDATE Missing SET Qty = 1"))
        Assert.Equal(3L, CLng(store.GetSingleValue("SELECT COUNT(*) FROM Items")))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub DeleteStatement_GivesTheCount(ByVal engine As String)
        Dim store As clsDataStore = wf_Store(engine)
        ' Only c has Qty 0, so one row goes and two stay.
        Assert.Equal(1, store.DeleteStatement("DELETE FROM Items WHERE Qty = 0"))
        Assert.Equal(2L, CLng(store.GetSingleValue("SELECT COUNT(*) FROM Items")))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub FillStatement_GivesANewTable(ByVal engine As String)
        Dim table As DataTable = wf_Store(engine).FillStatement("SELECT Name, Qty FROM Items ORDER BY Id")
        Assert.Equal(3, table.Rows.Count)
        ' Ordered by Id, row index 1 is b. Its integer Qty comes back as a Long on both engines.
        Assert.Equal("b", CStr(table.Rows(1)("Name")))
        Assert.Equal(2L, CLng(table.Rows(1)("Qty")))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub FillStatement_AddsToTheCallersTable(ByVal engine As String)
        Dim table As New DataTable
        table.Columns.Add("Name")
        table.Rows.Add("old")
        ' Passing a table makes FillStatement add rows to it rather than replace them. The earlier
        ' row "old" stays first, followed by a and b.
        wf_Store(engine).FillStatement("SELECT Name FROM Items WHERE Qty > 0 ORDER BY Id", table)
        Assert.Equal({"old", "a", "b"}, table.AsEnumerable.Select(Function(row) row("Name")))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub CanDeleteStatements_FalseAtAPositiveCount(ByVal engine As String)
        Dim store As clsDataStore = wf_Store(engine)
        Dim queries As New Collection
        queries.Add("SELECT COUNT(*) FROM Items WHERE Qty > 5")
        queries.Add("SELECT COUNT(*) FROM Items WHERE Name = 'x'")
        ' Both counts are 0, so the answer is True. Adding a query whose count is 1 (c) turns it
        ' False.
        Assert.True(store.CanDeleteStatements(queries))
        queries.Add("SELECT COUNT(*) FROM Items WHERE Qty = 0")
        Assert.False(store.CanDeleteStatements(queries))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub GetSingleValue_GivesTheFirstValueOrNothing(ByVal engine As String)
        Dim store As clsDataStore = wf_Store(engine)
        Assert.Equal("b", CStr(store.GetSingleValue("SELECT Name FROM Items WHERE Qty = 2")))
        ' When no row matches, the expected result is Nothing.
        Assert.Null(store.GetSingleValue("SELECT Name FROM Items WHERE Qty = 9"))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub SpFill_RunsTheProcedureWithItsParameters(ByVal engine As String)
        Dim store As clsDataStore = wf_Store(engine)
        ' The header names both parameters and the body binds them by name. Qty between 1 and 2
        ' gives a and b in Id order.
        store.UpdateStatement("CREATE PROCEDURE ItemsBetween @low, @high AS SELECT Name FROM Items WHERE Qty BETWEEN @low AND @high ORDER BY Id")
        store.SpName = "ItemsBetween"
        store.SpAddParameters("@low", 1)
        store.SpAddParameters("@high", 2)
        Assert.Equal({"a", "b"}, store.SpFill().AsEnumerable.Select(Function(row) row("Name")))
        store.SpName = "Missing"
        ' An unknown procedure must throw. The store is then pointed at a new empty database,
        ' created by NewStore, and used again to show the failure left it working.
        Assert.ThrowsAny(Of Exception)(Function() store.SpFill())
        store.Dbname = fixture.NewStore(engine).Dbname
        store.UpdateStatement("CREATE TABLE Items (Id INTEGER)")
        Assert.Equal(0L, CLng(store.GetSingleValue("SELECT COUNT(*) FROM Items")))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub GetServerDate_GivesToday(ByVal engine As String)
        ' A day either side keeps the test passing across midnight or a clock difference.
        Assert.InRange(wf_Store(engine).GetServerDate(), Date.Today.AddDays(-1), Date.Today.AddDays(1))
    End Sub

    <Theory, InlineData("Access"), InlineData("Sql")>
    Public Sub Transaction_KeepsCommittedRowsOnly(ByVal engine As String)
        Dim store As clsDataStore = wf_Store(engine)
        store.BeginTransaction()
        store.InsertStatement("INSERT INTO Items (Name, Qty) VALUES ('kept', 1)")
        store.CommitTransaction()
        Assert.Equal(1L, CLng(store.GetSingleValue("SELECT COUNT(*) FROM Items WHERE Name = 'kept'")))
        store.BeginTransaction()
        store.InsertStatement("INSERT INTO Items (Name, Qty) VALUES ('gone', 1)")
        ' After the rollback, a missing database name must make BeginTransaction throw. Once the
        ' name is restored, the rolled-back row is not there.
        store.RollbackTransaction()
        Dim name As String = store.Dbname
        store.Dbname &= "-missing"
        Assert.ThrowsAny(Of Exception)(Sub() store.BeginTransaction())
        store.Dbname = name
        Assert.Equal(0L, CLng(store.GetSingleValue("SELECT COUNT(*) FROM Items WHERE Name = 'gone'")))
    End Sub

End Class
