' Links 1 to 14 of the window (LinkLabel1-14).
Partial Public Class frmUtils

#Region "Deduplicate JFL"
    ''' <summary>
    ''' Keeps the first feature of each _FOID, and every line without one (the job header), in
    ''' order; returns the number of features dropped.
    ''' </summary>
    Private Function DeduplicateJFL(ByVal sJFL As String) As Integer
        Dim sFOIDs As New HashSet(Of String)
        Dim sLines() As String = IO.File.ReadAllLines(sJFL)
        Dim lKeep As New List(Of String)
        For Each sLine As String In sLines
            Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
            If sFOID = "" OrElse sFOIDs.Add(sFOID) Then lKeep.Add(sLine)
        Next
        IO.File.WriteAllLines(sJFL, lKeep)
        Return sLines.Length - lKeep.Count
    End Function
    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Dim sJFL As String = InputBox("Enter JFL", "", "C:\DaldaRix\my TMX Export\DemoClouds\NortonChurch\lasers\E57.JFL")
        If sJFL = "" Then Exit Sub
        MessageBox.Show("done " & DeduplicateJFL(sJFL))
    End Sub
#End Region

#Region "Point clouds"
    ''' <summary>
    ''' A point cloud feature (one with a CloudID, or the pointcloud flag of MX8) is drawn in its
    ''' _STYLE, colour and size: each gets its class's style back from the form.
    ''' </summary>
    Private Sub ResetPointcloudMaterials(ByVal sJFL As String)
        Dim sLines() As String = IO.File.ReadAllLines(sJFL)
        For idx As Integer = 0 To sLines.Length - 1
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLines(idx))
            If sClass <> "" And (pelritoUtils.ExtractJSONfield("CloudID", sLines(idx)) <> "" Or pelritoUtils.ExtractJSONfield("pointcloud", sLines(idx)) <> "") Then
                sLines(idx) = pelritoUtils.UpdateJSONField("_STYLE", ExportHelper.FindAppropiateStyle(sClass, "NA"), sLines(idx))
            End If
        Next
        IO.File.WriteAllLines(sJFL, sLines)
    End Sub
    Private Sub LinkLabel2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Dim sJFL As String = InputBox("Enter Pointcloud JFL", "", "C:\DaldaRix\my TMX Export\DemoClouds\NortonChurch\lasers\E57.JFL")
        If sJFL = "" Then Exit Sub
        ResetPointcloudMaterials(sJFL)
        MessageBox.Show("done")
    End Sub

    ''' <summary>
    ''' Each feature whose point lies in the plan extent of a .las clip of the folder (Max/Min X
    ''' and Y of the LAS header, bytes 179 to 210) gets the clip's name as CloudID; returns the
    ''' number matched.
    ''' </summary>
    Private Function MatchPointCloudClips(ByVal sJFL As String, ByVal sLasFolder As String) As Integer
        Dim dExtents As New Dictionary(Of String, Double())
        For Each sLas As String In IO.Directory.GetFiles(sLasFolder, "*.las")
            Using br As New IO.BinaryReader(IO.File.OpenRead(sLas))
                br.BaseStream.Position = 179
                dExtents(IO.Path.GetFileNameWithoutExtension(sLas)) = {br.ReadDouble, br.ReadDouble, br.ReadDouble, br.ReadDouble}
            End Using
        Next
        Dim iCount As Integer = 0
        Dim sLines() As String = IO.File.ReadAllLines(sJFL)
        For idx As Integer = 0 To sLines.Length - 1
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sLines(idx))
            If sGEOM = "" Then Continue For
            Dim dPt As New pelritoMaths.dPT3d(sGEOM)
            For Each kv As KeyValuePair(Of String, Double()) In dExtents
                If dPt.X <= kv.Value(0) And dPt.X >= kv.Value(1) And dPt.Y <= kv.Value(2) And dPt.Y >= kv.Value(3) Then
                    sLines(idx) = pelritoUtils.UpdateJSONField("CloudID", kv.Key, sLines(idx))
                    iCount += 1
                    Exit For
                End If
            Next
        Next
        IO.File.WriteAllLines(sJFL, sLines)
        Return iCount
    End Function
    Private Sub LinkLabel3_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel3.LinkClicked
        Dim sJFL As String = InputBox("Enter MX JFL", "", "D:\Processing\My TMX Export\FenmeDor\MX\MXPoints.JFL")
        If sJFL = "" Then Exit Sub
        Dim sLasFolder As String = InputBox("Enter Clips Folder", "", IO.Path.GetDirectoryName(sJFL))
        If sLasFolder = "" Then Exit Sub
        MessageBox.Show("done " & MatchPointCloudClips(sJFL, sLasFolder))
    End Sub
#End Region

#Region "MX"
    ''' <summary>
    ''' Adds to each feature an ExUrl field, the MX viewer's link at the feature's centre (as the
    ''' KML export writes it), or renews it.
    ''' </summary>
    Private Sub AppendMXLinks(ByVal sJFL As String)
        Dim oJFL As New JFLtoASCII
        Dim sLines() As String = IO.File.ReadAllLines(sJFL)
        For idx As Integer = 0 To sLines.Length - 1
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sLines(idx))
            If sGEOM = "" Then Continue For
            sLines(idx) = pelritoUtils.UpdateJSONField("ExUrl", oJFL.BuildEXURL(pelritoMaths.CalulateGeometryField("CentralEasting", sGEOM, ""), pelritoMaths.CalulateGeometryField("CentralNorthing", sGEOM, "")), sLines(idx))
        Next
        IO.File.WriteAllLines(sJFL, sLines)
    End Sub
    Private Sub LinkLabel4_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel4.LinkClicked
        Dim sJFL As String = InputBox("Enter JFL", "", "D:\Processing\My TMX Export\FenmeDor\GPR_M5-J27-28-Willand-NBSB-MP-229-2354-RS_140\Asset\Scan01_Layer.JFL")
        If sJFL = "" Then Exit Sub
        AppendMXLinks(sJFL)
        MessageBox.Show("done")
    End Sub

    Private Sub LinkLabel10_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel10.LinkClicked
        Dim sCompany As String = InputBox("Enter Company", "", "FenmeDor")
        If sCompany = "" Then Exit Sub
        Dim sFolder As String = InputBox("Enter Target Folder", "", "D:\Processing\My TMX Export\FenmeDor\MX")
        If sFolder = "" Then Exit Sub
        ' The company's MX images are in its "<company>-mx" container, as its point clouds are in "-pc".
        CreateAzureContainer(sCompany.ToLower & "-mx")
        DownloadBlobs(GetAzureContainer(sCompany.ToLower & "-mx"), ".jpg", sFolder)
        UpdateStatusMessage("Ready")
    End Sub

    Private Function ExifDegrees(ByVal oItem As System.Drawing.Imaging.PropertyItem) As Double
        ' EXIF GPS degrees, minutes and seconds are three rationals.
        Dim dDegs As Double = 0
        For i As Integer = 0 To 2
            dDegs += BitConverter.ToUInt32(oItem.Value, i * 8) / BitConverter.ToUInt32(oItem.Value, i * 8 + 4) / 60 ^ i
        Next
        Return dDegs
    End Function
    ''' <summary>
    ''' An MX feature, as BuildE57JFL writes them, for each JPG of the folder with a GPS position
    ''' (EXIF latitude, longitude and altitude), taken to grid through quickLatLngtoEN; PanoNum
    ''' counts the images in name order.
    ''' </summary>
    Private Sub BuildGoProJFL(sCompany As String, sFolder As String, sJFL As String)
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, "*")
        Array.Sort(sFiles)
        Dim sJOBnum As String = pelritoUtils.GetFolderLevel(1, sFolder)
        Dim oJFL As New JFLtoASCII
        Dim iPanoNum As Integer = 0
        Dim sw As New IO.StreamWriter(sJFL)
        sw.WriteLine(pelritoUtils.mkExtendedJobHeader(sJOBnum, "GoPro Upload", "Loader", "", "", sJOBnum, sCompany))
        For Each sImage As String In sFiles
            If IO.Path.GetExtension(sImage).ToLower <> ".jpg" Then Continue For
            Dim dLL As New pelritoMaths.dPT3d
            Using oImg As Image = Image.FromFile(sImage)
                If Not oImg.PropertyIdList.Contains(2) Or Not oImg.PropertyIdList.Contains(4) Then Continue For
                dLL.Y = ExifDegrees(oImg.GetPropertyItem(2)) * If(Chr(oImg.GetPropertyItem(1).Value(0)) = "S", -1, 1)
                dLL.X = ExifDegrees(oImg.GetPropertyItem(4)) * If(Chr(oImg.GetPropertyItem(3).Value(0)) = "W", -1, 1)
                If oImg.PropertyIdList.Contains(6) Then dLL.Z = BitConverter.ToUInt32(oImg.GetPropertyItem(6).Value, 0) / BitConverter.ToUInt32(oImg.GetPropertyItem(6).Value, 4)
            End Using
            Dim dPt As pelritoMaths.dPT3d = oJFL.quickLatLngtoEN(dLL)
            iPanoNum += 1

            Dim sJSON As String = "{"
            sJSON &= pelritoUtils.mkJSONpair("_FOID", IO.Path.GetFileNameWithoutExtension(sImage).Replace(" ", "")) & ","
            sJSON &= pelritoUtils.mkJSONpair("_CLASS", "MX") & ","
            sJSON &= pelritoUtils.mkJSONpair("_GEOM", dPt.asWKT) & ","
            sJSON &= pelritoUtils.mkJSONpair("DateStamp", pelritoUtils.StandardDate(DateTime.Now, True)) & ","
            sJSON &= pelritoUtils.mkJSONpair("roll", "0") & ","
            sJSON &= pelritoUtils.mkJSONpair("pitch", "0") & ","
            sJSON &= pelritoUtils.mkJSONpair("heading", "0") & ","
            sJSON &= pelritoUtils.mkJSONpair("Alt", "0") & ","
            sJSON &= pelritoUtils.mkJSONpair("Z", dPt.Z.ToString("0.000")) & ","
            sJSON &= pelritoUtils.mkJSONpair("PanoBatch", sJOBnum & "/" & pelritoUtils.GetFolderLevel(0, sFolder)) & ","
            sJSON &= pelritoUtils.mkJSONpair("PanoNum", iPanoNum.ToString) & "},"
            sw.WriteLine(sJSON)
        Next
        sw.Close()
    End Sub
    Private Sub LinkLabel13_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel13.LinkClicked
        Dim sCompany As String = InputBox("Enter Company", "", "DemoClouds")
        If sCompany = "" Then Exit Sub
        Dim sFolder As String = InputBox("GoPro Folder", "", "C:\DaldaRix\my TMX Export\DemoClouds\NortonChurch\gopro")
        If sFolder = "" Then Exit Sub
        BuildGoProJFL(sCompany, sFolder, sFolder & "\GoPro.JFL")
        UpdateStatusMessage("Ready")
    End Sub
#End Region

#Region "Videos"
    ''' <summary>
    ''' Joins the folder's MP4s, in name order, into one video through ffmpeg (its concat list is
    ''' written beside the video as .txt).
    ''' </summary>
    Private Sub CompileVideos(ByVal sFolder As String, ByVal sVideo As String)
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, "*")
        Array.Sort(sFiles)
        Dim sList As String = IO.Path.ChangeExtension(sVideo, ".txt")
        pelritoUtils.WriteCompleteFile(sList, "")
        For Each sFile As String In sFiles
            If IO.Path.GetExtension(sFile).ToLower = ".mp4" Then pelritoUtils.AppendToFile(sList, "file '" & sFile & "'")
        Next
        pelritoUtils.StartNewApp("ffmpeg", "-y -f concat -safe 0 -i """ & sList & """ -c copy """ & sVideo & """", True, True, False)
    End Sub
    Private Sub LinkLabel5_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel5.LinkClicked
        Dim sFolder As String = InputBox("Enter Video Folder", "", "D:\Processing\My TMX Export\FenmeDor\Videos")
        If sFolder = "" Then Exit Sub
        Dim sVideo As String = InputBox("Enter Target Video", "", sFolder & ".mp4")
        If sVideo = "" Then Exit Sub
        CompileVideos(sFolder, sVideo)
        MessageBox.Show("done")
    End Sub
#End Region

#Region "Orthos and tiles"
    ''' <summary>
    ''' Warps each PNG with a world file (.wld) under the folder north-up into a TIF beside it
    ''' through gdalwarp, and writes the script: the OSGeo4W environment, then a gdal2tiles line
    ''' per TIF as AppendToStandardConversionScriptV3 writes it.
    ''' </summary>
    Private Sub WarpImagesAndGenScript(ByVal sFolder As String, ByVal sScript As String, ByVal sSRID As String)
        pelritoUtils.WriteCompleteFile(sScript, "call ""C:\Program Files\QGIS 3.28.8\bin\o4w_env.bat""" & Environment.NewLine)
        For Each sWorld As String In IO.Directory.GetFiles(sFolder, "*.wld", IO.SearchOption.AllDirectories)
            Dim sImage As String = IO.Path.ChangeExtension(sWorld, ".png")
            If Not IO.File.Exists(sImage) Then Continue For
            Dim sTif As String = IO.Path.ChangeExtension(sWorld, ".tif")
            UpdateStatusMessage("Warping " & sImage)
            pelritoUtils.StartNewApp("gdalwarp", "-overwrite """ & sImage & """ """ & sTif & """", True, True, False)
            ' As TifToTileMiniOrthos lays them out: the line names the bare TIF, so the script
            ' changes into its folder first; its tiles go to Folder\<name>, for "3) Merge Tiles".
            pelritoUtils.AppendToFile(sScript, "cd """ & IO.Path.GetDirectoryName(sTif) & """")
            AppendToStandardConversionScriptV3(sScript, sTif, sFolder & "\" & IO.Path.GetFileNameWithoutExtension(sTif), False, sSRID)
        Next
    End Sub
    Private Sub LinkLabel6_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel6.LinkClicked
        Dim sFolder As String = InputBox("Enter Image Folder", "", "D:\Processing\MX Orthos")
        If sFolder = "" Then Exit Sub
        ' The orthos come from "1) MX OrthoMerge", in the SRID it was given.
        Dim sSRID As String = InputBox("Enter SRID", "", "27700")
        If sSRID = "" Then Exit Sub
        WarpImagesAndGenScript(sFolder, sFolder & "\mkTiles.bat", sSRID)
        MessageBox.Show("done")
    End Sub

    ''' <summary>
    ''' A POLYGON feature per PNG with a world file under the folder: the ground outline of the
    ''' image's outer pixel edges, written to Footprints.JFL in the folder; returns the count.
    ''' </summary>
    Private Function GenFootprints(ByVal sFolder As String) As Integer
        Dim sJFL As String = sFolder & "\Footprints.JFL"
        pelritoUtils.WriteCompleteFile(sJFL, pelritoUtils.mkExtendedJobHeader(pelritoUtils.GetFolderLevel(0, sFolder), "Ortho Footprints", "Footprints", "", "", "", "") & Environment.NewLine)
        Dim iCount As Integer = 0
        For Each sWorld As String In IO.Directory.GetFiles(sFolder, "*.wld", IO.SearchOption.AllDirectories)
            Dim sImage As String = IO.Path.ChangeExtension(sWorld, ".png")
            If Not IO.File.Exists(sImage) Then Continue For
            ' A, D, B, E, C, F: pixel (col, row) centre is at (A*col + B*row + C, D*col + E*row + F).
            Dim sWorldLines() As String = IO.File.ReadAllLines(sWorld)
            Dim d(5) As Double
            For i As Integer = 0 To 5
                d(i) = pelritoUtils.ToDouble(sWorldLines(i).Trim)
            Next
            Dim dPts As New List(Of pelritoMaths.dPT3d)
            Using oImg As Image = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(sImage)))
                Dim iCols() As Integer = {0, oImg.Width, oImg.Width, 0}, iRows() As Integer = {0, 0, oImg.Height, oImg.Height}
                For i As Integer = 0 To 3
                    dPts.Add(New pelritoMaths.dPT3d(d(0) * (iCols(i) - 0.5) + d(2) * (iRows(i) - 0.5) + d(4), d(1) * (iCols(i) - 0.5) + d(3) * (iRows(i) - 0.5) + d(5), 0))
                Next
            End Using
            pelritoUtils.AppendToFile(sJFL, "{" & pelritoUtils.mkJSONpair("_FOID", IO.Path.GetFileNameWithoutExtension(sImage)) & "," & pelritoUtils.mkJSONpair("_CLASS", "Footprint") & "," & pelritoUtils.mkJSONpair("_GEOM", pelritoMaths.PolyLinetoWKT(dPts, True)) & "},")
            iCount += 1
        Next
        Return iCount
    End Function
    Private Sub LinkLabel12_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel12.LinkClicked
        Dim sFolder As String = InputBox("Enter Ortho Folder", "", "D:\Processing\MX Orthos")
        If sFolder = "" Then Exit Sub
        MessageBox.Show("done " & GenFootprints(sFolder))
    End Sub
#End Region

#Region "JFL"
    Private Sub LinkLabel8_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel8.LinkClicked
        Dim sJFL As String = InputBox("Enter JFL", "", "D:\Processing\My TMX Export\FenmeDor\GPR_M5-J27-28-Willand-NBSB-MP-229-2354-RS_140\Asset\Scan01_Layer.JFL")
        If sJFL = "" Then Exit Sub
        Dim sFolder As String = InputBox("Enter SubSet Folder", "", IO.Path.GetDirectoryName(sJFL) & "\SubSets")
        If sFolder = "" Then Exit Sub
        Dim sField As String = InputBox("Enter Field", "", "_CLASS")
        If sField = "" Then Exit Sub
        Dim oJFL As New JFLtoASCII
        oJFL.SplitJFLOnField(sJFL, sFolder, sField)
        MessageBox.Show("done")
    End Sub

    Private Sub LinkLabel11_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel11.LinkClicked
        Dim sCompany As String = InputBox("Enter Company", "", "HE-Area6")
        If sCompany = "" Then Exit Sub
        Dim sJFL As String = InputBox("Enter JFL", "", "D:\Processing\My TMX Export\HE-Area6\RepairDesign.JFL")
        If sJFL = "" Then Exit Sub
        Dim oJFL As New JFLtoASCII
        ' A failed file is left as .validating, its errors in the .report beside it.
        If oJFL.ValidateJFLSchema(sCompany, sJFL) Then
            MessageBox.Show("done")
        Else
            MessageBox.Show("Invalid: " & IO.Path.ChangeExtension(sJFL, ".report"))
        End If
    End Sub
#End Region

End Class
