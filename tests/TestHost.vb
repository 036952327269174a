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
    Friend Function LogPath(ByVal vLibrary As Object, ByVal vFileName As String) As String
        Dim vAssembly As Reflection.Assembly = vLibrary.GetType.Assembly
        Dim vCompany As String = DirectCast(Attribute.GetCustomAttribute(vAssembly, GetType(Reflection.AssemblyCompanyAttribute)), Reflection.AssemblyCompanyAttribute).Company
        Dim vProduct As String = DirectCast(Attribute.GetCustomAttribute(vAssembly, GetType(Reflection.AssemblyProductAttribute)), Reflection.AssemblyProductAttribute).Product
        Return Path.Combine(vLibrary(Application.ExecutablePath, vCompany, vProduct), vFileName)
    End Function

End Module
