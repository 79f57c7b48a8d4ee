' Keeps the OK button enabled only while every checked revision box holds a whole number made of
' digits 0-9. The firmware checkbox depends on the software checkbox, so firmware can be chosen
' only alongside software. Every checkbox, text-change and validation event ends in
' setOKButtonState, which re-checks both fields each time.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class BinariesUpdateVersionSelection
    Private Sub cb_SoftwareRev_CheckedChanged(sender As Object, e As EventArgs) Handles cb_SoftwareRev.CheckedChanged, cb_FirmwareRev.CheckedChanged
        If sender.Equals(cb_SoftwareRev) Then
            txt_SoftwareRev.Enabled = cb_SoftwareRev.Checked
            cb_FirmwareRev.Enabled = cb_SoftwareRev.Checked
            ' Unchecking firmware here raises CheckedChanged again, so this handler re-runs for
            ' the firmware box and disables its text field.
            If Not cb_FirmwareRev.Enabled Then
                cb_FirmwareRev.Checked = False
            End If
        ElseIf sender.Equals(cb_FirmwareRev) Then
            txt_FirmwareRev.Enabled = cb_FirmwareRev.Checked
        End If
        setOKButtonState()
    End Sub

    Private Sub txt_Validating(sender As Object, e As CancelEventArgs) Handles txt_FirmwareRev.Validating, txt_SoftwareRev.Validating
        setOKButtonState()
    End Sub

    Private Sub txt_SoftwareRev_TextChanged(sender As Object, e As EventArgs) Handles txt_FirmwareRev.TextChanged, txt_SoftwareRev.TextChanged
        setOKButtonState()
    End Sub

    Private Sub setOKButtonState()
        ' For a checked box, "12" passes while "" or "1.2" fails; the text of an unchecked box is
        ' ignored.
        Dim pattern As New Regex("^[0-9]+$")
        Dim enable As Boolean = True

        If cb_SoftwareRev.Checked AndAlso Not pattern.IsMatch(txt_SoftwareRev.Text) Then
            enable = False
        End If

        If cb_FirmwareRev.Checked AndAlso Not pattern.IsMatch(txt_FirmwareRev.Text) Then
            enable = False
        End If

        btn_OK.Enabled = enable
    End Sub
End Class
