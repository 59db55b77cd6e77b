Imports telveLio
Imports dPT3d = telveLio.pelritoMaths.dPT3d

' JFLtoASCII's CSV, XYZ, form definition and HTML jobs, and its quick coordinate conversions,
' called as a calling program calls them. Inputs are written with ' for " and CRLF line ends.
Public Class CsvFormHtmlTests
    Private Shared Function MakeFile(sFolder As String, sName As String, ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllText(sFile, String.Concat(sLines.Select(Function(s) Q(s) & vbCrLf)))
        Return sFile
    End Function

    Private Shared Function Q(sText As String) As String
        Return sText.Replace("'"c, """"c)
    End Function

    Private Shared ReadOnly sJFL() As String = {"{'name':'j','jobname':'j'},",
        "{'_CLASS':'Manhole','_FOID':'MH1','_GEOM':'POINT(715830 734697 10)','_STYLE':'Blue,3','Cover':'Round','Photo':'mh1.jpg','Date':'01/02/2020 00:00:00'},",
        "{'_CLASS':'Kerb','_FOID':'K1','_GEOM':'LINESTRING(715830 734697 1,715840 734700 2)','Type':'Dropped|DK','Note':'a, b'},",
        "{'_CLASS':'Manhole','_FOID':'MH2','_GEOM':'POINT(715835 734699 11)','Cover':'Square','Depth':'1.5'},"}

    Private Shared sAnswer As String, iAnswered As Integer

    ' Answers Yes (or sWith) to the TXT and spreadsheet jobs' "Create 'X' Form" boxes (forms under
    ' Mono), counting the boxes in iAnswered.
    Private Shared Function AnswerBoxes(Optional sWith As String = "Yes") As Timer
        sAnswer = sWith
        iAnswered = 0
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, AddressOf PressAnswer
        oTimer.Start()
        Return oTimer
    End Function

    Private Shared Sub PressAnswer(sender As Object, e As EventArgs)
        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToArray()
            For Each oButton As Button In oForm.Controls.OfType(Of Button).ToArray()
                If oButton.Text.Replace("&", "") = sAnswer Then
                    iAnswered += 1
                    oButton.PerformClick()
                End If
            Next
        Next
    End Sub

    <Fact>
    Public Sub CsvToJflReadsColumnsAndWarnsOfNullCoordinates()
        NewDaldarix("IMPORTCSVFEATURE=Manhole", "IMPORTCSVFOIDFIELD=Ref", "REMOVECSVSPACES=1")
        Dim sFolder As String = NewFolder()
        Dim sCSV As String = MakeFile(sFolder, "a.csv", "Ref,Feature,Easting,Northing,Level,Cover Type,Notes",
            "MH1,Manhole,715830.1,734697.2,10.5,Round,'near gate, left'", "V1,Valve,715840,734700,,Square,ok", "", "MH3,Manhole,,,,,none")
        Dim oJob As New JFLtoASCII
        Assert.True(oJob.ConvertCSVtoJFL(sCSV, sFolder & "\a.jfl", "bob"))
        Dim sLines() As String = File.ReadAllLines(sFolder & "\a.jfl")
        Assert.Equal(4, sLines.Length)
        Assert.Equal(Q("{'_CLASS':'Manhole','_FOID':'MH1','_GEOM':'POINT(715830.1 734697.2 10.5)','_STYLE':'Blue,3','Ref':'MH1',Cover_Type:'Round',Notes:'near gate; left'},"), sLines(1))
        Assert.StartsWith(Q("{'_CLASS':'Valve','_FOID':'V1','_GEOM':'POINT(715840 734700)'"), sLines(2))
        Assert.Equal("POINT(0 0)", pelritoUtils.ExtractJSONfield("_GEOM", sLines(3)))
        Assert.Equal("1 null coorindate records imported", oJob.GetAnyConversionWarning())
    End Sub

    <Fact>
    Public Sub CsvToJflConvertsLatLngAndReadsWktAndTabs()
        NewDaldarix("GPSCOORDSYS=Integrated ITM")
        Dim sFolder As String = NewFolder()
        Dim sTrees As String = MakeFile(sFolder, "Trees.csv", "ID,_CLASS,Lat,Long,Species", "T1,Tree,53.3497939,-6.2602478,Oak")
        Assert.True(New JFLtoASCII().ConvertCSVtoJFL(sTrees, sFolder & "\t.jfl", "bob"))
        Dim pt As New dPT3d(pelritoUtils.ExtractJSONfield("_GEOM", File.ReadAllLines(sFolder & "\t.jfl")(1)))
        Assert.Equal(715830, pt.X, 0.01)
        Assert.Equal(734697, pt.Y, 0.01)
        Assert.Equal(50, pt.Z)
        ' Kept as read when asked; wkt_geom from QGIS, quoted, and a tab-delimited GEOM column.
        NewDaldarix("GPSCOORDSYS=Integrated ITM", "MAINTAINSHPLATLNG=1")
        Dim sLanes As String = MakeFile(sFolder, "Lanes.csv", "wkt_geom,Name", "'LineString (1 2, 3 4)',Lane")
        Dim sTab As String = MakeFile(sFolder, "Roads.csv", "gid" & vbTab & "GEOM", "P1" & vbTab & "LINESTRING(5 6,7 8)")
        Dim oJob As New JFLtoASCII
        For Each sCSV As String In {sTrees, sLanes, sTab}
            Assert.True(oJob.ConvertCSVtoJFL(sCSV, sCSV & ".jfl", "bob"))
        Next
        Assert.Equal("POINT(-6.2602478 53.3497939 50)", pelritoUtils.ExtractJSONfield("_GEOM", File.ReadAllLines(sTrees & ".jfl")(1)))
        Dim sLine As String = File.ReadAllLines(sLanes & ".jfl")(1)
        Assert.Equal("Lanes", pelritoUtils.ExtractJSONfield("_CLASS", sLine))
        Assert.Equal("LINESTRING(1 2, 3 4)", pelritoUtils.ExtractJSONfield("_GEOM", sLine))
        sLine = File.ReadAllLines(sTab & ".jfl")(1)
        Assert.Equal("P1", pelritoUtils.ExtractJSONfield("_FOID", sLine))
        Assert.Equal("LINESTRING(5 6,7 8)", pelritoUtils.ExtractJSONfield("_GEOM", sLine))
    End Sub

    <Fact>
    Public Sub CsvToJflReadsSectionsAndAppendsHapmsMarkers()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim sCSV As String = MakeFile(sFolder, "survey.csv", "INVENTORY DATA,,,", "SubAsset,HAPMS_ROUTE_ID,Easting,Northing",
            "SIGN - road sign,R1,100,200", "KERB - kerb,R2,150,250", "CONDITION DATA,,,", "SubAsset,HAPMS_ROUTE_ID,Easting,Northing,ASSET_CONDITION_ID",
            "SIGN - road sign,R1,100,200,3 - Poor", "HAPMS E_N DATA,,,,,,", "ID,X1,Y1,X2,Y2", "R1,100,200,100,300", "R9,0,0,10,10", ",,,,")
        Assert.True(New JFLtoASCII().ConvertCSVtoJFL(sCSV, sFolder & "\s.jfl", "bob"))
        Dim sLines() As String = File.ReadAllLines(sFolder & "\s.jfl")
        Assert.Equal({"SIGN", "KERB", "SIGN_Condition", "HAPMS_ROUTE", "HAPMS_ROUTE"}, sLines.Skip(1).Select(Function(s) pelritoUtils.ExtractJSONfield("_CLASS", s)).ToArray)
        Assert.Equal("3 - Poor", pelritoUtils.ExtractJSONfield("ASSET_CONDITION_ID", sLines(3)))
        Assert.Equal(Q("{'_CLASS':'HAPMS_ROUTE','_FOID':'CP-ST-R1','_GEOM':'LINESTRING(150.000 200.000 0.000,50.000 200.000 0.000)','_STYLE':'Yellow,1'},"), sLines(4))
        Assert.Equal(Q("{'_CLASS':'HAPMS_ROUTE','_FOID':'CP-ED-R1','_GEOM':'LINESTRING(150.000 300.000 0.000,50.000 300.000 0.000)','_STYLE':'Red,1'},"), sLines(5))
    End Sub

    <Fact>
    Public Sub CsvToJflMissingAndEmptyFiles()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim oJob As New JFLtoASCII
        Dim sProgress As String = ""
        AddHandler oJob.eProgress, Sub(sMsg) sProgress = sMsg
        Assert.False(oJob.ConvertCSVtoJFL(sFolder & "\none.csv", sFolder & "\n.jfl", "bob"))
        Assert.Equal(sFolder & "\none.csv is Locked, unable to convert at this time", sProgress)
        Assert.True(oJob.ConvertCSVtoJFL(MakeFile(sFolder, "empty.csv"), sFolder & "\e.jfl", "bob"))
        Assert.Single(File.ReadAllLines(sFolder & "\e.jfl"))
        Assert.Equal("", oJob.GetAnyConversionWarning())
    End Sub

    <Fact>
    Public Sub JflToCsvWritesASectionPerClass()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim sIn As String = MakeFile(sFolder, "j.jfl", sJFL)
        Dim sErr As String = ""
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(sIn, sFolder & "\j.csv", False, False, True, sErr))
        Assert.Equal({"_CLASS,_FOID,X,Y,Z,Cover,Photo,Date,Depth", "Manhole,MH1,715830.000,734697.000,10.000,Round,mh1.jpg,01/02/2020,",
            "Manhole,MH2,715835.000,734699.000,11.000,Square,,,1.5", "", "_CLASS,_FOID,_GEOM,Type,Note",
            "Kerb,K1,""LINESTRING(715830 734697 1,715840 734700 2)"",Dropped,""a, b"""}, File.ReadAllLines(sFolder & "\j.csv"))
        ' For Excel: tabs and hyperlinks to photos beside the output.
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(sIn, sFolder & "\x.csv", True, False, False, sErr))
        Assert.Equal(String.Join(vbTab, {"MH1", "715830.000", "734697.000", "10.000", "Round", "=hyperlink(""" & sFolder & "\mh1.jpg"",""mh1"")", "01/02/2020", ""}), File.ReadAllLines(sFolder & "\x.csv")(1))
        ' A field's name inside another field's text is no key.
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(MakeFile(sFolder, "n.jfl", sJFL(0), "{'_CLASS':'MH','_FOID':'M9','_GEOM':'POINT(715830 734697 3)','Note':'lid cracked, Depth: x','Depth':'1.5'},"), sFolder & "\n.csv", False, False, True, sErr))
        Assert.Equal("MH,M9,715830.000,734697.000,3.000,""lid cracked, Depth: x"",1.5", File.ReadAllLines(sFolder & "\n.csv")(1))
        NewDaldarix("SEPARATECSV=1")
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(sIn, sFolder & "\sep.csv", False, False, True, sErr))
        Assert.Equal(3, File.ReadAllLines(sFolder & "\sep\Manhole.csv").Length)
        Assert.Equal("_CLASS,_FOID,_GEOM,Type,Note", File.ReadAllLines(sFolder & "\sep\Kerb.csv")(0))
    End Sub

    <Fact>
    Public Sub JflToCsvUsesClassAndReportTemplates()
        Dim sDaldarix As String = NewDaldarix("GPSCOORDSYS=Integrated ITM")
        Dim sFolder As String = NewFolder()
        Dim sIn As String = MakeFile(sFolder, "j.jfl", sJFL)
        Directory.CreateDirectory(sDaldarix & "\Forms\Templates")
        MakeFile(sDaldarix & "\Forms\Templates", "Manhole.CSV", "Manhole ID,Map,Shape,Lat,Lng", "_FOID,MapLink,Geometry,StartLat,StartLng")
        Dim sErr As String = ""
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(sIn, sFolder & "\j.csv", False, False, True, sErr))
        Dim sLines() As String = File.ReadAllLines(sFolder & "\j.csv")
        Assert.Equal("Manhole ID,Map,Shape,Lat,Lng", sLines(0))
        Assert.StartsWith("MH1,""=hyperlink(""https://maps.googleapis.com/maps/api/staticmap?zoom=14&size=800x800&markers=color:red%7C53.349794,-6.260248"",""map"")"",", sLines(1))
        Assert.EndsWith(",Point,53.349794,-6.260248", sLines(1))
        ' A report template named after the JFL serves every class.
        MakeFile(sDaldarix & "\Forms\Templates", "j Template.CSV", "Ref,Start E,End E,Kind", "_FOID,StartEasting,EndEasting,Geometry")
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(sIn, sFolder & "\r.csv", False, False, True, sErr))
        Assert.Equal({"Ref,Start E,End E,Kind", "MH1,715830.000,715830.000,Point", "MH2,715835.000,715835.000,Point", "", "Ref,Start E,End E,Kind", "K1,715830.000,715840.000,Linear"}, File.ReadAllLines(sFolder & "\r.csv"))
    End Sub

    <Fact>
    Public Sub JflToXyzAndNodeList()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim sIn As String = MakeFile(sFolder, "j.jfl", sJFL.Concat({"{'_CLASS':'Hedge','_FOID':'H1','_GEOM':'POLYGON((1 1 0,2 1 0,1 1 0))'},"}).ToArray)
        Dim oJob As New JFLtoASCII
        Dim sErr As String = ""
        Assert.True(oJob.ConvertJFLtoSimpleXYZ(sIn, sFolder & "\x.csv", False, False, False, sErr))
        Assert.Equal({"PointNum,X,Y,Z,Code", "1,715830.000,734697.000,10.000,Manhole", "2,715830.000,734697.000,1.000,Kerb1", "3,715840.000,734700.000,2.000,Kerb1",
            "4,715835.000,734699.000,11.000,Manhole", "5,1.000,1.000,0.000,Hedge2", "6,2.000,1.000,0.000,Hedge2", "7,1.000,1.000,0.000,Hedge2"}, File.ReadAllLines(sFolder & "\x.csv"))
        Assert.True(oJob.ConvertJFLtoXYZNodeList(sIn, sFolder & "\n.csv", False, False, False, sErr))
        Dim sLines() As String = File.ReadAllLines(sFolder & "\n.csv")
        Assert.Equal({"Foid,FeatClass,NodeNumber,X,Y,Z", "MH1,Manhole,1,715830.000,734697.000,10.000", "K1,Kerb,1,715830.000,734697.000,1.000"}, sLines.Take(3).ToArray)
        Assert.Equal("H1,Hedge,3,1.000,1.000,0.000", sLines.Last)
        Assert.False(oJob.ConvertJFLtoXYZNodeList(sFolder & "\none.jfl", sFolder & "\m.csv", False, False, False, sErr))
        Assert.Equal("Input " & sFolder & "\none.jfl is Locked, unable to convert at this time", sErr)
    End Sub

    <Fact>
    Public Sub CsvHeaderToFormDefinition()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim oJob As New JFLtoASCII
        Assert.True(oJob.ConvertCSVtoFormDefinition(MakeFile(sFolder, "a.csv", "_CLASS,Ref,'Cover Type'", "x,1,2"), sFolder & "\a.JSN"))
        Assert.Equal({"{FeatureType:'Point',FeatureStyling:'Blue,4',Preview:'_FOID',FeatureShortName:'a'},", "[", "{FieldName:'Ref',FieldType:'Text',FieldLength:'32'},",
            "{FieldName:'Cover Type',FieldType:'Text',FieldLength:'32'},", "]"}.Select(AddressOf Q).ToArray, File.ReadAllLines(sFolder & "\a.JSN"))
        Assert.False(oJob.ConvertCSVtoFormDefinition(MakeFile(sFolder, "e.csv"), sFolder & "\e.JSN"))
        Assert.False(File.Exists(sFolder & "\e.JSN"))
    End Sub

    <Fact>
    Public Sub TxtDataDictionaryToForms()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim sTXT As String = MakeFile(sFolder, "ddf.txt", "'Manhole (Foul)',point,'MH'", "  'Depth',numeric,2,0.5,10,1.5,required,'Depth m'",
            "  'Condition',menu,required,'Condition'", "      'Good',[G]", "      'Poor',default",
            "  'Photo',filename,required,'Photo'", "", "'Hedge',line", "  'Species',text,30,,'Species'", "  'Kind',menu,,'Kind'", "      'Mixed',default", "      'Single'")
        Using oTimer As Timer = AnswerBoxes()
            Assert.True(New JFLtoASCII().ConvertTXTtoFormDefinition(sTXT, ""))
        End Using
        Assert.Equal({"{FeatureType:'Point',FeatureStyling:'Blue,4',Preview:'_FOID',FeatureShortName:'M'},", "[",
            "{FieldName:'Depth',FieldDesc:'Depth m',FieldType:'Numeric',FieldLength:'10',FieldDecimals:'2',Min:'0.5',Max:'10',Default:'1.5',Mandatory:'True'},",
            "{FieldName:'Condition',FieldType:'List',ListEntries:'G| Good,Poor','Default':'Poor',Mandatory:'True'},",
            "{FieldName:'Photo',FieldType:'Photo',Mandatory:'True'},", "]"}.Select(AddressOf Q).ToArray,
            File.ReadAllLines(pelritoUtils.GetFormFilePath("Manhole_Foul")))
        Dim sHedge() As String = File.ReadAllLines(pelritoUtils.GetFormFilePath("Hedge"))
        Assert.Equal(Q("{FieldName:'Kind',FieldType:'List',ListEntries:'Mixed,Single','Default':'Mixed'},"), sHedge(3))
        Assert.Equal("]", sHedge.Last)
    End Sub

    <Fact>
    Public Sub SpreadsheetToForms()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim sTXT As String = MakeFile(sFolder, "ss.txt", {"Feature Name,Field,Type,Length,Edit,x,Default,Geometry,Labels", "Pole,Height,ds_float,8,Y,,,point,",
            "Pole,Material,ds_string,20,Y,,,point,'Wood,Steel'", "Pole,Internal,ds_int,4,N,,,point,", "Cable,Live,ds_bool,,Y,,,line,",
            "Cable,Length,ds_uint,6,Y,,,line,", "Duct,Hidden,ds_int,4,N,,,area,"}.Select(Function(s) s.Replace(",", vbTab).Replace("Wood" & vbTab, "Wood,")).ToArray)
        Using oTimer As Timer = AnswerBoxes()
            Assert.True(New JFLtoASCII().ConvertSPREADSHEETtoFormDefinition(sTXT, ""))
        End Using
        Assert.Equal({"{FeatureType:'Point',FeatureStyling:'Blue,4',Preview:'_FOID',FeatureShortName:'P'},", "[",
            "{FieldName:'Height',FieldDesc:'Height',FieldType:'Numeric',FieldLength:'8',FieldDecimals:'3'}",
            "{FieldName:'Material',FieldDesc:'Material',FieldType:'List',ListEntries:'Wood,Steel'}", "]"}.Select(AddressOf Q).ToArray,
            File.ReadAllLines(pelritoUtils.GetFormFilePath("Pole")))
        Assert.Contains(Q("{FieldName:'Live',FieldDesc:'Live',FieldType:'List',ListEntries:'Yes,No'}"), File.ReadAllLines(pelritoUtils.GetFormFilePath("Cable")))
        ' A class without editable fields leaves no form, the last one too.
        Assert.False(File.Exists(pelritoUtils.GetFormFilePath("Duct")))
        ' A declined class is asked about once, however many rows it has.
        NewDaldarix()
        Using oTimer As Timer = AnswerBoxes("No")
            Assert.True(New JFLtoASCII().ConvertSPREADSHEETtoFormDefinition(sTXT, ""))
        End Using
        Assert.Equal(3, iAnswered)
        Assert.False(File.Exists(pelritoUtils.GetFormFilePath("Pole")))
    End Sub

    <Fact>
    Public Sub JflToSingleMultipleAndExtendedForms()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim lLines As New List(Of String) From {"{'name':'f'},"}
        For i As Integer = 0 To 10
            lLines.Add("{'_CLASS':'Pole','_FOID':'P" & i & "','_GEOM':'POINT(1 5 0)','Material':'" & If(i Mod 2 = 0, "Wood", "Steel") & "','Ref':'R" & i & "','company':'X'},")
            If i < 2 Then lLines.Add("{'_CLASS':'Cable','_FOID':'C" & i & "','_GEOM':'LINESTRING(0 0,1 1)','Owner':'ESB'},")
        Next
        Dim sIn As String = MakeFile(sFolder, "f.jfl", lLines.ToArray)
        Dim oJob As New JFLtoASCII
        Assert.True(oJob.ConvertJFLtoFormDefinition(sIn, sFolder & "\single.JSN", False))
        Assert.Equal({"{'FeatureShortName':'P','FeatureType':'Point','FeatureStyling':'Blue,1','MapAnno':'0'},", "[", "{FieldName:'Material',FieldType:'List',ListEntries:'Wood,Steel'},",
            "{FieldName:'Ref',FieldType:'List',ListEntries:'R0,R1,R2,R3,R4,R5,R6,R7,R8,R9,R10'},", "]"}.Select(AddressOf Q).ToArray, File.ReadAllLines(sFolder & "\single.JSN"))
        Assert.True(oJob.ConvertJFLtoFormDefinition(sIn, sFolder & "\MULTIPLE.JSN", True))
        Dim sCable() As String = {Q("{'FeatureShortName':'C','FeatureType':'Linear','FeatureStyling':'Blue,1','MapAnno':'0'},"), "[", Q("{FieldName:'Owner',FieldType:'Text',FieldLength:'32'},"), "]"}
        Assert.Equal(sCable, File.ReadAllLines(sFolder & "\Cable.JSN"))
        Directory.CreateDirectory(sFolder & "\x")
        Assert.True(oJob.ConvertJFLtoFormDefinition(sIn, sFolder & "\x\CABLE.JSN", False, True))
        Assert.Equal(sCable, File.ReadAllLines(sFolder & "\x\CABLE.JSN"))
        ' LF line ends: the class after the first still gets its form.
        Directory.CreateDirectory(sFolder & "\lf")
        File.WriteAllText(sFolder & "\lf\f.jfl", String.Join(vbLf, lLines.Take(3).Select(AddressOf Q)) & vbLf)
        Assert.True(oJob.ConvertJFLtoFormDefinition(sFolder & "\lf\f.jfl", sFolder & "\lf\MULTIPLE.JSN", True))
        Assert.Equal(sCable, File.ReadAllLines(sFolder & "\lf\Cable.JSN"))
    End Sub

    <Fact>
    Public Sub AtpToFormReadByTheFormSpecExport()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim sATP As String = MakeFile(sFolder, "pole.atp", "[FORM]Pole", "[FLD01]PoleID,C10=!K", "[FLD02]Material,L20=!Wood,Wood,Steel", "[FLD03]Colour,L10={Wood:Brown,Black},{Steel:Grey}",
            "[FLD04]Height,N0802=*7.5", "[FLD05]Photo,C01=!HOT", "[END]")
        Dim oJob As New JFLtoASCII
        Assert.True(oJob.ConvertATPtoFormDefinition(sATP, pelritoUtils.GetFormFilePath("Pole")))
        Assert.Equal({"{'FieldName':'Material','FieldType':'List','ListEntries':'Wood,Steel','Default':'!Wood'},",
            "{'FieldName':'Colour','FieldType':'List','NestedField':'Material',Wood List:'Brown,Black',Steel List:'Grey','ListEntries':''},",
            "{'FieldName':'Height','FieldType':'Numeric','FieldLength':'8','FieldDecimals':'2','Default':'7.5','Mandatory':'True'},",
            "{'FieldName':'Photo','FieldType':'Photo'},"}.Select(AddressOf Q).ToArray,
            File.ReadAllLines(pelritoUtils.GetFormFilePath("Pole")))
        oJob.SetConversionSetting("EXPORTTOFORMSPEC", "True")
        Dim sErr As String = ""
        Assert.True(oJob.ConvertJFLtoCSV(MakeFile(sFolder, "p.jfl", "{'_CLASS':'Pole','_FOID':'P1','_GEOM':'POINT(1 2 3)','Height':'9'},"), sFolder & "\p.csv", False, False, True, sErr))
        Assert.Equal({"_CLASS,_FOID,_GEOM,Material,Colour,Height,Photo,_EDITTED", "Pole,P1,POINT(1 2 3),,,9,,"}, File.ReadAllLines(sFolder & "\p.csv"))
    End Sub

    <Fact>
    Public Sub JflToStationHtmlAndTables()
        NewDaldarix()
        Dim sFolder As String = NewFolder()
        Dim sIn As String = MakeFile(sFolder, "st.jfl", "{'name':'st'},", "{'_CLASS':'Station','_FOID':'ST1','_GEOM':'POINT(100 200 0)'},",
            "{'_CLASS':'Pole','_FOID':'P1','_GEOM':'POINT(101 201 0)'},", "{'_CLASS':'Pole','_FOID':'P2','_GEOM':'POINT(102 202 0)'},")
        Dim oJob As New JFLtoASCII
        Dim sErr As String = ""
        Assert.True(oJob.ConvertJFLtoHTML(sIn, sErr))
        Dim sHTML As String = File.ReadAllText(sFolder & "\st.HTML")
        Assert.Contains("<h1>Station ST1</h1>", sHTML)
        Assert.Contains("<tr><td>P2</td><td>POINT(102 202 0)</td></tr>", sHTML)
        Assert.DoesNotContain("{", sHTML)
        ' One pole, or none, leaves no placeholder either.
        For Each iPoles As Integer In {1, 0}
            File.WriteAllLines(sIn, File.ReadAllLines(sIn).Take(2 + iPoles))
            Assert.True(oJob.ConvertJFLtoHTML(sIn, sErr))
            Assert.DoesNotContain("{", File.ReadAllText(sFolder & "\st.HTML"))
        Next
        Dim sTable As String = sFolder & "\t.html"
        Assert.True(oJob.ConvertJFLtoHTMLTable(MakeFile(sFolder, "j.jfl", sJFL), sTable, 2))
        Dim sLines() As String = File.ReadAllLines(sTable)
        Assert.Equal(2, sLines.Count(Function(s) s = "<table>"))
        Assert.Equal({"<tr>", "<td>Manhole</td>", "<td>MH1</td>", "<td>(715830 734697 10)</td>", "<td>Round</td>"}, sLines.SkipWhile(Function(s) s <> "<tbody>").Skip(1).Take(5).ToArray)
        Assert.Equal(2, sLines.Count(Function(s) s = "<tr>"))
    End Sub

    <Fact>
    Public Sub QuickConversionsFollowGpsCoordSys()
        NewDaldarix("GPSCOORDSYS=Integrated ITM")
        Dim oJob As New JFLtoASCII
        Dim pLL As dPT3d = oJob.quickENtoLatLng(New dPT3d(715830, 734697, 10))
        Assert.Equal(-6.2602478, pLL.X, 0.0000001)
        Assert.Equal(53.3497939, pLL.Y, 0.0000001)
        Dim pEN As dPT3d = oJob.quickLatLngtoEN(pLL)
        Assert.Equal(715830, pEN.X, 0.001)
        Assert.Equal(734697, pEN.Y, 0.001)
        Assert.Equal(10, pEN.Z)
        NewDaldarix("GPSCOORDSYS=Integrated 75")
        pEN = New JFLtoASCII().quickLatLngtoEN(pLL)
        Assert.Equal(315904, pEN.X, 1.0)
        Assert.Equal(234671, pEN.Y, 1.0)
        NewDaldarix("GPSCOORDSYS=WGS84")
        Assert.Same(pLL, New JFLtoASCII().quickLatLngtoEN(pLL))
    End Sub
End Class
