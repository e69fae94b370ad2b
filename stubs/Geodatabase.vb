Imports System.IO
Imports System.Text.RegularExpressions
Imports NetTopologySuite.IO
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers
Imports ESRI.ArcGIS.esriSystem

' Stand-in for the GIS host's geodatabase (a plain stand-in, not the host): the types and members
' that the program calls. An Access or SDE workspace is a SQLite file, with the geometry as WKT
' text in a SHAPE column; a shapefile workspace is a folder of real shapefiles.
Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger
        esriFieldTypeSingle
        esriFieldTypeDouble
        esriFieldTypeString
        esriFieldTypeDate
        esriFieldTypeOID
        esriFieldTypeGeometry
        esriFieldTypeBlob
    End Enum

    Public Enum esriDatasetType
        esriDTFeatureClass = 5
        esriDTTable = 10
    End Enum

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property Precision As Integer
        ReadOnly Property Scale As Integer
    End Interface

    Public Interface IFieldEdit
        Property Name As String
        Property Type As esriFieldType
        Property Length As Integer
    End Interface

    Public Class FieldClass
        Implements IField, IFieldEdit
        Public Property Name As String Implements IField.Name, IFieldEdit.Name
        Public Property Type As esriFieldType Implements IField.Type, IFieldEdit.Type
        Public Property Length As Integer Implements IField.Length, IFieldEdit.Length
        Public Property Precision As Integer Implements IField.Precision
        Public Property Scale As Integer Implements IField.Scale
    End Class

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal Index As Integer) As IField
    End Interface

    Public Interface ITable
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IFeatureClass
        Inherits ITable
        ReadOnly Property AliasName As String
        Function FindField(ByVal Name As String) As Integer
        Sub AddField(ByVal Field As IField)
    End Interface

    Public Interface IGeoDataset
    End Interface

    Public Interface IWorkspace
    End Interface

    Public Interface IWorkspace2
        Inherits IWorkspace
        Function NameExists(ByVal Type As esriDatasetType, ByVal Name As String) As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(ByVal Name As String) As IFeatureClass
    End Interface

    Public Interface IWorkspaceFactory2
        Function OpenFromFile(ByVal FileName As String, ByVal hWnd As Integer) As IWorkspace
        Function Open(ByVal ConnectionProperties As PropertySet, ByVal hWnd As Integer) As IWorkspace
    End Interface

    Public MustInherit Class WorkspaceFactory
        Implements IWorkspaceFactory2

        Public Function OpenFromFile(ByVal FileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory2.OpenFromFile
            Return New Workspace With {.Path = FileName}
        End Function

        Public Overridable Function Open(ByVal ConnectionProperties As PropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory2.Open
            Throw New NotSupportedException("The stand-in opens only an SDE workspace from connection properties")
        End Function
    End Class

    Friend Class Workspace
        Implements IWorkspace2, IFeatureWorkspace
        Friend Path As String

        Public Function NameExists(ByVal Type As esriDatasetType, ByVal Name As String) As Boolean Implements IWorkspace2.NameExists
            Return New FeatureClass(Path & "\" & Name).Exists()
        End Function

        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Return New FeatureClass(Path & "\" & Name).Load()
        End Function
    End Class

    ' One feature class or table, "<workspace>\<name>", read whole and written back whole. In a
    ' folder it is the shapefile <name>.shp; in a SQLite file it is the table <name>, where an
    ' owner before the name ("RDAPRD.rob_BurntAreas_History") is dropped.
    Friend Class FeatureClass
        Implements IFeatureClass, IFields
        ' Indexed by esriFieldType: the SQL type of a column and the type word of a field mapping.
        Private Shared ReadOnly SqlTypes() As String = {"SMALLINT", "INTEGER", "FLOAT", "DOUBLE", "VARCHAR", "DATE"}
        Private Shared ReadOnly MappingTypes() As String = {"Short", "Long", "Float", "Double", "Text", "Date"}
        Friend Columns As New List(Of FieldClass)
        Friend Rows As New List(Of Object())
        Private WorkspacePath, Name As String

        Sub New(ByVal FullName As String)
            Locate(FullName)
        End Sub

        Private Sub Locate(ByVal FullName As String)
            FullName = FullName.Replace("\", "/")
            WorkspacePath = FullName.Substring(0, FullName.LastIndexOf("/"))
            Name = FullName.Substring(FullName.LastIndexOf("/") + 1)
        End Sub

        Private ReadOnly Property IsShapefile As Boolean
            Get
                Return Directory.Exists(WorkspacePath)
            End Get
        End Property

        Private ReadOnly Property TableName As String
            Get
                Return If(IsShapefile, Regex.Replace(Name, "\.shp$", "", RegexOptions.IgnoreCase), Name.Substring(Name.LastIndexOf(".") + 1))
            End Get
        End Property

        Private ReadOnly Property ShpFile As String
            Get
                Return WorkspacePath & "/" & TableName & ".shp"
            End Get
        End Property

        Friend Function Exists() As Boolean
            If IsShapefile Then Return File.Exists(ShpFile)
            Using Db = OpenDb(WorkspacePath)
                Return ReadRows(Db, "SELECT name FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", New List(Of String), TableName).Count > 0
            End Using
        End Function

        Friend Function Load(Optional ByVal Where As String = "") As FeatureClass
            If IsShapefile Then
                If Where <> "" Then Throw New NotSupportedException("The stand-in takes a where clause only on a SQLite workspace")
                Using Reader = Shapefile.OpenRead(ShpFile)
                    For Each Field As DbfField In Reader.Fields
                        Dim Type As esriFieldType = esriFieldType.esriFieldTypeString
                        If Field.FieldType = Dbf.DbfType.Numeric Then Type = If(Field.NumericScale = 0, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)
                        If Field.FieldType = Dbf.DbfType.Float Then Type = esriFieldType.esriFieldTypeDouble
                        If Field.FieldType = Dbf.DbfType.Date Then Type = esriFieldType.esriFieldTypeDate
                        Columns.Add(New FieldClass With {.Name = Field.Name, .Type = Type, .Length = Field.Length, .Scale = Field.NumericScale})
                    Next
                    Columns.Add(New FieldClass With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry})
                    Dim Deleted As Boolean
                    While Reader.Read(Deleted)
                        Dim Row As New List(Of Object)
                        For Each Field As DbfField In Reader.Fields
                            Row.Add(If(Field.Value, DBNull.Value))
                        Next
                        Row.Add(Reader.Geometry.AsText())
                        Rows.Add(Row.ToArray())
                    End While
                End Using
            Else
                Using Db = OpenDb(WorkspacePath)
                    For Each Column In ReadRows(Db, "PRAGMA table_info(""" & TableName & """)", New List(Of String))
                        Dim SqlType As String = Regex.Match(CStr(Column(2)).ToUpper(), "^\w*").Value
                        Dim Type As Integer = Array.IndexOf(SqlTypes, SqlType)
                        If UCase(Column(1)) = "SHAPE" Then Type = esriFieldType.esriFieldTypeGeometry
                        Columns.Add(New FieldClass With {.Name = Column(1), .Type = If(Type < 0, esriFieldType.esriFieldTypeString, Type),
                                                         .Length = Val(Regex.Match(CStr(Column(2)), "\d+").Value)})
                    Next
                    Rows = ReadRows(Db, "SELECT * FROM """ & TableName & """" & If(Where = "", "", " WHERE " & Where), New List(Of String))
                End Using
            End If
            Return Me
        End Function

        ' Writes the rows to FullName (by default where they were read), replacing what is there.
        Friend Sub Save(Optional ByVal FullName As String = Nothing)
            If FullName IsNot Nothing Then Locate(FullName)
            Delete()
            If IsShapefile Then
                Dim Attributes As List(Of FieldClass) = Columns.FindAll(Function(Column) Column.Type <> esriFieldType.esriFieldTypeGeometry)
                Dim DbfFields As New List(Of DbfField)
                For Each Column In Attributes
                    Select Case Column.Type
                        Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger : DbfFields.Add(New DbfNumericInt32Field(Column.Name))
                        Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble : DbfFields.Add(New DbfNumericDoubleField(Column.Name))
                        Case esriFieldType.esriFieldTypeDate : DbfFields.Add(New DbfDateField(Column.Name))
                        Case Else : DbfFields.Add(New DbfCharacterField(Column.Name, If(Column.Length > 0 And Column.Length < 254, Column.Length, 254)))
                    End Select
                Next
                Dim Shape As Integer = Columns.FindIndex(Function(Column) Column.Type = esriFieldType.esriFieldTypeGeometry)
                Dim Shapes = Rows.ConvertAll(Function(Row) New WKTReader().Read(CStr(Row(Shape))))
                Dim Type As ShapeType = ShapeType.Polygon
                If Shapes.Count > 0 AndAlso Shapes(0).Dimension = NetTopologySuite.Geometries.Dimension.Point Then Type = If(Shapes(0).NumGeometries > 1, ShapeType.MultiPoint, ShapeType.Point)
                If Shapes.Count > 0 AndAlso Shapes(0).Dimension = NetTopologySuite.Geometries.Dimension.Curve Then Type = ShapeType.PolyLine
                Using Writer = Shapefile.OpenWrite(ShpFile, New ShapefileWriterOptions(Type, DbfFields.ToArray()))
                    For r As Integer = 0 To Rows.Count - 1
                        Writer.Geometry = Shapes(r)
                        For i As Integer = 0 To Attributes.Count - 1
                            Dim Value As Object = Rows(r)(Columns.IndexOf(Attributes(i)))
                            If IsDBNull(Value) Then Value = Nothing
                            If Value IsNot Nothing Then
                                Select Case Attributes(i).Type
                                    Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger : Value = CInt(Value)
                                    Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble : Value = CDbl(Value)
                                    Case esriFieldType.esriFieldTypeDate : Value = CDate(Value)
                                    Case Else : Value = CStr(Value)
                                End Select
                            End If
                            Writer.Fields(i).Value = Value
                        Next
                        Writer.Write()
                    Next
                End Using
            Else
                Dim Definitions As New List(Of String), Parameters As New List(Of String)
                For Each Column In Columns
                    Dim SqlType As String = If(Column.Type <= esriFieldType.esriFieldTypeDate, SqlTypes(Column.Type), "TEXT")
                    If Column.Type = esriFieldType.esriFieldTypeString Then SqlType &= "(" & Column.Length & ")"
                    Definitions.Add("""" & Column.Name & """ " & SqlType)
                    Parameters.Add("@p" & Parameters.Count)
                Next
                Using Db = OpenDb(WorkspacePath), Transaction = Db.BeginTransaction()
                    Run(Db, "CREATE TABLE """ & TableName & """ (" & String.Join(", ", Definitions) & ")")
                    For Each Row In Rows
                        Run(Db, "INSERT INTO """ & TableName & """ VALUES (" & String.Join(", ", Parameters) & ")", Row)
                    Next
                    Transaction.Commit()
                End Using
            End If
        End Sub

        Friend Sub Delete()
            If IsShapefile Then
                For Each Extension In {".shp", ".shx", ".dbf", ".prj", ".cpg"}
                    File.Delete(Path.ChangeExtension(ShpFile, Extension))
                Next
            Else
                Using Db = OpenDb(WorkspacePath)
                    Run(Db, "DROP TABLE IF EXISTS """ & TableName & """")
                End Using
            End If
        End Sub

        ' Keeps the fields that a field-mapping text names, each entry "<output name> <input name>
        ' <three flags> <length> <type word> <two numbers> ,First,#,<path>,<[table.]source field>,-1,-1",
        ' and the geometry.
        Friend Sub Map(ByVal Mapping As String)
            Dim Mapped As New List(Of FieldClass), Sources As New List(Of Integer)
            For Each Entry As String In Mapping.Split(";"c)
                If Entry.Trim() = "" Then Continue For
                Dim Parts() As String = Entry.Split(","c)
                Dim Words() As String = Parts(0).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Mapped.Add(New FieldClass With {.Name = Words(0), .Type = Array.IndexOf(MappingTypes, Words(6)), .Length = CInt(Words(5))})
                Sources.Add(FindField(Parts(4).Substring(Parts(4).LastIndexOf(".") + 1)))
            Next
            Dim Shape As Integer = Columns.FindIndex(Function(Column) Column.Type = esriFieldType.esriFieldTypeGeometry)
            If Shape >= 0 Then Mapped.Add(Columns(Shape)) : Sources.Add(Shape)
            Rows = Rows.ConvertAll(Function(Row) Sources.ConvertAll(Function(i) Row(i)).ToArray())
            Columns = Mapped
        End Sub

        Public ReadOnly Property AliasName As String Implements IFeatureClass.AliasName
            Get
                Return TableName
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements ITable.Fields
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return Columns.Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return Columns(Index)
            End Get
        End Property

        Public Function FindField(ByVal FieldName As String) As Integer Implements IFeatureClass.FindField
            Return Columns.FindIndex(Function(Column) Column.Name.Equals(FieldName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddField(ByVal NewField As IField) Implements IFeatureClass.AddField
            Columns.Add(CType(NewField, FieldClass))
            Rows = Rows.ConvertAll(Function(Row) Row.Concat({DBNull.Value}).ToArray())
            Save()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Interface IFeatureLayer
        Property FeatureClass As Geodatabase.IFeatureClass
    End Interface

    Public Class FeatureLayer
        Implements IFeatureLayer
        Public Property FeatureClass As Geodatabase.IFeatureClass Implements IFeatureLayer.FeatureClass
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB
    Public Class AccessWorkspaceFactory
        Inherits Geodatabase.WorkspaceFactory
    End Class

    Public Class FileGDBWorkspaceFactory
        Inherits Geodatabase.WorkspaceFactory
    End Class

    ' The server named by SERVER is the SQLite file of its connection file (SdeConnectionFile).
    Public Class SdeWorkspaceFactory
        Inherits Geodatabase.WorkspaceFactory

        Public Overrides Function Open(ByVal ConnectionProperties As esriSystem.PropertySet, ByVal hWnd As Integer) As Geodatabase.IWorkspace
            Return OpenFromFile(SdeConnectionFile(ConnectionProperties.Properties("SERVER")), hWnd)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile
    Public Class ShapefileWorkspaceFactory
        Inherits Geodatabase.WorkspaceFactory
    End Class
End Namespace
