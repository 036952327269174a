Imports WTErrorReporting.Errors
Imports WTUsageReporting.DataCollection

''' <summary>
''' An example host: its tool strip holds tlsBtnUpdater, after which the two libraries put their
''' buttons. One button uses a feature, the other records an error.
''' </summary>
Public Class frmMain
	Inherits Form

	''' <summary>
	''' The same name is both the key looked up in Features and the argument to UpdateUsages, so
	''' both must agree.
	''' </summary>
	Private Const FeatureName As String = "Convert"

	Private WithEvents tlsMain As New ToolStrip
	Private WithEvents btnConvert As New Button
	Private WithEvents btnError As New Button
	Private mErrors As ErrorReporting = Nothing
	Private mUsages As UsagesReporting = Nothing

	<STAThread()> _
	Public Shared Sub Main()
		Application.EnableVisualStyles()
		Application.Run(New frmMain)
	End Sub

	Public Sub New()
		Me.Text = "Example host"
		Me.ClientSize = New Size(520, 150)
		tlsMain.Items.Add(New ToolStripButton("Check for updates") With {.Name = "tlsBtnUpdater"})
		btnConvert.Text = "Convert a file"
		btnConvert.SetBounds(12, 100, 190, 30)
		btnError.Text = "Record an error"
		btnError.SetBounds(318, 100, 190, 30)
		Me.Controls.AddRange(New Control() {tlsMain, btnConvert, btnError})
	End Sub

	Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
		' Each constructor also becomes its part's modGlobal instance, which that part's dialogs
		' read and change.
		mErrors = New ErrorReporting(Nothing)
		mUsages = New UsagesReporting(Nothing)
		' Errors raised inside the usage part flow into the error log from here on. That includes
		' errors from the Init and Save calls below.
		AddHandler mUsages.OnError, AddressOf mErrors.AddError
		' Load restores earlier errors and the user's choices before Init adds the button that
		' shows them.
		mErrors.Load()
		mErrors.Init(tlsMain)
		mUsages.Init(tlsMain)
		' Features gets a zero-count entry and is saved the first time only. On later runs the
		' saved entry is found and nothing is added.
		If Not mUsages.Features.Exists(Function(x) x.Name = FeatureName) Then
			mUsages.Features.Add(New FeatureUsages With {.Name = FeatureName})
			mUsages.Save()
		End If
	End Sub

	Private Sub btnConvert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConvert.Click
		mUsages.UpdateUsages(FeatureName, 1)
	End Sub

	Private Sub btnError_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnError.Click
		mErrors.AddError("The example failed on purpose.", "Example.frmMain.btnError_Click")
		' Send uploads at once on a worker thread, and Ask may show the dialog. NoSend matches no
		' Case, so the error is only kept in the log.
		Select Case mErrors.ErrorOption
			Case ErrorReporting.ERROROPTIONTYPES.EOT_SEND
				mErrors.SubmitReportOnThread()
			Case ErrorReporting.ERROROPTIONTYPES.EOT_ASK
				If Not mErrors.IsUserDenied Then mErrors.ShowSubmitForm(Me)
		End Select
	End Sub

End Class
