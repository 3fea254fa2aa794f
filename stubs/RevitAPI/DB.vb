' Stand-in for the Revit 2017 API's database, in memory. Adding elements or changing types, parameters or
' units outside a started Transaction throws; rolling one back removes what it added.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Namespace Autodesk.Revit.DB

Public Class ElementId
    Public Shared ReadOnly InvalidElementId As New ElementId(-1)
    Public ReadOnly IntegerValue As Integer
    Public Sub New(id As Integer)
        IntegerValue = id
    End Sub
    Public Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is ElementId AndAlso obj.IntegerValue = IntegerValue
    End Function
End Class

Public Class ElementSet
End Class

Public Class View
    Inherits Element
End Class

Public Enum BuiltInCategory
    OST_StructuralColumns
    OST_StructuralFraming
    OST_StructuralFoundation
End Enum

Public Class Parameter
    Friend mOwner As Element, mValue As Double
    Public Function AsDouble() As Double
        Return mValue
    End Function
    Public Function [Set](value As Double) As Boolean
        mOwner.Document.Check()
        mValue = value
        Return True
    End Function
End Class

Public Class BoundingBoxXYZ
    Public Min, Max As XYZ
End Class

Public Class Element
    Public Id As ElementId, Document As Document, LevelId As ElementId, Location As Location, Name As String = ""
    Friend mTypeId As ElementId, mCategory As BuiltInCategory, mPoints As New List(Of XYZ), mParameters As New Dictionary(Of String, Parameter)
    Public Function ChangeTypeId(typeId As ElementId) As ElementId
        Document.Check()
        mTypeId = typeId
        Return Id
    End Function
    Public Function LookupParameter(name As String) As Parameter
        mParameters.TryGetValue(name, LookupParameter)
    End Function
    Public Sub AddParameter(name As String, value As Double)
        mParameters(name) = New Parameter With {.mOwner = Me, .mValue = value}
    End Sub
    ' Around the outline of a floor or area load.
    Public ReadOnly Property BoundingBox(view As View) As BoundingBoxXYZ
        Get
            ' Only floors and loads record points, so every other element, including columns,
            ' beams and walls, gives Nothing here, whereas Revit returns a box for any element
            ' with geometry; the view argument is ignored.
            If mPoints.Count = 0 Then Return Nothing
            Return New BoundingBoxXYZ With {
                .Min = New XYZ(mPoints.Min(Function(p) p.X), mPoints.Min(Function(p) p.Y), mPoints.Min(Function(p) p.Z)),
                .Max = New XYZ(mPoints.Max(Function(p) p.X), mPoints.Max(Function(p) p.Y), mPoints.Max(Function(p) p.Z))}
        End Get
    End Property
End Class

Public Class ElementType
    Inherits Element
    Public FamilyName As String
    ''' <summary>
    ''' No check that the name is unused: Revit throws when a type of that name already exists,
    ''' while here duplicate names are accepted.
    ''' </summary>
    Public Function Duplicate(name As String) As ElementType
        Dim copy As ElementType = MemberwiseClone()
        copy.Name = name
        copy.mParameters = mParameters.ToDictionary(Function(p) p.Key, Function(p) New Parameter With {.mOwner = copy, .mValue = p.Value.mValue})
        Return Document.Add(copy)
    End Function
End Class

Public Enum MaterialFunctionAssignment
    [Structure] = 1
    StructuralDeck = 200
End Enum

Public Class CompoundStructure
    Private mFunction As MaterialFunctionAssignment, mWidth As Double, mMaterialId As ElementId
    Public Shared Function CreateSingleLayerCompoundStructure(layerFunction As MaterialFunctionAssignment, width As Double, materialId As ElementId) As CompoundStructure
        Return New CompoundStructure With {.mFunction = layerFunction, .mWidth = width, .mMaterialId = materialId}
    End Function
    Public Function GetWidth() As Double
        Return mWidth
    End Function
    ''' <summary>
    ''' The layer index is ignored and any index answers with the single layer, where Revit throws
    ''' for an index out of range.
    ''' </summary>
    Public Function GetLayerFunction(layerIdx As Integer) As MaterialFunctionAssignment
        Return mFunction
    End Function
    Public Function GetMaterialId(layerIdx As Integer) As ElementId
        Return mMaterialId
    End Function
End Class

Public Class HostObjAttributes
    Inherits ElementType
    Private mStructure As CompoundStructure
    Public Function GetCompoundStructure() As CompoundStructure
        Return mStructure
    End Function
    Public Sub SetCompoundStructure(layers As CompoundStructure)
        Document.Check()
        mStructure = layers
    End Sub
    ' For the host and the tests: Revit's types come with its template.
    Public Shared Function Create(Of T As {HostObjAttributes, New})(document As Document, name As String, layers As CompoundStructure) As T
        Return document.Add(New T With {.Name = name, .mStructure = layers})
    End Function
End Class

Public Class WallType
    Inherits HostObjAttributes
End Class

Public Class FloorType
    Inherits HostObjAttributes
End Class

Public Class FamilySymbol
    Inherits ElementType
    Friend mMaterialId As ElementId
    Public Shared Function Create(document As Document, familyName As String, name As String, category As BuiltInCategory, materialId As ElementId) As FamilySymbol
        Return document.Add(New FamilySymbol With {.FamilyName = familyName, .Name = name, .mCategory = category, .mMaterialId = materialId})
    End Function
End Class

Public Class Material
    Inherits Element
    Public MaterialClass As String
    Public Shared Function Create(document As Document, name As String) As ElementId
        Return document.Add(New Material With {.Name = name}).Id
    End Function
End Class

Public Class Level
    Inherits Element
    Public Elevation As Double
    Public Shared Function Create(document As Document, elevation As Double) As Level
        Return document.Add(New Level With {.Elevation = elevation})
    End Function
End Class

Public Class Grid
    Inherits Element
    Public Curve As Curve
    Public Shared Function Create(document As Document, line As Line) As Grid
        Return document.Add(New Grid With {.Curve = line})
    End Function
End Class

Public Class Wall
    Inherits Element
    Public ReadOnly Property WallType As WallType
        Get
            Return Document.GetElement(mTypeId)
        End Get
    End Property
    Public ReadOnly Property Width As Double
        Get
            Return WallType.GetCompoundStructure().GetWidth()
        End Get
    End Property
    ''' <summary>
    ''' Only the type, level, curve and height are kept; offset, flip and structural are ignored,
    ''' unlike Revit, which applies them.
    ''' </summary>
    Public Shared Function Create(document As Document, curve As Curve, wallTypeId As ElementId, levelId As ElementId, height As Double, offset As Double, flip As Boolean, structural As Boolean) As Wall
        Dim w As New Wall With {.mTypeId = wallTypeId, .LevelId = levelId, .Location = New LocationCurve With {.Curve = curve}}
        w.AddParameter("Unconnected Height", height)
        Return document.Add(w)
    End Function
End Class

Public Class Floor
    Inherits Element
    Public ReadOnly Property FloorType As FloorType
        Get
            Return Document.GetElement(mTypeId)
        End Get
    End Property
End Class

Public Class FamilyInstance
    Inherits Element
    Public StructuralType As [Structure].StructuralType
    Public ReadOnly Property Symbol As FamilySymbol
        Get
            Return Document.GetElement(mTypeId)
        End Get
    End Property
    Public ReadOnly Property StructuralMaterialId As ElementId
        Get
            Return Symbol.mMaterialId
        End Get
    End Property
End Class

Public Class Location
End Class

Public Class LocationPoint
    Inherits Location
    Public Point As XYZ
End Class

Public Class LocationCurve
    Inherits Location
    Public Curve As Curve
End Class

Public Class XYZ
    Public ReadOnly X, Y, Z As Double
    Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x : Me.Y = y : Me.Z = z
    End Sub
    Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
        Return New XYZ(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
    End Operator
    Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
        Return a + b * -1
    End Operator
    Public Shared Operator *(a As XYZ, k As Double) As XYZ
        Return New XYZ(a.X * k, a.Y * k, a.Z * k)
    End Operator
    Public Function DotProduct(b As XYZ) As Double
        Return X * b.X + Y * b.Y + Z * b.Z
    End Function
    Public Function CrossProduct(b As XYZ) As XYZ
        Return New XYZ(Y * b.Z - Z * b.Y, Z * b.X - X * b.Z, X * b.Y - Y * b.X)
    End Function
End Class

Public MustInherit Class Curve
    Protected mEnds(1) As XYZ
    Public Function GetEndPoint(index As Integer) As XYZ
        Return mEnds(index)
    End Function
    Public MustOverride Function Evaluate(parameter As Double, normalized As Boolean) As XYZ
End Class

Public Class Line
    Inherits Curve
    Public Shared Function CreateBound(endpoint1 As XYZ, endpoint2 As XYZ) As Line
        Return New Line With {.mEnds = {endpoint1, endpoint2}}
    End Function
    ''' <summary>
    ''' Both curves read parameter as a fraction of the curve whatever normalized says; Revit reads
    ''' an unnormalized parameter as a length along a line or an angle in radians on an arc.
    ''' </summary>
    Public Overrides Function Evaluate(parameter As Double, normalized As Boolean) As XYZ
        Return mEnds(0) + (mEnds(1) - mEnds(0)) * parameter
    End Function
End Class

Public Class Arc
    Inherits Curve
    ' Centre, radii to the start and a quarter turn on, angle swept to end1.
    Private mCenter, mU, mV As XYZ, mAngle As Double
    ''' <summary>
    ''' Three collinear points make n zero and leave NaN coordinates here, while Revit throws.
    ''' </summary>
    Public Shared Function Create(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ) As Arc
        Dim a As XYZ = end0 - pointOnArc, b As XYZ = end1 - pointOnArc, n As XYZ = a.CrossProduct(b)
        Dim arc As New Arc With {.mEnds = {end0, end1}}
        arc.mCenter = pointOnArc + (b * a.DotProduct(a) - a * b.DotProduct(b)).CrossProduct(n) * (1 / (2 * n.DotProduct(n)))
        arc.mU = end0 - arc.mCenter
        arc.mV = arc.mU.CrossProduct(n) * (1 / Math.Sqrt(n.DotProduct(n)))
        Dim e As XYZ = end1 - arc.mCenter
        arc.mAngle = Math.Atan2(e.DotProduct(arc.mV), e.DotProduct(arc.mU))
        If arc.mAngle <= 0 Then arc.mAngle += 2 * Math.PI
        Return arc
    End Function
    Public Overrides Function Evaluate(parameter As Double, normalized As Boolean) As XYZ
        Return mCenter + mU * Math.Cos(parameter * mAngle) + mV * Math.Sin(parameter * mAngle)
    End Function
End Class

Public Class CurveArray
    Inherits List(Of Curve)
    Public Sub Append(curve As Curve)
        Add(curve)
    End Sub
End Class

Public Class Document
    Friend mElements As New List(Of Element), mOpenTransactions As Integer, mUnits As New Units(UnitSystem.Imperial)
    Public ReadOnly PathName, Title As String, Create As Creation.Document
    Public Sub New(pathName As String, title As String)
        Me.PathName = pathName : Me.Title = title : Create = New Creation.Document With {.mDoc = Me}
    End Sub
    Public Function GetElement(id As ElementId) As Element
        Return mElements.Find(Function(e) e.Id.Equals(id))
    End Function
    Public Function GetUnits() As Units
        Return mUnits
    End Function
    Public Sub SetUnits(units As Units)
        Check()
        mUnits = units
    End Sub
    Friend Sub Check()
        If mOpenTransactions = 0 Then Throw New InvalidOperationException("Attempt to modify the model outside of transaction.")
    End Sub
    Friend Function Add(Of T As Element)(e As T) As T
        Check()
        e.Document = Me
        e.Id = New ElementId(If(mElements.Count = 0, 1, mElements.Last().Id.IntegerValue + 1))
        mElements.Add(e)
        Return e
    End Function
End Class

Public Enum TransactionStatus
    Started
    Committed
End Enum

Public Class TransactionGroup
    Implements IDisposable
    ' -1 when not started.
    Protected mDoc As Document, mName As String, mOpens As Integer, mStart As Integer = -1
    Public Sub New(document As Document, Optional name As String = "")
        mDoc = document : mName = name
    End Sub
    Public Function Start(name As String) As TransactionStatus
        mStart = mDoc.mElements.Count
        mDoc.mOpenTransactions += mOpens
        Return TransactionStatus.Started
    End Function
    ''' <summary>
    ''' Rolling back only removes elements added since Start, so changed parameters, types, units
    ''' and names stay, whereas Revit undoes every change; Commit or Dispose without Start does
    ''' nothing here instead of throwing.
    ''' </summary>
    Private Sub Finish(rollBack As Boolean)
        If mStart < 0 Then Return
        mDoc.mOpenTransactions -= mOpens
        If rollBack Then mDoc.mElements.RemoveRange(mStart, mDoc.mElements.Count - mStart)
        mStart = -1
    End Sub
    Public Function Commit() As TransactionStatus
        Finish(False)
        Return TransactionStatus.Committed
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        Finish(True)
    End Sub
End Class

' A group that, while started, lets the document change.
Public Class Transaction
    Inherits TransactionGroup
    Public Sub New(document As Document, name As String)
        MyBase.New(document, name)
        mOpens = 1
    End Sub
    Public Overloads Function Start() As TransactionStatus
        Return Start(mName)
    End Function
End Class

Public Class FilteredElementCollector
    Inherits List(Of Element)
    ''' <summary>
    ''' Iterating without a filter is allowed here, while Revit throws for a collector that has none
    ''' applied.
    ''' </summary>
    Public Sub New(document As Document, Optional elementIds As ICollection(Of ElementId) = Nothing)
        MyBase.New(document.mElements.Where(Function(e) elementIds Is Nothing OrElse elementIds.Contains(e.Id)))
    End Sub
    Private Function Keep(test As Predicate(Of Element)) As FilteredElementCollector
        RemoveAll(Function(e) Not test(e))
        Return Me
    End Function
    Public Function OfClass(type As Type) As FilteredElementCollector
        Return Keep(AddressOf type.IsInstanceOfType)
    End Function
    Public Function OfCategory(category As BuiltInCategory) As FilteredElementCollector
        Return Keep(Function(e) e.mCategory = category)
    End Function
    Public Function WhereElementIsElementType() As FilteredElementCollector
        Return Keep(Function(e) TypeOf e Is ElementType)
    End Function
    Public Function WhereElementIsNotElementType() As FilteredElementCollector
        Return Keep(Function(e) Not TypeOf e Is ElementType)
    End Function
    Public Function GetElementCount() As Integer
        Return Count
    End Function
End Class

Public Enum UnitSystem
    Metric
    Imperial
End Enum

Public Enum UnitType
    UT_Force
End Enum

Public Enum DisplayUnitType
    DUT_KILONEWTONS
    DUT_KIPS
    DUT_KILONEWTONS_PER_METER
    DUT_KILONEWTONS_PER_SQUARE_METER
End Enum

Public Class FormatOptions
    Public DisplayUnits As DisplayUnitType
End Class

' Forces only: kips in an imperial project, kilonewtons in a metric one.
Public Class Units
    Private mForce As DisplayUnitType
    Public Sub New(system As UnitSystem)
        mForce = If(system = UnitSystem.Imperial, DisplayUnitType.DUT_KIPS, DisplayUnitType.DUT_KILONEWTONS)
    End Sub
    ''' <summary>
    ''' The unit type is ignored and force options come back for any request, unlike Revit's Units,
    ''' which holds options per unit type.
    ''' </summary>
    Public Function GetFormatOptions(unitType As UnitType) As FormatOptions
        Return New FormatOptions With {.DisplayUnits = mForce}
    End Function
End Class

' Revit's internal units are feet, kilograms and seconds: a force is in kg*ft/s2.
Public Class UnitUtils
    Private Shared ReadOnly Factors As New Dictionary(Of DisplayUnitType, Double) From {
        {DisplayUnitType.DUT_KILONEWTONS, 1000 / 0.3048}, {DisplayUnitType.DUT_KIPS, 4448.2216152605 / 0.3048},
        {DisplayUnitType.DUT_KILONEWTONS_PER_METER, 1000}, {DisplayUnitType.DUT_KILONEWTONS_PER_SQUARE_METER, 1000 * 0.3048}}
    Public Shared Function ConvertFromInternalUnits(value As Double, displayUnit As DisplayUnitType) As Double
        Return value / Factors(displayUnit)
    End Function
    Public Shared Function ConvertToInternalUnits(value As Double, displayUnit As DisplayUnitType) As Double
        Return value * Factors(displayUnit)
    End Function
End Class
End Namespace

Namespace Autodesk.Revit.Creation
Public Class Document
    Friend mDoc As DB.Document
    Public Function NewFamilyInstance(curve As Curve, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
        Return Place(New LocationCurve With {.Curve = curve}, symbol, level, structuralType)
    End Function
    Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
        Return Place(New LocationPoint With {.Point = location}, symbol, level, structuralType)
    End Function
    ''' <summary>
    ''' No check that the symbol is active, though Revit throws when placing an inactive
    ''' FamilySymbol.
    ''' </summary>
    Private Function Place(location As Location, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
        Return mDoc.Add(New FamilyInstance With {.Location = location, .mTypeId = symbol.Id, .mCategory = symbol.mCategory, .LevelId = level.Id, .StructuralType = structuralType})
    End Function
    ''' <summary>
    ''' The profile is not checked to be a closed loop, as Revit requires, and structural is
    ''' ignored; only the curve end points are kept, for the bounding box.
    ''' </summary>
    Public Function NewFloor(profile As CurveArray, floorType As FloorType, level As Level, structural As Boolean) As Floor
        Dim floor As New Floor With {.mTypeId = floorType.Id, .LevelId = level.Id}
        floor.mPoints.AddRange(profile.SelectMany(Function(c) {c.GetEndPoint(0), c.GetEndPoint(1)}))
        Return mDoc.Add(floor)
    End Function
End Class
End Namespace
