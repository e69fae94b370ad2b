Imports Mono.Data.Sqlite

' Stand-in for System.Data.OleDb (Mono's own throws "OleDb is not implemented") over SQLite.
' The server named by the connection string's Data Source is the SQLite file of its connection
' file, "Database Connections\Connection to <Data Source>.sde" from the current folder; no host
' name is looked up. The file is also attached under the User Id, the Oracle schema, so that
' names such as RDAPRD.rob_BurntAreas_History are read as written.
Namespace System.Data.OleDb

    Public Class OleDbConnection
        Private ReadOnly Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend Db As SqliteConnection

        Public Sub New(ByVal ConnectionString As String)
            For Each Part As String In ConnectionString.Split(";"c)
                If Part.Contains("=") Then Settings(Part.Split("="c)(0).Trim()) = Part.Substring(Part.IndexOf("=") + 1).Trim()
            Next
        End Sub

        Public Sub Open()
            Dim File As String = SdeConnectionFile(Settings("Data Source"))
            Db = OpenDb(File)
            Run(Db, "ATTACH DATABASE @p0 AS """ & Settings("User Id") & """", File.Replace("\", "/"))
        End Sub

        Public Sub Close()
            Db.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly CommandText As String
        Private ReadOnly Connection As OleDbConnection

        Public Sub New(ByVal CommandText As String, ByVal Connection As OleDbConnection)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Dim Result As New OleDbDataReader
            Result.Rows = ReadRows(Connection.Db, CommandText, Result.Names)
            Return Result
        End Function
    End Class

    Public Class OleDbDataReader
        Friend ReadOnly Names As New List(Of String)
        Friend Rows As List(Of Object())
        Private Position As Integer = -1

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Rows.Count > 0
            End Get
        End Property

        Public Function Read() As Boolean
            Position += 1
            Return Position < Rows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Return Rows(Position)(Names.FindIndex(Function(n) n.Equals(Name, StringComparison.OrdinalIgnoreCase)))
            End Get
        End Property

        Public Sub Close()
        End Sub
    End Class
End Namespace
