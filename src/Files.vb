''' <summary>
''' Keeps a plain-text log and an XML record of each element a command handles, both named after
''' LogFileName. OpenLogFile and OpenXMLFile start the two records. LogElement adds a line and an
''' XML element for each element, and WriteXMLElements saves all collected elements at once. Before
''' the open calls, or after the close calls, the logging calls do nothing, because both the writer
''' and the list are checked for Nothing.
''' </summary>
Public Module Files
    Private mLog As StreamWriter, mXmlElements As List(Of XElement)

    Public Sub OpenLogFile(model As S_AutoDeskModel, fileName As String, action As String)
        ' A StreamWriter opened on a path overwrites any earlier log there rather than appending.
        mLog = New StreamWriter(LogFileName)
        mLog.WriteLine(Now & " " & fileName & " " & action)
        If model IsNot Nothing Then mLog.WriteLine("Model version " & model.Version & " of " & model.ProjectName)
    End Sub

    Public Sub WriteLog(line As String)
        mLog?.WriteLine(line)
    End Sub

    Public Sub CloseLogFile()
        WriteLog(Now & " done")
        mLog?.Close()
        mLog = Nothing
    End Sub

    Public Sub OpenXMLFile()
        mXmlElements = New List(Of XElement)
    End Sub

    Public Sub XMLMainElementAdd(name As String, tag As String, revitId As Integer, attributeNames() As String, attributeValues() As String)
        Dim element As New XElement(name, New XAttribute("Tag", tag), New XAttribute("RevitId", revitId))
        ' With attributeNames Nothing the upper bound is 0 - 1 = -1, so the loop does not run.
        ' attributeValues must be at least as long as attributeNames.
        For i As Integer = 0 To If(attributeNames?.Length, 0) - 1
            element.SetAttributeValue(attributeNames(i), attributeValues(i))
        Next
        mXmlElements?.Add(element)
    End Sub

    Public Sub WriteXMLElements()
        ' The XML file name is LogFileName with .xml appended after the existing extension.
        If mXmlElements IsNot Nothing Then Call New XElement("ZenleLixXRevit", mXmlElements).Save(LogFileName & ".xml")
    End Sub

    Public Sub CloseXMLFile()
        mXmlElements = Nothing
    End Sub

    ' Between elements, the status form's Cancel can be pressed.
    Public Sub LogElement(action As String, element As Element)
        Application.DoEvents()
        WriteLog(action & " " & element.GetType().Name & " " & element.Id.IntegerValue & " " & element.Name)
        XMLMainElementAdd(element.GetType().Name, action, element.Id.IntegerValue, {"Name"}, {element.Name})
    End Sub

    Public Function SetExportEXRDialog(projectName As String) As String
        Return EXRDialog(New SaveFileDialog, projectName)
    End Function

    Public Function ImportEXRDialog(projectName As String) As String
        Return EXRDialog(New OpenFileDialog, projectName)
    End Function

    ''' <summary>
    ''' Suggests the project's folder and its file name with an EXR extension, so Tower.rvt gives
    ''' Tower.EXR in the same folder. Returns an empty string when the dialog is not confirmed.
    ''' </summary>
    Private Function EXRDialog(dialog As FileDialog, projectName As String) As String
        dialog.Filter = "ZenleLixXCAD model (*.EXR)|*.EXR"
        If projectName <> "" Then
            dialog.InitialDirectory = Path.GetDirectoryName(projectName)
            dialog.FileName = Path.ChangeExtension(Path.GetFileName(projectName), "EXR")
        End If
        Return If(dialog.ShowDialog() = DialogResult.OK, dialog.FileName, "")
    End Function
End Module
