' Shared helper routines for a vegetation-regrowth GIS workflow. They append to log files, write
' to a list box, copy and delete files, use ADO against Access databases, and wrap ArcGIS
' geoprocessing tools such as Erase, Merge, Append, Table to Table, Feature Class to Feature
' Class, Join Field, Calculate Field and Delete. Each tool wrapper builds its tool, runs it
' through a new Geoprocessor and treats a Nothing result as failure; it relays the tool messages
' to a list box or the log and returns False instead of throwing. CreaShpVegRegrow chains most of
' the other routines into one pipeline that ends in a shapefile, and it relies on GetFielddMapping
' and GetFieldType to rename fields on export. Folder, database and log file names come from
' module-level values such as PathEnvSet, EnvDBName and AccessDBProvider, which this module reads
' but never sets.
Imports VegetationRegen.Costanti
Imports VegetationRegen.VariabiliGlobali
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Drawing.Color
Imports System.IO
Imports System.Globalization
Imports ADODB
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.Geoprocessor

Module PublicFunction

    ''' <summary>
    ''' Opens the log file in append mode on every call and closes it at the end, so entries from
    ''' separate calls build up and the file is not held open between calls. Date and time use the
    ''' current culture's short formats, so their text varies with regional settings.
    ''' </summary>
    Sub WriteLog(ByVal Task As String, ByVal TypeMsg As String, ByVal Message As String)
        Dim LOG As StreamWriter
        Dim MomentoAttuale As Date
        MomentoAttuale = DateTime.Now
        LOG = New StreamWriter(PathEnvSet & "\" & LOGFileName, True)
        ' When all three arguments are empty, Message is itself empty, so the line written is
        ' blank and serves as a separator.
        If Task = "" And TypeMsg = "" And Message = "" Then 'nessun dato specificato, scrive solo una riga a capo.
            LOG.WriteLine(Message)
        Else
            ' Six semicolon-separated fields: task, the literal word user, short date, short time,
            ' message type and text. A semicolon inside Message adds extra fields for any reader
            ' that splits lines on semicolons.
            LOG.WriteLine(Task & ";" & "user" & ";" & MomentoAttuale.ToString("d") & ";" & MomentoAttuale.ToString("t") & ";" & TypeMsg & ";" & Message)
        End If
        LOG.Close()
    End Sub
    ''' <summary>
    ''' Follows the same append-and-close pattern as WriteLog, but writes to the LOGmemoExecHS file
    ''' with a different layout.
    ''' </summary>
    Sub WriteLogExecHS(ByVal Task As String, ByVal TypeMsg As String, ByVal Message As String)
        Dim LOG As StreamWriter
        Dim MomentoAttuale As Date
        MomentoAttuale = DateTime.Now
        LOG = New StreamWriter(PathEnvSet & "\" & LOGmemoExecHS, True)
        ' Here the sentinel task name RigaVuota, not empty arguments, asks for a blank line.
        If Task = "RigaVuota" Then 'nessun dato specificato, scrive solo una riga a capo.
            LOG.WriteLine("")
        Else
            ' The layout is task, colon, short date and time, comma, the weekday name from
            ' DayOfWeek.ToString (the enum name, so always English), then a semicolon and the
            ' message.
            LOG.WriteLine(Task & ":" & MomentoAttuale.ToString("d") & " " & MomentoAttuale.ToString("t") & "," & MomentoAttuale.DayOfWeek.ToString & "; " & Message)
        End If
        LOG.Close()
    End Sub
    ''' <summary>
    ''' Twin of WriteLogExecHS that writes to the LOGmemoExecSupervised file, with the same
    ''' RigaVuota rule and line layout.
    ''' </summary>
    Sub WriteLogExecSupervised(ByVal Task As String, ByVal TypeMsg As String, ByVal Message As String)
        Dim LOG As StreamWriter
        Dim MomentoAttuale As Date
        MomentoAttuale = DateTime.Now
        LOG = New StreamWriter(PathEnvSet & "\" & LOGmemoExecSupervised, True)
        If Task = "RigaVuota" Then 'nessun dato specificato, scrive solo una riga a capo.
            LOG.WriteLine("")
        Else
            LOG.WriteLine(Task & ":" & MomentoAttuale.ToString("d") & " " & MomentoAttuale.ToString("t") & "," & MomentoAttuale.DayOfWeek.ToString & "; " & Message)
        End If
        LOG.Close()
    End Sub
    ''' <summary>
    ''' Writes Message as a single line. Append False replaces the file's content, Append True adds
    ''' to its end, and a missing file is created.
    ''' </summary>
    Sub WriteGenericText(ByVal Path_FileName As String, ByVal Message As String, ByVal Append As Boolean)
        Dim LOG As StreamWriter
        LOG = New StreamWriter(Path_FileName, Append)
        LOG.WriteLine(Message)
        LOG.Close()
    End Sub
    ''' <summary>
    ''' Returns only the first line of the file. For an empty file ReadLine yields Nothing, and that
    ''' is what the caller receives.
    ''' </summary>
    Function ReadGenericText(ByVal Path_FileName As String) As String
        Dim LOG As StreamReader
        Dim MomentoAttuale As Date
        Dim Line As String
        MomentoAttuale = DateTime.Now
        LOG = New StreamReader(Path_FileName)
        Line = LOG.ReadLine
        LOG.Close()
        Return Line
    End Function

    ''' <summary>
    ''' Records when a task type last ran by rewriting the Data and Ora text columns of its row in
    ''' the TableMemoExec table of the environment database. Rows are only updated, never inserted,
    ''' so a task type that has no row is left as it is.
    ''' </summary>
    Sub UpdateDataOraElaboraz(ByVal TipoTask As String, ByVal DataOra As Date)

        Dim Conn As ADODB.Connection
        Dim strSQL As String
        Dim DataString As String
        Dim OraString As String

        Conn = New ADODB.Connection
        ' Uses a client-side cursor and shared mode, so other users of the environment database
        ' are not locked out while the update runs.
        ApriConnessione(Conn, PathEnvSet & "\" & EnvDBName, ADODB.CursorLocationEnum.adUseClient, ADODB.ConnectModeEnum.adModeShareDenyNone)

        ' Assumes a short date laid out as two-digit day, separator, two-digit month, separator,
        ' year. The last two characters give the year, characters 4 and 5 give the month and the
        ' first two give the day, producing yyMMdd text. Any other short-date layout produces a
        ' different string.
        DataString = Right(DataOra.ToString("d"), 2) & Mid(DataOra.ToString("d"), 4, 2) & Left(DataOra.ToString("d"), 2)
        ' A dot at index 2 means a two-digit hour with a dot separator, so 14.05 becomes 1405.
        ' Otherwise the hour is taken as one digit and gets a leading zero, so 9.05 becomes 0905.
        ' The minutes are always the last two characters.
        If DataOra.ToString("t").LastIndexOf(".") = 2 Then
            OraString = Left(DataOra.ToString("t"), 2) & Right(DataOra.ToString("t"), 2)
        Else
            OraString = "0" & Left(DataOra.ToString("t"), 1) & Right(DataOra.ToString("t"), 2)
        End If
        ' The task type is embedded as a quoted literal, and each apostrophe is doubled so that a
        ' value containing one keeps the statement valid.
        strSQL = "UPDATE " & TableMemoExec & " SET " & TableMemoExec & ".Data" & " " & "='" & DataString & "'" & ", " _
               & "FireTool_TimeExec.Ora" & " " & "='" & OraString & "'" _
               & " WHERE (((" & TableMemoExec & ".TaskType" & ")='" & Replace(TipoTask, "'", "''") & "'));"
        Conn.Execute(strSQL)
        Conn.Close()

    End Sub
    ''' <summary>
    ''' Maps the default licensed product to a short label. Advanced gives Arcinfo, Basic gives
    ''' Arcview and Standard gives Arceditor; any other code gives the text not found.
    ''' </summary>
    Function GetDeplymentName() As String
        Dim objLicenseInfo As ESRI.ArcGIS.esriSystem.IESRILicenseInfo
        Dim enumProduct As ESRI.ArcGIS.esriSystem.esriProductCode
        objLicenseInfo = New ESRI.ArcGIS.esriSystem.ESRILicenseInfo
        enumProduct = objLicenseInfo.DefaultProduct
        If enumProduct = ESRI.ArcGIS.esriSystem.esriProductCode.esriProductCodeAdvanced Then
            Return "Arcinfo"
        ElseIf enumProduct = ESRI.ArcGIS.esriSystem.esriProductCode.esriProductCodeBasic Then
            Return "Arcview"
        ElseIf enumProduct = ESRI.ArcGIS.esriSystem.esriProductCode.esriProductCodeStandard Then
            Return "Arceditor"
        Else
            Return "not found"
        End If
    End Function
    ''' <summary>
    ''' Tests whether the Standard product level is licensed and shows a message box when it is not.
    ''' The return value is the IsLicensed result, assigned through the function name.
    ''' </summary>
    Function GetArcInfoLicence() As Boolean
        Dim objLicenseInfo As ESRI.ArcGIS.esriSystem.IESRILicenseInfo
        Dim enumProduct As ESRI.ArcGIS.esriSystem.esriProductCode
        objLicenseInfo = New ESRI.ArcGIS.esriSystem.ESRILicenseInfo
        GetArcInfoLicence = objLicenseInfo.IsLicensed(ESRI.ArcGIS.esriSystem.esriProductCode.esriProductCodeStandard)
        If Not GetArcInfoLicence Then MsgBox("no arcinfo liense available")
    End Function

    ''' <summary>
    ''' Builds a compact year-month-day string by splitting the date's default text on the culture's
    ''' date separator. It assumes a day-first layout: with dd/MM/yyyy plus a time, the parts are
    ''' day, month, and year followed by the time. Taking the first four characters of the third
    ''' part drops the time. On any error it logs and returns the empty string it started with.
    ''' </summary>
    Function FormatoDataYYYYMMDD(ByVal DataDaCambiare As Date) As String
        Dim DataCambiata As String = ""
        Dim DataArr(3) As String
        Dim Separatore As String
        Dim sfn As StreamWriter
        Dim FileName As String
        Try

            Separatore = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator

            DataArr = DataDaCambiare.ToString.Split(Separatore)
            DataCambiata = Left(DataArr(2), 4) & DataArr(1) & DataArr(0)


        Catch ex As Exception
            WriteLog("Function:'FormatoDataYYYYMMDD'", "ERR", ex.Message)
        End Try
        Return DataCambiata
    End Function

    ''' <summary>
    ''' Scans the connection's table schema for a row whose TABLE_NAME equals NomeTable, stopping at
    ''' the first match. A missing table returns False, and so does an error, which is reported in a
    ''' message box.
    ''' </summary>
    Function VerificaEsistenzaDbTable(ByVal Conn As ADODB.Connection, ByVal NomeTable As String) As Boolean

        Dim rs As ADODB.Recordset
        Try
            rs = Conn.OpenSchema(ADODB.SchemaEnum.adSchemaTables)
            VerificaEsistenzaDbTable = False
            Do While rs.EOF = False
                If rs.Fields("TABLE_NAME").Value = NomeTable Then VerificaEsistenzaDbTable = True : Exit Do
                rs.MoveNext()
            Loop
            rs.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "EFFIS")
        End Try

    End Function

    ''' <summary>
    ''' Fills TabPercOut with the share of each ID's area that falls in each aggregated land-cover
    ''' class. Input rows carry a detailed class code and an area, and TableLegendCorine maps each
    ''' code to the aggregated class held in ReferenceFieldPerc. On any error the function logs and
    ''' returns False, and it always closes its log section with a dashed line.
    ''' </summary>
    Function ComputePercentCorineClass(ByVal Conn As ADODB.Connection _
                                     , ByVal StatCorineLevel3inRiga As String _
                                     , ByVal ReferenceFieldPerc As String _
                                     , ByVal TabPercOut As String _
                                     , ByVal IdField As String _
                                     , ByVal AreaField As String _
                                     , ByVal CorineFieldINP As String _
                                     , ByVal CorineFieldRef As String _
                                     , ByVal LogNb As String) As Boolean


        Dim SQLString As String
        Dim rs1 As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim Perc As Double

        Try
            ComputePercentCorineClass = True
            WriteLog(LogNb, "MSG", "Starting Computing the Percentage of Land Use for each Buffer")

            ' The output table is emptied first so repeated runs do not pile up rows. Because this
            ' happens before any query, a later failure leaves the table empty or only partly
            ' filled.
            Conn.Execute("DELETE " & TabPercOut & ".* FROM " & TabPercOut & ";")


            SQLString = ""
            ' First query: area summed per ID and aggregated class over the inner join with the
            ' legend. Input codes that have no legend entry therefore drop out of this query.
            SQLString = "SELECT " & StatCorineLevel3inRiga & "." & IdField & "," & TableLegendCorine & "." & ReferenceFieldPerc & ", Sum(" & StatCorineLevel3inRiga & "." & AreaField & ") as AreaSingleClassAggr "
            SQLString += "FROM " & StatCorineLevel3inRiga _
                      & " INNER JOIN " & TableLegendCorine _
                      & " ON " & StatCorineLevel3inRiga & "." & CorineFieldINP _
                      & " = " & TableLegendCorine & "." & CorineFieldRef & " "
            SQLString += "GROUP BY " & StatCorineLevel3inRiga & "." & IdField & "," & TableLegendCorine & "." & ReferenceFieldPerc & ";"
            ' Both recordsets are opened on the caller's connection, with optimistic locking. Here
            ' they are only read.
            rs1 = New ADODB.Recordset
            With rs1
                .ActiveConnection = Conn
                .LockType = LockTypeEnum.adLockOptimistic
            End With
            rs1.Open(SQLString)


            rs2 = New ADODB.Recordset
            With rs2
                .ActiveConnection = Conn
                .LockType = LockTypeEnum.adLockOptimistic
            End With
            SQLString = ""
            ' Second query: total area per ID over all input rows, with no join. Codes that have
            ' no legend entry still count in this total, so the shares for one ID can sum to less
            ' than 100.
            SQLString = "SELECT " & StatCorineLevel3inRiga & "." & IdField & ", Sum(" & StatCorineLevel3inRiga & "." & AreaField & ") AS TotAreaAggreg "
            SQLString += "FROM " & StatCorineLevel3inRiga & " "
            SQLString += "GROUP BY " & StatCorineLevel3inRiga & "." & IdField & ";"
            rs2.Open(SQLString)

            ' Example: if ID 7 has 30 ha in one class and 70 ha in another, its total is 100 ha
            ' and the two inserted rows carry 30 and 70.
            Do Until rs1.EOF

                ' rs2 is scanned from its start for each rs1 row until the IDs match. Each ID in
                ' rs1 also appears in rs2 because both queries group the same input table. The
                ' work grows with the product of the two row counts.
                rs2.MoveFirst()
                Do While rs2(IdField).Value <> rs1(IdField).Value
                    rs2.MoveNext()
                Loop


                'calcola percentage
                Perc = rs1("AreaSingleClassAggr").Value / rs2("TotAreaAggreg").Value * 100

                'Insert record in table Percentage
                SQLString = ""
                ' ID is written unquoted, so it must be numeric, while the class is quoted as
                ' text. The percentage is formatted with the invariant culture, so its decimal
                ' separator is a dot whatever the regional settings.
                SQLString = "INSERT INTO " & TabPercOut & " (ID, ClasseAggrCorine, Perc) VALUES ("
                SQLString = SQLString & rs1(IdField).Value & "," & "'" & rs1(ReferenceFieldPerc).Value & "'," & Perc.ToString(CultureInfo.InvariantCulture)
                SQLString = SQLString & ");"
                Conn.Execute(SQLString)

                rs1.MoveNext()
            Loop
            rs2.Close()
            rs1.Close()

            WriteLog(LogNb, "MSG", "Percentage of Land Use for each Buffer Completed")

        Catch ex As Exception
            MsgBox(ex.Message)
            WriteLog(LogNb, "ERR", ex.Message)
            ComputePercentCorineClass = False
        Finally
            ' The Finally block runs on success and on failure, so every call leaves a dashed
            ' separator in the log.
            WriteLog(LogNb, "MSG", "-----")
        End Try

    End Function

    ''' <summary>
    ''' Adds one attribute field to a feature class held in a personal geodatabase (MDB), a file
    ''' geodatabase (GDB) or a shapefile folder (SHAPE). For shapefiles LayerPath alone is the
    ''' workspace; with DBname it becomes LayerPath\DBname. Returns True when the field is added or
    ''' already exists, and False for an unknown LayerType or any error. When LstBx is given it
    ''' receives the same messages as the log.
    ''' </summary>
    Function AddField2VectorLayer(ByVal Applicaz As ESRI.ArcGIS.Framework.IApplication _
                                  , ByVal LayerType As String _
                                  , ByVal LayerPath As String _
                                  , ByVal DBname As String _
                                  , ByVal LayerName As String _
                                  , ByVal FieldName As String _
                                  , ByVal FieldType As ESRI.ArcGIS.Geodatabase.esriFieldType _
                                  , ByVal FieldLenght As Integer _
                                  , ByVal LogNB As Byte _
                                  , ByVal LstBx As Object) As Boolean
        Try
            Dim Fields As IFields
            Dim Field As IField
            Dim FeatureCls As IFeatureClass
            Dim Workspace As IWorkspace
            Dim FeatureWorkSpace As IFeatureWorkspace
            Dim WorkspaceFactory As IWorkspaceFactory2
            Dim FeatureLayer As IFeatureLayer
            Dim FieldEdit As IFieldEdit
            Dim Campo As String
            Dim FC As IGeoDataset
            Dim OutLayerName As String
            Dim i As Integer
            Dim Percorso As String

            ' The result starts as True, so every exit that does not set it explicitly reports
            ' success.
            AddField2VectorLayer = True
            Select Case LayerType
                Case "MDB"
                    WorkspaceFactory = New AccessWorkspaceFactory
                Case "GDB"
                    WorkspaceFactory = New FileGDBWorkspaceFactory
                Case "SHAPE"
                    WorkspaceFactory = New ShapefileWorkspaceFactory
                Case Else
                    MsgBox("Wrong 'LayerType' Parameter", MsgBoxStyle.Critical, "EFFIS")
                    If Not LstBx Is Nothing Then scrivilistbox("Wrong 'LayerType' Parameter", LstBx, "ERR")
                    WriteLog(LogNB, "ERR", "Wrong 'LayerType' Parameter")
                    AddField2VectorLayer = False
                    Exit Function
            End Select

            Percorso = ""
            If DBname = "" Then
                Percorso = LayerPath
            Else
                Percorso = LayerPath & "\" & DBname
            End If
            ' Without an application the workspace opens with window handle 0, which lets the
            ' routine run with no ArcMap session. Otherwise the application's window handle is
            ' passed to the factory.
            If Applicaz Is Nothing Then
                Workspace = WorkspaceFactory.OpenFromFile(Percorso, 0)
            Else
                Workspace = WorkspaceFactory.OpenFromFile(Percorso, Applicaz.hWnd)
            End If
            ' TryCast yields Nothing for a workspace that cannot open feature classes, and in that
            ' case the field step is skipped.
            FeatureWorkSpace = TryCast(Workspace, IFeatureWorkspace)
            If Not FeatureWorkSpace Is Nothing Then
                FeatureLayer = New FeatureLayer
                FeatureLayer.FeatureClass = FeatureWorkSpace.OpenFeatureClass(LayerName)
                If Not FeatureLayer Is Nothing Then
                    FieldEdit = New FieldClass
                    ' FindField returns -1 when the name is absent, which is the only case in
                    ' which a field is created. Length is set only for text fields; other types
                    ' keep the default for their kind.
                    If FeatureLayer.FeatureClass.FindField(FieldName) = -1 Then
                        FieldEdit.Name = FieldName
                        FieldEdit.Type = FieldType
                        If FieldType = esriFieldType.esriFieldTypeString Then FieldEdit.Length = FieldLenght
                        FeatureLayer.FeatureClass.AddField(FieldEdit)
                    Else
                        ' An existing field is not treated as an error: it is logged and the
                        ' function leaves with the True result set earlier.
                        If Not LstBx Is Nothing Then scrivilistbox("Field: " & UCase(FieldName) & " already exist - Not Created", LstBx, "MSG")
                        WriteLog(LogNB, "MSG", "Field: " & UCase(FieldName) & " already exist - Not Created")
                        Exit Function
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "EFFIS")
            If Not LstBx Is Nothing Then scrivilistbox(ex.Message, LstBx, "ERR")
            WriteLog(LogNB, "ERR", ex.Message)
            AddField2VectorLayer = False
        End Try
    End Function

    ''' <summary>
    ''' Copies files from the top level of NomeFolderINP into NomeFolderOUT, overwriting any copy
    ''' already there. With * every file is copied. Otherwise each file whose name, minus its last
    ''' extension, equals NomeFileSineExt is copied, so all single-extension files of a shapefile
    ''' go. A name like layer.shp.xml has the base layer.shp and is therefore not copied for layer.
    ''' </summary>
    Public Sub CopiaFile(ByVal NomeFolderINP As String, ByVal NomeFileSineExt As String, ByVal NomeFolderOUT As String)

        Dim dicdir As New DirectoryInfo(NomeFolderINP)
        Dim dicfile As FileInfo
        For Each dicfile In dicdir.GetFiles
            If NomeFileSineExt = "*" Then
                dicfile.CopyTo(NomeFolderOUT & "\" & dicfile.Name, True)
            Else
                If Path.GetFileNameWithoutExtension(dicfile.Name) = NomeFileSineExt Then
                    dicfile.CopyTo(NomeFolderOUT & "\" & dicfile.Name, True)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Deletes files in cartella whose name, minus its last extension, equals FileNameSineExt. When
    ''' SeShapeOrTIF is True it also removes the double-extension files .shp.xml, .tif.xml and
    ''' .aux.xml. The base-name test misses those because only the last extension is stripped, and
    ''' they are compared ignoring case.
    ''' </summary>
    Public Sub CancellaFiles(ByVal cartella As String, ByVal FileNameSineExt As String, ByVal SeShapeOrTIF As Boolean)
        Dim Dir As New System.IO.DirectoryInfo(cartella)
        Dim File As System.IO.FileInfo

        For Each File In Dir.GetFiles
            If SeShapeOrTIF = False Then
                If Path.GetFileNameWithoutExtension(File.Name) = FileNameSineExt Then File.Delete()
            Else
                If Path.GetFileNameWithoutExtension(File.Name) = FileNameSineExt _
                Or UCase(File.Name) = UCase(FileNameSineExt) & ".SHP.XML" _
                    Or UCase(File.Name) = UCase(FileNameSineExt) & ".TIF.XML" _
                    Or UCase(File.Name) = UCase(FileNameSineExt) & ".AUX.XML" Then File.Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the Erase tool to write the parts of in_features not covered by erase_features into
    ''' out_feature_class. A Nothing result from Execute means failure: every geoprocessor message
    ''' is logged, then a summary line, and False is returned. Exceptions are logged and also return
    ''' False.
    ''' </summary>
    Function EraseObjects(ByVal in_features As String, ByVal erase_features As String, ByVal out_feature_class As String, ByVal LogNb As String) As Boolean

        Dim results As Object
        Dim i As Integer


        Dim [erase] As AnalysisTools.Erase
        Dim GP As Geoprocessor

        Dim messages As String


        Try
            EraseObjects = True
            GP = New Geoprocessor
            [erase] = New AnalysisTools.Erase()

            ' OverwriteOutput lets a rerun replace the previous output instead of failing on an
            ' existing name.
            GP.OverwriteOutput = True
            [erase].in_features = in_features
            [erase].erase_features = erase_features
            [erase].out_feature_class = out_feature_class

            ' Execute returns Nothing rather than throwing when the tool itself fails, so this
            ' check is where tool errors are caught.
            results = GP.Execute([erase], Nothing)
            If results Is Nothing Then
                EraseObjects = False
                For i = 0 To GP.MessageCount - 1
                    WriteLog(LogNb, "ERR", GP.GetMessage(i))
                Next
                WriteLog(LogNb, "ERR", "Error in Erasing Automatic BA Layer - Process Interrupted")
                Exit Function

            End If

        Catch ex As Exception
            WriteLog(LogNb, "ERR", ex.Message)
            EraseObjects = False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as EraseObjects, applied to the Merge tool. in_features is passed as the tool's
    ''' inputs text, and the combined result is written to out_feature_class, overwriting any
    ''' existing output.
    ''' </summary>
    Function MergeObjects(ByVal in_features As String, ByVal out_feature_class As String, ByVal LogNb As String) As Boolean

        Dim results As Object
        Dim i As Integer


        Dim merge As DataManagementTools.Merge
        Dim GP As Geoprocessor

        Dim messages As String


        Try
            MergeObjects = True
            GP = New Geoprocessor
            merge = New DataManagementTools.Merge

            GP.OverwriteOutput = True
            merge.inputs = in_features
            merge.output = out_feature_class

            ' On failure each geoprocessor message is written as its own log line before the
            ' summary line.
            results = GP.Execute(merge, Nothing)
            If results Is Nothing Then
                MergeObjects = False
                For i = 0 To GP.MessageCount - 1
                    WriteLog(LogNb, "ERR", GP.GetMessage(i))
                Next
                WriteLog(LogNb, "ERR", "Error Merging Objects - Process Interrupted")
                Exit Function

            End If

        Catch ex As Exception
            WriteLog(LogNb, "ERR", ex.Message)
            MergeObjects = False
        End Try

    End Function

    ''' <summary>
    ''' Same pattern, applied to the Append tool. It adds in_features to the existing Target
    ''' dataset, and Type goes to the tool's schema type setting, which decides whether input and
    ''' target fields must match.
    ''' </summary>
    Function AppendObjects(ByVal in_features As String, ByVal Target As String, ByVal Type As String, ByVal LogNb As String) As Boolean

        Dim results As Object
        Dim i As Integer


        Dim append As DataManagementTools.Append
        Dim GP As Geoprocessor

        Dim messages As String


        Try
            AppendObjects = True
            GP = New Geoprocessor
            append = New DataManagementTools.Append

            GP.OverwriteOutput = True
            append.inputs = in_features
            append.target = Target
            append.schema_type = Type

            ' Append changes Target in place, so a failure part way through can leave some rows
            ' already added.
            results = GP.Execute(append, Nothing)
            If results Is Nothing Then
                AppendObjects = False
                For i = 0 To GP.MessageCount - 1
                    WriteLog(LogNb, "ERR", GP.GetMessage(i))
                Next
                WriteLog(LogNb, "ERR", "Error Appending Objects - Process Interrupted")
                Exit Function

            End If

        Catch ex As Exception
            WriteLog(LogNb, "ERR", ex.Message)
            AppendObjects = False
        End Try
    End Function
    ''' <summary>
    ''' Directory.Exists returns False rather than throwing for missing, empty or inaccessible
    ''' paths, so every outcome is a plain Boolean.
    ''' </summary>
    Function VerificaEsistenzaFolder(ByVal Path As String) As Boolean
        If Directory.Exists(Path) Then
            VerificaEsistenzaFolder = True
        Else
            VerificaEsistenzaFolder = False
        End If
    End Function

    ''' <summary>
    ''' Builds the shapefile ShapeFileNameOut in FolderOut from the fire-history data, in a fixed
    ''' order where each step feeds the next. It confirms the latest season, clears old outputs,
    ''' copies features and statistics into the temporary personal geodatabase, and converts the
    ''' statistics to hectares. It then joins the two, maps the fields, exports the shapefile and
    ''' fills OBJECTID. A failing step shows a message and returns False, and the wait cursor is
    ''' reset only on the success path.
    ''' </summary>
    Function CreaShpVegRegrow(ByVal ApplHWnd As Integer _
                             , ByVal FolderOut As String _
                             , ByVal ShapeFileNameOut As String) As Boolean
        Dim Conn As ADODB.Connection
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim Campo As String
        Dim Campo1 As String
        Dim SearchPath As String
        Dim SearchPath1 As String
        Dim StrSQL As String
        Dim VRshapeFileName As String
        Dim DestPath As String
        Dim InpTable As String
        Dim SingleRecordset As OleDb.OleDbDataReader
        Dim rs As ADODB.Recordset
        Dim DestDB As String
        Dim pWorkspaceFactory As IWorkspaceFactory2
        Dim pWorkspace As IWorkspace
        Dim pDatSet As IGeoDataset
        Dim LastFSyear As Object
        Dim Valore As String
        Dim cn As OleDb.OleDbConnection
        Dim Provider As String
        Dim cm As OleDb.OleDbCommand
        Dim SQLString As String
        Dim OracleConnString As String
        Dim LayerName As String
        Dim PcntValue As Double
        Dim sfn As String
        Dim MappingShp As String
        Dim pLayer As IFeatureLayer
        Dim MappedFCfromFldMap As String
        Dim TableName1 As String
        Dim TableName2 As String
        Dim in_table2 As String
        Dim join_table2 As String
        Dim out_name2 As String

        Try
            CreaShpVegRegrow = True

            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' The season check reads through an OLE DB provider, apart from the ArcGIS database
            ' connection that the exports use later.
            OracleConnString = "Provider=msdaora;Data Source=firedb.example;User Id=rdaprd;Password=<password>;"
            cn = New OleDb.OleDbConnection(OracleConnString)
            cn.Open()

            SQLString = ""
            ' Distinct non-null seasons sorted newest first, so the first row read is the most
            ' recent season.
            SQLString = "SELECT YearSeason AS Anno "
            SQLString = SQLString & "FROM RDAPRD.rob_BurntAreas_History "
            SQLString = SQLString & "WHERE YearSeason Is Not NULL "
            SQLString = SQLString & "GROUP BY YearSeason "
            SQLString = SQLString & "ORDER BY YearSeason DESC"
            cm = New OleDb.OleDbCommand(SQLString, cn)

            SingleRecordset = cm.ExecuteReader()
            If SingleRecordset.HasRows = True Then
                SingleRecordset.Read()


                LastFSyear = SingleRecordset("Anno")
                ' The default button is No, so pressing Enter cancels. On No the reader and
                ' connection are closed before the function leaves.
                If MsgBox("Last Fire Season found: " & LastFSyear & " - Continue?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "EFFIS") = MsgBoxResult.No Then MsgBox("Process cancelled", MsgBoxStyle.Critical, "EFFIS") : SingleRecordset.Close() : cn.Close() : Exit Function
            Else
                ' An empty history table stops the run with False before any file is touched.
                MsgBox("No records found in table RDAPRD.rob_BurntAreas_History", MsgBoxStyle.Critical, "EFFIS")
                SingleRecordset.Close()
                cn.Close()
                CreaShpVegRegrow = False
                Exit Function
            End If
            SingleRecordset.Close()
            cn.Close()

            ' ShapeFileNameOut is expected to carry an extension. The text before its last dot is
            ' the base name passed to CancellaLayer, which removes every file of the old
            ' shapefile.
            If VerificaEsistenzaFeatureClass("SHP", "FC", FolderOut, "", ShapeFileNameOut, "", "", "", "", "", "") Then
                LayerName = ShapeFileNameOut.Substring(0, ShapeFileNameOut.LastIndexOf("."))
                CancellaLayer(FolderOut, LayerName, "SHP")
            End If
            ' The temporary feature class and table from an earlier run are removed, so the
            ' exports below do not meet them.
            If VerificaEsistenzaFeatureClass("MDB", "FC", PathEnvSet, Temp_Join_MDBburntAreaCorine, Temp_BurntAreas_History, "", "", "", "", "", "") Then
                CancellaMDBlayer(PathEnvSet, Temp_Join_MDBburntAreaCorine, Temp_BurntAreas_History)
            End If

            If VerificaEsistenzaFeatureClass("MDB", "TB", PathEnvSet, Temp_Join_MDBburntAreaCorine, Temp_Stats_CORINE_NAT2K_History, "", "", "", "", "", "") Then
                CancellaMDBlayer(PathEnvSet, Temp_Join_MDBburntAreaCorine, Temp_Stats_CORINE_NAT2K_History)
            End If


            ' The feature export's source is the burnt-areas history layer, reached through a
            ' saved ArcGIS database connection.
            InpTable = "Database Connections\Connection to firedb.example.sde\RDAPRD.rob_BurntAreas_History"

            ' DestDB is the temporary personal geodatabase. The burnt areas are copied into it
            ' without a field mapping or filter, and errors are logged under code 31.
            DestDB = PathEnvSet & "\" & Temp_Join_MDBburntAreaCorine
            'Create the temp MDBlayer
            If Not ExportFeature(InpTable _
                                 , "" _
                                 , Temp_BurntAreas_History _
                                 , DestDB _
                                 , "" _
                                 , 31 _
                                 , Nothing _
                                 ) Then
                MsgBox("error exporting feature", MsgBoxStyle.Critical, "EFFIS")
                WriteLog("31", "ERR", "error exporting feature")
                CreaShpVegRegrow = False
                Exit Function
            End If

            ' The land-cover and protected-area statistics table is copied beside the features
            ' with Table to Table. It runs without a list box and without adding the output to the
            ' map.
            in_table2 = "Database Connections\Connection to firedb.example.sde\RDAPRD.rob_Stats_CORINE_NAT2K_History"
            'Create the temp MDBTable
            If Not ExecTable2Table("ARCMAP" _
                                   , in_table2 _
                                   , DestDB _
                                   , Temp_Stats_CORINE_NAT2K_History _
                                   , "" _
                                   , Nothing _
                                   , "31" _
                                   , False _
                                   ) Then
                MsgBox("error exporting table", MsgBoxStyle.Critical, "EFFIS")
                WriteLog("31", "ERR", "error exporting table")
                CreaShpVegRegrow = False
                Exit Function
            End If


            Conn = New ADODB.Connection
            rs = New ADODB.Recordset

            ' The temporary database is opened through ADO with a client-side cursor and
            ' optimistic locking, so statistics rows can be edited and saved one at a time.
            ApriConnessione(Conn, PathEnvSet & "\" & Temp_Join_MDBburntAreaCorine, ADODB.CursorLocationEnum.adUseClient, ADODB.ConnectModeEnum.adModeShareDenyNone)
            With rs
                .ActiveConnection = Conn
                .LockType = LockTypeEnum.adLockOptimistic
            End With
            ' The table name is a literal here, so it must match the name that the Table to Table
            ' step above gives its output.
            rs.Open("SELECT * FROM Stats_CORINE_NAT2K_History;")

            ' Testing both EOF and BOF skips the loop when the table is empty.
            If Not rs.EOF And Not rs.BOF Then
                Do While rs.EOF = False

                    ' Each class column holds a percentage of the burnt area and is rewritten as
                    ' hectares: value times TOTAREABURNT_HA over 100, so 25 on a 40 ha fire
                    ' becomes 10. A null percentage is stored as 0.
                    If IsDBNull(rs.Fields("OTHERNATURALLAND").Value) = False Then
                        PcntValue = rs.Fields("OTHERNATURALLAND").Value
                        rs.Fields("OTHERNATURALLAND").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("OTHERNATURALLAND").Value = 0
                    End If


                    If IsDBNull(rs.Fields("AGRICULTURE").Value) = False Then
                        PcntValue = rs.Fields("AGRICULTURE").Value
                        rs.Fields("AGRICULTURE").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("AGRICULTURE").Value = 0
                    End If


                    If IsDBNull(rs.Fields("ARTIFICIALSURFACE").Value) = False Then
                        PcntValue = rs.Fields("ARTIFICIALSURFACE").Value
                        rs.Fields("ARTIFICIALSURFACE").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("ARTIFICIALSURFACE").Value = 0
                    End If


                    If IsDBNull(rs.Fields("OTHERLANDCOVER").Value) = False Then
                        PcntValue = rs.Fields("OTHERLANDCOVER").Value
                        rs.Fields("OTHERLANDCOVER").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("OTHERLANDCOVER").Value = 0
                    End If


                    If IsDBNull(rs.Fields("BROADLEAVEDFOREST").Value) = False Then
                        PcntValue = rs.Fields("BROADLEAVEDFOREST").Value
                        rs.Fields("BROADLEAVEDFOREST").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("BROADLEAVEDFOREST").Value = 0
                    End If


                    If IsDBNull(rs.Fields("CONIFEROUSFOREST").Value) = False Then
                        PcntValue = rs.Fields("CONIFEROUSFOREST").Value
                        rs.Fields("CONIFEROUSFOREST").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("CONIFEROUSFOREST").Value = 0
                    End If


                    If IsDBNull(rs.Fields("MIXEDFOREST").Value) = False Then
                        PcntValue = rs.Fields("MIXEDFOREST").Value
                        rs.Fields("MIXEDFOREST").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("MIXEDFOREST").Value = 0
                    End If


                    If IsDBNull(rs.Fields("SCLEROPHYLLOUSVEGET").Value) = False Then
                        PcntValue = rs.Fields("SCLEROPHYLLOUSVEGET").Value
                        rs.Fields("SCLEROPHYLLOUSVEGET").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("SCLEROPHYLLOUSVEGET").Value = 0
                    End If


                    If IsDBNull(rs.Fields("TRANSITIONALVEGET").Value) = False Then
                        PcntValue = rs.Fields("TRANSITIONALVEGET").Value
                        rs.Fields("TRANSITIONALVEGET").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("TRANSITIONALVEGET").Value = 0
                    End If


                    ' PERCAREANAT2K is converted with the same rule, so after this loop every
                    ' listed column holds an area instead of a percentage.
                    If IsDBNull(rs.Fields("PERCAREANAT2K").Value) = False Then
                        PcntValue = rs.Fields("PERCAREANAT2K").Value
                        rs.Fields("PERCAREANAT2K").Value = PcntValue * rs.Fields("TOTAREABURNT_HA").Value / 100
                    Else
                        rs.Fields("PERCAREANAT2K").Value = 0
                    End If

                    ' Update saves the converted row explicitly before the cursor moves to the
                    ' next one.
                    rs.Update()

                    rs.MoveNext()
                Loop

            End If

            rs.Close()
            Conn.Close()

            ' Full paths inside the personal geodatabase name the feature class and the table for
            ' Join Field. That tool adds the statistics columns to the features, matching ID to
            ' ID.
            TableName1 = PathEnvSet & "\" & Temp_Join_MDBburntAreaCorine & "\" & Temp_BurntAreas_History
            TableName2 = PathEnvSet & "\" & Temp_Join_MDBburntAreaCorine & "\" & Temp_Stats_CORINE_NAT2K_History
            If Not JoinField(TableName1 _
                             , "ID" _
                             , TableName2 _
                             , "ID") Then
                MsgBox("error joining table", MsgBoxStyle.Critical, "EFFIS")
                WriteLog("31", "ERR", "error joining table")
                CreaShpVegRegrow = False
                Exit Function
            End If


            ' The joined feature class is opened as a layer only so that its fields can be read
            ' for the mapping.
            pWorkspaceFactory = New AccessWorkspaceFactory
            pWorkspace = pWorkspaceFactory.OpenFromFile(PathEnvSet & "\" & Temp_Join_MDBburntAreaCorine, 0)
            pFeatureWorkspace = TryCast(pWorkspace, IFeatureWorkspace)

            If Not pFeatureWorkspace Is Nothing Then
                pLayer = New FeatureLayer
                pLayer.FeatureClass = pFeatureWorkspace.OpenFeatureClass(Temp_BurntAreas_History)
                ' The mapping comes from the Export_Field_Mapping rows whose ExportType is the
                ' literal text VRshapeFileName. An empty result means no row matched a field, and
                ' the routine leaves without exporting.
                MappedFCfromFldMap = GetFielddMapping(pLayer, Nothing, "", "VRshapeFileName")
                If MappedFCfromFldMap = "" Then
                    MsgBox("Fields Mapping incomplete - Export interrupted", MsgBoxStyle.Exclamation, "EFFIS")
                    Exit Function
                End If
                InpTable = PathEnvSet & "\" & Temp_Join_MDBburntAreaCorine & "\" & Temp_BurntAreas_History
                ' This export writes ShapeFileNameOut into FolderOut, with fields chosen and
                ' renamed by the mapping.
                If Not ExportFeature(InpTable _
                                     , MappedFCfromFldMap _
                                     , ShapeFileNameOut _
                                     , FolderOut _
                                     , "" _
                                     , 31 _
                                     , Nothing _
                                     ) Then
                    MsgBox("error exporting feature", MsgBoxStyle.Critical, "EFFIS")
                    WriteLog("31", "ERR", "error exporting feature")
                    CreaShpVegRegrow = False
                    Exit Function
                End If
            End If


            ' An integer OBJECTID field is added to the new shapefile and then filled from ID by
            ' Calculate Field, where the bracketed [ID] names the source field.
            Campo = "OBJECTID"
            If Not AddField2VectorLayer(Nothing _
                                            , "SHAPE" _
                                            , FolderOut _
                                            , "" _
                                            , ShapeFileNameOut _
                                            , Campo _
                                            , esriFieldType.esriFieldTypeInteger _
                                            , 0 _
                                            , 31 _
                                            , Nothing) Then
                MsgBox("error adding field 'objectid'", MsgBoxStyle.Critical, "EFFIS")
                CreaShpVegRegrow = False
                Exit Function
            End If

            If Not ComputeFieldValue(FolderOut & "\" & ShapeFileNameOut _
                                     , Campo _
                                     , "[ID]" _
                                     , 31 _
                                     , Nothing _
                                     ) Then
                MsgBox("error calculating field 'objectid'", MsgBoxStyle.Critical, "EFFIS")
                CreaShpVegRegrow = False
                Exit Function
            End If

            ' The cursor is reset only here, after every step has succeeded.
            System.Windows.Forms.Cursor.Current = Cursors.Default

            MsgBox("Shape File created", MsgBoxStyle.Information, "EFFIS")
        Catch ex As Exception
            MsgBox(ex.Message)
            WriteLog("31", "ERR", ex.Message)
            CreaShpVegRegrow = False
        End Try
    End Function
    ''' <summary>
    ''' Tells whether a dataset named NomeLayer exists, opening the workspace that TipoDB names. MDB
    ''' uses Path\Repository and looks for a feature class with TipoLayer FC or a table with TB. SHP
    ''' uses the folder Path, GDB uses Path\Repository, and SDE builds its connection from the
    ''' server, instance, database, user, password and version arguments. An unknown TipoDB, an MDB
    ''' call with another TipoLayer, or an error shown in a message box leaves the result at its
    ''' default False.
    ''' </summary>
    Function VerificaEsistenzaFeatureClass(ByVal TipoDB As String _
                                           , ByVal TipoLayer As String _
                                           , ByVal Path As String _
                                           , ByVal Repository As String _
                                           , ByVal NomeLayer As String _
                                           , ByVal Server As String _
                                           , ByVal Instance As String _
                                           , ByVal database As String _
                                           , ByVal Username As String _
                                           , ByVal Password As String _
                                           , ByVal Version As String _
                                           ) As Boolean
        Dim Workspace As IWorkspace2
        Dim PropSet As PropertySet
        Dim WorkspaceFactory As IWorkspaceFactory2
        Dim FeatureWorkspace As IFeatureWorkspace
        Dim Workspace2 As IWorkspace2
        Dim Workspace2Factory As IWorkspaceFactory2


        Try
            Select Case TipoDB
                Case "MDB"
                    WorkspaceFactory = New AccessWorkspaceFactory
                    Workspace = WorkspaceFactory.OpenFromFile(Path & "\" & Repository, 0)
                    If TipoLayer = "FC" Then
                        If Workspace.NameExists(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass, NomeLayer) Then
                            VerificaEsistenzaFeatureClass = True
                        Else
                            VerificaEsistenzaFeatureClass = False
                        End If
                    End If
                    If TipoLayer = "TB" Then
                        If Workspace.NameExists(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable, NomeLayer) Then
                            VerificaEsistenzaFeatureClass = True
                        Else
                            VerificaEsistenzaFeatureClass = False
                        End If
                    End If
                Case "SHP"
                    WorkspaceFactory = New ShapefileWorkspaceFactory
                    Workspace = WorkspaceFactory.OpenFromFile(Path, 0)
                    If Workspace.NameExists(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass, NomeLayer) Then
                        VerificaEsistenzaFeatureClass = True
                    Else
                        VerificaEsistenzaFeatureClass = False
                    End If
                Case "GDB"
                    Workspace2Factory = New FileGDBWorkspaceFactory
                    Workspace2 = Workspace2Factory.OpenFromFile(Path & "\" & Repository, 0)
                    If Workspace2.NameExists(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass, NomeLayer) Then
                        VerificaEsistenzaFeatureClass = True
                    Else
                        VerificaEsistenzaFeatureClass = False
                    End If
                Case "SDE"
                    ' Only this SDE branch reads the connection arguments; the file-based branches
                    ' ignore them.
                    PropSet = New PropertySet
                    PropSet.SetProperty("SERVER", Server)
                    PropSet.SetProperty("INSTANCE", Instance)
                    PropSet.SetProperty("DATABASE", database)
                    PropSet.SetProperty("USER", Username)
                    PropSet.SetProperty("PASSWORD", Password)
                    PropSet.SetProperty("VERSION", Version)
                    WorkspaceFactory = New SdeWorkspaceFactory
                    Workspace = WorkspaceFactory.Open(PropSet, 0)
                    If Workspace.NameExists(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass, NomeLayer) Then
                        VerificaEsistenzaFeatureClass = True
                    Else
                        VerificaEsistenzaFeatureClass = False
                    End If
            End Select


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the files that make up one dataset in cartella, chosen by TipoLayer; any other
    ''' TipoLayer value deletes nothing. An error, such as a missing folder or a locked file, stops
    ''' the scan and is shown in a message box.
    ''' </summary>
    Public Sub CancellaLayer(ByVal cartella As String, ByVal FileNameSineExt As String, ByVal TipoLayer As String)
        Try
            Dim Dir As New System.IO.DirectoryInfo(cartella) ' creo nuovo "DirectoryInfo" nella variabile con nome cartella
            Dim File As System.IO.FileInfo 'creo una variabile chiamata "file" di tipo "FileInfo"  
            For Each File In Dir.GetFiles
                Select Case TipoLayer
                    Case "SHP"
                        ' SHP: the name before the last dot must equal FileNameSineExt, which
                        ' covers every single-extension file of the shapefile. The .shp.xml file
                        ' has a dotted base, so it is matched by its full name instead. Names
                        ' without a dot are skipped so that Substring is never given -1.
                        If File.Name.LastIndexOf(".") <> -1 Then
                            If File.Name.Substring(0, File.Name.LastIndexOf(".")) = FileNameSineExt _
                                Or File.Name = FileNameSineExt & ".shp.xml" Then File.Delete()
                        End If
                    Case "TIF"
                        ' TIF: each file name examined is appended to aaa.txt in the temporary
                        ' folder. The raster and its companion files are then matched, ignoring
                        ' case, against the fixed list of extensions below.
                        ScriviTestoGenerico(Path.Combine(Path.GetTempPath(), "aaa.txt"), File.Name.ToString, True)
                        If UCase(File.Name) = UCase(FileNameSineExt & ".tif") _
                                Or UCase(File.Name) = UCase(FileNameSineExt & ".tiff") _
                                Or UCase(File.Name) = UCase(FileNameSineExt & ".tfw") _
                                Or UCase(File.Name) = UCase(FileNameSineExt & ".aux") _
                                Or UCase(File.Name) = UCase(FileNameSineExt & ".xml") _
                                Or UCase(File.Name) = UCase(FileNameSineExt & ".rrd") _
                                Or UCase(File.Name) = UCase(FileNameSineExt & ".tif.xml") _
                                Or UCase(File.Name) = UCase(FileNameSineExt & ".vat.dbf") Then File.Delete()
                    Case "IMG"
                        ' IMG: the same name trace is written, and the .img, .rrd and .img.aux.xml
                        ' files are removed.
                        ScriviTestoGenerico(Path.Combine(Path.GetTempPath(), "aaa.txt"), File.Name.ToString, True)
                        If UCase(File.Name) = UCase(FileNameSineExt & ".img") _
                                Or UCase(File.Name) = UCase(FileNameSineExt & ".rrd") _
                                Or UCase(File.Name) = UCase(FileNameSineExt & ".img.aux.xml") Then File.Delete()
                    ' Empty type: any file whose name, minus its last extension, equals
                    ' FileNameSineExt is deleted.
                    Case ""
                        If Path.GetFileNameWithoutExtension(File.Name) = FileNameSineExt Then File.Delete()
                End Select
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "EFFIS")
        End Try
    End Sub
    ''' <summary>
    ''' Behaves the same as WriteGenericText: it writes one line, either appended or replacing the
    ''' file.
    ''' </summary>
    Sub ScriviTestoGenerico(ByVal Path_FileName As String, ByVal Message As String, ByVal Append As Boolean)
        Dim LOG As StreamWriter
        LOG = New StreamWriter(Path_FileName, Append)
        LOG.WriteLine(Message)
        LOG.Close()
    End Sub
    ''' <summary>
    ''' Removes cartella\DBname\LayerName with the Delete tool, which takes a feature class or a
    ''' table inside a geodatabase. A failed run or an error is only shown in a message box: nothing
    ''' is logged and the caller gets no result.
    ''' </summary>
    Public Sub CancellaMDBlayer(ByVal cartella As String, ByVal DBname As String, ByVal LayerName As String)
        Dim plMsg As System.Object
        Dim GP As Geoprocessor
        Dim i As Integer
        Dim del As DataManagementTools.Delete

        Try
            GP = New Geoprocessor
            del = New DataManagementTools.Delete
            del.in_data = cartella & "\" & DBname & "\" & LayerName
            plMsg = GP.Execute(del, Nothing)
            For i = 0 To GP.MessageCount - 1
            Next
            If plMsg Is Nothing Then
                MsgBox("Error Deleting GeoDB layer' - Process interrupted", MsgBoxStyle.Critical, "EFFIS")
            End If
            Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "EFFIS")
        End Try
    End Sub
    ''' <summary>
    ''' Runs Calculate Field to set AttributName on every row of InpTable from Espressione. Tool
    ''' messages go to LstBox when one is given. A Nothing result or an exception shows a message
    ''' box, logs under LogNB and returns False. The outer Finally adds a dashed separator to the
    ''' list box on every path, including the early exit.
    ''' </summary>
    Function ComputeFieldValue(ByVal InpTable As String _
                               , ByVal AttributName As String _
                               , ByVal Espressione As String _
                               , ByVal LogNB As Byte _
                               , ByVal LstBox As Object) As Boolean

        Try

            Dim cf As DataManagementTools.CalculateField
            Dim gp As Geoprocessor
            Dim msg
            Dim i As Integer

            Try
                ComputeFieldValue = True
                gp = New Geoprocessor
                ' AddOutputsToMap False stops the tool from adding the edited table to the open
                ' map.
                gp.AddOutputsToMap = False
                cf = New DataManagementTools.CalculateField()
                cf.in_table = InpTable
                cf.field = AttributName
                cf.expression = Espressione
                msg = gp.Execute(cf, Nothing)
                For i = 0 To gp.MessageCount - 1
                    If Not LstBox Is Nothing Then scrivilistbox(gp.GetMessage(i), LstBox, "MSG")
                Next
                If msg Is Nothing Then
                    MsgBox("Error during 'Compute Field Value' - Process interrupted", MsgBoxStyle.Critical, "EFFIS")
                    WriteLog(LogNB, "ERR", "Error during 'Compute Field Value' - Process interrupted")
                    If Not LstBox Is Nothing Then scrivilistbox("Error during 'Compute Field Value' - Process interrupted", LstBox, "ERR")
                    ComputeFieldValue = False
                    Exit Function
                End If


            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "EFFIS")
                If Not LstBox Is Nothing Then scrivilistbox(ex.Message, LstBox, "ERR")
                WriteLog(LogNB, "ERR", ex.Message)
                ComputeFieldValue = False
            End Try

        Finally
            If Not LstBox Is Nothing Then scrivilistbox("-----", LstBox, "MSG")
        End Try
    End Function

    ''' <summary>
    ''' Appends Testo to a list-box-like control passed as Object, so the calls are resolved at run
    ''' time and need ForeColor, Items, SelectedIndex and Refresh members. ForeColor applies to the
    ''' whole control, so every line takes the colour of the latest message: red for ERR, dark blue
    ''' for MSG, unchanged otherwise. Selecting the new last item scrolls it into view, and Refresh
    ''' repaints the control during long runs.
    ''' </summary>
    Sub scrivilistbox(ByVal Testo As String, ByVal ListBoxUsed As Object, ByVal TypeMessage As String)
        If TypeMessage = "ERR" Then ListBoxUsed.ForeColor = System.Drawing.Color.Red
        If TypeMessage = "MSG" Then ListBoxUsed.ForeColor = System.Drawing.Color.DarkBlue
        ListBoxUsed.Items.Add(Testo)
        ListBoxUsed.SelectedIndex = ListBoxUsed.Items.Count - 1
        ListBoxUsed.Refresh()
    End Sub
    ''' <summary>
    ''' Copies the rows of InpDatset into a new table OutName under TargetPath with the Table to
    ''' Table tool, overwriting any existing table. List box output happens only when DoveEseguito
    ''' is ARCMAP and Lstbx is given. The error message box appears only when Lstbx is given, while
    ''' the log entry is always written. Mapping is passed to the tool even when empty.
    ''' </summary>
    Function ExecTable2Table(ByVal DoveEseguito As String _
                           , ByVal InpDatset As String _
                           , ByVal TargetPath As String _
                           , ByVal OutName As String _
                           , ByVal Mapping As String _
                           , ByVal Lstbx As Object _
                           , ByVal Lognb As String _
                           , ByVal AddOutputsToMap As Boolean) As Boolean

        Dim results As Object
        Dim i As Integer
        Try
            If DoveEseguito = "ARCMAP" Then If Not Lstbx Is Nothing Then scrivilistbox("...Table to Table...", Lstbx, "MSG")
            ExecTable2Table = True
            Dim gp As New Geoprocessor
            Dim TableToTable As New ConversionTools.TableToTable

            TableToTable.in_rows = InpDatset
            TableToTable.out_path = TargetPath
            TableToTable.out_name = OutName
            TableToTable.field_mapping = Mapping
            ' AddOutputsToMap decides whether the new table appears in the current map.
            If AddOutputsToMap Then
                gp.AddOutputsToMap = True
            Else
                gp.AddOutputsToMap = False
            End If
            gp.OverwriteOutput = True
            results = gp.Execute(TableToTable, Nothing)

            For i = 0 To gp.MessageCount - 1
                If DoveEseguito = "ARCMAP" Then If Not Lstbx Is Nothing Then scrivilistbox(gp.GetMessage(i), Lstbx, "MSG")
            Next

            ' Only a Nothing result counts as failure. Warnings among the relayed messages leave
            ' the result True.
            If results Is Nothing Then
                If Not Lstbx Is Nothing Then
                    If DoveEseguito = "ARCMAP" Then scrivilistbox("Error during Table2Table-Process interrupted", Lstbx, "ERR")
                    MsgBox("Error during Table2Table-Process interrupted", MsgBoxStyle.Critical, "EFFIS")
                End If
                WriteLog(Lognb, "ERR", "Error during Table2Table-Process interrupted")
                ExecTable2Table = False
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "EFFIS")
            WriteLog(Lognb, "ERR", ex.Message)
            ExecTable2Table = False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Copies In_Feature into Out_Path as Out_Name with Feature Class to Feature Class, overwriting
    ''' any existing output and not adding it to the map. An empty FieldsMapping or WhereClause is
    ''' left unset, so the tool keeps all fields and all rows.
    ''' </summary>
    Function ExportFeature(ByVal In_Feature As String _
                           , ByVal FieldsMapping As String _
                           , ByVal Out_Name As String _
                           , ByVal Out_Path As String _
                           , ByVal WhereClause As String _
                           , ByVal LogCode As Byte _
                           , ByVal LstBox As Object) As Boolean
        Dim gp As New Geoprocessor
        gp.AddOutputsToMap = False
        gp.OverwriteOutput = True

        Try
            ExportFeature = True
            Dim i As Integer
            Dim FeatureClassToFeatureClass As New ConversionTools.FeatureClassToFeatureClass
            FeatureClassToFeatureClass.in_features = In_Feature
            If FieldsMapping <> "" Then FeatureClassToFeatureClass.field_mapping = FieldsMapping
            If WhereClause <> "" Then FeatureClassToFeatureClass.where_clause = WhereClause
            FeatureClassToFeatureClass.out_name = Out_Name
            FeatureClassToFeatureClass.out_path = Out_Path
            Dim results As Object = gp.Execute(FeatureClassToFeatureClass, Nothing)

            For i = 0 To gp.MessageCount - 1
                If Not LstBox Is Nothing Then scrivilistbox(gp.GetMessage(i), LstBox, "MSG")
            Next
            If results Is Nothing Then
                ' The message names only the text after the last backslash, so a path ending in
                ' a.mdb\Burnt reports Burnt. With no backslash, LastIndexOf gives -1 and the whole
                ' string is used.
                If Not LstBox Is Nothing Then scrivilistbox("Error Exporting " & In_Feature.Substring(In_Feature.LastIndexOf("\") + 1, In_Feature.Length - In_Feature.LastIndexOf("\") - 1) & " for the Effis Web Site. Process interrupted", LstBox, "ERR")
                MsgBox("Error Exporting " & In_Feature.Substring(In_Feature.LastIndexOf("\") + 1, In_Feature.Length - In_Feature.LastIndexOf("\") - 1) & " for the Effis Web Site. Process interrupted", MsgBoxStyle.Critical, "EFFIS")
                WriteLog(LogCode, "ERR", "Error Exporting " & In_Feature.Substring(In_Feature.LastIndexOf("\") + 1, In_Feature.Length - In_Feature.LastIndexOf("\") - 1) & " for the Effis Web Site. Process interrupted")
                ExportFeature = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "EFFIS")
            WriteLog("8", "ERR", ex.Message)
            ExportFeature = False
        Finally
            gp.OverwriteOutput = False
            gp.AddOutputsToMap = True
        End Try
    End Function
    ''' <summary>
    ''' Runs the Join Field tool, which adds the columns of join_table to in_data where in_field
    ''' equals join_field, changing in_data in place. No field list is set, so the tool's default
    ''' applies. A failure is shown in a message box and returns False, without logging.
    ''' </summary>
    Function JoinField(ByVal in_data As String _
                           , ByVal in_field As String _
                           , ByVal join_table As String _
                           , ByVal join_field As String) As Boolean


        Try
            JoinField = True
            Dim gp As New Geoprocessor
            Dim JoinFieldTool As New DataManagementTools.JoinField
            JoinFieldTool.in_data = in_data
            JoinFieldTool.in_field = in_field
            JoinFieldTool.join_table = join_table
            JoinFieldTool.join_field = join_field
            Dim results As Object = gp.Execute(JoinFieldTool, Nothing)

            If results Is Nothing Then
                MsgBox("Error Joining fields- Process interrupted", MsgBoxStyle.Critical, "EFFIS")
                JoinField = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            JoinField = False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Opens an ADO connection to an Access database file, using the provider held in
    ''' AccessDBProvider and a 15-second connection timeout. The caller creates the Connection and
    ''' must close it. Recordsets opened on it inherit the cursor location set here. Mode has to be
    ''' set before Open because ADO allows changing it only while the connection is closed.
    ''' </summary>
    Sub ApriConnessione(ByVal Connessione As ADODB.Connection, ByVal DataSource As String, ByVal CursorLocation As ADODB.CursorLocationEnum, ByVal Mode As ADODB.ConnectModeEnum)

        With Connessione
            ' Impostazione delle proprietà della connessione.
            .ConnectionString = "Provider = " & AccessDBProvider &
                                    ";Data source = " & DataSource
            .ConnectionTimeout = 15
            ' Impostazione del tipo di cursore.
            .CursorLocation = CursorLocation
            ' Imposto il livello di lock del DB.
            .Mode = Mode
            ' Apro il DB.
            .Open()
        End With

    End Sub
    ''' <summary>
    ''' Builds field-mapping text for the export tools from the Export_Field_Mapping table in the
    ''' environment database. It reads the rows of the given ExportType in Order. When a row's
    ''' Layer_Table equals the layer's alias name, it finds the layer field named by Field_Name_Inp.
    ''' When a joined table is supplied, it also finds the matching field of that table. Each match
    ''' adds an entry renaming the field to Field_Name_out, and the text built so far is returned
    ''' even after an error.
    ''' </summary>
    Function GetFielddMapping(ByRef Layer As ESRI.ArcGIS.Carto.IFeatureLayer _
                              , ByVal TableJoined As ITable _
                              , ByVal NomeTableJoined As String _
                              , ByVal ExportType As String) As String
        Dim Conn As ADODB.Connection
        Dim StrSQL As String
        Dim SingleRecordset As ADODB.Recordset
        Dim FieldMapping As String
        Conn = New ADODB.Connection
        SingleRecordset = New ADODB.Recordset
        FieldMapping = ""
        Try

            ApriConnessione(Conn, PathEnvSet & "\" & EnvDBName, ADODB.CursorLocationEnum.adUseClient, ADODB.ConnectModeEnum.adModeShareDenyNone)

            With SingleRecordset
                .ActiveConnection = Conn
                .LockType = LockTypeEnum.adLockOptimistic

            End With

            StrSQL = ""
            StrSQL = StrSQL & "SELECT Export_Field_Mapping.* FROM Export_Field_Mapping"
            ' Apostrophes in ExportType are doubled so the value stays a single quoted literal.
            StrSQL = StrSQL & " WHERE (((Export_Field_Mapping.ExportType)='" & Replace(ExportType, "'", "''") & "'))"
            StrSQL = StrSQL & " ORDER BY Export_Field_Mapping.Order;"
            SingleRecordset.Open(StrSQL)

            Dim i As Integer
            Dim posizione As String
            Dim posizioneJoin As String
            Dim LimiteSup As Integer
            Dim CampoOUT As ESRI.ArcGIS.Geodatabase.IFields
            Dim IfCampoOUT As ESRI.ArcGIS.Geodatabase.IField
            Dim CampoJOIN As ESRI.ArcGIS.Geodatabase.IFields
            Dim IfCampoJOIN As ESRI.ArcGIS.Geodatabase.IField

            Do While SingleRecordset.EOF = False
                ' Rows are tied to the layer through its alias name, not its dataset name.
                If SingleRecordset("Layer_Table").Value = Layer.FeatureClass.AliasName Then
                    CampoOUT = Layer.FeatureClass.Fields
                    i = 0
                    posizione = "c:\VegReg\BurntAreas.mdb\BurntAreas"
                    For i = 0 To CampoOUT.FieldCount - 1
                        IfCampoOUT = CampoOUT.Field(i)
                        ' Geometry and blob fields are never mapped. The name comparison ignores
                        ' case, so Field_Name_Inp may be written in any case.
                        If IfCampoOUT.Type <> esriFieldType.esriFieldTypeGeometry And IfCampoOUT.Type <> esriFieldType.esriFieldTypeBlob Then
                            If UCase(IfCampoOUT.Name) = UCase(SingleRecordset("Field_Name_Inp").Value) Then
                                ' With a joined table the source field is qualified as
                                ' Layer_Table.field; otherwise the bare name is used. Each entry
                                ' holds the output name, the input name, the type text from
                                ' GetFieldType and the scale and precision figures. It continues
                                ' with the First merge rule, a source path and field, and -1,-1,
                                ' then ends with a semicolon.
                                If Not NomeTableJoined = "" And Not TableJoined Is Nothing Then
                                    FieldMapping = FieldMapping & SingleRecordset("Field_Name_out").Value & " " & IfCampoOUT.Name & " " & GetFieldType(IfCampoOUT.Type, IfCampoOUT.Length) & " " & IfCampoOUT.Scale.ToString & " " & IfCampoOUT.Precision.ToString & " ,First,#," & posizione & "," & SingleRecordset("Layer_Table").Value & "." & IfCampoOUT.Name & ",-1,-1;"
                                Else
                                    FieldMapping = FieldMapping & SingleRecordset("Field_Name_out").Value & " " & IfCampoOUT.Name & " " & GetFieldType(IfCampoOUT.Type, IfCampoOUT.Length) & " " & IfCampoOUT.Precision & " " & IfCampoOUT.Scale.ToString & " ,First,#," & posizione & "," & IfCampoOUT.Name & ",-1,-1;"
                                End If
                            End If
                        End If
                    Next
                End If
                ' Joined-table fields are matched by exact name, without the case folding or the
                ' geometry and blob filter used for layer fields.
                If Not NomeTableJoined = "" And Not TableJoined Is Nothing Then
                    If SingleRecordset("Layer_Table").Value = NomeTableJoined Then
                        CampoJOIN = TableJoined.Fields
                        i = 0
                        posizioneJoin = "c:\VegReg\BurntAreas.mdb\BurntAreas"
                        For i = 0 To CampoJOIN.FieldCount - 1
                            IfCampoJOIN = CampoJOIN.Field(i)
                            If IfCampoJOIN.Name = SingleRecordset("Field_Name_Inp").Value Then
                                FieldMapping = FieldMapping & SingleRecordset("Field_Name_out").Value & " " & IfCampoJOIN.Name & " " & GetFieldType(IfCampoJOIN.Type, IfCampoJOIN.Length) & " " & IfCampoJOIN.Scale & " " & IfCampoJOIN.Precision.ToString & " ,First,#," & posizioneJoin & "," & SingleRecordset("Layer_Table").Value & "." & IfCampoJOIN.Name & ",-1,-1;"
                            End If
                        Next
                    End If
                End If
                SingleRecordset.MoveNext()
            Loop
            SingleRecordset.Close()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "EFFIS")
            WriteLog("8", "ERR", ex.Message)
        Finally
            ' Assigning the result in Finally returns the text built so far on both paths. The
            ' connection is closed only if it actually opened.
            GetFielddMapping = FieldMapping
            If Conn.State = ADODB.ObjectStateEnum.adStateOpen Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the part of a field-map entry that describes a field's type: three true/false flags,
    ''' a length and a type name. Only text fields use FieldLenght, so a 50-character string gives
    ''' true false false 50 Text. Date, double, long, float and short use fixed lengths, and any
    ''' other type gives an empty string.
    ''' </summary>
    Function GetFieldType(ByVal FieldType As ESRI.ArcGIS.Geodatabase.esriFieldType _
                              , ByVal FieldLenght As Short) As String
        Select Case FieldType
            Case esriFieldType.esriFieldTypeDate
                GetFieldType = "true true false 0 Date"
            Case esriFieldType.esriFieldTypeDouble
                GetFieldType = "false true true 8 Double"
            Case esriFieldType.esriFieldTypeInteger
                GetFieldType = "true true false 4 Long"
            Case esriFieldType.esriFieldTypeSingle
                GetFieldType = "true true false 4 Float"
            Case esriFieldType.esriFieldTypeString
                GetFieldType = "true false false " & CStr(FieldLenght) & " Text"
            Case esriFieldType.esriFieldTypeSmallInteger
                GetFieldType = "true true false 2 Short"
            Case Else
                GetFieldType = ""
        End Select
    End Function
End Module
