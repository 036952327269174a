' Sends the saved error log off the machine in three ways: attached to a mail compose window
' through MAPI, uploaded over HTTP either synchronously or in the background, or as a prefilled
' mailto message that carries system details. The log-based paths read the same Errors.Log file in
' the per-user roaming folder given by the class's default property, so the file must already be
' written; SubmitReport calls Save itself first. An accepted upload clears the error list and
' rewrites the file. Failures are caught, and the methods that return a result report them as
' False.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports WTErrorReporting.SendFileTo
Partial Public Class ErrorReporting

	''' <summary>
	''' Opens the mail client's compose window with the log attached. The result is True only when
	''' the log file exists and the MAPI calls raise nothing. Nothing is saved first, so errors that
	''' are only in memory are not included.
	''' </summary>
	Public Function SendToEmail() As Boolean
		Try
			' Me(...) is the default indexed property, which returns a folder such as
			' ...\Roaming\Company\Product 3.2.
			Dim vErrorReportFilePath As String = Me(Application.ExecutablePath, Application.CompanyName, Application.ProductName)

			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)
			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)

			vErrorReportFilePath = Path.Combine(vErrorReportFilePath, "Errors.Log")

			If File.Exists(vErrorReportFilePath) Then
				Dim vTitle As String = String.Format("Error Report Submission [{0} {1}]", Me.Product_Name, Me.Product_Version)
				With New MAPI
					.AddAttachment(vErrorReportFilePath)
					.AddRecipientTo("support@vendor.example")
					.SendMailPopup(vTitle, "Please write any additional information you may have.")
				End With
				Return True
			End If
		Catch ex As Exception
		End Try
		Return False
	End Function 'SendToEmail

	Public Sub SubmitReportOnThread()
		Try
			' Runs SubmitReport(True) on a new thread so that saving and starting the upload do
			' not block the caller.
			Dim vReporter As New Threading.Thread(AddressOf SubmitReportAsync)
			vReporter.Start()
		Catch ex As Exception
		End Try
	End Sub

	Public Function SubmitReport(Optional ByVal isAsync As Boolean = False) As Boolean
		Try
			Dim vServerURL As String = "http://www.vendor.example/error/errorsubmit.php"

			' Saving first makes the uploaded file match the current in-memory state; if saving
			' fails, nothing is sent.
			If Save() Then
				Dim vErrorReportFilePath As String = Me(Application.ExecutablePath, Application.CompanyName, Application.ProductName)

				If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)
				If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)

				vErrorReportFilePath = Path.Combine(vErrorReportFilePath, "Errors.Log")

				If File.Exists(vErrorReportFilePath) Then
					' Only one WebClient is kept, because the WithEvents field ties its completion
					' event to the retry handler.
					If (mClient IsNot Nothing) Then
						mClient.Dispose()
						mClient = Nothing
					End If

					mClient = New WebClient
					With mClient
						.Headers.Add("UPLOAD_ID", "YOUR_UPLOAD_ID")

						If Not isAsync Then
							Dim vResponse As Byte() = .UploadFile(vServerURL, vErrorReportFilePath)
							Dim vResult As String = System.Text.Encoding.UTF8.GetString(vResponse)
							' Only an exact "OK" reply counts as accepted; the list is then
							' emptied and the empty log saved.
							If vResult = "OK" Then
								_Errors.Clear()
								Me.Save()
								Return True
							End If
						Else
							' Here True means only that the upload started; its outcome is handled
							' in mClient_UploadFileCompleted.
							.UploadFileAsync(New Uri(vServerURL), vErrorReportFilePath)
							Return True
						End If
					End With
				End If
			End If
		Catch ex As Exception
		End Try
		Return False
	End Function 'SubmitReport

	Public Sub ShowSubmitForm(ByVal vOwner As Form)
		Try
			Dim vForm As New frmSubmitErrorReport
			vForm.Owner = vOwner
			vForm.ShowDialog()
			vForm.Dispose()
		Catch ex As Exception
		End Try
	End Sub

	Public Sub SendSupportEmail(Optional ByVal vSupportEmail As String = "support@vendor.example")
		Dim vProductName As String = String.Format("{0} {1}", Me.Product_Name, Me.Product_Version)
		Try
			Dim vSubject As String = String.Format("Support For [ {0} ]", vProductName)
			Dim vContent As String = ""

			With Me
				' %0A is the URL-encoded line break a mailto body needs; the CrLf breaks in the
				' note are converted the same way below.
				vContent = String.Format("BuildDate                 : {0}%0AExecutablePath        : {1}%0AWindowsRoot           : {2}%0ASystemRoot              : {3}%0ALocale                       : {4}%0APhysicalMemory      : {5}%0AOSName                  : {6}%0AOSVersion                : {7}%0AOSServicePack         : {8}%0AOSArchitecture        : {9}",
				.BuildDate,
				.ExecutablePath,
				.WindowsRoot,
				.SystemRoot,
				.Locale,
				.PhysicalMemory,
				.OSName,
				.OSVersion,
				.OSServicePack,
				.OSArchitecture)
			End With

			Dim vBody As String = "Note:" + vbCrLf + "Please explain your issues with details if necessary with screenshot of application." + vbCrLf + vbCrLf + vContent
			Dim Url As String = String.Format("mailto:{0}?subject={1}&body={2}", vSupportEmail, vSubject, vBody.Replace(vbCrLf, "%0A"))

			Dim vStartInfo As New System.Diagnostics.ProcessStartInfo(Url)
			System.Diagnostics.Process.Start(vStartInfo)
		Catch ex As Exception
			' Reached when no handler accepts the mailto link, so the address goes to the
			' clipboard for manual use.
			Clipboard.SetText(vSupportEmail)
			MsgBox("Unable to find default email client application." + vbCrLf + "Support email address is copied into clipboard.", MsgBoxStyle.Exclamation, vProductName)
		End Try
	End Sub
End Class
