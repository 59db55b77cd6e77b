' Stand-in for the ortho-mosaic web service: answers submit-job, job-status, world-file and
' download-image on 127.0.0.1:8765, where the program's HTTP proxy setting sends its requests.
' A job is the box it was submitted with; its image is a 400 x 400 PNG covering that box.

Module OrthoService
    Private dJobs As New Dictionary(Of String, Double())

    Sub Main()
        Dim oListener As New Sockets.TcpListener(IPAddress.Loopback, 8765)
        oListener.Start()
        Do
            Using oClient As Sockets.TcpClient = oListener.AcceptTcpClient(), oStream As Sockets.NetworkStream = oClient.GetStream()
                Dim oReader As New StreamReader(oStream)
                ' A proxied request names the whole address: GET http://host/path/?query HTTP/1.1
                Dim sRequest As String = oReader.ReadLine()
                ' A connection that sends nothing, such as a check that the service is up.
                If String.IsNullOrEmpty(sRequest) Then Continue Do
                Do While oReader.ReadLine() <> ""
                Loop
                Console.WriteLine(sRequest)
                Dim oUri As New Uri(New Uri("http://localhost/"), sRequest.Split(" "c)(1))
                Dim dArgs As New Dictionary(Of String, String)
                For Each sPair As String In oUri.Query.TrimStart("?"c).Split("&"c)
                    dArgs(sPair.Split("="c)(0)) = Uri.UnescapeDataString(sPair.Substring(sPair.IndexOf("=") + 1))
                Next
                Dim sType As String = "application/json"
                Dim bBody() As Byte = Answer(oUri.AbsolutePath, dArgs, sType)
                Dim sHead As String = If(bBody Is Nothing, "404 Not Found", "200 OK")
                If bBody Is Nothing Then bBody = New Byte() {}
                Dim bHead() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & sHead & vbCrLf & "Content-Type: " & sType & vbCrLf & "Content-Length: " & bBody.Length & vbCrLf & "Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf)
                oStream.Write(bHead, 0, bHead.Length)
                oStream.Write(bBody, 0, bBody.Length)
                oClient.Client.Shutdown(Sockets.SocketShutdown.Send)
            End Using
        Loop
    End Sub

    ''' <summary>The body for one call, or Nothing for a call or job it does not know.</summary>
    Private Function Answer(sPath As String, dArgs As Dictionary(Of String, String), ByRef sType As String) As Byte()
        Dim sJobID As String = If(dArgs.ContainsKey("job_id"), dArgs("job_id"), "")
        If sPath.EndsWith("/submit-job/") Then
            Dim dBox() As Double = {0, 0, 0, 0}
            For i As Integer = 0 To 3
                dBox(i) = Double.Parse(dArgs({"min_x", "min_y", "max_x", "max_y"}(i)), CultureInfo.InvariantCulture)
            Next
            sJobID = "orthomosaic-snapshots/" & Guid.NewGuid.ToString("N")
            dJobs(sJobID) = dBox
            Return Encoding.UTF8.GetBytes("{""job_id"":""" & sJobID & """}")
        End If
        If sPath.EndsWith("/job-status/") Then Return Encoding.UTF8.GetBytes("{""status"":""" & If(dJobs.ContainsKey(sJobID), "Complete", "-1") & """}")
        If Not dJobs.ContainsKey(sJobID) Then Return Nothing
        Dim b() As Double = dJobs(sJobID)
        Dim dPixelX As Double = (b(2) - b(0)) / 400
        Dim dPixelY As Double = (b(3) - b(1)) / 400
        If sPath.EndsWith("/world-file/") Then
            ' Pixel sizes, rotations, then the centre of the top left pixel.
            sType = "text/plain"
            Return Encoding.ASCII.GetBytes(String.Join(vbCrLf, {dPixelX, 0, 0, -dPixelY, b(0) + dPixelX / 2, b(3) - dPixelY / 2}.Select(Function(d) d.ToString(CultureInfo.InvariantCulture))) & vbCrLf)
        End If
        If Not sPath.EndsWith("/download-image/") Then Return Nothing
        sType = "image/png"
        Using bmImage As New Bitmap(400, 400), g As Graphics = Graphics.FromImage(bmImage), oOut As New MemoryStream
            ' A grey ground with a mark at the centre of the box, where the point was.
            g.Clear(Color.LightGray)
            g.FillEllipse(Brushes.Red, 195, 195, 10, 10)
            bmImage.Save(oOut, Imaging.ImageFormat.Png)
            Return oOut.ToArray
        End Using
    End Function
End Module
