Imports telveLio

' The DXF, MID/MIF, viewer link and survey certificate jobs (JOBS.md 24 to 30), each run as a
' calling program runs it: a new JFLtoASCII, its public method, settings in the DaldaRix folder.
Public Class DxfMifTests
    ' Points, a line, a polygon and laser dimensions of 2 and 3 points, in ITM metres round the
    ' Spire of Dublin (715830, 734697).
    Private Shared Function MakeJFL(sFolder As String) As String
        ' Writes a header line and six features: two hydrants, where only LE-53 has Mode and a
        ' capture date; a three-vertex main; a closed four-vertex building; and lasers of two and
        ' three vertices. Each line ends in a comma, as the readers expect of JFL records.
        Dim sJFL As String = Path.Combine(sFolder, "job.jfl")
        File.WriteAllLines(sJFL, {"{""name"":""job""},",
            "{""_CLASS"":""Hydrant"",""_FOID"":""LE-53"",""_GEOM"":""POINT(715830 734697 12.5)"",""Depth"":""1.2"",""Mode"":""RD8K"",""CapturedDate"":""12/05/2021 10:30""},",
            "{""_CLASS"":""Hydrant"",""_FOID"":""LE-54"",""_GEOM"":""POINT(715840 734700 12)"",""Depth"":""0.5""},",
            "{""_CLASS"":""Water Main"",""_FOID"":""W1"",""_GEOM"":""LINESTRING(715800 734600 10,715850 734650 11,715900 734640 12)"",""Size"":""100""},",
            "{""_CLASS"":""Building"",""_FOID"":""B1"",""_GEOM"":""POLYGON((715700 734500 0,715720 734500 0,715720 734520 0,715700 734500 0))""},",
            "{""_CLASS"":""Laser"",""_FOID"":""L1"",""_GEOM"":""LINESTRING(715700 734500 0,715710 734505 1)""},",
            "{""_CLASS"":""Laser"",""_FOID"":""L2"",""_GEOM"":""LINESTRING(715700 734500 0,715710 734505 1,715720 734500 0)""},"})
        Return sJFL
    End Function

    ' The features of a JFL, header line left out.
    Private Shared Function Features(sJFL As String) As List(Of String)
        ' Only lines with a non-empty _CLASS count as features, so the header line and any blank
        ' line drop out and feature order follows the file.
        Return File.ReadAllLines(sJFL).Where(Function(s) pelritoUtils.ExtractJSONfield("_CLASS", s) <> "").ToList
    End Function

    Private Shared Function Field(sName As String, lFeatures As List(Of String)) As String()
        ' Returns one value per feature, in feature order, with an empty string where a feature
        ' lacks the field, so arrays from different fields line up by index.
        Return lFeatures.Select(Function(s) pelritoUtils.ExtractJSONfield(sName, s)).ToArray
    End Function

    ' An ASCII DXF is pairs of lines, a numeric group code then its value, ending with the EOF pair;
    ' no value may keep a template marker.
    Private Shared Function DxfPairs(sDXF As String) As List(Of String)
        ' Splits on CRLF only, so a writer that used bare LF would leave one long line and fail
        ' the group code check below.
        Dim sLines() As String = File.ReadAllText(sDXF).Split({vbCrLf}, StringSplitOptions.None)
        ' A file that ends with CRLF leaves a final empty element; the loop bound below steps over
        ' it. For example, "0", "EOF", "" gives Length 3, so only i = 0 is read.
        Assert.Equal("", sLines.Last)
        Dim lPairs As New List(Of String)
        For i As Integer = 0 To sLines.Length - 3 Step 2
            ' Group codes may carry padding (for example "  0"), which TryParse accepts; the pair
            ' key trims it so lookups match "0|POINT".
            Assert.True(Integer.TryParse(sLines(i), 0), "group code line " & i & ": " & sLines(i))
            ' Any "{" left in a value means a template placeholder was not filled in.
            Assert.DoesNotContain("{", sLines(i + 1))
            lPairs.Add(sLines(i).Trim & "|" & sLines(i + 1))
        Next
        Assert.Equal("0|EOF", lPairs.Last)
        Return lPairs
    End Function

    Private Shared Function Count(lPairs As List(Of String), sPair As String) As Integer
        ' Counts exact matches of a "code|value" key, so "0|POINT" does not count "0|POLYLINE".
        Return lPairs.Where(Function(s) s = sPair).Count
    End Function

    ' The closed flag (group 70) of each POLYLINE.
    Private Shared Function PolylineFlags(lPairs As List(Of String)) As String()
        ' For each POLYLINE, takes the first group 70 at or after it, which is the polyline's own
        ' flag when the header carries one.
        Return Enumerable.Range(0, lPairs.Count).Where(Function(i) lPairs(i) = "0|POLYLINE").Select(Function(i) lPairs.Skip(i).First(Function(s) s.StartsWith("70|"))).ToArray
    End Function

    <Fact>
    Public Sub JflToDxfWritesValidDxfThatReadsBack()
        ' Default settings, so the writer uses its 3D output and no blocks; the second test turns
        ' both of these around.
        NewDaldarix()
        Dim sFolder As String = NewFolder(), sDXF As String = Path.Combine(sFolder, "job.dxf"), sErr As String = ""
        ' A fresh converter for each run, as a calling program would do; sErr collects any
        ' message.
        Assert.True(New telveLio.JFLtoASCII().ConvertJFLtoDXF(MakeJFL(sFolder), sDXF, sErr))
        Dim lPairs As List(Of String) = DxfPairs(sDXF)
        ' The two hydrants are written as POINT entities.
        Assert.Equal(2, Count(lPairs, "0|POINT"))
        ' The main and the building; each laser is a dimension or nothing, never a POLYLINE.
        Assert.Equal(2, Count(lPairs, "0|POLYLINE"))
        ' Only a laser of exactly two points is a dimension; the three-point one writes nothing.
        Assert.Equal(1, Count(lPairs, "0|DIMENSION"))
        ' In the DXF POLYLINE flag, 8 marks a 3D polyline and 1 marks a closed one, so the open
        ' main gives 8 and the building gives 8 + 1 = 9.
        Assert.Equal({"70|8", "70|9"}, PolylineFlags(lPairs))
        ' Each layer entry is whole, the last one too.
        Assert.Equal(Count(lPairs, "0|LAYER"), Count(lPairs, "6|CONTINUOUS"))
        ' The layer name is the class upper-cased with its space turned into an underscore, "Water
        ' Main" to "WATER_MAIN".
        Assert.Contains("2|WATER_MAIN", lPairs)
        ' Handles are unique and the seed is past them all.
        Dim lHandles As List(Of Integer) = lPairs.Where(Function(s) s.StartsWith("5|")).Select(Function(s) Convert.ToInt32(s.Substring(2), 16)).ToList
        ' Handles are parsed as hexadecimal. The first group 5 in the file is the header's seed,
        ' and every later one belongs to an object.
        Assert.Equal(lHandles.Count, lHandles.Distinct.Count)
        ' If the largest object handle is &H2A, the seed must read &H2B, so anything that adds
        ' objects must also move the seed.
        Assert.Equal(lHandles.Skip(1).Max + 1, lHandles.First)

        Dim sBack As String = Path.Combine(sFolder, "back.jfl")
        ' The reader is a second fresh instance, so nothing carries over from the write except the
        ' file itself.
        Assert.True(New telveLio.JFLtoASCII().ConvertDXFtoJFL(sDXF, sBack, "me"))
        Dim sClasses() As String = Field("_CLASS", Features(sBack))
        ' Read-back classes are layer plus "_" plus the entity kind. A dimension comes back as two
        ' features, _Dim and _Dimb. The text labels written beside the hydrants come back as TEXT
        ' features and are filtered out here.
        Assert.Equal({"HYDRANT_Point", "HYDRANT_Point", "WATER_MAIN_Polyline", "BUILDING_Polygon", "LASER_Dim", "LASER_Dimb"}, sClasses.Where(Function(s) s <> "TEXT").ToArray)
        ' Coordinates come back with three decimals, so 12.5 reads as 12.500.
        Assert.Contains("POINT(715830.000 734697.000 12.500)", Field("_GEOM", Features(sBack)))
        ' The hydrant's FOID was written as a text label and returns in TEXTSTR.
        Assert.Contains("LE-53", Field("TEXTSTR", Features(sBack)))
    End Sub

    <Fact>
    Public Sub MasterSettingsPickBlockAnd2DTemplates()
        NewDaldarix()
        Dim sFolder As String = NewFolder(), sDXF As String = Path.Combine(sFolder, "job.dxf"), sErr As String = ""
        ' A master settings file in JSON form, named through DXFCONFIG below, switches on blocks
        ' and switches off 3D.
        File.WriteAllText(Path.Combine(sFolder, "master.txt"), "{""EXPORTBLOCKS"":""True"",""EXPORT3D"":""False""}")
        Dim oJob As New telveLio.JFLtoASCII
        ' The setting must be given before the conversion call to take effect on it.
        oJob.SetConversionSetting("DXFCONFIG", Path.Combine(sFolder, "master.txt"))
        Assert.True(oJob.ConvertJFLtoDXF(MakeJFL(sFolder), sDXF, sErr))
        Dim lPairs As List(Of String) = DxfPairs(sDXF)
        ' Eight block definitions are written with blocks on, but only the two hydrants use one,
        ' giving two INSERTs.
        Assert.Equal(8, Count(lPairs, "0|BLOCK"))
        Assert.Equal(2, Count(lPairs, "0|INSERT"))
        ' No group 70 with value 32 may appear anywhere in the 2D output.
        Assert.Equal(0, Count(lPairs, "70|32"))
        ' With 3D off, the 8 bit is gone: the open main gives 0 and the closed building gives 1.
        Assert.Equal({"70|0", "70|1"}, PolylineFlags(lPairs))
        Dim sBack As String = Path.Combine(sFolder, "back.jfl")
        Assert.True(New telveLio.JFLtoASCII().ConvertDXFtoJFL(sDXF, sBack, "me"))
        ' Each INSERT read back keeps its block name in CADBlock.
        Assert.Equal(2, Field("CADBlock", Features(sBack)).Where(Function(s) s = "Symbol1").Count)
    End Sub

    <Fact>
    Public Sub DxfReaderTakesEachEntityAndDropsPaperSpace()
        NewDaldarix()
        Dim sFolder As String = NewFolder(), sDXF As String = Path.Combine(sFolder, "in.dxf"), sJFL As String = Path.Combine(sFolder, "in.jfl")
        ' A hand-built file with CRLF line ends. It has model space entities in grid coordinates,
        ' an ELLIPSE, a point at (50, 60) and an MTEXT, and none of the last three appears in the
        ' expected classes.
        File.WriteAllText(sDXF, String.Join(vbCrLf, {"0", "SECTION", "2", "ENTITIES",
            "0", "POINT", "8", "Poles", "10", "700100", "20", "700200", "30", "5",
            "0", "LINE", "8", "Kerb", "10", "700000", "20", "700000", "11", "700010", "21", "700000",
            "0", "LWPOLYLINE", "8", "Fence", "70", "1", "10", "700000", "20", "700000", "10", "700010", "20", "700000", "10", "700010", "20", "700010",
            "0", "POLYLINE", "8", "Wall", "66", "1", "10", "0", "20", "0", "0", "VERTEX", "8", "Wall", "10", "700000", "20", "700000",
            "0", "VERTEX", "8", "Wall", "10", "700020", "20", "700000", "0", "SEQEND", "8", "Wall",
            "0", "ARC", "8", "Curb", "10", "700050", "20", "700050", "40", "10", "50", "0", "51", "90",
            "0", "CIRCLE", "8", "Tree", "10", "700060", "20", "700060", "40", "2",
            "0", "SPLINE", "8", "Ditch", "11", "700000", "21", "700000", "31", "0", "11", "700005", "21", "700003", "31", "0",
            "0", "ELLIPSE", "8", "Notes", "10", "700000", "20", "700000", "11", "5", "21", "0", "40", "0.5",
            "0", "TEXT", "8", "Notes", "10", "700001", "20", "700002", "40", "2.5", "1", "Hello", "50", "45",
            "0", "DIMENSION", "8", "Dims", "10", "700010", "20", "700000", "11", "700005", "21", "700001", "13", "700000", "23", "700000", "14", "700010", "24", "700000",
            "0", "POINT", "8", "Sheet", "10", "50", "20", "60",
            "0", "MTEXT", "8", "Point", "10", "700003", "20", "700004", "1", "Note",
            "0", "ENDSEC", "0", "EOF", ""}))
        ' The "me" argument is passed to every DXF and MID reader call in these tests.
        Assert.True(New telveLio.JFLtoASCII().ConvertDXFtoJFL(sDXF, sJFL, "me"))
        Dim lFeatures As List(Of String) = Features(sJFL)
        ' One feature per entity taken, in file order. The LWPOLYLINE is named Wideline and the
        ' old-style POLYLINE with VERTEX and SEQEND is named Polyline.
        Assert.Equal({"Poles_Point", "Kerb_Line", "Fence_Wideline", "Wall_Polyline", "Curb_Arc", "Tree_Circle", "Ditch_Spline", "TEXT", "Dims_Dim", "Dims_Dimb"}, Field("_CLASS", lFeatures))
        Dim sGeom() As String = Field("_GEOM", lFeatures)
        Assert.Equal("POINT(700100.000 700200.000 5.000)", sGeom(0))
        ' The closed LWPOLYLINE (70 = 1) repeats its first vertex at the end, and a missing Z
        ' reads as 0.
        Assert.EndsWith(",700000.000 700000.000 0.000)", sGeom(2))
        ' The arc runs anticlockwise from east of its centre to north of it, a point every 5 degrees.
        Dim lArc As New List(Of pelritoMaths.dPT3d)
        ' Radius 10 from 0 to 90 degrees in 5-degree steps gives 90 / 5 + 1 = 19 points: it starts
        ' at (700050 + 10, 700050) and ends at (700050, 700050 + 10).
        Assert.Equal(19, pelritoMaths.WKTtoPTS(sGeom(4), lArc))
        Assert.Equal("700060.000 700050.000 0.000", lArc.First.asWKTcoord)
        Assert.Equal("700050.000 700060.000 0.000", lArc.Last.asWKTcoord)
        ' The circle of radius 2 comes back as 11 points.
        Assert.Equal(11, pelritoMaths.WKTtoPTS(sGeom(5), lArc))
        Assert.Equal("Hello", pelritoUtils.ExtractJSONfield("TEXTSTR", lFeatures(7)))
        ' The rotation of 45 is written with one decimal.
        Assert.Equal("45.0", pelritoUtils.ExtractJSONfield("TEXTROT", lFeatures(7)))
        ' The dimension's first feature runs from the group 11/21 point to the group 13/23 point.
        Assert.Equal("LINESTRING(700005.000 700001.000 0.000,700000.000 700000.000 0.000)", sGeom(8))
        ' A file that ends inside an entity fails and leaves both files free.
        File.WriteAllText(sDXF, String.Join(vbCrLf, {"0", "SECTION", "2", "ENTITIES", "0", "POINT", "8", "Poles", "10"}))
        ' The truncated file stops after a group code that has no value.
        Assert.False(New telveLio.JFLtoASCII().ConvertDXFtoJFL(sDXF, sJFL, "me"))
        ' Opening with FileShare.None throws while any handle is still open, so these two lines
        ' prove the failed read closed both the input and the output.
        File.Open(sDXF, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        File.Open(sJFL, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
    End Sub

    <Fact>
    Public Sub DxfReaderOnOneCadLayerBendsBulgesAndKeepsTextLayer()
        ' With the single CAD layer setting, the layer and kind go into CADLayer rather than being
        ' the class.
        NewDaldarix("USESINGLECADLAYER=1")
        Dim sFolder As String = NewFolder(), sDXF As String = Path.Combine(sFolder, "in.dxf"), sJFL As String = Path.Combine(sFolder, "in.jfl")
        ' An open line whose second segment is a half circle, and a closed square with one corner
        ' rounded by a quarter circle; the text keeps its layer as the lines do.
        File.WriteAllText(sDXF, String.Join(vbCrLf, {"0", "SECTION", "2", "ENTITIES",
            "0", "LWPOLYLINE", "8", "Kerb", "70", "0", "10", "700000", "20", "700000", "10", "700010", "20", "700000", "42", "1",
            "10", "700010", "20", "700010", "10", "700000", "20", "700010",
            "0", "LWPOLYLINE", "8", "Plot", "70", "1", "10", "700000", "20", "700000", "10", "700008", "20", "700000", "42", "0.414213562373095",
            "10", "700010", "20", "700002", "10", "700010", "20", "700010", "10", "700000", "20", "700010",
            "0", "TEXT", "8", "Notes", "10", "700001", "20", "700002", "1", "Hello",
            "0", "ENDSEC", "0", "EOF", ""}))
        Assert.True(New telveLio.JFLtoASCII().ConvertDXFtoJFL(sDXF, sJFL, "me"))
        ' Features are read once for geometry and again in the next line for CADLayer; both read
        ' the same file.
        Dim sGeom() As String = Field("_GEOM", Features(sJFL))
        ' Text keeps its bare layer name with no kind suffix.
        Assert.Equal({"Kerb_Wideline", "Plot_WidePoly", "Notes"}, Field("CADLayer", Features(sJFL)))
        Dim lLine As New List(Of pelritoMaths.dPT3d), lPlot As New List(Of pelritoMaths.dPT3d)
        ' Bulge 1 is tan(180/4), a half circle, split at 5 degrees into 36 segments, which is 35
        ' points added to the 4 vertices. Point 19 = 1 + 18 is the far side of the arc, at the
        ' centre (700010, 700005) plus radius 5, and the next vertex lands at 1 + 36 = 37.
        Assert.Equal(4 + 35, pelritoMaths.WKTtoPTS(sGeom(0), lLine))
        Assert.Equal({"700000.000 700000.000 0.000", "700010.000 700000.000 0.000", "700015.000 700005.000 0.000", "700010.000 700010.000 0.000", "700000.000 700010.000 0.000"},
                     {lLine(0).asWKTcoord, lLine(1).asWKTcoord, lLine(19).asWKTcoord, lLine(37).asWKTcoord, lLine(38).asWKTcoord})
        ' Bulge 0.4142 is tan(90/4), a quarter turn in 18 steps, adding 17 points to 5 vertices
        ' and the closing one. Point 10 = 1 + 9 is the midpoint, at centre (700008, 700002) plus 2
        ' at minus 45 degrees, which is (700009.414, 700000.586). Point 19 = 1 + 18 ends the arc
        ' at (700010, 700002).
        Assert.Equal(6 + 17, pelritoMaths.WKTtoPTS(sGeom(1), lPlot))
        Assert.Equal({"700000.000 700000.000 0.000", "700008.000 700000.000 0.000", "700009.414 700000.586 0.000", "700010.000 700002.000 0.000", "700000.000 700000.000 0.000"},
                     {lPlot(0).asWKTcoord, lPlot(1).asWKTcoord, lPlot(10).asWKTcoord, lPlot(19).asWKTcoord, lPlot(22).asWKTcoord})
    End Sub

    <Fact>
    Public Sub RemovePaperSpaceOnlyWhenBothSpacesPresent()
        Dim sFolder As String = NewFolder(), sMixed As String = Path.Combine(sFolder, "mixed.jfl"), sPaper As String = Path.Combine(sFolder, "paper.jfl")
        Dim sHeader As String = "{""name"":""job""},", sTerrain As String = "{""_CLASS"":""A"",""_GEOM"":""POINT(700000 700000 0)""},"
        Dim sSheet As String = "{""_CLASS"":""B"",""_GEOM"":""LINESTRING(10 20 0,30 40 0)""},"
        File.WriteAllLines(sMixed, {sHeader, sTerrain, sSheet})
        File.WriteAllLines(sPaper, {sHeader, sSheet})
        ' The sheet line's small coordinates are removed only when the file also holds terrain
        ' coordinates; a file of small coordinates alone is left as it is.
        Call New telveLio.JFLtoASCII().RemovePaperSpace(sMixed)
        Call New telveLio.JFLtoASCII().RemovePaperSpace(sPaper)
        Assert.Equal({sHeader, sTerrain}, File.ReadAllLines(sMixed))
        Assert.Equal({sHeader, sSheet}, File.ReadAllLines(sPaper))
    End Sub

    <Fact>
    Public Sub MidMifRoundTripPairsObjectsWithRows()
        ' The doubled single quotes in the header setting are written into the MIF as double
        ' quotes, as the next assertion shows.
        Dim sDal As String = NewDaldarix("COMPANY=BRILATEC", "MIDMIFHEADER=CoordSys Earth Projection 8, 1001, ''m'', -8, 53.5, 0.99982, 600000, 750000")
        Directory.CreateDirectory(Path.Combine(sDal, "Forms"))
        ' The form gives the class's geometry type, its style and its column definitions in order.
        File.WriteAllLines(Path.Combine(sDal, "Forms", "Hydrant.JSN"), {"{""FeatureType"":""Point"",""FeatureStyling"":""Red,2""}",
            "{""FieldName"":""Depth"",""FieldType"":""Numeric"",""FieldLength"":""6"",""FieldDecimals"":""2""}", "{""FieldName"":""Mode"",""FieldLength"":""10""}"})
        Dim sFolder As String = NewFolder(), sErr As String = ""
        Assert.True(New telveLio.JFLtoASCII().ConvertJFLtoMIDMIF(MakeJFL(sFolder), sFolder, sErr))
        Dim sMIF() As String = File.ReadAllLines(Path.Combine(sFolder, "Hydrant.MIF"))
        ' The header setting is written out as one line of the MIF.
        Assert.Contains("CoordSys Earth Projection 8, 1001, ""m"", -8, 53.5, 0.99982, 600000, 750000", sMIF)
        ' The form's columns come first, then two added coordinate columns. Numeric with length 6
        ' and 2 decimals gives Decimal(6,2), and a field with no type gives Char(10).
        Assert.Equal({"Columns 4", "  Depth Decimal(6,2)", "  Mode Char(10)", "  PointEasting Char(15)", "  PointNorthing Char(15)", "Data"}, sMIF.Skip(5).Take(6).ToArray)
        ' Rows follow feature order. LE-54 has no Mode, so it leaves an empty value between the
        ' commas, and the coordinates are written with three decimals.
        Assert.Equal({"1.2,RD8K,715830.000,734697.000", "0.5,,715840.000,734700.000"}, File.ReadAllLines(Path.Combine(sFolder, "Hydrant.MID")))

        Dim sBack As String = Path.Combine(sFolder, "back.jfl")
        ' The MID path is given, and the MIF beside it supplies geometry and columns; the class
        ' comes from the file name.
        Assert.True(New telveLio.JFLtoASCII().ConvertMIDMIFtoJFL(Path.Combine(sFolder, "Hydrant.MID"), sBack, "me"))
        Dim lFeatures As List(Of String) = Features(sBack)
        ' MIF points carry no height, so Z comes back as 0.
        Assert.Equal({"POINT(715830.000 734697.000 0.000)", "POINT(715840.000 734700.000 0.000)"}, Field("_GEOM", lFeatures))
        Assert.Equal({"Hydrant", "Hydrant"}, Field("_CLASS", lFeatures))
        Assert.Equal({"1.2", "0.5"}, Field("Depth", lFeatures))
        ' _STYLE is taken from the class's form, not from the MIF.
        Assert.Equal({"Red,2", "Red,2"}, Field("_STYLE", lFeatures))
        ' A class without a form has no columns: its records are still whole JSON.
        Assert.True(New telveLio.JFLtoASCII().ConvertMIDMIFtoJFL(Path.Combine(sFolder, "Water Main.MID"), sBack, "me"))
        Assert.Equal("LINESTRING(715800.000 734600.000 0.000,715850.000 734650.000 0.000,715900.000 734640.000 0.000)", Field("_GEOM", Features(sBack)).Single)
        Assert.EndsWith("""_STYLE"":""Blue,3""},", Features(sBack).Single)
    End Sub

    <Fact>
    Public Sub MifReaderSplitsPartsDropsSlivers()
        ' IMPORTCSVFEATURE sets the class of every imported feature.
        NewDaldarix("IMPORTCSVFEATURE=Duct")
        Dim sFolder As String = NewFolder(), sMID As String = Path.Combine(sFolder, "in.MID"), sJFL As String = Path.Combine(sFolder, "in.jfl")
        ' A LF-only MIF with no CoordSys line holds three objects: a two-part Pline, a Region of
        ' 0.01 m sides, and a Point.
        File.WriteAllText(Path.ChangeExtension(sMID, ".MIF"), String.Join(vbLf, {"Version 300", "Columns 2", "  FOID Char(20)", "  Name Char(40)", "Data",
            "Pline Multiple 2", "  2", "700000 700000", "700010 700000", "  2", "700020 700000", "700030 700000", "    Pen (1,2,0)",
            "Region 1", "  4", "700000 700000", "700000.01 700000", "700000 700000.01", "700000 700000",
            "Point 700005 700005", "    Symbol (35,0,12)", ""}))
        ' Row 1 has a quoted value across a line break, row 2 belongs to the sliver, and row 3 has
        ' an empty FOID and a quoted comma.
        File.WriteAllText(sMID, String.Join(vbLf, {"F1,""Two", "parts""", "F2,sliver", ",""a, b""", ""}))
        Assert.True(New telveLio.JFLtoASCII().ConvertMIDMIFtoJFL(sMID, sJFL, "me"))
        Dim lFeatures As List(Of String) = Features(sJFL)
        ' Each Pline part is its own feature, the sliver gives none, and the point gives the
        ' third.
        Assert.Equal({"Duct", "Duct", "Duct"}, Field("_CLASS", lFeatures))
        ' Both parts share their row's FOID.
        Assert.Equal({"F1", "F1"}, Field("_FOID", lFeatures).Take(2).ToArray)
        ' A row with an empty FOID still gets a non-empty one.
        Assert.NotEqual("", Field("_FOID", lFeatures)(2))
        ' The line break inside quotes is dropped ("Two" + "parts"), and a comma inside quotes
        ' stays in the value.
        Assert.Equal({"Twoparts", "Twoparts", "a, b"}, Field("Name", lFeatures))
        Assert.Equal("POINT(700005.000 700005.000 0.000)", Field("_GEOM", lFeatures)(2))
    End Sub

    <Fact>
    Public Sub MidRowsStayWithTheirObjects()
        NewDaldarix("IMPORTCSVFEATURE=Duct")
        Dim sFolder As String = NewFolder(), sMID As String = Path.Combine(sFolder, "in.MID"), sJFL As String = Path.Combine(sFolder, "in.jfl")
        ' Objects the reader does not take still use up their MID row.
        File.WriteAllText(Path.ChangeExtension(sMID, ".MIF"), String.Join(vbLf, {"Columns 1", "  Name Char(20)", "Data", "Point 700000 700000",
            "Text ""label""", "  700001 700001 700002 700002", "Rect 700000 700000 700010 700010", "Point 700005 700005", ""}))
        ' One MID row per MIF object: a, b, c, d for Point, Text, Rect, Point.
        File.WriteAllText(sMID, String.Join(vbLf, {"a", "b", "c", "d", ""}))
        Assert.True(New telveLio.JFLtoASCII().ConvertMIDMIFtoJFL(sMID, sJFL, "me"))
        ' Text and Rect are not taken but use up rows b and c, so the second point gets d.
        Assert.Equal({"a", "d"}, Field("Name", Features(sJFL)))
        ' A MID that ends inside a quoted value.
        File.WriteAllText(Path.Combine(sFolder, "open.MIF"), String.Join(vbLf, {"Columns 1", "  Name Char(20)", "Data", "Point 700000 700000", ""}))
        ' The value opens a quote and the file ends before it closes.
        File.WriteAllText(Path.Combine(sFolder, "open.MID"), """ab" & vbLf)
        ' Runs on a worker so that a reader stuck on the open quote fails the wait rather than
        ' hanging the test run.
        Dim oRun As Task(Of Boolean) = Task.Run(Function() New telveLio.JFLtoASCII().ConvertMIDMIFtoJFL(Path.Combine(sFolder, "open.MID"), sJFL, "me"))
        ' Up to 20 seconds, then the converter must also return True.
        Assert.True(oRun.Wait(20000) AndAlso oRun.Result)
        Assert.Equal({"ab"}, Field("Name", Features(sJFL)))
    End Sub

    <Fact>
    Public Sub ViewerLinkTakesLatLngThroughItm()
        NewDaldarix("GPSPROJECTION=ITM", "EXPORTCOMPANY=acme", "COMPANYTOKEN=tok")
        ' Easting and northing are passed as strings.
        Dim sURL As String = New telveLio.JFLtoASCII().BuildEXURL("715830", "734697")
        Assert.StartsWith("https://viewer.example/Dev/MXviewer2.html?company=acme&token=tok&lat=", sURL)
        Assert.EndsWith("&dist=100", sURL)
        ' The latitude is the text after "&lat=" up to the next "&"; the Spire's point is expected
        ' within 0.0002 degrees.
        Assert.Equal(53.3498, pelritoUtils.ToDouble(pelritoUtils.getCSVField(1, sURL, "&lat=").Split("&"c)(0)), 0.0002)
        Assert.Equal(-6.2603, pelritoUtils.ToDouble(pelritoUtils.getCSVField(1, sURL, "&lng=").Split("&"c)(0)), 0.0002)
        ' GPSCOORDSYS holds this value after the link is built.
        Assert.Equal("Integrated Ireland ITM", pelritoUtils.GetConfigSetting("GPSCOORDSYS"))
    End Sub

    <Fact>
    Public Sub SurveyCertWritesOneRowPerFeature()
        ' The survey certificate needs a coordinate system; without one it fails, as
        ' MissingOrBrokenInputsReturnFalse shows.
        NewDaldarix("GPSCOORDSYS=Integrated ITM")
        Dim sFolder As String = NewFolder(), sCSV As String = Path.Combine(sFolder, "cert.csv"), sErr As String = ""
        Assert.True(New telveLio.JFLtoASCII().ConvertJFLtoSurveyCert(MakeJFL(sFolder), sCSV, sErr))
        Dim sLines() As String = File.ReadAllLines(sCSV)
        ' A header line plus one row for each of the six features.
        Assert.Equal(7, sLines.Length)
        Assert.Equal(26, sLines(0).Split(","c).Length)
        Dim sRow() As String = sLines(1).Split(","c)
        ' Mode first, then 53, matching the digits of LE-53, then the depth.
        Assert.Equal({"RD8K", "53", "1.2"}, sRow.Take(3).ToArray)
        ' The latitude of the Spire.
        Assert.Equal(53.3498, pelritoUtils.ToDouble(sRow(9)), 0.0002)
        Assert.Equal({"1", "3"}, {sRow(10), sRow(12)})
        ' The longitude is written without its minus sign.
        Assert.Equal(6.2603, pelritoUtils.ToDouble(sRow(11)), 0.0002)
        ' The height keeps three decimals, and the capture date "12/05/2021" is split into 12, 05
        ' and 2021, followed by an empty last field.
        Assert.Equal({"12.500", "12", "05", "2021", ""}, {sRow(16), sRow(23), sRow(24), sRow(25), sRow(26)})
        ' Without a date stamp the row stops after the fixed columns.
        Assert.Equal(24, sLines(2).Split(","c).Length)
        ' An output that cannot be made leaves the JFL free.
        Assert.False(New telveLio.JFLtoASCII().ConvertJFLtoSurveyCert(MakeJFL(sFolder), Path.Combine(sFolder, "no", "cert.csv"), sErr))
        ' Overwriting job.jfl succeeds only if the failed run closed it.
        File.WriteAllText(Path.Combine(sFolder, "job.jfl"), "")
    End Sub

    <Fact>
    Public Sub GreenTeeAnnotationFillsEveryTextValue()
        ' An empty extra-annotation file in the settings folder turns on this annotation path.
        File.WriteAllText(Path.Combine(NewDaldarix(), "K-DXFannotationExtra.TXT"), "")
        Dim sFolder As String = NewFolder(), sJFL As String = Path.Combine(sFolder, "hole.jfl"), sDXF As String = Path.Combine(sFolder, "hole.dxf"), sErr As String = ""
        ' GreenQA and TeeQA each hold yards plus feet.
        File.WriteAllLines(sJFL, {"{""name"":""job""},", "{""_CLASS"":""Hole"",""_FOID"":""H1"",""_GEOM"":""POINT(715830 734697 12.5)"",""GreenQA"":""2y30ft"",""TeeQA"":""5y60ft""},"})
        Assert.True(New telveLio.JFLtoASCII().ConvertJFLtoDXF(sJFL, sDXF, sErr))
        Dim lPairs As List(Of String) = DxfPairs(sDXF)
        ' Each value gives its yards and then its feet in yards: 2y30ft gives 2 and 30 / 3 = 10,
        ' and 5y60ft gives 5 and 20, green first.
        Assert.Equal({"1|2", "1|10", "1|5", "1|20"}, lPairs.Where(Function(s) s = "1|2" Or s = "1|10" Or s = "1|5" Or s = "1|20").ToArray)
    End Sub

    <Fact>
    Public Sub MissingOrBrokenInputsReturnFalse()
        NewDaldarix()
        Dim sFolder As String = NewFolder(), sNone As String = Path.Combine(sFolder, "none.jfl"), sErr As String = ""
        ' The JFL does not exist, so each converter below returns False rather than throwing.
        Assert.False(New telveLio.JFLtoASCII().ConvertJFLtoDXF(sNone, Path.Combine(sFolder, "a.dxf"), sErr))
        Assert.False(New telveLio.JFLtoASCII().ConvertDXFtoJFL(sNone, Path.Combine(sFolder, "a.jfl"), "me"))
        Assert.False(New telveLio.JFLtoASCII().ConvertJFLtoMIDMIF(sNone, sFolder, sErr))
        File.WriteAllText(Path.Combine(sFolder, "lone.MID"), "1" & vbLf)
        ' A MID with no MIF beside it.
        Assert.False(New telveLio.JFLtoASCII().ConvertMIDMIFtoJFL(Path.Combine(sFolder, "lone.MID"), Path.Combine(sFolder, "b.jfl"), "me"))
        ' No coordinate system is set here, and the message is left in sErr.
        Assert.False(New telveLio.JFLtoASCII().ConvertJFLtoSurveyCert(MakeJFL(sFolder), Path.Combine(sFolder, "c.csv"), sErr))
        Assert.Equal("No CoordSys Defined", sErr)
        ' A DXF that ends inside an entity.
        File.WriteAllText(Path.Combine(sFolder, "cut.dxf"), String.Join(vbLf, {"0", "SECTION", "2", "ENTITIES", "0", "POINT", "8", "Poles", "10"}))
        Assert.False(New telveLio.JFLtoASCII().ConvertDXFtoJFL(Path.Combine(sFolder, "cut.dxf"), Path.Combine(sFolder, "d.jfl"), "me"))
    End Sub

    <Fact>
    Public Sub GpsLogTrackNeedsPositions()
        NewDaldarix()
        ' The converter is built for ITM and passed into the private track builder.
        Dim sFolder As String = NewFolder(), sVideo As String = Path.Combine(sFolder, "v.jfl"), oITM As New fenveNia.DesktopCoordSysConverter("Integrated ITM")
        ' Grid positions follow the checksum, as the log writer puts them.
        File.WriteAllLines(Path.ChangeExtension(sVideo, "log"), {"$GPGGA,123456,53.35,N,6.26,W,1,99,5.5,50,M,56.05,M,,*7E,715830.000,734697.000,50.000",
            "$GPGGA,123457,53.35,N,6.26,W,1,99,5.5,50,M,56.05,M,,*7E,715840.000,734700.000,50.000"})
        Dim sKML As String = CallPrivate(New telveLio.JFLtoASCII, "GetGPSVideoTrack", sVideo, oITM)
        Assert.Contains("<LineString>", sKML)
        ' The W hemisphere makes the KML longitude negative.
        Assert.Contains("-6.26", sKML)
        File.WriteAllLines(Path.ChangeExtension(sVideo, "log"), {"$GPRMC,123456,A"})
        ' A log with no GGA fixes yields an empty string, not an empty track.
        Assert.Equal("", CallPrivate(New telveLio.JFLtoASCII, "GetGPSVideoTrack", sVideo, oITM))
    End Sub
End Class
