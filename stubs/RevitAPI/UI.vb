' Stand-in for the Revit 2017 API's structure, application and UI parts. TaskDialog writes to the console.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.DB.Structure
Public Enum StructuralType
    Beam
    Brace
    Column
    Footing
End Enum

Public Enum LoadNatureCategory
    Dead
    Live
End Enum

Public Class LoadCase
    Inherits Element
    Public NatureCategory As LoadNatureCategory
    Public Shared Function Create(document As Document, name As String, nature As LoadNatureCategory) As LoadCase
        Return document.Add(New LoadCase With {.Name = name, .NatureCategory = nature})
    End Function
End Class

Public Class LoadComponent
    Public ReadOnly LoadCaseOrCombinationId As ElementId, Factor As Double
    Public Sub New(loadCaseOrCombinationId As ElementId, factor As Double)
        Me.LoadCaseOrCombinationId = loadCaseOrCombinationId : Me.Factor = factor
    End Sub
End Class

Public Class LoadCombination
    Inherits Element
    Private mComponents As IList(Of LoadComponent)
    Public Function GetComponents() As IList(Of LoadComponent)
        Return mComponents
    End Function
    Public Shared Function Create(document As Document, name As String, components As IList(Of LoadComponent)) As LoadCombination
        Return document.Add(New LoadCombination With {.Name = name, .mComponents = components})
    End Function
End Class

Public Class LoadBase
    Inherits Element
    Public LoadCaseId As ElementId, Point, StartPoint, EndPoint, ForceVector, ForceVector1 As XYZ
    Public Shared Function Create(Of T As {LoadBase, New})(document As Document, points As XYZ(), force As XYZ, loadCaseId As ElementId) As T
        Dim load As New T With {.LoadCaseId = loadCaseId, .ForceVector = force, .ForceVector1 = force, .Point = points(0), .StartPoint = points(0), .EndPoint = points(1 Mod points.Length)}
        load.mPoints.AddRange(points)
        Return document.Add(load)
    End Function
End Class

Public Class PointLoad
    Inherits LoadBase
End Class

Public Class LineLoad
    Inherits LoadBase
End Class

Public Class AreaLoad
    Inherits LoadBase
End Class
End Namespace

Namespace Autodesk.Revit.ApplicationServices
Public Enum LanguageType
    English_USA = 0
    German = 1
End Enum

Public Class Application
    Public ReadOnly VersionNumber As String, Language As LanguageType
    Public SharedParametersFilename As String = ""
    Public Sub New(versionNumber As String, language As LanguageType)
        Me.VersionNumber = versionNumber : Me.Language = language
    End Sub
End Class
End Namespace

Namespace Autodesk.Revit.Attributes
Public Enum TransactionMode
    Manual
    [ReadOnly]
End Enum

Public Enum RegenerationOption
    Manual
End Enum

Public Class TransactionAttribute
    Inherits Attribute
    ''' <summary>
    ''' The mode is ignored, so a command marked ReadOnly can still start transactions here, which
    ''' Revit forbids.
    ''' </summary>
    Public Sub New(mode As TransactionMode)
    End Sub
End Class

Public Class RegenerationAttribute
    Inherits Attribute
    Public Sub New([option] As RegenerationOption)
    End Sub
End Class
End Namespace

Namespace Autodesk.Revit.UI.Selection
Public Class Selection
    Private mIds As ICollection(Of ElementId) = New List(Of ElementId)
    Public Function GetElementIds() As ICollection(Of ElementId)
        Return mIds
    End Function
    Public Sub SetElementIds(elementIds As ICollection(Of ElementId))
        mIds = elementIds
    End Sub
End Class
End Namespace

Namespace Autodesk.Revit.UI
Public Enum Result
    Cancelled = 1
    Succeeded = 0
    Failed = -1
End Enum

Public Interface IExternalCommand
    Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
End Interface

Public Class UIDocument
    Public ReadOnly Document As Document, Selection As New Selection.Selection
    Public Sub New(document As Document)
        Me.Document = document
    End Sub
End Class

Public Class UIApplication
    Public ReadOnly ActiveUIDocument As UIDocument, Application As ApplicationServices.Application
    Public Sub New(activeUIDocument As UIDocument, application As ApplicationServices.Application)
        Me.ActiveUIDocument = activeUIDocument : Me.Application = application
    End Sub
End Class

Public Class ExternalCommandData
    Public ReadOnly Application As UIApplication
    Public Sub New(application As UIApplication)
        Me.Application = application
    End Sub
End Class

Public Class TaskDialog
    Public Shared Sub Show(title As String, mainInstruction As String)
        Console.WriteLine(title & ": " & mainInstruction)
    End Sub
End Class
End Namespace
