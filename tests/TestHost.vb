Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the dialogs of type T that open on the test's thread, as a user would: a timer finds
''' each one once it shows, and vAnswer sets it and clicks. Shown counts them.
''' </summary>
Friend Class DialogAnswerer(Of T As Form)
    Implements IDisposable

    Private WithEvents mTimer As New Timer With {.Interval = 50}
    Private ReadOnly mAnswer As Action(Of T)
    Public Shown As Integer = 0

    Public Sub New(ByVal vAnswer As Action(Of T))
        mAnswer = vAnswer
        mTimer.Start()
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        For Each vForm As Form In Application.OpenForms
            If TypeOf vForm Is T AndAlso vForm.Visible AndAlso vForm.Tag Is Nothing Then
                vForm.Tag = "answered"
                Shown += 1
                mAnswer(DirectCast(vForm, T))
                Exit For
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub

End Class

Friend Module TestHost

    ''' <summary>
    ''' A host's tool strip: the item keyed tlsBtnUpdater that the parts put their buttons after.
    ''' </summary>
    Friend Function NewStrip() As ToolStrip
        Dim vStrip As New ToolStrip
        vStrip.Items.Add(New ToolStripButton("Update") With {.Name = "tlsBtnUpdater"})
        vStrip.Items.Add(New ToolStripButton("Help"))
        Return vStrip
    End Function

    ''' <summary>
    ''' Where a library keeps vFileName. Under Mono's test host there is no entry assembly, so
    ''' Application's company and product names come from the library that asks for them.
    ''' </summary>
    ''' <summary>
    ''' Waits, answering the window messages, until vDone holds or 10 seconds have passed.
    ''' </summary>
    Friend Function WaitFor(ByVal vDone As Func(Of Boolean)) As Boolean
        Dim vUntil As Date = Date.Now.AddSeconds(10)
        While Not vDone() AndAlso Date.Now < vUntil
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Return vDone()
    End Function

    ''' <summary>
    ''' Points WebClient at a closed loopback port, so that no upload a test starts leaves this machine.
    ''' </summary>
    Friend Sub UploadsGoNowhere()
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:9")
    End Sub

    Friend Function LogPath(ByVal vLibrary As Object, ByVal vFileName As String) As String
        Dim vAssembly As Reflection.Assembly = vLibrary.GetType.Assembly
        Dim vCompany As String = DirectCast(Attribute.GetCustomAttribute(vAssembly, GetType(Reflection.AssemblyCompanyAttribute)), Reflection.AssemblyCompanyAttribute).Company
        Dim vProduct As String = DirectCast(Attribute.GetCustomAttribute(vAssembly, GetType(Reflection.AssemblyProductAttribute)), Reflection.AssemblyProductAttribute).Product
        Return Path.Combine(vLibrary(Application.ExecutablePath, vCompany, vProduct), vFileName)
    End Function

End Module

''' <summary>
''' Runs the upload stand-in (stubs/UploadServer) on a free loopback port, as a user would, and
''' points WebClient at it through the proxy setting; Dispose stops it and leaves the proxy on a
''' closed port. Lines holds what it logs.
''' </summary>
Friend Class UploadStandIn
    Implements IDisposable

    Private ReadOnly mProcess As Process
    Private ReadOnly mLines As New List(Of String)
    Public ReadOnly Folder As String

    Public Sub New(Optional ByVal vFolder As String = Nothing)
        Folder = If(vFolder, Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        Dim vFree As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        vFree.Start()
        Dim vPort As Integer = CType(vFree.LocalEndpoint, Net.IPEndPoint).Port
        vFree.Stop()
        Dim vServer As String = Path.Combine(Path.GetDirectoryName(GetType(UploadStandIn).Assembly.Location), "UploadServer.exe")
        mProcess = New Process With {.StartInfo = New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", vServer, vPort, Folder)) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler mProcess.OutputDataReceived, Sub(sender, e)
                                                    If e.Data IsNot Nothing Then SyncLock mLines : mLines.Add(e.Data) : End SyncLock
                                                End Sub
        mProcess.Start()
        mProcess.BeginOutputReadLine()
        WaitFor(Function() Lines.Count > 0)
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & vPort)
    End Sub

    Public Function Lines() As List(Of String)
        SyncLock mLines
            Return New List(Of String)(mLines)
        End SyncLock
    End Function

    Public Function Requests() As Integer
        Return Lines.Where(Function(l) l.StartsWith("POST ")).Count
    End Function

    ''' <summary>
    ''' The content of the files it stored, oldest first.
    ''' </summary>
    Public Function Stored() As List(Of String)
        If Not Directory.Exists(Folder) Then Return New List(Of String)
        Return Directory.GetFiles(Folder).OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mProcess.Kill()
        mProcess.WaitForExit()
        UploadsGoNowhere()
    End Sub

End Class
