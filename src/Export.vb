''' <summary>
''' Collects the active Revit document into the RevitProject tables in Globals, one table for each
''' entry of S_AutoDeskModel.TableNames. ExportRevitProject first zeroes every count. It then reads
''' levels, grids, materials, load cases and combinations from the whole document, and sorts each
''' handed-in element by its class into footings, frames, walls, floors or loads. Every record goes
''' through Keep, which grows the matching global array by one, raises its count and logs the
''' element. ConvertForceUnitsToKipAndFt can then rescale the load forces when the project shows
''' forces in kips.
''' </summary>
Public Module Export
    ''' <summary>
    ''' These are exact factors: one kip is 4.4482216152605 kN and one foot is 0.3048 m.
    ''' </summary>
    Private Const KilonewtonsPerKip As Double = 4.4482216152605, MetersPerFoot As Double = 0.3048

    ' Frames, walls, floors, footings and loads only come from the elements handed in.
    Public Sub ExportRevitProject(elements As ICollection(Of ElementId))
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        ' Only the counts are reset. Keep copies just the first count entries, so the old arrays
        ' are dropped on the first Keep of each table.
        For Each name In S_AutoDeskModel.TableNames
            GetType(Globals).GetField("NumberRevitProject" & name).SetValue(Nothing, 0)
        Next
        ' Levels are kept in rising elevation order, so index 0 is the lowest level.
        For Each level As Level In ElementsOf(GetType(Level)).OrderBy(Function(e) CType(e, Level).Elevation)
            Keep("Levels", New RevitLevel With {.RevitId = level.Id.IntegerValue, .Name = level.Name, .Elevation = level.Elevation}, level)
        Next
        For Each grid As Grid In ElementsOf(GetType(Grid))
            ' Only the curve's two ends are kept, and the import rebuilds the grid as a straight
            ' line between them.
            Dim p1 As XYZ = grid.Curve.GetEndPoint(0), p2 As XYZ = grid.Curve.GetEndPoint(1)
            Keep("Grids", New RevitGrid With {.RevitId = grid.Id.IntegerValue, .Name = grid.Name, .X1 = p1.X, .Y1 = p1.Y, .X2 = p2.X, .Y2 = p2.Y}, grid)
        Next
        For Each material As Material In ElementsOf(GetType(Material))
            ' A known concrete or steel class of the running language is turned into its English
            ' name; any other class name passes through unchanged.
            Keep("Materials", New RevitMaterial With {.Name = material.Name, .MaterialClass = MaterialClassName(material.MaterialClass, True)}, material)
        Next
        For Each loadCase As LoadCase In ElementsOf(GetType(LoadCase))
            Keep("LoadCases", New RevitLoadCase With {.Name = loadCase.Name, .Nature = loadCase.NatureCategory.ToString()}, loadCase)
        Next
        For Each combo As LoadCombination In ElementsOf(GetType(LoadCombination))
            ' For example, factors 1.2 on Dead and 1.6 on Live give "1.2*Dead + 1.6*Live". Each
            ' factor is turned into text with the current culture.
            Dim formula As String = String.Join(" + ", combo.GetComponents().Select(Function(c) c.Factor & "*" & doc.GetElement(c.LoadCaseOrCombinationId).Name))
            Keep("LoadCombos", New RevitLoadCombo With {.Name = combo.Name, .Formula = formula}, combo)
        Next

        ' Only the handed-in ids are searched. An element that matches none of the branches below
        ' is skipped without a log entry.
        For Each e As Element In New FilteredElementCollector(doc, elements)
            If TypeOf e Is FamilyInstance Then
                Dim instance As FamilyInstance = e, symbol As FamilySymbol = instance.Symbol
                ' IndexOf gives 0, 1 or 2 for column, beam or brace, so kind is 1 to 3. Any other
                ' structural type gives -1 + 1 = 0.
                Dim kind As Integer = Array.IndexOf({StructuralType.Column, StructuralType.Beam, StructuralType.Brace}, instance.StructuralType) + 1
                ' Footing is tested before kind, and only the footing's insertion point is kept.
                If instance.StructuralType = StructuralType.Footing Then
                    Keep("Footings", New RevitFooting With {.RevitId = e.Id.IntegerValue, .FamilyName = symbol.FamilyName, .SectionName = symbol.Name, .P = ToPoint(CType(e.Location, LocationPoint).Point)}, e)
                ElseIf kind > 0 Then
                    Dim curve As Curve = CType(e.Location, LocationCurve).Curve
                    ' An Arc curve goes to the Arcs table and any other curve to Lines. PM is the
                    ' point at normalized parameter 0.5, so the import can rebuild an arc through
                    ' three points.
                    Keep(If(TypeOf curve Is Arc, "Arcs", "Lines"), New RevitFrame With {.RevitId = e.Id.IntegerValue, .Kind = kind, .FamilyName = symbol.FamilyName, .SectionName = symbol.Name,
                        .MaterialName = ElementName(instance.StructuralMaterialId), .Depth = ParameterValue(symbol, "h"), .Width = ParameterValue(symbol, "b"),
                        .P1 = ToPoint(curve.GetEndPoint(0)), .P2 = ToPoint(curve.GetEndPoint(1)), .PM = ToPoint(curve.Evaluate(0.5, True))}, e)
                End If
            ElseIf TypeOf e Is Wall Then
                Dim wall As Wall = e, curve As Curve = CType(e.Location, LocationCurve).Curve
                ' Only the material of the compound structure's first layer is kept. The height is
                ' the Unconnected Height parameter, 0 when that lookup finds nothing.
                Keep("Walls", New RevitWall With {.RevitId = e.Id.IntegerValue, .SectionName = wall.WallType.Name, .MaterialName = ElementName(wall.WallType.GetCompoundStructure().GetMaterialId(0)),
                    .Thickness = wall.Width, .LevelName = ElementName(wall.LevelId), .Height = ParameterValue(wall, "Unconnected Height"), .P1 = ToPoint(curve.GetEndPoint(0)), .P2 = ToPoint(curve.GetEndPoint(1))}, e)
            ElseIf TypeOf e Is Floor Then
                ' BoundingBox(Nothing) gives the model-space box, so only the floor's plan extent
                ' survives. The thickness is the width of all layers together, while the material
                ' and the deck flag come from layer 0.
                Dim floor As Floor = e, layers As CompoundStructure = floor.FloorType.GetCompoundStructure(), box As BoundingBoxXYZ = e.BoundingBox(Nothing)
                Keep("Floors", New RevitFloor With {.RevitId = e.Id.IntegerValue, .SectionName = floor.FloorType.Name, .MaterialName = ElementName(layers.GetMaterialId(0)), .Thickness = layers.GetWidth(),
                    .IsDeck = layers.GetLayerFunction(0) = MaterialFunctionAssignment.StructuralDeck, .LevelName = ElementName(floor.LevelId), .X1 = box.Min.X, .Y1 = box.Min.Y, .X2 = box.Max.X, .Y2 = box.Max.Y}, e)
            ElseIf TypeOf e Is PointLoad Then
                Dim load As PointLoad = e
                ' The load's point is passed twice, so P1 and P2 are equal.
                Keep("PointLoads", ToLoad(load, load.Point, load.Point, load.ForceVector, DisplayUnitType.DUT_KILONEWTONS), e)
            ElseIf TypeOf e Is LineLoad Then
                Dim load As LineLoad = e
                ' Only ForceVector1, the start-point force, is recorded.
                Keep("LineLoads", ToLoad(load, load.StartPoint, load.EndPoint, load.ForceVector1, DisplayUnitType.DUT_KILONEWTONS_PER_METER), e)
            ElseIf TypeOf e Is AreaLoad Then
                Dim box As BoundingBoxXYZ = e.BoundingBox(Nothing)
                Keep("AreaLoads", ToLoad(e, box.Min, box.Max, CType(e, AreaLoad).ForceVector1, DisplayUnitType.DUT_KILONEWTONS_PER_SQUARE_METER), e)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds RevitProject&lt;table&gt; and NumberRevitProject&lt;table&gt; in Globals by
    ''' reflection. It builds an array one longer, copies the first count records across and puts
    ''' the new record last; for example, a count of 2 gives a 3-long array with the record at index
    ''' 2. Every call copies the whole table.
    ''' </summary>
    Private Sub Keep(table As String, record As Object, element As Element)
        Dim countField = GetType(Globals).GetField("NumberRevitProject" & table), tableField = GetType(Globals).GetField("RevitProject" & table)
        Dim count As Integer = countField.GetValue(Nothing), records As Array = Array.CreateInstance(tableField.FieldType.GetElementType(), count + 1)
        If count > 0 Then Array.Copy(tableField.GetValue(Nothing), records, count)
        records.SetValue(record, count)
        tableField.SetValue(Nothing, records)
        countField.SetValue(Nothing, count + 1)
        ' LogElement also calls DoEvents, so window messages are handled between records.
        LogElement("Exported", element)
    End Sub

    Public Function ToPoint(p As XYZ) As RevitPoint
        Return New RevitPoint With {.X = p.X, .Y = p.Y, .Z = p.Z}
    End Function

    Private Function ElementName(id As ElementId) As String
        ' Gives an empty name when the id resolves to no element.
        Return If(pApplication.ActiveUIDocument.Document.GetElement(id)?.Name, "")
    End Function

    Private Function ParameterValue(element As Element, name As String) As Double
        ' Gives 0 when the element has no parameter of that name. Otherwise the value stays in
        ' Revit's internal units.
        Return If(element.LookupParameter(name)?.AsDouble(), 0)
    End Function

    Private Function ToLoad(load As LoadBase, p1 As XYZ, p2 As XYZ, force As XYZ, unit As DisplayUnitType) As RevitLoad
        ' k is how many display units make one internal unit, so the force components come out in
        ' kN, kN/m or kN/m² as the load kind requires.
        Dim k As Double = UnitUtils.ConvertFromInternalUnits(1, unit)
        Return New RevitLoad With {.RevitId = load.Id.IntegerValue, .CaseName = ElementName(load.LoadCaseId), .P1 = ToPoint(p1), .P2 = ToPoint(p2), .Fx = force.X * k, .Fy = force.Y * k, .Fz = force.Z * k}
    End Function

    Public Function RevitExportUnitsKipFt() As Integer
        ' Gives 1 only when forces are shown in kips; any other force unit gives 0.
        Return If(pApplication.ActiveUIDocument.Document.GetUnits().GetFormatOptions(UnitType.UT_Force).DisplayUnits = DisplayUnitType.DUT_KIPS, 1, 0)
    End Function

    ' Loads are collected in kN, kN/m and kN/m2; a kip project gets kips, kip/ft and kip/ft2.
    Public Sub ConvertForceUnitsToKipAndFt()
        If RevitExportUnitsKipFt() <> 1 Then Return
        ScaleLoads(NumberRevitProjectPointLoads, RevitProjectPointLoads, 1 / KilonewtonsPerKip)
        ' kN/m times 0.3048 m/ft, divided by 4.4482 kN/kip, gives kip/ft; for example, 10 kN/m
        ' becomes about 0.685 kip/ft.
        ScaleLoads(NumberRevitProjectLineLoads, RevitProjectLineLoads, MetersPerFoot / KilonewtonsPerKip)
        ' kN/m² times 0.3048² m²/ft², divided by 4.4482, gives kip/ft²; for example, 10 kN/m²
        ' becomes about 0.209 kip/ft².
        ScaleLoads(NumberRevitProjectAreaLoads, RevitProjectAreaLoads, MetersPerFoot * MetersPerFoot / KilonewtonsPerKip)
    End Sub

    Private Sub ScaleLoads(count As Integer, table() As RevitLoad, factor As Double)
        ' Only the first count entries are scaled, and the arrays are changed in place, so a
        ' second call scales the loads a second time.
        For i As Integer = 0 To count - 1
            table(i).Fx *= factor : table(i).Fy *= factor : table(i).Fz *= factor
        Next
    End Sub
End Module
