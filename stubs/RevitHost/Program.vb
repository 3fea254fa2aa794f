' Stand-in for Revit: RevitHost <path of WeldeLio.addin> "<command Text>" reads the manifest, loads
' the add-in, opens the sample project below, runs the command and prints its Result.
Public Module Program
    <STAThread>
    Sub Main(args As String())
        Console.WriteLine(Run(args(0), args(1), SampleProject()).ToString())
    End Sub

    Public Function Run(addinPath As String, commandText As String, application As UIApplication) As Result
        Dim addIn As XElement = XDocument.Load(addinPath).Descendants("AddIn").First(Function(a) a.Element("Text").Value = commandText)
        Dim assemblyPath As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(addinPath)), addIn.Element("Assembly").Value)
        Dim command As IExternalCommand = Reflection.Assembly.LoadFrom(assemblyPath).CreateInstance(addIn.Element("FullClassName").Value)
        Return command.Execute(New ExternalCommandData(application), "", New ElementSet)
    End Function

    ' 2 levels, 2 grids, 2 columns, a straight and a curved beam, a brace, 2 walls, a floor, a
    ' footing and three loads; forces shown in kips; the straight beam and the brace selected.
    Public Function SampleProject() As UIApplication
        Dim doc As New Document(Path.Combine(Path.GetTempPath(), "Sample.rvt"), "Sample"), t As New Transaction(doc, "Sample project")
        Dim P As Func(Of Double, Double, Double, XYZ) = Function(x, y, z) New XYZ(x, y, z)
        Dim L As Func(Of XYZ, XYZ, Line) = AddressOf Line.CreateBound
        t.Start()
        Dim level1 As Level = Level.Create(doc, 0), level2 As Level = Level.Create(doc, 12)
        level1.Name = "Level 1" : level2.Name = "Level 2"
        Grid.Create(doc, L(P(0, -5, 0), P(0, 35, 0))).Name = "A"
        Grid.Create(doc, L(P(-5, 0, 0), P(35, 0, 0))).Name = "1"
        Dim concrete As ElementId = Material.Create(doc, "Concrete 4000"), steel As ElementId = Material.Create(doc, "Steel A992")
        CType(doc.GetElement(concrete), Material).MaterialClass = "Concrete"
        CType(doc.GetElement(steel), Material).MaterialClass = "Steel"
        Dim wallType As WallType = HostObjAttributes.Create(Of WallType)(doc, "Concrete 8in", CompoundStructure.CreateSingleLayerCompoundStructure(MaterialFunctionAssignment.Structure, 8 / 12, concrete))
        Dim slab As FloorType = HostObjAttributes.Create(Of FloorType)(doc, "Slab 6in", CompoundStructure.CreateSingleLayerCompoundStructure(MaterialFunctionAssignment.Structure, 0.5, concrete))
        HostObjAttributes.Create(Of FloorType)(doc, "Deck 3in", CompoundStructure.CreateSingleLayerCompoundStructure(MaterialFunctionAssignment.StructuralDeck, 0.25, steel))
        Dim column As FamilySymbol = FamilySymbol.Create(doc, "Concrete-Rectangular-Column", "18x18", BuiltInCategory.OST_StructuralColumns, concrete)
        column.AddParameter("b", 1.5) : column.AddParameter("h", 1.5)
        Dim beam As FamilySymbol = FamilySymbol.Create(doc, "W-Wide Flange", "W12X26", BuiltInCategory.OST_StructuralFraming, steel)
        Dim footing As FamilySymbol = FamilySymbol.Create(doc, "Footing-Rectangular", "72x48x18", BuiltInCategory.OST_StructuralFoundation, concrete)
        doc.Create.NewFamilyInstance(L(P(0, 0, 0), P(0, 0, 12)), column, level1, StructuralType.Column)
        doc.Create.NewFamilyInstance(L(P(30, 0, 0), P(30, 0, 12)), column, level1, StructuralType.Column)
        Dim straight As FamilyInstance = doc.Create.NewFamilyInstance(L(P(0, 0, 12), P(30, 0, 12)), beam, level2, StructuralType.Beam)
        doc.Create.NewFamilyInstance(Arc.Create(P(0, 0, 12), P(30, 0, 12), P(15, 10, 12)), beam, level2, StructuralType.Beam)
        Dim brace As FamilyInstance = doc.Create.NewFamilyInstance(L(P(0, 0, 0), P(30, 0, 12)), beam, level1, StructuralType.Brace)
        Wall.Create(doc, L(P(0, 30, 0), P(30, 30, 0)), wallType.Id, level1.Id, 12, 0, False, True)
        Wall.Create(doc, L(P(30, 0, 0), P(30, 30, 0)), wallType.Id, level1.Id, 12, 0, False, True)
        Dim corners As XYZ() = {P(0, 0, 12), P(30, 0, 12), P(30, 30, 12), P(0, 30, 12)}, profile As New CurveArray
        For i As Integer = 0 To 3
            profile.Append(L(corners(i), corners((i + 1) Mod 4)))
        Next
        doc.Create.NewFloor(profile, slab, level2, True)
        doc.Create.NewFamilyInstance(P(0, 0, 0), footing, level1, StructuralType.Footing)
        Dim dead As LoadCase = LoadCase.Create(doc, "Dead", LoadNatureCategory.Dead), live As LoadCase = LoadCase.Create(doc, "Live", LoadNatureCategory.Live)
        LoadCombination.Create(doc, "Strength", {New LoadComponent(dead.Id, 1.2), New LoadComponent(live.Id, 1.6)})
        LoadBase.Create(Of PointLoad)(doc, {P(15, 0, 12)}, P(0, 0, -UnitUtils.ConvertToInternalUnits(10, DisplayUnitType.DUT_KIPS)), dead.Id)
        LoadBase.Create(Of LineLoad)(doc, {P(0, 0, 12), P(30, 0, 12)}, P(0, 0, -UnitUtils.ConvertToInternalUnits(2, DisplayUnitType.DUT_KILONEWTONS_PER_METER)), live.Id)
        LoadBase.Create(Of AreaLoad)(doc, corners, P(0, 0, -UnitUtils.ConvertToInternalUnits(3, DisplayUnitType.DUT_KILONEWTONS_PER_SQUARE_METER)), live.Id)
        t.Commit()
        Dim uiDoc As New UIDocument(doc)
        uiDoc.Selection.SetElementIds({straight.Id, brace.Id})
        Return New UIApplication(uiDoc, New Autodesk.Revit.ApplicationServices.Application("2017", Autodesk.Revit.ApplicationServices.LanguageType.English_USA))
    End Function
End Module
