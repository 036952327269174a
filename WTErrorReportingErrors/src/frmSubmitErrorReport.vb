Imports System.Text

''' <summary>
''' Asks the user to send the error report, with an e-mail address and comments filled from
''' modGlobal.ErrorReporting. Send stores them and starts the upload; Don't Send records the denial.
''' </summary>
Public Class frmSubmitErrorReport
	Inherits Form

	Friend WithEvents lblMessage As New Label
	Friend WithEvents lblEmail As New Label
	Friend WithEvents txtEmail As New TextBox
	Friend WithEvents lblComments As New Label
	Friend WithEvents txtComments As New TextBox
	Friend WithEvents btnSend As New Button
	Friend WithEvents btnDontSend As New Button

	Public Sub New()
		Me.Text = GetStringByID(2016, "Error Reporting")
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.StartPosition = FormStartPosition.CenterParent
		Me.ClientSize = New Size(400, 250)
		lblMessage.Text = Application.ProductName & " has recorded errors. Please send the error report to help us fix them."
		lblMessage.SetBounds(12, 12, 376, 32)
		lblEmail.Text = "Your e-mail (optional):"
		lblEmail.SetBounds(12, 50, 376, 18)
		txtEmail.SetBounds(12, 70, 376, 22)
		lblComments.Text = "What were you doing when the error happened?"
		lblComments.SetBounds(12, 98, 376, 18)
		txtComments.Multiline = True
		txtComments.SetBounds(12, 118, 376, 84)
		btnSend.Text = "Send"
		btnSend.SetBounds(212, 214, 85, 25)
		btnDontSend.Text = "Don't Send"
		btnDontSend.SetBounds(303, 214, 85, 25)
		Me.AcceptButton = btnSend
		' Esc clicks btnDontSend and so records a refusal. Closing with the title bar's box runs
		' no handler and records nothing.
		Me.CancelButton = btnDontSend
		Me.Controls.AddRange(New Control() {lblMessage, lblEmail, txtEmail, lblComments, txtComments, btnSend, btnDontSend})

		With modGlobal.ErrorReporting
			txtEmail.Text = .Email
			' Comments is held as UTF-8 bytes and is decoded for the text box. When it is Nothing,
			' no comment was kept and the box stays empty.
			If (.Comments IsNot Nothing) Then txtComments.Text = Encoding.UTF8.GetString(.Comments)
		End With
	End Sub

	Private Sub btnSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSend.Click
		With modGlobal.ErrorReporting
			.Email = txtEmail.Text
			' Encoded back to UTF-8 bytes, so accented text survives the trip through the log
			' unchanged.
			.Comments = Encoding.UTF8.GetBytes(txtComments.Text)
			' The upload runs on another thread, so the dialog closes at once. The tests show the
			' errors are cleared only after the server answers OK.
			.SubmitReportOnThread()
		End With
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
	End Sub

	Private Sub btnDontSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDontSend.Click
		With modGlobal.ErrorReporting
			' AddError clears this flag again, so a later error can ask the user anew.
			.IsUserDenied = True
			' The refusal is saved, and the log then holds <isuserdenied>true</isuserdenied>.
			.Save()
		End With
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
	End Sub

End Class
