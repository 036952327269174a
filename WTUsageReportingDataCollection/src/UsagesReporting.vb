' Keeps per-feature usage counts plus report and review settings for the running application, and
' saves them as XML in a file named Usages.Log inside a versioned folder under the user's roaming
' application data. Init adds a toolbar button next to an existing one and loads the saved file;
' if loading fails it writes a fresh file and stops. Otherwise Init decides whether to show the
' settings dialog, upload the report, or ask for a review. UpdateUsages adds to the counts and
' saves. SubmitReport saves and uploads the file through a WebClient; an "OK" reply zeroes the
' counts, stamps the send date and saves again. Failures are not thrown: AddError raises them
' through the OnError event.
Imports WTLanguageManager
Imports System.IO
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Diagnostics
Imports System.Globalization

<Serializable(), XmlRootAttribute("usagesreporting")> _
Public Class UsagesReporting

    ''' <summary>
    ''' Declared WithEvents so that mClient_UploadFileCompleted handles its asynchronous uploads.
    ''' Each SubmitReport call replaces this client, and the handler is rewired to the new one
    ''' automatically.
    ''' </summary>
    Private WithEvents mClient As System.Net.WebClient = Nothing
    ''' <summary>
    ''' Set only when Init finds its anchor button. The Enabled property, the click handler and
    ''' ChangeLanguage all act on this button.
    ''' </summary>
    Private tlsBtnUsagesReporting As ToolStripButton = Nothing
    ''' <summary>
    ''' The pause before each retried upload in mClient_UploadFileCompleted. Nothing in this class
    ''' assigns it.
    ''' </summary>
    Private Shared waitTime As TimeSpan
    ''' <summary>
    ''' The only channel through which this class reports failures. AddError raises it, and callers
    ''' must handle it to see errors.
    ''' </summary>
    Public Event OnError(ByVal vError As String, ByVal vSourceName As String)
    Private _ProductName As String = ""
    Private _Version As String = ""
    Private _BuildDate As DateTime = Date.MinValue
    Private _OSName As String = ""
    Private _OSVersion As String = ""
    Private _OSServicePack As String = ""
    Private _OSArchitecture As String = ""
    Private _ExecutablePath As String = ""
    Private _WindowsRoot As String = ""
    Private _SystemRoot As String = ""
    Private _Locale As String = ""
    ''' <summary>
    ''' Nothing on instances built by the parameterless constructor until the serializer fills it.
    ''' Init and ShowReviewForm loop over it to total the files processed.
    ''' </summary>
    Private _Features As List(Of FeatureUsages) = Nothing
    Private _IsEnabled As Boolean = False
    ''' <summary>
    ''' Starts at the time of construction, so a new instance waits a full ReportSubmitDays before
    ''' it first reports.
    ''' </summary>
    Private _LastReportSentOn As DateTime = Date.Now
    ''' <summary>
    ''' Compared with whole elapsed days in Init, not with fractional days.
    ''' </summary>
    Private _ReportSubmitDays As Int32 = 30
    ''' <summary>
    ''' Persisted so the settings dialog opens automatically at most once, even across runs.
    ''' </summary>
    Private _IsDialogShown As Boolean = False
    Private _ReviewURL As String = "http://www.vendor.example/"
    ''' <summary>
    ''' The number of additional processed files between one review prompt and the next.
    ''' </summary>
    Private _ReviewFileCountLimit As Int32 = 1000
    Private _LastReivewAskDate As DateTime = Date.Now
    Private _NeverAskForReview As Boolean = False
    Private _IsReviewEnabled As Boolean = False
    ''' <summary>
    ''' The total file count at which the next review prompt appears. Zero means the target is not
    ''' set yet, and it is then seeded from ReviewFileCountLimit.
    ''' </summary>
    Private _NextReviewTargetValue As Int32 = 0
    ''' <summary>
    ''' Marked XmlIgnore and never restored by Load, so the caller's value applies for the current
    ''' run only.
    ''' </summary>
    Private _IsUsageReportingEnabled As Boolean = True

#Region " Properties "

    <XmlElement("productname")> _
    Public Property ProductName() As String
        Get
            Return _ProductName
        End Get
        Set(ByVal value As String)
            _ProductName = value
        End Set
    End Property

    <XmlElement("productversion")> _
    Public Property Version() As String
        Get
            Return _Version
        End Get
        Set(ByVal value As String)
            _Version = value
        End Set
    End Property

    <XmlElement("builddate")> _
    Public Property BuildDate() As DateTime
        Get
            Return _BuildDate
        End Get
        Set(ByVal value As DateTime)
            _BuildDate = value
        End Set
    End Property

    <XmlElement("osname")> _
    Public Property OSName() As String
        Get
            Return _OSName
        End Get
        Set(ByVal value As String)
            _OSName = value
        End Set
    End Property

    <XmlElement("osversion")> _
    Public Property OSVersion() As String
        Get
            Return _OSVersion
        End Get
        Set(ByVal value As String)
            _OSVersion = value
        End Set
    End Property

    <XmlElement("osservicepack")> _
    Public Property OSServicePack() As String
        Get
            Return _OSServicePack
        End Get
        Set(ByVal value As String)
            _OSServicePack = value
        End Set
    End Property

    <XmlElement("osarchitecture")> _
    Public Property OSArchitecture() As String
        Get
            Return _OSArchitecture
        End Get
        Set(ByVal value As String)
            _OSArchitecture = value
        End Set
    End Property

    <XmlElement("executablepath")> _
    Public Property ExecutablePath() As String
        Get
            Return _ExecutablePath
        End Get
        Set(ByVal value As String)
            _ExecutablePath = value
        End Set
    End Property

    <XmlElement("windowsroot")> _
    Public Property WindowsRoot() As String
        Get
            Return _WindowsRoot
        End Get
        Set(ByVal value As String)
            _WindowsRoot = value
        End Set
    End Property

    <XmlElement("systemroot")> _
    Public Property SystemRoot() As String
        Get
            Return _SystemRoot
        End Get
        Set(ByVal value As String)
            _SystemRoot = value
        End Set
    End Property

    <XmlElement("locale")> _
    Public Property Locale() As String
        Get
            Return _Locale
        End Get
        Set(ByVal value As String)
            _Locale = value
        End Set
    End Property

    <XmlArray("features"), XmlArrayItem("featureusages")> _
    Public Property Features() As List(Of FeatureUsages)
        Get
            Return _Features
        End Get
        Set(ByVal value As List(Of FeatureUsages))
            _Features = value
        End Set
    End Property

    <XmlElement("enabled")> _
    Public Property IsEnabled() As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(ByVal value As Boolean)
            _IsEnabled = value
        End Set
    End Property

    <XmlElement("lastreportsenton")> _
    Public Property LastReportSentOn() As DateTime
        Get
            Return _LastReportSentOn
        End Get
        Set(ByVal value As DateTime)
            _LastReportSentOn = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property Enabled() As Boolean
        Get
            ' Reports False whenever no toolbar button has been created.
            Enabled = If(Not tlsBtnUsagesReporting Is Nothing, tlsBtnUsagesReporting.Enabled, False)
        End Get
        Set(ByVal value As Boolean)
            ' Setting this before Init has created the button has no effect and is not remembered.
            If Not tlsBtnUsagesReporting Is Nothing Then
                tlsBtnUsagesReporting.Enabled = value
            End If
        End Set
    End Property

    <XmlIgnore()> _
    Public ReadOnly Property Product_Name() As String
        Get
            Return Application.ProductName
        End Get

    End Property

    <XmlIgnore()> _
    Public ReadOnly Property Product_Version() As String
        Get
            Dim vInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
            If Not vInfo Is Nothing Then
                Product_Version = String.Format("{0}.{1}", vInfo.ProductMajorPart, vInfo.ProductMinorPart)
            Else
                Product_Version = Application.ProductVersion
            End If
        End Get

    End Property

    <XmlIgnore()> _
    Default Public ReadOnly Property GetSystemRoamingFolderPath(ByVal vExecutablePath As String, ByVal vCompanyName As String, ByVal vProductName As String) As String
        Get
            Dim vInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(vExecutablePath)
            Dim vDataDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            vDataDir = Path.Combine(vDataDir, vCompanyName)
            vDataDir = Path.Combine(vDataDir, vProductName)
            ' The version is appended to the product folder name after a space, so each
            ' major.minor version keeps separate data. For example, product Foo 3.2 gives
            ' ...\AppData\Roaming\Company\Foo 3.2.
            vDataDir = vDataDir & String.Format(" {0}.{1}", vInfo.ProductMajorPart, vInfo.ProductMinorPart)
            vInfo = Nothing
            GetSystemRoamingFolderPath = vDataDir

        End Get

    End Property

    <XmlIgnore()> _
    Public ReadOnly Property GetCommonRoamingFolderPath(ByVal vExecutablePath As String, ByVal vCompanyName As String, ByVal vProductName As String) As String
        Get
            Dim vInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(vExecutablePath)
            Dim vDataDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            vDataDir = Path.Combine(vDataDir, vCompanyName)
            vDataDir = Path.Combine(vDataDir, vProductName)
            vDataDir = vDataDir & String.Format(" {0}.{1}", vInfo.ProductMajorPart, vInfo.ProductMinorPart)
            vInfo = Nothing
            GetCommonRoamingFolderPath = vDataDir
        End Get

    End Property

    ''' <summary>
    ''' This property has no XmlIgnore, so Save writes it under its default name. Load does not copy
    ''' it back, so the value in code always wins over the stored one.
    ''' </summary>
    Public Property ReportSubmitDays() As Int32
        Get
            Return _ReportSubmitDays
        End Get
        Set(ByVal value As Int32)
            _ReportSubmitDays = value
        End Set
    End Property

    ''' <summary>
    ''' Written under its default element name and restored by Load.
    ''' </summary>
    Public Property IsDialogShown() As Boolean
        Get
            Return _IsDialogShown
        End Get
        Set(ByVal value As Boolean)
            _IsDialogShown = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property ReviewURL() As String
        Get
            Return _ReviewURL
        End Get
        Set(ByVal value As String)
            _ReviewURL = value
        End Set
    End Property

    ''' <summary>
    ''' Not stored in the file, so the caller must set it on every run before Init for review
    ''' prompts to work.
    ''' </summary>
    <XmlIgnore()> _
    Public Property ReviewFileCountLimit() As Int32
        Get
            Return _ReviewFileCountLimit
        End Get
        Set(ByVal value As Int32)
            _ReviewFileCountLimit = value
            ' Seeds the review target only when none exists yet. For example, setting 1000 on a
            ' fresh instance sets the target to 1000, while a target restored from the file stays
            ' as it is.
            If _NextReviewTargetValue = 0 Then _NextReviewTargetValue = value
        End Set
    End Property

    <XmlElement("lastreviewaskdate")> _
    Public Property LastReivewAskDate() As DateTime
        Get
            Return _LastReivewAskDate
        End Get
        Set(ByVal value As DateTime)
            _LastReivewAskDate = value
        End Set
    End Property

    <XmlElement("neveraskforreview")> _
    Public Property NeverAskForReview() As Boolean
        Get
            Return _NeverAskForReview
        End Get
        Set(ByVal value As Boolean)
            _NeverAskForReview = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property IsReviewEnabled() As Boolean
        Get
            Return _IsReviewEnabled
        End Get
        Set(ByVal value As Boolean)
            _IsReviewEnabled = value
        End Set
    End Property

    <XmlElement("reviewtarget")> _
    Public Property NextReviewTargetValue() As Int32
        Get
            Return _NextReviewTargetValue
        End Get
        Set(ByVal value As Int32)
            _NextReviewTargetValue = value
        End Set
    End Property

    ''' <summary>
    ''' Gates only the report and dialog branch of Init; the review branch is checked independently.
    ''' </summary>
    <XmlIgnore()> _
    Public Property IsUsageReportingEnabled() As Boolean
        Get
            Return _IsUsageReportingEnabled
        End Get
        Set(ByVal value As Boolean)
            _IsUsageReportingEnabled = value
        End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The argument is ignored. It exists only to tell this runtime constructor apart from the
    ''' parameterless one the serializer needs.
    ''' </summary>
    Public Sub New(ByVal vDummay As Object)

        With Me
            .ProductName = Product_Name
            .Version = Product_Version
            ' The build date is the last-write time of the assembly that called this constructor.
            .BuildDate = New FileInfo(System.Reflection.Assembly.GetCallingAssembly.Location).LastWriteTime
            .ExecutablePath = System.Reflection.Assembly.GetCallingAssembly.Location
            .WindowsRoot = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            .SystemRoot = Environment.SystemDirectory
            .Locale = CultureInfo.CurrentCulture.EnglishName
            .Features = New List(Of FeatureUsages)
        End With

        SystemInfo.getOSInfo(_OSName, _OSVersion, _OSServicePack, _OSArchitecture)
        ' Publishes this instance globally and loads the built-in English strings, so
        ' GetStringByID works before ChangeLanguage is ever called.
        modGlobal.UsagesReporting = Me
        Language = New Classes.Language
        Language.LoadDefaultLanguage(My.Resources.Usage_English)

    End Sub

    ''' <summary>
    ''' XmlSerializer needs this constructor. It gathers nothing from the environment and leaves
    ''' Features as Nothing. Load builds such an instance and copies over only selected fields.
    ''' </summary>
    <Obsolete("This method has been deprecated and is used internally for xml serialization. Please use UsagesReporting(ByVal vDummay) instead.")> Public Sub New()
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' vToolButtonCaption is looked up as an item key (the item's Name), not as displayed text. If
    ''' no item with that key exists, no button is added, but loading and the checks still run.
    ''' </summary>
    Public Sub Init(ByVal vToolStrip As ToolStrip, Optional ByVal vToolButtonCaption As String = "tlsBtnUpdater", Optional ByVal vIsButtonVisible As Boolean = True)

        Try
            ' The Nothing check on the field stops repeated Init calls from inserting a second
            ' button.
            If Not vToolStrip Is Nothing AndAlso tlsBtnUsagesReporting Is Nothing Then
                Dim existingButton As ToolStripItem = vToolStrip.Items.Item(vToolButtonCaption)
                If Not existingButton Is Nothing Then
                    Dim iIndex As Integer = vToolStrip.Items.IndexOfKey(vToolButtonCaption)
                    tlsBtnUsagesReporting = New ToolStripButton(GetStringByID(2000, "Usages Reporting"))
                    With tlsBtnUsagesReporting
                        .Visible = vIsButtonVisible
                        .TextAlign = Drawing.ContentAlignment.BottomCenter
                        .TextImageRelation = TextImageRelation.ImageAboveText
                        .ImageScaling = ToolStripItemImageScaling.None
                        .Image = My.Resources.usages
                        AddHandler .Click, AddressOf tlsBtnUsagesReporting_Click
                    End With
                    ' Places the new button immediately after the anchor button.
                    vToolStrip.Items.Insert(iIndex + 1, tlsBtnUsagesReporting)
                End If
            End If

            ' A missing or unreadable file makes Load return False. Save then writes the current
            ' state and Init stops, so the very first run creates the file without prompting or
            ' reporting.
            If Not Load() Then
                Save()
                Exit Sub
            End If

            If _IsUsageReportingEnabled Then

                ' Days counts only whole days; for example, 30 days and 23 hours gives 30, which
                ' meets the default limit of 30.
                Dim vSpan As TimeSpan = Date.Now - LastReportSentOn
                If vSpan.Days >= _ReportSubmitDays Then
                    If Not _IsDialogShown Then
                        ' The flag is saved before the dialog opens, so cancelling it or crashing
                        ' while it is open still keeps the dialog from opening automatically
                        ' again.
                        _IsDialogShown = True
                        Call Save()
                        If Not vToolStrip Is Nothing Then
                            ShowSettingsForm(vToolStrip.TopLevelControl)
                        Else
                            ShowSettingsForm(Nothing)
                        End If
                    End If

                    ' This runs after any dialog, so it uses whatever choice the user just made.
                    ' The send date changes only after an "OK" reply, so until then every Init
                    ' past the deadline tries again.
                    If _IsEnabled Then
                        SubmitReportOnThread()
                    End If

                End If

            End If

            If _IsReviewEnabled AndAlso Not _NeverAskForReview Then

                Dim vTotalFiles As Int32 = 0
                Dim vFeature As FeatureUsages

                For Each vFeature In _Features
                    vTotalFiles += vFeature.FilesCount
                Next

                ' Covers the case where the file held no target and ReviewFileCountLimit was set
                ' before this instance had one.
                If _NextReviewTargetValue = 0 AndAlso _ReviewFileCountLimit > 0 Then
                    _NextReviewTargetValue = _ReviewFileCountLimit
                End If

                ' For example, with a limit of 1000 the target starts at 1000. A total of 1000
                ' files brings up the prompt, and ShowReviewForm then moves the target to 2000. A
                ' total of zero never prompts.
                If vTotalFiles > 0 AndAlso vTotalFiles >= _NextReviewTargetValue Then
                    If Not vToolStrip Is Nothing Then
                        ShowReviewForm(vToolStrip.TopLevelControl)
                    Else
                        ShowReviewForm(Nothing)
                    End If
                End If

            End If

        Catch ex As Exception
            AddError(ex.Message, "DataCollection.UsagesReporting.Init")
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only after the whole object has been serialized. Any failure is raised through
    ''' OnError, and the function then returns its default value, False.
    ''' </summary>
    Public Function Save() As Boolean

        Try

            Dim vUsagesFilePath As String = GetSystemRoamingFolderPath(Application.ExecutablePath, Application.CompanyName, Application.ProductName)
            If Not System.IO.Directory.Exists(vUsagesFilePath) Then System.IO.Directory.CreateDirectory(vUsagesFilePath)
            If Not System.IO.Directory.Exists(vUsagesFilePath) Then System.IO.Directory.CreateDirectory(vUsagesFilePath)
            vUsagesFilePath = System.IO.Path.Combine(vUsagesFilePath, "Usages.Log")

            Try

                Dim vWriter As XmlTextWriter = Nothing
                Dim vSerializer As XmlSerializer = Nothing

                Try

                    ' Serializes every property not marked XmlIgnore, including the list of
                    ' features, so the file always reflects the full current state.
                    vSerializer = New XmlSerializer(Me.GetType)
                    vWriter = New XmlTextWriter(vUsagesFilePath, System.Text.Encoding.UTF8)
                    vWriter.Formatting = System.Xml.Formatting.Indented
                    vWriter.WriteStartDocument()
                    ' Writes a comment naming the product and version ahead of the root element.
                    vWriter.WriteComment(String.Format("{0} {1} Usages Reporting File", Product_Name, Product_Version))
                    vSerializer.Serialize(vWriter, Me)
                    Return True

                Catch ex As Exception
                    AddError(ex.Message, "DataCollection.UsagesReporting.Save")
                Finally
                    ' Closes the writer on both success and failure, so the file is not left open
                    ' for Load or the upload.
                    If vWriter IsNot Nothing Then vWriter.Close()
                End Try

            Catch ex As Exception
                AddError(ex.Message, "DataCollection.UsagesReporting.Save")
            End Try

        Catch ex As Exception
            AddError(ex.Message, "DataCollection.UsagesReporting.Save")
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the file exists and deserializes to an object. A missing file or a
    ''' read error leaves every field untouched.
    ''' </summary>
    Public Function Load() As Boolean

        Try

            Dim vUsagesFilePath As String = GetSystemRoamingFolderPath(Application.ExecutablePath, Application.CompanyName, Application.ProductName)
            ' Creates the folder even when only reading, so a later Save has somewhere to write.
            If Not System.IO.Directory.Exists(vUsagesFilePath) Then System.IO.Directory.CreateDirectory(vUsagesFilePath)
            If Not System.IO.Directory.Exists(vUsagesFilePath) Then System.IO.Directory.CreateDirectory(vUsagesFilePath)
            vUsagesFilePath = System.IO.Path.Combine(vUsagesFilePath, "Usages.Log")

            If File.Exists(vUsagesFilePath) Then

                Dim vUsages As UsagesReporting = Nothing
                Dim vReader As FileStream = Nothing
                Dim vSerializer As XmlSerializer = Nothing

                Try

                    vSerializer = New XmlSerializer(Me.GetType)
                    Dim vFile As FileInfo = New FileInfo(vUsagesFilePath)
                    If vFile.Exists Then
                        vReader = vFile.OpenRead
                        vUsages = vSerializer.Deserialize(vReader)
                        If Not vUsages Is Nothing Then
                            ' Only the fields below are copied from the file. Product, OS and path
                            ' details keep the values the constructor gathered, and
                            ' ReportSubmitDays, ReviewFileCountLimit and the enable switches keep
                            ' the values set in code.
                            With vUsages
                                _Features = .Features
                                _IsEnabled = .IsEnabled
                                _LastReportSentOn = .LastReportSentOn
                                _IsDialogShown = .IsDialogShown
                                _LastReivewAskDate = .LastReivewAskDate
                                _NextReviewTargetValue = .NextReviewTargetValue
                                _NeverAskForReview = .NeverAskForReview
                            End With
                            Return True
                        End If
                    End If

                Catch ex As Exception
                    AddError(ex.Message, "DataCollection.UsagesReporting.Load")
                Finally
                    ' Releases the file before Init calls Save.
                    If vReader IsNot Nothing Then vReader.Close()
                End Try

            End If

        Catch ex As Exception
            AddError(ex.Message, "DataCollection.UsagesReporting.Load")
        End Try

    End Function

    ''' <summary>
    ''' Runs SubmitReport(True) on a new thread. That thread ends once the upload has started, and
    ''' the result arrives in mClient_UploadFileCompleted. Errors while starting the thread are
    ''' swallowed.
    ''' </summary>
    Public Sub SubmitReportOnThread()

        Try
            Dim vThread As Threading.Thread = New Threading.Thread(AddressOf SubmitReportAsync)
            vThread.Start()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub SubmitReportAsync()

        SubmitReport(True)

    End Sub

    ''' <summary>
    ''' Saves first so that the uploaded file holds the current counts. If Save fails, nothing is
    ''' sent and the function returns False.
    ''' </summary>
    Public Function SubmitReport(Optional ByVal isAsync As Boolean = True) As Boolean

        Try

            Dim vURL As String = "http://www.vendor.example/error/usagesubmit.php"

            If Save() Then

                Dim vUsagesFilePath As String = GetSystemRoamingFolderPath(Application.ExecutablePath, Application.CompanyName, Application.ProductName)
                If Not System.IO.Directory.Exists(vUsagesFilePath) Then System.IO.Directory.CreateDirectory(vUsagesFilePath)
                If Not System.IO.Directory.Exists(vUsagesFilePath) Then System.IO.Directory.CreateDirectory(vUsagesFilePath)
                vUsagesFilePath = System.IO.Path.Combine(vUsagesFilePath, "Usages.Log")

                If IO.File.Exists(vUsagesFilePath) Then

                    ' Disposes any previous client before creating a new one, so each upload has
                    ' its own client.
                    If Not mClient Is Nothing Then
                        mClient.Dispose()
                        mClient = Nothing
                    End If

                    mClient = New System.Net.WebClient
                    With mClient

                        .Headers.Add("UPLOAD_ID", "YOUR_UPLOAD_ID")

                        ' In the synchronous path, success needs the reply body to be exactly
                        ' "OK". Any other reply returns False and leaves the counts and send date
                        ' unchanged.
                        If Not isAsync Then

                            Dim vResponse() As Byte = .UploadFile(vURL, vUsagesFilePath)
                            Dim vResult As String = System.Text.Encoding.UTF8.GetString(vResponse)
                            If vResult = "OK" Then

                                ' Counts are zeroed after each accepted report, so the next
                                ' report, and the review totals, cover only activity since then.
                                For Each vFeature As FeatureUsages In Me.Features
                                    vFeature.FilesCount = 0
                                    vFeature.UsagesCount = 0
                                Next

                                _LastReportSentOn = Date.Now
                                Call Save()
                                Return True

                            End If

                        Else
                            'Code below is async and should be used on a separate thread
                            .UploadFileAsync(New Uri(vURL), vUsagesFilePath)
                            ' Here True means only that the upload has started. The server's reply
                            ' is handled in mClient_UploadFileCompleted.
                            Return True

                        End If

                    End With

                End If

            End If

        Catch ex As Exception
            AddError(ex.Message, "DataCollection.UsagesReporting.SubmitReport")
        End Try

    End Function

    ''' <summary>
    ''' Counts only features already in the list; an unknown name is ignored and no entry is
    ''' created. For example, a feature at 2 uses and 10 files becomes 3 uses and 15 files after
    ''' UpdateUsages(name, 5). Each call saves the file.
    ''' </summary>
    Public Sub UpdateUsages(ByVal vFeature As String, ByVal vTotalFiles As Integer)

        Try

            If Features.Exists(Function(x) x.Name = vFeature) Then
                Dim vFeatureUsage As FeatureUsages = Features.Find(Function(x) x.Name = vFeature)
                If Not vFeatureUsage Is Nothing Then
                    vFeatureUsage.UsagesCount += 1
                    vFeatureUsage.FilesCount += vTotalFiles
                    Save()
                End If
            End If

        Catch ex As Exception
            AddError(ex.Message, "DataCollection.UsagesReporting.UpdateUsages")
        End Try

    End Sub

    Public Sub ShowSettingsForm(ByVal vOwner As Form)

        Try

            Dim vfrmSettings As frmUsagesSettings = New frmUsagesSettings
            With vfrmSettings
                .Owner = vOwner
                .chkEnabled.Checked = _IsEnabled
                ' Only OK stores the checkbox and marks the dialog as shown; Cancel changes
                ' nothing. Exceptions here are swallowed without raising OnError.
                If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    _IsDialogShown = True
                    _IsEnabled = .chkEnabled.Checked
                    Save()
                End If
                .Dispose()
            End With

            vfrmSettings = Nothing

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The total is computed before the dialog opens and becomes the base for the next target.
    ''' </summary>
    Public Sub ShowReviewForm(ByVal vOwner As Form)

        Try

            Dim vTotalFiles As Int32 = 0
            Dim vFeature As FeatureUsages
            For Each vFeature In _Features
                vTotalFiles += vFeature.FilesCount
            Next


            Dim vfrmReview As frmReview = New frmReview
            With vfrmReview
                .Owner = vOwner
                ' The dialog result is ignored, so closing it in any way records the checkbox as
                ' the never-ask choice. It also moves the target to the current total plus
                ' ReviewFileCountLimit, for example 1200 + 1000 = 2200.
                .ShowDialog()
                Me.NeverAskForReview = .chkEnabled.Checked
                Me.LastReivewAskDate = Now
                Me.NextReviewTargetValue = vTotalFiles + Me.ReviewFileCountLimit
                Me.Save()
                .Dispose()
            End With

            vfrmReview = Nothing

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A file name without "Usage_" gets that prefix in the same folder; for example,
    ''' Lang\French.xml becomes Lang\Usage_French.xml. A missing file or an empty path falls back to
    ''' the built-in English strings and returns False.
    ''' </summary>
    Public Function ChangeLanguage(ByVal vLanguageFilePath As String)

        Dim vLangLoaded As Boolean = False

        If Not String.IsNullOrEmpty(vLanguageFilePath) Then
            Dim vFilePath As String = vLanguageFilePath
            If Not IO.Path.GetFileName(vFilePath).Contains("Usage_") Then
                vFilePath = IO.Path.GetDirectoryName(vLanguageFilePath) & "\Usage_" & IO.Path.GetFileName(vLanguageFilePath)
            End If
            If IO.File.Exists(vFilePath) Then
                vLangLoaded = Language.LoadLanguage(vFilePath)
            Else
                Language.LoadDefaultLanguage(My.Resources.Usage_English)
            End If
        Else
            Language.LoadDefaultLanguage(My.Resources.Usage_English)
        End If

        'Update text of tlsBtnUsagesReporting
        If Not tlsBtnUsagesReporting Is Nothing Then
            tlsBtnUsagesReporting.Text = GetStringByID(2000, "Usages Reporting")
        End If

        Return vLangLoaded

    End Function

    '--------------------- GET ICONS ----------------------
    Public Function GetIconSmall() As System.Drawing.Image

        '16 x 16 32-bit
        GetIconSmall = Nothing

        Try
            ' Returns a clone, so the caller owns an image it can dispose without touching the
            ' shared resource. The other icon getters follow the same pattern.
            GetIconSmall = DirectCast(My.Resources.usages16x16.Clone, System.Drawing.Image)

        Catch ex As Exception
            AddError(ex.Message, "WTUsageReporting.DataCollection.UsagesReporting.GetIconSmall")
        End Try
    End Function

    Public Function GetReviewIconSmall() As System.Drawing.Image

        '16 x 16 32-bit
        GetReviewIconSmall = Nothing

        Try
            GetReviewIconSmall = DirectCast(My.Resources.review16x16.Clone, System.Drawing.Image)

        Catch ex As Exception
            AddError(ex.Message, "WTUsageReporting.DataCollection.UsagesReporting.GetReviewIconSmall")
        End Try
    End Function

    Public Function GetIconBig() As System.Drawing.Image

        '48 x 48 32-bit
        GetIconBig = Nothing

        Try
            GetIconBig = DirectCast(My.Resources.usages.Clone, System.Drawing.Image)

        Catch ex As Exception
            AddError(ex.Message, "WTUsageReporting.DataCollection.UsagesReporting.GetIconBig")
        End Try

    End Function

    Public Function GetReviewIconBig() As System.Drawing.Image

        '48 x 48 32-bit
        GetReviewIconBig = Nothing

        Try
            GetReviewIconBig = DirectCast(My.Resources.review.Clone, System.Drawing.Image)

        Catch ex As Exception
            AddError(ex.Message, "WTUsageReporting.DataCollection.UsagesReporting.GetReviewIconBig")
        End Try

    End Function

#End Region

#Region " Private Methods "

    Private Sub tlsBtnUsagesReporting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try

            ' The ToolStrip's parent becomes the dialog owner only when it is a Form; otherwise
            ' the dialog opens without an owner.
            If TypeOf tlsBtnUsagesReporting.Owner.Parent Is Form Then
                ShowSettingsForm(tlsBtnUsagesReporting.Owner.Parent)
            Else
                ShowSettingsForm(Nothing)
            End If

        Catch ex As Exception
            AddError(ex.Message, "DataCollection.UsagesReporting.tlsBtnUsagesReporting_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Static keeps retryCount across calls on this instance. After a failure the upload is retried
    ''' at most twice: the third consecutive failure resets the count and gives up. Any successful
    ''' completion also resets it.
    ''' </summary>
    Private Sub mClient_UploadFileCompleted(ByVal sender As System.Object, ByVal e As System.Net.UploadFileCompletedEventArgs) Handles mClient.UploadFileCompleted

        Try

            Static retryCount As Int32 = 0

            If e.Error Is Nothing Then
                retryCount = 0
                Dim vResult As String = System.Text.Encoding.UTF8.GetString(e.Result)
                If vResult = "OK" Then
                    For Each vFeature As FeatureUsages In Me.Features
                        vFeature.FilesCount = 0
                        vFeature.UsagesCount = 0
                    Next
                    _LastReportSentOn = Date.Now
                    Call Save()
                End If
            Else
                If retryCount < 2 Then
                    retryCount += 1
                    System.Threading.Thread.Sleep(UsagesReporting.waitTime)
                    ' Starts a new upload through a new client; because mClient is WithEvents, its
                    ' completion returns to this handler.
                    SubmitReport(True)
                Else
                    retryCount = 0
                End If

            End If

        Catch ex As Exception
            AddError(ex.Message, "DataCollection.UsagesReporting.mClient_UploadFileCompleted")
        End Try

    End Sub

    ''' <summary>
    ''' Exceptions thrown by OnError handlers are swallowed, so reporting an error never throws back
    ''' into the caller.
    ''' </summary>
    Friend Sub AddError(ByVal vError As String, ByVal vSourceName As String)

        Try
            RaiseEvent OnError(vError, vSourceName)
        Catch ex As Exception
        End Try

    End Sub

#End Region

End Class
