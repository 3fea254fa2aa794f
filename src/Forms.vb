' The forms of the commands, built in code.
Public Module FormLayout
    ' Stacks the controls top-down in the form.
    Public Sub AddControls(form As Form, ParamArray controls() As Control)
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .AutoScroll = True, .WrapContents = False}
        panel.Controls.AddRange(controls)
        form.Controls.Add(panel)
    End Sub
End Module

' Export options: the whole project or only the selection. Anything but OK cancels.
Public Class frmOptions
    Inherits Form
    Public mAllElements, mSelectedElements As ICollection(Of ElementId)
    Public chkSelection As New CheckBox With {.Text = "Export selected elements only", .AutoSize = True}
    Private mCounts As New Label With {.AutoSize = True}, mOK As Boolean

    Public Sub New()
        Text = "Export to New ETABS SAFE or SAP2000 Model"
        Dim ok As New Button With {.Text = "OK"}, cancel As New Button With {.Text = "Cancel"}
        AddHandler ok.Click, Sub()
                                 mOK = True
                                 DoRevitSelectedItemsOnly = chkSelection.Checked
                                 Close()
                             End Sub
        AddHandler cancel.Click, Sub() Close()
        AcceptButton = ok
        CancelButton = cancel
        AddControls(Me, mCounts, chkSelection, ok, cancel)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        mCounts.Text = mAllElements.Count & " elements in the project, " & mSelectedElements.Count & " selected"
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not mOK Then FormCancelled = True
        MyBase.OnFormClosing(e)
    End Sub
End Class

' Shown while an export collects the project or an import changes it; closes itself when done.
Public Class FrmStatus
    Inherits Form
    Public mDoingImport, mUpdateEtabsModel As Boolean, mElements As ICollection(Of ElementId), m_AutodeskModel As S_AutoDeskModel
    Private mStatus As New Label With {.AutoSize = True}

    Public Sub New()
        Dim cancel As New Button With {.Text = "Cancel"}
        AddHandler cancel.Click, Sub() FormCancelled = True
        AddControls(Me, mStatus, cancel)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        mStatus.Text = If(mDoingImport, "Updating the Revit project...", "Collecting the Revit project...")
        Refresh()
        ' An error ends the run as a cancel does, after it is shown and logged.
        Try
            ExportRevitProject(mElements)
        Catch ex As Exception
            OverAllGlobalError(ex, mStatus.Text)
            FormCancelled = True
        End Try
        Close()
    End Sub
End Class
