' The .EXR model file exchanged with ZenleLixXCAD: a header, then the 13 tables, each as its count
' and its records. Lengths are in feet; forces in the units that ForceUnits names.
Public Structure RevitPoint
    Public X, Y, Z As Double
End Structure

Public Structure RevitLevel
    Public RevitId As Integer, Name As String, Elevation As Double
End Structure

Public Structure RevitGrid
    Public RevitId As Integer, Name As String, X1, Y1, X2, Y2 As Double
End Structure

' Kind: 1 column, 2 beam, 3 brace, 4 precast slab beam. PM, a point halfway along, is kept for arcs.
Public Structure RevitFrame
    Public RevitId, Kind As Integer, FamilyName, SectionName, MaterialName As String, Depth, Width As Double, P1, P2, PM As RevitPoint
End Structure

Public Structure RevitWall
    Public RevitId As Integer, SectionName, MaterialName As String, Thickness As Double, LevelName As String, Height As Double, P1, P2 As RevitPoint
End Structure

' X1, Y1 to X2, Y2 is the floor's bounding rectangle.
Public Structure RevitFloor
    Public RevitId As Integer, SectionName, MaterialName As String, Thickness As Double, IsDeck As Boolean, LevelName As String, X1, Y1, X2, Y2 As Double
End Structure

Public Structure RevitFooting
    Public RevitId As Integer, FamilyName, SectionName As String, P As RevitPoint
End Structure

Public Structure RevitMaterial
    Public Name, MaterialClass As String
End Structure

Public Structure RevitLoadCase
    Public Name, Nature As String
End Structure

' Formula is like 1.2*Dead + 1.6*Live.
Public Structure RevitLoadCombo
    Public Name, Formula As String
End Structure

' A point load has P1 = P2; an area load has the corners of its bounding box.
Public Structure RevitLoad
    Public RevitId As Integer, CaseName As String, P1, P2 As RevitPoint, Fx, Fy, Fz As Double
End Structure

Public Class S_AutoDeskModel
    Public VersionNo, IsRevitModelAvailable, ModelAvailable, IsUpdatingETABSModel, SelectedObjectOnly, ForceUnits As Integer
    Public Version, ProjectName As String
    Public NumberLevels, NumberLines, NumberWalls, NumberGrids, NumberFloors, NumberFootings, NumberArcs, NumberMaterials, NumberLoadCases, NumberLoadCombos, NumberPointLoads, NumberLineLoads, NumberAreaLoads As Integer
    Public Levels() As RevitLevel, Lines(), Arcs() As RevitFrame, Walls() As RevitWall, Grids() As RevitGrid, Floors() As RevitFloor
    Public Footings() As RevitFooting, Materials() As RevitMaterial, LoadCases() As RevitLoadCase, LoadCombos() As RevitLoadCombo
    Public PointLoads(), LineLoads(), AreaLoads() As RevitLoad

    ' The 13 tables, in the order of the file.
    Public Shared ReadOnly TableNames As String() = {"Levels", "Lines", "Walls", "Grids", "Floors", "Footings", "Arcs", "Materials", "LoadCases", "LoadCombos", "PointLoads", "LineLoads", "AreaLoads"}

    Public Sub Initialize()
        For Each name In TableNames
            SetTable(name, Array.CreateInstance(GetType(S_AutoDeskModel).GetField(name).FieldType.GetElementType(), 0))
        Next
    End Sub

    Public Function GetTable(name As String) As Array
        Return GetType(S_AutoDeskModel).GetField(name).GetValue(Me)
    End Function

    Public Sub SetTable(name As String, table As Array)
        GetType(S_AutoDeskModel).GetField(name).SetValue(Me, table)
        GetType(S_AutoDeskModel).GetField("Number" & name).SetValue(Me, table.Length)
    End Sub

    Public Sub SetRevitLevels(count As Integer, table() As RevitLevel, forceUnits As DisplayUnitType, projectName As String)
        NumberLevels = count : Levels = table : Me.ForceUnits = forceUnits : Me.ProjectName = projectName
    End Sub
    Public Sub SetRevitLines(count As Integer, table() As RevitFrame)
        NumberLines = count : Lines = table
    End Sub
    Public Sub SetRevitWalls(count As Integer, table() As RevitWall)
        NumberWalls = count : Walls = table
    End Sub
    Public Sub SetRevitGrids(count As Integer, table() As RevitGrid)
        NumberGrids = count : Grids = table
    End Sub
    Public Sub SetRevitFloors(count As Integer, table() As RevitFloor)
        NumberFloors = count : Floors = table
    End Sub
    Public Sub SetRevitFootings(count As Integer, table() As RevitFooting)
        NumberFootings = count : Footings = table
    End Sub
    Public Sub SetRevitArcs(count As Integer, table() As RevitFrame)
        NumberArcs = count : Arcs = table
    End Sub
    Public Sub SetRevitMaterials(count As Integer, table() As RevitMaterial)
        NumberMaterials = count : Materials = table
    End Sub
    Public Sub SetRevitLoadCases(count As Integer, table() As RevitLoadCase)
        NumberLoadCases = count : LoadCases = table
    End Sub
    Public Sub SetRevitLoadCombos(count As Integer, table() As RevitLoadCombo)
        NumberLoadCombos = count : LoadCombos = table
    End Sub
    Public Sub SetRevitPointLoads(count As Integer, table() As RevitLoad)
        NumberPointLoads = count : PointLoads = table
    End Sub
    Public Sub SetRevitLineLoads(count As Integer, table() As RevitLoad)
        NumberLineLoads = count : LineLoads = table
    End Sub
    Public Sub SetRevitAreaLoads(count As Integer, table() As RevitLoad)
        NumberAreaLoads = count : AreaLoads = table
    End Sub
End Class

Public Module ModelFile
    ' The file's first value; a file that starts with another is not a model file.
    Public Const ModelFileVersion As Integer = 3

    Public Sub SaveAutoDeskModel(model As S_AutoDeskModel, fileNumber As Integer)
        FilePut(fileNumber, model.VersionNo)
        For Each value As Object In {model.Version, model.IsRevitModelAvailable, model.ModelAvailable, model.IsUpdatingETABSModel, model.SelectedObjectOnly, model.ForceUnits, model.ProjectName}
            FilePutObject(fileNumber, value)
        Next
        For Each name In S_AutoDeskModel.TableNames
            Dim count As Integer = CallByName(model, "Number" & name, CallType.Get), table As Array = model.GetTable(name)
            FilePut(fileNumber, count)
            For i As Integer = 0 To count - 1
                FilePut(fileNumber, CType(table.GetValue(i), ValueType))
            Next
        Next
    End Sub

    Public Function OpenAutoDeskModel(model As S_AutoDeskModel, fileNumber As Integer) As Boolean
        With model
            FileGet(fileNumber, .VersionNo)
            If .VersionNo <> ModelFileVersion Then
                MsgBox("This file is not a ZenleLixXCAD model file of version " & ModelFileVersion & ".")
                Return False
            End If
            FileGetObject(fileNumber, .Version) : FileGetObject(fileNumber, .IsRevitModelAvailable) : FileGetObject(fileNumber, .ModelAvailable)
            FileGetObject(fileNumber, .IsUpdatingETABSModel) : FileGetObject(fileNumber, .SelectedObjectOnly) : FileGetObject(fileNumber, .ForceUnits)
            FileGetObject(fileNumber, .ProjectName)
        End With
        model.Initialize()
        For Each name In S_AutoDeskModel.TableNames
            Dim count As Integer
            FileGet(fileNumber, count)
            Dim table As Array = Array.CreateInstance(model.GetTable(name).GetType().GetElementType(), count)
            For i As Integer = 0 To count - 1
                Dim record As ValueType = table.GetValue(i)
                FileGet(fileNumber, record)
                table.SetValue(record, i)
            Next
            model.SetTable(name, table)
        Next
        Return True
    End Function
End Module
