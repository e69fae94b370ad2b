Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

' Shared by the stand-ins for ADODB, OleDb and the GIS workspaces: each database that the program
' names (Access, SDE, the Oracle fire database) is a SQLite file here.
Friend Module SqliteFiles

    ' "\" is turned into "/" before the path reaches SQLite's native code.
    Function OpenDb(ByVal File As String) As SqliteConnection
        Dim Db As New SqliteConnection("Data Source=" & File.Replace("\", "/"))
        Db.Open()
        Return Db
    End Function

    ' A database server (an SDE server or the Oracle fire database) is the SQLite file of its
    ' connection file, "Database Connections\Connection to <Server>.sde" from the current folder.
    Function SdeConnectionFile(ByVal Server As String) As String
        Return "Database Connections\Connection to " & Server & ".sde"
    End Function

    ' Access SQL as SQLite reads it: a reserved word after a table name, as in
    ' Export_Field_Mapping.Order, is quoted, and "DELETE T.* FROM T" loses its "T.*".
    Function AccessSql(ByVal Sql As String) As String
        Sql = Regex.Replace(Sql, "^DELETE\s+\w+\.\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
        Return Regex.Replace(Sql, "(?<=\w)\.(Order)\b", ".[$1]", RegexOptions.IgnoreCase)
    End Function

    Function Command(ByVal Db As SqliteConnection, ByVal Sql As String, ByVal ParamArray Values() As Object) As SqliteCommand
        Dim Cmd As New SqliteCommand(Sql, Db)
        For i As Integer = 0 To Values.Length - 1
            Cmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
        Next
        Return Cmd
    End Function

    Sub Run(ByVal Db As SqliteConnection, ByVal Sql As String, ByVal ParamArray Values() As Object)
        Using Cmd As SqliteCommand = Command(Db, Sql, Values)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Reads every row of a query; Names gets the column names.
    Function ReadRows(ByVal Db As SqliteConnection, ByVal Sql As String, ByVal Names As List(Of String), ByVal ParamArray Values() As Object) As List(Of Object())
        Dim Rows As New List(Of Object())
        Using Cmd As SqliteCommand = Command(Db, Sql, Values), Reader As SqliteDataReader = Cmd.ExecuteReader()
            For i As Integer = 0 To Reader.FieldCount - 1
                Names.Add(Reader.GetName(i))
            Next
            While Reader.Read()
                Dim Row(Reader.FieldCount - 1) As Object
                Reader.GetValues(Row)
                Rows.Add(Row)
            End While
        End Using
        Return Rows
    End Function
End Module
