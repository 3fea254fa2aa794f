''' <summary>
''' Runs the add-in's commands against the sample project and checks their results, what they print
''' and the model tables an export produces. Export checks call ExportBehindTheCheck and read back
''' the file it writes. Calls that can raise dialogs go through WithFormsClosed so they return
''' instead of waiting for a click.
''' </summary>
Public Class CommandTests
    ' The sample's 2 columns are not counted.
    <Fact>
    Public Sub CountsWallsBeamsAndBracesButNotColumns()
        ' The current console writer is kept so it can be restored once the command has printed
        ' into the StringWriter.
        Dim screen As New StringWriter, console As TextWriter = System.Console.Out
        System.Console.SetOut(screen)
        Assert.Equal(Result.Succeeded, RevitHost.Run(AddIn, "Count Walls and Braces", RevitHost.SampleProject()))
        System.Console.SetOut(console)
        ' The expected text is the walls line followed directly by the beams-and-braces line; bare
        ' line feeds in the capture are turned into CrLf to match vbCrLf.
        Assert.Contains("Walls: 2" & vbCrLf & "Count Beams and Braces: Beams: 2, Braces: 1", screen.ToString().Replace(vbLf, vbCrLf))
    End Sub

    <Theory>
    <InlineData("Export New Model")>
    <InlineData("Export Update Model")>
    <InlineData("Import Update Revit")>
    Public Sub ModelCommandsStopAtTheLicenceRefusal(command As String)
        ' The log is deleted first, so the later check proves this run created nothing;
        ' File.Delete does not throw when the file is absent.
        Dim log = GetTempPath() & "Sample.EXRlog"
        File.Delete(log)
        Assert.Equal(Result.Failed, WithFormsClosed(Function() RevitHost.Run(AddIn, command, RevitHost.SampleProject())))
        Assert.False(File.Exists(log))
    End Sub

    <Fact>
    Public Sub RefusesAFileThatIsNotAModelAndAnotherRevitVersion()
        ' A temp file holding plain text stands in for a model file.
        Dim file = Path.GetTempFileName(), fileNumber = FreeFile()
        FileOpen(fileNumber, file, OpenMode.Binary)
        FilePut(fileNumber, "not a model")
        ' VB file positions start at 1, so this rewinds to the first byte before OpenAutoDeskModel
        ' reads.
        Seek(fileNumber, 1)
        Assert.False(WithFormsClosed(Function() OpenAutoDeskModel(New S_AutoDeskModel, fileNumber)))
        FileClose(fileNumber)
        ' The application reports version "2018", so CheckMatchingRevitVersion is expected to
        ' return False.
        Dim app As New UIApplication(Nothing, New Autodesk.Revit.ApplicationServices.Application("2018", 0))
        Assert.False(WithFormsClosed(Function() CheckMatchingRevitVersion(New ExternalCommandData(app))))
    End Sub

    ' Loads leave in kips from a kip project and in kN from a kN one.
    <Theory>
    <InlineData(UnitSystem.Imperial, -10, -0.13704)>
    <InlineData(UnitSystem.Metric, -44.48222, -2)>
    Public Sub ExportsEveryTable(units As UnitSystem, pointLoad As Double, lineLoad As Double)
        ' Units are set and a deck floor is added inside a transaction before exporting, so each
        ' case sees its own unit system and a second floor.
        Dim app = RevitHost.SampleProject(), doc = app.ActiveUIDocument.Document, t As New Transaction(doc, "deck")
        SetRevitApplication(app)
        t.Start()
        doc.SetUnits(New Units(units))
        doc.Create.NewFloor(New CurveArray From {Line.CreateBound(New XYZ(0, 0, 0), New XYZ(5, 8, 0))}, FindByName(GetType(FloorType), "Deck 3in"), FindByName(GetType(Level), "Level 1"), True)
        t.Commit()
        Dim model = ExportBehindTheCheck(app, False)
        ' Expected counts in order: levels, grids, lines, arcs, walls, footings.
        Assert.Equal({2, 2, 4, 1, 2, 1}, {model.NumberLevels, model.NumberGrids, model.NumberLines, model.NumberArcs, model.NumberWalls, model.NumberFootings})
        Assert.Equal(10, model.Arcs(0).PM.Y, 6)
        ' The sample's own floor comes first and is not a deck; the added floor comes second.
        Assert.Equal({False, True}, model.Floors.Select(Function(f) f.IsDeck))
        Assert.Equal("1.2*Dead + 1.6*Live", model.LoadCombos(0).Formula)
        Assert.Equal("Sample", model.ProjectName)
        ' The two rows have the same magnitudes: 10 kips × 4.448222 = 44.48222 kN, and 2 kN/m ÷
        ' 4.448222 × 0.3048 ≈ 0.13704 kip/ft.
        Assert.Equal(pointLoad, model.PointLoads(0).Fz, 4)
        Assert.Equal(lineLoad, model.LineLoads(0).Fz, 4)
    End Sub

    <Fact>
    Public Sub SelectedOnlyExportsTheSelectedFramesWithAllLevelsAndGrids()
        ' True limits the export to the current selection.
        Dim model = ExportBehindTheCheck(RevitHost.SampleProject(), True)
        Assert.Equal({2, 3}, model.Lines.Select(Function(f) f.Kind))
        ' Levels and grids still come out in full, but arcs and walls drop to zero.
        Assert.Equal({2, 2, 0, 0}, {model.NumberLevels, model.NumberGrids, model.NumberArcs, model.NumberWalls})
    End Sub
End Class
