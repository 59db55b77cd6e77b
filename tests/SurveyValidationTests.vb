Imports telveLio

' Jobs 42-50: MX input, HMD/HMV survey files and their bundle, RepairDesign validation, the 1D
' repair design, GeoJSON, job status sheets, and the eProgress event.
Public Module SurveyInputs
    ''' <summary>A JFL line from name/value pairs.</summary>
    Public Function Feature(ParamArray sPairs() As String) As String
        ' Builds one JFL line from alternating names and values; with no pairs at all the result
        ' is just "{},".
        Dim s As String = "{"
        ' Steps two at a time up to Length - 2, so a trailing name with no value after it is
        ' silently dropped rather than read past the end of the array.
        For i As Integer = 0 To sPairs.Length - 2 Step 2
            s &= pelritoUtils.mkJSONpair(sPairs(i), sPairs(i + 1)) & ","
        Next
        ' Strips the comma after the last pair, then closes the object with "}," so each line
        ' carries the trailing comma the JFL files in these tests use.
        Return s.TrimEnd(","c) & "},"
    End Function
End Module

Public Class SurveyOutputTests
    <Fact>
    Public Sub MXINPNumbersStringsPerCodeAndFillsZ()
        Dim sFolder As String = NewFolder()
        ' The Pole has no Code, so its class name is the string. The Tree has no geometry and the
        ' "name" line is not a feature, and neither appears in the output.
        File.WriteAllLines(sFolder & "/a.JFL", {Feature("name", "job"),
            Feature("_CLASS", "Kerb", "Code", "KB*", "_GEOM", "LINESTRING(100 200 0,110 200 5)", "Z", "7"),
            Feature("_CLASS", "Kerb", "Code", "KB", "_GEOM", "LINESTRING(100 210 1,110 210 1)"),
            Feature("_CLASS", "Pole", "_GEOM", "POINT(5 6 0)", "Z", "2.5"),
            Feature("_CLASS", "Area", "Code", "AR", "_GEOM", "POLYGON((1 2 3,4 5 6,1 2 3))"),
            Feature("_CLASS", "Tree")})
        ' The job name in the delete/create/survey header lines comes from the target file name,
        ' JOB1.INP.
        Assert.True(New JFLtoASCII().ConvertJFLtoMXINP(sFolder & "/a.JFL", sFolder & "/JOB1.INP", ""))
        Assert.Equal({"delete,JOB1", "create,JOB1", "survey,JOB1", "200,3=REAL",
                      "201,3=KB01,,100.000,200.000,7.000", "201,3=KB01,,110.000,200.000,5.000",
                      "201,3=KB02,,100.000,210.000,1.000", "201,3=KB02,,110.000,210.000,1.000",
                      "201,3=Pole,,5.000,6.000,2.500", "201,3=AR01,,1.000,2.000,3.000", "201,3=AR01,,4.000,5.000,6.000", "201,3=AR01,,1.000,2.000,3.000", "999"}, File.ReadAllLines(sFolder & "/JOB1.INP"))
    End Sub

    <Fact>
    Public Sub HMDWalks20mSegmentsWithAreasAndFullWidthEquivalents()
        ' The HMVDATE value appears in both date fields of each SECTION record below.
        NewDaldarix("HMVDATE=010203")
        Dim sFolder As String = NewFolder()
        ' S1 is 47 m long, from the carriageway END_CHAIN. BCRN 5-25 at 0.5 m is cut at 20 m into
        ' 15 x 0.5 = 7.5 and 5 x 0.5 = 2.5. S2 has no carriageway, so one 0-10 segment ends at its
        ' last END_CHAIN.
        File.WriteAllLines(sFolder & "/a.JFL", {Feature("_CLASS", "JOBCARD"),
            Feature("SECTIONREF", "S1", "CODE", "BCRN", "XSP", "CL1", "STAR_CHAIN", "5", "END_CHAIN", "25", "WIDTH", "0.5"),
            Feature("SECTIONREF", "S1", "CODE", "BTC1", "XSP", "CL1", "STAR_CHAIN", "30", "ATTRIB2", "7"),
            Feature("_CLASS", "Carriageway_Polygon", "SECTIONREF", "S1", "XSP", "CL1", "STAR_CHAIN", "0", "END_CHAIN", "47", "WIDTH", "7.3"),
            Feature("SECTIONREF", "S2", "CODE", "NLFU", "XSP", "CL1", "STAR_CHAIN", "2", "END_CHAIN", "6", "ATTRIB3", "1"),
            Feature("SECTIONREF", "S2", "CODE", "NLFU", "XSP", "CL1", "STAR_CHAIN", "8", "END_CHAIN", "10", "ATTRIB3", "2"),
            Feature("SECTIONREF", "S2", "CODE", "NLFU", "XSP", "CL1", "STAR_CHAIN", "3", "END_CHAIN", "5", "ATTRIB3", "1")})
        ' Passes an .HVD name, but the checks read out.HMD and out.txt beside it, so the output
        ' extension is replaced.
        Assert.True(New JFLtoASCII().ConvertJFLtoHMD(sFolder & "/a.JFL", sFolder & "/out.HVD", ""))
        Dim sHMD() As String = File.ReadAllLines(sFolder & "/out.HMD")
        ' Only the records after DSTART are compared; the header lines before it are not checked.
        Dim iData As Integer = Array.IndexOf(sHMD, "DSTART;")
        ' 7 cracks over a 7.3 m carriageway make one full-width equivalent; each NLFU severity is
        ' its own observation, and two of one severity add their lengths.
        Assert.Equal({"SURVEY\DVI,,101,""DVI Survey "",20M,F,F;", "SECTION\UKPMS,,S1,F,F,M, 47,,010203,010203,,,""VALTAVIA"";",
                      "OBSERV\1,BCRN,,CL1,0,20;", "OBVAL\1,,7.5,V;", "OBSERV\2,BCRN,,CL1,20,40;", "OBVAL\1,,2.5,V;",
                      "OBSERV\3,BTC1,,CL1,20,40;", "OBVAL\4,,1,V;",
                      "SURVEY\DVI,,101,""DVI Survey "",20M,F,F;", "SECTION\UKPMS,,S2,F,F,M, 10,,010203,010203,,,""VALTAVIA"";",
                      "OBSERV\1,NLFU,,CL1,0,10;", "OBVAL\2,,6,V;", "OBVAL\21,1,,;", "OBSERV\2,NLFU,,CL1,0,10;", "OBVAL\2,,2,V;", "OBVAL\21,2,,;",
                      "DEND\18;", "HMEND\27;"}, sHMD.Skip(iData + 1).ToArray)
        Assert.StartsWith("*****Starting Defects****", File.ReadAllText(sFolder & "/out.txt"))
    End Sub

    <Fact>
    Public Sub HMVWritesCarriagewayItemsWithAttributes()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        ' The carriageway ends at 47.4 but is written as 0-47. The kerb's CONS_CODE becomes a KEMA
        ' attribute. The footway has no WIDTH and the defect is not inventory, and neither gets an
        ' ITEM.
        File.WriteAllLines(sFolder & "/a.JFL", {"{Name:""JC1""},",
            Feature("_CLASS", "Carriageway_Polygon", "SECTIONREF", "S1", "XSP", "CL1", "STAR_CHAIN", "0", "END_CHAIN", "47.4", "WIDTH", "3.5", "INV_CODE", "CW", "SURF_MATER", "Bituminous"),
            Feature("_CLASS", "Carriageway_Polygon", "SECTIONREF", "S1", "XSP", "L", "STAR_CHAIN", "0", "END_CHAIN", "40", "WIDTH", "0.2", "INV_CODE", "KB", "CONS_CODE", "HB"),
            Feature("_CLASS", "Footway", "SECTIONREF", "S1", "XSP", "R", "STAR_CHAIN", "0", "END_CHAIN", "40", "INV_CODE", "FW"),
            Feature("_CLASS", "Defect_Polygon", "SECTIONREF", "S1", "CODE", "BCRN", "XSP", "CL1", "STAR_CHAIN", "5")})
        Assert.True(New JFLtoASCII().ConvertJFLtoHMV(sFolder & "/a.JFL", sFolder & "/out.HVD", ""))
        Dim sHMV() As String = File.ReadAllLines(sFolder & "/out.HMV")
        ' DEND\8 counts the six records shown plus DSTART and DEND, as in the HMD check.
        Assert.Equal({"SSEC\220318,UKPMS,,S1,F,47;", "ITEM\UKPMS,CW,0,47,CL1,0,3.5,3.5,;", "ATTR\SUTY,BITM,,;", "ATTR\CONS,BT,,;",
                      "ITEM\UKPMS,KB,0,40,L,1,0.2,0.2,;", "ATTR\KEMA,HB,,;", "DEND\8;", "HMEND\15;"},
                     sHMV.Skip(Array.IndexOf(sHMV, "DSTART;") + 1).ToArray)
        ' The log of an inventory run ends with the completion marker, where the HMD log starts
        ' with the defects marker.
        Assert.EndsWith("*****Inventory Complete****" & Environment.NewLine, File.ReadAllText(sFolder & "/out.txt"))
    End Sub

    <Fact>
    Public Sub HMDBundleChainsFeaturesOnTheNetworkAndWritesBothFiles()
        NewDaldarix("GPSCOORDSYS=WGS84")
        Dim sFolder As String = NewFolder()
        Dim sExport As String = sFolder & "/a/export"
        Dim oJob As New JFLtoASCII
        ' D1 runs backwards, from x 45 to 15, and D2 runs past the network end at x 200. The
        ' checks below expect both chainages in ascending order.
        File.WriteAllLines(sFolder & "/in.JFL", {Feature("jobname", "J"),
            Feature("_FOID", "I1", "_CLASS", "DVIInventry", "section_rf", "R1/2", "XSP", "CL1", "Width", "7.3", "Inventry", "CW|Carriageway", "Surface", "BITM|Bit", "_GEOM", "LINESTRING(10 2 0,190 1 0)"),
            Feature("_FOID", "D1", "_CLASS", "DVIDefect", "section_rf", "R1/2", "XSP", "CL1", "Width", "0.5", "DefectType", "BCRN|Crazing", "_GEOM", "LINESTRING(45 1 0,15 1 0)"),
            Feature("_FOID", "D2", "_CLASS", "DVIDefect", "section_rf", "R1/2", "XSP", "CL1", "Width", "0.5", "DefectType", "BCRN|Crazing", "_GEOM", "LINESTRING(150 1 0,203.2 1 0)")})
        ' No network in "source" two folders up: nothing is written.
        oJob.JFLtoHMDBundle(sFolder & "/in.JFL", sExport)
        ' The export folder is sFolder/a/export, so "two folders up" is sFolder. Without
        ' sFolder/source/DVINetwork.JFL not even the export folder is created.
        Assert.False(Directory.Exists(sExport))

        Directory.CreateDirectory(sFolder & "/source")
        ' The network line runs straight along the x axis from 0 to 200, so each chainage equals
        ' an x coordinate: I1 spans 10-190.
        File.WriteAllLines(sFolder & "/source/DVINetwork.JFL", {Feature("section_rf", "R1/2", "_GEOM", "LINESTRING(0 0 0,200 0 0)")})
        oJob.JFLtoHMDBundle(sFolder & "/in.JFL", sExport)
        ' The "/" in section R1/2 becomes "!!" in every file name derived from it.
        Dim sSection As String = File.ReadAllText(sExport & "/R1!!2.JFL")
        Assert.Contains("""StartChain"":""10.0"",""EndChain"":""190.0""", sSection)
        Assert.Contains("""StartChain"":""15.0"",""EndChain"":""45.0""", sSection)
        ' Past the end, the last segment is extended and the chainage clamped to the length.
        Assert.Contains("""StartChain"":""150.0"",""EndChain"":""200.0""", sSection)
        ' The TXT holds a start (S) and end (E) record per inventory item: XSP, chainage padded to
        ' 0010.00, item code, then FOID.
        Assert.Equal({"CL1|0010.00|S|CW|I1|", "CL1|0190.00|E|CW|I1|"}, File.ReadAllLines(sExport & "/R1!!2.TXT"))
        Assert.Contains("OBSERV\1,BCRN,,CL1,0,20;", File.ReadAllLines(sExport & "/HMD/R1!!2.HMD"))
        Assert.Contains("ITEM\UKPMS,CW,10,190,CL1,0,7.3,7.3,;", File.ReadAllLines(sExport & "/HMD/R1!!2.HMV"))
        ' One log beside them with both parts.
        Dim sLog As String = File.ReadAllText(sExport & "/HMD/R1!!2.txt")
        Assert.Contains("*****Starting Defects****", sLog)
        Assert.Contains("*****Inventory Complete****", sLog)
    End Sub
End Class

Public Class RepairDesignValidationTests
    ''' <summary>
    ''' The repair schedule text files are tab separated.
    ''' </summary>
    Private Const T As String = vbTab

    ''' <summary>A master console data folder whose RepairDesign form allows Severity Minor or Major.</summary>
    Private Sub NewMasterConsole()
        ' The folder name joins the company prefix "HE-Test" to "DaldaRix". Validation below finds
        ' this form only for that company, and "OTHER" has none.
        Dim sMaster As String = NewFolder()
        Directory.CreateDirectory(sMaster & "/HE-Test DaldaRix/forms")
        File.WriteAllLines(sMaster & "/HE-Test DaldaRix/forms/RepairDesign.JSN", {
            "{FieldName:""Severity"",FieldType:""List"",ListEntries:""Minor,Major"",Mandatory:""True""},",
            "{FieldName:""Comments"",FieldType:""Text""},"})
        ' Points the conversions at the new folder through the MASTERCONSOLEDATA setting.
        NewDaldarix("MASTERCONSOLEDATA=" & sMaster)
    End Sub

    <Fact>
    Public Sub ValidateJFLSchemaKeepsFailingFilesAsValidatingWithAReport()
        NewMasterConsole()
        Dim sFolder As String = NewFolder()
        Dim sJFL As String = sFolder & "/a.JFL"
        Dim sGood As String = Feature("_FOID", "1", "_CLASS", "RepairDesign", "Severity", "Major")
        ' An empty Severity still passes although the field is Mandatory. The file stays in place
        ' when validation succeeds.
        File.WriteAllLines(sJFL, {sGood, Feature("_FOID", "2", "_CLASS", "RepairDesign", "Severity", "")})
        Assert.True(New JFLtoASCII().ValidateJFLSchema("HE-Test", sJFL))
        Assert.True(File.Exists(sJFL))
        File.WriteAllLines(sJFL, {sGood, Feature("_FOID", "3", "_CLASS", "RepairDesign", "Severity", "Severe")})
        ' With no form for company OTHER, the unknown value "Severe" is not rejected.
        Assert.True(New JFLtoASCII().ValidateJFLSchema("OTHER", sJFL))
        ' Against the HE-Test form it fails: the .JFL is renamed to .validating, and a .report
        ' gets one line per invalid value.
        Assert.False(New JFLtoASCII().ValidateJFLSchema("HE-Test", sJFL))
        Assert.False(File.Exists(sJFL))
        Assert.True(File.Exists(sFolder & "/a.validating"))
        Assert.Equal({"FOID:3 Field:Severity InvalidVal:Severe"}, File.ReadAllLines(sFolder & "/a.report"))
    End Sub

    <Fact>
    Public Sub RepairScheduleBecomesOneJFLPerScheme()
        NewMasterConsole()
        Dim sFolder As String = NewFolder()
        Directory.CreateDirectory(sFolder & "/CSVs")
        Directory.CreateDirectory(sFolder & "/out")
        ' A12/100 runs north for 200 m from (1000, 2000), and A12/200 continues 100 m to (1000,
        ' 2300).
        File.WriteAllLines(sFolder & "/net.JFL", {
            Feature("SectionID", "A12/100", "_STYLE", "Blue,3", "_GEOM", "LINESTRING(1000 2000 0,1000 2200 0)"),
            Feature("SectionID", "A12/200", "_STYLE", "Blue,3", "_GEOM", "LINESTRING(1000 2200 0,1000 2300 0)")})
        ' A repair row before any scheme row has no file to go to and is left out.
        File.WriteAllLines(sFolder & "/CSVs/Lot6 NB.TXT", {"A12/100" & T & "10" & T & "1" & T & "" & T & "Pothole" & T & "Major", "Scheme Name" & T & "A12", "Contractor" & T & "ACME",
            "Network Section" & T & "Chainage" & T & "Lane" & T & "Position" & T & "Defect" & T & "Severity",
            "A12/100" & T & "50-60" & T & "2" & T & "" & T & "Pothole" & T & "Major" & T & "near\ngully" & T & "patch" & T & "4" & T & "2" & T & "0.1",
            "A12/100\nA12/200" & T & "" & T & "1" & T & "" & T & "Studs" & T & "Major" & T & "" & T & "road stud",
            "Scheme: B7", "A12/200" & T & "5" & T & "1" & T & "OS" & T & "Pothole" & T & "Severe" & T & "" & T & "patch" & T & "2" & T & "2" & T & "0.1"})
        Dim sTarget As String = sFolder & "/out/x.JFL"
        ' The schedule text files are read from the CSVs folder beside the workbook path, so a
        ' path in a folder that does not exist makes the call fail. S.xlsx itself is never
        ' created.
        Assert.False(New JFLtoASCII().Convert1DRepairDesignToJFL("HE-Test", sFolder & "/none/S.xlsx", sTarget, sFolder & "/net.JFL"))
        Assert.True(New JFLtoASCII().Convert1DRepairDesignToJFL("HE-Test", sFolder & "/S.xlsx", sTarget, sFolder & "/net.JFL"))
        ' sTarget comes back changed to the last scheme's file name, B7-NB-....
        Assert.StartsWith("B7-NB-", Path.GetFileName(sTarget.Replace("\", "/")))

        ' Lane 2 lies 3.65 m right of the network line; the 4 x 2 patch starts at chainage 50.
        Dim sA12() As String = File.ReadAllLines(Directory.GetFiles(sFolder & "/out", "A12-NB-*.JFL").Single)
        ' The header line plus two features: the row before any scheme is left out.
        Assert.Equal(3, sA12.Length)
        Assert.Equal("HE-1D-A12-100-50-60-2", pelritoUtils.ExtractJSONfield("_FOID", sA12(1)))
        ' The first size (4) runs along the road from chainage 50 to 54, and the second (2) runs
        ' across it. The patch is centred on the 3.65 m lane offset: 3.65 - 1 = 2.65 to 3.65 + 1 =
        ' 4.65 east of x 1000.
        Assert.Equal("POLYGON((1002.650 2050.000 0.000,1004.650 2050.000 0.000,1004.650 2054.000 0.000,1002.650 2054.000 0.000,1002.650 2050.000 0.000))", pelritoUtils.ExtractJSONfield("_GEOM", sA12(1)))
        ' The \n inside the comment cell is turned into a comma.
        Assert.Equal("near,gully", pelritoUtils.ExtractJSONfield("Comments", sA12(1)))
        ' The area is length times width: 4 x 2 = 8.00.
        Assert.Equal("8.00", pelritoUtils.ExtractJSONfield("Area", sA12(1)))
        ' A cell naming two sections is one line down both, styled for studs.
        Assert.Equal("RepairDesignLine", pelritoUtils.ExtractJSONfield("_CLASS", sA12(2)))
        ' The network style Blue,3 is changed to Blue,11 for the stud line.
        Assert.Equal("Blue,11", pelritoUtils.ExtractJSONfield("_STYLE", sA12(2)))
        ' With no chainage, the line covers both sections end to end: 200 + 100 = 300.
        Assert.Equal("300.0", pelritoUtils.ExtractJSONfield("end_chain", sA12(2)))
        ' Scheme B7's Severe is not on the form, so it stays .validating with a report.
        Assert.Single(Directory.GetFiles(sFolder & "/out", "B7-NB-*.validating"))
        Assert.Single(Directory.GetFiles(sFolder & "/out", "B7-NB-*.report"))
    End Sub

    <Fact>
    Public Sub TransverseRepairsSwapLengthAndWidthInFilesWithoutThePavementLayout()
        ' Each name takes the pavement layout once, so one run reads that file first.
        For Each sPave As String In {"X", "Y"}
            Dim sFolder As String = NewFolder()
            Directory.CreateDirectory(sFolder & "/CSVs")
            Directory.CreateDirectory(sFolder & "/out")
            File.WriteAllLines(sFolder & "/net.JFL", {Feature("SectionID", "A12/100", "_GEOM", "LINESTRING(1000 2000 0,1000 2200 0)")})
            For Each sName As String In {"X", "Y"}
                If sName = sPave Then
                    ' This file holds only a scheme row and a header with a "Pavement Type"
                    ' column.
                    File.WriteAllLines(sFolder & "/CSVs/" & sName & " NB.TXT", {"Scheme Name" & T & "P1", "Network Section" & T & "Severity" & T & "Pavement Type"})
                Else
                    ' This file's scheme N1 has one transverse joint repair of 4 x 2 at chainage
                    ' 50.
                    File.WriteAllLines(sFolder & "/CSVs/" & sName & " NB.TXT", {"Scheme Name" & T & "N1",
                        "A12/100" & T & "50" & T & "1" & T & "" & T & "Joint (trans)" & T & "Major" & T & "" & T & "patch" & T & "4" & T & "2" & T & "0.1"})
                End If
            Next
            Dim sTarget As String = sFolder & "/out/x.JFL"
            ' Company OTHER has no form, so the Major severity needs no validation.
            Assert.True(New JFLtoASCII().Convert1DRepairDesignToJFL("OTHER", sFolder & "/S.xlsx", sTarget, sFolder & "/net.JFL"))
            Dim sN1() As String = File.ReadAllLines(Directory.GetFiles(sFolder & "/out", "N1-NB-*.JFL").Single)
            ' 2 m along the road from chainage 50, 4 m across it.
            Assert.Equal("52.0", pelritoUtils.ExtractJSONfield("end_chain", sN1(1)))
        Next
    End Sub
End Class

Public Class JobStatusGeoJsonTests
    <Fact>
    Public Sub GeoJSONWritesLatLngFeaturesWholeOrPerClass()
        Dim sFolder As String = NewFolder()
        ' Features 1 and 2 carry latitude/longitude in llgeom. Feature 3 has only _GEOM, and the
        ' checks expect it to be left out.
        File.WriteAllLines(sFolder & "/a.JFL", {Feature("name", "job"),
            Feature("_FOID", "1", "_CLASS", "Pole", "llgeom", "POINT(-6.26 53.34 0)"),
            Feature("_FOID", "2", "_CLASS", "Kerb", "llgeom", "LINESTRING(-6.26 53.34 0,-6.25 53.35 0)"),
            Feature("_FOID", "3", "_CLASS", "Pole", "_GEOM", "POINT(1 2 0)")})
        Dim oJob As New JFLtoASCII
        ' False writes every feature into the one target file.
        oJob.ConvertJFLtogeoJSON(sFolder & "/a.JFL", sFolder & "/a.geojson", False)
        Dim sAll As String = File.ReadAllText(sFolder & "/a.geojson")
        Assert.Contains("""_FOID"":""1"" ,""_CLASS"":""Pole""", sAll)
        Assert.Contains("""coordinates"": [[ -6.26,53.34],[ -6.25,53.35]]", sAll)
        Assert.DoesNotContain("""_FOID"":""3""", sAll)
        ' The feature array is closed on its own line after the last feature.
        Assert.EndsWith("}" & Environment.NewLine & "]}" & Environment.NewLine, sAll)
        ' True writes a file per class, named from the target plus "-" and the class (b-Pole,
        ' b-Kerb), instead of the target itself.
        oJob.ConvertJFLtogeoJSON(sFolder & "/a.JFL", sFolder & "/b.geojson", True)
        Assert.Contains("""type"":""Point""", File.ReadAllText(sFolder & "/b-Pole.geojson"))
        Assert.DoesNotContain("Pole", File.ReadAllText(sFolder & "/b-Kerb.geojson"))
    End Sub

    <Fact>
    Public Sub GARVETECSheetTakesItsProjectNumberFromTheListTwoFoldersUp()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Directory.CreateDirectory(sFolder & "/jobs")
        File.WriteAllLines(sFolder & "/g.TXT", {"Start Date" & vbTab & "13/05/2024 00:00:00", "Team Leader" & vbTab & "Bob", "Works Description" & vbTab & "Welds"})
        ' The target is sFolder/jobs/g.JFL, so this list sits two folders above it.
        File.WriteAllText(sFolder & "/ProjectNumbers.TXT", "Other,20004" & Environment.NewLine & "Site A,20002" & Environment.NewLine)
        Dim oJob As New JFLtoASCII
        oJob.ConvertTXTtoGARVETECJobStatusJFL(sFolder & "/g.TXT", sFolder & "/jobs/g.JFL", "GARV", "Site A Ver2.xlsx")
        Dim sLine As String = File.ReadAllText(sFolder & "/jobs/g.JFL")
        ' "Site A Ver2.xlsx" takes 20002 from the "Site A" entry. The task name joins the file
        ' name without extension, the start date and that number.
        Assert.Equal("Site A Ver2-13-May-2024-20002", pelritoUtils.ExtractJSONfield("TaskName", sLine))
        ' The row names lose their spaces and are joined with "+". The start date keeps only its
        ' date part.
        Assert.Equal("JOBDEFAULTS StartDate=13/05/2024+TeamLeader=Bob+WorksDescription=Welds", pelritoUtils.ExtractJSONfield("JobSettings", sLine))
        ' A new name gets one more than the highest number in the list, which it joins.
        oJob.ConvertTXTtoGARVETECJobStatusJFL(sFolder & "/g.TXT", sFolder & "/jobs/h.JFL", "GARV", "Site B.xlsx")
        Assert.EndsWith("-20005", pelritoUtils.ExtractJSONfield("TaskName", File.ReadAllText(sFolder & "/jobs/h.JFL")))
        ' The new entry is stored under the full file name, extension included.
        Assert.Equal("Site B.xlsx,20005", File.ReadAllLines(sFolder & "/ProjectNumbers.TXT").Last)
    End Sub

    <Fact>
    Public Sub WeeklySheetWritesOneJobPerDayRowWithItsWeekday()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        ' Each sheet row has 21 columns (indexes 0-20), padded with empty cells.
        Dim sDay(20) As String
        For i As Integer = 0 To 20 : sDay(i) = "" : Next
        ' Column 15 of the first row carries the week date that prefixes the IDs and task names.
        Dim sWeek() As String = CType(sDay.Clone, String()) : sWeek(15) = "13/05/2024"
        sDay(0) = "MONDAY" : sDay(1) = "13/05/2024" : sDay(2) = "North" : sDay(3) = "Depot" : sDay(5) = "13/05/2024 07:30"
        sDay(7) = "Welds & grind" : sDay(11) = "Joe" : sDay(18) = "Insp1, Weld1" : sDay(20) = "Thermit"
        Dim sWed() As String = CType(sDay.Clone, String()) : sWed(0) = "WEDNESDAY" : sWed(1) = "=B5+2" : sWed(2) = "South"
        ' The "DAY" row and the "TUESDAY" row have no further cells, and only the two full rows
        ' become jobs.
        File.WriteAllLines(sFolder & "/w.TXT", {String.Join(vbTab, sWeek), "DAY", String.Join(vbTab, sDay), "TUESDAY", String.Join(vbTab, sWed)})
        File.WriteAllText(sFolder & "/ProjectNumbers.TXT", "Weekly.xlsx,20007" & Environment.NewLine)
        Call New JFLtoASCII().ConvertTXTtoJobStatusJFL(sFolder & "/w.TXT", sFolder & "/w.JFL", "C", "Weekly.xlsx")
        Dim sJobs() As String = File.ReadAllLines(sFolder & "/w.JFL")
        Assert.Equal(2, sJobs.Length)
        ' The FOID is "W", the week date, the project number from the list, then the job's
        ' position in the file.
        Assert.Equal("W13/05/2024-20007-1", pelritoUtils.ExtractJSONfield("_FOID", sJobs(0)))
        Assert.Equal("W13/05/2024 South-20007-2", pelritoUtils.ExtractJSONfield("TaskName", sJobs(1)))
        ' Only the first name of the comma-separated column 18 becomes the field user.
        Assert.Equal("Insp1", pelritoUtils.ExtractJSONfield("FieldUser", sJobs(0)))
        ' The "&" in the works description is written as "and".
        Assert.Contains("WORKDESC=Welds and grind+", sJobs(0))
        ' Only the time of day is taken from the column 5 timestamp.
        Assert.Contains("STARTTIME=07:30+", sJobs(0))
        ' The formula date carries Monday's date forward, shifted two days for Wednesday.
        Assert.Equal(New Date(2024, 5, 15), pelritoUtils.ToDate(pelritoUtils.ExtractJSONfield("StartDate", sJobs(1))))
        ' "Weekly.xlsx" is already listed, so no entry is added.
        Assert.Single(File.ReadAllLines(sFolder & "/ProjectNumbers.TXT"))
    End Sub

    <Fact>
    Public Sub ProgressReachesTheCallerAndSettingsReachTheConversions()
        Dim sFolder As String = NewFolder()
        Dim lProgress As New List(Of String)
        Dim oJob As New JFLtoASCII
        AddHandler oJob.eProgress, Sub(sMsg) lProgress.Add(sMsg)
        ' A DXF that does not exist gets the same "Is Locked" message through eProgress, and the
        ' call returns False.
        Assert.False(oJob.ConvertDXFtoJFL(sFolder & "/none.DXF", sFolder & "/n.JFL", "u"))
        Assert.Equal({sFolder & "/none.DXF Is Locked, unable To convert at this time"}, lProgress)
        File.WriteAllLines(sFolder & "/a.JFL", {Feature("_FOID", "1", "_CLASS", "Pole", "_GEOM", "POINT(1 2 3)")})
        ' With the 2DEXPORT setting the CSV header has no Z column.
        oJob.SetConversionSetting("2DEXPORT", "")
        Assert.True(oJob.ConvertJFLtoCSV(sFolder & "/a.JFL", sFolder & "/a.CSV", False, False, False, ""))
        Assert.Equal("_FOID,X,Y", File.ReadAllLines(sFolder & "/a.CSV")(0))
    End Sub
End Class
