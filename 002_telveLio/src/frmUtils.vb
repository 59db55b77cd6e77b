' Gathers one-off processing tools run from link labels; most ask for their inputs with InputBox
' and stop when an answer is empty. One tool checks each subfolder of a local archive against the
' blobs of an Azure container and writes a JSON instruction file for each file that is missing or
' of another size; another mirrors a container's folders locally, downloads its TIFs and writes a
' gdal2tiles batch script. Others split, tile-merge and prune image folders, turn GPR spreadsheet
' exports into JFL records through an external converter, build JFL records from E57 header text,
' and add image sizes to annotation JSON. The ortho tool exports MX points from PostGIS, requests
' a small ortho for a sample of them from a web service, downloads each one and scripts their
' tiling. oMockContainer is the only shared field: BuildMockFolderStructure2 must set it before
' DownloadTIFsAndGenScript runs, and UpdateStatusMessage shows progress during long loops.
Imports fenveNia
Imports System.IO

Partial Public Class frmUtils
    Inherits Form


    ''' <summary>
    ''' Writes one upload instruction, a small JSON file named by the current tick count in the
    ''' AzureInstructions folder under the mxsynxroot setting, giving the local source, storage
    ''' account, lower-cased container, blob path and DelAfterUpload False; nothing is uploaded
    ''' here.
    ''' </summary>
    Private Sub CreateSimpleAzureUploadInstruction(ByVal sFileToUpload As String, ByVal sContainer As String, ByVal sTargetFolder As String)

        Dim sInstructRoot As String = pelritoUtils.GetConfigSetting("mxsynxroot") & "\AzureInstructions"
        IO.Directory.CreateDirectory(sInstructRoot)
        ' Ticks count 100-nanosecond steps, so two instructions written within the same tick would
        ' get the same name.
        Dim sInstructFile As String = sInstructRoot & "\" & DateTime.Now.Ticks.ToString & ".txt"
        ' A name already taken is replaced once, after a tenth-second pause moves the tick count
        ' on; the new name is not checked again.
        If IO.File.Exists(sInstructFile) Then
            'tyring to write too many files too quickly
            pelritoUtils.pauseForSecs(0.1)
            sInstructFile = sInstructRoot & "\" & DateTime.Now.Ticks.ToString & ".txt"

        End If

        ' e.g. sTargetFolder "A/b" and source C:\R\A\b\c.bin give the blob path "A/b/c.bin"; blob
        ' names use forward slashes.
        Dim sBlobLoc As String = sTargetFolder.Replace("\", "/") & "/" & IO.Path.GetFileName(sFileToUpload)

        Dim sJSON As String = "{" & Environment.NewLine

        ' Backslashes are doubled, e.g. C:\R\c.bin is written as C:\\R\\c.bin, the JSON escape for
        ' a backslash; the other values are passed without this step.
        sJSON &= pelritoUtils.mkJSONpair("Source", sFileToUpload.Replace("\", "\\")) & "," & Environment.NewLine

        sJSON &= pelritoUtils.mkJSONpair("StorageAccount", "examplestore001") & "," & Environment.NewLine
        ' Lower-cased as in GetAzureContainer, so the instruction names the same container that
        ' was checked.
        sJSON &= pelritoUtils.mkJSONpair("Container", sContainer.ToLower) & "," & Environment.NewLine

        sJSON &= pelritoUtils.mkJSONpair("Folder", sBlobLoc) & "," & Environment.NewLine
        ' The last pair has no trailing comma before the closing brace.
        sJSON &= pelritoUtils.mkJSONpair("DelAfterUpload", "False") & Environment.NewLine & "}"

        'add instructions
        pelritoUtils.WriteCompleteFile(sInstructFile, sJSON)

    End Sub


    ''' <summary>
    ''' Each immediate subfolder of the root is validated on its own, so each blob listing is
    ''' limited to that subfolder's prefix; files lying directly in the root are not checked.
    ''' </summary>
    Private Sub ValidateUpload(ByVal sContainerName As String, ByVal sUploadRootFolder As String)
        Dim sSubFolders() As String = IO.Directory.GetDirectories(sUploadRootFolder)

        For Each sSubFolder As String In sSubFolders

            UpdateStatusMessage("Validating " & sSubFolder)
            ValidatePotreeUpload(sContainerName, sSubFolder, sUploadRootFolder)

        Next
    End Sub

    ''' <summary>
    ''' The container name is the company lower-cased plus "-pc", e.g. "Test" gives "test-pc"; an
    ''' empty answer or Cancel at either prompt ends the handler.
    ''' </summary>
    Private Sub LinkLabel22_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel22.LinkClicked
        Dim sCompany As String = InputBox("Enter Company", "", "Jalratix")
        If sCompany = "" Then Exit Sub

        Dim sSource As String = InputBox("Archive Folder", "", "C:\TMXArchive\DaldaRix\my TMX Export\Syralin\Project_Skegness-Runs-1-30_TMX9318022201-001122 - 221021\Potree")
        If sSource = "" Then Exit Sub

        'create a folder on azure
        CreateAzureContainer(sCompany.ToLower & "-pc")
        ValidateUpload(sCompany.ToLower & "-pc", sSource)


        UpdateStatusMessage("Ready")


    End Sub
    ''' <summary>The blob container of the storage account AZURESTORAGECONNECTION names; container names are lower case.</summary>
    Private Function GetAzureContainer(ByVal sContainer As String) As Microsoft.WindowsAzure.Storage.Blob.CloudBlobContainer
        ' The connection string is parsed and a new client made on every call; container names are
        ' lower-cased because Azure requires lower-case container names.
        Return Microsoft.WindowsAzure.Storage.CloudStorageAccount.Parse(pelritoUtils.GetConfigSetting("AZURESTORAGECONNECTION")).CreateCloudBlobClient.GetContainerReference(sContainer.ToLower)
    End Function
    Private Sub CreateAzureContainer(ByVal sContainer As String)
        GetAzureContainer(sContainer).CreateIfNotExists()
    End Sub

    ''' <summary>
    ''' Blobs are named by their path under the upload root with forward slashes, e.g. root\A\b\c.bin
    ''' is A/b/c.bin; a file with no blob of that name, or with one of another size, gets an upload
    ''' instruction.
    ''' </summary>
    Private Sub ValidatePotreeUpload(ByVal sContainer As String, ByVal sFolder As String, ByVal sUploadRootFolder As String)
        Dim oContainer As Microsoft.WindowsAzure.Storage.Blob.CloudBlobContainer = GetAzureContainer(sContainer)
        ' The prefix is the subfolder's path under the root, e.g. root C:\R and folder C:\R\A\B
        ' give "A/B/", so only blobs under that virtual folder are listed.
        Dim sPrefix As String = sFolder.Substring(sUploadRootFolder.Length).Trim("\"c, "/"c).Replace("\", "/") & "/"
        Dim dBlobSizes As New Dictionary(Of String, Long)
        ' The flat listing (second argument True) returns blobs from every nested virtual folder
        ' as blobs rather than directory entries, which the CloudBlob loop variable relies on.
        For Each oBlob As Microsoft.WindowsAzure.Storage.Blob.CloudBlob In oContainer.ListBlobs(sPrefix, True)
            dBlobSizes(oBlob.Name) = oBlob.Properties.Length
        Next

        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, "*", SearchOption.AllDirectories)
        For idx As Integer = 0 To sFiles.Length - 1
            UpdateStatusMessage("Validating " & (idx + 1) & " of " & sFiles.Length & " in " & sFolder)
            ' Same relative path as the prefix but down to the file, e.g. C:\R\A\B\c.bin gives
            ' "A/B/c.bin", the key looked up in dBlobSizes.
            Dim sBlobName As String = sFiles(idx).Substring(sUploadRootFolder.Length).TrimStart("\"c, "/"c).Replace("\", "/")
            ' Only existence and byte length are compared, so a changed file of the same size is
            ' not queued again.
            If Not dBlobSizes.ContainsKey(sBlobName) OrElse dBlobSizes(sBlobName) <> pelritoUtils.GetFileLength(sFiles(idx)) Then
                ' The part before the last slash is the blob folder, e.g. "A/B"; the file lies
                ' under sFolder, so its name holds at least one slash, and
                ' CreateSimpleAzureUploadInstruction adds the file name back.
                CreateSimpleAzureUploadInstruction(sFiles(idx), sContainer, sBlobName.Substring(0, sBlobName.LastIndexOf("/")))
            End If
        Next
    End Sub

    ' The container BuildMockFolderStructure2 mirrors, for DownloadTIFsAndGenScript to download from.
    Private oMockContainer As Microsoft.WindowsAzure.Storage.Blob.CloudBlobContainer

    ''' <summary>
    ''' Makes under the KStore folder a folder for each folder of the container's blobs, e.g. blob
    ''' A/b/c.tif gives KStore\A\b.
    ''' </summary>
    Private Sub BuildMockFolderStructure2(ByVal sContainer As String, ByVal sKstoreFolder As String)
        IO.Directory.CreateDirectory(sKstoreFolder)
        ' Stored in the shared field that DownloadTIFsAndGenScript reads, so this method has to
        ' run first.
        oMockContainer = GetAzureContainer(sContainer)
        For Each oBlob As Microsoft.WindowsAzure.Storage.Blob.CloudBlob In oMockContainer.ListBlobs(Nothing, True)
            ' Blobs at the container root have no slash and need no folder; e.g. blob A/b/c.tif
            ' makes KStore\A\b.
            If oBlob.Name.Contains("/") Then IO.Directory.CreateDirectory(sKstoreFolder & "\" & oBlob.Name.Substring(0, oBlob.Name.LastIndexOf("/")).Replace("/", "\"))
        Next
    End Sub

    ''' <summary>
    ''' Downloads every .tif/.tiff blob of the mirrored container to the same path under the KStore
    ''' folder, then writes KStore\goTif.bat for the TIFs there.
    ''' </summary>
    Private Sub DownloadTIFsAndGenScript(ByVal sKstoreFolder As String)
        ' ".tif" also matches ".tiff", because DownloadBlobs tests the extension with StartsWith.
        DownloadBlobs(oMockContainer, ".tif", sKstoreFolder)
        ' The script covers every TIF under the KStore folder, including any that were there
        ' before this download.
        GenerateTifToWMSScript(sKstoreFolder, sKstoreFolder & "\goTif.bat", True)
    End Sub

    ''' <summary>
    ''' Downloads every blob of the container whose extension starts with sExtension (".tif" takes
    ''' .tiff too) to the same path under the folder, e.g. blob A/b/c.jpg to Folder\A\b\c.jpg.
    ''' </summary>
    Private Sub DownloadBlobs(ByVal oContainer As Microsoft.WindowsAzure.Storage.Blob.CloudBlobContainer, ByVal sExtension As String, ByVal sFolder As String)
        For Each oBlob As Microsoft.WindowsAzure.Storage.Blob.CloudBlob In oContainer.ListBlobs(Nothing, True)
            ' The blob's extension is lower-cased, so sExtension must be passed in lower case;
            ' "A/b.TIF" matches ".tif".
            If IO.Path.GetExtension(oBlob.Name).ToLower.StartsWith(sExtension) Then
                UpdateStatusMessage("Downloading " & oBlob.Name)
                Dim sFile As String = sFolder & "\" & oBlob.Name.Replace("/", "\")
                ' Makes the parent folder even when BuildMockFolderStructure2 did not, e.g. for a
                ' container other than the mirrored one.
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sFile))
                ' FileMode.Create overwrites any local file already at that path.
                oBlob.DownloadToFile(sFile, FileMode.Create)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The order matters: BuildMockFolderStructure2 sets oMockContainer, which
    ''' DownloadTIFsAndGenScript reads. A container that did not exist is created empty, so nothing
    ''' is downloaded and the script lists only TIFs already on disk.
    ''' </summary>
    Public Sub DownloadTifsFromAzure(ByVal sContainer As String, ByVal sKstoreFolder As String)

        CreateAzureContainer(sContainer.ToLower)
        BuildMockFolderStructure2(sContainer, sKstoreFolder)

        DownloadTIFsAndGenScript(sKstoreFolder)


    End Sub
    Private Sub LinkLabel23_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel23.LinkClicked
        Dim sCompany As String = InputBox("Enter Company", "", "DalteLin")
        If sCompany = "" Then Exit Sub
        Dim sKstoreFolder As String = InputBox("Enter KStore Folder ", "", "Z:\Kstore\DalteLin-WMS")
        If sKstoreFolder = "" Then Exit Sub

        DownloadTifsFromAzure(sCompany, sKstoreFolder)

        UpdateStatusMessage("Ready")

    End Sub
    ''' <summary>
    ''' Moves each TIF in the folder (top level only) whose name ends in "cm" into a subfolder named
    ''' by the last five characters, e.g. "Scan1_050cm.tif" goes to Folder\050cm; other files stay
    ''' put.
    ''' </summary>
    Private Sub SplitIntoDepthFolders(ByVal sFolder As String)
        ' The pattern takes both .tif and .tiff; Directory.GetFiles matches it without regard to
        ' case on Windows.
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, "*.TIF*")
        For Each sFile As String In sFiles
            Dim sNAme As String = IO.Path.GetFileNameWithoutExtension(sFile)
            Dim sBaseFOlder As String = IO.Path.GetDirectoryName(sFile)
            If sNAme.ToLower.EndsWith("cm") Then
                ' The depth text is always the last five characters, e.g. "050cm"; a depth written
                ' with more or fewer characters is cut to five.
                Dim sDepth As String = sNAme.Substring(sNAme.Length - 5)
                Dim sSubFolder As String = sBaseFOlder & "\" & sDepth
                IO.Directory.CreateDirectory(sSubFolder)
                pelritoUtils.MoveFile(sFile, sSubFolder)
            End If
        Next
    End Sub
    Private Sub LinkLabel24_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel24.LinkClicked
        Dim sFolder As String = InputBox("Enter Tif Folder", "", "D:\Processing\My TMX Export\FenmeDor\GPR_M5-J27-28-Willand-NBSB-MP-229-2354-RS_140\GPR")
        If sFolder = "" Then Exit Sub
        SplitIntoDepthFolders(sFolder)
        MessageBox.Show("done")
    End Sub

    ''' <summary>
    ''' The script opens the OSGeo4W environment, then has a gdal2tiles line per TIF (with
    ''' bAllfolders, the TIFs of every subfolder too).
    ''' </summary>
    Private Sub GenerateTifToWMSScript(ByVal sFolder As String, ByVal sScript As String, ByVal bAllfolders As Boolean)
        ' The first line sets up the OSGeo4W environment so the gdal2tiles calls after it resolve;
        ' each TIF then adds one line through AppendToStandardConversionScriptV2.
        pelritoUtils.WriteCompleteFile(sScript, "call ""C:\Program Files\QGIS 3.28.8\bin\o4w_env.bat""" & Environment.NewLine)
        ' Any case of .tif or .tiff, but not side files such as x.tif.aux.xml.
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, "*", If(bAllfolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
        For Each sFile As String In sFiles
            ' With bAllfolders the full path is passed, so each TIF gets its own tiles folder
            ' beside it.
            If IO.Path.GetExtension(sFile).ToLower.StartsWith(".tif") Then AppendToStandardConversionScriptV2(sScript, sFile, bAllfolders)
        Next
    End Sub

    ''' <summary>
    ''' Also handles LinkLabel9; writes goTif.bat in the chosen folder for its TIFs and those of all
    ''' subfolders, without running it.
    ''' </summary>
    Private Sub LinkLabel25_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel25.LinkClicked, LinkLabel9.LinkClicked
        Dim sFolder As String = InputBox("Enter Tif Folder", "", "D:\Processing\My TMX Export\FenmeDor\GPR_M5-J27-28-Willand-NBSB-MP-229-2354-RS_140\GPR")
        If sFolder = "" Then Exit Sub
        GenerateTifToWMSScript(sFolder, sFolder & "\goTif.bat", True)
        MessageBox.Show("done")
    End Sub

    Private Sub LinkLabel26_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel26.LinkClicked, LinkLabel14.LinkClicked
        Dim sApp As String = "C:\ProgramData\Microsoft\Windows\Start Menu\Programs\QGIS 3.8\OSGeo4W Shell.lnk"
        ' A setting OSGEO4WSHELL names another shell to start, e.g. stubs/OSGeo4WShell.sh on Linux.
        If pelritoUtils.GetConfigSetting("OSGEO4WSHELL") <> "" Then sApp = pelritoUtils.GetConfigSetting("OSGEO4WSHELL")
        pelritoUtils.StartNewApp(sApp, "", True, False, False)

    End Sub
    ''' <summary>
    ''' Brings the PNG tiles of every tile folder in sFolder into sMergedFolder at the same z\x\y
    ''' path; where a tile is already there the new one is drawn over it, so neither is lost.
    ''' </summary>
    Private Sub MergeTileFolders(ByVal sFolder As String, ByVal sMergedFolder As String)
        For Each sTileFolder As String In IO.Directory.GetDirectories(sFolder)
            ' The merged folder lies inside sFolder (see MergeTileSubFolders) and is skipped so it
            ' is not merged into itself.
            If IO.Path.GetFileName(sTileFolder) = IO.Path.GetFileName(sMergedFolder) Then Continue For
            For Each sTile As String In IO.Directory.GetFiles(sTileFolder, "*.png", SearchOption.AllDirectories)
                ' Keeps the z\x\y path, e.g. tile folder D:\S\a and tile D:\S\a\15\100\200.png
                ' give sMergedFolder\15\100\200.png.
                Dim sTarget As String = sMergedFolder & sTile.Substring(sTileFolder.Length)
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sTarget))
                If Not IO.File.Exists(sTarget) Then
                    ' The first tile to reach a path is copied as it is.
                    IO.File.Copy(sTile, sTarget)
                Else
                    ' Read and written through streams, so the file is not held open while it is rewritten.
                    Using bmMerged As New Bitmap(Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(sTarget))))
                        Using bmTile As Image = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(sTile)))
                            Using g As Graphics = Graphics.FromImage(bmMerged)
                                ' The new tile is scaled to the merged tile's size; its
                                ' transparent pixels let the earlier content show through.
                                g.DrawImage(bmTile, 0, 0, bmMerged.Width, bmMerged.Height)
                            End Using
                        End Using
                        ' IO.File.Create truncates the target, and the stream is closed before the
                        ' next tile is read.
                        Using oOut As IO.FileStream = IO.File.Create(sTarget)
                            bmMerged.Save(oOut, System.Drawing.Imaging.ImageFormat.Png)
                        End Using
                    End Using
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Each subfolder S of the root is merged into S\&lt;name of S&gt;, e.g. Root\Scan1 into
    ''' Root\Scan1\Scan1; the other folders under S are the tile sources.
    ''' </summary>
    Private Sub MergeTileSubFolders(ByVal sRootFolder As String)
        Dim sSubFolders() As String = IO.Directory.GetDirectories(sRootFolder)
        For Each sSubFolder As String In sSubFolders
            Dim sImageSubFolder As String = sSubFolder & "\" & IO.Path.GetFileName(sSubFolder)
            MergeTileFolders(sSubFolder, sImageSubFolder)
        Next
    End Sub
    Private Sub LinkLabel27_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel27.LinkClicked, LinkLabel7.LinkClicked
        Dim sFolder As String = InputBox("Enter Folder", "", "D:\Processing\My TMX Export\FenmeDor\GPR_M5-J27-28-Willand-NBSB-MP-229-2354-RS_140\GPR")
        If sFolder = "" Then Exit Sub
        MergeTileSubFolders(sFolder)
        MessageBox.Show("done")

    End Sub
    ''' <summary>
    ''' Deletes every PNG under sRoot, at any depth, that is smaller than 352 bytes; size is the
    ''' only test and the content is not read.
    ''' </summary>
    Private Sub RemoveAllBlankPNGS(ByVal sRoot As String)

        Dim sFiles() As String = IO.Directory.GetFiles(sRoot, "*.PNG", SearchOption.AllDirectories)
        For Each sFile As String In sFiles
            'check length
            If pelritoUtils.GetFileLength(sFile) < 352 Then
                pelritoUtils.DeleteFile(sFile)
            End If
        Next
    End Sub
    Private Sub LinkLabel28_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel28.LinkClicked
        Dim sFolder As String = InputBox("Enter Root Folder", "", "D:\Processing\My TMX Export\FenmeDor\GPR_M5-J27-28-Willand-NBSB-MP-229-2354-RS_140\GPR")
        If sFolder = "" Then Exit Sub
        RemoveAllBlankPNGS(sFolder)
        MessageBox.Show("done")

    End Sub

    ''' <summary>
    ''' Runs the converter with one quoted argument "XLS2CSV|&lt;path&gt;" and expects it to write
    ''' &lt;spreadsheet folder&gt;\CSVs\&lt;name&gt;.TXT.
    ''' </summary>
    Private Function ConvertXLStoCSV(sXLS As String) As Boolean
        ' Path.Combine gives the converter its own folder as its base under Mono too, where it finds its libraries.
        Dim sCSV2XLSAppPath As String = IO.Path.Combine(pelritoUtils.getAppPath, "CSV2XLS", "pelritoJFLtoXLSXContainer.exe")
        Dim sWrapper As String = """XLS2CSV|" & sXLS & """"
        Dim sCSVout As String = IO.Path.GetDirectoryName(sXLS) & "\CSVs\" & IO.Path.GetFileNameWithoutExtension(sXLS) & ".TXT"
        ' Deleted first so a file left by an earlier run cannot count as this run's output.
        pelritoUtils.DeleteFile(sCSVout)
        pelritoUtils.StartNewApp(sCSV2XLSAppPath, sWrapper, True, True, False)
        ' Success is judged only by whether the output file exists once StartNewApp returns.
        If Not IO.File.Exists(sCSVout) Then Return False
        Return True

    End Function
    ''' <summary>
    ''' Returns how many files matching sWild in the folder (not its subfolders) converted; 0 when
    ''' none match or all fail.
    ''' </summary>
    Private Function ConvertAllXLStoCSV(ByVal sFolder As String, ByVal sWild As String) As Integer
        Dim iCount As Integer
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, sWild)
        For Each sFile As String In sFiles
            If ConvertXLStoCSV(sFile) Then iCount += 1
        Next
        Return iCount
    End Function

    ''' <summary>
    ''' Maps export header names to JFL field names after removing ": Depth [m]", e.g. "Layer 2:
    ''' Depth [m]" becomes "Layer 2"; unmatched names are kept, trimmed.
    ''' </summary>
    Private Function FixGPRFieldName(sHeaderField As String) As String
        sHeaderField = sHeaderField.Replace(": Depth [m]", "")
        sHeaderField = sHeaderField.Trim
        Select Case sHeaderField

            Case "X [m]"
                Return "Chn"
            Case "Altitude [m]"
                Return "GPSAltitude"
            Case "Latitude"
                Return "GPSLatitude"
            Case "Longitude"
                Return "GPSLongitude"
            Case Else
                Return sHeaderField.Trim
        End Select

    End Function
    ''' <summary>
    ''' Turns degrees, minutes and seconds with a hemisphere letter into decimal degrees, e.g. "51°
    ''' 30' 36'' N" gives 51 + 30/60 + 36/3600 = 51.51, and "0° 6' 0'' W" gives -0.1.
    ''' </summary>
    Private Function DMStoDecimal(sDMS As String) As Double
        Dim bIsNegative As Boolean = False
        If sDMS.EndsWith("S") Then
            bIsNegative = True
        End If
        If sDMS.EndsWith("W") Then
            bIsNegative = True
        End If

        ' The last character is always dropped as the hemisphere letter, whether or not it is one.
        sDMS = sDMS.Substring(0, sDMS.Length - 1).Trim


        Dim i1 As Integer = sDMS.IndexOf("°")
        Dim i2 As Integer = sDMS.IndexOf("'")

        ' Text lacking either the degree sign or a minute mark gives 0 rather than an error.
        If i1 < 0 Then Return 0
        If i2 < 0 Then Return 0

        Dim sDegs As String = sDMS.Substring(0, i1).Trim
        Dim sMins As String = sDMS.Substring(i1 + 1, i2 - i1 - 1).Trim
        ' Seconds marked with two apostrophes lose them here before parsing.
        Dim sSecs As String = sDMS.Substring(i2 + 1).Replace("'", "").Trim


        Dim d As Double = pelritoUtils.ToDouble(sDegs) + (pelritoUtils.ToDouble(sMins) / 60) + (pelritoUtils.ToDouble(sSecs) / 3600)

        If bIsNegative Then
            d *= -1
        End If


        Return d

    End Function
    ''' <summary>
    ''' Converts one tab-separated export to JFL: the first line is the header, and each later line
    ''' with both latitude and longitude becomes one JSON record holding every column plus a
    ''' geometry. Always returns True; a read or write error throws.
    ''' </summary>
    Private Function ConvertGPRTXTtoJFL(sCompany As String, sTXT As String, sJFL As String, sProject As String) As Boolean
        Dim sTxtContents() As String = IO.File.ReadAllLines(sTXT)

        Dim sHeader As String = ""
        Dim sHeaderFields() As String = Nothing
        Dim oJFL As New JFLtoASCII

        Dim sScan As String = IO.Path.GetFileNameWithoutExtension(sTXT)

        Dim sJOBname As String = sProject
        ' The sequence starts at 1000 and grows only for written records, e.g. project P and
        ' Scan1_Layer.TXT give GPR-P_Scan1_Layer_1000, then _1001.
        Dim isequence As Integer = 1000

        Dim sJFLheader As String = pelritoUtils.mkExtendedJobHeader(sJOBname, "GPR Profile", "GPRProfiler", "", "", "", "")
        sJFLheader = pelritoUtils.ReplaceJSONfield("Company", sCompany, sJFLheader)

        ' The Finally below closes the writer even when a line fails.
        Dim sw As New StreamWriter(sJFL)
        Try
            sw.WriteLine(sJFLheader)

            For Each sLine As String In sTxtContents
                Dim sLat As String = ""
                Dim sLong As String = ""
                Dim sAlt As String = ""
                Dim sFOID As String = "1"


                ' An empty first line leaves sHeader empty, so the next line becomes the header
                ' instead.
                If sHeader = "" Then
                    sHeader = sLine
                    sHeaderFields = sHeader.Split(vbTab)
                Else
                    Dim sJFLline As String = ""
                    For idx As Integer = 0 To sHeaderFields.Length - 1
                        Dim shead As String = sHeaderFields(idx)
                        ' Values are taken by column position, matching the header field of the
                        ' same index.
                        Dim sValue As String = pelritoUtils.getCSVField(idx, sLine, vbTab)
                        Dim sJFLfield As String = FixGPRFieldName(shead)
                        If sJFLfield = "GPSLatitude" And sValue <> "" Then
                            ' Written with nine decimals and used both as the field value and for
                            ' the geometry below.
                            sLat = DMStoDecimal(sValue).ToString("0.000000000")
                            sValue = sLat
                        End If
                        If sJFLfield = "GPSLongitude" And sValue <> "" Then
                            sLong = DMStoDecimal(sValue).ToString("0.000000000")
                            sValue = sLong
                        End If
                        If sJFLfield = "GPSAltitude" Then
                            sAlt = sValue
                        End If


                        sJFLline &= pelritoUtils.mkJSONpair(sJFLfield, sValue) & ","


                    Next
                    ' Rows lacking either coordinate, e.g. with blank GPS columns, are skipped and
                    ' use no sequence number.
                    If sLat <> "" And sLong <> "" Then
                        ' Longitude is X and latitude Y; quickLatLngtoEN gives the
                        ' easting/northing point whose WKT is stored.
                        Dim dPT As New pelritoMaths.dPT3d(pelritoUtils.ToDouble(sLong), pelritoUtils.ToDouble(sLat), pelritoUtils.ToDouble(sAlt))
                        Dim dest As pelritoMaths.dPT3d = oJFL.quickLatLngtoEN(dPT)
                        Dim sWKT As String = dest.asWKT

                        Dim sSeq As String = isequence.ToString()

                        sFOID = "GPR-" & sProject & "_" & sScan & "_" & sSeq

                        Dim sJSON As String = "{"
                        sJSON &= pelritoUtils.mkJSONpair("_FOID", sFOID) & ","
                        sJSON &= pelritoUtils.mkJSONpair("_CLASS", "GPR") & ","
                        sJSON &= pelritoUtils.mkJSONpair("_GEOM", sWKT) & ","
                        sJSON &= pelritoUtils.mkJSONpair("SCAN", sScan) & ","
                        ' The trailing comma left by the field loop is trimmed; each record line
                        ' ends in "}," as a list item.
                        sJSON &= sJFLline.Trim(",") & "},"
                        sw.WriteLine(sJSON)
                        isequence += 1
                    End If


                End If

            Next
        Finally
            sw.Close()
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Writes one JFL per .TXT in the folder, with the same base name, into sJFLFolder (created if
    ''' needed); returns the count written.
    ''' </summary>
    Private Function ConvertGPRScanTXTtoJFL(ByVal sTXTFolder As String, ByVal sJFLFolder As String, sProject As String, sCompany As String) As Integer
        Dim iCount As Integer = 0
        Dim sFiles() As String = IO.Directory.GetFiles(sTXTFolder, "*.TXT")
        IO.Directory.CreateDirectory(sJFLFolder)
        For Each sTxt As String In sFiles

            Dim sJFL As String = sJFLFolder & "\" & IO.Path.GetFileNameWithoutExtension(sTxt) & ".JFL"
            If ConvertGPRTXTtoJFL(sCompany, sTxt, sJFL, sProject) Then iCount += 1

        Next
        Return iCount
    End Function
    ''' <summary>
    ''' Runs the GPR chain: spreadsheets to TXT through the external converter, then TXT to JFL;
    ''' every prompt must be answered.
    ''' </summary>
    Private Sub LinkLabel29_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel29.LinkClicked
        'first job is to convert XLSX TO CSV
        Dim sFolder As String = InputBox("Enter XLS Folder", "", "D:\Processing\My TMX Export\FenmeDor\GPR_M5-J27-28-Willand-NBSB-MP-229-2354-RS_140\GPR-XLS")
        If sFolder = "" Then Exit Sub

        Dim sCompany As String = InputBox("Company", "", "FenmeDor")
        If sCompany = "" Then Exit Sub

        Dim sWild As String = InputBox("Enter Matching Wildcard", "", "Scan*_Layer.xlsx")
        If sWild = "" Then Exit Sub

        Dim sJFLFolder As String = InputBox("Enter Target JFL Folder", "", "D:\Processing\My TMX Export\FenmeDor\GPR_M5-J27-28-Willand-NBSB-MP-229-2354-RS_140\Asset")
        If sJFLFolder = "" Then Exit Sub


        'next job is to generate CSV files
        Dim sProject As String = pelritoUtils.GetFolderLevel(1, sJFLFolder)
        sProject = InputBox("Enter Scheme Project Name", "", sProject)
        If sProject = "" Then Exit Sub

        Dim icsv As Integer = ConvertAllXLStoCSV(sFolder, sWild)
        ' No JFL conversion is tried unless at least one spreadsheet converted.
        If icsv = 0 Then
            MessageBox.Show("Nothing Done")
            Exit Sub
        End If
        ' Reads the CSVs subfolder that ConvertXLStoCSV writes to; any other .TXT there is
        ' converted too.
        Dim ijfl As Integer = ConvertGPRScanTXTtoJFL(sFolder & "\CSVs", sJFLFolder, sProject, sCompany)
        MessageBox.Show("done" & ijfl)

    End Sub


#Region "Generic Utilities"
    ''' <summary>
    ''' Returns the text of the first element after pStart whose opening tag contains sFind, e.g.
    ''' &lt;x type="Float"&gt;12.5&lt;/x&gt; with "&lt;x type" gives "12.5"; returns "" when the
    ''' tag, its "&gt;" or the following "&lt;" is not found.
    ''' </summary>
    Private Function GetNextXMLValue(sContents As String, pStart As Integer, sFind As String) As String
        ' The search starts after pStart, so a pStart of -1 (the caller's tag not found) searches
        ' from the beginning.
        Dim p1 As Integer = sContents.IndexOf(sFind, pStart + 1)

        If p1 < 0 Then Return ""

        Dim p2 As Integer = sContents.IndexOf(">", p1 + 1)
        If p2 < 0 Then Return ""

        p2 += 1


        Dim p3 As Integer = sContents.IndexOf("<", p2 + 1)
        If p3 < 0 Then Return ""


        Return sContents.Substring(p2, p3 - p2)



    End Function
    Private Sub UpdateStatusMessage(ByVal sMessage As String)
        lblStatus.Text = sMessage
        ' Refresh repaints at once, so the message shows while a long job holds the window.
        lblStatus.Refresh()
    End Sub
#End Region


#Region "Build E57 JFL"

    ''' <summary>
    ''' Reads an E57 header text file: the first x, y and z values after "&lt;translation" are the
    ''' position, and the w, x, y, z after "&lt;rotation" the quaternion. Returns the file name
    ''' without extension as the cloud ID.
    ''' </summary>
    Private Function ExtractE57Data(sFile As String, ByRef dPt As pelritoMaths.dPT3d, ByRef dRotDegs As Double) As String
        Dim sContents As String = IO.File.ReadAllText(sFile)
        Dim p1 As Integer = sContents.IndexOf("<translation")
        Dim sX As String = GetNextXMLValue(sContents, p1, "<x type")
        dPt.X = pelritoUtils.ToDouble(sX)
        Dim sy As String = GetNextXMLValue(sContents, p1, "<y type")
        dPt.Y = pelritoUtils.ToDouble(sy)
        Dim sZ As String = GetNextXMLValue(sContents, p1, "<z type")
        dPt.Z = pelritoUtils.ToDouble(sZ)

        p1 = sContents.IndexOf("<rotation")
        Dim dw As Double = pelritoUtils.ToDouble(GetNextXMLValue(sContents, p1, "<w type"))
        Dim dx As Double = pelritoUtils.ToDouble(GetNextXMLValue(sContents, p1, "<x type"))
        Dim dY As Double = pelritoUtils.ToDouble(GetNextXMLValue(sContents, p1, "<y type"))
        Dim dZ As Double = pelritoUtils.ToDouble(GetNextXMLValue(sContents, p1, "<z type"))
        ' Heading is 90 plus the yaw, atan2(2(wz+xy), w²+x²−y²−z²), of the rotation quaternion
        ' (the turn about the vertical axis), so it ranges −90 to 270; e.g. the identity
        ' quaternion w=1, x=y=z=0 gives atan2(0,1)=0 and a heading of 90.
        Dim dYaw As Double = Math.Atan2(2 * (dw * dZ + dx * dY), (dw * dw + dx * dx - dY * dY - dZ * dZ))
        dRotDegs = 90 + pelritoMaths.asDegs(dYaw)

        Return IO.Path.GetFileNameWithoutExtension(sFile)




    End Function

    ''' <summary>
    ''' Writes the job header, then one MX record per .TXT in the folder, with position and heading
    ''' from ExtractE57Data.
    ''' </summary>
    Private Sub BuildE57JFL(sCompany As String, sFolder As String, sJFL As String)
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, "*.TXT")

        Dim sJOBnum As String = pelritoUtils.GetFolderLevel(1, sFolder)

        Dim sHeader As String = pelritoUtils.mkExtendedJobHeader(sJOBnum, "Scanner Upload", "Loader", "", "", sJOBnum, sCompany)
        Dim sw As New StreamWriter(sJFL)
        sw.WriteLine(sHeader)
        For Each sTXT As String In sFiles


            Dim dPt As New pelritoMaths.dPT3d
            Dim dRot As Double = 0

            Dim sCloudID As String = ExtractE57Data(sTXT, dPt, dRot)
            ' ExtractE57Data returns the file name, so this skips only a file whose base name is
            ' empty.
            If sCloudID = "" Then Continue For


            ' Spaces are removed for the feature ID, e.g. "Scan 01" gives "Scan01"; CloudID keeps
            ' them.
            Dim sFOID As String = sCloudID.Replace(" ", "")
            Dim sClass As String = "MX"

            Dim sWKT As String = dPt.asWKT

            ' e.g. job J and cloud "Scan 01" give "J/cube/Scan 01".
            Dim sPanoBatch As String = sJOBnum & "/cube/" & sCloudID


            Dim sJSON As String = "{"

            sJSON &= pelritoUtils.mkJSONpair("_FOID", sFOID) & ","
            sJSON &= pelritoUtils.mkJSONpair("_CLASS", sClass) & ","
            sJSON &= pelritoUtils.mkJSONpair("_GEOM", sWKT) & ","
            ' The time the JFL is built, not the time of the scan.
            sJSON &= pelritoUtils.mkJSONpair("DateStamp", pelritoUtils.StandardDate(DateTime.Now, True)) & ","
            ' Roll, pitch and Alt are fixed at 0; only the heading comes from the scan.
            sJSON &= pelritoUtils.mkJSONpair("roll", "0") & ","
            sJSON &= pelritoUtils.mkJSONpair("pitch", "0") & ","
            sJSON &= pelritoUtils.mkJSONpair("heading", dRot.ToString("0.000")) & ","
            sJSON &= pelritoUtils.mkJSONpair("Alt", "0") & ","
            sJSON &= pelritoUtils.mkJSONpair("Z", dPt.Z.ToString("0.000")) & ","
            sJSON &= pelritoUtils.mkJSONpair("CloudID", sCloudID) & ","
            sJSON &= pelritoUtils.mkJSONpair("PanoBatch", sPanoBatch) & ","
            sJSON &= pelritoUtils.mkJSONpair("PanoNum", "1")

            sJSON &= "},"

            sw.WriteLine(sJSON)
        Next
        sw.Close()
    End Sub

    Private Sub LinkLabel30_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel30.LinkClicked

        Dim sCompany As String = InputBox("Enter Company", "", "DemoClouds")
        If sCompany = "" Then Exit Sub
        Dim sSelectedE57Folder As String = InputBox("E57 Folder", "", "C:\DaldaRix\my TMX Export\DemoClouds\NortonChurch\lasers")
        If sSelectedE57Folder = "" Then Exit Sub
        ' Written into the E57 folder itself; its .JFL extension keeps it out of BuildE57JFL's
        ' *.TXT search.
        Dim sJFL As String = sSelectedE57Folder & "\E57.JFL"
        BuildE57JFL(sCompany, sSelectedE57Folder, sJFL)

        UpdateStatusMessage("Ready")

    End Sub


#End Region

#Region "Update Image Sizes"
    ''' <summary>
    ''' Adds company, imageWidth and imageHeight to an annotation JSON, taking the size from the
    ''' matching JPG, and writes the result under Project3new; a file that already holds imageWidth
    ''' is left alone.
    ''' </summary>
    Private Sub ValidAnnotationJson(sFile As String)
        Dim sContents As String = IO.File.ReadAllText(sFile)
        If sContents.Contains("imageWidth") Then Exit Sub
        ' e.g. ...\Project3\JSON\a.json pairs with ...\Project3\a.jpg.
        Dim sImage As String = sFile.Replace("\JSON\", "\").Replace(".json", ".jpg")
        If Not IO.File.Exists(sImage) Then
            MessageBox.Show("missing JPG")
            Exit Sub
        End If

        Dim bmm As Bitmap
        ' Read through a stream: Mono's Bitmap does not map backslash paths.
        bmm = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(sImage)))
        Dim iWidth As Integer = bmm.Width
        Dim iHeight As Integer = bmm.Height
        bmm.Dispose()

        ' A path without \Project3\ is unchanged by the replace, so the output then overwrites the
        ' input file.
        Dim sOutFile As String = sFile.Replace("\Project3\", "\Project3new\")

        Dim sNewFields As String = ",""company"":""fenmedor-mx"",""imageWidth"":" & iWidth & ",""imageHeight"":" & iHeight

        ' The new fields go before the last brace, e.g. {"a":1} becomes
        ' {"a":1,"company":"fenmedor-mx","imageWidth":640,"imageHeight":480}.
        Dim pPos As Integer = sContents.LastIndexOf("}")
        If pPos = -1 Then
            MessageBox.Show("Bad JSON")
            Exit Sub
        End If

        sContents = sContents.Substring(0, pPos) & sNewFields & "}"


        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sOutFile))

        IO.File.WriteAllText(sOutFile, sContents)

    End Sub

    Private Sub UpdateImageSizes(ByVal sFolder As String)
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, "*.json", SearchOption.AllDirectories)
        For Each sFile As String In sFiles
            ' Backslashed as on Windows (there a no-op), so the \JSON\ and \Project3\ replacements match under Mono too.
            ValidAnnotationJson(sFile.Replace(IO.Path.DirectorySeparatorChar, "\"c))
        Next
    End Sub
    Private Sub LinkLabel31_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel31.LinkClicked
        Dim sFolder As String = InputBox("Enter Folder", "", "C:\daldarix\My TMX Export\Project3")
        If sFolder = "" Then Exit Sub
        UpdateImageSizes(sFolder)
        MessageBox.Show("done")
    End Sub
#End Region

#Region "Generate MX Ortho for Project"
    ''' <summary>
    ''' Exports the company's MX and MXitm assets of job "&lt;job&gt;-MX" from PostGIS to
    ''' &lt;root&gt;\&lt;job&gt;\MXPoints.JFL, with geometries transformed to sSRID and ordered by
    ''' foid; shows a message and returns False when the connection file is missing or no rows come
    ''' back.
    ''' </summary>
    Private Function BuildMXProjectJFL(sCompany As String, sJob As String, sRootFolder As String, sSRID As String)


        Dim oJFLtoDB As New pelrito.clsJFLtoPostGIS

        Dim sJobRoot As String = sRootFolder & "\" & sJob
        IO.Directory.CreateDirectory(sJobRoot)


        Dim sConnectFile As String = pelritoUtils.getAppPath & "\KportalHostedPostGIS.postgisconnection"
        If Not IO.File.Exists(sConnectFile) Then
            MessageBox.Show("No Connection details")
            Return False
        End If
        Dim sTable As String = "kglobal.tblAsset"

        Dim sGeomClause As String = "ST_AsText(ST_Transform(geom," & sSRID & "))"

        ' Single quotes in company and job are doubled so they stay inside the SQL string
        ' literals.
        Dim sQuery As String = "SELECT foid," & sGeomClause & ",featclass,json from " & sTable & " WHERE Company='" & sCompany.Replace("'", "''") & "' AND featclass in ('MX','MXitm') AND jobname = '" & sJob.Replace("'", "''") & "-MX'"
        sQuery &= " ORDER BY foid"

        Dim sMXPoints As String = sJobRoot & "\MXPoints.JFL"

        Dim iCount As Integer = oJFLtoDB.RebuildJFLfromPostGISDBquery(sConnectFile, sTable, "MX", sQuery, sMXPoints)

        If iCount <= 0 Then
            MessageBox.Show("QueryFailed:" & sQuery)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Submits one ortho job for a square 40 units wide around the point, in the units of the SRID
    ''' used for MXPoints.JFL, e.g. (400000, 100000) gives min 399980.000, 99980.000 and max
    ''' 400020.000, 100020.000; returns the job_id from the reply.
    ''' </summary>
    Private Function RequestSingleMiniOrtho(sCompany As String, sProject As String, sGeom As String) As String
        Dim surl As String = "http://ortho-mosaic.example/orthomosaic-snapshot/submit-job/?company=<COMPANY>&project=<PROJECT>&min_x=<MINX>&min_y=<MINY>&max_x=<MAXX>&max_y=<MAXY>"
        Dim dPt As New pelritoMaths.dPT3d(sGeom)
        Dim dHalfSize As Double = 20

        ' The service's company is the company lower-cased plus "-mx".
        surl = surl.Replace("<COMPANY>", sCompany.ToLower & "-mx")
        surl = surl.Replace("<PROJECT>", sProject)
        surl = surl.Replace("<MINX>", (dPt.X - dHalfSize).ToString("0.000"))
        surl = surl.Replace("<MINY>", (dPt.Y - dHalfSize).ToString("0.000"))
        surl = surl.Replace("<MAXX>", (dPt.X + dHalfSize).ToString("0.000"))
        surl = surl.Replace("<MAXY>", (dPt.Y + dHalfSize).ToString("0.000"))

        Dim oClient As New Net.WebClient
        ' ServicePointManager.SecurityProtocol is process-wide, so this also applies to every
        ' later connection.
        Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Dim sJSONresult As String = oClient.DownloadString(surl)
        Return pelritoUtils.ExtractJSONfield("""job_id""", sJSONresult)

    End Function
    ''' <summary>
    ''' Polls the job status every 10 seconds; c reaches 13 before the loop ends, so there are at
    ''' most 13 polls, about 130 seconds. "Complete" gives True, an empty status or "-1" gives False
    ''' at once, and anything else waits again.
    ''' </summary>
    Private Function WaitForDownloadAvailable(sCompany As String, sJobId As String) As Boolean


        Dim c As Integer = 0

        Do

            pelritoUtils.pauseForSecs(10)
            Dim surl As String = "http://ortho-mosaic.example/orthomosaic-snapshot/job-status/?company=<COMPANY>&job_id=<JOBID>"
            surl = surl.Replace("<COMPANY>", sCompany.ToLower & "-mx")
            surl = surl.Replace("<JOBID>", sJobId)
            Dim oClient As New Net.WebClient
            Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12


            Dim sJSONresult As String = oClient.DownloadString(surl)
            Dim sStatus As String = pelritoUtils.ExtractJSONfield("""status""", sJSONresult)
            If sStatus = "" Then Return False
            If sStatus = "-1" Then Return False
            If sStatus = "Complete" Then Return True
            c += 1
        Loop While c <= 12
        Return False
    End Function

    ''' <summary>
    ''' Saves the job's world file and PNG as &lt;root&gt;\&lt;job&gt;\&lt;id&gt;\&lt;id&gt;.wld and
    ''' .png, e.g. job ID "orthomosaic-snapshots/abc" gives the name "abc". Returns True; download
    ''' errors throw from WebClient.
    ''' </summary>
    Private Function DownloadPNGandWrd(sCompany As String, sJobName As String, sJobID As String, sRootFolder As String)

        Dim surl As String = "http://ortho-mosaic.example/orthomosaic-snapshot/world-file/?company=<COMPANY>&job_id=<JOBID>"

        surl = surl.Replace("<COMPANY>", sCompany.ToLower & "-mx")
        surl = surl.Replace("<JOBID>", sJobID)

        Dim sfix As String = sJobID.Replace("/", "-")
        sfix = sfix.Replace("orthomosaic-snapshots-", "")


        IO.Directory.CreateDirectory(sRootFolder & "\" & sJobName & "\" & sfix)


        Dim oClient As New Net.WebClient
        Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Dim sWorld As String = sRootFolder & "\" & sJobName & "\" & sfix & "\" & sfix & ".wld"
        oClient.DownloadFile(surl, sWorld)


        ' The image endpoint takes the same query as the world file.
        surl = surl.Replace("/world-file/", "/download-image/")
        Dim sPng As String = sRootFolder & "\" & sJobName & "\" & sfix & "\" & sfix & ".png"
        oClient.DownloadFile(surl, sPng)

        Return True

    End Function


    ''' <summary>
    ''' Requests a mini ortho for the first point of each run of one PanoBatch and then every fifth
    ''' point of it, one job at a time; any failed step ends the whole run with False.
    ''' </summary>
    Private Function GenerateMiniOrthos(sCompany As String, sJob As String, sRootFolder As String) As Boolean

        Dim sJobRoot As String = sRootFolder & "\" & sJob
        Dim sMXPoints As String = sJobRoot & "\MXPoints.JFL"


        Dim sLines() As String = IO.File.ReadAllLines(sMXPoints)

        Dim sLastPanoBatch As String = ""

        Dim iSkip As Integer = 0
        For Each sLine As String In sLines
            ' Lines without a PanoBatch field, such as the header, are ignored.
            Dim sPanoBatch As String = pelritoUtils.ExtractJSONfield("PanoBatch", sLine)
            If sPanoBatch <> "" Then

                ' A new batch resets the counter so its first point is always requested.
                If sLastPanoBatch <> sPanoBatch Then
                    iSkip = 0
                End If

                If iSkip <= 0 Then


                    Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)

                    Dim sJobID As String = RequestSingleMiniOrtho(sCompany, sJob, sGeom)
                    If sJobID = "" Then
                        Return False

                    End If

                    If Not WaitForDownloadAvailable(sCompany, sJobID) Then
                        Return False
                    End If

                    If Not DownloadPNGandWrd(sCompany, sJob, sJobID, sRootFolder) Then
                        Return False
                    End If

                    ' Set to 5 and decremented below on the same line, so the next four points are
                    ' skipped: points 1, 6, 11 and so on of a batch are requested.
                    iSkip = 5
                    sLastPanoBatch = sPanoBatch

                End If
                iSkip -= 1
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Appends one gdal2tiles line: zoom 6 to 21, 0,0,0 as nodata, source SRS EPSG:sSRID (27700 by
    ''' default). Without bAllfolders it uses the bare file name and a "tiles" output folder, both
    ''' relative to the script's current folder; with it, the full path and a folder beside the TIF
    ''' named after it, e.g. D:\G\a.tif tiles into D:\G\a.
    ''' </summary>
    Private Sub AppendToStandardConversionScriptV2(sScript As String, sTifFile As String, bAllfolders As Boolean, Optional sSRID As String = "27700")
        Dim sFileName As String = IO.Path.GetFileName(sTifFile)
        Dim sTilesFolder As String = "tiles"
        If bAllfolders Then
            sFileName = sTifFile
            sTilesFolder = IO.Path.GetDirectoryName(sFileName) & "\" & IO.Path.GetFileNameWithoutExtension(sTifFile)
        End If


        ' Paths with spaces are quoted so cmd keeps each as one argument.
        If sFileName.Contains(" ") Then sFileName = """" & sFileName & """"
        If sTilesFolder.Contains(" ") Then sTilesFolder = """" & sTilesFolder & """"


        Dim sTifLine As String = "call gdal2tiles -z 6-21 -a 0,0,0 -s EPSG:" & sSRID & " " & sFileName & " " & sTilesFolder

        IO.File.AppendAllText(sScript, sTifLine & Environment.NewLine)

    End Sub

    ''' <summary>
    ''' As AppendToStandardConversionScriptV2, but zooming 6 to 23 and, without bAllfolders, tiling
    ''' into sTargetFolder.
    ''' </summary>
    Private Sub AppendToStandardConversionScriptV3(sScript As String, sTifFile As String, ByVal sTargetFolder As String, bAllfolders As Boolean, Optional sSRID As String = "27700")
        Dim sFileName As String = IO.Path.GetFileName(sTifFile)
        Dim sTilesFolder As String = sTargetFolder
        If bAllfolders Then
            sFileName = sTifFile
            sTilesFolder = IO.Path.GetDirectoryName(sFileName) & "\" & IO.Path.GetFileNameWithoutExtension(sTifFile)
        End If


        If sFileName.Contains(" ") Then sFileName = """" & sFileName & """"
        If sTilesFolder.Contains(" ") Then sTilesFolder = """" & sTilesFolder & """"


        Dim sTifLine As String = "call gdal2tiles -z 6-23 -a 0,0,0 -s EPSG:" & sSRID & " " & sFileName & " " & sTilesFolder

        IO.File.AppendAllText(sScript, sTifLine & Environment.NewLine)

    End Sub

    ''' <summary>
    ''' Writes GoTif.bat in the job root: the environment line, then for each subfolder holding
    ''' &lt;name&gt;\&lt;name&gt;.png, the layout DownloadPNGandWrd makes, a cd into it and a
    ''' gdal2tiles line. Returns the script path; the script is not run here.
    ''' </summary>
    Private Function TifToTileMiniOrthos(sCompany As String, sJob As String, sRootFolder As String, sSRID As String) As String

        Dim sJobRoot As String = sRootFolder & "\" & sJob
        Dim sFolders() As String = IO.Directory.GetDirectories(sJobRoot)
        Dim sGoTif As String = sJobRoot & "\GoTif.bat"
        pelritoUtils.DeleteFile(sGoTif)
        pelritoUtils.WriteCompleteFile(sGoTif, "call ""C:\Program Files\QGIS 3.28.8\bin\o4w_env.bat""" & Environment.NewLine)

        For Each sFolder As String In sFolders


            Dim sFolderName As String = IO.Path.GetFileName(sFolder)
            Dim sPngFile As String = sFolder & "\" & sFolderName & ".png"
            If IO.File.Exists(sPngFile) Then

                ' The cd is needed because the file name and "tiles" folder in the gdal2tiles line
                ' are relative.
                pelritoUtils.AppendToFile(sGoTif, "cd """ & IO.Path.GetDirectoryName(sPngFile) & """")

                AppendToStandardConversionScriptV2(sGoTif, sPngFile, False, sSRID)


            End If

        Next

        Return sGoTif
    End Function

    ''' <summary>
    ''' Runs the ortho chain in order: export the MX points, request and download the mini orthos,
    ''' then write the tiling script, whose path is shown.
    ''' </summary>
    Private Sub LinkLabel32_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel32.LinkClicked
        Dim sCompany As String = InputBox("Enter Company", "", "FenmeDor")
        If sCompany = "" Then Exit Sub
        Dim sJob As String = InputBox("Enter Job", "", "")
        If sJob = "" Then Exit Sub
        Dim sRootFolder As String = InputBox("Enter Root Folder", "", "D:\Processing\MX Orthos")
        If sRootFolder = "" Then Exit Sub
        Dim sSRID As String = InputBox("Enter SRID", "", "27700")
        If sSRID = "" Then Exit Sub

        ' BuildMXProjectJFL shows its own message when it fails.
        If Not BuildMXProjectJFL(sCompany, sJob, sRootFolder, sSRID) Then Exit Sub
        If Not GenerateMiniOrthos(sCompany, sJob, sRootFolder) Then
            MessageBox.Show("Mini Ortho Failed")
            Exit Sub
        End If
        MessageBox.Show("done " & TifToTileMiniOrthos(sCompany, sJob, sRootFolder, sSRID))
    End Sub


#End Region

End Class
