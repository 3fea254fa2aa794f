' OK runs Accept; closing the dialog any other way cancels the command.
Public Class CommandDialog
    Inherits Form

    ''' <summary>
    ''' Does nothing here. Subclasses copy their controls into global settings, and it runs while
    ''' those controls still exist.
    ''' </summary>
    Protected Overridable Sub Accept()
    End Sub

    ''' <summary>
    ''' The OK and Cancel buttons are always added after the given rows, and they close the dialog
    ''' through their DialogResult. Everything sits in one scrolling panel, which frmUpdate.Accept
    ''' reads as Controls(0), so it must be the first control added.
    ''' </summary>
    Protected Sub AddControlsAndButtons(ParamArray rows() As Control)
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .AutoScroll = True, .WrapContents = False}
        panel.Controls.AddRange(rows.Concat({New Button With {.Text = "OK", .DialogResult = DialogResult.OK}, New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}}).ToArray())
        Controls.Add(panel)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' FormCancelled is only ever set here, never cleared, so a caller must reset it before
        ' showing the dialog.
        If DialogResult = DialogResult.OK Then Accept() Else FormCancelled = True
        MyBase.OnFormClosing(e)
    End Sub
End Class

Public Class frmOptions
    Inherits CommandDialog
    ''' <summary>
    ''' Both collections must be set before the form loads, because OnLoad reads their Count.
    ''' </summary>
    Public mAllElements, mSelectedElements As ICollection(Of ElementId)
    Public chkSelection As New CheckBox With {.Text = "Export selected elements only", .AutoSize = True}

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' A title set by the caller is kept; only an empty title is replaced by the default.
        If Text = "" Then Text = "Export to New ETABS SAFE or SAP2000 Model"
        AddControlsAndButtons(New Label With {.AutoSize = True, .Text = mAllElements.Count & " elements in the project, " & mSelectedElements.Count & " selected"}, chkSelection)
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub Accept()
        ' Runs only on OK, so a cancelled dialog leaves DoRevitSelectedItemsOnly unchanged.
        DoRevitSelectedItemsOnly = chkSelection.Checked
    End Sub
End Class

' Does the export's or the import's work when shown, then closes.
Public Class FrmStatus
    Inherits ETABsExportNewModelForm
    ''' <summary>
    ''' mDoingImport chooses import or export. m_AutodeskModel is used only by the import, while
    ''' mElements goes to either one.
    ''' </summary>
    Public mDoingImport, mUpdateEtabsModel As Boolean, mElements As ICollection(Of ElementId), m_AutodeskModel As S_AutoDeskModel

    Protected Overrides Sub OnShown(e As EventArgs)
        Dim cancel As New Button With {.Text = "Cancel", .Dock = DockStyle.Bottom}
        ' The click only sets FormCancelled. It can be handled during the work because LogElement
        ' calls DoEvents for each element.
        AddHandler cancel.Click, Sub() FormCancelled = True
        Controls.Add(cancel)
        ' This text is also the action named in an error message, for example "unable to collect
        ' the Revit project".
        lbl.Text = If(mDoingImport, "update the Revit project", "collect the Revit project")
        MyBase.OnShown(e)
        ' An error, shown and logged, ends the command as a cancel does.
        Try
            If mDoingImport Then ImportRevitProject(m_AutodeskModel, mElements) Else ExportRevitProject(mElements)
        Catch ex As Exception
            OverAllGlobalError(ex, lbl.Text)
            FormCancelled = True
        End Try
        ' The form closes whether the work finished, failed or was cancelled.
        Close()
    End Sub
End Class

Public Class ETABsExportNewModelForm
    Inherits Form
    ''' <summary>
    ''' Public so FrmStatus can set the text.
    ''' </summary>
    Public lbl As New Label With {.AutoSize = True}

    Public Sub New()
        Controls.Add(lbl)
    End Sub
End Class

Public Class frmUpdate
    Inherits CommandDialog
    Public m_AutoDeskModel As S_AutoDeskModel, mAddingEtabsModelAsNewRevitModel As Boolean, mAllElements, mSelectedElements As ICollection(Of ElementId)
    ''' <summary>
    ''' One map per frame kind, from a model section name to the chosen Revit type. They must be set
    ''' before the form loads, and Accept changes them in place.
    ''' </summary>
    Public mSelectedColumnTypes, mSelectedBeamTypes, mSelectedBraceTypes, mSelectedPrecastSlabBeamTypes As Choices
    Private mFrames As New CheckBox With {.Text = "Import frames", .Checked = True, .AutoSize = True}
    Private mSelectedOnly As New CheckBox With {.Text = "Update selected elements only", .AutoSize = True}

    Private Function Choices(kind As Integer) As Choices
        ' Kind 1 to 4 picks column, beam, brace or precast slab beam; any other kind is outside
        ' the array.
        Return {mSelectedColumnTypes, mSelectedBeamTypes, mSelectedBraceTypes, mSelectedPrecastSlabBeamTypes}(kind - 1)
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        Dim rows As New List(Of Control)
        ' There is one row for each distinct kind and section name, taken from straight and arc
        ' frames alike, and each box carries its frame in Tag for Accept.
        For Each frame In m_AutoDeskModel.Lines.Concat(m_AutoDeskModel.Arcs).GroupBy(Function(f) f.Kind & f.SectionName).Select(Function(g) g.First())
            Dim box As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260, .Tag = frame}, chosen As PairStrings = Nothing
            ' Index 0 leaves the section without a chosen type.
            box.Items.Add("(new type)")
            ' Only types among mAllElements are offered: column types for kind 1 and structural
            ' framing types for the other kinds.
            box.Items.AddRange(FrameTypes(frame.Kind, mAllElements).Select(Function(s) New PairStrings With {.First = s.FamilyName, .Second = s.Name}).ToArray())
            Choices(frame.Kind).TryGetValue(frame.SectionName, chosen)
            ' Selects the item whose family: name text equals the saved choice. Math.Max turns
            ' FindIndex's -1 into 0 when nothing matches.
            box.SelectedIndex = Math.Max(0, box.Items.Cast(Of Object)().ToList().FindIndex(Function(item) item.ToString() = chosen?.ToString()))
            rows.AddRange({New Label With {.Text = frame.SectionName & " (" & {"column", "beam", "brace", "precast slab beam"}(frame.Kind - 1) & ")", .AutoSize = True}, box})
        Next
        ' The selected-only option can be ticked only when something is selected.
        mSelectedOnly.Enabled = mSelectedElements.Count > 0
        AddControlsAndButtons(rows.Concat({mFrames, mSelectedOnly}).ToArray())
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub Accept()
        ' Reads only the combo boxes inside the panel made by AddControlsAndButtons; labels and
        ' checkboxes are skipped.
        For Each box In Controls(0).Controls.OfType(Of ComboBox)()
            Dim frame As RevitFrame = box.Tag
            ' Picking a type saves it for the section. Picking "(new type)" removes any saved
            ' choice, so ImportAddZENLELIXSections will find or make a type.
            If TypeOf box.SelectedItem Is PairStrings Then Choices(frame.Kind)(frame.SectionName) = box.SelectedItem Else Choices(frame.Kind).Remove(frame.SectionName)
        Next
        ImportFrames = mFrames.Checked
        DoRevitSelectedItemsOnly = mSelectedOnly.Checked
    End Sub
End Class
