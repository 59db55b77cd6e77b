' The window's Azure links against the local emulator (azurite, blob endpoint 127.0.0.1:10000),
' each test in containers of its own.
Public Class AzureTests
    ''' <summary>A DaldaRix folder pointing at the emulator; fails at once when it isn't listening.</summary>
    Private Shared Function EmulatorClient(sInstructRoot As String) As CloudBlobClient
        Try
            Call New Net.Sockets.TcpClient("127.0.0.1", 10000).Close()
        Catch ex As Net.Sockets.SocketException
            Throw New Exception("The Azure storage emulator is not running: start azurite-blob on 127.0.0.1:10000", ex)
        End Try
        NewDaldarix("AZURESTORAGECONNECTION=UseDevelopmentStorage=true", "mxsynxroot=" & sInstructRoot)
        Return CloudStorageAccount.Parse("UseDevelopmentStorage=true").CreateCloudBlobClient()
    End Function

    Private Shared Sub PutBlob(oContainer As CloudBlobContainer, sName As String, sText As String)
        oContainer.CreateIfNotExists()
        oContainer.GetBlockBlobReference(sName).UploadText(sText)
    End Sub

    ' As LinkLabel22 runs it, with the company's case left in: container "<company>-pc" in lower
    ' case, then each subfolder checked; a blob of the same name and size gives no instruction.
    <Fact>
    Public Sub ValidateUploadInstructsOnlyMissingOrChangedFiles()
        Dim sMx As String = NewFolder(), sRoot As String = NewFolder()
        Dim oClient As CloudBlobClient = EmulatorClient(sMx)
        Dim sCompany As String = "Co" & Guid.NewGuid.ToString("N").Substring(0, 8).ToUpper
        Dim oContainer As CloudBlobContainer = oClient.GetContainerReference(sCompany.ToLower & "-pc")
        Directory.CreateDirectory(sRoot & "\A\sub")
        Directory.CreateDirectory(sRoot & "\B")
        File.WriteAllText(sRoot & "\A\same.bin", "12345")
        File.WriteAllText(sRoot & "\A\sub\changed.bin", "12345")
        File.WriteAllText(sRoot & "\B\missing.bin", "1")
        File.WriteAllText(sRoot & "\top.txt", "not in a subfolder")
        PutBlob(oContainer, "A/same.bin", "12345")
        PutBlob(oContainer, "A/sub/changed.bin", "1234")
        Try
            Dim oFrm As New telveLio.frmUtils()
            CallPrivate(oFrm, "CreateAzureContainer", sCompany & "-pc")
            CallPrivate(oFrm, "ValidateUpload", sCompany & "-pc", sRoot)
            Dim sInstructions As String() = Directory.GetFiles(sMx & "\AzureInstructions").Select(Function(s) File.ReadAllText(s)).OrderBy(Function(s) s).ToArray
            Assert.Equal(2, sInstructions.Length)
            Assert.Contains("""Folder"":""A/sub/changed.bin""", sInstructions(0))
            Assert.Contains("""Folder"":""B/missing.bin""", sInstructions(1))
            Assert.Contains("""Container"":""" & sCompany.ToLower & "-pc""", sInstructions(1))
            Assert.Contains("""Source"":""" & Path.Combine(sRoot, "B", "missing.bin").Replace("\", "\\") & """", sInstructions(1))
        Finally
            oContainer.DeleteIfExists()
        End Try
    End Sub

    ' As LinkLabel23 runs it: the container's folders under KStore, its TIFs downloaded, goTif.bat.
    <Fact>
    Public Sub DownloadTifsMirrorsFoldersAndScriptsTheTifs()
        Dim sKstore As String = NewFolder() & "\KStore"
        Dim oClient As CloudBlobClient = EmulatorClient(NewFolder())
        Dim sCompany As String = "Dl" & Guid.NewGuid.ToString("N").Substring(0, 8).ToUpper
        Dim oContainer As CloudBlobContainer = oClient.GetContainerReference(sCompany.ToLower)
        For Each sName As String In {"Site A/050cm/Scan_050cm.tif", "Site A/Scan.TIF", "B/ortho.tiff", "B/ortho.tif.aux.xml", "docs/readme.txt", "root.tif"}
            PutBlob(oContainer, sName, "data of " & sName)
        Next
        Try
            Call New telveLio.frmUtils().DownloadTifsFromAzure(sCompany, sKstore)
            Assert.Equal("data of Site A/050cm/Scan_050cm.tif", File.ReadAllText(sKstore & "\Site A\050cm\Scan_050cm.tif"))
            Assert.True(File.Exists(sKstore & "\Site A\Scan.TIF") And File.Exists(sKstore & "\B\ortho.tiff") And File.Exists(sKstore & "\root.tif"))
            Assert.False(File.Exists(sKstore & "\B\ortho.tif.aux.xml") Or File.Exists(sKstore & "\docs\readme.txt"))
            Assert.True(Directory.Exists(sKstore & "\docs"))
            Dim sScript As String() = File.ReadAllLines(sKstore & "\goTif.bat")
            Assert.Equal(5, sScript.Length)
            Assert.Contains(sScript, Function(s) s.Contains("gdal2tiles") And s.Contains("Scan_050cm.tif"""))
        Finally
            oContainer.DeleteIfExists()
        End Try
    End Sub

    ' A company with no container yet: an empty container is made, and a KStore folder that did
    ' not exist gets a script with the environment line alone.
    <Fact>
    Public Sub DownloadFromNewCompanyMakesContainerAndBareScript()
        Dim sKstore As String = NewFolder() & "\New"
        Dim oClient As CloudBlobClient = EmulatorClient(NewFolder())
        Dim sCompany As String = "Nw" & Guid.NewGuid.ToString("N").Substring(0, 8).ToUpper
        Try
            Call New telveLio.frmUtils().DownloadTifsFromAzure(sCompany, sKstore)
            Assert.True(oClient.GetContainerReference(sCompany.ToLower).Exists())
            Assert.Single(File.ReadAllLines(sKstore & "\goTif.bat"))
        Finally
            oClient.GetContainerReference(sCompany.ToLower).DeleteIfExists()
        End Try
    End Sub
End Class
