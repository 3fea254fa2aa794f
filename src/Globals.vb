' State that the commands, forms and helpers share, and the steps that start every command.
Public Module Globals
    Public SharedFileDefined, FormCancelled, DoRevitSelectedItemsOnly, ImportFrames As Boolean
    Public pApplication As UIApplication
    Public LogFileName, SharedParametersFileName As String
    Public oForm As frmOptions, sForm As FrmStatus

    ' The tables collected from the Revit project, each as its count and its records.
    Public NumberRevitProjectLevels, NumberRevitProjectLines, NumberRevitProjectWalls, NumberRevitProjectGrids, NumberRevitProjectFloors As Integer
    Public NumberRevitProjectFootings, NumberRevitProjectArcs, NumberRevitProjectMaterials, NumberRevitProjectLoadCases As Integer
    Public NumberRevitProjectLoadCombos, NumberRevitProjectPointLoads, NumberRevitProjectLineLoads, NumberRevitProjectAreaLoads As Integer
    Public RevitProjectLevels() As RevitLevel, RevitProjectLines(), RevitProjectArcs() As RevitFrame, RevitProjectWalls() As RevitWall
    Public RevitProjectGrids() As RevitGrid, RevitProjectFloors() As RevitFloor, RevitProjectFootings() As RevitFooting
    Public RevitProjectMaterials() As RevitMaterial, RevitProjectLoadCases() As RevitLoadCase, RevitProjectLoadCombos() As RevitLoadCombo
    Public RevitProjectPointLoads(), RevitProjectLineLoads(), RevitProjectAreaLoads() As RevitLoad

    ' The Revit version that this add-in is built for and writes into the model file.
    Public Const RevitVersion As String = "2017"
    Private Const ProductName As String = "ZenleLixXRevit"

    ' Material class names as Revit shows them in its language, to the English names of the model file.
    Private mMaterialClassToEnglish As Dictionary(Of String, String)
    Private mLicenseServer As New LicenseServer, mLicensed As Boolean, mLicenseReason As String

    Public Sub SetRevitApplication(application As UIApplication)
        pApplication = application
    End Sub

    Public Function CheckMatchingRevitVersion(commandData As ExternalCommandData) As Boolean
        Dim running As String = commandData.Application.Application.VersionNumber
        If running = RevitVersion Then Return True
        MsgBox(ProductName & " is built for Revit " & RevitVersion & " and cannot run in Revit " & running & ".")
        Return False
    End Function

    Public Function InitializeInternationalToEnglishFamilyAndParameterDictionary() As Boolean
        Select Case pApplication.Application.Language
            Case Autodesk.Revit.ApplicationServices.LanguageType.English_USA
                mMaterialClassToEnglish = New Dictionary(Of String, String) From {{"Concrete", "Concrete"}, {"Steel", "Steel"}}
            Case Autodesk.Revit.ApplicationServices.LanguageType.German
                mMaterialClassToEnglish = New Dictionary(Of String, String) From {{"Beton", "Concrete"}, {"Stahl", "Steel"}}
            Case Else
                MsgBox(ProductName & " runs in English and German Revit only.")
                Return False
        End Select
        Return True
    End Function

    ' A class that the dictionary lacks keeps its own name either way.
    Public Function MaterialClassName(name As String, toEnglish As Boolean) As String
        For Each pair In mMaterialClassToEnglish
            If toEnglish And pair.Key = name Then Return pair.Value
            If Not toEnglish And pair.Value = name Then Return pair.Key
        Next
        Return name
    End Function

    Public Sub InitializeLevel()
        ' Does nothing: stories without a level are not assigned to one.
    End Sub

    Public Sub CheckOnLicense()
        mLicensed = mLicenseServer.RequestSeat(ProductName, mLicenseReason)
    End Sub

    Public Function LicenseError() As Boolean
        If Not mLicensed Then MsgBox(ProductName & " is not licensed: " & mLicenseReason)
        Return Not mLicensed
    End Function

    Public Sub ReleaseLicense()
        If mLicensed Then mLicenseServer.ReleaseSeat(ProductName)
        mLicensed = False
    End Sub

    ' True: the selection's ids. False: every element of the active document, types included.
    Public Function GetAllElements(selectedOnly As Boolean) As ICollection(Of ElementId)
        Try
            If selectedOnly Then Return pApplication.ActiveUIDocument.Selection.GetElementIds()
            Dim doc As Document = pApplication.ActiveUIDocument.Document
            Return New FilteredElementCollector(doc).WhereElementIsElementType().ToElementIds().Concat(
                New FilteredElementCollector(doc).WhereElementIsNotElementType().ToElementIds()).ToList()
        Catch
            Return Nothing
        End Try
    End Function

    Public Function GetTempPath() As String
        Return Path.GetTempPath()
    End Function

    Public Function GetThisDLLPath() As String
        Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public Sub OverAllGlobalError(ex As Exception, action As String)
        MsgBox(ProductName & " was unable to " & action & "." & vbCrLf & ex.Message)
        WriteLog("Unable to " & action & ": " & ex.Message)
    End Sub
End Module
