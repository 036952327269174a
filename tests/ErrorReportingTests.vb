Imports System.IO
Imports System.Text
Imports WTErrorReporting.Errors
Imports Xunit

''' <summary>
''' Each Fact drives ErrorReporting against the real Errors.Log. Modal dialogs are answered through
''' DialogAnswerer, and uploads are received by UploadStandIn.
''' </summary>
Public Class ErrorReportingTests

    Private ReadOnly mErrors As ErrorReporting
    Private ReadOnly mLogPath As String

    ''' <summary>
    ''' xUnit builds a new instance for each Fact. Every test therefore starts with a fresh
    ''' ErrorReporting, which is also modGlobal.ErrorReporting, and with no log file.
    ''' </summary>
    Public Sub New()
        UploadsGoNowhere()
        mErrors = New ErrorReporting(Nothing)
        mLogPath = LogPath(mErrors, "Errors.Log")
        File.Delete(mLogPath)
    End Sub

    <Fact>
    Public Sub NewFillsSystemFieldsAndLoadsEnglish()
        Assert.Equal(mErrors.Product_Name, mErrors.ProductName)
        ' Version must be exactly two numbers, major.minor, with no build or revision part.
        Assert.Matches("^\d+\.\d+$", mErrors.Version)
        Assert.Equal(GetType(ErrorReportingTests).Assembly.Location, mErrors.ExecutablePath)
        Assert.Equal(Globalization.CultureInfo.CurrentCulture.EnglishName, mErrors.Locale)
        Assert.Equal(Environment.OSVersion.Version.ToString, mErrors.OSVersion)
        ' The memory text must come from FormatByteSize, so the same unit choice and rounding
        ' apply.
        Assert.Equal(modGlobal.FormatByteSize(CLng(New Microsoft.VisualBasic.Devices.ComputerInfo().TotalPhysicalMemory)), mErrors.PhysicalMemory)
        Assert.Empty(mErrors.Errors)
        Assert.Same(mErrors, modGlobal.ErrorReporting)
        ' The default argument is not returned, so the constructor has already loaded the English
        ' text.
        Assert.Equal("Error Reporting", modGlobal.GetStringByID(2016, "default"))

        Assert.Equal("500 bytes", modGlobal.FormatByteSize(500))
        ' 1536 divides by 1024 once, giving 1.5 KB. 16750372454 divides three times to about 15.6
        ' and stops below 1024, at GB. 500 never divides, so it keeps the whole-number bytes form.
        Assert.Equal("1.5 KB", modGlobal.FormatByteSize(1536))
        Assert.Equal("15.6 GB", modGlobal.FormatByteSize(16750372454))
    End Sub

    <Fact>
    Public Sub AddErrorPutsTheLatestFirstAndCountsRepeats()
        ' Set first to show that AddError clears an earlier refusal.
        mErrors.IsUserDenied = True
        mErrors.AddError("Disk full", "Save")
        mErrors.AddError("Bad file", "Open")
        ' An empty message is dropped, so only two errors are stored.
        mErrors.AddError("", "Open")
        Assert.Equal(2, mErrors.Errors.Count)
        Assert.Equal("Bad file", mErrors.Errors(0).Error)
        Assert.Equal(1, mErrors.Errors(0).Count)
        Assert.False(mErrors.IsUserDenied)

        ' A repeat matches on message and source, ignoring case. Its count becomes 2, it moves
        ' back to the front, and it keeps its first spelling.
        mErrors.AddError("DISK FULL", "save")
        Assert.Equal(2, mErrors.Errors.Count)
        Assert.Equal("Disk full", mErrors.Errors(0).Error)
        Assert.Equal(2, mErrors.Errors(0).Count)
        ' AddError saves the log itself; no Save call comes before this read.
        Assert.Contains("<count>2</count>", File.ReadAllText(mLogPath))
    End Sub

    <Fact>
    Public Sub LoadTakesBackOnlyTheUsersStateAndDeleteRemovesTheLog()
        mErrors.AddError("Disk full", "Save")
        With mErrors
            .IsUserDenied = True
            .ErrorOption = ErrorReporting.ERROROPTIONTYPES.EOT_NOSEND
            .Email = "user@example.org"
            ' The non-ASCII comment must survive the save and the load unchanged.
            .Comments = Encoding.UTF8.GetBytes("Ça marche pas")
            ' OSName is saved, but the assertion below shows the loading instance keeps its own
            ' value.
            .OSName = "Saved OS"
        End With
        Assert.True(mErrors.Save())

        Dim vLoaded As New ErrorReporting(Nothing)
        Assert.True(vLoaded.Load())
        Assert.Equal("Disk full", vLoaded.Errors(0).Error)
        Assert.Equal("Save", vLoaded.Errors(0).SourceName)
        Assert.True(vLoaded.IsUserDenied)
        Assert.Equal(ErrorReporting.ERROROPTIONTYPES.EOT_NOSEND, vLoaded.ErrorOption)
        Assert.Equal("user@example.org", vLoaded.Email)
        Assert.Equal("Ça marche pas", Encoding.UTF8.GetString(vLoaded.Comments))
        Assert.NotEqual("Saved OS", vLoaded.OSName)

        Assert.True(vLoaded.Delete())
        Assert.False(File.Exists(mLogPath))
        ' With the log deleted, Load reports False.
        Assert.False(vLoaded.Load())
    End Sub

    <Fact>
    Public Sub SaveToDiskCopiesTheLogOverAnExistingTarget()
        mErrors.AddError("Disk full", "Save")
        Dim vTarget As String = Path.GetTempFileName()
        ' GetTempFileName creates the file, so it is removed first to test copying to a new path.
        ' The second call covers overwriting an existing file.
        File.Delete(vTarget)
        Assert.True(mErrors.SaveToDisk(vTarget))
        Assert.Equal(File.ReadAllText(mLogPath), File.ReadAllText(vTarget))

        File.WriteAllText(vTarget, "old report")
        Assert.True(mErrors.SaveToDisk(vTarget))
        Assert.Equal(File.ReadAllText(mLogPath), File.ReadAllText(vTarget))
        File.Delete(vTarget)
    End Sub

    <Fact>
    Public Sub ShowReportLeavesTheLogWhereMonoCannotOpenIt()
        mErrors.AddError("Disk full", "Save")
        ' ShowReport must return without throwing and leave the log in place.
        mErrors.ShowReport()
        Assert.True(File.Exists(mLogPath))
    End Sub

    <Fact>
    Public Sub InitAddsTheButtonWhoseClickOffersTheReportOnASwitchToAsk()
        Dim vStrip As ToolStrip = NewStrip()
        mErrors.Init(vStrip)
        mErrors.Init(vStrip)
        ' After two Init calls the strip must hold 3 items, with the Error Reporting button
        ' second.
        Assert.Equal(3, vStrip.Items.Count)
        Assert.Equal("Error Reporting", vStrip.Items(1).Text)
        Assert.True(mErrors.Enabled)
        ' Enabled is passed through to the button.
        mErrors.Enabled = False
        Assert.False(vStrip.Items(1).Enabled)
        vStrip.Items(1).Enabled = True

        mErrors.ErrorOption = ErrorReporting.ERROROPTIONTYPES.EOT_SEND
        mErrors.AddError("Disk full", "Save")
        ' The button opens the settings dialog. Switching from Send to Ask while an error is
        ' recorded must then offer the submit dialog once, where Don't Send records the refusal.
        Using vSettings As New DialogAnswerer(Of frmErrorSettings)(Sub(f)
                                                                      f.rdoAsk.Checked = True
                                                                      f.btnOK.PerformClick()
                                                                  End Sub),
              vSubmit As New DialogAnswerer(Of frmSubmitErrorReport)(Sub(f) f.btnDontSend.PerformClick())
            vStrip.Items(1).PerformClick()
            Assert.Equal(1, vSettings.Shown)
            Assert.Equal(1, vSubmit.Shown)
        End Using
        Assert.Equal(ErrorReporting.ERROROPTIONTYPES.EOT_ASK, mErrors.ErrorOption)
        Assert.True(mErrors.IsUserDenied)
    End Sub

    <Fact>
    Public Sub ShowSettingsFormStoresTheChoiceOnOkOnly()
        ' The dialog must first show the stored NoSend. A changed choice closed with Cancel keeps
        ' NoSend and writes no log.
        mErrors.ErrorOption = ErrorReporting.ERROROPTIONTYPES.EOT_NOSEND
        Dim vShownChecked As Boolean = False
        Using vAnswer As New DialogAnswerer(Of frmErrorSettings)(Sub(f)
                                                                    vShownChecked = f.rdoNoSend.Checked
                                                                    f.rdoSend.Checked = True
                                                                    f.btnCancel.PerformClick()
                                                                End Sub)
            mErrors.ShowSettingsForm(Nothing)
        End Using
        Assert.True(vShownChecked)
        Assert.Equal(ErrorReporting.ERROROPTIONTYPES.EOT_NOSEND, mErrors.ErrorOption)
        Assert.False(File.Exists(mLogPath))

        Using vAnswer As New DialogAnswerer(Of frmErrorSettings)(Sub(f)
                                                                    f.rdoSend.Checked = True
                                                                    f.btnOK.PerformClick()
                                                                End Sub)
            mErrors.ShowSettingsForm(Nothing)
        End Using
        Assert.Equal(ErrorReporting.ERROROPTIONTYPES.EOT_SEND, mErrors.ErrorOption)
        ' OK stores Send and saves it to the log.
        Assert.Contains("<erroroption>EOT_SEND</erroroption>", File.ReadAllText(mLogPath))
    End Sub

    <Fact>
    Public Sub ShowSubmitFormRecordsTheDenialOrSendsTheReport()
        Using vAnswer As New DialogAnswerer(Of frmSubmitErrorReport)(Sub(f) f.btnDontSend.PerformClick())
            mErrors.ShowSubmitForm(Nothing)
        End Using
        Assert.True(mErrors.IsUserDenied)
        Assert.Contains("<isuserdenied>true</isuserdenied>", File.ReadAllText(mLogPath))

        mErrors.Email = "old@example.org"
        mErrors.Comments = Encoding.UTF8.GetBytes("first")
        mErrors.AddError("Disk full", "Save")
        Dim vShown As String = Nothing
        ' The dialog must show the stored e-mail and comments, then store the edited values and
        ' upload a log carrying the new e-mail. The errors clear only after the upload succeeds.
        Using vServer As New UploadStandIn, vAnswer As New DialogAnswerer(Of frmSubmitErrorReport)(Sub(f)
                                                                                                      vShown = f.txtEmail.Text & "|" & f.txtComments.Text
                                                                                                      f.txtEmail.Text = "new@example.org"
                                                                                                      f.txtComments.Text = "Ça plante"
                                                                                                      f.btnSend.PerformClick()
                                                                                                  End Sub)
            mErrors.ShowSubmitForm(Nothing)
            Assert.True(WaitFor(Function() mErrors.Errors.Count = 0))
            Assert.Contains("<email>new@example.org</email>", vServer.Stored().Single())
        End Using
        Assert.Equal("old@example.org|first", vShown)
        Assert.Equal("Ça plante", Encoding.UTF8.GetString(mErrors.Comments))
    End Sub

    <Fact>
    Public Sub SubmitReportClearsTheErrorsOnlyWhenTheServerSaysOk()
        mErrors.AddError("Disk full", "Save")
        ' No server is listening, so the upload fails, False is returned and the error is kept.
        Assert.False(mErrors.SubmitReport())
        Assert.Single(mErrors.Errors)

        ' A file path given as the storage folder makes the server answer 500, which also counts
        ' as failure. Its log line shows the UPLOAD_ID header the upload sends.
        Dim vUnwritable As String = Path.GetTempFileName()
        Using vServer As New UploadStandIn(vUnwritable)
            Assert.False(mErrors.SubmitReport())
            Assert.Contains("POST /error/errorsubmit.php 500 Internal Server Error UPLOAD_ID=YOUR_UPLOAD_ID", vServer.Lines())
        End Using
        File.Delete(vUnwritable)
        Assert.Single(mErrors.Errors)

        Using vServer As New UploadStandIn
            Assert.True(mErrors.SubmitReport())
            ' After an OK reply the errors are cleared, and the emptied list is saved.
            Assert.Contains("<error>Disk full</error>", vServer.Stored().Single())
        End Using
        Assert.Empty(mErrors.Errors)
        Assert.Contains("<errors />", File.ReadAllText(mLogPath))
    End Sub

    <Fact>
    Public Sub SubmitReportInTheBackgroundClearsOnOkAndRetriesTwiceAfterAnError()
        mErrors.AddError("Disk full", "Save")
        Dim vUnwritable As String = Path.GetTempFileName()
        Using vServer As New UploadStandIn(vUnwritable)
            ' In the background SubmitReport returns True at once. Against 500 answers it makes 3
            ' requests in all, and the half-second wait checks that no fourth follows.
            Assert.True(mErrors.SubmitReport(True))
            Assert.True(WaitFor(Function() vServer.Requests() = 3))
            Threading.Thread.Sleep(500)
            Assert.Equal(3, vServer.Requests())
        End Using
        File.Delete(vUnwritable)
        Assert.Single(mErrors.Errors)

        Using vServer As New UploadStandIn
            ' When the first upload succeeds, exactly one request is made and the errors clear.
            mErrors.SubmitReportOnThread()
            Assert.True(WaitFor(Function() mErrors.Errors.Count = 0))
            Assert.Equal(1, vServer.Requests())
        End Using
    End Sub

    <Fact>
    Public Sub SendToEmailHandsTheLogToTheMailClient()
        Dim vMessage As String = Path.GetTempFileName()
        ' The variable names the file this test reads back to see what the mail client was given.
        Environment.SetEnvironmentVariable("MAPI32_STUB_FILE", vMessage)
        ' With no errors recorded there is nothing to send, so SendToEmail returns False.
        Assert.False(mErrors.SendToEmail())

        mErrors.AddError("Disk full", "Save")
        Assert.True(mErrors.SendToEmail())
        Dim vText As String = File.ReadAllText(vMessage)
        ' The message must name the product in its subject, the support address as recipient and
        ' the log file as attachment.
        Assert.Contains("Subject: Error Report Submission [" & mErrors.Product_Name, vText)
        Assert.Contains("To: support@vendor.example", vText)
        Assert.Contains("Attachment: " & mLogPath, vText)
        Environment.SetEnvironmentVariable("MAPI32_STUB_FILE", Nothing)
        File.Delete(vMessage)
    End Sub

    <Fact>
    Public Sub SendSupportEmailFallsBackToTheClipboard()
        Dim vCaption As String = Nothing
        ' The first form shown is answered by reading its caption and closing it. The caption must
        ' start with the product name, and the address must end up on the clipboard.
        Using vAnswer As New DialogAnswerer(Of Form)(Sub(f)
                                                        vCaption = f.Text
                                                        f.Close()
                                                    End Sub)
            mErrors.SendSupportEmail("help@vendor.example")
            Assert.Equal(1, vAnswer.Shown)
        End Using
        Assert.StartsWith(mErrors.Product_Name, vCaption)
        Assert.Equal("help@vendor.example", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub ChangeLanguageLoadsTheErrorFileBesideThePathElseEnglish()
        Dim vStrip As ToolStrip = NewStrip()
        mErrors.Init(vStrip)
        Dim vFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        ' Only the file with the Error_ prefix exists, beside where French.xml would be, and
        ' ChangeLanguage must find it from that path.
        File.WriteAllText(Path.Combine(vFolder, "Error_French.xml"), "<language><string id=""2016"">Rapport d'erreurs</string></language>")

        Assert.True(mErrors.ChangeLanguage(Path.Combine(vFolder, "French.xml")))
        Assert.Equal("Rapport d'erreurs", vStrip.Items(1).Text)

        ' A language without a file gives False, and the button returns to the English text.
        Assert.False(mErrors.ChangeLanguage(Path.Combine(vFolder, "German.xml")))
        Assert.Equal("Error Reporting", vStrip.Items(1).Text)
        Directory.Delete(vFolder, True)
    End Sub

    <Fact>
    Public Sub IconsComeFromTheResources()
        ' The small icon must be 16 pixels wide and the big one 48.
        Assert.Equal(16, mErrors.GetIconSmall().Width)
        Assert.Equal(48, mErrors.GetIconBig().Width)
    End Sub

End Class
