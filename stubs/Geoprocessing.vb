Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor

' Stand-in for the GIS host's geoprocessing tools (a plain stand-in, not the host). The tools that
' the export uses do their work on the stand-in's workspaces; Erase, Merge and Append fail with a
' message that the stand-in lacks them.
Namespace ESRI.ArcGIS.Geoprocessor

    Friend Interface IGPProcess
        Function Run() As Object
    End Interface

    ' Keeps the messages of the last run; a failed run returns Nothing.
    Public Class Geoprocessor
        Public Property AddOutputsToMap As Boolean
        Public Property OverwriteOutput As Boolean
        Private ReadOnly Messages As New List(Of String)

        Public Function Execute(ByVal Process As Object, ByVal TrackCancel As Object) As Object
            Dim Tool As String = Process.GetType().Name
            Messages.Clear()
            Messages.Add("Executing: " & Tool)
            Try
                Execute = CType(Process, IGPProcess).Run()
                Messages.Add("Succeeded: " & Tool)
            Catch ex As Exception
                Messages.Add("ERROR: " & ex.Message)
                Messages.Add("Failed to execute (" & Tool & ").")
                Return Nothing
            End Try
        End Function

        Public ReadOnly Property MessageCount As Integer
            Get
                Return Messages.Count
            End Get
        End Property

        Public Function GetMessage(ByVal Index As Integer) As String
            Return Messages(Index)
        End Function
    End Class

    Friend Module Tools
        Function Copy(ByVal Input As String, ByVal WhereClause As String, ByVal FieldMapping As String, ByVal OutPath As String, ByVal OutName As String) As Object
            Dim Data As FeatureClass = New FeatureClass(Input).Load(WhereClause)
            If FieldMapping <> "" Then Data.Map(FieldMapping)
            Data.Save(OutPath & "\" & OutName)
            Return OutPath & "\" & OutName
        End Function

        Function Missing(ByVal Tool As String) As Object
            Throw New NotSupportedException("The GIS stand-in lacks the tool " & Tool)
        End Function
    End Module
End Namespace

Namespace ESRI.ArcGIS.ConversionTools
    Public Class FeatureClassToFeatureClass
        Implements IGPProcess
        Public Property in_features As String
        Public Property out_path As String
        Public Property out_name As String
        Public Property where_clause As String = ""
        Public Property field_mapping As String = ""

        Private Function Run() As Object Implements IGPProcess.Run
            Return Copy(in_features, where_clause, field_mapping, out_path, out_name)
        End Function
    End Class

    Public Class TableToTable
        Implements IGPProcess
        Public Property in_rows As String
        Public Property out_path As String
        Public Property out_name As String
        Public Property field_mapping As String = ""

        Private Function Run() As Object Implements IGPProcess.Run
            Return Copy(in_rows, "", field_mapping, out_path, out_name)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataManagementTools
    Public Class Delete
        Implements IGPProcess
        Public Property in_data As String

        Private Function Run() As Object Implements IGPProcess.Run
            Call New FeatureClass(in_data).Delete()
            Return in_data
        End Function
    End Class

    ' Adds to in_data the join table's fields that it lacks, matched on in_field = join_field.
    Public Class JoinField
        Implements IGPProcess
        Public Property in_data As String
        Public Property in_field As String
        Public Property join_table As String
        Public Property join_field As String

        Private Function Run() As Object Implements IGPProcess.Run
            Dim Target As FeatureClass = New FeatureClass(in_data).Load()
            Dim Join As FeatureClass = New FeatureClass(join_table).Load()
            Dim Key As Integer = Target.FindField(in_field), JoinKey As Integer = Join.FindField(join_field)
            If Key < 0 Or JoinKey < 0 Then Throw New ArgumentException("Join field not found: " & in_field & " or " & join_field)
            Dim Added As List(Of FieldClass) = Join.Columns.FindAll(Function(Column) Target.FindField(Column.Name) < 0 And Column.Type <> esriFieldType.esriFieldTypeGeometry)
            Dim Matches As New Dictionary(Of String, Object())
            For Each Row In Join.Rows
                If Not Matches.ContainsKey(Convert.ToString(Row(JoinKey))) Then Matches.Add(Convert.ToString(Row(JoinKey)), Row)
            Next
            Target.Rows = Target.Rows.ConvertAll(Function(Row) Row.Concat(Added.ConvertAll(
                Function(Column) If(Matches.ContainsKey(Convert.ToString(Row(Key))), Matches(Convert.ToString(Row(Key)))(Join.Columns.IndexOf(Column)), DBNull.Value))).ToArray())
            Target.Columns.AddRange(Added)
            Target.Save()
            Return in_data
        End Function
    End Class

    ' Only the expression "[Field]" is calculated: each row takes that field's value.
    Public Class CalculateField
        Implements IGPProcess
        Public Property in_table As String
        Public Property field As String
        Public Property expression As String

        Private Function Run() As Object Implements IGPProcess.Run
            Dim Data As FeatureClass = New FeatureClass(in_table).Load()
            Dim Target As Integer = Data.FindField(field)
            Dim Source As Integer = Data.FindField(Regex.Match(expression, "^\[(\w+)\]$").Groups(1).Value)
            If Target < 0 Or Source < 0 Then Throw New NotSupportedException("The stand-in calculates an existing field from ""[Field]"" alone, not " & field & " = " & expression)
            For Each Row In Data.Rows
                Row(Target) = Row(Source)
            Next
            Data.Save()
            Return in_table
        End Function
    End Class

    Public Class Merge
        Implements IGPProcess
        Public Property inputs As String
        Public Property output As String

        Private Function Run() As Object Implements IGPProcess.Run
            Return Missing("Merge")
        End Function
    End Class

    Public Class Append
        Implements IGPProcess
        Public Property inputs As String
        Public Property target As String
        Public Property schema_type As String

        Private Function Run() As Object Implements IGPProcess.Run
            Return Missing("Append")
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.AnalysisTools
    Public Class [Erase]
        Implements IGPProcess
        Public Property in_features As String
        Public Property erase_features As String
        Public Property out_feature_class As String

        Private Function Run() As Object Implements IGPProcess.Run
            Return Missing("Erase")
        End Function
    End Class
End Namespace
