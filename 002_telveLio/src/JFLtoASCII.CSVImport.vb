' Converts CSV survey exports into a JFL file with one JSON object per line, builds CSV header
' lines from JSON objects, finds CSV export templates and converts between easting/northing and
' lat/lng. ConvertCSVtoJFL resets state from config settings, then walks the CSV tracking a
' current header, delimiter and section name, and passes each data row to
' ConvertSingleLineCSVtoJSON. That function reads class fields such as _sCSVImportSectionName,
' _sDefaultClass and _bIsRenbeRia, and it adds to _iNullCoordPointsEncountered, so it depends on
' ConvertCSVtoJFL having set them first. After the JFL file is written, AppendHaddamsSections
' reads the CSV and the new file again and appends start and end marker lines for matching route
' sections.
Imports System.CodeDom
Imports System.IO
Imports System.Runtime.InteropServices
Imports telveLio.kmtMaths
Imports telveLio.kmtUtils

Imports fenveNia.DesktopCoordSysConverter

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Collections.Generic
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates



Partial Public Class JFLtoASCII




#Region "CSV to JSON"

    ''' <summary>
    ''' Pairs each header name with the cell at the same index, so a short row gives empty values
    ''' for its trailing columns and cells past the header are ignored. Returns a "{...}," object
    ''' line, or "" when a row in Renbe mode ends with no geometry.
    ''' </summary>
    Private Function ConvertSingleLineCSVtoJSON(ByVal sHeader() As String, ByVal iNextFOID As Long, ByVal sCSV As String, ByVal sDelimiter As String)
        ' Starts from the running counter; a FOID-type column or a #NAME column can replace it
        ' further down.
        Dim sNewFOID As String = iNextFOID.ToString()
        ' This default counts as a null-coordinate record at the end unless a geometry or
        ' coordinate column replaces it.
        Dim sGeomWKT As String = "POINT(0 0)"
        Dim JSON_CLASS As String = _sDefaultClass

        ' The prefix uses the default class, not a class that the row itself may set later.
        If _sFoidCompanyPrefix <> "" Then
            sNewFOID = mkFOIDPrefix(_sFoidCompanyPrefix, _sDefaultClass) + "-" + sNewFOID
        End If

        Dim sResult = ""

        ' The error is only reported; the line is still converted.
        sCSV = ReplaceExtendedChars(sCSV)
        If ContainsUnicodeCharacter(sCSV) Then
            ShowError("Problem CSV Line:" + sCSV)

        End If

        If sCSV.Contains("""") Then
            sCSV = RemoveQuotes(sCSV)
        End If

        ' CChar takes only the first character of the delimiter, so the row is split on that one
        ' character.
        Dim sCells = sCSV.Split(New Char() {CChar(sDelimiter)})

        Dim sEASTING As String = ""
        Dim sNORTHING As String = ""
        Dim sLEVEL As String = ""
        Dim sX1 As String = ""
        Dim sY1 As String = ""
        Dim sX2 As String = ""
        Dim sY2 As String = ""

        Dim sLAT As String = ""
        Dim sLONG As String = ""
        Dim sALT As String

        Dim bIsLatLng As Boolean = False

        Dim sSTYLE As String = ""

        ' Only the first matching branch runs for each column. Special names such as _FOID or
        ' wkt_geom are matched case-sensitively, while coordinate names are compared in upper
        ' case, so "Easting" and "easting" both match.
        For iFld = 0 To sHeader.Count - 1
            Dim sFn As String = sHeader(iFld)
            Dim sFv As String = ""
            If iFld < sCells.Length Then
                sFv = sCells(iFld)
            End If

            If sFn = "" Then Continue For

            Dim sFieldNameUpper = sFn.ToUpper()
            ' A FOID column replaces the generated ID. The value is kept as an ordinary attribute
            ' only when it is the configured ID field and duplication is switched on.
            If sFn = "_FOID" Or sFn = _FoidField Or sFn = "gid" Or sFn = "FOID" Then
                sNewFOID = sFv
                If sFn = _FoidField And _bDuplicateFOIDonImport Then
                    sResult += mkJSONpair(sFn, sFv) + ","
                End If
            ElseIf sFn = "_GEOM" Or sFn = "GEOM" Then
                sGeomWKT = sFv
                ' Coordinate pairs reach this point separated by ";" because "," would have split
                ' the cell, so commas are put back.
                sGeomWKT = sGeomWKT.Replace(";", ",")
            ElseIf sFn = "MULTIPOINT EMPTY" Or sFn = "MULTIPOINT_EMPTY" Then
                _bIsRenbeRia = True
                ' Skips this column once a geometry longer than 16 characters is already set. The
                ' default "POINT(0 0)" is 10 characters long, so it never blocks this.
                If sGeomWKT.Length > 16 Then Continue For

                sGeomWKT = sFv
                sGeomWKT = sGeomWKT.Replace(";", ",")
                ' Replace works on the whole string, not just the prefix. For example "MULTIPOINT
                ' ZM (5 6)" becomes "POINT(5 6)" at the step below, because the trailing space is
                ' part of the search text.
                If sGeomWKT.StartsWith("MULTILINESTRING ZM ") Then
                    sGeomWKT = sGeomWKT.Replace("MULTILINESTRING ZM ", "LINESTRING")
                End If

                If sGeomWKT.StartsWith("MULTILINESTRING") Then
                    sGeomWKT = sGeomWKT.Replace("MULTILINESTRING", "LINESTRING")
                End If
                If sGeomWKT.StartsWith("MULTIPOINT ZM") Then
                    sGeomWKT = sGeomWKT.Replace("MULTIPOINT ZM ", "POINT")
                End If
                If sGeomWKT.StartsWith("POINTSTRING") Then
                    sGeomWKT = sGeomWKT.Replace("POINTSTRING", "POINT")
                End If

                If sGeomWKT.StartsWith("MULTIPOINT EMPTY") Then
                    ' An empty geometry here makes the row be dropped at the end, since Renbe mode
                    ' is set just above.
                    sGeomWKT = ""
                End If

                sGeomWKT = sGeomWKT.Replace(", ", ",")
                sGeomWKT = sGeomWKT.Replace("((", "(")

                sGeomWKT = ProcessLatLngGeom(sGeomWKT)

            ElseIf sFn = "GEOM" Or sFn = "MULTIPOINT EMPTY" Then
                sGeomWKT = sFv
                sGeomWKT = sGeomWKT.Replace(";", ",")

                If sGeomWKT.StartsWith("MULTILINESTRING ZM ") Then
                    sGeomWKT = sGeomWKT.Replace("MULTILINESTRING ZM ", "LINESTRING")
                End If

                If sGeomWKT.StartsWith("MULTILINESTRING") Then
                    sGeomWKT = sGeomWKT.Replace("MULTILINESTRING", "LINESTRING")
                End If
                If sGeomWKT.StartsWith("POINTSTRING") Then
                    sGeomWKT = sGeomWKT.Replace("POINTSTRING", "POINT")
                End If
                sGeomWKT = sGeomWKT.Replace("((", "(")
                sGeomWKT = ProcessLatLngGeom(sGeomWKT)

            ElseIf sFn = "_CLASS" Or sFn = "Feature" Then
                JSON_CLASS = sFv
            ElseIf sFn = "SubAsset" Then
                JSON_CLASS = sFv
                ' With "Gully - Kerb" and section "Defect" the class becomes "Gully" and then
                ' "Gully_Defect".
                If sFv.Contains("-") Then JSON_CLASS = getCSVField(0, sFv, "-").Trim()
                If _sCSVImportSectionName <> "" Then JSON_CLASS = JSON_CLASS + "_" + _sCSVImportSectionName
            ElseIf sFn = "_STYLE" Then
                sSTYLE = sFv.Replace(";", ",")

            ElseIf sFieldNameUpper = "EASTING" Or sFieldNameUpper = "X" Or sFieldNameUpper = "XPOS" Or sFieldNameUpper = "ITM E" Then
                sEASTING = sFv
            ElseIf sFieldNameUpper = "NORTHING" Or sFieldNameUpper = "Y" Or sFieldNameUpper = "YPOS" Or sFieldNameUpper = "ITM N" Then
                sNORTHING = sFv

            ElseIf sFieldNameUpper = "LAT" Then
                sLAT = sFv
            ElseIf sFieldNameUpper = "LONG" Or sFieldNameUpper = "LON" Then
                sLONG = sFv
            ElseIf sFieldNameUpper = "LATITUDE" Then
                sLAT = sFv
            ElseIf sFieldNameUpper = "LONGITUDE" Then
                sLONG = sFv
            ElseIf sFieldNameUpper = "ALTITUDE" Then
                sALT = sFv

            ElseIf sFieldNameUpper = "#NAME" Then
                'assumed image name
                Dim sImageUUID = sFv.Replace(".JPG", "")
                sImageUUID = sImageUUID.Replace(".jpg", "")
                sNewFOID = _sFoidCompanyPrefix + "-" + _sCSVCameraProject + "-" + sImageUUID

                'PhotoID
                'CameraPhoto
                'CameraProject

                sResult += mkJSONpair("Image", _sCSVCameraProject + "%2F" + sFv) + ","
                sResult += mkJSONpair("PhotoID", sImageUUID) + ","

                JSON_CLASS = "Camera"

            ElseIf sFieldNameUpper = "LEVEL" Or sFieldNameUpper = "Z" Then
                sLEVEL = sFv

            ElseIf sFieldNameUpper = "X1" Or sFieldNameUpper = "EASTING START" Or sFieldNameUpper = "EASTING_START" Then
                sX1 = sFv
            ElseIf sFieldNameUpper = "Y1" Or sFieldNameUpper = "NORTHING START" Or sFieldNameUpper = "NORTHING_START" Then
                sY1 = sFv

            ElseIf sFieldNameUpper = "X2" Or sFieldNameUpper = "EASTING END" Or sFieldNameUpper = "EASTING_END" Then
                sX2 = sFv
            ElseIf sFieldNameUpper = "Y2" Or sFieldNameUpper = "NORTHING END" Or sFieldNameUpper = "NORTHING_END" Then
                ' The line is built only when the Y2 column is reached, so X1, Y1 and X2 must come
                ' before Y2 in the header. Easting and northing are cleared so the point step
                ' below does not overwrite the line.
                sY2 = sFv

                If sX1 <> "" And sX2 <> "" Then
                    sGeomWKT = "LINESTRING(" + sX1 + " " + sY1 + "," + sX2 + " " + sY2 + ")"
                End If

                sEASTING = ""
                sNORTHING = "" 'swap in coords
            ElseIf sFn = "wkt_geom" Then
                ' "POINT (1 2)" becomes "POINT(1 2)", and ";" separators go back to commas.
                sGeomWKT = sFv.ToUpper()
                sGeomWKT = sGeomWKT.Replace(" (", "(").Replace(";", ",")

            Else
                ' Any other column becomes a plain attribute, and image paths are cut down to the
                ' file name.
                If sFv.ToUpper().EndsWith(".JPG") Then
                    sFv = Path.GetFileName(sFv)
                End If
                If _bReallySafeConvert Then
                    sFv = sFv.Trim({";"c})
                    sFv = sFv.Replace("'", " ")
                    sFv = sFv.Replace("&", " and ")
                    ' The output uses ":" between key and value, so colons inside values are
                    ' changed to semicolons.
                    sFv = sFv.Replace(":", ";")   'MXSpot JSON format uses : and , 
                End If

                ' Each pair ends with a comma. The last one is removed once the loop has finished.
                sResult += sFn + ":""" + sFv + ""","
            End If
        Next


        ' Both latitude and longitude are needed. sALT has no initial value, and in VB Nothing
        ' equals "", so a missing altitude column gets the default of 50.
        If sLAT <> "" And sLONG <> "" Then 'Lat and Lng were supplied....
            If sALT = "" Then sALT = "50" 'default altitude
            If _bAutoConvertLatLng Then
                ' Longitude goes in X and latitude in Y. The string altitude is converted
                ' implicitly into the Z argument.
                Dim p = quickLatLngtoEN(New dPT3d(ToDouble(sLONG), ToDouble(sLAT), sALT)) 'convert
                sEASTING = p.X.ToString("0.000")
                sNORTHING = p.Y.ToString("0.000") 'set
                sLEVEL = p.Z.ToString("0.000")
            Else 'just write out latlng
                sEASTING = sLONG
                sNORTHING = sLAT
                sLEVEL = sALT
            End If

        End If


        ' Explicit coordinates override any WKT from a geometry column. Easting 100, northing 200
        ' and level 5 give "POINT(100 200" after the trim, and then "POINT(100 200 5)".
        If sEASTING <> "" And sNORTHING <> "" Then
            sGeomWKT = "POINT(" + sEASTING + " " + sNORTHING + ")"
            If sLEVEL <> "" Then
                sGeomWKT = sGeomWKT.Trim(")") + " " + sLEVEL + ")"
            End If

        End If


        If sResult.Length > 0 Then sResult = sResult.Substring(0, sResult.Length - 1)

        Dim sDEFN As String = ""
        ' sDEFN is passed ByRef and may come back filled. The style from the file is used only
        ' when the row had no _STYLE column.
        Dim sSTYLEfromXMLfile = ExportHelper.FindAppropiateStyle(JSON_CLASS, sDEFN)
        If sSTYLE = "" Then sSTYLE = sSTYLEfromXMLfile

        If _bIsRenbeRia Then
            sResult = sResult.Replace("ASSET_CONDITION_ID", "CONDITION_SCORE")
            sResult = sResult.Replace("SI_DEFECT_ID", "DEFECT_TYPE")

            ' A score such as "3 - Poor" is cut to its first character, "3". Values of one
            ' character are left unchanged.
            Dim s = ExtractJSONfield("CONDITION_SCORE", sResult)
            If s.Length > 1 Then
                sResult = UpdateJSONField("CONDITION_SCORE", s.Substring(0, 1), sResult)
            End If

            ' Marker post and long stop sections replace the class, FOID and style. The new FOID
            ' is built from an attribute already in the row.
            If _sCSVImportSectionName = "MarkerPost" Then
                JSON_CLASS = "MarkerPost"
                sNewFOID = "CP-MP-" + ExtractJSONfield("ESRI_MARKERPOST", sResult)
                sSTYLE = ExportHelper.FindAppropiateStyle(JSON_CLASS, sDEFN)
            End If
            If _sCSVImportSectionName = "LongStop" Then
                JSON_CLASS = "LongstopID"
                sNewFOID = "CP-LS-" + ExtractJSONfield("LONGSTOP_INSPECTION_ID", sResult)
                sSTYLE = ExportHelper.FindAppropiateStyle(JSON_CLASS, sDEFN)
                If sGeomWKT = "" Then
                    sGeomWKT = "POINT(1000 1000)"
                End If

            End If

            ' Linear classes keep the point's coordinates but relabel the geometry as LINESTRING.
            Dim sGeomType = GetGeomType(JSON_CLASS)
            If sGeomType = "Linear" And sGeomWKT.StartsWith("POINT") Then
                sGeomWKT = sGeomWKT.Replace("POINT", "LINESTRING")
            End If
        End If


        ' Keys are written in a fixed order: class, FOID, geometry, style, then the row
        ' attributes. The trailing comma after the brace is part of each line.
        sResult = "{" + ExportHelper.mkJSONpair("_CLASS", JSON_CLASS) + "," + ExportHelper.mkJSONpair("_FOID", sNewFOID) + "," + ExportHelper.mkJSONpair("_GEOM", sGeomWKT) + "," + ExportHelper.mkJSONpair("_STYLE", sSTYLE) + "," + sResult + "},"
        'Recursion  Here if the style has a rule with a sub style
        '
        If sDEFN <> "" Then
            ExportHelper.RestyleOnAttribute(sResult, sDEFN, JSON_CLASS)
        End If


        ' The caller skips empty results, so the row produces no output line.
        If (_bIsRenbeRia And sGeomWKT = "") Then
            ' EMPTY putting it on zero island causes a problem
            Return "" ' cant have objects with empty geom
        End If

        ' Only the exact default text counts. "POINT(0 0 5)" is not counted.
        If sGeomWKT = "POINT(0 0)" Then _iNullCoordPointsEncountered += 1

        Return sResult

    End Function

    ''' <summary>
    ''' Writes two short crossing lines for one section, one at its start point and one at its end
    ''' point. Each is perpendicular to the bearing from p1 to p2, and both are appended straight to
    ''' the JFL file.
    ''' </summary>
    Private Sub AppendSingleHaddamsSectionsToJFL(ByVal sSectionName As String, x1 As Double, y1 As Double, x2 As Double, y2 As Double, ByVal sJFL As String)

        Dim p1 As New kmtMaths.dPT(x1, y1)
        Dim p2 As New kmtMaths.dPT(x2, y2)

        Dim dbearing = kmtMaths.GetBearing(p1.X, p1.Y, p2.X, p2.Y)

        Dim p01 As New dPT3d
        Dim p02 As New dPT3d

        ' Offsets of +50 and -50 along the bearing plus a quarter turn (radians) give a 100-unit
        ' segment centred on p1.
        BrgDistCalc2D(p1.X, p1.Y, dbearing + Math.PI / 2, 50.0, p01.X, p01.Y)
        BrgDistCalc2D(p1.X, p1.Y, dbearing + Math.PI / 2, -50.0, p02.X, p02.Y)

        Dim lPts As List(Of dPT3d) = New List(Of dPT3d)
        lPts.Add(p01)
        lPts.Add(p02)
        Dim sStartWKT = kmtMaths.PolyLinetoWKT(lPts, False)

        Dim JSON1 = "{" + ExportHelper.mkJSONpair("_CLASS", "HAPMS_ROUTE") + "," + ExportHelper.mkJSONpair("_FOID", "CP-ST-" + sSectionName) + "," + ExportHelper.mkJSONpair("_GEOM", sStartWKT) + "," + ExportHelper.mkJSONpair("_STYLE", "Yellow,1") + "},"
        File.AppendAllText(sJFL, JSON1 + Environment.NewLine)


        'next section
        '
        BrgDistCalc2D(p2.X, p2.Y, dbearing + Math.PI / 2, 50.0, p01.X, p01.Y)
        ' The same point objects are reused. The start WKT was already turned into a string, so it
        ' is not affected.
        BrgDistCalc2D(p2.X, p2.Y, dbearing + Math.PI / 2, -50.0, p02.X, p02.Y)

        lPts.Clear()
        lPts.Add(p01)
        lPts.Add(p02)
        Dim sEndWKT = kmtMaths.PolyLinetoWKT(lPts, False)

        Dim JSON2 = "{" + ExportHelper.mkJSONpair("_CLASS", "HAPMS_ROUTE") + "," + ExportHelper.mkJSONpair("_FOID", "CP-ED-" + sSectionName) + "," + ExportHelper.mkJSONpair("_GEOM", sEndWKT) + "," + ExportHelper.mkJSONpair("_STYLE", "Red,1") + "},"
        File.AppendAllText(sJFL, JSON2 + Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Only runs after the JFL file has been written. It finds the block between the "HAPMS E_N
    ''' DATA" line and the next ",,," line, and adds markers for a row only if some JFL line has the
    ''' same HAPMS_ROUTE_ID. Markers appended during the loop are not seen, because the JFL lines
    ''' were read once at the start.
    ''' </summary>
    Private Function AppendHaddamsSections(ByVal sCSV As String, ByVal sJFL As String)
        Dim slinesJFL() As String = System.IO.File.ReadAllLines(sJFL)
        Dim slinesSurvey() As String = System.IO.File.ReadAllLines(sCSV) 'should drop this

        Dim bInHaddamsSection As Boolean = False

        For Each line In slinesSurvey

            If line.StartsWith("HAPMS E_N DATA") Then
                bInHaddamsSection = True
            ElseIf bInHaddamsSection And line.StartsWith(",,,") Then
                bInHaddamsSection = False
            ElseIf bInHaddamsSection Then
                Dim hapmsID = getCSVField(0, line, ",")
                Dim x1 As Double = getCSVFieldN(1, line, ",")
                Dim y1 As Double = getCSVFieldN(2, line, ",")
                Dim x2 As Double = getCSVFieldN(3, line, ",")
                Dim y2 As Double = getCSVFieldN(4, line, ",")

                Dim isMatch = False
                For Each jflLine In slinesJFL
                    Dim HAPMS_ROUTE_ID = ExtractJSONfield("HAPMS_ROUTE_ID", jflLine)
                    If HAPMS_ROUTE_ID = hapmsID Then
                        isMatch = True
                    End If
                Next

                If isMatch = True Then
                    AppendSingleHaddamsSectionsToJFL(hapmsID, x1, y1, x2, y2, sJFL)
                End If

            End If

        Next line


    End Function


    ''' <summary>
    ''' A comma is preferred over a tab when both appear. A line with neither still returns a comma.
    ''' </summary>
    Private Function GuessDelimiter(ByVal sLine As String)

        If sLine.Contains(",") Then
            Return ","
        ElseIf sLine.Contains(vbTab) Then
            Return vbTab

        End If

        Return ","
    End Function

    'Converts a CSV file to a JFL file given an Excel template
    'New import format based on Exceltemplate exported all object on one line delimintad by '_TAB_'
    'this is to preseve hidden char attribute space info
    '
    Public Function ConvertCSVtoJFL(ByVal sCSV As String, ByVal sJFL As String, ByVal sUser As String) As Boolean
        ' Per-run state is reset here, because ConvertSingleLineCSVtoJSON reads these fields.
        _sConversionWarning = ""
        _iNullCoordPointsEncountered = 0
        _sDefaultClass = GetConfigSetting("IMPORTCSVFEATURE")
        _FoidField = GetConfigSetting("IMPORTCSVFOIDFIELD")
        ' The counter goes up for every non-blank line, headers and section lines included. With a
        ' start value of n, the header line uses n and the first data row gets n+1.
        Dim iFOID As Long = GenerateStartingFOID()
        Dim bIsHaddams As Boolean = False

        Dim sJFLArray As New List(Of String)

        If GetConfigSetting("REMOVECSVSPACES") = "1" Then
            _bRemoveCSVFeildNameSpaces = True
        End If

        If GetConfigSetting("MAINTAINSHPLATLNG") = "1" Then
            _bAutoConvertLatLng = False
        End If

        ' A setting of "?" asks the user for the value. An empty answer falls back to the CSV file
        ' name below.
        If _sDefaultClass = "?" Then
            _sDefaultClass = InputBox("Enter Feature type to import as", "Console", Path.GetFileNameWithoutExtension(sCSV))
        End If


        If _FoidField = "?" Then _FoidField = InputBox("Enter ID Field", "Console")

        If _sDefaultClass = "" Then _sDefaultClass = Path.GetFileNameWithoutExtension(sCSV)

        _sCSVCameraProject = ""
        If _sDefaultClass.ToLower().StartsWith("camera") Then
            _sDefaultClass = "Camera"
            ' A file named "camera-ProjA-01" gives the project "ProjA", the second dash-separated
            ' field.
            _sCSVCameraProject = getCSVField(1, Path.GetFileNameWithoutExtension(sCSV), "-")

        End If

        ' Stage 1 covers reading the file, so a failure there is reported as a locked file. Stage
        ' 2 covers everything after that.
        Dim iLineConvert As Integer = 0
        Try
            iLineConvert = 1
            Dim sAllReplacementCSV() = File.ReadAllLines(sCSV)
            '
            sJFLArray.Add(ExportHelper.mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sUser, ""))


            Dim sHeader() As String = Nothing

            Dim sDelimiter As String = ","

            For Each sCSVline In sAllReplacementCSV
                iLineConvert = 2
                ' A "_CLASS" line clears the header, so the header branch below takes this same
                ' line as the new header.
                If sCSVline.StartsWith("_CLASS") Then
                    sHeader = Nothing
                End If

                If sCSVline = "" Then Continue For 'skip blank lines
                '  f we have encountered a new mobilise CSV header
                If sCSVline.StartsWith("INVENTORY DATA,,,") Or sCSVline.StartsWith("CONDITION DATA,,,") Or sCSVline.StartsWith("DEFECTS DATA,,,") Or sCSVline.StartsWith("HAPMS E_N DATA,,,,,,") Or sCSVline.StartsWith("MARKERPOST E_N DATA,,,") Or sCSVline.StartsWith("LONGSTOP INSPECTION ID,,,") Then
                    _sCSVImportSectionName = ""
                    If sCSVline.StartsWith("CONDITION DATA") Then
                        _sCSVImportSectionName = "Condition"
                    End If

                    If sCSVline.StartsWith("DEFECTS DATA") Then
                        _sCSVImportSectionName = "Defect"
                    End If

                    If sCSVline.StartsWith("HAPMS E_N DATA") Then
                        _sCSVImportSectionName = "Hadams"
                    End If
                    If sCSVline.StartsWith("MARKERPOST E_N DATA") Then
                        _sCSVImportSectionName = "MarkerPost"
                    End If
                    If sCSVline.StartsWith("LONGSTOP INSPECTION ID") Then
                        _sCSVImportSectionName = "LongStop"
                    End If

                    'important null header to new header will be Next line
                    sHeader = Nothing

                ElseIf sHeader Is Nothing Then ' othewise asume this csv did not come from Connect pipeline

                    ' The delimiter is guessed again only when the header line lacks the current
                    ' one. The guess then applies to later lines.
                    If Not sCSVline.Contains(sDelimiter) Then
                        sDelimiter = GuessDelimiter(sCSVline)
                    End If

                    ' Lines without the delimiter are skipped while waiting for a header.
                    If getCharCount(sCSVline, sDelimiter) = 0 Then Continue For

                    sCSVline = RemoveQuotes(sCSVline)
                    If _bRemoveCSVFeildNameSpaces Then 'set from config
                        sCSVline = sCSVline.Replace(" ", "_")
                    End If
                    sHeader = sCSVline.Split(CChar(sDelimiter))
                ElseIf sCSVline.StartsWith(",,,,") Then
                    sHeader = Nothing 'flag next line is a header
                ElseIf _sCSVImportSectionName = "Hadams" Then ' Disreguard HADDAMS line
                    bIsHaddams = True
                Else

                    Dim s As String = ConvertSingleLineCSVtoJSON(sHeader, iFOID, sCSVline, sDelimiter)

                    If s <> "" Then
                        sJFLArray.Add(s)
                    End If
                End If
                iFOID += 1

            Next

            ' The whole file is written at once, which the append step needs because it reads this
            ' file back.
            File.WriteAllLines(sJFL, sJFLArray.ToArray)
            If bIsHaddams = True Then
                AppendHaddamsSections(sCSV, sJFL)
            End If

            If _iNullCoordPointsEncountered > 0 Then
                _sConversionWarning = _iNullCoordPointsEncountered & " null coorindate records imported"
            End If

            Return True
        Catch eX As Exception
            ' The stage tells a read failure apart from a conversion error. In either case the
            ' function returns without True.
            If iLineConvert = 1 Then
                AddProgress(sCSV + " is Locked, unable to convert at this time")
            Else
                AddProgress(eX.Message)
            End If

        End Try


    End Function


    ''' <summary>
    ''' Holds the warning set by the last ConvertCSVtoJFL run, or "" if there was none.
    ''' </summary>
    Public Function GetAnyConversionWarning() As String
        Return _sConversionWarning
    End Function


    ''' <summary>
    ''' Joins one object's field names with the class delimiter field, leaving out _STYLE.
    ''' </summary>
    Private Function OutputCSVheaderFromJSON(ByVal sJSON As String)
        Dim lsAttNames = ExtractJSONFieldNames(sJSON)
        Dim sCSVline As String = ""

        For Each sFN In lsAttNames
            If sFN = "_STYLE" Then
                Continue For
            End If

            sCSVline += sFN + _sDelimiter
        Next
        If sCSVline.Length > 0 Then sCSVline = sCSVline.Substring(0, sCSVline.Length - 1)

        Return sCSVline
    End Function

    ''' <summary>
    ''' Builds the union of field names over every line of the given class, in the order first seen.
    ''' This way a field found only on later objects still gets a column.
    ''' </summary>
    Private Function OutputCSVheaderFromJSONs(ByVal sClass As String, ByVal slines() As String)
        '
        ' Get all attribute names of Class feature need to output correct CSV header
        '
        Dim lHeader As New List(Of String)

        For Each sJson In slines
            Dim sFeatureclass = ExtractJSONfield("_CLASS", sJson)
            If sFeatureclass = sClass Then
                Dim lsAttNames = kmtUtils.ExtractJSONFieldNames(sJson)

                For Each sFN In lsAttNames
                    If sFN = "_STYLE" Then
                        Continue For
                    End If

                    If lHeader.IndexOf(sFN) = -1 Then
                        lHeader.Add(sFN)
                    End If
                Next
            End If

        Next

        Dim sCSVline As String = ""

        For Each sFN In lHeader
            sCSVline += sFN + _sDelimiter
        Next
        If sCSVline.Length > 0 Then sCSVline = sCSVline.Substring(0, sCSVline.Length - 1)

        Return sCSVline
    End Function

#End Region

#Region "Check for Well Defined Report template"

    Private Function CheckForReportTemplate(ByVal sJFL As String, ByRef sCSVHeaderLine As String, ByRef sCSVDefined As String) As Boolean
        ' The template is looked up by the JFL file name, and it needs at least two lines: the
        ' header and the defined line.
        Dim sCSV As String = GetMyDaldarixFormsFolder() + "\Templates\" + Path.GetFileNameWithoutExtension(sJFL) + " Template.CSV"

        If Not File.Exists(sCSV) Then Return False

        Dim csvLines = File.ReadAllLines(sCSV)
        If csvLines.Length < 2 Then Return False
        sCSVHeaderLine = csvLines(0)
        sCSVDefined = csvLines(1)

        Return True
    End Function


    ''' <summary>
    ''' The _sDelimiter parameter hides the class field of the same name inside this method.
    ''' </summary>
    Private Function CheckForWellDefinedTemplate(ByVal sClass As String, ByRef sCSVHeaderLine As String, ByRef sCSVDefined As String, ByVal _sDelimiter As String) As Boolean
        '
        ' Does not account for Mutli Sheet Templates !!!!!!!!!!
        '
        Dim sCSV As String = GetMyDaldarixFormsFolder() + "\Templates\" + sClass + ".CSV"

        If _bExportToFormSpec = True Then

            ' Support to read form template spec definition

            Dim sFormSpec = GetMyDaldarixFormsFolder() + "\" + sClass + ".JSN"
            If File.Exists(sFormSpec) Then
                Dim formDefin() = File.ReadAllLines(sFormSpec)

                ' With form-spec export on and a .JSN file present, the header is made from the
                ' fixed keys plus each FieldName line, and the defined line is the same text.
                sCSVHeaderLine = "_CLASS,_FOID,_GEOM"

                For Each jsn In formDefin
                    If jsn.Contains("FieldName") Then
                        sCSVHeaderLine += "," + ExtractJSONfield("FieldName", jsn)
                    End If
                Next

                sCSVHeaderLine += ",_EDITTED"
                sCSVDefined = sCSVHeaderLine
                Return True

            End If

        End If


        If Not File.Exists(sCSV) Then Return False

        Dim csvLines As List(Of String) = kmtUtils.ReadAllLines(sCSV)
        ' A template with only one line uses its header as the defined line too.
        If csvLines.Count > 0 Then sCSVHeaderLine = csvLines(0)
        If csvLines.Count > 1 Then
            sCSVDefined = csvLines(1)
        Else
            sCSVDefined = sCSVHeaderLine
        End If

        ' A comma-based template is switched to the current delimiter, for example a tab, when it
        ' lacks that delimiter.
        If sCSVHeaderLine.Contains(_sDelimiter) = False Then
            sCSVHeaderLine = sCSVHeaderLine.Replace(",", _sDelimiter)
        End If

        If sCSVDefined.Contains(_sDelimiter) = False Then
            sCSVDefined = sCSVDefined.Replace(",", _sDelimiter)
        End If

        Return True
    End Function

#End Region

#Region "Quick LatLng Coversion"

    ''' <summary>
    ''' The Static converter is built on the first call that finds a setting and is reused after
    ''' that. It is separate from the one in quickLatLngtoEN. With no setting, the result is
    ''' (0,0,0).
    ''' </summary>
    Public Function quickENtoLatLng(dENZ As dPT3d) As dPT3d
        Static _DesktopCoordSys As fenveNia.DesktopCoordSysConverter = Nothing

        Dim p As New dPT3d(0, 0, 0)

        Dim dLAT, dLNG, dALT As Double
        If _DesktopCoordSys Is Nothing Then
            Dim sDeskTopCoordSys As String = GetConfigSetting("GPSCOORDSYS")
            If sDeskTopCoordSys = "" Then Return p
            sDeskTopCoordSys = GetMyDaldarixFolder() + "\Resources\" + sDeskTopCoordSys + ".DAT"
            _DesktopCoordSys = New fenveNia.DesktopCoordSysConverter(sDeskTopCoordSys)
            If _DesktopCoordSys Is Nothing Then Return p
        End If

        _DesktopCoordSys.ENZtoLatLngAlt(dENZ.X, dENZ.Y, dENZ.Z, dLAT, dLNG, dALT)

        ' The result puts longitude in X and latitude in Y, matching what quickLatLngtoEN expects
        ' as input.
        p.X = dLNG
        p.Y = dLAT
        p.Z = dALT

        Return p

    End Function


    Public Function quickLatLngtoEN(dLL As dPT3d) As dPT3d
        Static _DesktopCoordSys As fenveNia.DesktopCoordSysConverter = Nothing

        Dim p As New dPT3d(0, 0, 0)

        Dim dE, dN, dZ As Double
        If _DesktopCoordSys Is Nothing Then
            Dim sDeskTopCoordSys As String = GetConfigSetting("GPSCOORDSYS")
            ' For a WGS84 setting the input is returned unchanged. Nothing is cached in that case,
            ' so the setting is read again on every call.
            If sDeskTopCoordSys.Contains("WGS84") Then
                p = dLL 'Why bother
                Return p
            End If
            If sDeskTopCoordSys = "" Then Return p
            Dim sDCS As String = GetMyDaldarixFolder() + "\Resources\" + sDeskTopCoordSys + ".DAT"
            _DesktopCoordSys = New fenveNia.DesktopCoordSysConverter(sDCS)
            If _DesktopCoordSys Is Nothing Then Return p
        End If

        ' The converter takes latitude first, which is Y in the input point, and then longitude,
        ' which is X.
        _DesktopCoordSys.LatLngAlttoENZ(dLL.Y, dLL.X, dLL.Z, dE, dN, dZ)

        p.X = dE
        p.Y = dN
        p.Z = dZ

        Return p

    End Function

#End Region


End Class
