Imports telveLio

' The window's file jobs (JOBS.md 4 to 11), through frmUtils's own methods as its links call them.
Public Class WindowFileJobsTests
    ''' <summary>
    ''' Creates any missing parent folders, then writes iBytes zero bytes. With iBytes 0, New
    ''' Byte(-1) is an empty array, giving an empty file.
    ''' </summary>
    Private Shared Function Touch(sFile As String, Optional iBytes As Integer = 1) As String
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllBytes(sFile, New Byte(iBytes - 1) {})
        Return sFile
    End Function

    <Fact>
    Public Sub OrganiseGPRDatasetsMovesDepthTifs()
        Dim sFolder As String = NewFolder()
        ' Only this name carries a depth suffix.
        Touch(sFolder & "/Scan_050cm.TIF")
        Touch(sFolder & "/Overview.TIF")
        Using frm As New frmUtils
            CallPrivate(frm, "SplitIntoDepthFolders", sFolder)
        End Using
        ' The file is moved, not copied, into a folder named after its suffix, 050cm.
        Assert.True(File.Exists(sFolder & "/050cm/Scan_050cm.TIF"))
        Assert.False(File.Exists(sFolder & "/Scan_050cm.TIF"))
        ' A TIF without a depth suffix stays where it is.
        Assert.True(File.Exists(sFolder & "/Overview.TIF"))
    End Sub

    <Fact>
    Public Sub GenTiffToTilesScriptWritesALinePerTif()
        Dim sFolder As String = NewFolder()
        Touch(sFolder & "/a.TIF")
        Touch(sFolder & "/sub dir/b 1.tiff")
        ' An aux.xml sidecar, which must not get a line.
        Touch(sFolder & "/a.TIF.aux.xml")
        Using frm As New frmUtils
            CallPrivate(frm, "GenerateTifToWMSScript", sFolder, sFolder & "/goTif.bat", True)
        End Using
        Dim sLines() As String = File.ReadAllLines(sFolder & "/goTif.bat")
        ' Three lines: the environment call plus one line per .TIF or .tiff. The sidecar gets
        ' none.
        Assert.Equal(3, sLines.Length)
        Assert.Equal("call ""C:\Program Files\QGIS 3.28.8\bin\o4w_env.bat""", sLines(0))
        ' This path has no spaces and is left unquoted. The output folder is the path without its
        ' extension, joined with a backslash.
        Assert.Contains("call gdal2tiles -z 6-21 -a 0,0,0 -s EPSG:27700 " & sFolder & "/a.TIF " & sFolder & "\a", sLines)
        ' The path with a space is quoted for both input and output, and the .tiff extension is
        ' stripped too.
        Assert.Contains("call gdal2tiles -z 6-21 -a 0,0,0 -s EPSG:27700 """ & sFolder & "/sub dir/b 1.tiff"" """ & sFolder & "/sub dir\b 1""", sLines)
    End Sub

    ' The link starts the shell the OSGEO4WSHELL setting names, with no arguments, and waits for
    ' it; StartNewApp passes the arguments it is given.
    <Fact>
    Public Sub RunOSGeoShellStartsTheSetShellAndWaits()
        Dim sFolder As String = NewFolder()
        Dim sShell As String = sFolder & "/shell.sh"
        ' The script sleeps 0.3 s, then writes its argument count and first argument. out.txt is
        ' only there in time if the caller waits.
        File.WriteAllText(sShell, "#!/bin/sh" & vbLf & "sleep 0.3" & vbLf & "echo ""$#:$1"" > """ & sFolder & "/out.txt""" & vbLf)
        pelritoUtils.StartNewApp("chmod", "+x """ & sShell & """", True, True, False)
        ' Points OSGEO4WSHELL at the script once the script exists.
        NewDaldarix("OSGEO4WSHELL=" & sShell)
        Using frm As New frmUtils
            ' The click handler is invoked directly, with no sender and no event arguments.
            CallPrivate(frm, "LinkLabel26_LinkClicked", Nothing, Nothing)
        End Using
        ' "0:" means the shell was started with no arguments.
        Assert.Equal("0:", File.ReadAllText(sFolder & "/out.txt").Trim)
        pelritoUtils.StartNewApp(sShell, """a b"" c", True, True, False)
        ' The quoted "a b" stays one argument, which gives a count of two.
        Assert.Equal("2:a b", File.ReadAllText(sFolder & "/out.txt").Trim)
    End Sub

    Private Shared Sub SaveTile(sFile As String, oColour As Color, iLeft As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        ' A new Bitmap starts transparent, so only the 4-pixel band at iLeft is coloured.
        Using bm As New Bitmap(8, 8), g As Graphics = Graphics.FromImage(bm)
            g.FillRectangle(New SolidBrush(oColour), iLeft, 0, 4, 8)
            bm.Save(sFile, Imaging.ImageFormat.Png)
        End Using
    End Sub

    <Fact>
    Public Sub MergeTilesCombinesTilesOfBothFolders()
        Dim sRoot As String = NewFolder()
        SaveTile(sRoot & "/A/T1/6/1/1.png", Color.Red, 0)
        ' T1 and T2 share tile 6/1/1: red in the left half and blue in the right.
        SaveTile(sRoot & "/A/T2/6/1/1.png", Color.Blue, 4)
        ' This tile exists only in T2.
        SaveTile(sRoot & "/A/T2/7/2/3.png", Color.Green, 0)
        Using frm As New frmUtils
            CallPrivate(frm, "MergeTileSubFolders", sRoot)
        End Using
        ' A tile found in only one source folder is carried into the merged folder A/A.
        Assert.True(File.Exists(sRoot & "/A/A/7/2/3.png"))
        ' The image is read through a MemoryStream so the PNG file is not kept open.
        Using bm As New Bitmap(New MemoryStream(File.ReadAllBytes(sRoot & "/A/A/6/1/1.png")))
            Assert.Equal(Color.Red.ToArgb, bm.GetPixel(1, 1).ToArgb)
            ' Both halves are present, so shared tiles are combined rather than overwritten.
            Assert.Equal(Color.Blue.ToArgb, bm.GetPixel(6, 1).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveBlankPNGsDeletesFilesUnder352Bytes()
        Dim sRoot As String = NewFolder()
        Dim sBlank As String = Touch(sRoot & "/a/b/blank.PNG", 351)
        ' 351 and 352 bytes sit on either side of the size limit. The nested blank file shows that
        ' subfolders are searched.
        Dim sKept As String = Touch(sRoot & "/a/kept.PNG", 352)
        Using frm As New frmUtils
            CallPrivate(frm, "RemoveAllBlankPNGS", sRoot)
        End Using
        Assert.False(File.Exists(sBlank))
        Assert.True(File.Exists(sKept))
    End Sub

    ' A one-sheet .xlsx with inline strings: each row's cells, strings or numbers.
    Private Shared Sub SaveWorkbook(sFile As String, ParamArray oRows()() As Object)
        Dim sSheet As String = "<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>"
        For Each oRow As Object() In oRows
            sSheet &= "<row>"
            For Each oCell As Object In oRow
                ' Strings are written inline, so no shared-strings part is needed. Numbers use the
                ' invariant culture, so the decimal point does not depend on the machine's locale.
                sSheet &= If(TypeOf oCell Is String, "<c t=""inlineStr""><is><t>" & oCell & "</t></is></c>", "<c><v>" & CDbl(oCell).ToString(Globalization.CultureInfo.InvariantCulture) & "</v></c>")
            Next
            sSheet &= "</row>"
        Next
        Using z As New Ionic.Zip.ZipFile
            z.AddEntry("xl/workbook.xml", "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Sheet1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>")
            z.AddEntry("xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>")
            z.AddEntry("xl/worksheets/sheet1.xml", sSheet & "</sheetData></worksheet>")
            z.Save(sFile)
        End Using
    End Sub

    ' Through the converter program built into CSV2XLS beside the tests, then to JFL with
    ' WGS84 to ITM grid; a row with an empty latitude cell, and the rows of a workbook whose
    ' header has no latitude, are left out.
    <Fact>
    Public Sub XLStoAssetJFLConvertsWorkbooksToGridPoints()
        ' Sets ITM as the grid before any conversion runs.
        NewDaldarix("GPSCOORDSYS=Integrated ITM")
        Dim sFolder As String = NewFolder()
        SaveWorkbook(sFolder & "/Scan01_Layer.xlsx",
            New Object() {"X [m]", "Latitude", "Longitude", "Altitude [m]", "Amplitude: Depth [m]"},
            New Object() {0.5, "53°20'57.6''N", "6°15'36''W", 10.25, 0.35},
            New Object() {1.5, "", "6°15'36''W", 10.5, 0.4})
        ' Has no latitude column, so it gives no points.
        SaveWorkbook(sFolder & "/Other.xlsx", New Object() {"X [m]"}, New Object() {1})
        Using frm As New frmUtils
            ' The pattern matches only Scan01_Layer, so one workbook is counted.
            Assert.Equal(1, CallPrivate(frm, "ConvertAllXLStoCSV", sFolder, "Scan*_Layer.xlsx"))
            ' Reads the TXT files from the CSVs subfolder and writes one JFL per TXT into Asset.
            Assert.Equal(1, CallPrivate(frm, "ConvertGPRScanTXTtoJFL", sFolder & "\CSVs", sFolder & "/Asset", "P1", "FenmeDor"))
        End Using
        Dim sLines() As String = File.ReadAllLines(sFolder & "/Asset/Scan01_Layer.JFL")
        ' Two lines: the header and the one row that has a latitude.
        Assert.Equal(2, sLines.Length)
        Assert.Equal("FenmeDor", pelritoUtils.ExtractJSONfield("Company", sLines(0)))
        ' Built from GPR-, the project, the file name and a row number that starts at 1000.
        Assert.Equal("GPR-P1_Scan01_Layer_1000", pelritoUtils.ExtractJSONfield("_FOID", sLines(1)))
        Dim dPt As New pelritoMaths.dPT3d(pelritoUtils.ExtractJSONfield("_GEOM", sLines(1)))
        ' 53°20'57.6'' is 0.000667 degrees south of 53.35, about 74 m. The northing is therefore
        ' 734646.2 rather than the class's 734720.3, checked within 0.5 m.
        Assert.Equal(715847.7, dPt.X, 0.5)
        Assert.Equal(734646.2, dPt.Y, 0.5)
        Assert.Equal("53.349333333", pelritoUtils.ExtractJSONfield("GPSLatitude", sLines(1)))
        ' W makes the longitude negative, written with nine decimals.
        Assert.Equal("-6.260000000", pelritoUtils.ExtractJSONfield("GPSLongitude", sLines(1)))
        Assert.Equal("0.35", pelritoUtils.ExtractJSONfield("Amplitude", sLines(1)))
        ' Column names are shortened by FixGPRFieldName, so X [m] becomes Chn.
        Assert.Equal("0.5", pelritoUtils.ExtractJSONfield("Chn", sLines(1)))

        ' The TXT of a workbook without latitude gives a JFL holding its header alone.
        Using frm As New frmUtils
            CallPrivate(frm, "ConvertAllXLStoCSV", sFolder, "Other.xlsx")
            CallPrivate(frm, "ConvertGPRTXTtoJFL", "FenmeDor", sFolder & "/CSVs/Other.TXT", sFolder & "/Other.JFL", "P1")
        End Using
        ' Only the header line is written.
        Assert.Single(File.ReadAllLines(sFolder & "/Other.JFL"))
    End Sub

    ' A workbook the converter cannot read leaves no TXT, so it does not count, and an old
    ' TXT of the same name is gone rather than taken for its output.
    <Fact>
    Public Sub XLStoCSVCountsOnlyWorkbooksThatGaveATXT()
        Dim sFolder As String = NewFolder()
        ' Not a zip, so the converter cannot read it.
        File.WriteAllText(sFolder & "/Bad.xlsx", "not a workbook")
        Dim sStale As String = Touch(sFolder & "/CSVs/Bad.TXT")
        Using frm As New frmUtils
            Assert.Equal(0, CallPrivate(frm, "ConvertAllXLStoCSV", sFolder, "*.xlsx"))
        End Using
        ' The stale TXT is removed before converting, so it cannot be counted as output.
        Assert.False(File.Exists(sStale))
    End Sub

    <Fact>
    Public Sub GPRFieldsAndDegreesFollowTheirRules()
        Using frm As New frmUtils
            ' 53 + 20/60 + 57.6/3600 = 53.349333.
            Assert.Equal(53.349333333, CDbl(CallPrivate(frm, "DMStoDecimal", "53°20'57.6''N")), 0.000000001)
            Assert.Equal(-6.26, CDbl(CallPrivate(frm, "DMStoDecimal", "6°15'36''W")), 0.000000001)
            ' Seconds are optional, and S makes the value negative: 1°30' is 1.5.
            Assert.Equal(-1.5, CDbl(CallPrivate(frm, "DMStoDecimal", "1°30'S")), 0.000000001)
            ' A decimal value without a degree sign gives 0.
            Assert.Equal(0.0, CDbl(CallPrivate(frm, "DMStoDecimal", "53.2N")))
            ' Only the text before the colon is kept.
            Assert.Equal("Amplitude", CallPrivate(frm, "FixGPRFieldName", "Amplitude: Depth [m]"))
            ' Names are trimmed before they are matched.
            Assert.Equal("Chn", CallPrivate(frm, "FixGPRFieldName", " X [m] "))
            Assert.Equal("GPSAltitude", CallPrivate(frm, "FixGPRFieldName", "Altitude [m]"))
            Assert.Equal("Other", CallPrivate(frm, "FixGPRFieldName", " Other "))
        End Using
    End Sub

    <Fact>
    Public Sub BuildE57InfoWritesAnMXPointPerHeader()
        Dim sFolder As String = NewFolder() & "/J123/lasers"
        Directory.CreateDirectory(sFolder)
        ' The identity rotation (w = 1) and a Z given as 3.125e+01, which is 31.25.
        File.WriteAllText(sFolder & "/Scan 01.TXT", "<pose><rotation><w type=""Float"">1</w><x type=""Float"">0</x><y type=""Float"">0</y><z type=""Float"">0</z></rotation>" &
            "<translation><x type=""Float"">1000.5</x><y type=""Float"">2000.25</y><z type=""Float"">3.125e+01</z></translation></pose>")
        Using frm As New frmUtils
            CallPrivate(frm, "BuildE57JFL", "DemoClouds", sFolder, sFolder & "/E57.JFL")
        End Using
        Dim sLines() As String = File.ReadAllLines(sFolder & "/E57.JFL")
        Assert.Equal(2, sLines.Length)
        Assert.Equal("DemoClouds", pelritoUtils.ExtractJSONfield("Company", sLines(0)))
        ' The space is removed from the scan name.
        Assert.Equal("Scan01", pelritoUtils.ExtractJSONfield("_FOID", sLines(1)))
        Assert.Equal("POINT(1000.500 2000.250 31.250)", pelritoUtils.ExtractJSONfield("_GEOM", sLines(1)))
        ' The identity rotation heads 90.
        Assert.Equal("90.000", pelritoUtils.ExtractJSONfield("heading", sLines(1)))
        ' Built from the job folder above lasers, then cube, then the file name without its
        ' extension, with the space kept.
        Assert.Equal("J123/cube/Scan 01", pelritoUtils.ExtractJSONfield("PanoBatch", sLines(1)))
        ' A scan turned 30 degrees about the vertical axis heads 120.
        File.WriteAllText(sFolder & "/Scan 01.TXT", "<pose><rotation><w type=""Float"">0.96592582628907</w><x type=""Float"">0</x><y type=""Float"">0</y><z type=""Float"">0.25881904510252</z></rotation></pose>")
        Using frm As New frmUtils
            ' w = cos 15° and z = sin 15° describe a 30° turn, added to the 90 of the identity
            ' rotation.
            CallPrivate(frm, "BuildE57JFL", "DemoClouds", sFolder, sFolder & "/E57.JFL")
        End Using
        Assert.Equal("120.000", pelritoUtils.ExtractJSONfield("heading", File.ReadAllLines(sFolder & "/E57.JFL")(1)))
    End Sub

    ' Written to the Project3new tree with the size of the JPG above the JSON folder; a file
    ' that already has imageWidth is left alone.
    <Fact>
    Public Sub FixJsonAnnotationsAddsImageSizes()
        Dim sFolder As String = NewFolder() & "/Project3"
        Directory.CreateDirectory(sFolder & "/JSON")
        Using bm As New Bitmap(64, 48)
            bm.Save(sFolder & "/a.jpg", Imaging.ImageFormat.Jpeg)
        End Using
        File.WriteAllText(sFolder & "/JSON/a.json", "{""shapes"":[]}")
        ' Already has imageWidth.
        File.WriteAllText(sFolder & "/JSON/c.json", "{""imageWidth"":5}")
        Using frm As New frmUtils
            CallPrivate(frm, "UpdateImageSizes", sFolder)
        End Using
        ' The output goes to a sibling Project3new tree. company, imageWidth and imageHeight are
        ' appended in that order before the closing brace.
        Assert.Equal("{""shapes"":[],""company"":""fenmedor-mx"",""imageWidth"":64,""imageHeight"":48}", File.ReadAllText(sFolder & "new/JSON/a.json"))
        ' A file that already has imageWidth is not written to the new tree.
        Assert.False(File.Exists(sFolder & "new/JSON/c.json"))
    End Sub
End Class
