''' <summary>
''' Asks the user for a review. btnReview opens modGlobal.UsagesReporting.ReviewURL and closes with
''' OK; btnLater closes without. chkEnabled is "don't ask me again".
''' </summary>
Public Class frmReview
    Inherits Form

    Friend WithEvents lblMessage As New Label
    ''' <summary>
    ''' Nothing here reads chkEnabled. Its Checked state can still be read on the form after
    ''' ShowDialog returns.
    ''' </summary>
    Friend WithEvents chkEnabled As New CheckBox
    Friend WithEvents btnReview As New Button
    Friend WithEvents btnLater As New Button

    Public Sub New()
        Me.Text = "Review"
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(380, 130)
        lblMessage.Text = "Thank you for using " & Application.ProductName & ". Would you take a moment to write a review?"
        lblMessage.SetBounds(12, 12, 356, 40)
        chkEnabled.Text = "Don't ask me again"
        chkEnabled.SetBounds(12, 58, 356, 24)
        btnReview.Text = "Write a review"
        btnReview.SetBounds(162, 94, 110, 25)
        btnLater.Text = "Not now"
        ' "Not now" closes with Cancel through DialogResult alone, without any handler.
        btnLater.DialogResult = System.Windows.Forms.DialogResult.Cancel
        btnLater.SetBounds(278, 94, 90, 25)
        Me.AcceptButton = btnReview
        Me.CancelButton = btnLater
        Me.Controls.AddRange(New Control() {lblMessage, chkEnabled, btnReview, btnLater})
    End Sub

    Private Sub btnReview_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReview.Click
        Try
            ' Process.Start passes the URL to the system to open. If it throws, the catch records
            ' the message through AddError instead of letting it escape the dialog.
            Process.Start(modGlobal.UsagesReporting.ReviewURL)
        Catch ex As Exception
            modGlobal.UsagesReporting.AddError(ex.Message, "DataCollection.frmReview.btnReview_Click")
        End Try
        ' OK is returned even when opening the URL failed, so the caller still sees that the user
        ' chose to review.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
