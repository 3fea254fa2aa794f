''' <summary>
''' Writes an S_AutoDeskModel back into the active Revit document. The material, floor, wall and
''' section routines create or update the types the model names, and record the family symbol chosen
''' for each frame section in the global SelectedTypes maps. ImportRevitProject then places or
''' updates levels, grids, frames, walls and floors in one transaction and finds their types by
''' those names, so the type routines must run first. Every element goes through Apply, which
''' matches by Revit id, then by name, and creates an element only when no collection is handed in.
''' WrapUpEXRImport ends the command by closing the status form, the log and the XML record and
''' releasing the license.
''' </summary>
Public Class rvtSection
    ''' <summary>
    ''' One per model section: Kind is the frame kind 1 to 4, and Depth and Width become h and b on
    ''' a new concrete type.
    ''' </summary>
    Public Name, FamilyName As String, Kind As Integer, Depth, Width As Double
End Class

' A Revit type: First is its family's name, Second its own.
Public Class PairStrings
    Public First, Second As String
    Public Overrides Function ToString() As String
        ' This text is what the update form shows and compares.
        Return First & ": " & Second
    End Function
    Public Function IsOf(symbol As FamilySymbol) As Boolean
        ' Both names must match exactly, case included, unlike the section names used as keys in
        ' the Choices maps.
        Return symbol.FamilyName = First AndAlso symbol.Name = Second
    End Function
End Class

Public Module Import
    Public Function ImportInitialize(model As S_AutoDeskModel) As Boolean
        ' Frames are imported unless the update form's Accept turns this off.
        ImportFrames = True
        ' A model without levels is refused, and False is returned.
        If model.NumberLevels = 0 Then MsgBox("The model has no level to import.")
        Return model.NumberLevels > 0
    End Function

    ' Revit's format: a group, and the parameter for an element's model name.
    Public Function CreateSharedparameterFile() As Boolean
        Try
            ' The file is written only if missing, so its parameter GUID stays the same between
            ' runs. Each | is replaced by a tab, the format's field separator.
            If Not File.Exists(SharedParametersFileName) Then File.WriteAllLines(SharedParametersFileName, {"# This is a Revit shared parameter file.", "*META|VERSION|MINVERSION", "META|2|1",
                "*GROUP|ID|NAME", "GROUP|1|ZenleLixXCAD", "*PARAM|GUID|NAME|DATATYPE|DATACATEGORY|GROUP|VISIBLE|DESCRIPTION|USERMODIFIABLE",
                "PARAM|" & Guid.NewGuid().ToString() & "|ZenleLixXCAD Name|TEXT||1|1||1"}.Select(Function(line) line.Replace("|", vbTab)))
            pApplication.Application.SharedParametersFilename = SharedParametersFileName
            SharedFileDefined = True
        Catch ex As IOException
        End Try
        ' An IOException leaves SharedFileDefined as it was, so a file defined in an earlier run
        ' still returns True.
        Return SharedFileDefined
    End Function

    Public Function FindByName(type As Type, name As String) As Element
        ' Returns the first element of that class whose name matches exactly, or Nothing.
        Return ElementsOf(type).FirstOrDefault(Function(e) e.Name = name)
    End Function

    Public Function FrameTypes(kind As Integer, Optional elements As ICollection(Of ElementId) = Nothing) As IEnumerable(Of FamilySymbol)
        ' Kind 1 reads column types, and kinds 2 to 4 all read structural framing types. With
        ' elements Nothing, every type is returned.
        Return ElementsOf(GetType(FamilySymbol)).OfCategory(If(kind = 1, BuiltInCategory.OST_StructuralColumns, BuiltInCategory.OST_StructuralFraming)).
            Cast(Of FamilySymbol)().Where(Function(s) elements Is Nothing OrElse elements.Contains(s.Id))
    End Function

    Public Function SelectedTypes(kind As Integer) As Choices
        ' Returns the global map itself, so writes through it persist for the next import.
        Return {SelectedColumnTypes, SelectedBeamTypes, SelectedBraceTypes, SelectedPrecastSlabBeamTypes}(kind - 1)
    End Function

    Public Sub ImportAddZENLELIXMaterial(model As S_AutoDeskModel, replaceExisting As Boolean)
        For Each record In model.Materials
            Dim material As Material = FindByName(GetType(Material), record.Name)
            ' A missing material is created. An existing one is changed only when replaceExisting
            ' is True.
            If material Is Nothing Then
                material = pApplication.ActiveUIDocument.Document.GetElement(Material.Create(pApplication.ActiveUIDocument.Document, record.Name))
            ElseIf Not replaceExisting Then
                Continue For
            End If
            ' The class is turned back into the running language, so "Concrete" becomes "Beton" in
            ' German Revit.
            material.MaterialClass = MaterialClassName(record.MaterialClass, False)
            LogElement("Imported", material)
        Next
    End Sub

    Public Sub ImportGetZENLELIXFloorSections(model As S_AutoDeskModel, replaceExisting As Boolean)
        ' Deck floors are left to the composite-deck routine, which never replaces an existing
        ' type.
        For Each floor In model.Floors.Where(Function(f) Not f.IsDeck)
            ImportLayeredType(GetType(FloorType), floor.SectionName, floor.Thickness, floor.MaterialName, MaterialFunctionAssignment.Structure, replaceExisting)
        Next
    End Sub

    Public Sub ImportGetZENLELIXFloorCompositeDecks(model As S_AutoDeskModel)
        For Each floor In model.Floors.Where(Function(f) f.IsDeck)
            ImportLayeredType(GetType(FloorType), floor.SectionName, floor.Thickness, floor.MaterialName, MaterialFunctionAssignment.StructuralDeck, False)
        Next
    End Sub

    Public Sub ImportGetZENLELIXWallSections(model As S_AutoDeskModel, replaceExisting As Boolean)
        For Each wall In model.Walls
            ImportLayeredType(GetType(WallType), wall.SectionName, wall.Thickness, wall.MaterialName, MaterialFunctionAssignment.Structure, replaceExisting)
        Next
    End Sub

    Private Sub ImportLayeredType(type As Type, name As String, thickness As Double, materialName As String, layer As MaterialFunctionAssignment, replaceExisting As Boolean)
        Dim hostType As HostObjAttributes = FindByName(type, name), material As Element = FindByName(GetType(Material), materialName)
        ' A missing type is made by duplicating the first existing type of that class. Either way
        ' the type ends up with a single layer.
        If hostType Is Nothing Then
            hostType = CType(ElementsOf(type).First(), ElementType).Duplicate(name)
        ElseIf Not replaceExisting Then
            Return
        End If
        ' A material name that is not found gives an invalid id, so the layer has no material.
        hostType.SetCompoundStructure(CompoundStructure.CreateSingleLayerCompoundStructure(layer, thickness, If(material?.Id, ElementId.InvalidElementId)))
        LogElement("Imported", hostType)
    End Sub

    Public Sub ImportGetZENLELIXSections(model As S_AutoDeskModel, concreteBeamsColumns As Sections, concreteBraces As Sections, steelBeamsColumns As Sections, steelBraces As Sections)
        For Each frame In model.Lines.Concat(model.Arcs)
            ' A frame counts as concrete only when a model material of its name has the English
            ' class Concrete; any other or unmatched material counts as steel.
            Dim concrete As Boolean = model.Materials.Any(Function(m) m.Name = frame.MaterialName AndAlso m.MaterialClass = "Concrete")
            ' Braces (kind 3) go to the brace tables, while columns, beams and precast slab beams
            ' share the beams-columns tables.
            Dim table As Sections = If(frame.Kind = 3, If(concrete, concreteBraces, steelBraces), If(concrete, concreteBeamsColumns, steelBeamsColumns))
            table(frame.SectionName) = New rvtSection With {.Name = frame.SectionName, .Kind = frame.Kind, .FamilyName = frame.FamilyName, .Depth = frame.Depth, .Width = frame.Width}
        Next
    End Sub

    ' A section without its chosen type gets one of its family, else of its category.
    Public Sub ImportAddZENLELIXSections(concreteBeamsColumns As Sections, concreteBraces As Sections, steelBeamsColumns As Sections, steelBraces As Sections)
        For Each table In {concreteBeamsColumns, concreteBraces, steelBeamsColumns, steelBraces}
            For Each section In table.Values
                Dim symbols = FrameTypes(section.Kind), chosen As PairStrings = Nothing
                SelectedTypes(section.Kind).TryGetValue(section.Name, chosen)
                ' A saved choice is kept only if that type still exists among the kind's types.
                If chosen IsNot Nothing AndAlso symbols.Any(AddressOf chosen.IsOf) Then Continue For
                ' Otherwise an existing type with the section's family and name is reused.
                Dim symbol As FamilySymbol = symbols.FirstOrDefault(Function(s) s.FamilyName = section.FamilyName AndAlso s.Name = section.Name)
                If symbol Is Nothing Then
                    ' Failing that, the section's name is given to a copy of a type from the
                    ' section's family, or from the first type of the category.
                    symbol = If(symbols.FirstOrDefault(Function(s) s.FamilyName = section.FamilyName), symbols.First()).Duplicate(section.Name)
                    ' Only concrete copies get b and h; steel copies keep the dimensions of the
                    ' type they were copied from.
                    If table Is concreteBeamsColumns OrElse table Is concreteBraces Then
                        symbol.LookupParameter("b")?.Set(section.Width)
                        symbol.LookupParameter("h")?.Set(section.Depth)
                    End If
                    LogElement("Imported", symbol)
                End If
                ' The type found or made becomes the saved choice, and ImportRevitProject uses it
                ' to place the frames.
                SelectedTypes(section.Kind)(section.Name) = New PairStrings With {.First = symbol.FamilyName, .Second = symbol.Name}
            Next
        Next
    End Sub

    ' With elements handed in, only those change and nothing is created.
    Public Sub ImportRevitProject(model As S_AutoDeskModel, elements As ICollection(Of ElementId))
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        ' All changes share one transaction. If an exception comes before Commit, disposing the
        ' transaction rolls everything back.
        Using importTrans As New Transaction(doc, "Import elements")
            importTrans.Start()
            For Each r In model.Levels
                ' Levels match by id, then by name, and an update sets the elevation.
                Apply(r.RevitId, r.Name, elements, Sub(l As Level) l.Elevation = r.Elevation, Function() Level.Create(doc, r.Elevation))
            Next
            For Each r In model.Grids
                ' Grids are never updated. One is created, at Z = 0, only when neither its id nor
                ' its name matches.
                Apply(Of Grid)(r.RevitId, r.Name, elements, Nothing, Function() Grid.Create(doc, Line.CreateBound(New XYZ(r.X1, r.Y1, 0), New XYZ(r.X2, r.Y2, 0))))
            Next
            ' Read after the level pass, so new levels can host frames.
            Dim levels = ElementsOf(GetType(Level)).Cast(Of Level)().OrderBy(Function(l) l.Elevation).ToList()
            ' Frames whose section has no saved type are skipped.
            For Each r In model.Lines.Concat(model.Arcs).Where(Function(f) ImportFrames AndAlso SelectedTypes(f.Kind).ContainsKey(f.SectionName))
                Dim symbol As FamilySymbol = FrameTypes(r.Kind).First(AddressOf SelectedTypes(r.Kind)(r.SectionName).IsOf)
                ' Arc records are rebuilt through start, end and midpoint, and the others as a
                ' line.
                Dim curve As Curve = If(model.Arcs.Contains(r), Arc.Create(ToXYZ(r.P1), ToXYZ(r.P2), ToXYZ(r.PM)), Line.CreateBound(ToXYZ(r.P1), ToXYZ(r.P2)))
                ' The highest level at or below the frame's lower end, else the lowest.
                Dim level As Level = If(levels.LastOrDefault(Function(l) l.Elevation <= Math.Min(r.P1.Z, r.P2.Z) + 0.001), levels.First())
                ' Frames have no name to match, so only the Revit id finds an existing one. Kind 4
                ' is placed as a beam.
                Apply(r.RevitId, Nothing, elements, Sub(f As FamilyInstance) Move(f, curve, symbol.Id),
                      Function() doc.Create.NewFamilyInstance(curve, symbol, level, {StructuralType.Column, StructuralType.Beam, StructuralType.Brace, StructuralType.Beam}(r.Kind - 1)))
            Next
            For Each r In model.Walls
                ' A wall type of that name must already exist.
                Dim type As Element = FindByName(GetType(WallType), r.SectionName), line As Line = Line.CreateBound(ToXYZ(r.P1), ToXYZ(r.P2))
                Apply(r.RevitId, Nothing, elements,
                      Sub(w As Wall)
                          Move(w, line, type.Id)
                          w.LookupParameter("Unconnected Height").Set(r.Height)
                      End Sub,
                      Function() Wall.Create(doc, line, type.Id, FindByName(GetType(Level), r.LevelName).Id, r.Height, 0, False, True))
            Next
            For Each r In model.Floors
                ' The floor lies at the elevation of the level matched by name.
                Dim type As FloorType = FindByName(GetType(FloorType), r.SectionName), level As Level = FindByName(GetType(Level), r.LevelName), z As Double = level.Elevation
                Dim c As XYZ() = {New XYZ(r.X1, r.Y1, z), New XYZ(r.X2, r.Y1, z), New XYZ(r.X2, r.Y2, z), New XYZ(r.X1, r.Y2, z)}
                Dim outline As New CurveArray
                For i As Integer = 0 To 3
                    ' (i + 1) Mod 4 joins the fourth corner back to the first and closes the
                    ' rectangle.
                    outline.Append(Line.CreateBound(c(i), c((i + 1) Mod 4)))
                Next
                ' An existing floor keeps its outline and only changes type.
                Apply(r.RevitId, Nothing, elements, Sub(f As Floor) f.ChangeTypeId(type.Id), Function() doc.Create.NewFloor(outline, type, level, True))
            Next
            importTrans.Commit()
        End Using
    End Sub

    Private Sub Move(element As Element, curve As Curve, typeId As ElementId)
        ' Assigning the curve moves the element in place, so the element must have a curve
        ' location.
        CType(element.Location, LocationCurve).Curve = curve
        element.ChangeTypeId(typeId)
    End Sub

    ' Updates the element of the model's Revit id, else of its name; else creates and names one.
    Private Sub Apply(Of T As Element)(revitId As Integer, name As String, elements As ICollection(Of ElementId), update As Action(Of T), create As Func(Of T))
        ' The id is tried first. An element of another class under that id counts as not found.
        Dim element As T = TryCast(pApplication.ActiveUIDocument.Document.GetElement(New ElementId(revitId)), T)
        ' Frames, walls and floors pass Nothing as the name, which skips this lookup.
        If element Is Nothing AndAlso name IsNot Nothing Then element = TryCast(FindByName(GetType(T), name), T)
        ' For example, a level missing from the document is created in a full import but skipped
        ' in a selected-only one.
        If element Is Nothing AndAlso elements Is Nothing Then
            element = create()
            If name IsNot Nothing Then element.Name = name
            LogElement("Created", element)
        ElseIf element IsNot Nothing AndAlso update IsNot Nothing AndAlso (elements Is Nothing OrElse elements.Contains(element.Id)) Then
            update(element)
            LogElement("Updated", element)
        End If
    End Sub

    Public Function ToXYZ(p As RevitPoint) As XYZ
        Return New XYZ(p.X, p.Y, p.Z)
    End Function

    Public Sub WrapUpEXRImport()
        ' The status form is closed only if it still exists. The log is closed before the XML is
        ' written, and the license is released last.
        If StatusForm IsNot Nothing AndAlso Not StatusForm.IsDisposed Then StatusForm.Close()
        CloseLogFile()
        WriteXMLElements()
        CloseXMLFile()
        ReleaseLicense()
    End Sub
End Module
