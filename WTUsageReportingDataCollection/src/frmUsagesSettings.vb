''' <summary>
''' The consent dialog: chkEnabled says whether the user takes part in usage reporting. OK and
''' Cancel close it with their DialogResult.
''' </summary>
Public Class frmUsagesSettings
    Inherits Form

    Friend WithEvents chkEnabled As New CheckBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        Me.Text = GetStringByID(2000, "Usages Reporting")
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(380, 110)
        chkEnabled.Text = "Take part in usage reporting: send anonymous counts of the features I use"
        chkEnabled.SetBounds(12, 12, 356, 40)
        btnOK.Text = "OK"
        btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        btnOK.SetBounds(212, 72, 75, 25)
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        btnCancel.SetBounds(293, 72, 75, 25)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.Controls.AddRange(New Control() {chkEnabled, btnOK, btnCancel})
    End Sub

End Class
