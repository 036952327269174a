Imports System.Management
''' <summary>
''' Static helpers. The ByRef outputs are assigned only when a value is found, so callers keep
''' whatever they passed in otherwise.
''' </summary>
Public NotInheritable Class SystemInfo

    ''' <summary>
    ''' Retrieve basic operating environment (OS name, version and architecture)
    ''' </summary>
    ''' <param name="vOSName">OUT:   Operating system name (ex. XP, 2000, Vista, Windows 7 etc.)</param>
    ''' <param name="vOSVersion">OUT:   Operating system version (ex. 5.1 for Windows XP)</param>
    ''' <param name="vOSArchitecture">OUT:   Operating system architecture (32-bit, 64-bit)</param>
    ''' <returns>OS title (for example Windows XP Professional Service Pack 3 32-bits)</returns>
    ''' <remarks></remarks>
    Public Shared Function getOSInfo(ByRef vOSName As String, ByRef vOSVersion As String, ByRef vOSServicePack As String, ByRef vOSArchitecture As String) As String
        Dim searcher As New ManagementObjectSearcher("SELECT * FROM  Win32_OperatingSystem")
        Dim OSTitle As String = ""
        Dim OSArch As Integer = 0
        Try
            ' If the query returns more than one instance, the last one's values win.
            For Each queryObj As ManagementObject In searcher.Get()
                ' Version in numeric format =  hard coded listing
                Dim onVersion = queryObj.GetPropertyValue("Version")
                If Not onVersion Is Nothing Then
                    vOSVersion = onVersion.ToString
                End If
                ' Get caption and unwanted keywords
                Dim vCaption = queryObj.GetPropertyValue("Caption")
                If Not vCaption Is Nothing Then
                    ' Strips every character except letters, digits and spaces, so a trademark
                    ' sign or comma cannot stop the prefix checks below from matching.
                    Dim sCaption As String = System.Text.RegularExpressions.Regex.Replace(vCaption.ToString(), "[^A-Za-z0-9 ]", "")
                    ' The raw caption is reported as the name, not the shortened title.
                    vOSName = vCaption.ToString
                    If sCaption.StartsWith("Microsoft") Then
                        ' Drops the 9 characters of "Microsoft". Example: "Microsoft Windows 7
                        ' Professional" becomes " Windows 7 Professional", and after the next step
                        ' it becomes "7 Professional".
                        sCaption = sCaption.Substring(9)
                    End If
                    If sCaption.Trim().StartsWith("Windows") Then
                        sCaption = sCaption.Trim().Substring(7)
                    End If
                    ' Build OS title
                    OSTitle = sCaption.Trim()
                    ' Try to get service pack major version
                    If Not String.IsNullOrEmpty(OSTitle) Then
                        Dim onServicePack = Nothing
                        Try
                            onServicePack = queryObj.GetPropertyValue("ServicePackMajorVersion")
                            ' A value of 0 counts as no service pack and falls through to the
                            ' environment string.
                            If Not onServicePack Is Nothing AndAlso onServicePack.ToString <> "0" Then
                                vOSServicePack = onServicePack.ToString
                                OSTitle &= " Service Pack " & onServicePack.ToString
                            Else
                                ' ServicePack = 0 --> Use legacy routine
                                vOSServicePack = getOSServicePackLegacy()
                                ' The legacy result is either empty or starts with a space, so it
                                ' can be appended to the title directly.
                                OSTitle &= getOSServicePackLegacy()
                            End If
                        Catch ex As Exception
                            ' Error retrieving ServicePack --> Use legacy routine
                            vOSServicePack = getOSServicePackLegacy()
                            OSTitle &= getOSServicePackLegacy()
                        End Try
                    End If
                    ' Get OS Architecture
                    Dim onArch = Nothing
                    Try
                        ' A property missing from the class throws. The exception is swallowed, so
                        ' OSArch stays 0 and the environment check below runs.
                        onArch = queryObj.GetPropertyValue("OSArchitecture")
                        If Not onArch Is Nothing Then
                            vOSArchitecture = onArch.ToString
                            ' Any value containing "64" counts as 64-bit. Everything else counts
                            ' as 32-bit.
                            OSArch = If(vOSArchitecture.Contains("64"), 64, 32)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            Next
        Catch ex As Exception

        End Try

        ' Error reading OS Caption in Win32_OperatingSystem
        If OSTitle = "" Then
            ' Reached only when the query failed or the caption was missing or reduced to empty
            ' text.
            OSTitle = getOSLegacy(vOSName, vOSVersion, vOSServicePack, vOSArchitecture)
        End If

        ' Get EnvironmentProcessor (Available except on some 32bit Windows XP)
        If OSArch = 0 Then
            OSArch = getOSArchitectureLegacy()
            ' Overwrites the output in the same "NN-bit" form as the returned title.
            vOSArchitecture = OSArch.ToString & "-bit"
        End If

        ' Example: "7 Professional Service Pack 1 64-bit".
        Return OSTitle & " " & OSArch.ToString & "-bit"
    End Function

    ''' <summary>
    ''' Legacy routine to retrieve the OS name, version and architecture (OS info does not always seem to be available from Win32_OperatingSystem)
    ''' Note : Win32_OperatingSystem seems corrupted on some systems (https://www.experts-exchange.com/questions/28892586/Windows10-Wrong-Win32-OperatingSystem-Caption.html)
    ''' </summary>
    ''' <param name="vOSName">OUT:   Operating system name (ex. XP, 2000, Vista, Windows 7 etc.)</param>
    ''' <param name="vOSVersion">OUT:   Operating system version (ex. 5.1 for Windows XP)</param>
    ''' <param name="vOSArchitecture">OUT:   Operating system architecture (32-bit, 64-bit)</param>
    ''' <returns>OS title (for example Windows XP Professional Service Pack 3 32-bits)</returns>
    ''' <remarks></remarks>
    Public Shared Function getOSLegacy(ByRef vOSName As String, ByRef vOSVersion As String, ByRef vOSServicePack As String, ByRef vOSArchitecture As String) As String
        Dim vOS As System.OperatingSystem = System.Environment.OSVersion
        Dim vVersion As System.Version = vOS.Version

        vOSVersion = vVersion.ToString
        Dim OSName As String = ""
        Select Case vOS.Platform
            Case PlatformID.Win32Windows
                Select Case vVersion.Minor
                    Case 0
                        OSName = "95"
                    Case 10
                        If vVersion.Revision.ToString = "2222A" Then
                            OSName = "98SE"
                        Else
                            OSName = "98"
                        End If
                    Case 90
                        OSName = "Me"
                End Select

            Case PlatformID.Win32NT
                Select Case vVersion.Major
                    Case 3
                        OSName = "NT 3.51"
                    Case 4
                        OSName = "NT 4.0"
                    Case 5
                        If vVersion.Minor = 0 Then
                            OSName = "2000"
                        Else
                            OSName = "XP"
                        End If
                    Case 6
                        If vVersion.Minor = 0 Then
                            OSName = "Vista"
                        ElseIf vVersion.Minor = 1 Then
                            OSName = "7"
                        ElseIf vVersion.Minor = 2 Then
                            OSName = "8"
                        Else
                            OSName = "8.1"
                        End If
                End Select
        End Select

        If OSName <> "" Then
            vOSName = OSName
            OSName &= getOSServicePackLegacy()
        End If

        Return OSName
    End Function


    ''' <summary>
    ''' Legacy routine to retrieve the OS service pack
    ''' </summary>
    ''' <returns>OS service pack info</returns>
    ''' <remarks></remarks>
    Public Shared Function getOSServicePackLegacy() As String
        Dim vServicePack As String = System.Environment.OSVersion.ServicePack 'ret: "Service Pack X" ou "" 
        ' Null, empty and a single space all mean no service pack.
        If Not (vServicePack Is Nothing) AndAlso (vServicePack <> "" AndAlso vServicePack <> " ") Then
            Return " " & vServicePack
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Legacy routine to retrieve the OS architecture
    ''' </summary>
    ''' <returns>OS architecture (32 or 64-bit)</returns>
    ''' <remarks></remarks>
    Public Shared Function getOSArchitectureLegacy() As Integer
        Dim vProcArch As String = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        ' Only the first three characters are compared, ignoring case. Any value other than x86
        ' counts as 64-bit, and a missing variable counts as 32-bit.
        If Not String.IsNullOrEmpty(vProcArch) AndAlso (String.Compare(vProcArch, 0, "x86", 0, 3, True) <> 0) Then
            Return 64 ' x64 (64 bits)
        End If
        Return 32 ' x86 (32 bits)
    End Function

End Class
