' Collects the Revit project into the RevitProject tables for an export.
Public Module Export
    Private Const KilonewtonsPerKip As Double = 4.4482216152605, MetersPerFoot As Double = 0.3048

    ' Levels, grids, materials, load cases and combinations come from the whole document; frames,
    ' walls, floors, footings and loads only from the elements handed in.
    Public Sub ExportRevitProject(elements As ICollection(Of ElementId))
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        For Each name In S_AutoDeskModel.TableNames
            GetType(Globals).GetField("NumberRevitProject" & name).SetValue(Nothing, 0)
        Next

        For Each level As Level In New FilteredElementCollector(doc).OfClass(GetType(Level)).OrderBy(Function(e) CType(e, Level).Elevation)
            Keep(NumberRevitProjectLevels, RevitProjectLevels, New RevitLevel With {.RevitId = level.Id.IntegerValue, .Name = level.Name, .Elevation = level.Elevation}, level)
        Next
        For Each grid As Grid In New FilteredElementCollector(doc).OfClass(GetType(Grid))
            Dim p1 As XYZ = grid.Curve.GetEndPoint(0), p2 As XYZ = grid.Curve.GetEndPoint(1)
            Keep(NumberRevitProjectGrids, RevitProjectGrids, New RevitGrid With {.RevitId = grid.Id.IntegerValue, .Name = grid.Name, .X1 = p1.X, .Y1 = p1.Y, .X2 = p2.X, .Y2 = p2.Y}, grid)
        Next
        For Each material As Material In New FilteredElementCollector(doc).OfClass(GetType(Material))
            Keep(NumberRevitProjectMaterials, RevitProjectMaterials, New RevitMaterial With {.Name = material.Name, .MaterialClass = MaterialClassName(material.MaterialClass, True)}, material)
        Next
        For Each loadCase As LoadCase In New FilteredElementCollector(doc).OfClass(GetType(LoadCase))
            Keep(NumberRevitProjectLoadCases, RevitProjectLoadCases, New RevitLoadCase With {.Name = loadCase.Name, .Nature = loadCase.NatureCategory.ToString()}, loadCase)
        Next
        For Each combo As LoadCombination In New FilteredElementCollector(doc).OfClass(GetType(LoadCombination))
            Dim formula As String = String.Join(" + ", combo.GetComponents().Select(Function(c) c.Factor & "*" & doc.GetElement(c.LoadCaseOrCombinationId).Name))
            Keep(NumberRevitProjectLoadCombos, RevitProjectLoadCombos, New RevitLoadCombo With {.Name = combo.Name, .Formula = formula}, combo)
        Next

        For Each e As Element In New FilteredElementCollector(doc, elements)
            If TypeOf e Is FamilyInstance Then
                Dim instance As FamilyInstance = e, symbol As FamilySymbol = instance.Symbol
                Dim kind As Integer = Array.IndexOf({StructuralType.Column, StructuralType.Beam, StructuralType.Brace}, instance.StructuralType) + 1
                If instance.StructuralType = StructuralType.Footing Then
                    Dim footing As New RevitFooting With {.RevitId = e.Id.IntegerValue, .FamilyName = symbol.FamilyName, .SectionName = symbol.Name, .P = ToPoint(CType(e.Location, LocationPoint).Point)}
                    Keep(NumberRevitProjectFootings, RevitProjectFootings, footing, e)
                ElseIf kind > 0 Then
                    Dim curve As Curve = CType(e.Location, LocationCurve).Curve
                    Dim frame As New RevitFrame With {.RevitId = e.Id.IntegerValue, .Kind = kind, .FamilyName = symbol.FamilyName, .SectionName = symbol.Name,
                        .MaterialName = ElementName(doc, instance.StructuralMaterialId), .Depth = ParameterValue(symbol, "h"), .Width = ParameterValue(symbol, "b"),
                        .P1 = ToPoint(curve.GetEndPoint(0)), .P2 = ToPoint(curve.GetEndPoint(1))}
                    If TypeOf curve Is Arc Then
                        frame.PM = ToPoint(curve.Evaluate(0.5, True))
                        Keep(NumberRevitProjectArcs, RevitProjectArcs, frame, e)
                    Else
                        Keep(NumberRevitProjectLines, RevitProjectLines, frame, e)
                    End If
                End If
            ElseIf TypeOf e Is Wall Then
                Dim wall As Wall = e, curve As Curve = CType(e.Location, LocationCurve).Curve
                Keep(NumberRevitProjectWalls, RevitProjectWalls, New RevitWall With {.RevitId = e.Id.IntegerValue, .SectionName = wall.WallType.Name,
                    .MaterialName = ElementName(doc, wall.WallType.GetCompoundStructure().GetMaterialId(0)), .Thickness = wall.Width,
                    .LevelName = ElementName(doc, wall.LevelId), .Height = ParameterValue(wall, "Unconnected Height"),
                    .P1 = ToPoint(curve.GetEndPoint(0)), .P2 = ToPoint(curve.GetEndPoint(1))}, e)
            ElseIf TypeOf e Is Floor Then
                Dim floor As Floor = e, layers As CompoundStructure = floor.FloorType.GetCompoundStructure(), box As BoundingBoxXYZ = e.BoundingBox(Nothing)
                Keep(NumberRevitProjectFloors, RevitProjectFloors, New RevitFloor With {.RevitId = e.Id.IntegerValue, .SectionName = floor.FloorType.Name,
                    .MaterialName = ElementName(doc, layers.GetMaterialId(0)), .Thickness = layers.GetWidth(),
                    .IsDeck = layers.GetLayerFunction(0) = MaterialFunctionAssignment.StructuralDeck, .LevelName = ElementName(doc, floor.LevelId),
                    .X1 = box.Min.X, .Y1 = box.Min.Y, .X2 = box.Max.X, .Y2 = box.Max.Y}, e)
            ElseIf TypeOf e Is PointLoad Then
                Dim load As PointLoad = e
                Keep(NumberRevitProjectPointLoads, RevitProjectPointLoads, ToLoad(load, load.Point, load.Point, load.ForceVector, DisplayUnitType.DUT_KILONEWTONS), e)
            ElseIf TypeOf e Is LineLoad Then
                Dim load As LineLoad = e
                Keep(NumberRevitProjectLineLoads, RevitProjectLineLoads, ToLoad(load, load.StartPoint, load.EndPoint, load.ForceVector1, DisplayUnitType.DUT_KILONEWTONS_PER_METER), e)
            ElseIf TypeOf e Is AreaLoad Then
                Dim load As AreaLoad = e, box As BoundingBoxXYZ = e.BoundingBox(Nothing)
                Keep(NumberRevitProjectAreaLoads, RevitProjectAreaLoads, ToLoad(load, box.Min, box.Max, load.ForceVector1, DisplayUnitType.DUT_KILONEWTONS_PER_SQUARE_METER), e)
            End If
        Next
    End Sub

    ' Adds a record to a table, and logs the element it came from.
    Private Sub Keep(Of T)(ByRef count As Integer, ByRef table() As T, record As T, element As Element)
        ReDim Preserve table(count)
        table(count) = record
        count += 1
        LogElement("Exported", element.GetType().Name, element)
    End Sub

    Public Function ToPoint(p As XYZ) As RevitPoint
        Return New RevitPoint With {.X = p.X, .Y = p.Y, .Z = p.Z}
    End Function

    Public Function ElementName(doc As Document, id As ElementId) As String
        Dim element As Element = doc.GetElement(id)
        Return If(element Is Nothing, "", element.Name)
    End Function

    Private Function ParameterValue(element As Element, name As String) As Double
        Dim parameter As Parameter = element.LookupParameter(name)
        Return If(parameter Is Nothing, 0, parameter.AsDouble())
    End Function

    Private Function ToLoad(load As LoadBase, p1 As XYZ, p2 As XYZ, force As XYZ, unit As DisplayUnitType) As RevitLoad
        Return New RevitLoad With {.RevitId = load.Id.IntegerValue, .CaseName = ElementName(load.Document, load.LoadCaseId), .P1 = ToPoint(p1), .P2 = ToPoint(p2),
            .Fx = UnitUtils.ConvertFromInternalUnits(force.X, unit), .Fy = UnitUtils.ConvertFromInternalUnits(force.Y, unit), .Fz = UnitUtils.ConvertFromInternalUnits(force.Z, unit)}
    End Function

    ' 1 when the project shows forces in kips, else 0.
    Public Function RevitExportUnitsKipFt() As Integer
        Return If(pApplication.ActiveUIDocument.Document.GetUnits().GetFormatOptions(UnitType.UT_Force).DisplayUnits = DisplayUnitType.DUT_KIPS, 1, 0)
    End Function

    ' The loads are collected in kN, kN/m and kN/m2; a kip project gets kips, kip/ft and kip/ft2.
    Public Sub ConvertForceUnitsToKipAndFt()
        If RevitExportUnitsKipFt() <> 1 Then Return
        ScaleLoads(NumberRevitProjectPointLoads, RevitProjectPointLoads, 1 / KilonewtonsPerKip)
        ScaleLoads(NumberRevitProjectLineLoads, RevitProjectLineLoads, MetersPerFoot / KilonewtonsPerKip)
        ScaleLoads(NumberRevitProjectAreaLoads, RevitProjectAreaLoads, MetersPerFoot * MetersPerFoot / KilonewtonsPerKip)
    End Sub

    Private Sub ScaleLoads(count As Integer, table() As RevitLoad, factor As Double)
        For i As Integer = 0 To count - 1
            table(i).Fx *= factor : table(i).Fy *= factor : table(i).Fz *= factor
        Next
    End Sub
End Module
