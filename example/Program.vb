''' <summary>
''' Runs the clsDataStore jobs once against the engine named by the arguments, then prints the
''' FieldParser expressions for the OrderDate field. Its SQL is written for the stand-ins' SQLite
''' dialect (INTEGER PRIMARY KEY is the identity column).
''' </summary>
Module Program

    ''' <summary>
    ''' Main runs only when the arguments match one of two shapes: two for an Access file, or five
    ''' for a SQL Server database. Any other count or first word prints the usage and ends with exit
    ''' code 2.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim store As New clsDataStore
        ' The parser is assigned in both branches that go on. The Else branch returns before the
        ' parser is used.
        Dim parser As FieldParser

        ' The connection opens an existing file only, in ReadWrite mode, so FILE must exist before
        ' the run.
        If args.Length = 2 AndAlso args(0) = "access" Then
            store.Dbtype = clsDataStore.edbtype.Access
            store.Dbname = args(1)
            parser = New FieldParser(FieldParser.edbtype.Access)
        ElseIf args.Length = 5 AndAlso args(0) = "sql" Then
            store.Dbtype = clsDataStore.edbtype.Sql
            store.DbServer = args(1)
            store.Dbname = args(2)
            store.Dblogin = args(3)
            store.Dbpassword = args(4)
            parser = New FieldParser(FieldParser.edbtype.Sql)
        Else
            Console.WriteLine("usage: example access FILE")
            Console.WriteLine("       example sql SERVER DATABASE LOGIN PASSWORD")
            ' ExitCode plus Return leaves Main normally instead of calling Environment.Exit. The
            ' jobs below never start.
            Environment.ExitCode = 2
            Return
        End If

        ' Dropping the table first lets the program run again from an empty table, so the ids
        ' start at 1 each time.
        store.UpdateStatement("DROP TABLE IF EXISTS Orders")
        store.UpdateStatement("CREATE TABLE Orders (Id INTEGER PRIMARY KEY, Customer TEXT, Qty INTEGER, OrderDate TEXT)")
        ' On the fresh table Ann's insert prints id 1 and Bob's prints id 2.
        Console.WriteLine("inserted id " & store.InsertStatement("INSERT INTO Orders (Customer, Qty, OrderDate) VALUES ('Ann', 2, '2026-01-05')"))
        Console.WriteLine("inserted id " & store.InsertStatement("INSERT INTO Orders (Customer, Qty, OrderDate) VALUES ('Bob', 5, '2026-02-10')"))
        ' Only Ann matches, so this prints 1 row(s) and her Qty goes from 2 to 3.
        Console.WriteLine("updated " & store.UpdateStatement("UPDATE Orders SET Qty = Qty + 1 WHERE Customer = 'Ann'") & " row(s)")
        For Each row As DataRow In store.FillStatement("SELECT Id, Customer, Qty FROM Orders ORDER BY Id").Rows
            Console.WriteLine("  " & row("Id") & " " & row("Customer") & " " & row("Qty"))
        Next

        ' The CREATE PROCEDURE text goes through UpdateStatement. The body is kept under the name
        ' with INSERT OR REPLACE, so a second run replaces it instead of failing.
        store.UpdateStatement("CREATE PROCEDURE OrdersOf @customer AS SELECT Id, Qty FROM Orders WHERE Customer = @customer")
        store.SpName = "OrdersOf"
        ' The parameter name must match the one in the body, because binding is by name. Bob's row
        ' prints id 2, qty 5.
        store.SpAddParameters("@customer", "Bob")
        For Each row As DataRow In store.SpFill().Rows
            Console.WriteLine("OrdersOf Bob: id " & row("Id") & ", qty " & row("Qty"))
        Next

        Console.WriteLine("server date " & store.GetServerDate().ToString("yyyy-MM-dd"))

        ' Cy's row is written inside the transaction and lasts only because of the commit. After
        ' it the count is 3.
        store.BeginTransaction()
        store.InsertStatement("INSERT INTO Orders (Customer, Qty, OrderDate) VALUES ('Cy', 1, '2026-03-15')")
        store.CommitTransaction()
        Console.WriteLine("committed, orders now " & store.GetSingleValue("SELECT COUNT(*) FROM Orders"))

        ' The parser only builds SQL text, and these lines print it without running it. For Access
        ' the first gives IIf(isnull(OrderDate) = True,'none',OrderDate).
        Console.WriteLine("IfFieldIsNull:   " & parser.IfFieldIsNull("OrderDate", "'none'"))
        Console.WriteLine("FormatDateField: " & parser.FormatDateField("OrderDate", FieldParser.edateformat.ddMMyyyy, "/"))
        ' For Access this gives DateAdd('d',30,OrderDate).
        Console.WriteLine("DbDateAdd:       " & parser.DbDateAdd(FieldParser.eDateInterval.day, 30, "OrderDate"))
        ' The parser's GetServerDate text is the second date, so for Access this prints
        ' DateDiff('d',OrderDate,DATE()).
        Console.WriteLine("datediffformat:  " & parser.datediffformat(FieldParser.eDateInterval.day, "OrderDate", parser.GetServerDate()))
    End Sub

End Module
