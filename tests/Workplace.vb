Imports System.IO
Imports System.Reflection
Imports NetTopologySuite.Features

''' <summary>
''' A test's own folders: PathEnvSet with the environment database, the fire database's stand-in
''' under "Database Connections" in the current folder, and an output folder. The message boxes
''' that the code shows are answered by a Windows Forms timer, which keeps their texts and plays
''' the dialog steps when FrmVegReg is on top.
''' </summary>
Public Class Workplace
    Implements IDisposable
    ''' <summary>
    ''' A new GUID is used for each test, so tests never share files.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "VegReg" & Guid.NewGuid().ToString("N"))
    Public ReadOnly OutFolder As String = Path.Combine(Folder, "out")
    ''' <summary>
    ''' This is the path that SdeConnectionFile builds for server "firedb.example", taken relative
    ''' to Folder, which becomes the current directory in New.
    ''' </summary>
    Public ReadOnly FireDb As String = Path.Combine(Folder, "Database Connections", "Connection to firedb.example.sde")
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly DialogSteps As New Queue(Of Action(Of FrmVegReg))
    Public Reply As String = "Yes"
    Private WithEvents Clock As New Timer With {.Interval = 50}
    Private Answered As Form

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(FireDb))
        Directory.CreateDirectory(OutFolder)
        PathEnvSet = Folder
        ' The current directory must be Folder before any code opens the fire database, because
        ' the connection-file path is relative.
        Environment.CurrentDirectory = Folder
        ' EnvSettings.sql and firedb.sql are read from the test assembly's folder.
        RunSql(Path.Combine(Folder, EnvDBName), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EnvSettings.sql")))
        RunSql(FireDb, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "firedb.sql")))
        Clock.Start()
    End Sub

    Public Sub RunSql(ByVal Database As String, ByVal Sql As String)
        Dim Db As New ADODB.Connection With {.ConnectionString = "Data source = " & Database}
        Db.Open()
        Db.Execute(Sql)
        Db.Close()
    End Sub

    Public Function ReadShapefile(ByVal Name As String) As Feature()
        Return NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(Path.Combine(OutFolder, Name))
    End Function

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        If Application.OpenForms.Count = 0 Then Exit Sub
        Dim Top As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        ' Recording the answered box stops its text from being added twice if the same box is
        ' still on top at the next tick.
        If Top.GetType().Name = "MessageBoxForm" And Top IsNot Answered Then
            Answered = Top
            Messages.Add(Top.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Top))
            Dim Buttons = Top.Controls.OfType(Of Button)()
            ' The timer clicks the button whose text equals Reply. If there is no such button, it
            ' clicks the first one.
            If Buttons.Any(Function(b) b.Text = Reply) Then Buttons.First(Function(b) b.Text = Reply).PerformClick() Else Buttons.First().PerformClick()
        ElseIf TypeOf Top Is FrmVegReg And DialogSteps.Count > 0 Then
            Dim NextStep As Action(Of FrmVegReg) = DialogSteps.Dequeue()
            ' The step is posted to the form, so it runs after this tick handler has returned.
            Top.BeginInvoke(Sub() NextStep(Top))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
        ' The current directory is moved out of Folder first, so Folder is not in use when it is
        ' deleted.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Folder, True)
    End Sub
End Class
