''' <summary>
''' Exports the sample and edits the model in memory: an added level, moved frame ends, a copied
''' beam with a new section, and new wall and floor sections. The import steps then run in order
''' inside one transaction group, with sections gathered in one transaction and added in a second
''' before the status form imports elements. Checks read back the new type, the frame ends and the
''' element count.
''' </summary>
Public Class ImportTests
    ' With the selection (the beam and brace) handed in, only the beam moves and only types are added.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ImportAddsTypesAndElementsAndUpdatesMovedOnes(selectedOnly As Boolean)
        Dim app = RevitHost.SampleProject(), doc = app.ActiveUIDocument.Document
        Dim model = ExportBehindTheCheck(app, False), beam = model.Lines(2)
        ' The level count rises to 3 with a Roof level at elevation 24.
        model.SetRevitLevels(3, model.Levels.Concat({New RevitLevel With {.Name = "Roof", .Elevation = 24}}).ToArray(), 0, "")
        model.Lines(0).P2.Z = 15
        model.Lines(2).P1.Y = 3
        ' 4/3 ft and 2.5 ft are 16 in and 30 in, matching the "16x30" name that the check reads
        ' back as b and h.
        beam.RevitId = 0 : beam.SectionName = "16x30" : beam.Width = 4 / 3 : beam.Depth = 2.5
        model.SetRevitLines(5, model.Lines.Concat({beam}).ToArray())
        ' 10/12 ft is the 10 in of the section name.
        model.Walls(0).SectionName = "Concrete 10in" : model.Walls(0).RevitId = 0 : model.Walls(0).Thickness = 10 / 12
        model.Floors(0).SectionName = "Slab 8in" : model.Floors(0).RevitId = 0
        ' Baseline element count for the final check.
        Dim count = New FilteredElementCollector(doc).GetElementCount()
        Using group As New TransactionGroup(doc), t As New Transaction(doc, "1/2")
            group.Start("import")
            ImportInitialize(model)
            t.Start()
            SharedParametersFileName = GetTempPath() & "WeldeLioTestParameters.txt"
            Assert.True(CreateSharedparameterFile())
            ImportAddZENLELIXMaterial(model, False)
            ImportGetZENLELIXFloorSections(model, True)
            ImportGetZENLELIXFloorCompositeDecks(model)
            ImportGetZENLELIXWallSections(model, True)
            ' Four empty Sections collections are filled by ImportGetZENLELIXSections and then
            ' handed unchanged to ImportAddZENLELIXSections.
            Dim s = Enumerable.Range(0, 4).Select(Function(i) New Sections).ToArray()
            ImportGetZENLELIXSections(model, s(0), s(1), s(2), s(3))
            t.Commit()
            t.Start()
            ImportAddZENLELIXSections(s(0), s(1), s(2), s(3))
            t.Commit()
            ' With selectedOnly the current selection is passed as the elements to import;
            ' otherwise Nothing is passed.
            sForm = New FrmStatus With {.mDoingImport = True, .mElements = If(selectedOnly, GetAllElements(True), Nothing), .m_AutodeskModel = model}
            sForm.ShowDialog()
            group.Commit()
        End Using
        WrapUpEXRImport()
        Dim concrete = FindByName(GetType(FamilySymbol), "16x30"), frames = ElementsOf(GetType(FamilyInstance))
        Assert.Equal({4 / 3, 2.5}, {concrete.LookupParameter("b").AsDouble(), concrete.LookupParameter("h").AsDouble()})
        ' The first frame's end reaches the edited 15 only when everything is imported; with the
        ' selection it stays at 12.
        Assert.Equal(If(selectedOnly, 12, 15), CType(frames(0).Location, LocationCurve).Curve.GetEndPoint(1).Z)
        Assert.Equal(3, CType(frames(2).Location, LocationCurve).Curve.GetEndPoint(0).Y)
        ' A full import adds 7 elements, the selection-only import 3.
        Assert.Equal(count + If(selectedOnly, 3, 7), New FilteredElementCollector(doc).GetElementCount())
    End Sub
End Class
