''' <summary>
''' Builds SQL expression text for two dialects, Access (Jet) and SQL Server, choosing between them
''' by the dialect number passed to the constructor and held in il_dbtype. Each public method takes
''' column names or literal text, splices them into the matching function call for the current
''' dialect, and returns the fragment for a caller to embed in a larger query; nothing is executed
''' here. Column names and condition text are inserted as given, while literal text that ends up
''' inside single quotes, such as date separators and date values, first passes through
''' wf_QuoteLiteral. Most methods test for Access and then for SQL Server, so a dialect number that
''' is neither leaves their result unset. DbDateAdd, FieldIsBoolean, datediffformat and the Convert
''' methods instead treat every non-Access value as SQL Server.
''' </summary>
Public Class FieldParser

#Region "Enumerations"
    ''' <summary>
    ''' Date layouts are named by the order of their parts: dd is the day, MM the month number, MMM
    ''' the month abbreviation, and yy or yyyy the year; the caller's separator goes between each
    ''' pair of parts.
    ''' </summary>
    Public Enum edateformat
        ddMMyyyy = 1
        ddMMyy = 2
        yyyyMMdd = 3
        yyMMdd = 4
        ddMMMyy = 5
        ddMMMyyyy = 6
    End Enum

    ''' <summary>
    ''' Time layouts; hhmm drops the seconds.
    ''' </summary>
    Public Enum eTimeFormat
        hhmmss = 1
        hhmm = 2
    End Enum

    ''' <summary>
    ''' datediffformat maps all seven intervals, while ParseDateInterval maps only year, month and
    ''' day.
    ''' </summary>
    Public Enum eDateInterval
        year = 1
        month = 2
        day = 3
        week = 4
        hour = 5
        minute = 6
        seconds = 7
    End Enum

    ''' <summary>
    ''' Read only by FieldIsBoolean, where any value other than Equals produces the &lt;&gt;
    ''' operator.
    ''' </summary>
    Public Enum eComparisionOperator
        Equals = 1
        NotEquals = 2
    End Enum

#End Region

    ''' <summary>
    ''' Selects the SQL dialect; numbered the same as clsDataStore.edbtype.
    ''' </summary>
    Public Enum edbtype
        Access = 1
        Sql = 2
    End Enum

    ''' <summary>
    ''' Holds the dialect as a plain Integer that every method compares against edbtype on each
    ''' call, so setting Dbtype later switches the dialect of fragments built afterwards.
    ''' </summary>
    Private il_dbtype As Integer

    Public Property Dbtype() As edbtype
        Get
            Return il_dbtype
        End Get
        Set(ByVal Value As edbtype)
            il_dbtype = Value
        End Set
    End Property

    ''' <summary>
    ''' Wraps Fieldname so that a null yields TrueCond: Access uses IIf(isnull(...)) and SQL Server
    ''' uses ISNULL. TrueCond is inserted as given, so a text fallback must arrive already quoted,
    ''' for example "'n/a'".
    ''' </summary>
    Public Function IfFieldIsNull(ByVal Fieldname As String, ByVal TrueCond As String) As String

        Dim lrturn As String

        Try

            ' An empty fallback becomes the empty SQL string literal '', which keeps the generated
            ' call well formed.
            If TrueCond = "" Then
                TrueCond = "''"
            End If

            If il_dbtype = edbtype.Access Then
                lrturn = "IIf(isnull(" + Fieldname + ") = True," + TrueCond + "," + Fieldname + ")"
            ElseIf il_dbtype = edbtype.Sql Then
                lrturn = "ISNULL(" + Fieldname + "," + TrueCond + ")"
            End If

            Return lrturn

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Numeric fallback; IfFieldIsNull("Qty",0) gives IIf(isnull(Qty) = True,0,Qty) for Access and
    ''' ISNULL(Qty,0) for SQL Server.
    ''' </summary>
    Public Function IfFieldIsNull(ByVal Fieldname As String, ByVal TrueCond As Integer) As String

        Dim lrturn As String

        Try

            If il_dbtype = edbtype.Access Then
                lrturn = "IIf(isnull(" + Fieldname + ") = True," & TrueCond & "," + Fieldname + ")"
            ElseIf il_dbtype = edbtype.Sql Then
                lrturn = "ISNULL(" + Fieldname + "," & TrueCond & ")"
            End If

            Return lrturn

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Boolean fallback, written as 1 for True and 0 for False in both dialects rather than as the
    ''' words True or False.
    ''' </summary>
    Public Function IfFieldIsNull(ByVal Fieldname As String, ByVal TrueCond As Boolean) As String

        Dim lrturn As String

        Try

            If il_dbtype = edbtype.Access Then
                lrturn = "IIf(isnull(" + Fieldname + ") = True," & If(TrueCond, 1, 0) & "," + Fieldname + ")"
            ElseIf il_dbtype = edbtype.Sql Then
                lrturn = "ISNULL(" + Fieldname + "," & If(TrueCond, 1, 0) & ")"
            End If

            Return lrturn

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Formats a date column as text in one of the edateformat layouts. For Access it builds a
    ''' Format picture from the layout letters with the separator between the parts, so ddMMyyyy
    ''' with "/" gives Format(D,'dd/MM/yyyy').
    ''' </summary>
    Public Function FormatDateField(ByVal Fieldname As String, ByVal dateformat As edateformat, ByVal seperator As String) As String

        Dim lrturn As String

        Try
            ' Doubling any apostrophe keeps the separator inside its quoted literal; a separator
            ' of ' becomes '' in the output.
            seperator = wf_QuoteLiteral(seperator)
            If il_dbtype = edbtype.Access Then

                Select Case dateformat

                    Case edateformat.ddMMyy
                        lrturn = "Format(" + Fieldname + ",'dd" & seperator & "MM" & seperator & "yy')"
                    Case edateformat.ddMMyyyy
                        lrturn = "Format(" + Fieldname + ",'dd" & seperator & "MM" & seperator & "yyyy')"
                    Case edateformat.yyMMdd
                        lrturn = "Format(" + Fieldname + ",'yy" & seperator & "MM" & seperator & "dd')"
                    Case edateformat.yyyyMMdd
                        lrturn = "Format(" + Fieldname + ",'yyyy" & seperator & "MM" & seperator & "dd')"
                    Case edateformat.ddMMMyy
                        lrturn = "Format(" + Fieldname + ",'dd" & seperator & "MMM" & seperator & "yy')"
                    Case edateformat.ddMMMyyyy
                        lrturn = "Format(" + Fieldname + ",'dd" & seperator & "MMM" & seperator & "yyyy')"

                End Select

            ElseIf il_dbtype = edbtype.Sql Then
                ' Convert styles are 3 dd/mm/yy, 103 dd/mm/yyyy, 11 yy/mm/dd and 111 yyyy/mm/dd,
                ' and then the slashes are swapped for the separator. For example, ddMMyyyy with
                ' "-" gives Replace(Convert(varchar,D,103),'/','-'), which reads dd-mm-yyyy.
                ' Styles 6 dd mon yy and 106 dd mon yyyy separate with spaces instead.
                Select Case dateformat

                    Case edateformat.ddMMyy
                        lrturn = "Replace(Convert(varchar," + Fieldname + ",3),'/','" & seperator & "')"
                    Case edateformat.ddMMyyyy
                        lrturn = "Replace(Convert(varchar," + Fieldname + ",103),'/','" & seperator & "')"
                    Case edateformat.yyMMdd
                        lrturn = "Replace(Convert(varchar," + Fieldname + ",11),'/','" & seperator & "')"
                    Case edateformat.yyyyMMdd
                        lrturn = "Replace(Convert(varchar," + Fieldname + ",111),'/','" & seperator & "')"
                    Case edateformat.ddMMMyy
                        lrturn = "Replace(Convert(varchar," + Fieldname + ",6),' ','" & seperator & "')"
                    Case edateformat.ddMMMyyyy
                        lrturn = "Replace(Convert(varchar," + Fieldname + ",106),' ','" & seperator & "')"

                End Select

            End If

            Return lrturn

        Catch ex As Exception

            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Uses the same layouts as FormatDateField, but for literal text: Value is emitted as a quoted
    ''' string literal instead of being used as a column name.
    ''' </summary>
    Public Function FormatDateValue(ByVal Value As String, ByVal dateformat As edateformat, ByVal seperator As String) As String

        Dim lrturn As String

        Try
            ' Both the value and the separator are placed between single quotes below, so each has
            ' its apostrophes doubled first.
            Value = wf_QuoteLiteral(Value)
            seperator = wf_QuoteLiteral(seperator)
            If il_dbtype = edbtype.Access Then

                Select Case dateformat

                    Case edateformat.ddMMyy
                        lrturn = "Format('" + Value + "','dd" & seperator & "MM" & seperator & "yy')"
                    Case edateformat.ddMMyyyy
                        lrturn = "Format('" + Value + "','dd" & seperator & "MM" & seperator & "yyyy')"
                    Case edateformat.yyMMdd
                        lrturn = "Format('" + Value + "','yy" & seperator & "MM" & seperator & "dd')"
                    Case edateformat.yyyyMMdd
                        lrturn = "Format('" + Value + "','yyyy" & seperator & "MM" & seperator & "dd')"
                    Case edateformat.ddMMMyy
                        lrturn = "Format('" + Value + "','dd" & seperator & "MMM" & seperator & "yy')"
                    Case edateformat.ddMMMyyyy
                        lrturn = "Format('" + Value + "','dd" & seperator & "MMM" & seperator & "yyyy')"

                End Select

            ElseIf il_dbtype = edbtype.Sql Then
                ' A style applies only to a date, so the text is converted to datetime first.
                Select Case dateformat

                    Case edateformat.ddMMyy
                        lrturn = "Replace(Convert(varchar,Convert(datetime,'" + Value + "'),3),'/','" & seperator & "')"
                    Case edateformat.ddMMyyyy
                        lrturn = "Replace(Convert(varchar,Convert(datetime,'" + Value + "'),103),'/','" & seperator & "')"
                    Case edateformat.yyMMdd
                        lrturn = "Replace(Convert(varchar,Convert(datetime,'" + Value + "'),11),'/','" & seperator & "')"
                    Case edateformat.yyyyMMdd
                        lrturn = "Replace(Convert(varchar,Convert(datetime,'" + Value + "'),111),'/','" & seperator & "')"
                    Case edateformat.ddMMMyy
                        lrturn = "Replace(Convert(varchar,Convert(datetime,'" + Value + "'),6),' ','" & seperator & "')"
                    Case edateformat.ddMMMyyyy
                        lrturn = "Replace(Convert(varchar,Convert(datetime,'" + Value + "'),106),' ','" & seperator & "')"

                End Select

            End If

            Return lrturn

        Catch ex As Exception

            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Formats a time column. SQL Server style 108 yields hh:mi:ss, and its colons are swapped for
    ''' the separator; for hhmm the varchar(5) target keeps only the first five characters, hh:mi.
    ''' For example, hhmm with "." gives Replace(Convert(varchar(5),T,108),':','.'), which reads
    ''' hh.mi.
    ''' </summary>
    Public Function FormatTimeField(ByVal Fieldname As String, ByVal timeformat As eTimeFormat, ByVal seperator As String) As String

        Dim lrturn As String

        Try
            seperator = wf_QuoteLiteral(seperator)

            If il_dbtype = edbtype.Access Then

                Select Case timeformat

                    Case eTimeFormat.hhmm
                        lrturn = "Format(" + Fieldname + ",'hh" & seperator & "mm')"
                    Case eTimeFormat.hhmmss
                        lrturn = "Format(" + Fieldname + ",'hh" & seperator & "mm" & seperator & "ss')"

                End Select

            ElseIf il_dbtype = edbtype.Sql Then
                Select Case timeformat

                    Case eTimeFormat.hhmm
                        lrturn = "Replace(Convert(varchar(5)," + Fieldname + ",108),':','" & seperator & "')"
                    Case eTimeFormat.hhmmss
                        lrturn = "Replace(Convert(varchar," + Fieldname + ",108),':','" & seperator & "')"

                End Select

            End If

            Return lrturn

        Catch ex As Exception

            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Shifts the date expression value by number intervals. Access expects the interval code as a
    ''' quoted string and SQL Server as a bare keyword, so day with 7 gives DateAdd('d',7,X) for
    ''' Access and DateAdd(d,7,X) for SQL Server. Every non-Access dialect takes the SQL Server
    ''' form.
    ''' </summary>
    Public Function DbDateAdd(ByVal dateinterval As eDateInterval, ByVal number As Double, ByVal value As String) As String

        Try
            If il_dbtype = edbtype.Access Then
                Return "DateAdd('" & ParseDateInterval(dateinterval) & "'," & number & "," & value & ")"
            Else
                Return "DateAdd(" & ParseDateInterval(dateinterval) & "," & number & "," & value & ")"
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Extracts one part of value, using the same interval codes and quoting rule as DbDateAdd.
    ''' </summary>
    Public Function DbDatePart(ByVal dateinterval As eDateInterval, ByVal value As String) As String

        Dim lreturn As String = ""

        Try
            If il_dbtype = edbtype.Access Then
                lreturn = "DatePart('" & ParseDateInterval(dateinterval) & "'," & value & ")"
            ElseIf il_dbtype = edbtype.Sql Then
                lreturn = "DatePart(" & ParseDateInterval(dateinterval) & "," & value & ")"
            End If

            Return lreturn

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Supplies the interval code shared by DbDateAdd and DbDatePart; Access and SQL Server both
    ''' read d, m and yyyy as day, month and year, so one mapping serves both dialects.
    ''' </summary>
    Public Function ParseDateInterval(ByVal dateinterval As eDateInterval) As String

        Dim lrturn As String = ""

        Try
            Select Case dateinterval

                Case eDateInterval.day
                    lrturn = "d"
                Case eDateInterval.month
                    lrturn = "m"
                Case eDateInterval.year
                    lrturn = "yyyy"

            End Select

            Return lrturn

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Returns the expression for the server's current date, or Nothing when the dialect is neither
    ''' value; Access DATE() carries no time of day, whereas GETDATE() includes it.
    ''' </summary>
    Public Function GetServerDate() As String

        If il_dbtype = edbtype.Access Then
            Return "DATE()"
        ElseIf il_dbtype = edbtype.Sql Then
            Return "GETDATE()"
        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Builds a comparison on a Boolean column. Access gets the word form, since concatenating a
    ''' Boolean gives True or False, as in Active = True; SQL Server gets a bit value, so Equals
    ''' with False gives Active = 0.
    ''' </summary>
    Public Function FieldIsBoolean(ByVal Fieldname As String, ByVal Condition As Boolean, ByVal comparisionoperator As eComparisionOperator) As String
        Dim lreturn As String = Nothing

        Try
            If Me.il_dbtype = edbtype.Access Then
                If comparisionoperator = eComparisionOperator.Equals Then
                    lreturn = Fieldname & " = " & Condition

                Else
                    lreturn = Fieldname & " <> " & Condition
                End If
            Else
                If comparisionoperator = eComparisionOperator.Equals Then
                    If Condition = True Then
                        lreturn = Fieldname & " = " & 1
                    Else
                        lreturn = Fieldname & " = " & 0
                    End If

                Else
                    If Condition = True Then
                        lreturn = Fieldname & " <> " & 1
                    Else
                        lreturn = Fieldname & " <> " & 0
                    End If
                End If
            End If

            Return lreturn

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Casts to text; convertsize sets the varchar length for SQL Server only, because Access CStr
    ''' takes no length.
    ''' </summary>
    Public Function ConvertToString(ByVal Fieldname As String, ByVal convertsize As Long) As String

        Try

            If Me.il_dbtype = edbtype.Access Then
                Return "Cstr(" & Fieldname & ")"
            Else
                Return "Cast(" & Fieldname & " as varchar(" & convertsize & "))"
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Uses CInt for Access and a Cast to Int for every other dialect.
    ''' </summary>
    Public Function ConvertToInteger(ByVal Fieldname As String) As String
        Try
            If Me.il_dbtype = edbtype.Access Then
                Return "CInt(" & Fieldname & ")"
            Else
                Return "Cast(" & Fieldname & " as Int)"
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Precision and scale reach only the SQL Server cast: ConvertToNumber("Amt",10,2) gives
    ''' Cast(Amt as numeric(10,2)), while Access gives Cdbl(Amt) whatever the arguments.
    ''' </summary>
    Public Function ConvertToNumber(ByVal Fieldname As String, ByVal fldPrecision As Integer, ByVal fldScale As Integer) As String
        Try
            If Me.il_dbtype = edbtype.Access Then
                Return "Cdbl(" & Fieldname & ")"
            Else
                Return "Cast(" & Fieldname & " as numeric(" & fldPrecision & "," & fldScale & "))"
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Counts interval boundaries from dateField1 to dateField2, so the result is positive when
    ''' dateField2 is later; with day and dateField2 three days after dateField1 the expression
    ''' yields 3. Access takes the quoted codes yyyy, m, ww, d, h, n and s, and SQL Server the bare
    ''' yyyy, mm, wk, dd, hh, mi and ss; minutes are n in Access because m means month there.
    ''' </summary>
    Public Function datediffformat(ByVal interval As eDateInterval, ByVal dateField1 As String, ByVal dateField2 As String) As String

        Dim lstr As String = Nothing

        Try

            If il_dbtype = edbtype.Access Then


                Select Case interval

                    Case eDateInterval.year
                        lstr = "DateDiff('yyyy'," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.month
                        lstr = "DateDiff('m'," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.week
                        lstr = "DateDiff('ww'," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.day
                        lstr = "DateDiff('d'," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.hour
                        lstr = "DateDiff('h'," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.minute
                        lstr = "DateDiff('n'," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.seconds
                        lstr = "DateDiff('s'," & dateField1 & "," & dateField2 & ")"

                End Select

            Else

                Select Case interval
                    Case eDateInterval.year
                        lstr = "DateDiff(yyyy," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.month
                        lstr = "DateDiff(mm," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.week
                        lstr = "DateDiff(wk," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.day
                        lstr = "DateDiff(dd," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.hour
                        lstr = "DateDiff(hh," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.minute
                        lstr = "DateDiff(mi," & dateField1 & "," & dateField2 & ")"
                    Case eDateInterval.seconds
                        lstr = "DateDiff(ss," & dateField1 & "," & dateField2 & ")"
                End Select

            End If
            Return lstr

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Doubles each apostrophe so the text can sit inside a single-quoted SQL literal; a Nothing
    ''' argument returns Nothing.
    ''' </summary>
    Private Function wf_QuoteLiteral(ByVal text As String) As String
        If text Is Nothing Then
            Return Nothing
        End If
        Return text.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The dialect must be supplied at construction, because declaring this constructor leaves the
    ''' class without a parameterless one.
    ''' </summary>
    Public Sub New(ByVal dbtype As edbtype)
        il_dbtype = dbtype
    End Sub

End Class
