Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports System.Runtime.InteropServices

''' <summary>
''' This command has no transaction attribute. It returns Succeeded whatever the two helpers return.
''' </summary>
Public Class CountWallsAndBracesCommand
    Implements IExternalCommand

    ''' <summary>
    ''' Runs the wall count and then the beam and brace count, each in its own dialog, so the wall
    ''' total is always shown first.
    ''' </summary>
    Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, _
                                ByRef message As String, _
                                ByVal elements As Autodesk.Revit.DB.ElementSet) _
                            As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute


        CountWalls(commandData.Application.ActiveUIDocument)
        CountBeamsAndBraces(commandData.Application.ActiveUIDocument)

        Return Result.Succeeded

    End Function

    Private Function CountWalls(ByVal uiDoc As UIDocument) As Boolean
        ' Collecting from the document, not a view, counts every Wall element in the model, not
        ' just those visible in the active view.
        TaskDialog.Show("Count Walls", "Walls: " & New FilteredElementCollector(uiDoc.Document).OfClass(GetType(Wall)).GetElementCount())
        Return True
    End Function

    Private Function CountBeamsAndBraces(ByVal uiDoc As UIDocument) As Boolean
        ' Both are framing instances, told apart by their structural type.
        Dim beams As Integer = 0, braces As Integer = 0
        ' Every family instance in the document is visited; those of any other structural type
        ' fall through both tests uncounted.
        For Each instance As FamilyInstance In New FilteredElementCollector(uiDoc.Document).OfClass(GetType(FamilyInstance))
            If instance.StructuralType = StructuralType.Beam Then beams += 1
            ' An instance has a single structural type, so it adds to at most one counter.
            If instance.StructuralType = StructuralType.Brace Then braces += 1
        Next
        ' With no framing in the model this shows "Beams: 0, Braces: 0".
        TaskDialog.Show("Count Beams and Braces", "Beams: " & beams & ", Braces: " & braces)

        Return True
    End Function
End Class
