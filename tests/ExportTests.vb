Imports System.IO
Imports Xunit

''' <summary>
''' Each test gets a fresh Workplace, so the databases are rebuilt from the two SQL scripts and
''' every message box is answered by its timer, which records the box texts in Work.Messages in the
''' order they appear.
''' </summary>
Public Class ExportTests
    ''' <summary>
    ''' The test data holds 2024 as the last fire season, and every export in these tests is
    ''' expected to open with this prompt.
    ''' </summary>
    Private Const Question As String = "Last Fire Season found: 2024 - Continue?"

    <Fact>
    Public Sub DialogChecksTheFolderThenExportsAndCloses()
        ' The queued steps run one per timer tick while FrmVegReg is on top. The first step points
        ' at a folder that does not exist, so the dialog must report it and stay open. The second
        ' step keeps the shape name from the first step and runs the export. The third step closes
        ' the dialog.
        Using Work As New Workplace
            Dim Missing As String = Path.Combine(Work.Folder, "missing")
            Work.DialogSteps.Enqueue(Sub(Dialog)
                                         Dialog.TxtFolder.Text = Missing
                                         Dialog.TxtShapeName.Text = "Dialog.shp"
                                         Dialog.BtnCreate.PerformClick()
                                     End Sub)
            Work.DialogSteps.Enqueue(Sub(Dialog)
                                         Dialog.TxtFolder.Text = Work.OutFolder
                                         Dialog.BtnCreate.PerformClick()
                                     End Sub)
            Work.DialogSteps.Enqueue(Sub(Dialog) Dialog.BtnClose.PerformClick())
            ' The call returns only after the third step closes the dialog, so it depends on the
            ' timer to drive the form.
            VegRegrow.CreaSHPvegetationRegrowing()
            Assert.Equal({"Folder not found: " & Missing, Question, "Shape File created"}, Work.Messages)
            ' One feature is expected per row of the seeded burnt-area history, which has three
            ' rows.
            Assert.Equal(3, Work.ReadShapefile("Dialog.shp").Length)
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesTheMappedFieldsInHectares()
        Using Work As New Workplace
            ' The export is called directly here, without the dialog, and its folder and file name
            ' are given as arguments.
            Assert.True(CreaShpVegRegrow(0, Work.OutFolder, "VegRegrow.shp"))
            Assert.Equal({Question, "Shape File created"}, Work.Messages)
            Dim Features = Work.ReadShapefile("VegRegrow.shp")
            Assert.Equal({"ID", "YEARSEASON", "AREA_HA", "OTHNATLAND", "AGRICULT", "ARTIFSURF", "OTHLANDCOV", "BROADLEAF",
                          "CONIFER", "MIXEDFOR", "SCLEROPH", "TRANSVEG", "AREANAT2K", "OBJECTID"}, Features(0).Attributes.GetNames())
            Dim First = Features.Single(Function(f) f.Attributes("ID") = 1)
            ' The land-cover values are expected in hectares of the 80 ha area. For example, 8.0
            ' is 10 % of 80.
            Assert.Equal({80.0, 8.0, 16.0, 32.0}, {First.Attributes("AREA_HA"), First.Attributes("OTHNATLAND"), First.Attributes("AGRICULT"), First.Attributes("AREANAT2K")})
            ' The polygon's area is 800000 m², which is 800000 / 10000 = 80 ha. This matches
            ' AREA_HA above.
            Assert.Equal(800000.0, First.Geometry.Area)
            ' The null percentage of area 2 becomes 0 hectares.
            Assert.Equal(0.0, Features.Single(Function(f) f.Attributes("ID") = 2).Attributes("AGRICULT"))
            ' OBJECTID is expected to carry the same value as ID in every feature.
            Assert.All(Features, Sub(f) Assert.Equal(f.Attributes("ID"), f.Attributes("OBJECTID")))
        End Using
    End Sub

    <Fact>
    Public Sub SecondRunReplacesTheShapefileWithTheSameHectares()
        Using Work As New Workplace
            Assert.True(CreaShpVegRegrow(0, Work.OutFolder, "VegRegrow.shp"))
            ' Removing row 3 between the two runs means only a rewritten file can hold 2 features.
            ' A file that was appended to, or left as it was, would hold more.
            Work.RunSql(Work.FireDb, "DELETE FROM rob_BurntAreas_History WHERE ID = 3")
            Assert.True(CreaShpVegRegrow(0, Work.OutFolder, "VegRegrow.shp"))
            Dim Features = Work.ReadShapefile("VegRegrow.shp")
            Assert.Equal(2, Features.Length)
            ' The unchanged 8.0 shows that the second run does not convert the hectares again.
            Assert.Equal(8.0, Features.Single(Function(f) f.Attributes("ID") = 1).Attributes("OTHNATLAND"))
        End Using
    End Sub

    <Fact>
    Public Sub ExportStopsOnItsErrorPaths()
        ' Each run below adds one more break to the data and leaves the earlier breaks in place. A
        ' cancel or an incomplete mapping returns True, while a failed calculation, a failed
        ' export or an empty history returns False.
        Using Work As New Workplace
            ' With "No" the timer clicks that button instead of "Yes".
            Work.Reply = "No"
            Assert.True(CreaShpVegRegrow(0, Work.OutFolder, "No.shp"))
            Work.Reply = "Yes"
            Work.RunSql(Path.Combine(Work.Folder, EnvDBName), "DELETE FROM Export_Field_Mapping WHERE Field_Name_out = 'ID'")
            ' This run writes to Folder, not OutFolder, so the emptiness check further down does
            ' not cover it.
            Assert.False(CreaShpVegRegrow(0, Work.Folder, "NoId.shp"))
            Work.RunSql(Path.Combine(Work.Folder, EnvDBName), "DELETE FROM Export_Field_Mapping")
            Assert.True(CreaShpVegRegrow(0, Work.OutFolder, "NoMapping.shp"))
            Work.RunSql(Work.FireDb, "DROP TABLE rob_Stats_CORINE_NAT2K_History")
            Assert.False(CreaShpVegRegrow(0, Work.OutFolder, "NoStats.shp"))
            Work.RunSql(Work.FireDb, "DELETE FROM rob_BurntAreas_History")
            Assert.False(CreaShpVegRegrow(0, Work.OutFolder, "NoHistory.shp"))
            ' The final message has no prompt before it, so an empty history is expected to be
            ' reported before the season question is asked.
            Assert.Equal({Question, "Process cancelled",
                          Question, "Error during 'Compute Field Value' - Process interrupted", "error calculating field 'objectid'",
                          Question, "Fields Mapping incomplete - Export interrupted",
                          Question, "error exporting table",
                          "No records found in table RDAPRD.rob_BurntAreas_History"}, Work.Messages)
            Assert.Empty(Directory.GetFiles(Work.OutFolder))
            ' The failed export is also expected to leave an ERR line in the log file in the
            ' environment folder.
            Assert.Contains(";ERR;error exporting table", File.ReadAllText(Path.Combine(Work.Folder, LOGFileName)))
        End Using
    End Sub

    <Fact>
    Public Sub ExistenceCheckOpensTheServerGeodatabase()
        Using Work As New Workplace
            ' The server name leads to the connection file that Workplace seeded, so the check
            ' reads the SQLite copy of the fire database and should raise no message box.
            Assert.True(VerificaEsistenzaFeatureClass("SDE", "FC", "", "", "RDAPRD.rob_BurntAreas_History", "firedb.example", "sde:oracle", "", "rdaprd", "", "SDE.DEFAULT"))
            Assert.Empty(Work.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub RasterLayerDeletionRemovesItsFiles()
        Using Work As New Workplace
            For Each Name In {"Ortho.tif", "Ortho.tfw", "Other.tif"}
                File.WriteAllText(Path.Combine(Work.OutFolder, Name), "")
            Next
            ' Deleting layer "Ortho" of type TIF is expected to remove the image and its .tfw
            ' world file, and to leave the other image in place.
            CancellaLayer(Work.OutFolder, "Ortho", "TIF")
            Assert.Equal({Path.Combine(Work.OutFolder, "Other.tif")}, Directory.GetFiles(Work.OutFolder))
        End Using
    End Sub

    <Fact>
    Public Sub LandCoverSharesAreWrittenUnderADecimalCommaCulture()
        Using Work As New Workplace
            Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Dim Conn As New ADODB.Connection With {.ConnectionString = "Data source = " & Path.Combine(Work.Folder, "Shares.mdb")}
            Conn.Open()
            ' The class shares are 1 of 3 for code 311 and 2 of 3 for code 211, so the expected
            ' percentages are 33.33… and 66.66….
            Conn.Execute("CREATE TABLE Stats (ID INTEGER, CLC INTEGER, AREA DOUBLE); CREATE TABLE Legend_Corine (CODE INTEGER, CLASS VARCHAR(20));" &
                         "CREATE TABLE Shares (ID INTEGER, ClasseAggrCorine VARCHAR(20), Perc DOUBLE);" &
                         "INSERT INTO Stats VALUES (1, 311, 1), (1, 211, 2); INSERT INTO Legend_Corine VALUES (311, 'Forest'), (211, 'Agriculture')")
            ' Under it-IT the decimal separator is a comma. Finally restores the thread's culture
            ' so later tests, which run one at a time, are not affected.
            Try
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
                Assert.True(ComputePercentCorineClass(Conn, "Stats", "CLASS", "Shares", "ID", "AREA", "CLC", "CODE", "31"))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = Culture
            End Try
            Dim Shares As New ADODB.Recordset With {.ActiveConnection = Conn}
            Shares.Open("SELECT Perc FROM Shares ORDER BY Perc")
            ' ORDER BY makes the first row the smaller share, 100/3, which is checked to 9 decimal
            ' places.
            Assert.Equal(100 / 3, Shares("Perc").Value, 9)
            Conn.Close()
        End Using
    End Sub
End Class
