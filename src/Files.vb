' The log and XML record of a run, and the dialogs that pick the model file.
Public Module Files
    Private mLog As StreamWriter, mXml As Xml.XmlWriter
    Private mXmlElements As New List(Of XElement)

    ' A text log at LogFileName: a header, a line for each element, and a closing line.
    Public Sub OpenLogFile(model As S_AutoDeskModel, fileName As String, action As String)
        mLog = New StreamWriter(LogFileName)
        mLog.WriteLine(Now & "  " & fileName & " " & action)
        If model IsNot Nothing Then mLog.WriteLine("Model version " & model.Version & " of " & model.ProjectName)
    End Sub

    Public Sub WriteLog(line As String)
        If mLog IsNot Nothing Then mLog.WriteLine(line)
    End Sub

    Public Sub CloseLogFile()
        If mLog Is Nothing Then Return
        mLog.WriteLine(Now & "  done")
        mLog.Close()
        mLog = Nothing
    End Sub

    ' An XML record at LogFileName & ".xml". Added elements wait until WriteXMLElements.
    Public Sub OpenXMLFile()
        mXml = Xml.XmlWriter.Create(LogFileName & ".xml", New Xml.XmlWriterSettings With {.Indent = True})
        mXml.WriteStartElement("ZenleLixXRevit")
        mXmlElements.Clear()
    End Sub

    Public Sub XMLMainElementAdd(name As String, tag As String, revitId As Integer, attributeNames() As String, attributeValues() As String)
        Dim element As New XElement(name, New XAttribute("Tag", tag), New XAttribute("RevitId", revitId))
        For i As Integer = 0 To If(attributeNames Is Nothing, -1, attributeNames.Length - 1)
            element.SetAttributeValue(attributeNames(i), attributeValues(i))
        Next
        mXmlElements.Add(element)
    End Sub

    Public Sub WriteXMLElements()
        If mXml Is Nothing Then Return
        For Each element In mXmlElements
            element.WriteTo(mXml)
        Next
        mXmlElements.Clear()
    End Sub

    Public Sub CloseXMLFile()
        If mXml Is Nothing Then Return
        mXml.WriteEndElement()
        mXml.Close()
        mXml = Nothing
    End Sub

    ' Logs an element that was exported or imported, and adds it to the XML record.
    Public Sub LogElement(action As String, kind As String, element As Element)
        WriteLog(action & " " & kind & " " & element.Id.IntegerValue & " " & element.Name)
        XMLMainElementAdd(kind, action, element.Id.IntegerValue, {"Name"}, {element.Name})
    End Sub

    Public Function SetExportEXRDialog(projectName As String) As String
        Return EXRDialog(New SaveFileDialog, projectName)
    End Function

    Public Function ImportEXRDialog(projectName As String) As String
        Return EXRDialog(New OpenFileDialog, projectName)
    End Function

    ' Named and placed after the project; "" when cancelled.
    Private Function EXRDialog(dialog As FileDialog, projectName As String) As String
        dialog.Filter = "ZenleLixXCAD model (*.EXR)|*.EXR"
        If projectName <> "" Then
            dialog.InitialDirectory = Path.GetDirectoryName(projectName)
            dialog.FileName = Path.ChangeExtension(Path.GetFileName(projectName), "EXR")
        End If
        Return If(dialog.ShowDialog() = DialogResult.OK, dialog.FileName, "")
    End Function
End Module
