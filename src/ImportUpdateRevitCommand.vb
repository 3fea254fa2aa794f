Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Import command. Manual transaction mode is needed because it changes the document through its
''' own transaction group and transactions.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Guid("ECC8D01F-5175-4b9e-85BB-F7290E639050")> _
Public Class ImportUpdateRevitCommand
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

        Try

            ' These are shared flags, reset so an earlier run's cancel does not end this one.
            SharedFileDefined = False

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
            '   is assigned to level.
            InitializeLevel()
            ' From here on, every return releases the license, directly or through
            ' WrapUpEXRImport.
            CheckOnLicense()
            If LicenseError() Then
                ReleaseLicense()
                Return Result.Failed
            End If

            '   Make sure no elements can be selected
            DoRevitSelectedItemsOnly = False

            Dim thisRevitProjectName As String
            thisRevitProjectName = commandData.Application.ActiveUIDocument.Document.PathName

            ' Only the selection is read now. The whole-project list is read after the first
            ' transaction commits, so it includes what that transaction created.
            Dim selectedElements As ICollection(Of ElementId) = GetAllElements(True)

            If selectedElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If

            '   Get ZenleLixXCAD to export model.  The EXR file contains a definition file and Excel files defining the model.
            Dim zenlelixDefinitionFile As String
            zenlelixDefinitionFile = ImportEXRDialog(thisRevitProjectName)

            ' An empty name means the open dialog was cancelled.
            If zenlelixDefinitionFile = "" Then
                ReleaseLicense()
                Return Result.Cancelled
            End If

            '   Get the name of the text file containing the file names and internal names
            '   of shared parameters.  This file needs to exist and be up to date for this
            '   application to operate, but Autodesk does not provide a facility to create
            '   it.  Therefore, it will be created by this program if it does not exist.
            If Len(zenlelixDefinitionFile) > 4 Then
                ' The last 4 characters are dropped whatever they are, e.g. C:\m\Tower.EXR gives
                ' C:\m\TowerSharedParametersFile.txt. A name of 4 characters or fewer falls back
                ' to the DLL folder.
                SharedParametersFileName = Mid(zenlelixDefinitionFile, 1, Len(zenlelixDefinitionFile) - 4) & "SharedParametersFile.txt"
            Else
                SharedParametersFileName = GetThisDLLPath() & "\SharedParametersFile.txt"
            End If

            '   If there is the name of a shared parameter file in the list
            '   of files Revit knows about, use that file instead.
            If Not String.IsNullOrEmpty(commandData.Application.Application.SharedParametersFilename) Then
                ' Revit's configured file is used only if it exists on disk. A configured but
                ' missing path is ignored.
                If File.Exists(commandData.Application.Application.SharedParametersFilename) Then
                    SharedParametersFileName = commandData.Application.Application.SharedParametersFilename
                End If
            End If

            '   Open ETABS model data.
            Dim model As New S_AutoDeskModel
            ' The file is closed on both paths before the log is opened. The log needs the model
            ' that is read here.
            Dim fileNumber As Integer = FreeFile()
            FileOpen(fileNumber, zenlelixDefinitionFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
            If Not OpenAutoDeskModel(model, fileNumber) Then
                FileClose(fileNumber)
                ReleaseLicense()
                Return Result.Cancelled
            End If
            FileClose(fileNumber)

            If thisRevitProjectName = "" Then
                LogFileName = Path.Combine(GetTempPath(), "ZenleLixXRevit.EXRlog")
            Else
                LogFileName = Path.ChangeExtension(thisRevitProjectName, "EXRlog")
            End If

            OpenLogFile(model, zenlelixDefinitionFile, "imported to update Revit project")
            OpenXMLFile()


            ''''        ''''        ''''        ''''        ''''        ''''
            ''''' Start A Transaction To Cover Everything Else        '''''
            ''''        ''''        ''''        ''''        ''''        ''''
            Using importTransGroup As New Autodesk.Revit.DB.TransactionGroup(commandData.Application.ActiveUIDocument.Document)
                Dim msg As String = "Import from ETABS SAFE or SAP2000 to update Revit Project..."

                ' If the group doesn't start, for example on a read-only project, the command
                ' stops before any change is made.
                If importTransGroup.Start(msg) <> TransactionStatus.Started Then
                    MsgBox("ZenleLixXRevit was unable to create a transaction." & vbCrLf & "Is the project read only?")
                    WrapUpEXRImport()
                    Return Result.Cancelled
                End If

                ''''        ''''        ''''        ''''        ''''        ''''
                ''''' Create And Show The Etabs Export Status Form    '''''''
                ''''        ''''        ''''        ''''        ''''        ''''
                StatusForm = New ETABsExportNewModelForm
                ' The form is shown modeless so the import keeps running. Refresh repaints it
                ' while this thread is busy.
                StatusForm.Text = msg

                StatusForm.Show()
                StatusForm.BringToFront()

                StatusForm.lbl.Text = "Initializing..."
                StatusForm.Refresh()

                ' Returning inside the Using without Commit disposes the group, which rolls it
                ' back.
                If Not ImportInitialize(model) Then
                    WrapUpEXRImport()
                    Return Result.Failed
                End If

                Dim importTrans As Autodesk.Revit.DB.Transaction
                msg = StatusForm.Text
                ' The step name gets "1/2" appended to the status form title.
                msg = msg & "1/2"
                importTrans = New Autodesk.Revit.DB.Transaction(commandData.Application.ActiveUIDocument.Document, msg)
                importTrans.Start()

                ' Answering No disposes the started transaction, which rolls back its changes.
                If Not CreateSharedparameterFile() Then
                    If MsgBox("ZenleLixXRevit was unable to create a shared parameters file." & vbCrLf & "This file is required for subseqent incremental imports." & vbCrLf & "Proceed anyway?", vbYesNo) = vbNo Then
                        importTrans.Dispose()
                        WrapUpEXRImport()
                        Return Result.Cancelled
                    End If
                End If

                ' Main XML elements are numbered by step. Tag "4" is added again after the update
                ' form, for the second frame-section pass.
                XMLMainElementAdd("Add-New-Material", "1", 0, Nothing, Nothing)
                ImportAddZENLELIXMaterial(model, False)

                XMLMainElementAdd("Add-New-FloorSection", "2", 0, Nothing, Nothing)
                ImportGetZENLELIXFloorSections(model, True)
                ImportGetZENLELIXFloorCompositeDecks(model)

                XMLMainElementAdd("Add-New-WallSection", "3", 0, Nothing, Nothing)
                ImportGetZENLELIXWallSections(model, True)

                XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)
                ' Keys are compared ignoring case and kept sorted. These dictionaries are filled
                ' in the first transaction and used again after the update form.
                Dim concreteRebarBeamsColumnsSorted As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim concreteRebarBraceSorted As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim steelBeamColumnSorted As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim steelBraceSorted As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                ImportGetZENLELIXSections(model, concreteRebarBeamsColumnsSorted, _
                                 concreteRebarBraceSorted, _
                                 steelBeamColumnSorted, _
                                 steelBraceSorted)

                ' This is committed before the update form opens, so the project element list read
                ' next includes these additions.
                importTrans.Commit()

                ''''        ''''        ''''        ''''        ''''        ''''        
                ''''' Next Get The Existing Revit Project Data        '''''''''
                ''''        ''''        ''''        ''''        ''''        ''''        
                Dim allElements As ICollection(Of ElementId) = GetAllElements(False)


                ' The modeless status form is closed before the modal update form opens.
                StatusForm.Close()

                Dim updateForm As New frmUpdate
                updateForm.m_AutoDeskModel = model
                updateForm.mAddingEtabsModelAsNewRevitModel = False
                updateForm.Text = "Import to Update Existing Revit Project from ETABS or SAFE"
                updateForm.mAllElements = allElements
                updateForm.mSelectedElements = selectedElements
                updateForm.mSelectedColumnTypes = SelectedColumnTypes
                updateForm.mSelectedBeamTypes = SelectedBeamTypes
                updateForm.mSelectedBraceTypes = SelectedBraceTypes

                updateForm.mSelectedPrecastSlabBeamTypes = SelectedPrecastSlabBeamTypes

                updateForm.ShowDialog()

                ' The first transaction is already committed. Leaving the Using without committing
                ' the group still rolls it back, undoing that transaction too.
                If FormCancelled Then
                    importTrans.Dispose()
                    WrapUpEXRImport()
                    Return Result.Cancelled
                End If

                ''''     ''''     ''''     ''''     ''''     ''''     ''''     ''''     ''''
                '' Transfer Column, Beam, And Brace Type Selections To The Respective ''
                ''   SelectedTypes (Pair-of-Strings) Dictionary.                      ''
                ''''     ''''     ''''     ''''     ''''     ''''     ''''     ''''     ''''
                SelectedColumnTypes = New SortedDictionary(Of String, PairStrings)(updateForm.mSelectedColumnTypes, StringComparer.OrdinalIgnoreCase)
                ' Like the column copy above, these copies use ignore-case comparison. Two
                ' incoming keys that differ only in case make the constructor throw.
                SelectedBeamTypes = New SortedDictionary(Of String, PairStrings)(updateForm.mSelectedBeamTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBraceTypes = New SortedDictionary(Of String, PairStrings)(updateForm.mSelectedBraceTypes, StringComparer.OrdinalIgnoreCase)
                SelectedPrecastSlabBeamTypes = New SortedDictionary(Of String, PairStrings)(updateForm.mSelectedPrecastSlabBeamTypes, StringComparer.OrdinalIgnoreCase)

                XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)

                ''''     ''''        ''''        ''''        ''''        ''''        ''''
                '' If Frame Objects Checked In Export Options, Update/Add Revit  ''
                '' Beam And Column Types (Not Used In ZenleLixXCAD Analytic Model)    ''

                If ImportFrames Then
                    ' The second transaction runs only when frames are imported. It uses the
                    ' section dictionaries filled before the update form.
                    msg = "Add-New-FrameSection"
                    importTrans = New Autodesk.Revit.DB.Transaction(commandData.Application.ActiveUIDocument.Document, msg)
                    importTrans.Start()

                    ImportAddZENLELIXSections(concreteRebarBeamsColumnsSorted, _
                                         concreteRebarBraceSorted, _
                                         steelBeamColumnSorted, _
                                         steelBraceSorted)
                    importTrans.Commit()
                End If

                sForm = New FrmStatus

                sForm.mDoingImport = True
                sForm.mUpdateEtabsModel = False
                ' When selected-only is off, Nothing is passed rather than the whole-project list.
                sForm.mElements = If(DoRevitSelectedItemsOnly, selectedElements, Nothing)
                sForm.m_AutodeskModel = model

                sForm.ShowDialog()
                sForm.Dispose()

                ' Disposed uncommitted, the group rolls back a cancelled import.
                If FormCancelled Then
                    importTransGroup.Dispose()
                    WrapUpEXRImport()
                    Return Result.Cancelled
                End If

                importTransGroup.Commit()
                WrapUpEXRImport()

            End Using

            GC.Collect()
            GC.WaitForPendingFinalizers()

            Return Result.Succeeded

        Catch ex As System.Exception
            ' Succeeded is returned even after an error. The error reaches the user only through
            ' OverAllGlobalError.
            OverAllGlobalError(ex, "update Revit project from ETABS SAFE or SAP2000 model")
            WrapUpEXRImport()
            Return Result.Succeeded
        End Try
    End Function
End Class
