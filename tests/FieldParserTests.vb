''' <summary>
''' One test a FieldParser job: each checks the text for Access, then switches the same parser to
''' Sql through Dbtype.
''' </summary>
Public Class FieldParserTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test. So every test starts with Access even
    ''' though the tests before it switched to Sql.
    ''' </summary>
    Private ReadOnly parser As New FieldParser(FieldParser.edbtype.Access)

    <Fact>
    Public Sub IfFieldIsNull_GivesTheFallbackForEachType()
        ' The fallback is written as given, quotes included. True becomes 1 in the Access form,
        ' and False becomes 0 in the Sql form.
        Assert.Equal("IIf(isnull(Name) = True,'n/a',Name)", parser.IfFieldIsNull("Name", "'n/a'"))
        Assert.Equal("IIf(isnull(Qty) = True,0,Qty)", parser.IfFieldIsNull("Qty", 0))
        Assert.Equal("IIf(isnull(Active) = True,1,Active)", parser.IfFieldIsNull("Active", True))
        parser.Dbtype = FieldParser.edbtype.Sql
        ' An empty string fallback becomes the quoted empty literal ''.
        Assert.Equal("ISNULL(Name,'')", parser.IfFieldIsNull("Name", ""))
        Assert.Equal("ISNULL(Qty,5)", parser.IfFieldIsNull("Qty", 5))
        Assert.Equal("ISNULL(Active,0)", parser.IfFieldIsNull("Active", False))
    End Sub

    <Fact>
    Public Sub FormatDateField_GivesTheEnginesFormat()
        ' For Access the separator goes between the day, month and year parts of the Format
        ' pattern.
        Assert.Equal("Format(D,'dd-MM-yyyy')", parser.FormatDateField("D", FieldParser.edateformat.ddMMyyyy, "-"))
        parser.Dbtype = FieldParser.edbtype.Sql
        ' For Sql the date is converted with a style code. That style's own separator ('/' for
        ' 111, a space for 106) is then replaced with the one asked for.
        Assert.Equal("Replace(Convert(varchar,D,111),'/','.')", parser.FormatDateField("D", FieldParser.edateformat.yyyyMMdd, "."))
        Assert.Equal("Replace(Convert(varchar,D,106),' ','-')", parser.FormatDateField("D", FieldParser.edateformat.ddMMMyyyy, "-"))
        ' Casting 99 to edateformat gives a value this parser does not map, and the result is
        ' Nothing.
        Assert.Null(parser.FormatDateField("D", CType(99, FieldParser.edateformat), "."))
    End Sub

    <Fact>
    Public Sub FormatDateValue_QuotesTheValue()
        ' An apostrophe in the value is doubled inside the quoted literal.
        Assert.Equal("Format('O''Day','yy/MM/dd')", parser.FormatDateValue("O'Day", FieldParser.edateformat.yyMMdd, "/"))
        parser.Dbtype = FieldParser.edbtype.Sql
        ' The value is first turned into a datetime with Convert, then formatted with style 3.
        Assert.Equal("Replace(Convert(varchar,Convert(datetime,'2024-01-31'),3),'/','-')", parser.FormatDateValue("2024-01-31", FieldParser.edateformat.ddMMyy, "-"))
    End Sub

    <Fact>
    Public Sub FormatTimeField_GivesTheEnginesFormat()
        Assert.Equal("Format(T,'hh:mm:ss')", parser.FormatTimeField("T", FieldParser.eTimeFormat.hhmmss, ":"))
        parser.Dbtype = FieldParser.edbtype.Sql
        ' varchar(5) cuts style 108's hh:mm:ss down to hh:mm before the separator is replaced.
        Assert.Equal("Replace(Convert(varchar(5),T,108),':','.')", parser.FormatTimeField("T", FieldParser.eTimeFormat.hhmm, "."))
    End Sub

    <Fact>
    Public Sub DbDateAdd_TakesTheInterval()
        ' Access intervals are quoted strings and Sql intervals are bare words. A negative number
        ' is passed through as it is.
        Assert.Equal("DateAdd('d',1,OrderDate)", parser.DbDateAdd(FieldParser.eDateInterval.day, 1, "OrderDate"))
        parser.Dbtype = FieldParser.edbtype.Sql
        Assert.Equal("DateAdd(m,-2,OrderDate)", parser.DbDateAdd(FieldParser.eDateInterval.month, -2, "OrderDate"))
    End Sub

    <Fact>
    Public Sub DbDatePart_TakesTheInterval()
        Assert.Equal("DatePart('yyyy',OrderDate)", parser.DbDatePart(FieldParser.eDateInterval.year, "OrderDate"))
        parser.Dbtype = FieldParser.edbtype.Sql
        Assert.Equal("DatePart(d,OrderDate)", parser.DbDatePart(FieldParser.eDateInterval.day, "OrderDate"))
    End Sub

    <Fact>
    Public Sub ParseDateInterval_MapsDayMonthYearOnly()
        Assert.Equal("d", parser.ParseDateInterval(FieldParser.eDateInterval.day))
        parser.Dbtype = FieldParser.edbtype.Sql
        Assert.Equal("yyyy", parser.ParseDateInterval(FieldParser.eDateInterval.year))
        ' Week has no mapping in ParseDateInterval, so it gives "" here, even though
        ' datediffformat gives wk for it.
        Assert.Equal("", parser.ParseDateInterval(FieldParser.eDateInterval.week))
    End Sub

    <Fact>
    Public Sub GetServerDate_GivesTheEnginesFunction()
        Assert.Equal("DATE()", parser.GetServerDate())
        parser.Dbtype = FieldParser.edbtype.Sql
        Assert.Equal("GETDATE()", parser.GetServerDate())
        ' With Dbtype cast from 3, GetServerDate gives Nothing.
        parser.Dbtype = CType(3, FieldParser.edbtype)
        Assert.Null(parser.GetServerDate())
    End Sub

    <Fact>
    Public Sub FieldIsBoolean_ComparesWithTheEnginesLiteral()
        ' Access compares with the literal True, while Sql compares with 0 or 1.
        Assert.Equal("Active = True", parser.FieldIsBoolean("Active", True, FieldParser.eComparisionOperator.Equals))
        parser.Dbtype = FieldParser.edbtype.Sql
        Assert.Equal("Active <> 0", parser.FieldIsBoolean("Active", False, FieldParser.eComparisionOperator.NotEquals))
    End Sub

    <Fact>
    Public Sub Convert_GivesTheEnginesCast()
        ' The Access casts ignore length, precision and scale. The Sql casts write them into the
        ' type.
        Assert.Equal("Cstr(Code)", parser.ConvertToString("Code", 20))
        Assert.Equal("CInt(Qty)", parser.ConvertToInteger("Qty"))
        Assert.Equal("Cdbl(Price)", parser.ConvertToNumber("Price", 10, 2))
        parser.Dbtype = FieldParser.edbtype.Sql
        Assert.Equal("Cast(Code as varchar(20))", parser.ConvertToString("Code", 20))
        Assert.Equal("Cast(Qty as Int)", parser.ConvertToInteger("Qty"))
        Assert.Equal("Cast(Price as numeric(10,2))", parser.ConvertToNumber("Price", 10, 2))
    End Sub

    <Fact>
    Public Sub datediffformat_CountsTheInterval()
        ' For Access, minute maps to 'n' and week is not shown. For Sql, week maps to wk.
        Assert.Equal("DateDiff('n',D1,D2)", parser.datediffformat(FieldParser.eDateInterval.minute, "D1", "D2"))
        parser.Dbtype = FieldParser.edbtype.Sql
        Assert.Equal("DateDiff(wk,D1,D2)", parser.datediffformat(FieldParser.eDateInterval.week, "D1", "D2"))
    End Sub

End Class
