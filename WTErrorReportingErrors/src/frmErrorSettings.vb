''' <summary>
''' Shows modGlobal.ErrorReporting.ErrorOption as three choices. OK stores the choice and saves;
''' Cancel changes nothing.
''' </summary>
Public Class frmErrorSettings
	Inherits Form

	''' <summary>
	''' The three radio buttons share one parent, so WinForms lets only one be checked. btnOK_Click
	''' tests Send, then NoSend, and treats anything else as Ask.
	''' </summary>
	Friend WithEvents rdoSend As New RadioButton
	Friend WithEvents rdoAsk As New RadioButton
	Friend WithEvents rdoNoSend As New RadioButton
	Friend WithEvents btnOK As New Button
	Friend WithEvents btnCancel As New Button

	Public Sub New()
		' GetStringByID falls back to the English caption when no language is loaded or the
		' language has no text for 2016.
		Me.Text = GetStringByID(2016, "Error Reporting")
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.StartPosition = FormStartPosition.CenterParent
		Me.ClientSize = New Size(380, 140)
		rdoSend.Text = "Send error reports automatically"
		rdoSend.SetBounds(12, 12, 356, 24)
		rdoAsk.Text = "Ask me before sending an error report"
		rdoAsk.SetBounds(12, 38, 356, 24)
		rdoNoSend.Text = "Never send error reports"
		rdoNoSend.SetBounds(12, 64, 356, 24)
		btnOK.Text = "OK"
		btnOK.SetBounds(212, 104, 75, 25)
		btnCancel.Text = "Cancel"
		' Cancel closes the dialog through its DialogResult alone. No handler runs, so the stored
		' option and the log stay untouched.
		btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		btnCancel.SetBounds(293, 104, 75, 25)
		Me.AcceptButton = btnOK
		Me.CancelButton = btnCancel
		Me.Controls.AddRange(New Control() {rdoSend, rdoAsk, rdoNoSend, btnOK, btnCancel})

		' Every option other than Send or NoSend, Ask included, is shown as Ask, matching the Else
		' branch in btnOK_Click.
		Select Case modGlobal.ErrorReporting.ErrorOption
			Case ErrorReporting.ERROROPTIONTYPES.EOT_SEND
				rdoSend.Checked = True
			Case ErrorReporting.ERROROPTIONTYPES.EOT_NOSEND
				rdoNoSend.Checked = True
			Case Else
				rdoAsk.Checked = True
		End Select
	End Sub

	Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
		With modGlobal.ErrorReporting
			If rdoSend.Checked Then
				.ErrorOption = ErrorReporting.ERROROPTIONTYPES.EOT_SEND
			ElseIf rdoNoSend.Checked Then
				.ErrorOption = ErrorReporting.ERROROPTIONTYPES.EOT_NOSEND
			Else
				.ErrorOption = ErrorReporting.ERROROPTIONTYPES.EOT_ASK
			End If
			' The choice is written to the log at once. The ShowSettingsForm test finds
			' <erroroption> in the file after OK.
			.Save()
		End With
		' btnOK has no DialogResult of its own, so setting it here, after the save, is what closes
		' the modal dialog with OK.
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
	End Sub

End Class
