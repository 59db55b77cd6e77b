' Converts between files with one JSON feature per line and paired MID/MIF interchange files, and
' builds KML text from the same feature lines. On export, ConvertJFLtoMIDMIF re-reads the feature
' file once per class and writes the MIF header once, then one MID row and one MIF object per
' feature, in the same order. On import, ConvertMIDMIFtoJFL reads the MIF column list, then steps
' the MIF and MID readers together so each geometry object gets its own attribute row before
' ConvertSingleLineMIDtoJSON turns that row into JSON pairs. The class fields _sDelimiter,
' _FoidField and _sDefaultClass are set by these entry points and read by the helpers. The KML
' helpers turn WKT into "lng,lat,0" coordinate text, wrap it in placemarks, and pack or unpack KMZ
' archives.
Imports System.IO
Imports pelritoMaths.pelritoMaths
Imports pelritoUtils.pelritoUtils
Imports fenveNia
Imports Microsoft.WindowsAzure.Storage.Blob
Imports Microsoft.WindowsAzure
Imports Microsoft.WindowsAzure.Storage
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Ionic.Zip
Imports pelrito.pelritoPostGIS

Partial Public Class JFLtoASCII

    ''' <summary>
    ''' Builds the full MIF header text. It writes fixed version, charset and delimiter lines, then
    ''' the coordinate system line, then a Columns count followed by one definition per entry, and
    ''' ends with "Data". Callers write it once per class before any geometry.
    ''' </summary>
    Private Function OutputMIFheaderFromJSON(ByVal myATP As List(Of ExportHelper.FieldDefEntry)) As String
        Dim sHead As String
        sHead = "Version 450" & Environment.NewLine
        sHead = sHead & "Charset " & Chr(34) & "WindowsLatin1" & Chr(34) & Environment.NewLine
        sHead = sHead & "Delimiter " & Chr(34) & "," & Chr(34) & Environment.NewLine
        sHead = sHead & "Index 1" & Environment.NewLine

        ' The setting stores each double quote as two single quotes, so ''m'' in the setting
        ' becomes "m" in the header.
        Dim sCoordSys As String = GetConfigSetting("MIDMIFHEADER").Replace("''", Chr(34))
        ' An empty or missing setting falls back to the built-in CoordSys line.
        If (sCoordSys = "") Then
            sCoordSys = "CoordSys Earth Projection 8, 79, " & Chr(34) & "m" & Chr(34) & ", -2, 49, 0.9996012717, 400000, -100000 Bounds (-7845061.1011, -15524202.1641) (8645061.1011, 4470074.53373)"
        End If

        sHead = sHead & sCoordSys & Environment.NewLine

        ' This count must match the number of definitions written below and the number of values
        ' in every MID row. Any extra fields, such as those from AddGeomExportFields, must already
        ' be in the list when this runs.
        sHead = sHead & "Columns " & myATP.Count & Environment.NewLine

        For Each myATPentry As ExportHelper.FieldDefEntry In myATP
            sHead = sHead & "  " & MIFcolumdDef(myATPentry) & Environment.NewLine
        Next
        sHead = sHead & "Data" & Environment.NewLine

        Return sHead
    End Function

    ''' <summary>
    ''' Appends coordinate columns after the form's own fields, based on the form's geometry type.
    ''' Point adds 2 columns, Linear adds 4 and Area adds 2. Any other type adds none. The same list
    ''' then feeds both the header and the MID row writer.
    ''' </summary>
    Private Sub AddGeomExportFields(ByVal sClass As String, ByVal myATP As List(Of ExportHelper.FieldDefEntry))
        Dim sEXGeomtype As String = _myExportHelper.GetFormGeomType(sClass)
        If sEXGeomtype = "Point" Then
            myATP.Add(New ExportHelper.FieldDefEntry("PointEasting", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("PointNorthing", "C", 15, 0))
        ElseIf sEXGeomtype = "Linear" Then
            myATP.Add(New ExportHelper.FieldDefEntry("StartEasting", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("StartNorthing", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("EndEasting", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("EndNorthing", "C", 15, 0))
        ElseIf sEXGeomtype = "Area" Then
            myATP.Add(New ExportHelper.FieldDefEntry("CentralEasting", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("CentralNorthing", "C", 15, 0))
        End If

    End Sub

    ''' <summary>
    ''' Writes one .MIF/.MID pair per class into sFolder, overwriting files of the same name. It
    ''' returns True when every class is written. On any exception it closes whatever streams are
    ''' open, copies the message into sErrorMsg and returns False.
    ''' </summary>
    Public Function ConvertJFLtoMIDMIF(sJFL As String, ByVal sFolder As String, ByRef sErrorMsg As String) As Boolean
        Dim srJFL As StreamReader = Nothing
        Dim swMIF As StreamWriter = Nothing, swMID As StreamWriter = Nothing
        Dim bIsMER As Boolean = False
        ' Coordinate columns are added only when the COMPANY setting contains this value, compared
        ' in upper case.
        If GetConfigSetting("COMPANY").ToUpper.Contains("BRILATEC") Then
            bIsMER = True
        End If

        ' The shared delimiter is set before any row is written, so it matches the Delimiter ","
        ' line in the MIF header.
        _sDelimiter = ","

        _myExportHelper.ReadJPGOptions(sFolder)

        Try
            ' Inside the Try so a missing JFL returns False like any other failure.
            Dim myClasses As List(Of ExportHelper.ClassSummaryType) = _myExportHelper.ExtractClassList(sJFL)

            ' A single reader serves every class, so the file is read once in full for each class:
            ' three classes mean three passes.
            srJFL = New StreamReader(sJFL)
            For Each [myClass] As ExportHelper.ClassSummaryType In myClasses
                Dim myMIFatp As New List(Of ExportHelper.FieldDefEntry)

                Dim sLine As String
                Dim bGotHeader As Boolean = False
                ' Moves the underlying stream back to the start before each class pass.
                srJFL.BaseStream.Seek(0, SeekOrigin.Begin)
                ' Both files are created before the scan begins, so they exist even if no line of
                ' this class follows.
                swMIF = New StreamWriter(sFolder & "\" & [myClass].sClass & ".MIF")
                swMID = New StreamWriter(sFolder & "\" & [myClass].sClass & ".MID")
                Do
                    sLine = srJFL.ReadLine
                    If (sLine Is Nothing) Then Exit Do
                    Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
                    If (sClass = [myClass].sClass) Then
                        ' The header comes from the first matching feature. The form definition is
                        ' loaded only at that point and reused for the rest of the class.
                        If Not bGotHeader Then
                            _myExportHelper.LoadFormDefinition(sClass, myMIFatp)
                            'Filter out only one header (for the first feature)
                            If (bIsMER = True) Then
                                AddGeomExportFields(sClass, myMIFatp)
                            End If
                            Dim sMIFhead As String = OutputMIFheaderFromJSON(myMIFatp)
                            swMIF.WriteLine(sMIFhead)
                            bGotHeader = True
                        End If
                        If (ExtractJSONfield("_FOID", sLine) = "DK0000008797") Then
                            Console.WriteLine(sLine)
                        End If
                        ' The MID row and the MIF object are written back to back for each
                        ' feature, so the nth MID row belongs to the nth MIF object. Readers such
                        ' as ConvertMIDMIFtoJFL depend on this pairing.
                        Dim sMIDout As String = ConvertSingleLineJSONtoMID(sLine, myMIFatp)
                        swMID.WriteLine(sMIDout)
                        Dim sMIFout As String = ConvertSingleLineJSONtoMIF(ExtractJSONfield("_GEOM", sLine), sClass)
                        swMIF.WriteLine(sMIFout)

                    End If
                Loop
                ' Closed at the end of each class pass. If an exception occurs, only the current
                ' pair is still open, and the Catch closes it.
                swMID.Close()
                swMIF.Close()
            Next

            srJFL.Close()
            Return True
        Catch ex As Exception
            If srJFL IsNot Nothing Then srJFL.Close()
            If swMIF IsNot Nothing Then swMIF.Close()
            If swMID IsNot Nothing Then swMID.Close()
            Console.WriteLine(ex.Message)
            sErrorMsg = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Splits one MID row and pairs the i-th value with the i-th column from the MIF header. It
    ''' returns comma-joined JSON pairs without braces, and moves the FOID column's value into sFOID
    ''' instead of the JSON. A row with fewer values than columns raises an exception at
    ''' aParts(iLoop), which the caller's Try turns into False.
    ''' </summary>
    Private Function ConvertSingleLineMIDtoJSON(ByVal myMIDATP As List(Of ExportHelper.FieldDefEntry), ByVal sCSV As String, ByRef sFOID As String)

        If sCSV Is Nothing Then
            Return ""
        End If

        Dim sDelimiter As String = ","

        ' Reset on every call, so an empty sFOID tells ConvertMIDMIFtoJFL to assign a generated
        ' number.
        sFOID = ""

        'Wierdo - CSV appears to contain quotes character even if there is no information
        'So 'abc','',10/02/2020 will appear as "abc",'',10/02/2020

        Dim aParts As List(Of String) = SafeCSVSplit(sCSV, sDelimiter)
        Dim sJSON As String = ""
        For iLoop As Integer = 0 To myMIDATP.Count - 1

            Dim sFieldName As String = myMIDATP(iLoop).sFieldName
            Dim sFieldvalue As String = aParts(iLoop)
            ' Removes every double quote, not only the outer ones: "ab""c" becomes abc.
            sFieldvalue = sFieldvalue.Replace(ControlChars.Quote, "")

            ' Characters that are still non-ASCII after replacement are reported through
            ' ShowError, but the value is kept.
            sFieldvalue = ReplaceExtendedChars(sFieldvalue)
            If ContainsUnicodeCharacter(sFieldvalue) Then
                ShowError("Not ASCII Character:" & sFieldvalue & " in " & sCSV)
            End If

            ' Any value containing .jpg in any case is cut to its file name, so C:\pics\A1.JPG
            ' becomes A1.JPG.
            If (sFieldvalue.ToUpper.Contains(".JPG")) Then
                sFieldvalue = Path.GetFileName(sFieldvalue)
            End If

            ' "_FOID" is matched with case, while "foid" and the configured IMPORTCSVFOIDFIELD are
            ' matched without case. A column named FOID or Foid is therefore taken as the
            ' identifier.
            If (sFieldName = "_FOID" Or sFieldName.ToLower = "foid" Or sFieldName.ToLower = _FoidField.ToLower) Then
                sFOID = sFieldvalue
            Else
                sJSON = sJSON & ExportHelper.mkJSONpair(sFieldName, sFieldvalue) & ","
            End If

        Next
        ' Drops the trailing comma, so "a":"1","b":"2", becomes "a":"1","b":"2".
        If sJSON.Length > 0 Then
            sJSON = sJSON.Substring(0, sJSON.Length - 1)
        End If

        Return sJSON

    End Function

    ''' <summary>
    ''' Takes the first line of a MIF object and consumes its coordinate lines from srMIF, leaving
    ''' the reader at the next object or style line. It returns WKT for region, pline, line and
    ''' point objects, a POINT at 0,0 for "none", and "" for any other keyword, in which case no
    ''' further lines are read.
    ''' </summary>
    Private Function ReadMIFgeom(ByVal sLine As String, ByVal srMIF As StreamReader)
        Dim sGeom As String = ""

        ' Trimmed and lowercased, so keywords such as Region, PLINE and Point all match.
        sLine = sLine.Trim.ToLower()

        Dim bOverlapsRight As Boolean
        If sLine.StartsWith("region") Then
            Dim ptList As New List(Of dPT3d)
            Dim iParts As Integer
            ' The second space-separated token is the part count, so "Region 2" gives 2. A missing
            ' or zero count is treated as 1.
            iParts = getCSVFieldI(1, sLine, " ") '- Note this should always be 1

            If (iParts < 1) Then iParts = 1

            ' Every part's points go into the same ptList, so a region with several parts is
            ' written as a single polygon from all their points in order.
            For iPart As Integer = 0 To iParts - 1
                sLine = srMIF.ReadLine
                ' Each part starts with a line holding its point count, followed by one "x y" line
                ' per point.
                Dim iPoints As Integer = ToInt(sLine.Trim)
                For iPT As Integer = 0 To iPoints - 1
                    sLine = srMIF.ReadLine.Trim
                    ptList.Add(New dPT3d(getCSVFieldN(0, sLine, " "), getCSVFieldN(1, sLine, " "), 0))
                Next
            Next
            Dim dArea As Double = CalcTotalArea(ptList)
            sGeom = PolyLinetoWKT(ptList, True)
            ' Absolute area is used, so ring direction does not matter. A ring with area 0.004
            ' becomes SMALLPOLY(...), and ConvertMIDMIFtoJFL drops any geometry starting with
            ' SMALL.
            If (Math.Abs(dArea) < 0.01) Then
                sGeom = sGeom.Replace("POLYGON", "SMALLPOLY")
            End If
        ElseIf sLine.StartsWith("pline") Then
            Dim iParts As Integer = 1
            ' "Pline 3" carries its point count on the header line. "Pline Multiple 2" carries the
            ' section count in the third token, and each section then starts with its own count
            ' line.
            If Not (sLine.Contains("multiple")) Then
                Dim ptList As New List(Of dPT3d)
                Dim Points As Integer = getCSVFieldI(1, sLine, " ")

                For v As Integer = 0 To Points - 1
                    sLine = srMIF.ReadLine.Trim
                    ptList.Add(New dPT3d(getCSVFieldN(0, sLine, " "), getCSVFieldN(1, sLine, " "), 0))
                Next
                sGeom = PolyLinetoWKT(ptList, False)
            Else
                Dim ptList As New List(Of dPT3d)
                iParts = getCSVFieldI(2, sLine, " ")
                sGeom = ""
                For v As Integer = 1 To iParts
                    sLine = srMIF.ReadLine.Trim
                    Dim iPoints As Integer = ToInt(sLine)
                    For iPT As Integer = 0 To iPoints - 1
                        sLine = srMIF.ReadLine.Trim
                        ptList.Add(New dPT3d(getCSVFieldN(0, sLine, " "), getCSVFieldN(1, sLine, " "), 0))
                    Next
                    ' Each section becomes its own LINESTRING, joined with "|", and the list is
                    ' cleared between sections. Two sections give "LINESTRING(..)|LINESTRING(..)"
                    ' once the trailing "|" is trimmed.
                    sGeom = sGeom & PolyLinetoWKT(ptList, False) & "|"
                    ptList.Clear()
                Next
                sGeom = sGeom.Trim("|"c)
            End If
        ElseIf sLine.StartsWith("line") Then
            Dim ptList As New List(Of dPT3d)
            ' A "Line x1 y1 x2 y2" object sits on one line; tokens 1 to 4 give the two end points.
            Dim ptl As New dPT3d(getCSVFieldN(1, sLine, " "), getCSVFieldN(2, sLine, " "), 0)
            ptList.Add(ptl)
            Dim ptr As New dPT3d(getCSVFieldN(3, sLine, " "), getCSVFieldN(4, sLine, " "), 0)
            ptList.Add(ptr)
            sGeom = PolyLinetoWKT(ptList, False)
        ElseIf sLine.StartsWith("point") Then
            Dim pt As New dPT3d(getCSVFieldN(1, sLine, " "), getCSVFieldN(2, sLine, " "), 0)
            sGeom = PTtoWKT(pt)
        ElseIf sLine.StartsWith("none") Then
            ' A "none" object still yields a non-empty geometry, so the caller consumes its MID
            ' row and writes the feature as a point at the origin.
            Dim ptl As New dPT3d(0, 0, 0)
            sGeom = PTtoWKT(ptl)
        End If

        ' A geometry built from no points contains "()". The message box shows the object line,
        ' and the geometry is still returned.
        If sGeom.Contains("()") Then
            MsgBox("Bad geom:" & sLine)
        End If

        If bOverlapsRight Then
            Return ""
        End If

        Return sGeom

    End Function

    ''' <summary>
    ''' Reads one logical MID row, in which a quoted value may run over several physical lines.
    ''' While the count of double quotes is odd, the next line is appended directly, without the
    ''' line break. Example: "abc, has 1 quote, so def",2 is appended, giving "abc,def",2 with 2
    ''' quotes, which is returned. Returns Nothing at end of file.
    ''' </summary>
    Private Function ReadNextAttribLine(ByVal srMID As StreamReader) As String
        Dim sLine As String = srMID.ReadLine

        If (sLine Is Nothing) Then Return Nothing

        Dim iCharCount As Integer = getCharCount(sLine, Chr(34))
        If iCharCount = 0 Then Return sLine

        If Not isOdd(iCharCount) Then Return sLine

        'Need to find the closing ""
        Do
            sLine = sLine & srMID.ReadLine
            iCharCount = getCharCount(sLine, Chr(34))
        Loop While isOdd(iCharCount) And Not srMID.EndOfStream
        Return sLine
    End Function

    ''' <summary>
    ''' Rebuilds a JSON feature file from a MID/MIF pair. The class comes from IMPORTCSVFEATURE or,
    ''' when that is empty, from the MID file name. It returns False if either file is missing, or
    ''' after reporting progress when an exception occurs.
    ''' </summary>
    Public Function ConvertMIDMIFtoJFL(ByVal sMID As String, ByVal sJFL As String, ByVal sUser As String) As Boolean

        _sDefaultClass = GetConfigSetting("IMPORTCSVFEATURE")
        _FoidField = GetConfigSetting("IMPORTCSVFOIDFIELD")

        ' Generated FOIDs count up from this value and are used only for rows that have no FOID
        ' column value.
        Dim lFoid As Long = GenerateStartingFOID() 'Generate a unique Starting foid number here

        If (_sDefaultClass = "") Then _sDefaultClass = Path.GetFileNameWithoutExtension(sMID)

        Dim sMIF As String
        ' The MIF is found by swapping the extension, so roads.MID becomes roads.MIF.
        sMIF = Path.ChangeExtension(sMID, ".MIF")

        If (Not File.Exists(sMID) Or Not File.Exists(sMIF)) Then
            Return False
        End If

        Dim srMID As StreamReader = Nothing, srMIF As StreamReader = Nothing, swJFL As StreamWriter = Nothing
        Try

            srMID = New StreamReader(sMID)
            srMIF = New StreamReader(sMIF)
            swJFL = New StreamWriter(sJFL)

            Dim sClass As String = _sDefaultClass

            ' The first output line is the job header, named after the output file.
            swJFL.WriteLine(ExportHelper.mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sUser, ""))

            'Read 
            'COLUMNS 5
            '  OBJECT_ID char(254)
            'DATA

            Dim sLine As String
            Dim sAttribLine As String = ""
            Dim bInColumns As Boolean = False
            Dim bInData As Boolean = False
            Dim atp As New List(Of ExportHelper.FieldDefEntry)

            Do

                sLine = srMIF.ReadLine

                If (sLine Is Nothing) Then
                    Exit Do
                ElseIf sLine.StartsWith("Columns") Then
                    bInColumns = True
                ElseIf sLine.StartsWith("Data") Then
                    bInColumns = False
                    bInData = True
                ElseIf bInColumns Then
                    Dim sField As String = getCSVField(0, Trim(sLine), " ")
                    atp.Add(New ExportHelper.FieldDefEntry(sField, "", 0, 0))

                ElseIf bInData Then
                    Dim sFoid As String = ""
                    ' ReadMIFgeom moves srMIF past the coordinate lines. Style lines such as Pen
                    ' or Brush return "" and match no skip keyword, so they consume no MID row.
                    Dim sGeom As Object = ReadMIFgeom(sLine, srMIF)
                    ' Exactly one MID row is read for each object that yields a geometry, which
                    ' keeps the two readers paired.
                    If (sGeom <> "") Then
                        Dim sAttribs As String = ReadNextAttribLine(srMID)
                        If Not (sAttribs Is Nothing) Then

                            ' A geometry with n "|" separators loops n+1 times, once per section.
                            ' ConvertSingleLineMIDtoJSON clears sFoid on every call, so without a
                            ' FOID column each section gets its own generated number, such as 1000
                            ' and 1001. With a FOID column, every section shares the row's value.
                            For iPart As Integer = 0 To getCharCount(sGeom, "|")
                                Dim bSkip As Boolean = False
                                Dim sMyGeom As String = getCSVField(iPart, sGeom, "|")
                                Dim sJSON As String = ConvertSingleLineMIDtoJSON(atp, sAttribs, sFoid)
                                Dim sStyle As String
                                sStyle = ExportHelper.FindAppropiateStyle(sClass, "NA")
                                If (sFoid = "") Then
                                    sFoid = lFoid.ToString
                                    lFoid = lFoid + 1
                                End If

                                ' Each output line has the form
                                ' {"_CLASS":..,"_FOID":..,"_GEOM":..,"_STYLE":..,attributes},
                                ' ending with a comma. The attribute part is left out when there
                                ' is none.
                                Dim sOut As String = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", sFoid) & "," & ExportHelper.mkJSONpair("_GEOM", sMyGeom) & "," & ExportHelper.mkJSONpair("_STYLE", sStyle) & If(sJSON = "", "", "," & sJSON) & "},"

                                ' Small polygons are dropped after their FOID is generated, so the
                                ' generated numbers can have gaps.
                                If sMyGeom.StartsWith("SMALL") Then bSkip = True

                                If Not (bSkip) Then
                                    swJFL.WriteLine(sOut)
                                End If
                            Next
                        End If

                    ElseIf " arc text rect roundrect ellipse multipoint ".Contains(" " & getCSVField(0, sLine.Trim.ToLower, " ") & " ") Then
                        ' These objects give no geometry but still have a MID row, skipped so later rows stay paired.
                        ReadNextAttribLine(srMID)
                    End If
                End If
            Loop
            srMIF.Close()
            srMID.Close()

            swJFL.Close()

            Return True

        Catch ex As Exception
            If srMIF IsNot Nothing Then srMIF.Close()
            If srMID IsNot Nothing Then srMID.Close()
            If swJFL IsNot Nothing Then swJFL.Close()
            AddProgress(sMID & " unable to convert at this time: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Converts an easting and northing to latitude and longitude, then builds the viewer link with
    ''' company, token, lat (from Y) and lng (from X) to six decimals, plus a fixed dist of 100.
    ''' When GPSPROJECTION is ITM, it first writes the GPSCOORDSYS setting, which quickENtoLatLng is
    ''' then called after.
    ''' </summary>
    Public Function BuildEXURL(ByVal sEEasting As String, ByVal sNorthing As String) As String

        Dim ptLL As New dPT3d(0, 0, 0)
        Dim ptE As New dPT3d(ToDouble(sEEasting), ToDouble(sNorthing), 0)

        If (GetConfigSetting("GPSPROJECTION") = "ITM") Then
            SetConfigSetting("GPSCOORDSYS", "Integrated Ireland ITM")
        End If

        ptLL = quickENtoLatLng(ptE)

        Dim sURL As String
        sURL = "https://viewer.example/Dev/MXviewer2.html?"

        sURL = sURL & "company=" & GetConfigSetting("EXPORTCOMPANY")
        sURL = sURL & "&token=" & GetConfigSetting("COMPANYTOKEN")
        sURL = sURL & "&lat=" & ptLL.Y.ToString("0.000000")
        sURL = sURL & "&lng=" & ptLL.X.ToString("0.000000")
        sURL = sURL & "&dist=" & "100"

        Return sURL

    End Function

    ''' <summary>
    ''' Turns projected WKT into KML coordinate text through the converter, writing "lng,lat,0" with
    ''' six decimals. A point gives one triple. Linestrings and polygons give one triple per line,
    ''' each followed by a space. Unknown types return "".
    ''' </summary>
    Private Function WKTtoKMLgeom(ByRef myCoordSys As DesktopCoordSysConverter, ByVal sGEOM As String) As String

        Dim sKMLgeom As String = ""

        If (sGEOM.StartsWith("POINT")) Then
            Dim thePT As dPT3d = WKTtoPT(sGEOM)
            ' A negative northing on a point is treated as a bad geometry, and no coordinates are
            ' returned.
            If (thePT.Y < 0) Then Return "" 'Error in geom
            Dim dLat As Double, dLng As Double
            dLat = 0
            dLng = 0
            Dim dAlt As Double
            myCoordSys.ENZtoLatLngAlt(thePT.X, thePT.Y, thePT.Z, dLat, dLng, dAlt)
            sKMLgeom = dLng.ToString("0.000000") & "," & dLat.ToString("0.000000") & ",0"
        ElseIf sGEOM.StartsWith("LINESTRING") Then
            Dim ptList As New List(Of dPT3d)
            WKTtoPTS(sGEOM, ptList)

            Dim dLat As Double, dLng As Double, dAlt As Double
            sKMLgeom = ""
            For Each pt As dPT3d In ptList
                dLat = 0
                dLng = 0
                myCoordSys.ENZtoLatLngAlt(pt.X, pt.Y, pt.Z, dLat, dLng, dAlt)
                sKMLgeom = sKMLgeom & dLng.ToString("0.000000") & "," & dLat.ToString("0.000000") & ",0 " & Environment.NewLine
            Next

        ElseIf sGEOM.StartsWith("POLYGON") Then

            Dim ptList As New List(Of dPT3d)
            WKTtoPTS(sGEOM, ptList)

            Dim dLat As Double, dLng As Double, dAlt As Double
            sKMLgeom = ""
            For Each pt As dPT3d In ptList
                dLat = 0
                dLng = 0
                myCoordSys.ENZtoLatLngAlt(pt.X, pt.Y, pt.Z, dLat, dLng, dAlt)
                sKMLgeom = sKMLgeom & dLng.ToString("0.000000") & "," & dLat.ToString("0.000000") & ",0 " & Environment.NewLine
            Next
        End If

        Return sKMLgeom

    End Function

    ''' <summary>
    ''' The same output as WKTtoKMLgeom, but the WKT already holds longitude as X and latitude as Y,
    ''' so no conversion is done.
    ''' </summary>
    Private Function WKTLLtoKMLgeom(ByVal sGEOM As String) As String

        Dim sKMLgeom As String = ""

        If (sGEOM.StartsWith("POINT")) Then
            Dim thePT As dPT3d = WKTtoPT(sGEOM)
            sKMLgeom = thePT.X.ToString("0.000000") & "," & thePT.Y.ToString("0.000000") & ",0"
        ElseIf sGEOM.StartsWith("LINESTRING") Then
            Dim ptList As New List(Of dPT3d)
            WKTtoPTS(sGEOM, ptList)
            sKMLgeom = ""
            For Each pt As dPT3d In ptList

                sKMLgeom = sKMLgeom & pt.X.ToString("0.000000") & "," & pt.Y.ToString("0.000000") & ",0 " & Environment.NewLine
            Next

        ElseIf sGEOM.StartsWith("POLYGON") Then

            ' POLYGON((1 2,3 4)) becomes POLYGON(1 2,3 4) before its points are read.
            sGEOM = sGEOM.Replace("((", "(").Replace("))", ")") 'assume only one outer ring
            Dim ptList As New List(Of dPT3d)
            WKTtoPTS(sGEOM, ptList)
            sKMLgeom = ""
            For Each pt As dPT3d In ptList

                sKMLgeom = sKMLgeom & pt.X.ToString("0.000000") & "," & pt.Y.ToString("0.000000") & ",0 " & Environment.NewLine
            Next
        End If

        Return sKMLgeom

    End Function

    ''' <summary>
    ''' Builds one KML Placemark. The name is "class foid". The description is an HTML table of
    ''' every JSON field except _GEOM, _STYLE, _OLDSTYLE and llgeom. The pin style is chosen from
    ''' the style, and coordinates come from llgeom when present, otherwise from _GEOM through the
    ''' converter. The element name always follows _GEOM's prefix, even when the coordinates came
    ''' from llgeom.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoKMLplacemark(ByRef myCoordSys As DesktopCoordSysConverter, ByVal sJSON As String, ByVal sFeatStyle As String) As String

        Dim sKML As String = ""

        Dim atr As List(Of String) = ExtractJSONFieldNames(sJSON)

        Dim sClass As String = ExtractJSONfield("_CLASS", sJSON)
        Dim sFoid As String = ExtractJSONfield("_FOID", sJSON)

        Dim sStyle As String = ExtractJSONfield("_STYLE", sJSON)

        Dim sGEOM As String = ExtractJSONfield("_GEOM", sJSON)
        Dim sLLgeom As String = ExtractJSONfield("llgeom", sJSON)

        Dim sGeomType As String = ""
        Dim sPlacemarkOut As String = ""

        Dim sRingStartKML As String = ""
        Dim sRingEndKML As String = ""

        If (sLLgeom <> "") Then
            sPlacemarkOut = WKTLLtoKMLgeom(sLLgeom)
        ElseIf (sGEOM <> "") Then
            sPlacemarkOut = WKTtoKMLgeom(myCoordSys, sGEOM)
        End If

        If (sGEOM.StartsWith("POINT")) Then
            sGeomType = "Point"

        ElseIf sGEOM.StartsWith("LINESTRING") Then
            sGeomType = "LineString"

        ElseIf sGEOM.StartsWith("POLYGON") Then
            ' Polygon coordinates must sit inside outerBoundaryIs/LinearRing, while Point and
            ' LineString take coordinates directly.
            sRingStartKML = "<outerBoundaryIs>" & Environment.NewLine & "<LinearRing>" & Environment.NewLine
            sRingEndKML = "</LinearRing>" & Environment.NewLine & "</outerBoundaryIs>" & Environment.NewLine

            sGeomType = "Polygon"
        End If

        sKML = "<Placemark>" & Environment.NewLine & "<name>" & sClass & " " & sFoid & "</name>" & Environment.NewLine

        sKML = sKML & "<description>" & Environment.NewLine & "<![CDATA[<table border=" & Chr(34) & "0" & Chr(34) & " width=480>" & Environment.NewLine

        ' The ExUrl row appears only when ADDEXURLFIELD is exactly "1". Its value is computed
        ' below, not read from the JSON.
        If (GetConfigSetting("ADDEXURLFIELD") = "1") Then
            atr.Add("ExUrl")
        End If
        For Each s As String In atr
            Dim sVal As String = ExtractJSONfield(s, sJSON).Trim
            Dim bSkipLine As Boolean = False
            ' Matches .JPG anywhere after the first character. The expanded path is kept if it
            ' starts with http; otherwise it is lowercased and prefixed with images\, then shown
            ' as a 240-pixel image.
            If (sVal.ToUpper.IndexOf(".JPG") > 0) Then
                sVal = _myExportHelper.ExpandPathToJPG(sVal)

                If Not sVal.ToLower.StartsWith("http") Then
                    sVal = "images\" & sVal.ToLower
                End If

                sVal = "<img src = " & Chr(34) & sVal & Chr(34) & " width=" & Chr(34) & "240" & Chr(34) & "></img>"

            ElseIf s = "ExUrl" Then
                ' The central easting and northing are derived from the geometry, then passed to
                ' BuildEXURL.
                sVal = BuildEXURL(CalulateGeometryField("CentralEasting", sGEOM, sVal), CalulateGeometryField("CentralNorthing", sGEOM, sVal))

            ElseIf s = "_GEOM" Then
                bSkipLine = True
            ElseIf (s = "_OLDSTYLE" Or s = "_STYLE" Or s = "llgeom") Then
                bSkipLine = True
            End If

            If Not (bSkipLine) Then
                sKML = sKML & "<tr><td>" & s & "</td><td>" & "<b>" & sVal & "</td></tr>" & Environment.NewLine
            End If
        Next

        Dim sPinColor As String = ""

        ' The first comma field of the passed style wins; otherwise the first field of _STYLE is
        ' used, defaulting to yellow. For example, _STYLE "teal,2" gives teal, which KMLColor maps
        ' to red, giving the style name redPin.
        If (sFeatStyle <> "") Then
            sPinColor = getCSVField(0, sFeatStyle, ",").ToLower
        Else
            sPinColor = getCSVField(0, sStyle, ",").ToLower
        End If

        If sPinColor = "" Then
            sPinColor = "yellow"
        End If
        sPinColor = KMLColor(sPinColor)

        Dim sPinStyle As String = sPinColor & "Pin"

        ' Classes whose names start with mx, in any case, use the globe style instead of a
        ' coloured pin.
        If (sClass.ToLower.StartsWith("mx")) Then
            sPinStyle = "globe"
        End If

        sKML = sKML & "</table>" & Environment.NewLine & "]]>" & Environment.NewLine & "</description>"

        sKML = sKML & "<styleUrl>#" & sPinStyle & "</styleUrl>" & Environment.NewLine & "<" & sGeomType & ">" & Environment.NewLine

        sKML = sKML & sRingStartKML & "<coordinates>" & sPlacemarkOut & "</coordinates>" & Environment.NewLine & sRingEndKML & "</" & sGeomType & ">" & Environment.NewLine & "</Placemark>" & Environment.NewLine

        Return sKML

    End Function

    ''' <summary>
    ''' Only teal is remapped, to red; every other colour name passes through unchanged.
    ''' </summary>
    Private Function KMLColor(ByVal sColor As String) As String
        If sColor = "teal" Then Return "red"
        Return sColor
    End Function

    ''' <summary>
    ''' Fills a model template, replacing &lt;LONG&gt;, &lt;LAT&gt; and &lt;FOID&gt; with the
    ''' converted point position to seven decimals and the feature's FOID. _GEOM is always read as a
    ''' point.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoKMLModel(ByRef myCoordSys As DesktopCoordSysConverter, ByVal sJSON As String, ByVal sModelDef As String) As String

        Dim sGeom As String = ExtractJSONfield("_GEOM", sJSON)
        Dim sFoid As String = ExtractJSONfield("_FOID", sJSON)

        Dim sModel As String = sModelDef

        Dim ptl As dPT3d = WKTtoPT(sGeom)
        Dim dLat As Double = 0
        Dim dLng As Double = 0
        Dim dAlt As Double
        myCoordSys.ENZtoLatLngAlt(ptl.X, ptl.Y, ptl.Z, dLat, dLng, dAlt)

        sModel = sModel.Replace("<LONG>", dLng.ToString("0.0000000"))
        sModel = sModel.Replace("<LAT>", dLat.ToString("0.0000000"))
        sModel = sModel.Replace("<FOID>", sFoid)

        Return sModel

    End Function

    ''' <summary>
    ''' Extracts the KMZ into the temp KMZ folder, overwriting existing files, and returns the path
    ''' of tmp\tmp_google.kml inside it. That is where mkKMZ stores the KML. Returns "" if
    ''' extraction fails; the returned path is not checked for existence.
    ''' </summary>
    Private Function UnpackKMZ(ByVal sKMZ As String) As String

        Dim sTEMPFolder As String = pelritoUtils.GetTempFolder & "\KMZ"
        Directory.CreateDirectory(sTEMPFolder)

        Try
            Using myzipfile As New Ionic.Zip.ZipFile(sKMZ)
                myzipfile.ExtractAll(sTEMPFolder, ExtractExistingFileAction.OverwriteSilently)
            End Using

        Catch
            Return ""
        End Try
        Dim sKMLfile As String = sTEMPFolder & "\tmp\tmp_google.kml"

        Return sKMLfile
    End Function

    ''' <summary>
    ''' Expects sKMZ to hold plain KML text at first. It copies that text to the temp folder before
    ''' deleting the original, then writes a zip at the same path with the KML under tmp and every
    ''' file of the sibling Icons folder under Icons. Returns False and writes the message to the
    ''' console on any exception.
    ''' </summary>
    Private Function mkKMZ(ByVal sKMZ As String) As Boolean
        Dim sIconsFolder As String = IO.Path.GetDirectoryName(sKMZ) & "\Icons"
        Dim sKMLFile As String = pelritoUtils.GetTempFolder & "\tmp_google.kml"
        pelritoUtils.CopyFile(sKMZ, sKMLFile)
        Try
            pelritoUtils.DeleteFile(sKMZ)
            Dim myzipfile As New Ionic.Zip.ZipFile(sKMZ)
            myzipfile.AddFile(sKMLFile, "\tmp")
            myzipfile.AddFiles(System.IO.Directory.GetFiles(sIconsFolder), "\Icons")
            myzipfile.Save()

        Catch ex As Exception
            Console.Write(ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Looks for a .info file beside the JFL, reads the KMZ path from its REFLECTKML setting,
    ''' unpacks it and returns the text from the first &lt;Folder&gt; to the last &lt;/Folder&gt;.
    ''' Each missing step returns "".
    ''' </summary>
    Private Function GetReflectivitySurveySection(ByVal sJFL As String) As String
        Dim sFullINFO As String = IO.Path.ChangeExtension(sJFL, "info")
        If Not (IO.File.Exists(sFullINFO)) Then Return ""
        Dim sKMZ As String = pelritoUtils.GetSetting("REFLECTKML", sFullINFO, -1)
        If sKMZ = "" Then Return ""

        Dim sTKML As String = UnpackKMZ(sKMZ)

        Dim sSourceKML As String = ReadCompleteFile(sTKML)

        Dim iStart As Integer = sSourceKML.IndexOf("<Folder>")
        Dim iEnd As Integer = sSourceKML.LastIndexOf("</Folder>")
        ' A <Folder> at index 0 also counts as not found here, so "" is returned.
        If (iStart <= 0 Or iEnd <= 0) Then Return ""

        ' 9 is the length of "</Folder>", so the closing tag is kept. With iStart 100 and iEnd
        ' 500, the 409 characters from index 100 to 508 are returned.
        sSourceKML = sSourceKML.Substring(iStart, iEnd - iStart + 9)
        Return sSourceKML
    End Function

    ''' <summary>
    ''' Builds one GPStrack JSON feature from the $GPGGA lines of a log. In each line, the text from
    ''' the first "*" is split on commas, and fields 1 and 2 become X and Y to three decimals. The
    ''' track name is "GPS" plus the numeric field 1 of the first such line.
    ''' </summary>
    Private Function LoadLOGasJSON(ByVal sLOG As String) As String
        '{"_CLASS":"ABC","_FOID":"BC1230","_GEOM":"","door_height":"1.0"},

        If Not (File.Exists(sLOG)) Then Return ""
        Dim sr As New StreamReader(sLOG)

        Dim sLine As String = ""
        Dim sTrackName As String = ""
        Dim sGeom As String = ""
        Dim sJSON As String = ""

        sGeom = "LINESTRING("

        Do
            sLine = sr.ReadLine
            If (sLine Is Nothing) Then Exit Do

            If sLine.StartsWith("$GPGGA") Then


                Dim iStar As Integer = sLine.IndexOf("*")
                If (iStar > 0) Then
                    Dim sEntry As String = sLine.Substring(iStar)

                    Dim eas As Double = getCSVFieldN(1, sEntry, ",")
                    Dim nor As Double = getCSVFieldN(2, sEntry, ",")

                    sGeom = sGeom & eas.ToString("0.000") & " " & nor.ToString("0.000") & ","

                    If (sTrackName = "") Then
                        sTrackName = "GPS" & getCSVFieldN(1, sLine, ",")
                    End If
                End If

            End If

        Loop

        sr.Close()

        ' The bare prefix "LINESTRING(" is 11 characters and any point adds at least 12, so only a
        ' log without usable points returns "".
        If sGeom.Length < 20 Then Return ""

        ' The trailing comma after the last point is replaced by the closing parenthesis.
        sGeom = sGeom.Substring(0, sGeom.Length - 1) & ")"
        ' Has no _STYLE, so the placemark built from it falls back to the yellow pin.
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", "GPStrack") & "," & ExportHelper.mkJSONpair("_FOID", sTrackName) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "}" & ","

        Return sJSON
    End Function

    ''' <summary>
    ''' Returns a GPSTracks KML folder holding the placemark built from the .log beside the JFL. It
    ''' returns "" when there is no log or the log yields no track, and passes an empty feature
    ''' style, so the pin comes from the JSON.
    ''' </summary>
    Private Function GetGPSVideoTrack(ByVal sJFL As String, ByVal myCoordSys As DesktopCoordSysConverter) As String
        Dim sFullLOG As String = IO.Path.ChangeExtension(sJFL, "log")
        If Not (IO.File.Exists(sFullLOG)) Then Return ""

        Dim sKML As String = ""

        sKML = sKML & "<Folder>" & Environment.NewLine & "  <name>GPSTracks</name>" & Environment.NewLine & "<open>0</open>" & Environment.NewLine & "  <visibility>1</visibility>" & Environment.NewLine

        Dim sJSON As String = LoadLOGasJSON(sFullLOG)
        If sJSON = "" Then Return ""

        Dim sKMLTrack As String = ConvertSingleLineJSONtoKMLplacemark(myCoordSys, sJSON, "")

        sKML = sKML & sKMLTrack

        sKML = sKML & "</Folder>" & Environment.NewLine

        Return sKML

    End Function

End Class
