Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Export command for a new analysis model. ReadOnly transaction mode means it cannot change the
''' Revit document. It only reads elements and writes the log, XML and model files.
''' </summary>
<Transaction(TransactionMode.[ReadOnly]), Regeneration(RegenerationOption.Manual), Guid("CB874490-D764-4B85-8A5F-D5C5B9D1107A")> _
Public Class ExportNewModelCommand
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

        ' Any exception goes to the Catch block, which runs the same close sequence as the normal
        ' exit.
        Try

            ' These flags are shared state, so each run resets them first. A cancel left over from
            ' an earlier run would otherwise end this one at the first FormCancelled check.
            SharedFileDefined = False

            FormCancelled = False

            ' This runs before the checks below, because those helpers take no application
            ' argument.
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
            ' The license is taken here. Every return from this point on calls ReleaseLicense. The
            ' two earlier returns don't need to, since nothing has been taken yet.
            CheckOnLicense()
            If LicenseError() Then
                ReleaseLicense()
                Return Result.Failed
            End If

            Dim zenlelixAutodeskModel As New S_AutoDeskModel
            zenlelixAutodeskModel.Initialize()

            Dim thisRevitProjectName As String
            thisRevitProjectName = commandData.Application.ActiveUIDocument.Document.PathName

            ''''     ''''     ''''     ''''     ''''     ''''
            ''   Get elements in project for displaying    ''
            ''   in options form                            ''
            ''''     ''''     ''''     ''''     ''''     ''''
            Dim allElements As ICollection(Of ElementId) = GetAllElements(False)
            ' Nothing means the element query failed, which is not the same as an empty
            ' collection. True reads the current selection and False reads the whole project.
            If allElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If

            Dim selectedElements As ICollection(Of ElementId) = GetAllElements(True)

            If selectedElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If

            ' With nothing selected, the selection checkbox is disabled, so selected-only export
            ' can't be chosen.
            Dim isElementSelected As Boolean = (selectedElements.Count > 0)

            DoRevitSelectedItemsOnly = False

            oForm = New frmOptions

            oForm.mAllElements = allElements
            oForm.mSelectedElements = selectedElements

            oForm.chkSelection.Checked = False
            oForm.chkSelection.Enabled = isElementSelected

            oForm.ShowDialog()
            ' A form shown with ShowDialog is hidden, not disposed, when it closes, so it is
            ' disposed here.
            oForm.Dispose()

            ' The log and XML files are not open yet, so only the license needs releasing.
            If FormCancelled Then
                ReleaseLicense()
                Return Result.Cancelled
            End If

            ' An unsaved project has an empty PathName, so its log goes to the temp folder.
            ' Otherwise the log sits beside the project, e.g. C:\p\Tower.rvt gives
            ' C:\p\Tower.EXRlog.
            If thisRevitProjectName = "" Then
                LogFileName = Path.Combine(GetTempPath(), "ZenleLixXRevit.EXRlog")
            Else
                LogFileName = Path.ChangeExtension(thisRevitProjectName, "EXRlog")
            End If

            OpenLogFile(Nothing, thisRevitProjectName, "exported as new ETABS, SAFE, or SAP20000 model")

            ' From here on, every exit runs CloseLogFile, WriteXMLElements and CloseXMLFile in
            ' that order. The collected XML elements are written before the file is closed.
            OpenXMLFile()

            sForm = New FrmStatus

            sForm.mDoingImport = False
            sForm.mUpdateEtabsModel = False
            sForm.mElements = If(DoRevitSelectedItemsOnly, selectedElements, allElements)
            sForm.m_AutodeskModel = zenlelixAutodeskModel

            sForm.ShowDialog()
            sForm.Dispose()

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
            zenlelixExtensionFile = SetExportEXRDialog(thisRevitProjectName)

            ' An empty name means the save dialog was cancelled.
            If zenlelixExtensionFile = "" Then
                CloseLogFile()
                WriteXMLElements()
                CloseXMLFile()
                ReleaseLicense()
                Return Result.Cancelled
            End If

            ' These are header values for the saved file. The flags use -1 for yes and 0 for no,
            ' the VB value of True converted to an integer. 0 here marks a new-model export.
            zenlelixAutodeskModel.VersionNo = 3
            zenlelixAutodeskModel.Version = "2017.0"
            zenlelixAutodeskModel.IsRevitModelAvailable = -1     '  Revit model is available
            zenlelixAutodeskModel.ModelAvailable = -1    '   Will be displayed in ZenleLixXCAD, so not meaningful
            zenlelixAutodeskModel.IsUpdatingETABSModel = 0
            zenlelixAutodeskModel.SelectedObjectOnly = If(DoRevitSelectedItemsOnly, -1, 0)

            ' Forces default to kips if the document returns no Units. Otherwise the project's
            ' display force units are passed with the levels.
            Dim targetUnits As Autodesk.Revit.DB.Units
            targetUnits = pApplication.ActiveUIDocument.Document.GetUnits()
            Dim targetForceUnits As Autodesk.Revit.DB.DisplayUnitType
            targetForceUnits = Autodesk.Revit.DB.DisplayUnitType.DUT_KIPS
            If Not targetUnits Is Nothing Then
                targetForceUnits = targetUnits.GetFormatOptions(UnitType.UT_Force).DisplayUnits
            End If

            Dim revitProjectName As String = commandData.Application.ActiveUIDocument.Document.Title

            ' Each call pairs a count with its array of collected project data.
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


            ' Binary ReadWrite with LockWrite lets other processes read the file but not write it
            ' while it is saved.
            Dim fileNumber As Integer = FreeFile()
            FileOpen(fileNumber, zenlelixExtensionFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
            SaveAutoDeskModel(zenlelixAutodeskModel, fileNumber)
            FileClose(fileNumber)

            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()
            ReleaseLicense()
            Return Result.Succeeded


        Catch ex As System.Exception
            ' Succeeded is returned even after an error. The error reaches the user only through
            ' OverAllGlobalError.
            OverAllGlobalError(ex, "create new ETABS SAFE or SAP2000 model")
            ' Closes the model file if saving it threw.
            FileClose()
            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()
            ReleaseLicense()
            Return Result.Succeeded
        End Try

    End Function
End Class
