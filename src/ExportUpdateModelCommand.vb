' Exports the active Revit project to a binary file used to update an existing analysis model.
' Execute runs in a fixed order: version and dictionary checks, the license check, gathering all
' and preselected element ids, an options dialog, a status dialog, force unit conversion, a save
' dialog, and finally copying the module-level count and array pairs into an S_AutoDeskModel and
' writing it. The dialogs and this method share state through module-level variables such as
' FormCancelled, DoRevitSelectedItemsOnly, LogFileName, oForm and sForm. Once CheckOnLicense has
' run, every exit path, including the Catch, calls ReleaseLicense.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports System.Runtime.InteropServices
Imports System.IO

<Transaction(TransactionMode.[ReadOnly]), Regeneration(RegenerationOption.Manual), Guid("C3BC807D-0BEA-4971-B69B-B49796120995")> _
Public Class ExportUpdateModelCommand
    Implements IExternalCommand
    ''--  commandData as ExternalCommandData holds
    ''--             command data from Revit, including
    ''--             Application and Document.
    ''--             Active Revit Database document is
    ''--             commandData.Application.ActiveUIDocument.Document
    ''--  message As String holds messages to be shown
    ''--             to user if command fails with
    ''--             Result.Failed
    ''--             This is ByRef.
    ''--  unused As ElementSet holds Revit elements
    ''--             to modify if command is invoked with
    ''--             preselected elements.
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal unused As ElementSet) As Result Implements IExternalCommand.Execute

        ' Any exception is handled by the Catch at the end, which cleans up and still returns
        ' Result.Succeeded, so Revit never sees a failed result from an exception.
        Try

            ' These are module-level flags that keep their values between command runs, so they
            ' are reset at the start of each run.
            SharedFileDefined = False

            ' A True value left over from an earlier cancelled run would make this run stop at its
            ' first cancellation check.
            FormCancelled = False

            SetRevitApplication(commandData.Application)

            ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''
            ''           Insure that dll is compatible to Revit version            '''''
            ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''

            If Not CheckMatchingRevitVersion(commandData) Then Return Result.Failed

            ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''
            ''    Insure that dictionaries used to convert code
            ''    to international language have been setup   '''''
            ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''  ''''
            If Not InitializeInternationalToEnglishFamilyAndParameterDictionary() Then Return Result.Failed

            '   Sets the level that is closest to 0 as 1st level if no ETABS story
            '   is assigned to level.  (This currently does nothing.  Was intended
            '   to set level that will receive ETABS stories not assigned to a level
            '   in Revit).
            InitializeLevel()
            ' From this call on, every Return is preceded by ReleaseLicense.
            CheckOnLicense()
            If LicenseError() Then
                ReleaseLicense()
                Return Result.Failed
            End If

            Dim zenlelixAutodeskModel As New S_AutoDeskModel
            zenlelixAutodeskModel.Initialize()

            Dim thisRevitProjectName As String
            ' PathName is empty for a project that has never been saved, and the log file location
            ' at 305 depends on that.
            thisRevitProjectName = commandData.Application.ActiveUIDocument.Document.PathName

            ''''     ''''     ''''     ''''     ''''     ''''
            ''   Get elements in project for displaying    ''
            ''   in options form                            ''
            ''''     ''''     ''''     ''''     ''''     ''''
            Dim allElements As ICollection(Of ElementId) = GetAllElements(False)
            If allElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If

            ' With True, the call returns only the preselected ids. An empty collection is valid,
            ' and only Nothing is treated as failure.
            Dim selectedElements As ICollection(Of ElementId) = GetAllElements(True)

            If selectedElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If

            Dim isElementSelected As Boolean = (selectedElements.Count > 0)

            ' Export defaults to the selected elements whenever something is preselected. The flag
            ' is read again at 319 and 354, after the options dialog has closed.
            DoRevitSelectedItemsOnly = isElementSelected

            oForm = New frmOptions
            oForm.Text = "Export to Update Existing ETABS SAFE or SAP2000 Model"
            oForm.mAllElements = allElements
            oForm.mSelectedElements = selectedElements
            oForm.chkSelection.Checked = DoRevitSelectedItemsOnly
            ' The checkbox starts ticked when there is a selection and cannot be used when nothing
            ' is selected.
            oForm.chkSelection.Enabled = isElementSelected

            oForm.ShowDialog()
            oForm.Dispose()

            ' The log and XML files are not open yet, so releasing the license is the only cleanup
            ' needed here.
            If FormCancelled Then
                ReleaseLicense()
                Return Result.Cancelled
            End If

            ' For example, a project saved as Tower.rvt logs to Tower.EXRlog in the same folder,
            ' while an unsaved project logs to ZenleLixXRevit.EXRlog in the temp folder.
            If thisRevitProjectName = "" Then
                LogFileName = Path.Combine(GetTempPath(), "ZenleLixXRevit.EXRlog")
            Else
                LogFileName = Path.ChangeExtension(thisRevitProjectName, "EXRlog")
            End If

            OpenLogFile(Nothing, thisRevitProjectName, "exported to update ETABS, SAFE, or SAP20000 model")

            OpenXMLFile()

            sForm = New FrmStatus

            sForm.mDoingImport = False
            ' True marks the update path for the status dialog, and mDoingImport False marks this
            ' as an export.
            sForm.mUpdateEtabsModel = True
            sForm.mElements = If(DoRevitSelectedItemsOnly, selectedElements, allElements)
            sForm.m_AutodeskModel = zenlelixAutodeskModel

            sForm.Text = "Export to Update Existing ETABS SAFE or SAP2000 Model"
            sForm.ShowDialog()
            sForm.Dispose()

            ' Once the files are open, a cancel must close the log, write the collected XML
            ' elements, and only then close the XML file.
            If FormCancelled Then
                CloseLogFile()
                WriteXMLElements()
                CloseXMLFile()
                ReleaseLicense()
                Return Result.Cancelled
            End If

            '   Convert forces and loads from Incompatible units kN and mm to kips and feet.
            '   This occurs when RevitExportUnitsKipFt() = 1.
            ConvertForceUnitsToKipAndFt()

            Dim zenlelixExtensionFile As String
            ' An empty string means the save dialog was dismissed, and that is handled as a
            ' cancel.
            zenlelixExtensionFile = SetExportEXRDialog(thisRevitProjectName)

            If zenlelixExtensionFile = "" Then
                CloseLogFile()
                WriteXMLElements()
                CloseXMLFile()
                ReleaseLicense()
                Return Result.Cancelled
            End If

            ' The flags below use -1 for true and 0 for false. IsUpdatingETABSModel is -1 here
            ' because this command updates an existing model.
            zenlelixAutodeskModel.VersionNo = 3
            zenlelixAutodeskModel.Version = "2017.0"
            zenlelixAutodeskModel.IsRevitModelAvailable = -1     '  Revit model is available
            zenlelixAutodeskModel.ModelAvailable = -1    '   Will be displayed in ZenleLixXCAD, so not meaningful
            zenlelixAutodeskModel.IsUpdatingETABSModel = -1
            zenlelixAutodeskModel.SelectedObjectOnly = If(DoRevitSelectedItemsOnly, -1, 0)

            Dim targetUnits As Autodesk.Revit.DB.Units
            targetUnits = pApplication.ActiveUIDocument.Document.GetUnits()
            Dim targetForceUnits As Autodesk.Revit.DB.DisplayUnitType
            ' Kips is the fallback when the document returns no Units object. Otherwise the
            ' project's force display units are passed on with the levels.
            targetForceUnits = Autodesk.Revit.DB.DisplayUnitType.DUT_KIPS
            If Not targetUnits Is Nothing Then
                targetForceUnits = targetUnits.GetFormatOptions(UnitType.UT_Force).DisplayUnits
            End If

            Dim revitProjectName As String = commandData.Application.ActiveUIDocument.Document.Title

            ' Each Set call takes a count and its matching module-level array, so each count must
            ' agree with the number of filled entries in its array.
            zenlelixAutodeskModel.SetRevitLevels(NumberRevitProjectLevels, RevitProjectLevels, targetForceUnits, revitProjectName)
            zenlelixAutodeskModel.SetRevitLines(NumberRevitProjectLines, RevitProjectLines)
            zenlelixAutodeskModel.SetRevitWalls(NumberRevitProjectWalls, RevitProjectWalls)
            zenlelixAutodeskModel.SetRevitGrids(NumberRevitProjectGrids, RevitProjectGrids)
            zenlelixAutodeskModel.SetRevitFloors(NumberRevitProjectFloors, RevitProjectFloors)
            zenlelixAutodeskModel.SetRevitFootings(NumberRevitProjectFootings, RevitProjectFootings)
            zenlelixAutodeskModel.SetRevitArcs(NumberRevitProjectArcs, RevitProjectArcs)

            zenlelixAutodeskModel.SetRevitMaterials(NumberRevitProjectMaterials, RevitProjectMaterials)

            zenlelixAutodeskModel.SetRevitLoadCases(NumberRevitProjectLoadCases, RevitProjectLoadCases)

            zenlelixAutodeskModel.SetRevitLoadCombos(NumberRevitProjectLoadCombos, RevitProjectLoadCombos)

            zenlelixAutodeskModel.SetRevitPointLoads(NumberRevitProjectPointLoads, RevitProjectPointLoads)
            zenlelixAutodeskModel.SetRevitLineLoads(NumberRevitProjectLineLoads, RevitProjectLineLoads)

            zenlelixAutodeskModel.SetRevitAreaLoads(NumberRevitProjectAreaLoads, RevitProjectAreaLoads)


            Dim fileNumber As Integer = FreeFile()
            ' The file is opened in binary mode for read and write, and other writers are locked
            ' out until FileClose at 389.
            FileOpen(fileNumber, zenlelixExtensionFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
            SaveAutoDeskModel(zenlelixAutodeskModel, fileNumber)
            FileClose(fileNumber)

            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()
            ReleaseLicense()
            Return Result.Succeeded


        Catch ex As System.Exception
            ' Without an argument, FileClose at 401 closes every file opened with FileOpen. That
            ' covers the model file if the exception was raised while it was open.
            OverAllGlobalError(ex, "update ETABS SAFE or SAP2000 model")
            ' Closes the model file if saving it threw.
            FileClose()
            ' The cleanup runs in the same order as on the normal path. It runs even if the log or
            ' XML file had not been opened when the exception occurred.
            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()
            ReleaseLicense()
            Return Result.Succeeded
        End Try

    End Function
End Class
