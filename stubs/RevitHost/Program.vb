' Stand-in for Revit: RevitHost <WeldeLio.addin> "<command Text>" runs the command on the sample project.
Public Module Program
    <STAThread>
    Sub Main(args As String())
        Console.WriteLine(Run(args(0), args(1), SampleProject()).ToString())
    End Sub

    Public Function Run(addinPath As String, commandText As String, application As UIApplication) As Result
        Dim addIn As XElement = XDocument.Load(addinPath).Descendants("AddIn").First(Function(a) a.Element("Text").Value = commandText)
        Dim assemblyPath As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(addinPath)), addIn.Element("Assembly").Value)
        Dim command As IExternalCommand = Reflection.Assembly.LoadFrom(assemblyPath).CreateInstance(addIn.Element("FullClassName").Value)
        ' The message the command sets and the elements it adds to the set are dropped here, while
        ' Revit shows that message and highlights those elements when a command fails.
        Return command.Execute(New ExternalCommandData(application), "", New ElementSet)
    End Function

    ' Forces shown in kips; the straight beam and the brace selected.
    Public Function SampleProject() As UIApplication
        Dim doc As New Document(Path.Combine(Path.GetTempPath(), "Sample.rvt"), "Sample"), t As New Transaction(doc, "Sample")
        Dim P As Func(Of Double, Double, Double, XYZ) = Function(x, y, z) New XYZ(x, y, z), L As Func(Of XYZ, XYZ, Line) = AddressOf Line.CreateBound
        Dim Layer As Func(Of MaterialFunctionAssignment, Double, ElementId, CompoundStructure) = AddressOf CompoundStructure.CreateSingleLayerCompoundStructure
        Dim Structural = MaterialFunctionAssignment.Structure
        t.Start()
        Dim level1 = Level.Create(doc, 0), level2 = Level.Create(doc, 12)
        level1.Name = "Level 1" : level2.Name = "Level 2"
        Grid.Create(doc, L(P(0, -5, 0), P(0, 35, 0))).Name = "A"
        Grid.Create(doc, L(P(-5, 0, 0), P(35, 0, 0))).Name = "1"
        Dim concrete = Material.Create(doc, "Concrete 4000"), steel = Material.Create(doc, "Steel A992")
        CType(doc.GetElement(concrete), Material).MaterialClass = "Concrete" : CType(doc.GetElement(steel), Material).MaterialClass = "Steel"
        Dim wallType = HostObjAttributes.Create(Of WallType)(doc, "Concrete 8in", Layer(Structural, 8 / 12, concrete))
        Dim slab = HostObjAttributes.Create(Of FloorType)(doc, "Slab 6in", Layer(Structural, 0.5, concrete))
        HostObjAttributes.Create(Of FloorType)(doc, "Deck 3in", Layer(MaterialFunctionAssignment.StructuralDeck, 0.25, steel))
        Dim column = FamilySymbol.Create(doc, "Concrete-Rectangular-Column", "18x18", BuiltInCategory.OST_StructuralColumns, concrete)
        Dim beam = FamilySymbol.Create(doc, "Concrete-Rectangular Beam", "12x24", BuiltInCategory.OST_StructuralFraming, concrete)
        column.AddParameter("b", 1.5) : column.AddParameter("h", 1.5) : beam.AddParameter("b", 1) : beam.AddParameter("h", 2)
        For Each x In {0, 30}
            doc.Create.NewFamilyInstance(L(P(x, 0, 0), P(x, 0, 12)), column, level1, StructuralType.Column)
        Next
        Dim straight = doc.Create.NewFamilyInstance(L(P(0, 0, 12), P(30, 0, 12)), beam, level2, StructuralType.Beam)
        doc.Create.NewFamilyInstance(Arc.Create(P(0, 0, 12), P(30, 0, 12), P(15, 10, 12)), beam, level2, StructuralType.Beam)
        Dim brace = doc.Create.NewFamilyInstance(L(P(0, 0, 0), P(30, 0, 12)), beam, level1, StructuralType.Brace)
        Wall.Create(doc, L(P(0, 30, 0), P(30, 30, 0)), wallType.Id, level1.Id, 12, 0, False, True)
        Wall.Create(doc, L(P(30, 0, 0), P(30, 30, 0)), wallType.Id, level1.Id, 12, 0, False, True)
        Dim corners As XYZ() = {P(0, 0, 12), P(30, 0, 12), P(30, 30, 12), P(0, 30, 12)}
        doc.Create.NewFloor(New CurveArray From {L(corners(0), corners(1)), L(corners(1), corners(2)), L(corners(2), corners(3)), L(corners(3), corners(0))}, slab, level2, True)
        doc.Create.NewFamilyInstance(P(0, 0, 0), FamilySymbol.Create(doc, "Footing-Rectangular", "72x48x18", BuiltInCategory.OST_StructuralFoundation, concrete), level1, StructuralType.Footing)
        Dim dead = LoadCase.Create(doc, "Dead", LoadNatureCategory.Dead), live = LoadCase.Create(doc, "Live", LoadNatureCategory.Live)
        LoadCombination.Create(doc, "Strength", {New LoadComponent(dead.Id, 1.2), New LoadComponent(live.Id, 1.6)})
        LoadBase.Create(Of PointLoad)(doc, {P(15, 0, 12)}, P(0, 0, -UnitUtils.ConvertToInternalUnits(10, DisplayUnitType.DUT_KIPS)), dead.Id)
        LoadBase.Create(Of LineLoad)(doc, {P(0, 0, 12), P(30, 0, 12)}, P(0, 0, -UnitUtils.ConvertToInternalUnits(2, DisplayUnitType.DUT_KILONEWTONS_PER_METER)), live.Id)
        LoadBase.Create(Of AreaLoad)(doc, corners, P(0, 0, -UnitUtils.ConvertToInternalUnits(3, DisplayUnitType.DUT_KILONEWTONS_PER_SQUARE_METER)), live.Id)
        t.Commit()
        Dim uiDoc As New UIDocument(doc)
        uiDoc.Selection.SetElementIds({straight.Id, brace.Id})
        Return New UIApplication(uiDoc, New Autodesk.Revit.ApplicationServices.Application("2017", 0))
    End Function
End Module
