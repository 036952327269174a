' Keeps a product's error history together with machine details and persists it as XML in
' Errors.Log, under a per-user roaming folder named after company, product and major.minor
' version. The constructor that takes an argument gathers the machine fields and registers the
' instance and a language table in modGlobal; the parameterless constructor exists for
' XmlSerializer. AddError merges repeated errors and saves at once. Load restores only the user's
' errors and choices and keeps the freshly gathered machine data. Init adds a toolbar button whose
' click opens the settings form and may then offer to submit the report. File operations catch
' their exceptions, and those returning Boolean report failure as False.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Serialization
Imports WTErrorReporting
Imports WTLanguageManager.Classes
<Serializable()> _
<XmlRoot("errorreporting")> _
Partial Public Class ErrorReporting

	''' <summary>
	''' WithEvents binds UploadFileCompleted of whichever client SubmitReport assigns here to
	''' mClient_UploadFileCompleted.
	''' </summary>
	Private WithEvents mClient As Net.WebClient = Nothing

	''' <summary>
	''' Pause before each upload retry; shared by all instances.
	''' </summary>
	Private Shared waitTime As TimeSpan

	Private _ProductName As String = ""
	Private _Version As String = ""
	Private _BuildDate As DateTime = DateTime.MinValue
	Private _OSName As String = ""
	Private _OSVersion As String = ""
	Private _OSServicePack As String = ""
	Private _OSArchitecture As String = ""
	Private _ExecutablePath As String = ""
	Private _WindowsRoot As String = ""
	Private _SystemRoot As String = ""
	Private _Locale As String = ""
	''' <summary>
	''' Newest or most recently repeated errors sit at index 0. An instance made by the
	''' parameterless constructor keeps this as Nothing until a list is assigned, and AddError does
	''' nothing while it is Nothing.
	''' </summary>
	Private _Errors As List(Of ErrorLog) = Nothing
	''' <summary>
	''' AddError resets this to False on every new or repeated error.
	''' </summary>
	Private _IsUserDenied As Boolean = False
	''' <summary>
	''' A new report starts at EOT_ASK.
	''' </summary>
	Private _ErrorOption As ERROROPTIONTYPES = ERROROPTIONTYPES.EOT_ASK
	Private _Email As String = ""
	''' <summary>
	''' XmlSerializer writes a byte array as base64 text.
	''' </summary>
	Private _Comments As Byte() = New Byte() {}
	Private _MSOfficeProductVersion As String = ""
	Private _PhysicalMemory As String = ""

	<XmlElement("productname")> _
	Public Property ProductName As String
		Get
			Return _ProductName
		End Get
		Set(ByVal value As String)
			_ProductName = value
		End Set
	End Property

	<XmlElement("productversion")> _
	Public Property Version As String
		Get
			Return _Version
		End Get
		Set(ByVal value As String)
			_Version = value
		End Set
	End Property

	<XmlElement("builddate")> _
	Public Property BuildDate As DateTime
		Get
			Return _BuildDate
		End Get
		Set(ByVal value As DateTime)
			_BuildDate = value
		End Set
	End Property

	<XmlElement("osname")> _
	Public Property OSName As String
		Get
			Return _OSName
		End Get
		Set(ByVal value As String)
			_OSName = value
		End Set
	End Property

	<XmlElement("osversion")> _
	Public Property OSVersion As String
		Get
			Return _OSVersion
		End Get
		Set(ByVal value As String)
			_OSVersion = value
		End Set
	End Property

	<XmlElement("osservicepack")> _
	Public Property OSServicePack As String
		Get
			Return _OSServicePack
		End Get
		Set(ByVal value As String)
			_OSServicePack = value
		End Set
	End Property

	<XmlElement("osarchitecture")> _
	Public Property OSArchitecture As String
		Get
			Return _OSArchitecture
		End Get
		Set(ByVal value As String)
			_OSArchitecture = value
		End Set
	End Property

	<XmlElement("executablepath")> _
	Public Property ExecutablePath As String
		Get
			Return _ExecutablePath
		End Get
		Set(ByVal value As String)
			_ExecutablePath = value
		End Set
	End Property

	<XmlElement("windowsroot")> _
	Public Property WindowsRoot As String
		Get
			Return _WindowsRoot
		End Get
		Set(ByVal value As String)
			_WindowsRoot = value
		End Set
	End Property

	<XmlElement("systemroot")> _
	Public Property SystemRoot As String
		Get
			Return _SystemRoot
		End Get
		Set(ByVal value As String)
			_SystemRoot = value
		End Set
	End Property

	<XmlElement("locale")> _
	Public Property Locale As String
		Get
			Return _Locale
		End Get
		Set(ByVal value As String)
			_Locale = value
		End Set
	End Property

	<XmlArrayItem("errorlog")> _
	<XmlArray("errors")> _
	Public Property Errors As List(Of ErrorLog)
		Get
			Return _Errors
		End Get
		Set(ByVal value As List(Of ErrorLog))
			_Errors = value
		End Set
	End Property

	<XmlElement("isuserdenied")> _
	Public Property IsUserDenied As Boolean
		Get
			Return _IsUserDenied
		End Get
		Set(ByVal value As Boolean)
			_IsUserDenied = value
		End Set
	End Property

	<XmlElement("erroroption")> _
	Public Property ErrorOption As ERROROPTIONTYPES
		Get
			Return _ErrorOption
		End Get
		Set(ByVal value As ERROROPTIONTYPES)
			_ErrorOption = value
		End Set
	End Property

	<XmlElement("email")> _
	Public Property Email As String
		Get
			Return _Email
		End Get
		Set(ByVal value As String)
			_Email = value
		End Set
	End Property

	<XmlElement("comments")> _
	Public Property Comments As Byte()
		Get
			Return _Comments
		End Get
		Set(ByVal value As Byte())
			_Comments = value
		End Set
	End Property

	<XmlIgnore()> _
	Public Property Enabled As Boolean
		Get
			' Reads False while Init has not created the button, and setting it then has no
			' effect.
			Return If(tlsBtnErrorReporting IsNot Nothing, tlsBtnErrorReporting.Enabled, False)
		End Get
		Set(ByVal value As Boolean)
			If (tlsBtnErrorReporting IsNot Nothing) Then
				tlsBtnErrorReporting.Enabled = value
			End If
		End Set
	End Property

	<XmlIgnore()> _
	Public ReadOnly Property Product_Name As String
		Get
			Return Application.ProductName
		End Get
	End Property

	<XmlIgnore()> _
	Public ReadOnly Property Product_Version As String
		Get
			' Only the major and minor parts are used, so major 3 and minor 2 give "3.2"; the
			' application's version string is the fallback.
			Dim vVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
			If (vVersionInfo IsNot Nothing) Then
				Return String.Format("{0}.{1}", vVersionInfo.ProductMajorPart, vVersionInfo.ProductMinorPart)
			End If
			Return Application.ProductVersion
		End Get
	End Property

	''' <summary>
	''' Returns ApplicationData\company\product with " major.minor" appended, for example
	''' ...\Roaming\Company\Product 3.2. The version is read from the given executable, and the
	''' folder is not created here.
	''' </summary>
	<XmlIgnore()> _
	Default Public ReadOnly Property GetSystemRoamingFolderPath(ByVal vExecutablePath As String, ByVal vCompanyName As String, ByVal vProductName As String) As String
		Get
			Dim vVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(vExecutablePath)
			Dim vPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
			vPath = Path.Combine(vPath, vCompanyName)
			vPath = Path.Combine(vPath, vProductName)
			vPath &= String.Format(" {0}.{1}", vVersionInfo.ProductMajorPart, vVersionInfo.ProductMinorPart)
			vVersionInfo = Nothing
			Return vPath
		End Get
	End Property

	''' <summary>
	''' Uses the same layout rooted at CommonApplicationData, the machine-wide folder shared by all
	''' users.
	''' </summary>
	Public ReadOnly Property GetCommonRoamingFolderPath(ByVal vExecutablePath As String, ByVal vCompanyName As String, ByVal vProductName As String) As String
		Get
			Dim vVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(vExecutablePath)
			Dim vPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
			vPath = Path.Combine(vPath, vCompanyName)
			vPath = Path.Combine(vPath, vProductName)
			vPath &= String.Format(" {0}.{1}", vVersionInfo.ProductMajorPart, vVersionInfo.ProductMinorPart)
			vVersionInfo = Nothing
			Return vPath
		End Get
	End Property

	Public Property MSOfficeProductVersion As String
		Get
			Return _MSOfficeProductVersion
		End Get
		Set(ByVal value As String)
			_MSOfficeProductVersion = value
		End Set
	End Property

	Public Property PhysicalMemory As String
		Get
			Return _PhysicalMemory
		End Get
		Set(ByVal value As String)
			_PhysicalMemory = value
		End Set
	End Property

	''' <summary>
	''' The argument is ignored; it only separates this constructor from the parameterless one
	''' XmlSerializer needs. BuildDate is the last write time of the calling assembly's file, and
	''' each new instance replaces modGlobal.ErrorReporting, so later users of the global see the
	''' newest one.
	''' </summary>
	Public Sub New(ByVal vDummay As Object)
		With Me
			.ProductName = Product_Name
			.Version = Product_Version
			.BuildDate = New FileInfo(Assembly.GetCallingAssembly().Location).LastWriteTime
			.ExecutablePath = Assembly.GetCallingAssembly().Location
			.WindowsRoot = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
			.SystemRoot = Environment.SystemDirectory
			.Locale = CultureInfo.CurrentCulture.EnglishName
			.Errors = New List(Of ErrorLog)
			.IsUserDenied = False
			.PhysicalMemory = modGlobal.FormatByteSize(CLng(New Microsoft.VisualBasic.Devices.ComputerInfo().TotalPhysicalMemory))
		End With
		' The OS fields are filled through ByRef arguments directly into the backing fields.
		SystemInfo.getOSInfo(_OSName, _OSVersion, _OSServicePack, _OSArchitecture)
		modGlobal.ErrorReporting = Me
		' The built-in English table is loaded so that string lookups work before ChangeLanguage
		' is ever called.
		modGlobal.Language = New WTLanguageManager.Classes.Language()
		modGlobal.Language.LoadDefaultLanguage(My.Resources.Error_English)
	End Sub

	<Obsolete("This method has been deprecated and is used internally for xml serialization. Please use ErrorReporting(ByVal vDummay) instead.")> _
	Public Sub New()
	End Sub

	''' <summary>
	''' Earlier entries are matched case-insensitively on both text and source. A match is moved to
	''' the front, its date refreshed and its Count raised; for example, "Timeout" from "Net" logged
	''' twice leaves one entry at index 0 whose count went up by one. Empty error text is ignored.
	''' </summary>
	Public Sub AddError(ByVal vError As String, ByVal vSourceName As String)
		Try
			If (_Errors IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(vError)) Then
				'new error
				'find the same error that occured before
				Dim vOldError As ErrorLog = _Errors.Find(Function(x) x.Error.ToUpper = vError.ToUpper AndAlso x.SourceName.ToUpper = vSourceName.ToUpper)
				If (vOldError IsNot Nothing) Then
					_Errors.Remove(vOldError)
					With vOldError
						.ErrorDate = Now
						.Count += 1
					End With
				Else
					vOldError = New ErrorLog(vError, Now, vSourceName)
				End If
				_Errors.Insert(0, vOldError)
				' The file is rewritten on every call, so the log on disk follows the list after
				' each added error.
				_IsUserDenied = False
				Me.Save()
			End If
		Catch ex As Exception
		End Try
	End Sub 'AddError

	''' <summary>
	''' retryCount is a Static local, so it keeps its value between calls on this instance. After a
	''' failure the upload is retried up to two times, each time after sleeping waitTime on the
	''' thread that raised the event; a success, or the third failure, resets it to 0.
	''' </summary>
	Private Sub mClient_UploadFileCompleted(ByVal sender As Object, ByVal e As System.Net.UploadFileCompletedEventArgs) Handles mClient.UploadFileCompleted
		Static retryCount As Integer = 0
		Try
			If e.Error Is Nothing Then
				retryCount = 0

				Dim vResult As String = System.Text.Encoding.UTF8.GetString(e.Result)
				' Uses the same acceptance rule as the synchronous path: only an exact "OK" reply
				' clears the list and saves.
				If (vResult = "OK") Then
					_Errors.Clear()
					Me.Save()
				End If
			Else
				If (retryCount < 2) Then
					retryCount = retryCount + 1

					Threading.Thread.Sleep(waitTime)

					SubmitReport(True)
				Else
					retryCount = 0
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub

	Public Function GetIconSmall() As Image
		Try
			' Returns a clone so the caller may dispose it without affecting the shared resource
			' image; returns Nothing on failure.
			Return CType(My.Resources.red_error.Clone, Image)
		Catch ex As Exception
		End Try
		Return Nothing
	End Function

	Public Function GetIconBig() As Image
		Try
			Return CType(My.Resources.errorreporting.Clone, Image)
		Catch ex As Exception
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Inserts the button just after the item whose key is vToolButtonCaption. Nothing is added
	''' when the strip is Nothing, the key is not found, or a button already exists from an earlier
	''' call.
	''' </summary>
	Public Sub Init(ByVal vToolStrip As ToolStrip, Optional ByVal vToolButtonCaption As String = "tlsBtnUpdater")
		Try
			If (vToolStrip IsNot Nothing) AndAlso (tlsBtnErrorReporting Is Nothing) Then
				Dim vToolButton As ToolStripItem = vToolStrip.Items.Item(vToolButtonCaption)
				If (vToolButton IsNot Nothing) Then
					Dim vIndex As Integer = vToolStrip.Items.IndexOfKey(vToolButtonCaption)

					' ChangeLanguage later refreshes this caption using the same text ID.
					tlsBtnErrorReporting = New ToolStripButton(GetStringByID(2016, "Error Reporting"))
					With tlsBtnErrorReporting
						.TextAlign = ContentAlignment.BottomCenter
						.TextImageRelation = TextImageRelation.ImageAboveText
						.ImageScaling = ToolStripItemImageScaling.None
						.Image = My.Resources.errorreporting
						AddHandler .Click, AddressOf tlsBtnErrorReporting_ButtonClick
					End With

					vToolStrip.Items.Insert(vIndex + 1, tlsBtnErrorReporting)
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub

	Private tlsBtnErrorReporting As ToolStripButton = Nothing
	Public Sub ShowSettingsForm(ByVal vOwner As Form)
		Try
			' Shown modally and disposed once the user closes it.
			Dim vFrmErrorSettings As New frmErrorSettings
			With vFrmErrorSettings
				.Owner = vOwner
				.ShowDialog()
				.Dispose()
			End With
		Catch ex As Exception
		End Try
	End Sub 'ShowSettingsForm

	''' <summary>
	''' Maps a language file to its "Error_" sibling in the same folder; for example,
	''' Lang\French.btu becomes Lang\Error_French.btu. A file name already containing "Error_" is
	''' used as given. A missing or empty path falls back to built-in English. The result is
	''' True only when a file was loaded.
	''' </summary>
	Public Function ChangeLanguage(ByVal vLanguageFilePath As String)
		Dim vResult As Boolean = False

		If (Not String.IsNullOrEmpty(vLanguageFilePath)) Then
			Dim vErrorBTUFile As String = vLanguageFilePath
			If (Not Path.GetFileName(vErrorBTUFile).Contains("Error_")) Then
				vErrorBTUFile = Path.GetDirectoryName(vLanguageFilePath) & "\" & "Error_" & Path.GetFileName(vLanguageFilePath)
			End If

			If File.Exists(vErrorBTUFile) Then
				vResult = modGlobal.Language.LoadLanguage(vErrorBTUFile)
			Else
				modGlobal.Language.LoadDefaultLanguage(My.Resources.Error_English)
			End If
		Else
			modGlobal.Language.LoadDefaultLanguage(My.Resources.Error_English)
		End If

		' The caption is refreshed so the button follows the newly loaded table.
		If (tlsBtnErrorReporting IsNot Nothing) Then
			tlsBtnErrorReporting.Text = GetStringByID(2016, "Error Reporting")
		End If

		Return vResult
	End Function

	''' <summary>
	''' Writes the whole object as indented UTF-8 XML, preceded by a comment naming product and
	''' version; properties marked XmlIgnore are left out. The result is True only when
	''' serialization finished, and the writer is closed in Finally even on failure.
	''' </summary>
	Public Function Save() As Boolean
		Dim vResult As Boolean = False
		Try
			Dim vErrorReportFilePath As String = Me(Application.ExecutablePath, Application.CompanyName, Application.ProductName)

			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)
			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)

			vErrorReportFilePath = Path.Combine(vErrorReportFilePath, "Errors.Log")

			Try
				Dim vSerializer As XmlSerializer = Nothing
				Dim vWriter As XmlTextWriter = Nothing
				Try
					vSerializer = New XmlSerializer(Me.GetType)
					vWriter = New XmlTextWriter(vErrorReportFilePath, System.Text.Encoding.UTF8)
					vWriter.Formatting = System.Xml.Formatting.Indented
					vWriter.WriteStartDocument()
					vWriter.WriteComment(String.Format("{0} {1} Error Reporting File", _ProductName, _Version))
					vSerializer.Serialize(vWriter, Me)
					vResult = True
				Catch ex As Exception
				Finally
					If (vWriter IsNot Nothing) Then
						vWriter.Close()
					End If
				End Try
			Catch ex As Exception
			End Try
		Catch ex As Exception
		End Try
		Return vResult
	End Function 'Save

	''' <summary>
	''' Reads the file with DTDs prohibited and no resolver, then copies only the errors, denial
	''' flag, option, email and comments into this instance; the machine fields keep their
	''' constructor values. Returns False when the file is missing or cannot be read.
	''' </summary>
	Public Function Load() As Boolean
		Dim vResult As Boolean = False
		Try
			Dim vErrorReportFilePath As String = Me(Application.ExecutablePath, Application.CompanyName, Application.ProductName)

			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)
			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)

			vErrorReportFilePath = Path.Combine(vErrorReportFilePath, "Errors.Log")

			If File.Exists(vErrorReportFilePath) Then
				Dim vErrorReporting As ErrorReporting = Nothing
				Dim vStream As FileStream = Nothing
				Dim vSerializer As XmlSerializer = Nothing
				Try
					vSerializer = New XmlSerializer(Me.GetType)
					Dim vFileInfo As New FileInfo(vErrorReportFilePath)
					If vFileInfo.Exists Then
						vStream = vFileInfo.OpenRead
						Dim vSettings As New XmlReaderSettings
						vSettings.DtdProcessing = DtdProcessing.Prohibit
						vSettings.XmlResolver = Nothing
						vErrorReporting = CType(vSerializer.Deserialize(XmlReader.Create(vStream, vSettings)), ErrorReporting)
						If (vErrorReporting IsNot Nothing) Then
							_Errors = vErrorReporting.Errors
							_IsUserDenied = vErrorReporting.IsUserDenied
							_ErrorOption = vErrorReporting.ErrorOption
							_Email = vErrorReporting.Email
							_Comments = vErrorReporting.Comments
							vResult = True
						End If
					End If
				Catch ex As Exception
				Finally
					If (vStream IsNot Nothing) Then
						vStream.Close()
					End If
				End Try
			End If
		Catch ex As Exception
		End Try
		Return vResult
	End Function 'Load

	''' <summary>
	''' Returns True whenever the file is absent afterwards, including when it never existed.
	''' </summary>
	Public Function Delete() As Boolean
		Dim vResult As Boolean = False
		Try
			Dim vErrorReportFilePath As String = Me(Application.ExecutablePath, Application.CompanyName, Application.ProductName)

			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)
			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)

			vErrorReportFilePath = Path.Combine(vErrorReportFilePath, "Errors.Log")

			If File.Exists(vErrorReportFilePath) Then
				File.Delete(vErrorReportFilePath)
			End If
			vResult = Not File.Exists(vErrorReportFilePath)
		Catch ex As Exception
		End Try
		Return vResult
	End Function 'Delete

	''' <summary>
	''' The result checks only the target, so it is also True when the target already existed and
	''' there was no log to copy.
	''' </summary>
	Public Function SaveToDisk(ByVal vDiskFileName As String) As Boolean
		Try
			Dim vErrorReportFilePath As String = Me(Application.ExecutablePath, Application.CompanyName, Application.ProductName)

			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)
			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)

			vErrorReportFilePath = Path.Combine(vErrorReportFilePath, "Errors.Log")

			If File.Exists(vErrorReportFilePath) Then
				' An existing target is overwritten with the current log.
				File.Copy(vErrorReportFilePath, vDiskFileName, True)
			End If
		Catch ex As Exception
		End Try
		Return File.Exists(vDiskFileName)
	End Function 'SaveToDisk

	''' <summary>
	''' Opens the log with the program the shell associates with its file type.
	''' </summary>
	Public Sub ShowReport()
		Try
			Dim vErrorReportFilePath As String = Me(Application.ExecutablePath, Application.CompanyName, Application.ProductName)

			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)
			If (Not Directory.Exists(vErrorReportFilePath)) Then Directory.CreateDirectory(vErrorReportFilePath)

			vErrorReportFilePath = Path.Combine(vErrorReportFilePath, "Errors.Log")

			If File.Exists(vErrorReportFilePath) Then
				Process.Start(vErrorReportFilePath)
			End If
		Catch ex As Exception
		End Try
	End Sub 'ShowReport

	''' <summary>
	''' XmlSerializer stores the member name, not the number, in the file.
	''' </summary>
	Public Enum ERROROPTIONTYPES As Integer
		EOT_SEND = 1
		EOT_ASK = 2
		EOT_NOSEND = 3
	End Enum

End Class

Partial Public Class ErrorReporting

	''' <summary>
	''' The option is captured before the settings form opens. If the user switches to EOT_ASK from
	''' another option while errors are recorded, the submit form is offered right away. The strip's
	''' parent becomes the owner only when it is a Form.
	''' </summary>
	Private Sub tlsBtnErrorReporting_ButtonClick(ByVal sender As Object, ByVal e As EventArgs)
		Dim vErrorOption As ERROROPTIONTYPES = modGlobal.ErrorReporting.ErrorOption

		If (TypeOf tlsBtnErrorReporting.Owner.Parent Is Form) Then
			Me.ShowSettingsForm(tlsBtnErrorReporting.Owner.Parent)
		Else
			Me.ShowSettingsForm(Nothing)
		End If

		If modGlobal.ErrorReporting.ErrorOption = ERROROPTIONTYPES.EOT_ASK AndAlso _
		(vErrorOption <> ERROROPTIONTYPES.EOT_ASK) AndAlso _
		modGlobal.ErrorReporting.Errors.Count > 0 Then
			'ask user to send report
			If (TypeOf tlsBtnErrorReporting.Owner.Parent Is Form) Then
				modGlobal.ErrorReporting.ShowSubmitForm(tlsBtnErrorReporting.Owner.Parent)
			Else
				modGlobal.ErrorReporting.ShowSubmitForm(Nothing)
			End If
		End If
	End Sub

	''' <summary>
	''' Entry point for the thread that SubmitReportOnThread starts.
	''' </summary>
	Private Sub SubmitReportAsync()
		SubmitReport(True)
	End Sub

End Class
