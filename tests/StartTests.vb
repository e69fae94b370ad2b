' Runs the program's entry point with console output captured and empty input, and expects only
' the Advanced licence refusal and the close prompt, with no form left open.
Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    <Fact>
    Public Sub MainPrintsTheRefusalAndEndsWithoutTheDialog()
        Dim Output As New StringWriter
        Console.SetOut(Output)
        Console.SetIn(New StringReader(""))
        MainModule.Main()
        ' No line break is expected after the close prompt.
        Assert.Equal("Product Advanced: Not Licensed" & Environment.NewLine & "Press any to close the window...", Output.ToString())
        Assert.Empty(Application.OpenForms)
    End Sub
End Class
