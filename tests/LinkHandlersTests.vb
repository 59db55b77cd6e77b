Imports telveLio

' The window's links 1 to 14 (JOBS.md 52 to 65), through frmUtils's own methods as the links call
' them. Links 7, 8, 9 and 11 only join methods whose own jobs' tests cover them.
Public Class LinkHandlersTests
    Private Shared Function WriteJFL(sFile As String, ParamArray sLines() As String) As String
        File.WriteAllLines(sFile, {"{""name"":""Job1"",""jobname"":""Job1""},"}.Concat(sLines))
        Return sFile
    End Function

    Private Shared Function RunPrivate(sMethod As String, ParamArray oArgs() As Object) As Object
        ' The form exists only for the call and is disposed once it returns.
        Using frm As New frmUtils
            Return CallPrivate(frm, sMethod, oArgs)
        End Using
    End Function

    Private Shared Function Field(sFile As String, iLine As Integer, sField As String) As String
        ' iLine counts from the header, so 1 is the first feature.
        Return pelritoUtils.ExtractJSONfield(sField, File.ReadAllLines(sFile)(iLine))
    End Function

    <Fact>
    Public Sub DeduplicateKeepsTheFirstFeatureOfEachFOID()
        Dim sJFL As String = WriteJFL(NewFolder() & "/a.JFL", "{""_FOID"":""1"",""v"":""first""},", "{""_FOID"":""2""},", "{""_FOID"":""1"",""v"":""second""},", "{""_FOID"":""2""},")
        ' Returns the number of features removed: the second FOID 1 and the second FOID 2.
        Assert.Equal(2, RunPrivate("DeduplicateJFL", sJFL))
        Dim sLines() As String = File.ReadAllLines(sJFL)
        Assert.Equal(3, sLines.Length)
        Assert.StartsWith("{""name""", sLines(0))
        ' The first occurrence stays, and so does the order of the file.
        Assert.Equal("first", pelritoUtils.ExtractJSONfield("v", sLines(1)))
        Assert.Equal("2", pelritoUtils.ExtractJSONfield("_FOID", sLines(2)))
    End Sub

    ' Point cloud features (a CloudID or the MX8 pointcloud flag) get their class's form style;
    ' other features keep theirs.
    <Fact>
    Public Sub ResetPointcloudMaterialsRestylesOnlyPointCloudFeatures()
        Dim sDal As String = NewDaldarix()
        Directory.CreateDirectory(sDal & "/Forms")
        ' The MX form's style is what point cloud features take.
        File.WriteAllText(sDal & "/Forms/MX.JSN", "{""FeatureStyling"":""Green,2""}")
        Dim sJFL As String = WriteJFL(NewFolder() & "/E57.JFL",
            "{""_FOID"":""S1"",""_CLASS"":""MX"",""_STYLE"":""Red,9"",""CloudID"":""Scan 01""},",
            "{""_FOID"":""P1"",""_CLASS"":""MX"",""pointcloud"":""MX8""},",
            "{""_FOID"":""Pole1"",""_CLASS"":""Pole"",""_STYLE"":""Red,9""},")
        RunPrivate("ResetPointcloudMaterials", sJFL)
        Assert.Equal("Green,2", Field(sJFL, 1, "_STYLE"))
        Assert.Equal("Green,2", Field(sJFL, 2, "_STYLE"))
        Assert.Equal("Red,9", Field(sJFL, 3, "_STYLE"))
    End Sub

    Private Shared Sub WriteLasHeader(sFile As String, dMaxX As Double, dMinX As Double, dMaxY As Double, dMinY As Double)
        ' 227 bytes, with "LASF" at the start and the four extents as doubles from byte 179
        ' onwards, in the order of the parameters.
        Dim bHeader(226) As Byte
        System.Text.Encoding.ASCII.GetBytes("LASF").CopyTo(bHeader, 0)
        Dim i As Integer = 179
        For Each d As Double In {dMaxX, dMinX, dMaxY, dMinY}
            BitConverter.GetBytes(d).CopyTo(bHeader, i) : i += 8
        Next
        File.WriteAllBytes(sFile, bHeader)
    End Sub

    <Fact>
    Public Sub MatchPointCloudClipsByTheirHeaderExtents()
        Dim sFolder As String = NewFolder()
        ' clipA spans X 100 to 150 and Y 200 to 250; clipB starts at 150.001, so the two do not
        ' share the 150 edge.
        WriteLasHeader(sFolder & "/clipA.las", 150, 100, 250, 200)
        WriteLasHeader(sFolder & "/clipB.las", 200, 150.001, 250, 200)
        Dim sJFL As String = WriteJFL(sFolder & "/MX.JFL",
            "{""_FOID"":""1"",""_GEOM"":""POINT(120 210 5)"",""CloudID"":""old""},",
            "{""_FOID"":""2"",""_GEOM"":""POINT(160 249 5)""},",
            "{""_FOID"":""3"",""_GEOM"":""POINT(160 251 5)""},")
        ' Returns the number of features matched. (120, 210) falls in clipA and (160, 249) in
        ' clipB, while (160, 251) lies above both and keeps an empty CloudID.
        Assert.Equal(2, RunPrivate("MatchPointCloudClips", sJFL, sFolder))
        ' An existing CloudID is replaced.
        Assert.Equal("clipA", Field(sJFL, 1, "CloudID"))
        Assert.Equal("clipB", Field(sJFL, 2, "CloudID"))
        Assert.Equal("", Field(sJFL, 3, "CloudID"))
    End Sub

    ' The link is the MX viewer's, at the point or half way down the line; an old one is renewed.
    <Fact>
    Public Sub AppendMXLinksAddsTheViewerLinkAtEachFeaturesCentre()
        NewDaldarix("GPSCOORDSYS=Integrated ITM", "EXPORTCOMPANY=TestCo", "COMPANYTOKEN=tok")
        Dim sJFL As String = WriteJFL(NewFolder() & "/a.JFL",
            "{""_FOID"":""1"",""_GEOM"":""POINT(715830 734697 0)""},",
            "{""_FOID"":""2"",""_GEOM"":""LINESTRING(715800 734600 0,715900 734600 0)"",""ExUrl"":""old""},")
        ' The link is built at the centre of each feature.
        RunPrivate("AppendMXLinks", sJFL)
        Dim oJFL As New JFLtoASCII
        Assert.Equal(oJFL.BuildEXURL("715830.000", "734697.000"), Field(sJFL, 1, "ExUrl"))
        Assert.Contains("company=TestCo&token=tok&lat=53.3", Field(sJFL, 1, "ExUrl"))
        ' The line's midpoint is (715800 + 715900) / 2 = 715850, with coordinates passed with
        ' three decimals.
        Assert.Equal(oJFL.BuildEXURL("715850.000", "734600.000"), Field(sJFL, 2, "ExUrl"))
        ' Exactly one ExUrl key, so the old value was replaced, not duplicated.
        Assert.Equal(1, File.ReadAllLines(sJFL)(2).Split({"ExUrl"}, StringSplitOptions.None).Length - 1)
    End Sub

    ' ffmpeg (Debian's ffmpeg) makes the clips and joins them.
    <Fact>
    Public Sub CompileVideosJoinsTheMP4sInNameOrder()
        Dim sFolder As String = NewFolder()
        For Each sClip As String In {"GH020001", "GH010001"}
            ' Each call makes a one-second 32x32 clip, created in the order GH020001 and then
            ' GH010001.
            pelritoUtils.StartNewApp("ffmpeg", "-loglevel error -y -f lavfi -i color=c=red:s=32x32:d=1:r=5 -c:v mpeg4 """ & sFolder & "/" & sClip & ".MP4""", True, True, False)
        Next
        File.WriteAllText(sFolder & "/notes.txt", "")
        ' The list file goes beside the output with a .txt extension, and notes.txt is not in it.
        RunPrivate("CompileVideos", sFolder, sFolder & ".mp4")
        Assert.Equal({"file '" & sFolder & "/GH010001.MP4'", "file '" & sFolder & "/GH020001.MP4'"}, File.ReadAllLines(sFolder & ".txt"))
        ' The joined file must be larger than one clip.
        Assert.True(New FileInfo(sFolder & ".mp4").Length > New FileInfo(sFolder & "/GH010001.MP4").Length)
    End Sub

    Private Shared Sub SaveOrtho(sPng As String, ParamArray dWorld() As Double)
        Directory.CreateDirectory(Path.GetDirectoryName(sPng))
        Using bm As New Bitmap(4, 2)
            ' A 4x2 PNG, so the outline covers 4 columns and 2 rows of pixels.
            bm.Save(sPng, Imaging.ImageFormat.Png)
        End Using
        ' The six world-file values are written in the culture-invariant form, so the decimal
        ' point never becomes a comma; no values means no world file.
        If dWorld.Length > 0 Then File.WriteAllLines(Path.ChangeExtension(sPng, ".wld"), dWorld.Select(Function(d) d.ToString(Globalization.CultureInfo.InvariantCulture)))
    End Sub

    ' gdalwarp (Debian's gdal-bin) writes the TIF; the script changes into its folder and tiles
    ' it into Folder\<name>. A PNG without a world file is left alone.
    <Fact>
    Public Sub WarpImagesWritesATifAndAScriptLinePerGeoreferencedPng()
        Dim sRoot As String = NewFolder()
        SaveOrtho(sRoot & "/o1/o1.png", 0.5, 0, 0, -0.5, 500000.25, 200000.25)
        SaveOrtho(sRoot & "/o2/plain.png")
        ' The last argument is the EPSG code, which is used in the tile command.
        RunPrivate("WarpImagesAndGenScript", sRoot, sRoot & "/mkTiles.bat", "2157")
        Assert.True(File.Exists(sRoot & "/o1/o1.tif"))
        Assert.False(File.Exists(sRoot & "/o2/plain.tif"))
        ' One three-line block per georeferenced PNG: the environment call, the change into the
        ' image's folder, and tiling at zoom 6 to 23 into a folder named after the image.
        Assert.Equal({"call ""C:\Program Files\QGIS 3.28.8\bin\o4w_env.bat""", "cd """ & sRoot & "/o1""", "call gdal2tiles -z 6-23 -a 0,0,0 -s EPSG:2157 o1.tif " & sRoot & "\o1"}, File.ReadAllLines(sRoot & "/mkTiles.bat"))
    End Sub

    ' The outline runs round the outer pixel edges, rotation terms included.
    <Fact>
    Public Sub GenFootprintsOutlinesEachOrthoFromItsWorldFile()
        Dim sRoot As String = NewFolder()
        ' In world-file order these are: 0.5 x and 0.1 y per column, 0.2 x and -0.5 y per row, and
        ' (100, 200) at the centre of the top-left pixel.
        SaveOrtho(sRoot & "/J1/o1/o1.png", 0.5, 0.1, 0.2, -0.5, 100, 200)
        SaveOrtho(sRoot & "/J1/o2/o2.png")
        ' Returns 1 because o2 has no world file.
        Assert.Equal(1, RunPrivate("GenFootprints", sRoot & "/J1"))
        Dim sLines() As String = File.ReadAllLines(sRoot & "/J1/Footprints.JFL")
        Assert.Equal(2, sLines.Length)
        Assert.Equal("J1", pelritoUtils.ExtractJSONfield("jobname", sLines(0)))
        ' The corner at pixel (-0.5, -0.5) is x = 100 - 0.25 - 0.1 = 99.65 and y = 200 - 0.05 +
        ' 0.25 = 200.2. At (3.5, -0.5) x = 100 + 1.75 - 0.1 = 101.65 and y = 200 + 0.35 + 0.25 =
        ' 200.6. The ring then closes on its first corner.
        Assert.Equal("{""_FOID"":""o1"",""_CLASS"":""Footprint"",""_GEOM"":""POLYGON((99.650 200.200 0.000,101.650 200.600 0.000,102.050 199.600 0.000,100.050 199.200 0.000,99.650 200.200 0.000))""},", sLines(1))
    End Sub

    ''' <summary>A JPEG whose EXIF holds a GPS position: refs N/S and E/W, degrees, minutes and seconds, altitude.</summary>
    Private Shared Sub SaveGeoTaggedJpg(sFile As String, dLat As Double, dLng As Double, dAlt As Double)
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        ' Value data starts at 26 + 2 + 5 * 12 + 4 = 92. The latitude's three rationals take 24
        ' bytes, which puts the longitude at 92 + 24 and the altitude at 92 + 48.
        Dim iData As Integer = 26 + 2 + 5 * 12 + 4
        bw.Write(New Byte() {&H49, &H49, 42, 0, 8, 0, 0, 0, 1, 0})
        bw.Write(CUShort(&H8825)) : bw.Write(CShort(4)) : bw.Write(1) : bw.Write(26) : bw.Write(0)
        bw.Write(CShort(5))
        ' Tag, type (2 ASCII, 5 rational), count, value or offset: the one-letter refs fit in place.
        Dim iEntries() As Integer = {1, 2, 2, AscW(If(dLat < 0, "S", "N")), 2, 5, 3, iData, 3, 2, 2, AscW(If(dLng < 0, "W", "E")), 4, 5, 3, iData + 24, 6, 5, 1, iData + 48}
        For i As Integer = 0 To iEntries.Length - 1 Step 4
            bw.Write(CShort(iEntries(i))) : bw.Write(CShort(iEntries(i + 1))) : bw.Write(iEntries(i + 2)) : bw.Write(iEntries(i + 3))
        Next
        ' A zero next-directory link ends the five entries.
        bw.Write(0)
        For Each d As Double In {Math.Abs(dLat), Math.Abs(dLng)}
            Dim dMins As Double = (d - Fix(d)) * 60
            ' Each rational is a numerator and a denominator. For example, 6.26 gives 6/1, then
            ' 15/1 from 15.6 minutes, then 36000/1000 from the 0.6-minute remainder of 36 seconds.
            For Each iRational As Integer In {CInt(Fix(d)), 1, CInt(Fix(dMins)), 1, CInt(Math.Round((dMins - Fix(dMins)) * 60000)), 1000}
                bw.Write(iRational)
            Next
        Next
        ' Altitude in hundredths, so 42.5 is stored as 4250/100.
        bw.Write(CInt(dAlt * 100)) : bw.Write(100)
        Dim bApp As Byte() = System.Text.Encoding.ASCII.GetBytes("Exif" & vbNullChar & vbNullChar).Concat(ms.ToArray).ToArray
        Dim msJpg As New MemoryStream
        Using bm As New Bitmap(4, 4)
            bm.Save(msJpg, Imaging.ImageFormat.Jpeg)
        End Using
        Dim bJpg As Byte() = msJpg.ToArray
        ' The EXIF block is spliced in as a segment right after the JPEG's opening two bytes. Its
        ' length is written high byte first and counts its own two length bytes.
        File.WriteAllBytes(sFile, bJpg.Take(2).Concat({&HFF, &HE1, CByte((bApp.Length + 2) \ 256), CByte((bApp.Length + 2) Mod 256)}).Concat(bApp).Concat(bJpg.Skip(2)).ToArray)
    End Sub

    ' Images without a GPS position are skipped; PanoNum counts the others in name order.
    <Fact>
    Public Sub GoProToMXWritesAnMXFeaturePerGeotaggedImage()
        NewDaldarix("GPSCOORDSYS=Integrated ITM")
        Dim sFolder As String = NewFolder() & "/Job7/gopro"
        Directory.CreateDirectory(sFolder)
        SaveGeoTaggedJpg(sFolder & "/GOPR0002.JPG", 53.35, -6.26, 42.5)
        SaveGeoTaggedJpg(sFolder & "/GOPR0001.JPG", 53.3501, -6.2601, 40)
        Using bm As New Bitmap(4, 4)
            ' A JPEG with no EXIF at all, which must be skipped.
            bm.Save(sFolder & "/GOPR0000.JPG", Imaging.ImageFormat.Jpeg)
        End Using
        ' The company name goes into the header; the source folder and output path follow.
        RunPrivate("BuildGoProJFL", "DemoClouds", sFolder, sFolder & "/GoPro.JFL")
        Dim sLines() As String = File.ReadAllLines(sFolder & "/GoPro.JFL")
        ' Header plus the two geotagged images.
        Assert.Equal(3, sLines.Length)
        Assert.Equal("DemoClouds", pelritoUtils.ExtractJSONfield("Company", sLines(0)))
        Assert.Equal("GOPR0002", pelritoUtils.ExtractJSONfield("_FOID", sLines(2)))
        Assert.Equal("MX", pelritoUtils.ExtractJSONfield("_CLASS", sLines(2)))
        ' The expected point is built with longitude first, then latitude and altitude.
        Assert.Equal(New JFLtoASCII().quickLatLngtoEN(New pelritoMaths.dPT3d(-6.26, 53.35, 42.5)).asWKT, pelritoUtils.ExtractJSONfield("_GEOM", sLines(2)))
        ' PanoBatch is the last two folder names, joined with "/".
        Assert.Equal("Job7/gopro", pelritoUtils.ExtractJSONfield("PanoBatch", sLines(2)))
        ' GOPR0002 comes second in name order once GOPR0000 is skipped.
        Assert.Equal("2", pelritoUtils.ExtractJSONfield("PanoNum", sLines(2)))
    End Sub

    ' Against the Azure storage emulator (azurite, 127.0.0.1:10000): only the .jpg blobs come down,
    ' each to its blob path under the folder.
    <Fact>
    Public Sub DownloadAllMXImagesTakesTheJpgBlobsOfTheContainer()
        NewDaldarix("AZURESTORAGECONNECTION=UseDevelopmentStorage=true")
        ' A fresh container name, so runs do not see each other's blobs.
        Dim sContainer As String = "co" & Guid.NewGuid.ToString("N").Substring(0, 8) & "-mx"
        Dim oContainer = Microsoft.WindowsAzure.Storage.CloudStorageAccount.Parse("UseDevelopmentStorage=true").CreateCloudBlobClient.GetContainerReference(sContainer)
        oContainer.CreateIfNotExists()
        For Each sBlob As String In {"J1/cube/Scan 01/a.jpg", "b.JPG", "J1/readme.txt"}
            ' Each blob's text is its own name, which lets a download be matched to its source.
            oContainer.GetBlockBlobReference(sBlob).UploadText(sBlob)
        Next
        Dim sFolder As String = NewFolder()
        ' The filter matches regardless of case, since b.JPG comes down as well.
        RunPrivate("DownloadBlobs", oContainer, ".jpg", sFolder)
        ' Folders in the blob path are created under the target.
        Assert.Equal("J1/cube/Scan 01/a.jpg", File.ReadAllText(sFolder & "/J1/cube/Scan 01/a.jpg"))
        Assert.True(File.Exists(sFolder & "/b.JPG"))
        Assert.False(File.Exists(sFolder & "/J1/readme.txt"))
    End Sub

    <Fact>
    Public Sub RunMkTilesScriptStartsTheSetShell()
        Dim sFolder As String = NewFolder()
        ' The script leaves a marker file when it runs.
        File.WriteAllText(sFolder & "/shell.sh", "#!/bin/sh" & vbLf & "touch """ & sFolder & "/ran""" & vbLf)
        pelritoUtils.StartNewApp("chmod", "+x """ & sFolder & "/shell.sh""", True, True, False)
        ' The shell setting must be in place before the form is created and clicked.
        NewDaldarix("OSGEO4WSHELL=" & sFolder & "/shell.sh")
        ' A click on link 14 itself, so its wiring to the shell start is what is tested.
        Using frm As New frmUtils
            CallPrivate(frm.LinkLabel14, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(frm.LinkLabel14.Links(0)))
        End Using
        Assert.True(File.Exists(sFolder & "/ran"))
    End Sub
End Class
