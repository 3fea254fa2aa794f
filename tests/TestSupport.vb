''' <summary>
''' Shared test helpers: the path to the built add-in manifest, a wrapper that closes any form
''' opened during a call, and an export routine that fills the project tables through the status
''' form, copies them into a model and round-trips that model through a binary file.
''' </summary>
Public Module TestSupport
    ''' <summary>
    ''' Climbs four folders from the test binaries' base directory into the Debug net48 build of
    ''' src.
    ''' </summary>
    Public ReadOnly AddIn As String = AppDomain.CurrentDomain.BaseDirectory & "/../../../../src/bin/Debug/net48/WeldeLio.addin"

    ' A timer closes every form that opens, message boxes included.
    Public Function WithFormsClosed(Of T)(action As Func(Of T)) As T
        Using timer As New Timer With {.Interval = 200, .Enabled = True}
            ' OpenForms is copied to an array first because closing a form removes it from that
            ' collection during the loop.
            AddHandler timer.Tick, Sub() Array.ForEach(Application.OpenForms.Cast(Of Form)().ToArray(), Sub(f) f.Close())
            Return action()
        End Using
    End Function

    ' An export's steps after the licence and the options form; the file is read back.
    Public Function ExportBehindTheCheck(app As UIApplication, selectedOnly As Boolean) As S_AutoDeskModel
        SetRevitApplication(app)
        InitializeInternationalToEnglishFamilyAndParameterDictionary()
        LogFileName = GetTempPath() & "WeldeLioTest.EXRlog"
        OpenLogFile(Nothing, "", "exported")
        OpenXMLFile()
        sForm = New FrmStatus With {.mElements = GetAllElements(selectedOnly)}
        ' The project tables copied below are read only after this dialog returns.
        sForm.ShowDialog()
        ConvertForceUnitsToKipAndFt()
        Dim model As New S_AutoDeskModel With {.VersionNo = 3}, fileNumber = FreeFile()
        model.SetRevitLevels(NumberRevitProjectLevels, RevitProjectLevels, 0, "Sample")
        For Each name In S_AutoDeskModel.TableNames.Skip(1)
            ' For each table name after the first this calls SetRevit plus the name with the
            ' matching globals; for Walls that is SetRevitWalls(NumberRevitProjectWalls,
            ' RevitProjectWalls).
            CallByName(model, "SetRevit" & name, CallType.Method, GetType(Globals).GetField("NumberRevitProject" & name).GetValue(Nothing), GetType(Globals).GetField("RevitProject" & name).GetValue(Nothing))
        Next
        FileOpen(fileNumber, LogFileName & ".EXR", OpenMode.Binary)
        SaveAutoDeskModel(model, fileNumber)
        ' The file is rewound to byte 1 and read back into the same model, so callers see what was
        ' saved.
        Seek(fileNumber, 1)
        OpenAutoDeskModel(model, fileNumber)
        FileClose(fileNumber)
        CloseLogFile()
        WriteXMLElements()
        CloseXMLFile()
        Return model
    End Function
End Module
