Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

' Stand-in for ADODB (a COM library, not to be had here) over SQLite: "Data source = X.mdb" is the
' SQLite file X.mdb. A Recordset reads its rows on Open; Update writes the current row back to
' the table named after FROM, matching the row on the values it was read with.
Namespace ADODB

    Public Enum CursorLocationEnum
        adUseClient = 3
    End Enum

    Public Enum ConnectModeEnum
        adModeShareDenyNone = 16
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Enum SchemaEnum
        adSchemaTables = 20
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Public Property ConnectionString As String
        Public Property ConnectionTimeout As Integer
        Public Property CursorLocation As CursorLocationEnum
        Public Property Mode As ConnectModeEnum
        Friend Db As SqliteConnection

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(Db IsNot Nothing AndAlso Db.State = ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public Sub Open()
            For Each Part As String In ConnectionString.Split(";"c)
                Dim KeyValue() As String = Part.Split("="c)
                If KeyValue(0).Trim().Equals("Data source", StringComparison.OrdinalIgnoreCase) Then Db = OpenDb(KeyValue(1).Trim())
            Next
        End Sub

        Public Sub Execute(ByVal CommandText As String)
            Run(Db, AccessSql(CommandText))
        End Sub

        Public Function OpenSchema(ByVal Schema As SchemaEnum) As Recordset
            Dim Tables As New Recordset With {.ActiveConnection = Me}
            Tables.Open("SELECT name AS TABLE_NAME FROM sqlite_master WHERE type IN ('table', 'view')")
            Return Tables
        End Function

        Public Sub Close()
            Db.Close()
        End Sub
    End Class

    Public Class Recordset
        Public Property ActiveConnection As Connection
        Public Property LockType As LockTypeEnum
        Private Source As String
        Private ReadOnly Names As New List(Of String)
        Friend Rows As New List(Of Object())
        Private Read As New List(Of Object())
        Friend Position As Integer

        Public Sub Open(ByVal Source As String)
            Me.Source = AccessSql(Source)
            Rows = ReadRows(ActiveConnection.Db, Me.Source, Names)
            Read = Rows.ConvertAll(Function(Row) CType(Row.Clone(), Object()))
            Position = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return Rows.Count = 0
            End Get
        End Property

        Public Sub MoveFirst()
            Position = 0
        End Sub

        Public Sub MoveNext()
            Position += 1
        End Sub

        Default Public ReadOnly Property Fields(ByVal Name As String) As Field
            Get
                Dim Index As Integer = Names.FindIndex(Function(n) n.Equals(Name, StringComparison.OrdinalIgnoreCase))
                If Index < 0 Then Throw New ArgumentException("Item cannot be found in the collection: " & Name)
                Return New Field With {.Owner = Me, .Index = Index}
            End Get
        End Property

        Public Sub Update()
            Dim Table As String = Regex.Match(Source, "\bFROM\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim Values As New List(Of Object)(Rows(Position))
            Values.AddRange(Read(Position))
            Dim Columns As New List(Of String), Matches As New List(Of String)
            For i As Integer = 0 To Names.Count - 1
                Columns.Add("""" & Names(i) & """ = @p" & i)
                Matches.Add("""" & Names(i) & """ IS @p" & (Names.Count + i))
            Next
            Run(ActiveConnection.Db, "UPDATE """ & Table & """ SET " & String.Join(", ", Columns) & " WHERE " & String.Join(" AND ", Matches), Values.ToArray())
            Read(Position) = CType(Rows(Position).Clone(), Object())
        End Sub

        Public Sub Close()
            Rows.Clear()
        End Sub
    End Class

    Public Class Field
        Friend Owner As Recordset
        Friend Index As Integer

        Public Property Value As Object
            Get
                Return Owner.Rows(Owner.Position)(Index)
            End Get
            Set(ByVal NewValue As Object)
                Owner.Rows(Owner.Position)(Index) = NewValue
            End Set
        End Property
    End Class
End Namespace
