' Stand-in for the maker's upload server, which can't be had here. Both parts upload their log with
' WebClient to http://www.vendor.example/error/errorsubmit.php and .../error/usagesubmit.php; pointed
' at this server as their HTTP proxy, they reach it instead. It listens on 127.0.0.1 only, takes a
' multipart upload at those two paths, stores the file and answers "OK". An upload with no file
' part gets 400, another path 404, a file it can't store 500. Each request is logged as one line.
'   mono UploadServer.exe [port, default 8080] [folder to store uploads in, default ./uploads]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Module Program

    ' Latin-1 maps every byte to one character and back, so the body can be searched as text.
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly UploadPaths() As String = {"/error/errorsubmit.php", "/error/usagesubmit.php"}

    Sub Main(ByVal vArgs() As String)
        Dim vPort As Integer = If(vArgs.Length > 0, CInt(vArgs(0)), 8080)
        Dim vFolder As String = If(vArgs.Length > 1, vArgs(1), "uploads")
        Dim vListener As New TcpListener(IPAddress.Loopback, vPort)
        vListener.Start()
        Console.WriteLine("Upload stand-in listening on http://127.0.0.1:{0}/, storing in {1}", vPort, Path.GetFullPath(vFolder))
        Do
            Using vClient As TcpClient = vListener.AcceptTcpClient()
                Try
                    Serve(vClient.GetStream(), vFolder)
                Catch ex As Exception
                    Console.WriteLine("Request failed: {0}", ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(ByVal vStream As NetworkStream, ByVal vFolder As String)
        Dim vHead() As String = ReadHead(vStream).Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim vRequest() As String = vHead(0).Split(" "c)
        Dim vHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each vLine As String In vHead.Skip(1)
            Dim vColon As Integer = vLine.IndexOf(":"c)
            If vColon > 0 Then vHeaders(vLine.Substring(0, vColon).Trim()) = vLine.Substring(vColon + 1).Trim()
        Next
        If vHeaders.ContainsKey("Expect") Then Send(vStream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)

        Dim vLength As Integer = If(vHeaders.ContainsKey("Content-Length"), CInt(vHeaders("Content-Length")), 0)
        Dim vBody(vLength - 1) As Byte
        Dim vRead As Integer = 0
        While vRead < vLength
            Dim vCount As Integer = vStream.Read(vBody, vRead, vLength - vRead)
            If vCount = 0 Then Exit While
            vRead += vCount
        End While

        ' Through a proxy the target is the whole URL; sent directly, only the path.
        Dim vPath As String = New Uri(New Uri("http://localhost/"), vRequest(1)).AbsolutePath
        Dim vStatus As String = "200 OK"
        Dim vReply As String = "OK"
        If Not UploadPaths.Contains(vPath) Then
            vStatus = "404 Not Found"
            vReply = "Unknown path"
        Else
            Dim vFileName As String = Nothing
            Dim vContent As String = FilePart(Latin1.GetString(vBody), If(vHeaders.ContainsKey("Content-Type"), vHeaders("Content-Type"), ""), vFileName)
            If vContent Is Nothing Then
                vStatus = "400 Bad Request"
                vReply = "No file uploaded"
            Else
                Try
                    Directory.CreateDirectory(vFolder)
                    Dim vTarget As String = Path.Combine(vFolder, Date.Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Path.GetFileName(vFileName))
                    File.WriteAllBytes(vTarget, Latin1.GetBytes(vContent))
                    Console.WriteLine("Stored {0}", vTarget)
                Catch ex As Exception
                    vStatus = "500 Internal Server Error"
                    vReply = "Cannot store the file"
                End Try
            End If
        End If
        Console.WriteLine("{0} {1} {2} UPLOAD_ID={3}", vRequest(0), vPath, vStatus, If(vHeaders.ContainsKey("UPLOAD_ID"), vHeaders("UPLOAD_ID"), ""))
        Send(vStream, String.Format("HTTP/1.1 {0}{1}Content-Type: text/plain{1}Content-Length: {2}{1}Connection: close{1}{1}{3}", vStatus, vbCrLf, vReply.Length, vReply))
    End Sub

    ''' <summary>
    ''' The request line and headers, up to the blank line that ends them.
    ''' </summary>
    Private Function ReadHead(ByVal vStream As NetworkStream) As String
        Dim vHead As New StringBuilder
        Do
            Dim vByte As Integer = vStream.ReadByte()
            If vByte < 0 Then Exit Do
            vHead.Append(ChrW(vByte))
        Loop Until vHead.Length >= 4 AndAlso vHead.ToString(vHead.Length - 4, 4) = vbCrLf & vbCrLf
        Return vHead.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' The content of the first multipart/form-data part that carries a file name, or Nothing.
    ''' </summary>
    Private Function FilePart(ByVal vBody As String, ByVal vContentType As String, ByRef vFileName As String) As String
        Dim vAt As Integer = vContentType.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase)
        If vAt < 0 Then Return Nothing
        Dim vBoundary As String = "--" & vContentType.Substring(vAt + 9).Trim(""""c)
        For Each vPart As String In vBody.Split(New String() {vBoundary}, StringSplitOptions.None)
            Dim vHeadEnd As Integer = vPart.IndexOf(vbCrLf & vbCrLf)
            If vHeadEnd < 0 Then Continue For
            Dim vName As Match = Regex.Match(vPart.Substring(0, vHeadEnd), "filename=""([^""]*)""")
            If vName.Success AndAlso vName.Groups(1).Value <> "" AndAlso vPart.EndsWith(vbCrLf) Then
                vFileName = vName.Groups(1).Value
                Return vPart.Substring(vHeadEnd + 4, vPart.Length - vHeadEnd - 6)
            End If
        Next
        Return Nothing
    End Function

    Private Sub Send(ByVal vStream As NetworkStream, ByVal vText As String)
        Dim vBytes() As Byte = Latin1.GetBytes(vText)
        vStream.Write(vBytes, 0, vBytes.Length)
    End Sub

End Module
