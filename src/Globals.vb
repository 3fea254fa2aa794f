' Shared state, and the steps that start a command.
Public Module Globals
    Public SharedFileDefined, FormCancelled, DoRevitSelectedItemsOnly, ImportFrames As Boolean
    Public pApplication As UIApplication, LogFileName, SharedParametersFileName As String
    Public oForm As frmOptions, sForm As FrmStatus, StatusForm As ETABsExportNewModelForm
    ' Kept, so the next import offers the same choices.
    Public SelectedColumnTypes, SelectedBeamTypes, SelectedBraceTypes, SelectedPrecastSlabBeamTypes As New Choices(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The counts are named NumberRevitProject plus a TableNames entry, and the arrays RevitProject
    ''' plus the entry. Export reaches them by reflection, so renaming one breaks the export.
    ''' </summary>
    Public NumberRevitProjectLevels, NumberRevitProjectLines, NumberRevitProjectWalls, NumberRevitProjectGrids, NumberRevitProjectFloors As Integer
    Public NumberRevitProjectFootings, NumberRevitProjectArcs, NumberRevitProjectMaterials, NumberRevitProjectLoadCases As Integer
    Public NumberRevitProjectLoadCombos, NumberRevitProjectPointLoads, NumberRevitProjectLineLoads, NumberRevitProjectAreaLoads As Integer
    Public RevitProjectLevels() As RevitLevel, RevitProjectLines(), RevitProjectArcs() As RevitFrame, RevitProjectWalls() As RevitWall
    Public RevitProjectGrids() As RevitGrid, RevitProjectFloors() As RevitFloor, RevitProjectFootings() As RevitFooting
    Public RevitProjectMaterials() As RevitMaterial, RevitProjectLoadCases() As RevitLoadCase, RevitProjectLoadCombos() As RevitLoadCombo
    Public RevitProjectPointLoads(), RevitProjectLineLoads(), RevitProjectAreaLoads() As RevitLoad

    Private Const ProductName As String = "ZenleLixXRevit"
    ' Material classes in English (0) and German (1) Revit; the model file is English.
    Private ReadOnly MaterialClasses As String()() = {New String() {"Concrete", "Steel"}, New String() {"Beton", "Stahl"}}
    ''' <summary>
    ''' Set to the running language's row, and used by MaterialClassName for every translation.
    ''' </summary>
    Private mMaterialClasses As String()
    Private mLicenseServer As New LicenseServer, mLicensed As Boolean, mLicenseReason As String

    Public Sub SetRevitApplication(application As UIApplication)
        pApplication = application
    End Sub

    Public Function CheckMatchingRevitVersion(commandData As ExternalCommandData) As Boolean
        Dim running As String = commandData.Application.Application.VersionNumber
        ' Only an exact match of the version text passes; any other version gets a message and
        ' False.
        If running <> "2017" Then MsgBox(ProductName & " is built for Revit 2017, not for Revit " & running & ".")
        Return running = "2017"
    End Function

    Public Function InitializeInternationalToEnglishFamilyAndParameterDictionary() As Boolean
        Dim language As Integer = pApplication.Application.Language
        ' For any other language, mMaterialClasses stays unset and False is returned.
        If language < 0 OrElse language > 1 Then MsgBox(ProductName & " runs in English and German Revit only.") Else mMaterialClasses = MaterialClasses(language)
        Return language >= 0 AndAlso language <= 1
    End Function

    Public Function MaterialClassName(name As String, toEnglish As Boolean) As String
        ' With German Revit, MaterialClassName("Beton", True) finds index 0 and gives "Concrete",
        ' and MaterialClassName("Concrete", False) gives "Beton". A name in neither row comes back
        ' unchanged.
        Dim i As Integer = Array.IndexOf(If(toEnglish, mMaterialClasses, MaterialClasses(0)), name)
        Return If(i < 0, name, If(toEnglish, MaterialClasses(0), mMaterialClasses)(i))
    End Function

    Public Sub InitializeLevel()
    End Sub

    Public Sub CheckOnLicense()
        ' The result is kept for LicenseError and ReleaseLicense.
        mLicensed = mLicenseServer.RequestSeat(ProductName, mLicenseReason)
    End Sub

    Public Function LicenseError() As Boolean
        If Not mLicensed Then MsgBox(ProductName & " is not licensed: " & mLicenseReason)
        Return Not mLicensed
    End Function

    Public Sub ReleaseLicense()
        ' A seat is released only if one was granted. The flag is then cleared, so a second call
        ' does nothing.
        If mLicensed Then mLicenseServer.ReleaseSeat(ProductName)
        mLicensed = False
    End Sub

    ' Types are included: the update form offers them.
    Public Function GetAllElements(selectedOnly As Boolean) As ICollection(Of ElementId)
        Try
            ' An exception from either branch gives Nothing instead of a collection.
            If selectedOnly Then Return pApplication.ActiveUIDocument.Selection.GetElementIds()
            Dim doc As Document = pApplication.ActiveUIDocument.Document
            ' Types and instances need separate collectors because each filter takes one or the
            ' other; the list holds type ids first.
            Return New FilteredElementCollector(doc).WhereElementIsElementType().Concat(New FilteredElementCollector(doc).WhereElementIsNotElementType()).Select(Function(e) e.Id).ToList()
        Catch
            Return Nothing
        End Try
    End Function

    Public Function ElementsOf(type As Type) As FilteredElementCollector
        ' Each call makes a new collector, so callers can chain filters without affecting one
        ' another.
        Return New FilteredElementCollector(pApplication.ActiveUIDocument.Document).OfClass(type)
    End Function

    Public Function GetTempPath() As String
        Return Path.GetTempPath()
    End Function

    Public Function GetThisDLLPath() As String
        Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public Sub OverAllGlobalError(ex As Exception, action As String)
        ' action finishes the sentence, for example "collect the Revit project".
        MsgBox(ProductName & " was unable to " & action & "." & vbCrLf & ex.Message)
        WriteLog("Unable to " & action & ": " & ex.Message)
    End Sub
End Module
