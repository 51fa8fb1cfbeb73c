' Stand-in for the System.Data.OleDb provider with the Jet 4.0 engine (Windows only), for the
' machines that have neither: the same class names, with only the members that clsDataStore
' calls, handing the SQL to SQLite through Microsoft.Data.Sqlite. The Access file is a SQLite file.

Public NotInheritable Class OleDbFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New OleDbFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New OleDbConnection
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New OleDbCommand
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New OleDbDataAdapter
    End Function

End Class

''' <summary>
''' Takes a Jet connection string and opens the file named by its data source. Like Jet, it opens
''' an existing file only, and a missing file fails. The database password is not checked.
''' </summary>
Public Class OleDbConnection
    Inherits SqliteConnection

    Public Overrides Property ConnectionString() As String
        Get
            Return MyBase.ConnectionString
        End Get
        Set(ByVal Value As String)
            Dim locJet As New DbConnectionStringBuilder With {.ConnectionString = Value}
            If locJet.ContainsKey("data source") Then
                Value = New SqliteConnectionStringBuilder With {.DataSource = locJet("data source"), .Mode = SqliteOpenMode.ReadWrite}.ToString
            End If
            MyBase.ConnectionString = Value
        End Set
    End Property

End Class

''' <summary>
''' Runs CommandText as Jet would: SELECT @@IDENTITY gives the row id of the connection's last
''' insert, CREATE PROCEDURE name [parameters] AS body keeps the body in the file, and a
''' StoredProcedure command runs the kept body with its parameters bound by their names.
''' </summary>
Public Class OleDbCommand
    Inherits SqliteCommand

    Private il_commandtype As CommandType = CommandType.Text

    Public Overrides Property CommandType() As CommandType
        Get
            Return il_commandtype
        End Get
        Set(ByVal Value As CommandType)
            il_commandtype = Value
        End Set
    End Property

    Public Overrides Function ExecuteReader(ByVal behavior As CommandBehavior) As SqliteDataReader

        Dim locComm As SqliteCommand = Connection.CreateCommand
        Dim locProcedure As Match = Regex.Match(CommandText, "^\s*CREATE\s+PROCEDURE\s+(\w+)(.*?)\s+AS\s+(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        locComm.Transaction = Transaction
        If locProcedure.Success Then
            locComm.CommandText = "CREATE TABLE IF NOT EXISTS jet_procedures (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT);" & _
                                  "INSERT OR REPLACE INTO jet_procedures (name, body) VALUES (@name, @body)"
            locComm.Parameters.AddWithValue("@name", locProcedure.Groups(1).Value)
            locComm.Parameters.AddWithValue("@body", locProcedure.Groups(3).Value)
            Return locComm.ExecuteReader(behavior)
        End If

        If il_commandtype = CommandType.StoredProcedure Then
            locComm.CommandText = "SELECT body FROM jet_procedures WHERE name = @name"
            locComm.Parameters.AddWithValue("@name", CommandText)
            Dim locBody As Object = locComm.ExecuteScalar()
            If IsNothing(locBody) Then
                Throw New InvalidOperationException("No procedure named " & CommandText)
            End If
            locComm.CommandText = locBody
            locComm.Parameters.Clear()
        Else
            locComm.CommandText = Regex.Replace(CommandText, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
        End If

        For Each locParameter As SqliteParameter In Parameters
            locComm.Parameters.AddWithValue(locParameter.ParameterName, locParameter.Value)
        Next
        Return locComm.ExecuteReader(behavior)

    End Function

End Class

Public Class OleDbDataAdapter
    Inherits DbDataAdapter
End Class
