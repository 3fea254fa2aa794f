Public Class ExportTests
    <Theory>
    <InlineData("Export New Model")>
    <InlineData("Export Update Model")>
    Public Sub ModelCommandsStopAtTheLicenceRefusal(command As String)
        Dim log As String = Path.Combine(Path.GetTempPath(), "Sample.EXRlog")
        File.Delete(log)
        Assert.Equal(Result.Failed, WithFormsClosed(Function() RevitHost.Run(AddIn, command, RevitHost.SampleProject())))
        Assert.False(File.Exists(log))
    End Sub

    <Fact>
    Public Sub ExportsEveryTableWithLoadsInKipsForAKipProject()
        Dim app As UIApplication = RevitHost.SampleProject(), doc As Document = app.ActiveUIDocument.Document
        Dim t As New Transaction(doc, "deck floor")
        t.Start()
        Dim deck As FloorType = New FilteredElementCollector(doc).OfClass(GetType(FloorType)).First(Function(e) e.Name = "Deck 3in")
        Dim outline As New CurveArray
        outline.Append(Line.CreateBound(New XYZ(0, 0, 0), New XYZ(5, 8, 0)))
        doc.Create.NewFloor(outline, deck, New FilteredElementCollector(doc).OfClass(GetType(Level)).First(), True)
        t.Commit()
        Dim model As S_AutoDeskModel = ExportBehindTheCheck(app, False)
        Assert.Equal({"Level 1", "Level 2"}, model.Levels.Select(Function(l) l.Name))
        Assert.Equal(2, model.NumberGrids)
        Assert.Equal(4, model.NumberLines)
        Assert.Equal(1, model.NumberArcs)
        Assert.Equal(10, model.Arcs(0).PM.Y, 6)
        Assert.Equal("W12X26", model.Arcs(0).SectionName)
        Assert.Equal(1.5, model.Lines.First(Function(f) f.Kind = 1).Depth)
        Assert.Equal(12, model.Walls(0).Height)
        Assert.Equal({False, True}, model.Floors.Select(Function(f) f.IsDeck))
        Assert.Equal(8, model.Floors(1).Y2)
        Assert.Equal(1, model.NumberFootings)
        Assert.Equal({"Concrete", "Steel"}, model.Materials.Select(Function(m) m.MaterialClass))
        Assert.Equal("Dead", model.LoadCases(0).Nature)
        Assert.Equal("1.2*Dead + 1.6*Live", model.LoadCombos(0).Formula)
        Assert.Equal(DisplayUnitType.DUT_KIPS, CType(model.ForceUnits, DisplayUnitType))
        Assert.Equal(-10, model.PointLoads(0).Fz, 6)
        Assert.Equal(-2 * 0.3048 / 4.4482216152605, model.LineLoads(0).Fz, 6)
        Assert.Equal(-3 * 0.3048 * 0.3048 / 4.4482216152605, model.AreaLoads(0).Fz, 6)
        Assert.Equal(30, model.AreaLoads(0).P2.Y)
    End Sub

    <Fact>
    Public Sub LoadsStayInKilonewtonsForAKilonewtonProject()
        Dim app As UIApplication = RevitHost.SampleProject(), t As New Transaction(app.ActiveUIDocument.Document, "units")
        t.Start()
        app.ActiveUIDocument.Document.SetUnits(New Units(UnitSystem.Metric))
        t.Commit()
        Dim model As S_AutoDeskModel = ExportBehindTheCheck(app, False)
        Assert.Equal(-10 * 4.4482216152605, model.PointLoads(0).Fz, 6)
        Assert.Equal(-2, model.LineLoads(0).Fz, 6)
    End Sub

    <Fact>
    Public Sub SelectedOnlyExportsTheSelectedFramesWithAllLevelsAndGrids()
        Dim app As UIApplication = RevitHost.SampleProject()
        Dim model As S_AutoDeskModel = ExportBehindTheCheck(app, True)
        Assert.Equal({2, 3}, model.Lines.Select(Function(f) f.Kind))
        Assert.Equal(0, model.NumberArcs + model.NumberWalls + model.NumberFloors + model.NumberPointLoads)
        Assert.Equal(2, model.NumberLevels)
        Assert.Equal(2, model.NumberGrids)
    End Sub

    <Fact>
    Public Sub RefusesAFileThatIsNotAModelFile()
        Dim file As String = Path.GetTempFileName(), fileNumber As Integer = FreeFile()
        IO.File.WriteAllText(file, "not a model")
        FileOpen(fileNumber, file, OpenMode.Binary)
        Assert.False(WithFormsClosed(Function() OpenAutoDeskModel(New S_AutoDeskModel, fileNumber)))
        FileClose(fileNumber)
    End Sub

    <Fact>
    Public Sub RefusesAnotherRevitVersion()
        Dim app As New UIApplication(Nothing, New Autodesk.Revit.ApplicationServices.Application("2018", 0))
        Assert.False(WithFormsClosed(Function() CheckMatchingRevitVersion(New ExternalCommandData(app))))
    End Sub
End Class
