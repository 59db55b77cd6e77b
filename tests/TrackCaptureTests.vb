Imports telveLio

' Track, log and capture-system imports (jobs 31 to 41), each through a new JFLtoASCII with
' GPSCOORDSYS naming the built-in ITM. 53.35N 6.26W is ITM 715845.936, 734720.331.
Public Class TrackCaptureTests
    ''' <summary>
    ''' Tab separator used to build the tab-separated capture rows of the MX7 tests.
    ''' </summary>
    Private ReadOnly T As String = vbTab

    ''' <summary>
    ''' Writes the settings copy first, so the GPSCOORDSYS setting and the DALDARIX variable are in
    ''' place before any JFLtoASCII runs. It then returns a second, empty folder, so a job's inputs
    ''' and outputs never mix with the settings copy.
    ''' </summary>
    Private Shared Function Folder() As String
        NewDaldarix("GPSCOORDSYS=Integrated ITM")
        Return NewFolder()
    End Function

    Private Shared Function Lines(sFile As String) As String()
        Return File.ReadAllLines(sFile)
    End Function

    ''' <summary>
    ''' Each JFL line is one JSON object followed by a comma, so every check reads a single named
    ''' field from that line.
    ''' </summary>
    Private Shared Function F(sField As String, sLine As String) As String
        Return pelritoUtils.ExtractJSONfield(sField, sLine)
    End Function

    ''' <summary>
    ''' Parses a WKT point and compares only X and Y, each within 0.01. Z is ignored, so a
    ''' three-value POINT passes as well as a two-value one.
    ''' </summary>
    Private Shared Sub AssertAt(sWKT As String, dX As Double, dY As Double)
        Dim pt As New pelritoMaths.dPT3d(sWKT)
        Assert.Equal(dX, pt.X, 0.01)
        Assert.Equal(dY, pt.Y, 0.01)
    End Sub

    <Fact>
    Public Sub GPXtoLOGWritesGGALinesWithGridPosition()
        Dim sD = Folder()
        ' The metadata time differs from both point times, so the log can only get it right by
        ' taking times from each trkpt. The second point is 0.0001 degrees further on, 1.5 s
        ' later, and has a fractional second.
        File.WriteAllText(sD & "/t.gpx", "<gpx><metadata><time>2020-01-01T00:00:00Z</time></metadata><trk><trkseg>" &
            "<trkpt lat=""53.35"" lon=""-6.26""><time>2020-05-01T12:34:56Z</time></trkpt>" &
            "<trkpt lat=""53.3501"" lon=""-6.2601""><time>2020-05-01T12:34:57.5Z</time></trkpt></trkseg></trk></gpx>")
        Call New JFLtoASCII().GPXtoLOG(sD & "/t.gpx", sD & "/t.log")
        Dim sLog = Lines(sD & "/t.log")
        Assert.Equal(2, sLog.Length)
        ' 12:34:56 becomes 123456 with the colons dropped. The signed degrees are written
        ' unsigned, with N and W letters, and the fields that follow hold 1 and 99.
        Assert.StartsWith("$GPGGA,123456,53.35,N,6.26,W,1,99,", sLog(0))
        ' The fractional second survives as 123457.5.
        Assert.StartsWith("$GPGGA,123457.5,53.3501,N,6.2601,W,", sLog(1))
        ' Fields 15 and 16 of the split sentence are the grid easting and northing added after the
        ' standard fields. For 53.35N 6.26W they must give the class's ITM pair.
        AssertAt(sLog(0).Split(","c)(15) & " " & sLog(0).Split(","c)(16), 715845.936, 734720.331)
    End Sub

    <Fact>
    Public Sub LOGtoJFLWritesNodesInsideTheBoxAndOneLine()
        Dim sD = Folder()
        ' The rows are time, status, latitude and longitude. The middle row sits at 0,0.
        File.WriteAllLines(sD & "/run1.log", {"120000,A,53.35,-1.5", "120001,A,0,0", "120002,A,53.3501,-1.5001"})
        Assert.True(New JFLtoASCII().ConvertLOGtoJFL(sD & "/run1.log", sD & "/run1.jfl", ""))
        Dim sOut = Lines(sD & "/run1.jfl")
        ' Four lines: the header, a node for 120000, a node for 120002 and one line joining them.
        ' The 0,0 row adds nothing.
        Assert.Equal(4, sOut.Length)
        Assert.Equal("NODE", F("_CLASS", sOut(1)))
        Assert.Equal("120002", F("TIMESTAMP", sOut(2)))
        ' The line's class is the log file name without its extension.
        Assert.Equal("run1", F("_CLASS", sOut(3)))
        ' The line's _FOID follows the last node's.
        Assert.Equal(CLng(F("_FOID", sOut(2))) + 1, CLng(F("_FOID", sOut(3))))
        ' Exactly two vertices with no Z value. Both coordinates are positive even though the
        ' longitude was negative, so they are grid values, not degrees.
        Assert.Matches("^LINESTRING\([0-9.]+ [0-9.]+, [0-9.]+ [0-9.]+\)$", F("_GEOM", sOut(3)))
    End Sub

    ' Log positions (fields 15-17) run 0,100,200,300 along X; transitions at 100 (within 1 m) and 200.
    <Fact>
    Public Sub LOGtoPolyLineStatusLabelsSegmentsByTheirClosingTransition()
        Dim sD = Folder()
        ' Every sentence is identical except the appended fields, which put vertex i at x = i +
        ' 0.5, y = 0, z = 5. That gives vertices at 0.5, 100.5, 200.5 and 300.5.
        File.WriteAllLines(sD & "/r.log", {0, 100, 200, 300}.Select(Function(i) "$GPGGA,1,0,N,0,E,1,99,5.5,50,M,56.05,M,,*7E," & i & ".5,0,5").ToArray)
        ' Start at (100, 0.5) is about 0.71 m from vertex 100.5. Good sits exactly on vertex
        ' 200.5.
        Dim sStatus = {"{""name"":""s""},", "{""_CLASS"":""Start"",""_FOID"":""1"",""_GEOM"":""POINT(100 0.5)""},", "{""_CLASS"":""Good"",""_FOID"":""2"",""_GEOM"":""POINT(200.5 0)""},"}
        File.WriteAllLines(sD & "/s.jfl", sStatus)
        Assert.True(New JFLtoASCII().ConvertLOGtoPolyLineStatusJFL(sD & "/r.log", sD & "/s.jfl", sD & "/s2.jfl"))
        Dim sOut = Lines(sD & "/s2.jfl")
        ' The status file's three lines are copied through unchanged before any segment.
        Assert.Equal(sStatus, sOut.Take(3).ToArray)
        ' Six lines: the three copied lines plus one segment per stretch between transitions.
        Assert.Equal(6, sOut.Length)
        ' The first stretch runs from 0.5 to 100.5, written with three decimals and Z.
        Assert.Equal("LINESTRING(0.500 0.000 5.000,100.500 0.000 5.000)", F("_GEOM", sOut(3)))
        Assert.Equal("NA", F("VALUE", sOut(3)))
        ' The middle stretch, 100.5 to 200.5, carries the class of the Good transition.
        Assert.Equal("Good", F("VALUE", sOut(4)))
        Assert.Equal("LINESTRING(200.500 0.000 5.000,300.500 0.000 5.000)", F("_GEOM", sOut(5)))
        ' The stretch after the last transition has no closing transition, so its VALUE is empty.
        Assert.Equal("", F("VALUE", sOut(5)))
    End Sub

    <Fact>
    Public Sub XMLtoJFLReadsPositionalFields()
        Dim sD = Folder()
        ' Gully carries ID, X, Y, a GEOM element and Depth. Pole carries only ID, X and Y.
        File.WriteAllLines(sD & "/a.xml", {"<root>", " <Gully>", "  <ID>G1</ID>", "  <X>100.5</X>", "  <Y>200.25</Y>", "  <GEOM>x</GEOM>", "  <Depth>4</Depth>", " </Gully>",
                                         " <Pole>", "  <ID>P1</ID>", "  <X>1</X>", "  <Y>2</Y>", " </Pole>", "</root>"})
        Assert.True(New JFLtoASCII().ConvertXMLtoJFL(sD & "/a.xml", sD & "/a.jfl", ""))
        Dim sOut = Lines(sD & "/a.jfl")
        ' The header's fielduser holds a fixed value, not the empty third argument.
        Assert.Equal("FastMap Office", F("fielduser", sOut(0)))
        ' The whole line is pinned, so the key quoting matters. ID becomes _FOID and X/Y become a
        ' three-decimal POINT. The GEOM element is dropped, a fixed _STYLE is added, and Depth is
        ' kept as a quoted extra field.
        Assert.Equal("{_CLASS:""Gully"",_FOID:""G1"",_GEOM:""POINT(100.500 200.250)"",""_STYLE"":""Blue,3"",""Depth"":""4""},", sOut(1))
        ' Pole has no extra elements, so its line ends right after _STYLE.
        Assert.Equal("{_CLASS:""Pole"",_FOID:""P1"",_GEOM:""POINT(1.000 2.000)"",""_STYLE"":""Blue,3""},", sOut(2))
    End Sub

    <Fact>
    Public Sub JFLtoSegmentsCutsLinesAndKeepsShortOnesWhole()
        Dim sD = Folder()
        ' Kerb is 250 m long with a vertex at 50. Short is 50 m long. P is a point.
        File.WriteAllLines(sD & "/l.jfl", {"{""name"":""l""},", "{""_CLASS"":""Kerb"",""_FOID"":""42"",""_GEOM"":""LINESTRING(0 0,50 0,250 0)"",""A"":""b""},",
                                         "{""_CLASS"":""Short"",""_FOID"":""7"",""_GEOM"":""LINESTRING(0 0,0 50)""},", "{""_CLASS"":""P"",""_FOID"":""8"",""_GEOM"":""POINT(0 0)""},"})
        ' Cut length of 100 m.
        Call New JFLtoASCII().ConvertJFLtoSegments(sD & "/l.jfl", sD & "/seg.jfl", 100)
        Dim sOut = Lines(sD & "/seg.jfl")
        ' Three lines: two Kerb pieces and the whole Short line. Neither the header nor the point
        ' is written.
        Assert.Equal(3, sOut.Length)
        ' The first piece keeps the original vertex at 50 and ends at the 100 m cut. It gets a Z
        ' of 0, a -001 suffix on its _FOID, and the extra field A.
        Assert.Equal("{""_CLASS"":""Kerb"",""_FOID"":""42-001"",""_GEOM"":""LINESTRING(0.000 0.000 0.000,50.000 0.000 0.000,100.000 0.000 0.000)"",""A"":""b""},", sOut(0))
        ' The remaining 150 m comes out as a single piece, with no cut at 200.
        Assert.Equal("LINESTRING(100.000 0.000 0.000,250.000 0.000 0.000)", F("_GEOM", sOut(1)))
        Assert.Equal("42-002", F("_FOID", sOut(1)))
        ' Short is under the cut length and is kept whole, but it still gets the -001 suffix.
        Assert.Equal("7-001", F("_FOID", sOut(2)))
        Assert.Equal("LINESTRING(0.000 0.000 0.000,0.000 50.000 0.000)", F("_GEOM", sOut(2)))
    End Sub

    <Fact>
    Public Sub SplitJFLOnFieldWritesOneFilePerValue()
        Dim sD = Folder()
        ' Two features share the Road value A1/B. The third has a Road value containing " - ".
        File.WriteAllLines(sD & "/l.jfl", {ExportHelper.mkJobHeader("Drag", "u", ""), "{""_CLASS"":""Kerb"",""_FOID"":""42"",""Road"":""A1/B"",""LA"":""Cork""},",
                                         "{""_CLASS"":""Kerb"",""_FOID"":""43"",""Road"":""A2 - x"",""LA"":""Kerry""},", "{""_CLASS"":""Kerb"",""_FOID"":""44"",""Road"":""A1/B"",""LA"":""Cork""},"})
        Dim oJ As New JFLtoASCII
        oJ.SplitJFLOnField(sD & "/l.jfl", sD & "/out", "Road")
        ' A1/B becomes the file name A1 FS B, with an upper-case .JFL extension.
        Dim sOut = Lines(sD & "/out/A1 FS B.JFL")
        ' The new file's header takes the file name as its name.
        Assert.Equal("A1 FS B", F("name", sOut(0)))
        ' Both A1/B features land in that file, in input order.
        Assert.Equal({"42", "44"}, sOut.Skip(1).Select(Function(s) F("_FOID", s)).ToArray)
        ' A2 - x is cut back to A2, and that file holds its header and one feature.
        Assert.Equal(2, Lines(sD & "/out/A2.JFL").Length)
        ' The backslash makes a subfolder from LA, and the hyphen joins the Road and _FOID values
        ' in the file name. A2 - x therefore gives Kerry/A2-43.JFL.
        oJ.SplitJFLOnField(sD & "/l.jfl", sD & "/out2", "LA\Road-_FOID")
        Assert.Equal("43", F("_FOID", Lines(sD & "/out2/Kerry/A2-43.JFL")(1)))
        ' Each feature has its own _FOID, so no two share a file, which gives three files.
        Assert.Equal(3, Directory.GetFiles(sD & "/out2", "*.JFL", SearchOption.AllDirectories).Length)
    End Sub

    ' Rows: a full one, one without any position, one with a character beyond ASCII (read as "?").
    <Fact>
    Public Sub MX7toJFLProjectsRowsAndCountsThoseWithoutPosition()
        Dim sD = Folder()
        ' The part of the file name before ~ (run1) is the session key and the batch prefix. Row
        ' two has empty position cells.
        File.WriteAllLines(sD & "/run1~b.csv", {"gps_seconds[s]" & T & "latitude[deg]" & T & "longitude[deg]" & T & "altitude_ellipsoidal[m]" & T & "panorama_file_name" & T & "heading[deg]",
            "1272000017" & T & "53.35" & T & "-6.26" & T & "60" & T & "Proj_Run_000012_Cam_Fwd.jpg" & T & "90",
            "1272000018" & T & T & T & T & "Proj_Run_001_000013_Lane2_Cam.jpg" & T & "91",
            "1272000019" & T & "53.35" & T & "-6.26" & T & "60" & T & "Kü_Run_000014_Cam.jpg" & T & "92"})
        ' Maps run1 to vehicle configuration VC7.
        File.WriteAllLines(sD & "/SessionConfigs.txt", {"run1=VC7"})
        Dim oJ As New JFLtoASCII
        ' The text after the comma in the user argument becomes userreference.
        Assert.True(oJ.ConvertMX7toJFL(sD & "/run1~b.csv", sD & "/out/run1.jfl", "me,ref", False))
        ' Only the positionless row is counted. The message is compared exactly as written.
        Assert.Equal("1 null coorindate records imported", oJ.GetAnyConversionWarning())
        Dim sOut = Lines(sD & "/out/run1.jfl")
        Assert.Equal("ref", F("userreference", sOut(0)))
        ' _FOID is the GPS seconds value. PanoNum is 000012 without its leading zeros. PanoBatch
        ' is run1/ plus the image name up to its number. Altitude 60 is written as Z with three
        ' decimals.
        Assert.Equal({"1272000017", "MX", "2020-04-27 05:20:00", "90", "VC7", "12", "run1/Proj_Run", "60.000"},
                     {"_FOID", "_CLASS", "DateStamp", "heading", "VehConf", "PanoNum", "PanoBatch", "Z"}.Select(Function(s) F(s, sOut(1))).ToArray)
        AssertAt(F("_GEOM", sOut(1)), 715845.936, 734720.331)
        ' A row without a position is still written, at POINT(0 0).
        Assert.Equal("POINT(0 0)", F("_GEOM", sOut(2)))
        ' In this name the six-digit number becomes XXXXXX in the batch, Lane2 is kept, and the
        ' trailing _Cam is dropped.
        Assert.Equal("run1/Proj_Run_001_XXXXXX_Lane2", F("PanoBatch", sOut(2)))
        Assert.Equal("13", F("PanoNum", sOut(2)))
        ' File.WriteAllLines writes ü as two UTF-8 bytes, so it arrives as two unreadable
        ' characters, and each shows as a hyphen in the batch.
        Assert.Equal("run1/K--_Run", F("PanoBatch", sOut(3)))
    End Sub

    ' MX8 rows (T3DFrameNo header) keep their grid position and turn the heading; Kelly's system
    ' builds the batch from the folders.
    <Fact>
    Public Sub MX7toJFLReadsMX8RowsAndKellysFolders()
        Dim sD = Folder()
        ' The X, Y and Z columns are already grid values. The second image has an L after its
        ' number.
        File.WriteAllLines(sD & "/run2.csv", {"T3DFrameNo,GpsSeconds,X-Sensor,Y-Sensor,Z-Sensor,H-Veh,P-Veh,R-Veh,ImageName", "1,1272000017,715830.1,734697.2,12.5,90,1,2,Proj_Run_0012.jpg", "2,1272000018,715831,734698,12.5,90,1,2,Proj_Run_0015L.jpg"})
        Directory.CreateDirectory(sD & "/PC_run2")
        Directory.CreateDirectory(sD & "/BD_run2")
        ' A BD image exists only for frame 0012.
        File.WriteAllText(sD & "/BD_run2/BD_Proj_Run_0012.JPG", "")
        Assert.True(New JFLtoASCII().ConvertMX7toJFL(sD & "/run2.csv", sD & "/out/run2.jfl", "me", False))
        Dim sRow = Lines(sD & "/out/run2.jfl")(1)
        ' Grid positions are kept as they are, not projected again.
        Assert.Equal("POINT(715830.100 734697.200 12.500)", F("_GEOM", sRow))
        ' Heading 90 becomes 270.000, while pitch and roll pass through. VehConf is -1 because
        ' this folder has no SessionConfigs entry.
        Assert.Equal({"270.000", "1", "2", "12", "run2/Proj_Run", "MX8", "-1"}, {"heading", "pitch", "roll", "PanoNum", "PanoBatch", "pointcloud", "VehConf"}.Select(Function(s) F(s, sRow)).ToArray)
        ' Slashes are normalised only for the comparison, since the field may use either
        ' separator.
        Assert.Equal("BD_run2\BD_Proj_Run_0012.JPG", F("BD", sRow).Replace("/", "\"))
        ' The letter after the number is dropped, so 0015L gives 15.
        Assert.Equal("15", F("PanoNum", Lines(sD & "/out/run2.jfl")(2)))
        ' run3 is the same file with every field quoted, and it must give the same results.
        File.WriteAllLines(sD & "/run3.csv", File.ReadAllLines(sD & "/run2.csv").Select(Function(s) """" & s.Replace(",", """,""") & """"))
        Assert.True(New JFLtoASCII().ConvertMX7toJFL(sD & "/run3.csv", sD & "/out/run3.jfl", "me", False))
        Assert.Equal({"POINT(715830.100 734697.200 12.500)", "270.000", "12"}, {"_GEOM", "heading", "PanoNum"}.Select(Function(s) F(s, Lines(sD & "/out/run3.jfl")(1))).ToArray)

        ' The CSV sits five levels down, with an extra folder x between Proj and Road. The last
        ' argument True selects the folder-built batch.
        Dim sF = sD & "/Client/Proj/x/Road/Dir"
        Directory.CreateDirectory(sF)
        File.WriteAllLines(sF & "/r.csv", {"gps_seconds[s]" & T & "latitude[deg]" & T & "longitude[deg]" & T & "panorama_file_name", "1" & T & "53.35" & T & "-6.26" & T & "Proj_Run_000012_Cam.jpg"})
        File.WriteAllLines(sF & "/SessionConfigs.txt", {"Client/MX7/Proj/Road/Dir=VCK"})
        Assert.True(New JFLtoASCII().ConvertMX7toJFL(sF & "/r.csv", sD & "/out/r.jfl", "me", True))
        sRow = Lines(sD & "/out/r.jfl")(1)
        ' The project, road, section and direction come from the folder names, skipping x. The
        ' batch follows the SessionConfigs key, which has MX7 after Client.
        Assert.Equal({"Telberio-MX7", "VCK", "Client/MX7/Proj/Road/Dir/Proj_Run", "Client", "Proj", "Road", "Dir"},
                     {"_CLASS", "VehConf", "PanoBatch", "Project", "Road", "Section", "Direction"}.Select(Function(s) F(s, sRow)).ToArray)
    End Sub

    <Fact>
    Public Sub iStartoJFLProjectsRowsAndCountsThoseWithoutPosition()
        Dim sD = Folder()
        ' A blank line and a row without lat, lon and altitude follow the full row.
        File.WriteAllLines(sD & "/ist1.csv", {"systemtime_sec,lat,lon,altitude,frame_index,heading", "1017,53.35,-6.26,60,5,10", "", "1018,,,,6,11"})
        File.WriteAllLines(sD & "/SessionConfigs.txt", {"ist1=VCI"})
        Dim oJ As New JFLtoASCII
        Assert.True(oJ.ConvertiStartoJFL(sD & "/ist1.csv", sD & "/out/ist1.jfl", "me", False))
        ' Only the positionless row is counted; the blank line is not.
        Assert.Equal("1 null coorindate records imported", oJ.GetAnyConversionWarning())
        Dim sOut = Lines(sD & "/out/ist1.jfl")
        ' Three lines: the header and two rows. The blank line writes nothing.
        Assert.Equal(3, sOut.Length)
        ' DateStamp is 1000 seconds from its zero point, 17 less than the row's 1017. PanoNum is
        ' frame_index, and the batch ends in a fixed pano.
        Assert.Equal({"1017", "1970-01-01 00:16:40", "10", "VCI", "5", "ist1/pano"}, {"_FOID", "DateStamp", "heading", "VehConf", "PanoNum", "PanoBatch"}.Select(Function(s) F(s, sOut(1))).ToArray)
        AssertAt(F("_GEOM", sOut(1)), 715845.936, 734720.331)
        Assert.Equal("POINT(0 0)", F("_GEOM", sOut(2)))
    End Sub

    <Fact>
    Public Sub PegasustoJFLTakesCaptureDateFromFileName()
        Dim sD = Folder()
        ' Semicolon-separated. Start angle is in radians: 1.5708 is about 90.0002 degrees and
        ' 3.1416 about 180.0004, which are written as 90 and 180.
        File.WriteAllLines(sD & "/20200501~a.csv", {"Time;X1;Y1;Z1;Start angle;Image filename;Speed", "1588291200;715830;734697;10;1.5708;Cam-ab-0042.jpg;12", "", "1588291201;;;;3.1416;Cam-ab-0043.jpg;13"})
        File.WriteAllLines(sD & "/SessionConfigs.txt", {"20200501=VCP"})
        Dim oJ As New JFLtoASCII
        ' The text after the comma becomes userreference.
        Assert.True(oJ.ConvertPegasustoJFL(sD & "/20200501~a.csv", sD & "/out/p.jfl", "me,cloud", False))
        Assert.Equal("1 null coorindate records imported", oJ.GetAnyConversionWarning())
        Dim sOut = Lines(sD & "/out/p.jfl")
        Assert.Equal("cloud", F("userreference", sOut(0)))
        ' PanoNum is 42 from Cam-ab-0042.jpg. The batch keeps the image prefix together with its
        ' trailing hyphen, and Speed passes through.
        Assert.Equal({"POINT(715830.000 734697.000 10.000)", "2020-04-30 23:59:43", "12", "VCP", "90", "42", "20200501/Cam-ab-"},
                     {"_GEOM", "DateStamp", "Speed", "VehConf", "Heading", "PanoNum", "PanoBatch"}.Select(Function(s) F(s, sOut(1))).ToArray)
        Assert.Equal("POINT(0 0)", F("_GEOM", sOut(2)))
        ' The heading is still written for a row without a position.
        Assert.Equal("180", F("Heading", sOut(2)))
    End Sub

    <Fact>
    Public Sub PegasustoJFL2TakesCaptureDateFromFolderAndCloudFromLas()
        Dim sD = Folder()
        ' The CSV's folder is two levels below a folder named 20200502~a, so this session key is
        ' taken from a folder, not from the CSV's name.
        Dim sF = sD & "/20200502~a/Track/Run"
        Directory.CreateDirectory(sF)
        ' Comma-separated, with a day-first Date column. The first image name carries a full
        ' Windows path that must be stripped.
        File.WriteAllLines(sF & "/ext.csv", {"Time,Date,GPSTime,X1,Y1,Z1,PITCH,ROLL,HEADING,Image filename,CloudID",
            "12:00:00,02/05/2020,999,100,100,10,1.5,2.5,7,C:\a\AB-CD-0042.jpg,x", "12:00:01,02/05/2020,1000,110,100,10,1.5,2.5,7,AB-CD-0043.jpg,x"})
        File.WriteAllLines(sF & "/SessionConfigs.txt", {"20200502=VCP2"})
        ' A .las file beside the CSV supplies the CloudID, in place of the CSV's x.
        File.WriteAllText(sF & "/cloud7.las", "")
        ' This import splits the user reference at ~, not at a comma.
        Assert.True(New JFLtoASCII().ConvertPegasustoJFL2(sF & "/ext.csv", sD & "/out/p2.jfl", "me~c2", False))
        Dim sOut = Lines(sD & "/out/p2.jfl")
        Assert.Equal("c2", F("userreference", sOut(0)))
        ' _FOID is PGT- plus GPSTime. The HEADING column's 7 is not the heading written. The batch
        ' joins the folder date, the image prefix without its hyphens, and then the prefix itself.
        Assert.Equal({"PGT-999", "POINT(100.000 100.000 10.000)", "2020-05-02 12:00:00", "cloud7", "VCP2", "45", "1.5", "42", "20200502-ABCD/AB-CD-"},
                     {"_FOID", "_GEOM", "DateStamp", "CloudID", "VehConf", "Heading", "Pitch", "PanoNum", "PanoBatch"}.Select(Function(s) F(s, sOut(1))).ToArray)
        ' The second row, 10 m along X from the first, heads 90.
        Assert.Equal("90", F("Heading", sOut(2)))
    End Sub

    <Fact>
    Public Sub LLJFLtoJFLProjectsPolygons()
        Dim sD = Folder()
        ' The polygon ring has three vertices and is not closed.
        File.WriteAllLines(sD & "/ll.jfl", {"{""name"":""ll""},", "{""_CLASS"":""Area"",""_FOID"":""1"",""_GEOM"":""POLYGON((-6.26 53.35,-6.25 53.35,-6.25 53.36))""},", "{""_CLASS"":""Pt"",""_FOID"":""2"",""_GEOM"":""POINT(-6.26 53.35)""},"})
        Assert.True(New JFLtoASCII().ConvertLLJFLtoJFL(sD & "/ll.jfl", sD & "/en.jfl", "u"))
        Dim sOut = Lines(sD & "/en.jfl")
        ' The header is copied unchanged.
        Assert.Equal("{""name"":""ll""},", sOut(0))
        Dim lPTs As New List(Of pelritoMaths.dPT3d)
        ' Four points come back from three vertices, so the ring is written closed.
        Assert.Equal(4, pelritoMaths.WKTtoPTS(F("_GEOM", sOut(1)), lPTs))
        Assert.StartsWith("POLYGON((", F("_GEOM", sOut(1)))
        AssertAt(lPTs(0).asWKT, 715845.936, 734720.331)
        ' The closing vertex projects to the same ITM pair as the first.
        AssertAt(lPTs(3).asWKT, 715845.936, 734720.331)
        ' The point stays in degrees; only the polygon is projected.
        Assert.Equal("POINT(-6.26 53.35)", F("_GEOM", sOut(2)))
    End Sub

    ' A CSV that cannot be opened is reported as locked through eProgress, and the job returns False.
    <Fact>
    Public Sub CaptureImportsReportAnUnreadableCSV()
        Dim sD = Folder()
        Dim oJ As New JFLtoASCII
        Dim lMsgs As New List(Of String)
        ' Collects every progress message so the count below can be checked.
        AddHandler oJ.eProgress, Sub(sMsg) lMsgs.Add(sMsg)
        Assert.False(oJ.ConvertMX7toJFL(sD & "/none.csv", sD & "/out/a.jfl", "me", False))
        Assert.False(oJ.ConvertiStartoJFL(sD & "/none.csv", sD & "/out/b.jfl", "me", False))
        Assert.False(oJ.ConvertPegasustoJFL(sD & "/none.csv", sD & "/out/c.jfl", "me", False))
        Assert.False(oJ.ConvertPegasustoJFL2(sD & "/none.csv", sD & "/out/d.jfl", "me", False))
        ' Exactly four matches, one per job.
        Assert.Equal(4, lMsgs.Where(Function(s) s = sD & "/none.csv is Locked, unable to convert at this time").Count)
        ' A run that fails later (seconds in microseconds, or an output that cannot be opened) leaves both files closed.
        File.WriteAllLines(sD & "/us.csv", {"T3DFrameNo,GpsSeconds,X-Sensor,Y-Sensor", "1,1272000017000000,715830,734697"})
        Assert.False(oJ.ConvertMX7toJFL(sD & "/us.csv", sD & "/out/us.jfl", "me", False))
        ' The header written before the failure can be read back, so the output is not held open.
        Assert.Single(Lines(sD & "/out/us.jfl"))
        ' A folder with the output's name, so the output file cannot be opened.
        Directory.CreateDirectory(sD & "/out/dir.jfl")
        Assert.False(oJ.ConvertMX7toJFL(sD & "/us.csv", sD & "/out/dir.jfl", "me", False))
        ' This append only succeeds if no failed run still holds the input CSV open.
        File.AppendAllText(sD & "/us.csv", "")
    End Sub
End Class
