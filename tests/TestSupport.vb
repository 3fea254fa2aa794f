Public Module TestSupport
    Public ReadOnly AddIn As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/bin/Debug/net48/WeldeLio.addin")

    ' Runs the action while a timer closes every form that opens, message boxes included.
    Public Function WithFormsClosed(Of T)(action As Func(Of T)) As T
        Using timer As New Timer With {.Interval = 200, .Enabled = True}
            AddHandler timer.Tick, Sub() Array.ForEach(Application.OpenForms.Cast(Of Form)().ToArray(), Sub(f) f.Close())
            Return action()
        End Using
    End Function

    ' The steps that an export command takes after the licence check and its forms, then the file
    ' read back as an import reads it.
    Public Function ExportBehindTheCheck(app As UIApplication, selectedOnly As Boolean) As S_AutoDeskModel
        SetRevitApplication(app)
        Assert.True(InitializeInternationalToEnglishFamilyAndParameterDictionary())
        LogFileName = Path.Combine(GetTempPath(), "WeldeLioTest.EXRlog")
        OpenLogFile(Nothing, "", "exported in a test")
        OpenXMLFile()
        sForm = New FrmStatus With {.mElements = GetAllElements(selectedOnly)}
        sForm.ShowDialog()
        ConvertForceUnitsToKipAndFt()
        Dim model As New S_AutoDeskModel With {.VersionNo = 3, .Version = "2017.0"}
        model.SetRevitLevels(NumberRevitProjectLevels, RevitProjectLevels, app.ActiveUIDocument.Document.GetUnits().GetFormatOptions(UnitType.UT_Force).DisplayUnits, "Sample")
        model.SetRevitLines(NumberRevitProjectLines, RevitProjectLines)
        model.SetRevitWalls(NumberRevitProjectWalls, RevitProjectWalls)
        model.SetRevitGrids(NumberRevitProjectGrids, RevitProjectGrids)
        model.SetRevitFloors(NumberRevitProjectFloors, RevitProjectFloors)
        model.SetRevitFootings(NumberRevitProjectFootings, RevitProjectFootings)
        model.SetRevitArcs(NumberRevitProjectArcs, RevitProjectArcs)
        model.SetRevitMaterials(NumberRevitProjectMaterials, RevitProjectMaterials)
        model.SetRevitLoadCases(NumberRevitProjectLoadCases, RevitProjectLoadCases)
        model.SetRevitLoadCombos(NumberRevitProjectLoadCombos, RevitProjectLoadCombos)
        model.SetRevitPointLoads(NumberRevitProjectPointLoads, RevitProjectPointLoads)
        model.SetRevitLineLoads(NumberRevitProjectLineLoads, RevitProjectLineLoads)
        model.SetRevitAreaLoads(NumberRevitProjectAreaLoads, RevitProjectAreaLoads)
        Dim file As String = Path.ChangeExtension(LogFileName, "EXR"), fileNumber As Integer = FreeFile()
        FileOpen(fileNumber, file, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
        SaveAutoDeskModel(model, fileNumber)
        FileClose(fileNumber)
        CloseLogFile()
        WriteXMLElements()
        CloseXMLFile()
        Dim read As New S_AutoDeskModel
        FileOpen(fileNumber, file, OpenMode.Binary)
        Assert.True(OpenAutoDeskModel(read, fileNumber))
        FileClose(fileNumber)
        Return read
    End Function
End Module
