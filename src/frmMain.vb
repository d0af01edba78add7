''' <summary>
''' The main window: shows the ActiveSync settings that the modules read and hands each change
''' to them. The modules report their own errors.
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Two columns, so each AddRow call fills one row with a caption label and its control, in the
    ''' order the constructor makes the calls.
    ''' </summary>
    Private tblMain As New TableLayoutPanel
    ''' <summary>
    ''' Friend rather than Private so the tests can read and set these controls directly. A Dim list
    ''' with As New gives each name its own instance.
    ''' </summary>
    Friend lblVersion, lblInstDir, lblSourceDir As New Label
    Friend lstPartners As New ListBox
    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below wire up each Click handler.
    ''' </summary>
    Friend WithEvents btnDelete, btnSave, btnRemove, btnService As New Button
    Friend WithEvents chkGuest, chkAppMgr As New CheckBox
    Friend numRasTimeout, numPWTimeout, numRasResp, numV2Wait As New NumericUpDown
    Friend txtInstall As New TextBox

    Public Sub New()
        Text = "ActiveTweak"
        AutoSize = True
        tblMain.ColumnCount = 2
        tblMain.AutoSize = True
        Controls.Add(tblMain)
        ' Rows appear in call order. Rows with an empty caption put a button or check box beside a
        ' blank label.
        AddRow("ActiveSync version", lblVersion)
        AddRow("Install folder", lblInstDir)
        AddRow("Source folder", lblSourceDir)
        AddRow("Partners", lstPartners)
        AddRow("", btnDelete, "Delete partner")
        AddRow("", chkGuest, "Guest connections only")
        AddRow("", chkAppMgr, "Silent application install")
        AddRow("RasTimeoutPause", numRasTimeout)
        AddRow("CheckPasswordTimeoutSeconds", numPWTimeout)
        AddRow("RasTimeoutResponseWait", numRasResp)
        AddRow("WaitV2TimeoutSeconds", numV2Wait)
        AddRow("", btnSave, "Save timeouts")
        AddRow("AutoStartOnConnect value", txtInstall)
        AddRow("", btnRemove, "Remove")
        AddRow("", btnService, "Remove connection agent from start-up")
    End Sub

    'Puts a caption and its control on the next row of the table
    Private Sub AddRow(ByVal caption As String, ByVal ctl As Control, Optional ByVal ctlText As String = Nothing)
        tblMain.Controls.Add(New Label With {.Text = caption, .AutoSize = True})
        If ctlText IsNot Nothing Then ctl.Text = ctlText
        ' NumericUpDown defaults to a Maximum of 100, so a stored timeout above that would throw
        ' when frmMain_Load assigns it. Raising the cap to Integer.MaxValue lets larger registry
        ' values through.
        If TypeOf ctl Is NumericUpDown Then
            CType(ctl, NumericUpDown).Maximum = Integer.MaxValue
        Else
            ctl.AutoSize = True
        End If
        tblMain.Controls.Add(ctl)
    End Sub

    'Only reads the registry
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The version and install folder are kept in ASVer and ASInstDir as well as shown in the
        ' labels.
        ASVer = GetAsyncVersion()
        ASInstDir = GetInstallDir()
        lblVersion.Text = ASVer
        lblInstDir.Text = ASInstDir
        lblSourceDir.Text = GetSourceDir()
        ShowPartners()
        chkGuest.Checked = IsGuest()
        ' Any nonzero SilentInstall value shows as checked, but chkAppMgr_Click writes back only 1
        ' or 0.
        chkAppMgr.Checked = GetAppMgr() <> 0
        numRasTimeout.Value = getRasTimeout()
        numPWTimeout.Value = getPWTimeout()
        numRasResp.Value = getRasRespTimeout()
        numV2Wait.Value = getV2Wait()
    End Sub

    'The list index is the index into PartnerKey and PartnerID
    Private Sub ShowPartners()
        ' Each call rebuilds PartnerKey and PartnerID before clearing the list, so the list is
        ' refilled from fresh arrays and its indexes match them.
        GetPartners()
        lstPartners.Items.Clear()
        ' GetPartners leaves PartnerKey Nothing when there is no Partners key yet
        If PartnerKey Is Nothing Then Return
        For i As Integer = 0 To PartnerKey.Length - 1
            ' A partner with no DisplayName still takes its row, as an empty one.
            lstPartners.Items.Add(PartnerID(i) & "")
        Next
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        ' Deletes by list index, which matches the partner arrays. ShowPartners then rereads them
        ' so the indexes line up again once the row is gone.
        DeletePartner(lstPartners.SelectedIndex)
        ShowPartners()
    End Sub

    Private Sub chkGuest_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chkGuest.Click
        ' A CheckBox flips Checked before raising Click, so this passes the new state rather than
        ' the old one.
        ToggleGuest(chkGuest.Checked)
    End Sub

    Private Sub chkAppMgr_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chkAppMgr.Click
        If chkAppMgr.Checked Then
            ToggleAppMgr(1)
        Else
            ToggleAppMgr(0)
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        ' Each name is both the registry value and its box's caption. One click saves all four.
        SaveTimeout("RasTimeoutPause", numRasTimeout.Value)
        SaveTimeout("CheckPasswordTimeoutSeconds", numPWTimeout.Value)
        SaveTimeout("RasTimeoutResponseWait", numRasResp.Value)
        SaveTimeout("WaitV2TimeoutSeconds", numV2Wait.Value)
    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemove.Click
        DeleteInstall(txtInstall.Text)
    End Sub

    Private Sub btnService_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnService.Click
        DeleteService()
    End Sub
End Class
