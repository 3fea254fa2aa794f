Public Class CountTests
    ' The sample project has 2 walls, a straight and a curved beam, a brace and 2 columns.
    <Fact>
    Public Sub CountsWallsBeamsAndBracesButNotColumns()
        Dim screen As New StringWriter, console As TextWriter = System.Console.Out
        System.Console.SetOut(screen)
        Dim result As Result = RevitHost.Run(AddIn, "Count Walls and Braces", RevitHost.SampleProject())
        System.Console.SetOut(console)
        Assert.Equal(Result.Succeeded, result)
        Assert.Contains("Count Walls: Walls: 2", screen.ToString())
        Assert.Contains("Beams: 2, Braces: 1", screen.ToString())
    End Sub
End Class
