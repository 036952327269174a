Imports System.IO
Imports WTUsageReporting.DataCollection
Imports Xunit

''' <summary>
''' Exercises UsagesReporting from the outside, as a host program would: building it, calling Init
''' with a tool strip, and driving its consent and review dialogs through DialogAnswerer. Uploads go
''' either to the closed loopback port set by UploadsGoNowhere or to a local UploadStandIn server,
''' whose stored files and POST lines show what was sent. xUnit builds a fresh instance of this
''' class for each test, and the constructor deletes the saved log, so every test starts with no
''' saved file. Tests run one at a time because the proxy and modGlobal.UsagesReporting are shared
''' process-wide.
''' </summary>
Public Class UsagesReportingTests

    Private ReadOnly mUsages As UsagesReporting
    Private ReadOnly mLogPath As String

    ''' <summary>
    ''' The proxy is reset first, so a test that does not start a server cannot reach the network.
    ''' Deleting the log after construction means Init and Load see no earlier test's counters or
    ''' consent.
    ''' </summary>
    Public Sub New()
        UploadsGoNowhere()
        mUsages = New UsagesReporting(Nothing)
        mLogPath = LogPath(mUsages, "Usages.Log")
        File.Delete(mLogPath)
    End Sub

    <Fact>
    Public Sub NewFillsSystemFieldsAndLoadsEnglish()
        ' Besides the system fields, construction registers the instance in modGlobal and loads
        ' English strings: id 2000 resolves, while an unknown id such as 1 falls back to the given
        ' default.
        Assert.Equal(mUsages.Product_Name, mUsages.ProductName)
        Assert.Matches("^\d+\.\d+$", mUsages.Version)
        Assert.Equal(GetType(UsagesReportingTests).Assembly.Location, mUsages.ExecutablePath)
        Assert.Equal(Environment.SystemDirectory, mUsages.SystemRoot)
        Assert.Equal(Globalization.CultureInfo.CurrentCulture.EnglishName, mUsages.Locale)
        Assert.Equal(Environment.OSVersion.Version.ToString, mUsages.OSVersion)
        Assert.EndsWith("-bit", mUsages.OSArchitecture)
        Assert.Empty(mUsages.Features)
        Assert.Same(mUsages, modGlobal.UsagesReporting)
        Assert.Equal("Usages Reporting", modGlobal.GetStringByID(2000, "default"))
        Assert.Equal("default", modGlobal.GetStringByID(1, "default"))
    End Sub

    ''' <summary>
    ''' NewStrip has two items, so a count of three after two Init calls means the button was added
    ''' only once. Index 1 shows it was inserted right after tlsBtnUpdater. Setting Enabled to False
    ''' also disables that button.
    ''' </summary>
    <Fact>
    Public Sub InitAddsTheButtonOnceAndAFirstRunWritesTheLog()
        Dim vStrip As ToolStrip = NewStrip()
        mUsages.Init(vStrip)
        mUsages.Init(vStrip)
        Assert.Equal(3, vStrip.Items.Count)
        Assert.Equal("Usages Reporting", vStrip.Items(1).Text)
        Assert.NotNull(vStrip.Items(1).Image)
        Assert.True(File.Exists(mLogPath))
        Assert.True(mUsages.Enabled)
        mUsages.Enabled = False
        Assert.False(vStrip.Items(1).Enabled)
    End Sub

    <Fact>
    Public Sub InitWithoutTheKeyedItemAddsNoButton()
        ' With no tlsBtnUpdater item there is nowhere to insert, so the strip stays empty and
        ' Enabled stays False.
        Dim vStrip As New ToolStrip
        mUsages.Init(vStrip)
        Assert.Empty(vStrip.Items)
        Assert.False(mUsages.Enabled)
    End Sub

    <Fact>
    Public Sub InitAfterReportSubmitDaysAsksForConsentOnce()
        ' Backdating the last report by exactly ReportSubmitDays makes the period count as
        ' elapsed, which triggers the consent dialog.
        mUsages.LastReportSentOn = Date.Now.AddDays(-mUsages.ReportSubmitDays)
        mUsages.Save()
        Using vAnswer As New DialogAnswerer(Of frmUsagesSettings)(Sub(f) f.btnCancel.PerformClick())
            mUsages.Init(NewStrip())
            ' A second instance reads what the first one saved after Cancel. It therefore finds
            ' the dialog already shown and does not ask again, and consent stays off.
            Dim vAgain As New UsagesReporting(Nothing)
            vAgain.Init(NewStrip())
            Assert.Equal(1, vAnswer.Shown)
            Assert.True(vAgain.IsDialogShown)
            Assert.False(vAgain.IsEnabled)
        End Using
    End Sub

    <Fact>
    Public Sub InitAsksForAReviewOnceTheFilesReachTheTarget()
        ' With 999 files the first Init shows no review dialog. One more file brings the total to
        ' 1000 and it appears. The next target then becomes 1000 + 1000 = 2000, so a third Init
        ' stays quiet.
        mUsages.Features.Add(New FeatureUsages With {.Name = "Convert", .FilesCount = 999})
        mUsages.Save()
        mUsages.IsReviewEnabled = True
        Using vAnswer As New DialogAnswerer(Of frmReview)(Sub(f) f.btnLater.PerformClick())
            mUsages.Init(NewStrip())
            Assert.Equal(0, vAnswer.Shown)
            mUsages.UpdateUsages("Convert", 1)
            mUsages.Init(NewStrip())
            Assert.Equal(1, vAnswer.Shown)
            mUsages.Init(NewStrip())
            Assert.Equal(1, vAnswer.Shown)
            Assert.Equal(2000, mUsages.NextReviewTargetValue)
        End Using
    End Sub

    <Fact>
    Public Sub InitUploadsTheCountsEveryPeriodOnceConsentIsGiven()
        mUsages.Features.Add(New FeatureUsages With {.Name = "Convert", .UsagesCount = 3, .FilesCount = 9})
        mUsages.IsEnabled = True
        mUsages.IsDialogShown = True
        mUsages.LastReportSentOn = Date.Now.AddDays(-mUsages.ReportSubmitDays)
        mUsages.Save()
        ' The upload runs off the test thread, so the test waits for the counter to drop to 0
        ' instead of checking it at once.
        Using vServer As New UploadStandIn
            mUsages.Init(NewStrip())
            Assert.True(WaitFor(Function() mUsages.Features(0).UsagesCount = 0))
            Assert.Contains("<usagescount>3</usagescount>", vServer.Stored().Single())
        End Using
        Assert.True(mUsages.LastReportSentOn > Date.Now.AddMinutes(-1))
    End Sub

    <Fact>
    Public Sub SubmitReportZeroesTheCountersOnlyWhenTheServerSaysOk()
        ' The fixed date lets the test prove that a failed submission leaves LastReportSentOn
        ' untouched.
        Dim vSent As Date = New Date(2020, 1, 2)
        mUsages.Features.Add(New FeatureUsages With {.Name = "Convert", .UsagesCount = 3, .FilesCount = 9})
        mUsages.LastReportSentOn = vSent
        ' Here the proxy still points at the closed port, so submission fails.
        Assert.False(mUsages.SubmitReport(False))

        ' A file already sits at this path, so the server is handed a folder it cannot store into.
        ' Submissions reach it but are not confirmed, and the counters must survive.
        Dim vUnwritable As String = Path.GetTempFileName()
        Using vServer As New UploadStandIn(vUnwritable)
            Assert.False(mUsages.SubmitReport(False))
            mUsages.SubmitReportOnThread()
            ' Waiting for four POST lines from the two attempts keeps the server alive until the
            ' background attempt has finished.
            Assert.True(WaitFor(Function() vServer.Requests() = 4))
        End Using
        File.Delete(vUnwritable)
        Assert.Equal(3, mUsages.Features(0).UsagesCount)
        Assert.Equal(vSent, mUsages.LastReportSentOn)

        Using vServer As New UploadStandIn
            Assert.True(mUsages.SubmitReport(False))
            Assert.Equal(0, mUsages.Features(0).UsagesCount)
            Assert.Equal(0, mUsages.Features(0).FilesCount)
            Assert.True(mUsages.LastReportSentOn > vSent)

            mUsages.UpdateUsages("Convert", 2)
            ' With True, the zeroing is awaited rather than asserted straight away.
            Assert.True(mUsages.SubmitReport(True))
            Assert.True(WaitFor(Function() mUsages.Features(0).FilesCount = 0))

            mUsages.UpdateUsages("Convert", 2)
            mUsages.SubmitReportOnThread()
            Assert.True(WaitFor(Function() mUsages.Features(0).FilesCount = 0))
            ' Three successful uploads leave three files, oldest first. The third one carries the
            ' 2 files counted just before it.
            Assert.Equal(3, vServer.Stored().Count)
            Assert.Contains("<filescount>2</filescount>", vServer.Stored()(2))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateUsagesCountsAKnownFeatureOnly()
        ' Each call adds one usage and the given file count, and saves the log. A name not in
        ' Features is ignored rather than added.
        mUsages.Features.Add(New FeatureUsages With {.Name = "Convert"})
        mUsages.UpdateUsages("Convert", 5)
        mUsages.UpdateUsages("Convert", 5)
        mUsages.UpdateUsages("Unknown", 3)
        Assert.Single(mUsages.Features)
        Assert.Equal(2, mUsages.Features(0).UsagesCount)
        Assert.Equal(10, mUsages.Features(0).FilesCount)
        Dim vLog As String = File.ReadAllText(mLogPath)
        Assert.Contains("<usagescount>2</usagescount>", vLog)
        Assert.Contains("<filescount>10</filescount>", vLog)
    End Sub

    <Fact>
    Public Sub LoadTakesBackOnlyCountersConsentAndReviewFields()
        Dim vSent As Date = New Date(2020, 1, 2)
        mUsages.Features.Add(New FeatureUsages With {.Name = "Convert", .UsagesCount = 4, .FilesCount = 7})
        With mUsages
            .IsEnabled = True
            .IsDialogShown = True
            .LastReportSentOn = vSent
            .LastReivewAskDate = vSent
            .NeverAskForReview = True
            .NextReviewTargetValue = 1234
            .OSName = "Saved OS"
            .ReportSubmitDays = 7
        End With
        Assert.True(mUsages.Save())

        Dim vLoaded As New UsagesReporting(Nothing)
        Assert.True(vLoaded.Load())
        Assert.Equal(7, vLoaded.Features(0).FilesCount)
        Assert.Equal(4, vLoaded.Features(0).UsagesCount)
        Assert.True(vLoaded.IsEnabled)
        Assert.True(vLoaded.IsDialogShown)
        Assert.Equal(vSent, vLoaded.LastReportSentOn)
        Assert.Equal(vSent, vLoaded.LastReivewAskDate)
        Assert.True(vLoaded.NeverAskForReview)
        Assert.Equal(1234, vLoaded.NextReviewTargetValue)
        Assert.NotEqual("Saved OS", vLoaded.OSName)
        Assert.Equal(30, vLoaded.ReportSubmitDays)

        ' With the file gone, Load reports failure.
        File.Delete(mLogPath)
        Assert.False(vLoaded.Load())
    End Sub

    <Fact>
    Public Sub ShowSettingsFormStoresConsentOnOkOnly()
        ' Cancel throws away the ticked box and writes no log. OK stores consent, marks the dialog
        ' as shown and saves.
        Using vAnswer As New DialogAnswerer(Of frmUsagesSettings)(Sub(f)
                                                                     f.chkEnabled.Checked = True
                                                                     f.btnCancel.PerformClick()
                                                                 End Sub)
            mUsages.ShowSettingsForm(Nothing)
        End Using
        Assert.False(mUsages.IsEnabled)
        Assert.False(mUsages.IsDialogShown)
        Assert.False(File.Exists(mLogPath))

        Using vAnswer As New DialogAnswerer(Of frmUsagesSettings)(Sub(f)
                                                                     f.chkEnabled.Checked = True
                                                                     f.btnOK.PerformClick()
                                                                 End Sub)
            mUsages.ShowSettingsForm(Nothing)
        End Using
        Assert.True(mUsages.IsEnabled)
        Assert.True(mUsages.IsDialogShown)
        Assert.Contains("<enabled>true</enabled>", File.ReadAllText(mLogPath))
    End Sub

    <Fact>
    Public Sub ShowReviewFormTakesTheCheckboxAndMovesTheTarget()
        ' Files total 700 + 500 = 1200, so the next target becomes 1200 + 1000 = 2200. The ticked
        ' box becomes NeverAskForReview even when Later is clicked.
        mUsages.Features.Add(New FeatureUsages With {.Name = "Convert", .FilesCount = 700})
        mUsages.Features.Add(New FeatureUsages With {.Name = "Merge", .FilesCount = 500})
        Using vAnswer As New DialogAnswerer(Of frmReview)(Sub(f)
                                                              f.chkEnabled.Checked = True
                                                              f.btnLater.PerformClick()
                                                          End Sub)
            mUsages.ShowReviewForm(Nothing)
        End Using
        Assert.True(mUsages.NeverAskForReview)
        Assert.Equal(2200, mUsages.NextReviewTargetValue)
        Assert.True(File.Exists(mLogPath))
    End Sub

    <Fact>
    Public Sub ChangeLanguageLoadsTheUsageFileBesideThePathElseEnglish()
        Dim vStrip As ToolStrip = NewStrip()
        mUsages.Init(vStrip)
        Dim vFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        File.WriteAllText(Path.Combine(vFolder, "Usage_French.xml"), "<language><string id=""2000"">Rapports d'utilisation</string></language>")

        Assert.True(mUsages.ChangeLanguage(Path.Combine(vFolder, "French.xml")))
        Assert.Equal("Rapports d'utilisation", vStrip.Items(1).Text)

        Assert.False(mUsages.ChangeLanguage(Path.Combine(vFolder, "German.xml")))
        Assert.Equal("Usages Reporting", vStrip.Items(1).Text)
        Directory.Delete(vFolder, True)
    End Sub

    <Fact>
    Public Sub IconsAndErrorsReachTheHost()
        Assert.Equal(16, mUsages.GetIconSmall().Width)
        Assert.Equal(16, mUsages.GetReviewIconSmall().Width)
        Assert.Equal(48, mUsages.GetIconBig().Width)
        Assert.Equal(48, mUsages.GetReviewIconBig().Width)

        Dim vSource As String = Nothing
        AddHandler mUsages.OnError, Sub(vError, vSourceName) vSource = vSourceName
        mUsages.Features = Nothing
        mUsages.UpdateUsages("Convert", 1)
        Assert.Equal("DataCollection.UsagesReporting.UpdateUsages", vSource)
    End Sub

End Class
