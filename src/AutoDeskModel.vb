' The .EXR model file: a header and 13 tables. Lengths in feet, forces in ForceUnits.
Public Structure RevitPoint
    ''' <summary>
    ''' Filled from Revit XYZ values by ToPoint and turned back by ToXYZ, component for component,
    ''' with no unit conversion.
    ''' </summary>
    Public X, Y, Z As Double
End Structure

Public Structure RevitLevel
    Public RevitId As Integer, Name As String, Elevation As Double
End Structure

Public Structure RevitGrid
    ''' <summary>
    ''' Only the X and Y of a grid's two end points are kept, and the import rebuilds the grid at Z
    ''' = 0.
    ''' </summary>
    Public RevitId As Integer, Name As String, X1, Y1, X2, Y2 As Double
End Structure

' Kind: 1 column, 2 beam, 3 brace, 4 precast slab beam. PM: the point halfway along.
Public Structure RevitFrame
    ''' <summary>
    ''' Lines and Arcs share this record: an arc is rebuilt through P1, PM and P2, and a straight
    ''' frame from P1 and P2 alone. Depth and Width come from the type's h and b parameters, and are
    ''' 0 when the type lacks them.
    ''' </summary>
    Public RevitId, Kind As Integer, FamilyName, SectionName, MaterialName As String, Depth, Width As Double, P1, P2, PM As RevitPoint
End Structure

Public Structure RevitWall
    ''' <summary>
    ''' Height is the wall's Unconnected Height parameter, 0 when absent. SectionName and LevelName
    ''' are matched by name on import.
    ''' </summary>
    Public RevitId As Integer, SectionName, MaterialName As String, Thickness As Double, LevelName As String, Height As Double, P1, P2 As RevitPoint
End Structure

Public Structure RevitFloor
    ''' <summary>
    ''' X1,Y1 and X2,Y2 are the plan bounding box, so a floor of any outline comes back as a
    ''' rectangle. IsDeck decides which of the two floor-type import routines makes its type.
    ''' </summary>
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

Public Structure RevitLoadCombo
    Public Name, Formula As String
End Structure

Public Structure RevitLoad
    ''' <summary>
    ''' A point load stores its point as both P1 and P2. An area load stores its bounding-box
    ''' corners.
    ''' </summary>
    Public RevitId As Integer, CaseName As String, P1, P2 As RevitPoint, Fx, Fy, Fz As Double
End Structure

Public Class S_AutoDeskModel
    ''' <summary>
    ''' VersionNo is written on its own ahead of the header. The other header members are saved and
    ''' read by name through HeaderNames, so renaming one of them breaks both save and open.
    ''' </summary>
    Public VersionNo, IsRevitModelAvailable, ModelAvailable, IsUpdatingETABSModel, SelectedObjectOnly, ForceUnits As Integer
    Public Version, ProjectName As String
    ''' <summary>
    ''' Each count must equal its table's length, because SaveAutoDeskModel writes that many
    ''' records. Each name must be Number plus a TableNames entry, since the counts are found by
    ''' reflection.
    ''' </summary>
    Public NumberLevels, NumberLines, NumberWalls, NumberGrids, NumberFloors, NumberFootings, NumberArcs, NumberMaterials, NumberLoadCases, NumberLoadCombos, NumberPointLoads, NumberLineLoads, NumberAreaLoads As Integer
    Public Levels() As RevitLevel, Lines(), Arcs() As RevitFrame, Walls() As RevitWall, Grids() As RevitGrid, Floors() As RevitFloor
    Public Footings() As RevitFooting, Materials() As RevitMaterial, LoadCases() As RevitLoadCase, LoadCombos() As RevitLoadCombo
    Public PointLoads(), LineLoads(), AreaLoads() As RevitLoad

    ''' <summary>
    ''' Sets the order of the tables in the file and names each table's field. Every entry needs an
    ''' array field and a Number field here, plus RevitProject and NumberRevitProject fields in
    ''' Globals.
    ''' </summary>
    Public Shared ReadOnly TableNames As String() = {"Levels", "Lines", "Walls", "Grids", "Floors", "Footings", "Arcs", "Materials", "LoadCases", "LoadCombos", "PointLoads", "LineLoads", "AreaLoads"}

    ''' <summary>
    ''' Gives every table an empty array and a count of 0, so loops over the arrays need no Nothing
    ''' check.
    ''' </summary>
    Public Sub Initialize()
        For Each name In TableNames
            SetTable(name, NewTable(name, 0))
        Next
    End Sub

    Public Shared Function NewTable(name As String, count As Integer) As Array
        ' Takes the named field's array type and makes an array of its element type. For example,
        ' NewTable("Walls", 3) gives three default RevitWall records. A name with no such field
        ' throws a NullReferenceException.
        Return Array.CreateInstance(GetType(S_AutoDeskModel).GetField(name).FieldType.GetElementType(), count)
    End Function

    Public Sub SetTable(name As String, table As Array)
        GetType(S_AutoDeskModel).GetField(name).SetValue(Me, table)
        ' Keeps the count equal to the array's length. A Nothing table throws here, after the
        ' array field has already been set.
        GetType(S_AutoDeskModel).GetField("Number" & name).SetValue(Me, table.Length)
    End Sub

    Public Sub SetRevitLevels(count As Integer, table() As RevitLevel, forceUnits As DisplayUnitType, projectName As String)
        ' Besides the levels, this also stores the project's force unit and name.
        NumberLevels = count : Levels = table : Me.ForceUnits = forceUnits : Me.ProjectName = projectName
    End Sub
    ''' <summary>
    ''' Each of these setters stores the count as given rather than taking it from the table, so
    ''' callers must pass the table's length.
    ''' </summary>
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
    ''' <summary>
    ''' This order is the header's order in the file. Each entry is read and written with
    ''' CallByName, so it must name a public member of S_AutoDeskModel.
    ''' </summary>
    Private ReadOnly HeaderNames As String() = {"Version", "IsRevitModelAvailable", "ModelAvailable", "IsUpdatingETABSModel", "SelectedObjectOnly", "ForceUnits", "ProjectName"}

    ' A model file starts with VersionNo 3.
    Public Sub SaveAutoDeskModel(model As S_AutoDeskModel, fileNumber As Integer)
        ' VersionNo goes first as a plain Integer, so OpenAutoDeskModel can check it before
        ' reading anything else.
        FilePut(fileNumber, model.VersionNo)
        For Each name In HeaderNames
            ' FilePutObject stores each value together with its type, which lets FileGetObject
            ' read it back without knowing the type beforehand.
            FilePutObject(fileNumber, CallByName(model, name, CallType.Get))
        Next
        For Each name In S_AutoDeskModel.TableNames
            ' Each table is written as its count followed by that many records. The count field,
            ' not the array's length, decides how many records are written.
            Dim count As Integer = CallByName(model, "Number" & name, CallType.Get)
            FilePut(fileNumber, count)
            For i As Integer = 0 To count - 1
                ' Each element is passed as a ValueType, so FilePut writes the structure's fields
                ' in order.
                FilePut(fileNumber, CType(CallByName(model, name, CallType.Get)(i), ValueType))
            Next
        Next
    End Sub

    Public Function OpenAutoDeskModel(model As S_AutoDeskModel, fileNumber As Integer) As Boolean
        ' On a mismatch, reading stops at once and False is returned; only VersionNo has changed.
        FileGet(fileNumber, model.VersionNo)
        If model.VersionNo <> 3 Then
            MsgBox("This file is not a ZenleLixXCAD model file of version 3.")
            Return False
        End If
        For Each name In HeaderNames
            Dim value As Object = Nothing
            FileGetObject(fileNumber, value)
            ' Header values are assigned back through late binding, in the same order they were
            ' saved.
            CallByName(model, name, CallType.Let, value)
        Next
        For Each name In S_AutoDeskModel.TableNames
            Dim count As Integer
            FileGet(fileNumber, count)
            ' The table is created at the stored count before any record is read. A count of 0
            ' gives an empty array, as Initialize does.
            Dim table As Array = S_AutoDeskModel.NewTable(name, count)
            For i As Integer = 0 To count - 1
                ' GetValue yields a boxed default record of the element type, which tells FileGet
                ' which structure to read. SetValue then stores the record back into the array.
                Dim record As ValueType = table.GetValue(i)
                FileGet(fileNumber, record)
                table.SetValue(record, i)
            Next
            ' SetTable also sets the matching Number field from the array's length.
            model.SetTable(name, table)
        Next
        Return True
    End Function
End Module
