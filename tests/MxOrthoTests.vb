' The MX OrthoMerge link's job: MX points from PostGIS (kglobal.tblAsset), a mini ortho from the
' ortho-mosaic service for every fifth point of a PanoBatch, and GoTif.bat for the PNGs.
Public Class MxOrthoTests
    ''' <summary>True when something answers on the port of this machine within 2 s.</summary>
    Private Function Listening(iPort As Integer) As Boolean
        Try
            Using oClient As New Sockets.TcpClient
                Return oClient.ConnectAsync("127.0.0.1", iPort).Wait(2000)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub RunSql(sSql As String, sCompany As String)
        Dim sConnect As String = String.Join(";", File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KportalHostedPostGIS.postgisconnection")))
        Using oConn As New Npgsql.NpgsqlConnection(sConnect), oCmd As New Npgsql.NpgsqlCommand(sSql, oConn)
            oConn.Open()
            oCmd.Parameters.AddWithValue("company", sCompany)
            oCmd.Parameters.AddWithValue("foid", DateTime.Now.Ticks)
            oCmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub MxOrthoJob_WritesPointsOrthoAndScript()
        ' Started by the README's start command and .ci/run: PostgreSQL and stubs/OrthoService.
        Assert.True(Listening(5432), "PostgreSQL is not running on 127.0.0.1:5432")
        Assert.True(Listening(8765), "the ortho-mosaic stand-in is not running on 127.0.0.1:8765")
        Dim sCompany As String = "T" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim sRoot As String = NewFolder()
        ' Three MX points of one batch and a manhole, which the query leaves out.
        RunSql("INSERT INTO kglobal.tblAsset SELECT @foid + i, @company, 'J1-MX', CASE WHEN i = 4 THEN 'Manhole' ELSE 'MX' END, ST_SetSRID(ST_MakePoint(1000 + i, 2000, 5), 27700), json_build_object('PanoBatch', 'J1/run1') FROM generate_series(1, 4) i", sCompany)
        Dim oProxy As IWebProxy = WebRequest.DefaultWebProxy
        ' As telveLio.exe.config does for the program.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:8765")
        Try
            Using oForm As New telveLio.frmUtils
                Assert.True(CallPrivate(oForm, "BuildMXProjectJFL", sCompany, "J1", sRoot, "27700"))
                Assert.True(CallPrivate(oForm, "GenerateMiniOrthos", sCompany, "J1", sRoot))
                Dim sGoTif As String = CallPrivate(oForm, "TifToTileMiniOrthos", sCompany, "J1", sRoot, "27700")
                Dim sLines() As String = File.ReadAllLines(sRoot & "/J1/MXPoints.JFL")
                Assert.Equal(4, sLines.Length)
                Assert.Contains("""_GEOM"":""POINT Z (1001 2000 5)""", sLines(1))
                Dim sPng As String = Directory.GetFiles(sRoot & "/J1", "*.png", SearchOption.AllDirectories).Single
                Assert.Equal({"0.1", "0", "0", "-0.1", "981.05", "2019.95"}, File.ReadAllLines(Path.ChangeExtension(sPng, ".wld")))
                Using bmImage As New Drawing.Bitmap(sPng)
                    Assert.Equal(400, bmImage.Width)
                End Using
                Assert.Contains("call gdal2tiles -z 6-21 -a 0,0,0 -s EPSG:27700 " & Path.GetFileName(sPng) & " tiles", File.ReadAllText(sGoTif))
            End Using
        Finally
            WebRequest.DefaultWebProxy = oProxy
            RunSql("DELETE FROM kglobal.tblAsset WHERE company = @company", sCompany)
        End Try
    End Sub

    ''' <summary>
    ''' A service of the test's own, on 127.0.0.1:8766: the first job of a company gets an id, later
    ''' ones none (which ends a run at once); company "failed" gets status -1.
    ''' </summary>
    Private Sub Answer(oListener As Sockets.TcpListener, dSubmits As Dictionary(Of String, List(Of String)))
        Do
            Dim oClient As Sockets.TcpClient
            Try
                oClient = oListener.AcceptTcpClient()
            Catch ex As Exception
                Exit Sub
            End Try
            Using oStream As Sockets.NetworkStream = oClient.GetStream(), oReader As New StreamReader(oStream)
                ' E.g. GET http://ortho-mosaic.example/orthomosaic-snapshot/job-status/?company=fifth-mx&job_id=... HTTP/1.1
                Dim sRequest As String = oReader.ReadLine()
                Do While oReader.ReadLine() <> ""
                Loop
                Dim sCompany As String = Text.RegularExpressions.Regex.Match(sRequest, "company=(\w+)-mx").Groups(1).Value
                Dim sAnswer As String = "x"
                If sRequest.Contains("/submit-job/") Then
                    SyncLock dSubmits
                        If Not dSubmits.ContainsKey(sCompany) Then dSubmits(sCompany) = New List(Of String)
                        dSubmits(sCompany).Add(Text.RegularExpressions.Regex.Match(sRequest, "min_x=([^&]+)").Groups(1).Value)
                        sAnswer = If(dSubmits(sCompany).Count = 1, "{""job_id"":""orthomosaic-snapshots/" & sCompany & """}", "{}")
                    End SyncLock
                ElseIf sRequest.Contains("/job-status/") Then
                    sAnswer = "{""status"":""" & If(sCompany = "failed", "-1", "Complete") & """}"
                End If
                Dim bAnswer() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & sAnswer.Length & vbCrLf & "Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf & sAnswer)
                oStream.Write(bAnswer, 0, bAnswer.Length)
                oClient.Client.Shutdown(Sockets.SocketShutdown.Send)
            End Using
            oClient.Close()
        Loop
    End Sub

    <Fact>
    Public Sub MiniOrthos_EveryFifthPointOfABatch_NewBatchRestarts_FailedStatusStops()
        ' Company: the batch of each point (x = 101, 102, ...) of its MXPoints.JFL.
        Dim dBatches As New Dictionary(Of String, String) From {{"fifth", "AAAAAA"}, {"restart", "AAB"}, {"failed", "AB"}}
        Dim dSubmits As New Dictionary(Of String, List(Of String))
        Dim dRoots As New Dictionary(Of String, String)
        For Each sCompany As String In dBatches.Keys
            dRoots(sCompany) = NewFolder()
            Directory.CreateDirectory(dRoots(sCompany) & "/J")
            Dim sLines As New List(Of String) From {"{""name"":""MXPoints""},"}
            For i As Integer = 1 To dBatches(sCompany).Length
                sLines.Add("{""_FOID"":""" & i & """,""_CLASS"":""MX"",""_GEOM"":""POINT(" & (100 + i) & " 0 0)"",""PanoBatch"":""" & dBatches(sCompany)(i - 1) & """},")
            Next
            File.WriteAllLines(dRoots(sCompany) & "/J/MXPoints.JFL", sLines)
        Next
        Dim oListener As New Sockets.TcpListener(IPAddress.Loopback, 8766)
        oListener.Start()
        Dim oProxy As IWebProxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:8766")
        Try
            Dim oService As Task = Task.Run(Sub() Answer(oListener, dSubmits))
            Using oForm As New telveLio.frmUtils
                ' Each run waits 10 s for its first job, so the three run side by side.
                Dim dRuns As New Dictionary(Of String, Task(Of Object))
                For Each sCompany As String In dBatches.Keys
                    Dim sName As String = sCompany
                    dRuns(sName) = Task.Run(Function() CallPrivate(oForm, "GenerateMiniOrthos", sName, "J", dRoots(sName)))
                Next
                For Each sCompany As String In dBatches.Keys
                    Assert.False(dRuns(sCompany).Result)
                Next
            End Using
            ' Points 1 and 6 of a batch; the first point of a new batch; nothing after a failed status.
            Assert.Equal({"81.000", "86.000"}, dSubmits("fifth"))
            Assert.Equal({"81.000", "83.000"}, dSubmits("restart"))
            Assert.Equal({"81.000"}, dSubmits("failed"))
            Assert.Single(Directory.GetFiles(dRoots("fifth"), "*.png", SearchOption.AllDirectories))
            Assert.Empty(Directory.GetFiles(dRoots("failed"), "*.png", SearchOption.AllDirectories))
        Finally
            WebRequest.DefaultWebProxy = oProxy
            oListener.Stop()
        End Try
    End Sub
End Class
