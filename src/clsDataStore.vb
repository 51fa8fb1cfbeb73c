' Runs SQL against either an Access database through OLE DB or a SQL Server database through
' SqlClient, picking the provider factory and connection string from the dialect held in
' il_dbtype. Each statement method either joins the connection and transaction opened by
' BeginTransaction or, when none is open, opens its own connection, keeps it in the shared
' oConnection field for that call, and closes it in Finally. Statements meant to run together must
' therefore come between BeginTransaction and CommitTransaction or RollbackTransaction, which
' clear both fields. A stored procedure is run by setting SpName, calling SpAddParameters once per
' argument, and then calling SpFill, which discards the collected parameters afterwards.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb

''' <summary>
''' Connection details come from the Db properties and must be set before the first call, since the
''' connection string is built each time a connection opens.
''' </summary>
Public Class clsDataStore

    ''' <summary>
    ''' Non-Nothing only between BeginTransaction and its commit or rollback, or while one statement
    ''' method holds a connection of its own; every statement method tests it to decide which of
    ''' these cases applies.
    ''' </summary>
    Dim oConnection As DbConnection
    Dim oTransaction As DbTransaction
    ''' <summary>
    ''' Parameters collected by SpAddParameters for the next SpFill; the table is created on the
    ''' first add and dropped by SpFill.
    ''' </summary>
    Dim tblParameters As DataTable
    Private ws_spname As String
    Private il_dbtype As Integer
    Private sl_dbname As String
    Private sl_dbserver As String
    Private sl_dblogin As String
    Private sl_dbpassword As String

    ''' <summary>
    ''' Numbered as in FieldParser.edbtype, though it is a separate type.
    ''' </summary>
    Public Enum edbtype
        Access = 1
        Sql = 2
    End Enum

    Public Property Dbtype() As edbtype
        Get
            Return il_dbtype
        End Get
        Set(ByVal Value As edbtype)
            il_dbtype = Value
        End Set
    End Property

    Public Property Dbname() As String
        Get
            Return sl_dbname
        End Get
        Set(ByVal Value As String)
            sl_dbname = Value
        End Set
    End Property

    Public Property DbServer() As String
        Get
            Return sl_dbserver
        End Get

        Set(ByVal Value As String)
            sl_dbserver = Value
        End Set
    End Property

    Public Property Dblogin() As String
        Get
            Return sl_dblogin
        End Get

        Set(ByVal Value As String)
            sl_dblogin = Value
        End Set
    End Property

    Public Property Dbpassword() As String
        Get
            Return sl_dbpassword
        End Get

        Set(ByVal Value As String)
            sl_dbpassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before SpFill, which uses it as the command text.
    ''' </summary>
    Public Property SpName() As String
        Get
            Return ws_spname
        End Get
        Set(ByVal Value As String)
            ws_spname = Value
        End Set
    End Property

    ''' <summary>
    ''' Access maps to the OLE DB factory and SQL Server to the SqlClient factory; any other dialect
    ''' returns Nothing, so the first CreateConnection or CreateCommand call on it throws.
    ''' </summary>
    Private Function wf_DBProvider() As DbProviderFactory

        Dim lDbProvider As DbProviderFactory

        Select Case il_dbtype

            Case edbtype.Access
                lDbProvider = OleDbFactory.Instance
            Case edbtype.Sql
                lDbProvider = SqlClientFactory.Instance

        End Select

        Return lDbProvider

    End Function

    ''' <summary>
    ''' Access opens the Jet 4.0 file named by Dbname and ignores DbServer, Dblogin and Dbpassword;
    ''' SQL Server uses Dbname as the catalog, DbServer as the data source, and the login and
    ''' password as SQL credentials. Persist Security Info=False keeps the password out of
    ''' ConnectionString once the connection is open.
    ''' </summary>
    Private Function wf_connection() As String
        Dim lconnect As String

        Select Case il_dbtype

            Case edbtype.Access
                lconnect = "Provider=microsoft.jet.oledb.4.0;data source=" & sl_dbname & ";JET OLEDB:Database Password=ACCESS_DB_PASSWORD;"
            Case edbtype.Sql
                lconnect = "Persist Security Info=False;User ID=" & sl_dblogin & ";password=" & sl_dbpassword & ";Initial Catalog=" & _
                            sl_dbname & ";Data Source=" & sl_dbserver
        End Select

        Return lconnect
    End Function

    ''' <summary>
    ''' Opens the shared connection and starts a transaction on it; every statement method then runs
    ''' inside this transaction until CommitTransaction or RollbackTransaction is called.
    ''' </summary>
    Public Sub BeginTransaction()
        Try

            oConnection = wf_DBProvider.CreateConnection
            oConnection.ConnectionString = wf_connection()
            oConnection.Open()

            oTransaction = oConnection.BeginTransaction

        Catch ex As Exception
            ' A connection that failed to open is not kept, so later calls open their own.
            oConnection = Nothing
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Needs an earlier BeginTransaction, since only that method sets oTransaction. After the
    ''' commit both fields are cleared, so later calls go back to opening their own connections.
    ''' </summary>
    Public Sub CommitTransaction()
        Try
            oTransaction.Commit()
            oTransaction.Dispose()
            oConnection.Dispose()
            oConnection = Nothing
            oTransaction = Nothing
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors CommitTransaction but undoes the work instead, with the same precondition and the
    ''' same cleanup of both fields.
    ''' </summary>
    Public Sub RollbackTransaction()
        Try
            oTransaction.Rollback()
            oTransaction.Dispose()
            oConnection.Dispose()

            oConnection = Nothing
            oTransaction = Nothing

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' ConnectionState.Open is 1 and converts to True. Any failure to open returns False rather
    ''' than throwing. The check opens a connection of its own and closes it again.
    ''' </summary>
    Public Function IsDBServerConnected() As Boolean

        ' Starts as Nothing so that Finally disposes a connection only when one was actually
        ' created.
        Dim locConnection As DbConnection = Nothing

        Try
            locConnection = wf_DBProvider.CreateConnection

            locConnection.ConnectionString = wf_connection()
            locConnection.Open()

            Return (locConnection.State)

        Catch ex As Exception
            Return False
        Finally
            If Not IsNothing(locConnection) Then
                locConnection.Dispose()
            End If
        End Try

    End Function

    Public Function InsertStatement(ByVal sqlQuery As String) As Long
        Dim loccon As Boolean = False

        Dim oComm As DbCommand = wf_DBProvider.CreateCommand

        Try
            Dim autonumber As Long
            ' With no transaction open, the method opens its own connection and sets loccon, so
            ' Finally closes only a connection it opened itself. With one open, the command joins
            ' oTransaction, which the provider requires for any command on a connection that has a
            ' pending transaction.
            If IsNothing(oConnection) Then

                loccon = True
                oConnection = wf_DBProvider.CreateConnection
                oConnection.ConnectionString = wf_connection()
                oConnection.Open()

            Else
                oComm.Transaction = oTransaction
            End If

            oComm.CommandText = sqlQuery
            oComm.Connection = oConnection
            oComm.ExecuteNonQuery()

            ' @@IDENTITY is scoped to the connection, so it must run on the same connection,
            ' before the Finally block closes a locally opened one. If the insert produced no
            ' identity value, the scalar is DBNull and the conversion to Long throws.
            oComm.CommandText = "SELECT @@IDENTITY"
            autonumber = oComm.ExecuteScalar()
            Return autonumber

        Catch ex As Exception
            Throw ex
        Finally
            If loccon Then
                oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
            oComm.Dispose()
        End Try
        
    End Function

    ''' <summary>
    ''' Returns the affected-row count from ExecuteNonQuery, following the same connection rule as
    ''' InsertStatement.
    ''' </summary>
    Public Function UpdateStatement(ByVal sqlQuery As String) As Integer
        Dim loccon As Boolean = False

        Dim oComm As DbCommand = wf_DBProvider.CreateCommand

        Try

            If IsNothing(oConnection) Then

                loccon = True
                oConnection = wf_DBProvider.CreateConnection
                oConnection.ConnectionString = wf_connection()
                oConnection.Open()

            Else
                oComm.Transaction = oTransaction
            End If

            oComm.CommandText = sqlQuery
            oComm.Connection = oConnection

            Return oComm.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            If loccon Then
                oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
            oComm.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Has the same shape as UpdateStatement; the return value is the number of rows the statement
    ''' affected.
    ''' </summary>
    Public Function DeleteStatement(ByVal sqlQuery As String) As Integer
        Dim loccon As Boolean = False

        Dim oComm As DbCommand = wf_DBProvider.CreateCommand

        Try

            If IsNothing(oConnection) Then

                loccon = True
                oConnection = wf_DBProvider.CreateConnection
                oConnection.ConnectionString = wf_connection()
                oConnection.Open()

            Else
                oComm.Transaction = oTransaction
            End If

            oComm.CommandText = sqlQuery
            oComm.Connection = oConnection

            Return oComm.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            If loccon Then
                oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
            oComm.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a new DataTable holding the query's rows. The connection is already open when Fill
    ''' runs, so the adapter leaves it open and Finally decides whether to close it.
    ''' </summary>
    Public Function FillStatement(ByVal sqlQuery As String) As DataTable
        Dim loccon As Boolean = False

        Dim oAdapter As DbDataAdapter = wf_DBProvider.CreateDataAdapter

        Dim oComm As DbCommand = wf_DBProvider.CreateCommand

        Try
            Dim FillTable As New DataTable

            If IsNothing(oConnection) Then

                loccon = True
                oConnection = wf_DBProvider.CreateConnection
                oConnection.ConnectionString = wf_connection()
                oConnection.Open()

            Else
                oComm.Transaction = oTransaction
            End If

            oComm.CommandText = sqlQuery
            oComm.Connection = oConnection
            oAdapter.SelectCommand = oComm
            oAdapter.Fill(FillTable)
            Return FillTable

        Catch ex As Exception
            Throw ex
        Finally
            If loccon Then
                oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
            oAdapter.Dispose()
            oComm.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' This overload fills a table the caller owns; Fill adds rows to whatever the table already
    ''' holds rather than replacing them.
    ''' </summary>
    Public Sub FillStatement(ByVal sqlQuery As String, ByRef FillTable As DataTable)
        Dim loccon As Boolean = False

        Dim oAdapter As DbDataAdapter = wf_DBProvider.CreateDataAdapter

        Try
            oAdapter.SelectCommand = wf_DBProvider.CreateCommand

            If IsNothing(oConnection) Then

                loccon = True
                oConnection = wf_DBProvider.CreateConnection
                oConnection.ConnectionString = wf_connection()
                oConnection.Open()

            Else
                oAdapter.SelectCommand.Transaction = oTransaction
            End If

            oAdapter.SelectCommand.CommandText = sqlQuery
            oAdapter.SelectCommand.Connection = oConnection

            oAdapter.Fill(FillTable)

        Catch ex As Exception
            Throw ex
        Finally
            If loccon Then
                oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
            oAdapter.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Runs each query in the collection for a scalar count, on one command and one connection. The
    ''' first count above zero returns False and stops the loop; True means every count was zero,
    ''' which includes the case of an empty collection.
    ''' </summary>
    Public Function CanDeleteStatements(ByVal colsqlQueries As Microsoft.VisualBasic.Collection) As Boolean
        Dim loccon As Boolean = False
        Dim oComm As DbCommand = wf_DBProvider.CreateCommand

        Try
            If IsNothing(oConnection) Then
                loccon = True
                oConnection = wf_DBProvider.CreateConnection
                oConnection.ConnectionString = wf_connection()
                oConnection.Open()
            Else
                oComm.Transaction = oTransaction
            End If

            oComm.Connection = oConnection

            For Each sqlQuery As String In colsqlQueries

                oComm.CommandText = sqlQuery
                ' The scalar is converted to Integer on assignment, so each query must yield a
                ' number.
                Dim count As Integer = oComm.ExecuteScalar()

                If count > 0 Then
                    Return False
                End If
            Next sqlQuery

            Return True
        Catch ex As Exception
            Throw ex
        Finally
            If loccon Then
                oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
            oComm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row: Nothing when the query returns no rows, DBNull
    ''' when that value is null; callers cast the result themselves.
    ''' </summary>
    Public Function GetSingleValue(ByVal sqlQuery As String) As Object
        Dim loccon As Boolean = False

        Dim oComm As DbCommand = wf_DBProvider.CreateCommand

        Try
            If IsNothing(oConnection) Then

                loccon = True
                oConnection = wf_DBProvider.CreateConnection
                oConnection.ConnectionString = wf_connection()
                oConnection.Open()

            Else
                oComm.Transaction = oTransaction
            End If

            oComm.CommandText = sqlQuery
            oComm.Connection = oConnection

            Return oComm.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            If loccon Then
                oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
            oComm.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Queues one name and value pair for the next SpFill. Columns added by name alone are of type
    ''' String, so each value is stored as its text form. OLE DB passes stored-procedure parameters
    ''' by position, so for Access the order of these calls sets the argument order.
    ''' </summary>
    Public Sub SpAddParameters(ByVal ParameterName As String, ByVal ParameterValue As Object)
        Dim locDrParameters As DataRow
        Try

            If IsNothing(tblParameters) Then
                tblParameters = New DataTable

                tblParameters.Columns.Add("ParameterName")
                tblParameters.Columns.Add("ParameterValue")

            End If

            locDrParameters = tblParameters.NewRow

            locDrParameters("ParameterName") = ParameterName
            locDrParameters("ParameterValue") = ParameterValue

            tblParameters.Rows.Add(locDrParameters)

        Catch ex As Exception
            Throw ex
        Finally
            locDrParameters = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs the stored procedure named by SpName with the queued parameters and returns its rows.
    ''' Finally disposes and clears the parameter table whether or not the call succeeded, so every
    ''' SpFill needs its parameters added again.
    ''' </summary>
    Public Function SpFill() As DataTable

        Dim loccon As Boolean = False

        Dim oComm As DbCommand = wf_DBProvider.CreateCommand
        Dim oAdapter As DbDataAdapter = wf_DBProvider.CreateDataAdapter

        Try
            Dim locFillTable As New DataTable

            If IsNothing(oConnection) Then

                loccon = True
                oConnection = wf_DBProvider.CreateConnection
                oConnection.ConnectionString = wf_connection()
                oConnection.Open()

            Else
                oComm.Transaction = oTransaction
            End If

            oComm.CommandText = ws_spname
            oComm.CommandType = CommandType.StoredProcedure
            oComm.Connection = oConnection

            If Not IsNothing(tblParameters) Then
                For Each locDrParameters As DataRow In tblParameters.Rows
                    Dim locParameter As DbParameter = oComm.CreateParameter
                    locParameter.ParameterName = locDrParameters("ParameterName")
                    locParameter.Value = locDrParameters("ParameterValue")
                    oComm.Parameters.Add(locParameter)
                Next
            End If
            oAdapter.SelectCommand = oComm

            oAdapter.Fill(locFillTable)

            Return locFillTable
        Catch ex As Exception
            Throw ex
        Finally
            If loccon Then
                oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
            oAdapter.Dispose()
            oComm.Dispose()
            If Not IsNothing(tblParameters) Then
                tblParameters.Dispose()
                tblParameters = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Asks the server for its current date, on the shared connection or a local one, using the
    ''' same expressions that FieldParser.GetServerDate builds; the Object returned by ExecuteScalar
    ''' is converted to Date on return.
    ''' </summary>
    Public Function GetServerDate() As Date

        Dim loccon As Boolean = False
        Dim oComm As DbCommand = wf_DBProvider.CreateCommand

        Try

            If IsNothing(oConnection) Then

                loccon = True
                oConnection = wf_DBProvider.CreateConnection
                oConnection.ConnectionString = wf_connection()
                oConnection.Open()

            Else
                oComm.Transaction = oTransaction
            End If
            If il_dbtype = edbtype.Access Then
                oComm.CommandText = "SELECT DATE()"
            ElseIf il_dbtype = edbtype.Sql Then
                oComm.CommandText = "SELECT GETDATE()"
            End If 
            
            oComm.Connection = oConnection

            Return oComm.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            If loccon Then
                oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
            oComm.Dispose()
        End Try

    End Function

End Class
