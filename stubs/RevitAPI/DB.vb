' Stand-in for the Revit 2017 API's database part: a plain in-memory document with only the members
' that WeldeLio, the host and the tests call, under Revit's names; not Autodesk's code. As in Revit,
' a change outside a started Transaction throws, and a Transaction or TransactionGroup disposed
' without Commit rolls back the elements added since it started.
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
    Public Overrides Function GetHashCode() As Integer
        Return IntegerValue
    End Function
End Class

Public Class ElementSet
End Class

Public Class View
    Inherits Element
End Class

Public Enum BuiltInCategory
    OST_StructuralColumns = -2001330
    OST_StructuralFraming = -2001320
    OST_StructuralFoundation = -2001300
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
    Public Min As XYZ, Max As XYZ
End Class

Public Class Element
    Public Id As ElementId, Document As Document, LevelId As ElementId = ElementId.InvalidElementId
    Public Location As Location
    Friend mName As String = "", mTypeId As ElementId, mCategory As BuiltInCategory, mPoints As New List(Of XYZ)
    Friend mParameters As New Dictionary(Of String, Parameter)
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            Document.Check()
            mName = value
        End Set
    End Property
    Public Function ChangeTypeId(typeId As ElementId) As ElementId
        Document.Check()
        mTypeId = typeId
        Return Id
    End Function
    Public Function LookupParameter(name As String) As Parameter
        Return If(mParameters.ContainsKey(name), mParameters(name), Nothing)
    End Function
    ' Only the host and the tests give elements parameters; the add-in reads and sets them.
    Public Sub AddParameter(name As String, value As Double)
        mParameters(name) = New Parameter With {.mOwner = Me, .mValue = value}
    End Sub
    ' The box around the element's location or outline; Nothing for an element without geometry.
    Public ReadOnly Property BoundingBox(view As View) As BoundingBoxXYZ
        Get
            Dim pts As New List(Of XYZ)(mPoints)
            If TypeOf Location Is LocationPoint Then pts.Add(CType(Location, LocationPoint).Point)
            If TypeOf Location Is LocationCurve Then pts.AddRange(CType(Location, LocationCurve).Curve.Points())
            If pts.Count = 0 Then Return Nothing
            Return New BoundingBoxXYZ With {
                .Min = New XYZ(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                .Max = New XYZ(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z))}
        End Get
    End Property
End Class

Public Class ElementType
    Inherits Element
    Public FamilyName As String = ""
    Public Function Duplicate(name As String) As ElementType
        Dim copy As ElementType = MemberwiseClone()
        copy.mName = name
        copy.mParameters = New Dictionary(Of String, Parameter)
        For Each p In mParameters
            copy.AddParameter(p.Key, p.Value.mValue)
        Next
        Return Document.Add(copy)
    End Function
End Class

Public Enum MaterialFunctionAssignment
    None = 0
    [Structure] = 1
    StructuralDeck = 200
End Enum

' A single layer is all that the add-in builds and reads.
Public Class CompoundStructure
    Private mFunction As MaterialFunctionAssignment, mWidth As Double, mMaterialId As ElementId
    Public Shared Function CreateSingleLayerCompoundStructure(layerFunction As MaterialFunctionAssignment, width As Double, materialId As ElementId) As CompoundStructure
        If width <= 0 Then Throw New ArgumentOutOfRangeException("width")
        Return New CompoundStructure With {.mFunction = layerFunction, .mWidth = width, .mMaterialId = materialId}
    End Function
    Public Function GetWidth() As Double
        Return mWidth
    End Function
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
    ' Revit brings its types with the project template; the host and the tests make them.
    Public Shared Function Create(Of T As {HostObjAttributes, New})(document As Document, name As String, layers As CompoundStructure) As T
        Return document.Add(New T With {.mName = name, .mStructure = layers})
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
        Return document.Add(New FamilySymbol With {.FamilyName = familyName, .mName = name, .mCategory = category, .mMaterialId = materialId})
    End Function
End Class

Public Class Material
    Inherits Element
    Private mClass As String = ""
    Public Property MaterialClass As String
        Get
            Return mClass
        End Get
        Set(value As String)
            Document.Check()
            mClass = value
        End Set
    End Property
    Public Shared Function Create(document As Document, name As String) As ElementId
        Return document.Add(New Material With {.mName = name}).Id
    End Function
End Class

Public Class Level
    Inherits Element
    Private mElevation As Double
    Public Property Elevation As Double
        Get
            Return mElevation
        End Get
        Set(value As Double)
            Document.Check()
            mElevation = value
        End Set
    End Property
    Public Shared Function Create(document As Document, elevation As Double) As Level
        Return document.Add(New Level With {.mElevation = elevation})
    End Function
End Class

Public Class Grid
    Inherits Element
    Public ReadOnly Property Curve As Curve
        Get
            Return CType(Location, LocationCurve).Curve
        End Get
    End Property
    Public Shared Function Create(document As Document, line As Line) As Grid
        Return document.Add(New Grid With {.Location = New LocationCurve(line)})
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
    Public Shared Function Create(document As Document, curve As Curve, wallTypeId As ElementId, levelId As ElementId, height As Double, offset As Double, flip As Boolean, structural As Boolean) As Wall
        Dim w As New Wall With {.mTypeId = wallTypeId, .LevelId = levelId, .Location = New LocationCurve(curve)}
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
    Public ReadOnly StructuralType As [Structure].StructuralType
    Friend Sub New(symbol As FamilySymbol, level As Level, type As [Structure].StructuralType, location As Location)
        mTypeId = symbol.Id : mCategory = symbol.mCategory : LevelId = level.Id : StructuralType = type : Me.Location = location
    End Sub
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
    Friend mOwner As Element
End Class

Public Class LocationPoint
    Inherits Location
    Public Point As XYZ
End Class

Public Class LocationCurve
    Inherits Location
    Private mCurve As Curve
    Public Sub New(curve As Curve)
        mCurve = curve
    End Sub
    Public Property Curve As Curve
        Get
            Return mCurve
        End Get
        Set(value As Curve)
            mOwner.Document.Check()
            mCurve = value
        End Set
    End Property
End Class

Public Class XYZ
    Public ReadOnly X As Double, Y As Double, Z As Double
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
    Public Function Normalize() As XYZ
        Return Me * (1 / Math.Sqrt(DotProduct(Me)))
    End Function
End Class

Public MustInherit Class Curve
    Protected mEnds(1) As XYZ
    Public Function GetEndPoint(index As Integer) As XYZ
        Return mEnds(index)
    End Function
    ' Only normalized parameters, from 0 at the start to 1 at the end, are called.
    Public MustOverride Function Evaluate(parameter As Double, normalized As Boolean) As XYZ
    Friend Function Points() As XYZ()
        Return {mEnds(0), Evaluate(0.25, True), Evaluate(0.5, True), Evaluate(0.75, True), mEnds(1)}
    End Function
End Class

Public Class Line
    Inherits Curve
    Public Shared Function CreateBound(endpoint1 As XYZ, endpoint2 As XYZ) As Line
        Return New Line With {.mEnds = {endpoint1, endpoint2}}
    End Function
    Public Overrides Function Evaluate(parameter As Double, normalized As Boolean) As XYZ
        Return mEnds(0) + (mEnds(1) - mEnds(0)) * parameter
    End Function
End Class

Public Class Arc
    Inherits Curve
    ' The centre, the radius, unit vectors from the centre to the start and a quarter turn on, and
    ' the angle swept from end0 through pointOnArc to end1.
    Private mCenter As XYZ, mRadius As Double, mU As XYZ, mV As XYZ, mAngle As Double
    Public Shared Function Create(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ) As Arc
        Dim a As XYZ = end0 - pointOnArc, b As XYZ = end1 - pointOnArc, n As XYZ = a.CrossProduct(b)
        Dim arc As New Arc With {.mEnds = {end0, end1}}
        arc.mCenter = pointOnArc + (b * a.DotProduct(a) - a * b.DotProduct(b)).CrossProduct(n) * (1 / (2 * n.DotProduct(n)))
        arc.mRadius = Math.Sqrt((end0 - arc.mCenter).DotProduct(end0 - arc.mCenter))
        arc.mU = (end0 - arc.mCenter).Normalize()
        arc.mV = n.Normalize().CrossProduct(arc.mU) * -1
        Dim e As XYZ = end1 - arc.mCenter
        arc.mAngle = Math.Atan2(e.DotProduct(arc.mV), e.DotProduct(arc.mU))
        If arc.mAngle <= 0 Then arc.mAngle += 2 * Math.PI
        Return arc
    End Function
    Public Overrides Function Evaluate(parameter As Double, normalized As Boolean) As XYZ
        Return mCenter + (mU * Math.Cos(parameter * mAngle) + mV * Math.Sin(parameter * mAngle)) * mRadius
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
    Public ReadOnly PathName As String, Title As String, Create As Creation.Document
    ' Revit opens documents from files; the host and the tests make them empty.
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
        If e.Location IsNot Nothing Then e.Location.mOwner = e
        mElements.Add(e)
        Return e
    End Function
End Class

Public Enum TransactionStatus
    Uninitialized = 0
    Started = 1
    RolledBack = 2
    Committed = 3
End Enum

Public Class TransactionGroup
    Implements IDisposable
    Protected mDoc As Document, mName As String, mStatus As TransactionStatus, mMark As Integer, mOpens As Integer
    Public Sub New(document As Document, Optional name As String = "")
        mDoc = document : mName = name
    End Sub
    Public Function Start(name As String) As TransactionStatus
        mMark = mDoc.mElements.Count
        mDoc.mOpenTransactions += mOpens
        mStatus = TransactionStatus.Started
        Return mStatus
    End Function
    Private Function Finish(status As TransactionStatus) As TransactionStatus
        If mStatus = TransactionStatus.Started Then mDoc.mOpenTransactions -= mOpens : mStatus = status
        If status = TransactionStatus.RolledBack Then mDoc.mElements.RemoveRange(mMark, mDoc.mElements.Count - mMark)
        Return mStatus
    End Function
    Public Function Commit() As TransactionStatus
        Return Finish(TransactionStatus.Committed)
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        If mStatus = TransactionStatus.Started Then Finish(TransactionStatus.RolledBack)
    End Sub
End Class

' Starts, commits and rolls back as a group does, and while started lets the document change.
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
    Implements IEnumerable(Of Element)
    Private mItems As IEnumerable(Of Element)
    Public Sub New(document As Document, Optional elementIds As ICollection(Of ElementId) = Nothing)
        mItems = document.mElements.Where(Function(e) elementIds Is Nothing OrElse elementIds.Contains(e.Id)).ToList()
    End Sub
    Private Function Keep(test As Func(Of Element, Boolean)) As FilteredElementCollector
        mItems = mItems.Where(test).ToList()
        Return Me
    End Function
    Public Function OfClass(type As Type) As FilteredElementCollector
        Return Keep(Function(e) type.IsInstanceOfType(e))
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
    Public Function ToElementIds() As ICollection(Of ElementId)
        Return mItems.Select(Function(e) e.Id).ToList()
    End Function
    Public Function GetElementCount() As Integer
        Return mItems.Count()
    End Function
    Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
        Return mItems.GetEnumerator()
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mItems.GetEnumerator()
    End Function
End Class

Public Enum UnitSystem
    Metric = 0
    Imperial = 1
End Enum

Public Enum UnitType
    UT_Force = 10
End Enum

Public Enum DisplayUnitType
    DUT_KILONEWTONS = 58
    DUT_KIPS = 62
    DUT_KILONEWTONS_PER_METER = 68
    DUT_KILONEWTONS_PER_SQUARE_METER = 76
End Enum

Public Class FormatOptions
    Public DisplayUnits As DisplayUnitType
End Class

' Only the force format is kept: kips in an imperial project, kilonewtons in a metric one.
Public Class Units
    Private mForce As DisplayUnitType
    Public Sub New(system As UnitSystem)
        mForce = If(system = UnitSystem.Imperial, DisplayUnitType.DUT_KIPS, DisplayUnitType.DUT_KILONEWTONS)
    End Sub
    Public Function GetFormatOptions(unitType As UnitType) As FormatOptions
        Return New FormatOptions With {.DisplayUnits = mForce}
    End Function
End Class

' Revit's internal units are feet, kilograms and seconds: a force is in kg*ft/s2.
Public Class UnitUtils
    Private Shared Function Factor(unit As DisplayUnitType) As Double
        Select Case unit
            Case DisplayUnitType.DUT_KILONEWTONS : Return 1000 / 0.3048
            Case DisplayUnitType.DUT_KIPS : Return 4448.2216152605 / 0.3048
            Case DisplayUnitType.DUT_KILONEWTONS_PER_METER : Return 1000
        End Select
        Return 1000 * 0.3048
    End Function
    Public Shared Function ConvertFromInternalUnits(value As Double, displayUnit As DisplayUnitType) As Double
        Return value / Factor(displayUnit)
    End Function
    Public Shared Function ConvertToInternalUnits(value As Double, displayUnit As DisplayUnitType) As Double
        Return value * Factor(displayUnit)
    End Function
End Class
End Namespace

Namespace Autodesk.Revit.Creation
Public Class Document
    Friend mDoc As DB.Document
    Public Function NewFamilyInstance(curve As DB.Curve, symbol As DB.FamilySymbol, level As DB.Level, structuralType As DB.Structure.StructuralType) As DB.FamilyInstance
        Return mDoc.Add(New DB.FamilyInstance(symbol, level, structuralType, New DB.LocationCurve(curve)))
    End Function
    Public Function NewFamilyInstance(location As DB.XYZ, symbol As DB.FamilySymbol, level As DB.Level, structuralType As DB.Structure.StructuralType) As DB.FamilyInstance
        Return mDoc.Add(New DB.FamilyInstance(symbol, level, structuralType, New DB.LocationPoint With {.Point = location}))
    End Function
    Public Function NewFloor(profile As DB.CurveArray, floorType As DB.FloorType, level As DB.Level, structural As Boolean) As DB.Floor
        Dim f As New DB.Floor With {.mTypeId = floorType.Id, .LevelId = level.Id}
        For Each c As DB.Curve In profile
            f.mPoints.AddRange({c.GetEndPoint(0), c.GetEndPoint(1)})
        Next
        Return mDoc.Add(f)
    End Function
End Class
End Namespace
