' Converts GPS logs, GPX tracks, indented XML and delimited camera rows into JFL feature lines,
' and reshapes existing JFL files. Each feature line is a brace-delimited record with _CLASS,
' _FOID and _GEOM fields, and most records end with a trailing comma. GPXtoLOG passes each track
' point to ExportLogPoint, which writes a $GPGGA-style line and appends the projected X, Y and Z
' as fields 15 to 17. ConvertLOGtoPolyLineStatusJFL reads those three fields back and cuts the
' track into status polylines at transition points taken from an existing JFL, using
' GetNextTransition as a queue. ConvertJFLtoSegments uses SplitIntoSegments to cut LINESTRING
' features into pieces of a set length, and SplitJFLOnField spreads lines into one file per field
' value.
Partial Public Class JFLtoASCII

    ''' <summary>
    ''' Reads a comma-separated log with the timestamp in field 0 and latitude and longitude in
    ''' fields 2 and 3. Each accepted point is projected and written as a NODE point feature. A
    ''' final LINESTRING feature joins every accepted point in file order. Returns True on success;
    ''' on failure sErrorMsg holds the exception message.
    ''' </summary>
    Public Function ConvertLOGtoJFL(sLOG As String, sJFL As String, ByRef sErrorMsg As String) As Boolean
        Dim sClassName As String = ""

        Dim sGpsCoordsys = pelritoUtils.GetConfigSetting("GPSCOORDSYS")
        ' The setting names a .DAT file in the Resources folder under GetMyDaldarixFolder, so a
        ' setting of X becomes ...\Resources\X.DAT.
        sGpsCoordsys = pelritoUtils.GetMyDaldarixFolder & "\Resources\" & sGpsCoordsys & ".DAT"
        Dim myCoordSys As New fenveNia.DesktopCoordSysConverter(sGpsCoordsys)
        If myCoordSys Is Nothing Then pelritoUtils.ShowError("Coord Sys Failed") : Return False

        ' The closing polyline is classed by the log's file name without its extension, so
        ' "run1.log" gives the class "run1".
        sClassName = System.IO.Path.GetFileNameWithoutExtension(sLOG)
        Dim iFOID As Int64 = pelritoUtils.GenerateStartingFOID

        Dim sr As System.IO.StreamReader = Nothing
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            sr = New System.IO.StreamReader(sLOG)
            sw = New System.IO.StreamWriter(sJFL)
            ' The job header is written first so it comes before every feature line.
            sw.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), _sDefaultClass, ""))

            Dim sLOGline As String
            Dim sJFLline As String = ""
            ' Each accepted point appends "x y, " here, and the string is closed after the loop.
            Dim sWKT As String = "LINESTRING("
            Do
                sLOGline = sr.ReadLine
                If sLOGline Is Nothing Then Exit Do

                Dim sTimeStamp = pelritoUtils.getCSVField(0, sLOGline, ",")
                Dim dLat As Double = pelritoUtils.getCSVFieldN(2, sLOGline, ",")
                Dim dLng As Double = pelritoUtils.getCSVFieldN(3, sLOGline, ",")
                Dim dX As Double = 0, dY As Double = 0, dZ As Double = 0

                ' Only points with latitude strictly between 50 and 60 and longitude strictly
                ' between -2 and 4 are used. A line whose fields parse to 0,0 falls outside this
                ' window and adds neither a node nor a vertex.
                If dLat > 50 And dLat < 60 And dLng < 4 And dLng > -2 Then
                    ' The altitude passed in is a fixed 50. The projected values are read back
                    ' from dX and dY.
                    myCoordSys.LatLngAlttoENZ(dLat, dLng, 50, dX, dY, dZ)
                    sWKT = sWKT & dX.ToString("0.000") & " " & dY.ToString("0.000") & ", "
                    Dim sGEOM = "POINT(" & dX.ToString("0.000") & " " & dY.ToString("0.000") & ")"
                    ' Each node carries the raw timestamp text. The FOID advances only for
                    ' accepted points, so the node FOIDs run consecutively.
                    sw.WriteLine("{_CLASS:""" & "NODE" & """,_FOID:""" & iFOID & """,_GEOM:""" & sGEOM & """,TIMESTAMP:""" & sTimeStamp & """},")
                    iFOID += 1
                End If
            Loop
            ' Trailing commas and spaces are trimmed before the closing bracket, so
            ' "LINESTRING(1.000 2.000, 3.000 4.000, " becomes "LINESTRING(1.000 2.000, 3.000
            ' 4.000)". If no point was accepted the result is "LINESTRING()".
            sWKT = sWKT.TrimEnd(","c, " "c) & ")"

            ' The polyline takes the FOID that follows the last node, so it does not share an FOID
            ' with any node.
            sJFLline = "{" & pelritoUtils.mkJSONpair("_CLASS", sClassName) & "," & pelritoUtils.mkJSONpair("_FOID", iFOID.ToString) & "," & pelritoUtils.mkJSONpair("_GEOM", sWKT)
            sJFLline = sJFLline & "," & pelritoUtils.mkJSONpair("JOBNAME", System.IO.Path.GetFileNameWithoutExtension(sLOG))
            sJFLline = sJFLline & "},"
            sw.WriteLine(sJFLline)

            sr.Close()
            sw.Close()

            ' Any exception closes both files and ends in the default False return, with its
            ' message in sErrorMsg.
            Return True
        Catch eX As Exception
            sErrorMsg = eX.Message
            If sr IsNot Nothing Then sr.Close()
            If sw IsNot Nothing Then sw.Close()
        End Try
    End Function
    ''' <summary>
    ''' Removes lines from the front of the shared list until one has a non-empty _CLASS, and
    ''' returns that line. Lines without a class, such as headers, are thrown away. Returns "" when
    ''' the list is empty or runs out, so repeated calls step forward through the transitions.
    ''' </summary>
    Private Function GetNextTransition(sLines As List(Of String)) As String
        If sLines.Count = 0 Then Return ""
        Do
            Dim sLineGeoJSON As String = sLines.First
            sLines.RemoveAt(0)
            If pelritoUtils.ExtractJSONfield("_CLASS", sLineGeoJSON) <> "" Then Return sLineGeoJSON
        Loop While sLines.Count > 0
        Return ""
    End Function
    ''' <summary>
    ''' Copies the existing JFL to sNEWJFL, then walks the $GPGGA lines and gathers their projected
    ''' points into a polyline. When a point comes within 1 m of the current transition point, the
    ''' polyline is written with the current status, and the next transition is taken from the
    ''' queue. Status starts as "NA". After each transition it becomes the _CLASS of the transition
    ''' just fetched, and it keeps its old value when no transition is left.
    ''' </summary>
    Public Function ConvertLOGtoPolyLineStatusJFL(sLog As String, sJFL As String, sNEWJFL As String) As Boolean
        Dim sClassName As String = ""

        sClassName = "Condition"
        Dim iFOID As Int64 = pelritoUtils.GenerateStartingFOID

        Dim sr As System.IO.StreamReader
        sr = New System.IO.StreamReader(sLog)
        Dim sw As System.IO.StreamWriter
        sw = New System.IO.StreamWriter(sNEWJFL)

        ' The whole file is held in memory. The same list is copied to the output first, before
        ' GetNextTransition starts removing lines from it.
        Dim ExistingPolyLinesStatii As List(Of String) = System.IO.File.ReadAllLines(sJFL).ToList
        For Each sLine In ExistingPolyLinesStatii
            sw.WriteLine(sLine)
        Next

        ' The first transition is fetched before the loop, so the first comparison has a point to
        ' test against.
        Dim sStatusLine As String = GetNextTransition(ExistingPolyLinesStatii)
        Dim sStatus As String = "NA"
        Dim sStatusPoint As String = pelritoUtils.ExtractJSONfield("_GEOM", sStatusLine)
        Dim dPTs As New List(Of pelritoMaths.dPT3d)
        Do
            Dim sLOGline As String = sr.ReadLine
            If sLOGline Is Nothing Then Exit Do
            If sLOGline.StartsWith("$GPGGA") Then

                ' In logs written by ExportLogPoint, fields 15, 16 and 17 hold the projected X, Y
                ' and Z appended after the checksum, so dX and dY carry projected values here,
                ' not degrees.
                Dim dX As Double = pelritoUtils.getCSVFieldN(15, sLOGline, ",")
                Dim dY As Double = pelritoUtils.getCSVFieldN(16, sLOGline, ",")
                Dim dZ As Double = pelritoUtils.getCSVFieldN(17, sLOGline, ",")
                ' The transition point is parsed again from its WKT text for every $GPGGA line.
                Dim dStatusPoint As New pelritoMaths.dPT3d(sStatusPoint)
                If pelritoMaths.GetDist(dX, dY, dStatusPoint.X, dStatusPoint.Y) < 1 Then 'Found a transition point within 1m
                    'End current polyline segment and write the newly complete segment with the current status
                    dPTs.Add(New pelritoMaths.dPT3d(dX, dY, dZ))
                    Dim sWKT As String = pelritoMaths.PolyLinetoWKT(dPTs, False)
                    sw.WriteLine("{_CLASS:""" & sClassName & """,_FOID:""" & iFOID & """,_GEOM:""" & sWKT & """,VALUE:""" & sStatus & """},")
                    ' The queue advances only when a match is found, so transitions are matched
                    ' strictly in file order.
                    sStatusLine = GetNextTransition(ExistingPolyLinesStatii)
                    sStatusPoint = pelritoUtils.ExtractJSONfield("_GEOM", sStatusLine)
                    If sStatusPoint <> "" Then sStatus = pelritoUtils.ExtractJSONfield("_CLASS", sStatusLine)
                    iFOID += 1
                    dPTs.Clear()
                    dPTs.Add(New pelritoMaths.dPT3d(dX, dY, dZ))
                Else 'Not a transition point, so accumulate positions till you find one
                    dPTs.Add(New pelritoMaths.dPT3d(dX, dY, dZ))
                End If
            End If
        Loop

        sr.Close()
        ' Points left after the last transition are written without a VALUE field, and only when
        ' there are at least two. A single leftover point produces no line.
        If dPTs.Count > 1 Then
            Dim sWKT As String = pelritoMaths.PolyLinetoWKT(dPTs, False)
            sw.WriteLine("{_CLASS:""" & sClassName & """,_FOID:""" & iFOID & """,_GEOM:""" & sWKT & """},")
        End If
        sw.Close()

        Return True
    End Function
    ''' <summary>
    ''' Parses XML line by line, relying on indentation. A line starting with " &lt;" (one space)
    ''' opens a feature whose tag name is its class, and a line starting with " &lt;/" writes that
    ''' feature as a point. Between them, the first non-GEOM child gives the FOID, the second gives
    ''' X, the third gives Y, and any later child becomes an extra JSON pair.
    ''' </summary>
    Public Function ConvertXMLtoJFL(sXML As String, sJFL As String, ByRef sErrorMsg As String) As Boolean

        Dim iFOID As Int64 = pelritoUtils.GenerateStartingFOID

        Dim sr As System.IO.StreamReader = Nothing
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            sr = New System.IO.StreamReader(sXML)
            sw = New System.IO.StreamWriter(sJFL)
            sw.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), "FastMap Office", ""))

            Dim bFOID As Boolean = False
            Dim sFOID As String = ""
            Dim sjson As String = ""
            Dim dX As Double, dY As Double
            Dim iCount As Integer
            Dim sClass As String = ""
            Do
                Dim sLine As String = sr.ReadLine
                If sLine Is Nothing Then Exit Do
                ' The closing test must come first, because a " </" line also starts with " <".
                If sLine.StartsWith(" </") Then
                    bFOID = False
                    ' Trim removes the trailing comma left by the last extra pair.
                    sjson = sjson.Trim(",")
                    Dim sWKT = "POINT(" & dX.ToString("0.000") & " " & dY.ToString("0.000") & ")"
                    Dim sStyle = ExportHelper.FindAppropiateStyle(sClass, "NA")
                    ' The FOID is taken from the first child. If the feature has no children, it
                    ' stays at the iFOID value set when the feature opened.
                    sw.WriteLine("{_CLASS:""" & sClass & """,_FOID:""" & sFOID & """,_GEOM:""" & sWKT & """," & ExportHelper.mkJSONpair("_STYLE", sStyle) & If(sjson = "", "", "," & sjson) & "},")
                    iFOID += 1
                ElseIf sLine.StartsWith(" <") Then
                    bFOID = True
                    sFOID = iFOID.ToString
                    sjson = ""
                    dX = 0 : dY = 0
                    iCount = 0
                    sjson = ""
                    ' Replacing ">" with "<" makes the tag name field 1 of a "<" split, so
                    ' "<Tree>" becomes "<Tree<" and gives "Tree".
                    sLine = sLine.Trim.Replace(">", "<")
                    sClass = pelritoUtils.getCSVField(1, sLine, "<")
                ElseIf bFOID = True Then
                    sLine = sLine.Trim.Replace(">", "<")
                    ' GEOM child lines are skipped and not counted, so they do not shift the FOID,
                    ' X, Y order.
                    If sLine.StartsWith("<GEOM") Then
                    Else
                        ' For a child such as "<X>123.4</X>", the rewrite gives "<X<123.4</X<", so
                        ' field 1 is the name "X" and field 2 is the value "123.4".
                        If iCount = 0 Then sFOID = pelritoUtils.getCSVField(2, sLine, "<")
                        If iCount = 1 Then dX = pelritoUtils.ToDouble(pelritoUtils.getCSVField(2, sLine, "<"))
                        If iCount = 2 Then dY = pelritoUtils.ToDouble(pelritoUtils.getCSVField(2, sLine, "<"))
                        If iCount > 2 Then sjson = sjson & ExportHelper.mkJSONpair(pelritoUtils.getCSVField(1, sLine, "<"), pelritoUtils.getCSVField(2, sLine, "<")) & ","
                        iCount += 1
                    End If
                End If
            Loop
            sr.Close()
            sw.Close()
            Return True
        Catch eX As Exception
            sErrorMsg = eX.Message
            If sr IsNot Nothing Then sr.Close()
            If sw IsNot Nothing Then sw.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes one $GPGGA-style line holding the time, the unsigned latitude and longitude with
    ''' hemisphere letters, and a fixed block of literal fields. The projected X, Y and Z follow
    ''' after the "*7E" text as fields 15, 16 and 17, which is where ConvertLOGtoPolyLineStatusJFL
    ''' reads them.
    ''' </summary>
    Private Sub ExportLogPoint(sw As System.IO.StreamWriter, ByRef myCoordSys As fenveNia.DesktopCoordSysConverter, slat As String, slon As String, stime As String)
        Dim dX As Double, dY As Double, dZ As Double
        ' Projection uses the signed values before the signs are removed below.
        myCoordSys.LatLngAlttoENZ(pelritoUtils.ToDouble(slat), pelritoUtils.ToDouble(slon), 50, dX, dY, dZ)
        ' Keeps the part after "T" and strips "Z" and the colons, so "...T12:34:56Z" becomes
        ' "123456".
        stime = pelritoUtils.getCSVField(1, stime, "T").Replace("Z", "").Replace(":", "")
        Dim NorS As String = "N"
        Dim EorW As String = "E"
        ' The sign moves into the hemisphere letter, so "-1.5" is written as "1.5" with "W". The
        ' values stay in the decimal form they arrived in.
        If slat.StartsWith("-") Then NorS = "S" : slat = slat.Replace("-", "")
        If slon.StartsWith("-") Then EorW = "W" : slon = slon.Replace("-", "")

        Dim sGPGGA As String = "$GPGGA,"
        sGPGGA = sGPGGA & stime & "," & slat & "," & NorS & "," & slon & "," & EorW
        sGPGGA = sGPGGA & ",1,99,5.5,50,M,56.05,M,,*7E"
        sGPGGA = sGPGGA & "," & dX.ToString("0.000") & "," & dY.ToString("0.000") & "," & dZ.ToString("0.000")
        sw.WriteLine(sGPGGA)
    End Sub
    ''' <summary>
    ''' Streams the GPX file with XmlTextReader. Each trkpt start clears the stored values and reads
    ''' its lat and lon attributes. Text inside a time element is captured, and each trkpt end
    ''' writes one log line through ExportLogPoint.
    ''' </summary>
    Public Sub GPXtoLOG(sGPX As String, sLOG As String)
        Dim reader As New System.Xml.XmlTextReader(sGPX)
        Dim sw As New System.IO.StreamWriter(sLOG)
        Dim bIsTrkPt = False
        Dim bIsTime = False
        Dim sLat As String = ""
        Dim sLng As String = ""
        Dim sTime As String = ""

        Dim sGpsCoordsys = pelritoUtils.GetConfigSetting("GPSCOORDSYS")
        sGpsCoordsys = pelritoUtils.GetMyDaldarixFolder & "\Resources\" & sGpsCoordsys & ".DAT"
        Dim myCoordSys As New fenveNia.DesktopCoordSysConverter(sGpsCoordsys)
        If myCoordSys Is Nothing Then pelritoUtils.ShowError("Coord Sys Failed") : Exit Sub

        While (reader.Read())
            Select Case reader.NodeType
                Case System.Xml.XmlNodeType.Element
                    If reader.Name = "trkpt" Then
                        bIsTrkPt = True
                        ' Clearing here stops a point from inheriting the time or position of an
                        ' earlier point.
                        sLat = ""
                        sLng = ""
                        sTime = ""
                    End If
                    ' Any time element sets this flag, including one outside a trkpt. Only the
                    ' value current at the trkpt end is written.
                    If reader.Name = "time" Then bIsTime = True
                    If reader.HasAttributes Then
                        While (reader.MoveToNextAttribute())
                            ' Attributes are taken only inside a trkpt, so lat and lon on other
                            ' elements are ignored.
                            If bIsTrkPt And reader.Name = "lat" Then sLat = reader.Value
                            If bIsTrkPt And reader.Name = "lon" Then sLng = reader.Value
                        End While
                    End If
                Case System.Xml.XmlNodeType.Text
                    If bIsTime Then sTime = reader.Value
                Case System.Xml.XmlNodeType.EndElement
                    If reader.Name = "time" Then bIsTime = False
                    If reader.Name = "trkpt" Then
                        ExportLogPoint(sw, myCoordSys, sLat, sLng, sTime)
                        bIsTrkPt = False
                    End If
            End Select
        End While
        sw.Close()
        reader.Close()
    End Sub
    ''' <summary>
    ''' A first pass sums the 2D length of the line, and iSegments is that total divided by
    ''' dNewSegmentLength, rounded down, with a minimum of 1. A second pass adds vertices while the
    ''' segment stays under the target length; otherwise it places a cut point along the current
    ''' edge at the remaining distance. Once iSegments-1 cuts exist, all remaining vertices go into
    ''' the last segment. For example, a total of 250 with a target of 100 gives two segments, of
    ''' 100 and 150. dPTs needs at least one point, because dPTs(0) is read, and dNewSegmentLength
    ''' must be positive.
    ''' </summary>
    Private Function SplitIntoSegments(dPTs As List(Of pelritoMaths.dPT3d), sSegmentGEOMs As List(Of String), dNewSegmentLength As Double) As Integer
        Dim sCurrentSegment As New List(Of pelritoMaths.dPT3d)

        Dim iReplacementNodeCount As Integer = 0
        Dim dTotalLength As Double = 0
        Do While iReplacementNodeCount < dPTs.Count - 1
            Dim dSegmentLength As Double = pelritoMaths.GetDist(dPTs(iReplacementNodeCount).X, dPTs(iReplacementNodeCount).Y,
                                                             dPTs(iReplacementNodeCount + 1).X, dPTs(iReplacementNodeCount + 1).Y)
            dTotalLength = dTotalLength + dSegmentLength
            iReplacementNodeCount = iReplacementNodeCount + 1
        Loop
        Dim iSegments As Integer = Int(dTotalLength / dNewSegmentLength)
        If iSegments = 0 Then iSegments = 1
        Dim dSegmentDistSoFar As Double = 0
        sCurrentSegment.Add(dPTs(0))
        Dim iSegmentCount As Integer = 0
        iReplacementNodeCount = 0
        Dim OldPos As New pelritoMaths.dPT3d(dPTs.First)
        Do While iReplacementNodeCount < dPTs.Count - 1
            Dim dDist As Double = pelritoMaths.GetDist(OldPos.X, OldPos.Y, dPTs(iReplacementNodeCount + 1).X, dPTs(iReplacementNodeCount + 1).Y)
            ' After a cut, OldPos becomes the cut point while the vertex index stays the same. The
            ' same edge is then measured again from the cut point, so one long edge can be cut
            ' more than once.
            If dSegmentDistSoFar + dDist < dNewSegmentLength Or iSegmentCount = iSegments - 1 Then
                sCurrentSegment.Add(dPTs(iReplacementNodeCount + 1))
                dSegmentDistSoFar = dSegmentDistSoFar + dDist

                iReplacementNodeCount = iReplacementNodeCount + 1
                OldPos = dPTs(iReplacementNodeCount)
            Else
                Dim dBrg As Double = pelritoMaths.GetBearing(OldPos.X, OldPos.Y, dPTs(iReplacementNodeCount + 1).X, dPTs(iReplacementNodeCount + 1).Y)
                ' For example, with 70 gathered toward a target of 100, the cut point lies 30
                ' along the bearing from OldPos.
                Dim dExtraBitNeeded = dNewSegmentLength - dSegmentDistSoFar
                Dim NewPos As New pelritoMaths.dPT3d(0, 0, 0)
                pelritoMaths.BrgDistCalc2D(OldPos.X, OldPos.Y, dBrg, dExtraBitNeeded, NewPos.X, NewPos.Y)
                sCurrentSegment.Add(NewPos)
                Dim sPartialLengthSegmentGEOM As String = pelritoMaths.PolyLinetoWKT(sCurrentSegment, False)
                sSegmentGEOMs.Add(sPartialLengthSegmentGEOM)

                sCurrentSegment.Clear()
                sCurrentSegment.Add(NewPos)
                dSegmentDistSoFar = 0
                OldPos = NewPos
                iSegmentCount = iSegmentCount + 1
            End If
        Loop
        ' The remaining points always form the final segment, even when it is only the last cut
        ' point plus the vertices after it.
        Dim sLastSegmentGEOM As String = pelritoMaths.PolyLinetoWKT(sCurrentSegment, False)
        sSegmentGEOMs.Add(sLastSegmentGEOM)

        Return iSegments
    End Function
    ''' <summary>
    ''' For each line with a class and LINESTRING geometry, writes one copy of the line per segment.
    ''' Each copy has its _GEOM replaced and its _FOID set to the original FOID plus a three-digit
    ''' index from 001, so "A12" becomes "A12-001", "A12-002" and so on. All other lines, including
    ''' headers and points, are left out of the output.
    ''' </summary>
    Public Sub ConvertJFLtoSegments(sJFL As String, sSegmentJFL As String, dNewSegmentLength As Double)
        Dim sr As System.IO.StreamReader
        sr = New System.IO.StreamReader(sJFL)
        Dim sw As System.IO.StreamWriter
        sw = New System.IO.StreamWriter(sSegmentJFL)

        Do
            Dim sJFLline As String = sr.ReadLine
            If sJFLline Is Nothing Then Exit Do

            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sJFLline)
            Dim sSiteRef As String = pelritoUtils.ExtractJSONfield("_FOID", sJFLline)
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sJFLline)

            If sClass <> "" And sGEOM.StartsWith("LINESTRING") Then

                Dim dPTs As New List(Of pelritoMaths.dPT3d) : pelritoMaths.WKTtoPTS(sGEOM, dPTs)
                Dim sSegmentGeoms As New List(Of String)
                Dim iSegments As Integer = SplitIntoSegments(dPTs, sSegmentGeoms, dNewSegmentLength)
                Dim iSegmentCount As Integer = 0
                For Each sSegmentGEOM In sSegmentGeoms
                    Dim sNewFOID As String = sSiteRef & "-" & (iSegmentCount + 1).ToString("000")
                    Dim sNewJFLline As String = pelritoUtils.ReplaceJSONfield("_GEOM", sSegmentGEOM, sJFLline)
                    sNewJFLline = pelritoUtils.ReplaceJSONfield("_FOID", sNewFOID, sNewJFLline)
                    sw.WriteLine(sNewJFLline)
                    iSegmentCount = iSegmentCount + 1
                Next
            End If
        Loop

        sw.Close()
        sr.Close()
    End Sub
    ''' <summary>
    ''' sField may take the form "folder\key-append". The optional prefix names a field whose value
    ''' becomes a subfolder, and the optional suffix names a field whose value is added to the file
    ''' name. For example, "Area\Road-Lane" writes each line to
    ''' Area-value\Road-value-Lane-value.JFL. Lines are appended, and a new file first receives the
    ''' last header line seen.
    ''' </summary>
    Public Sub SplitJFLOnField(sJFL As String, sFolder As String, sField As String)
        Dim sr As System.IO.StreamReader
        sr = New System.IO.StreamReader(sJFL)
        System.IO.Directory.CreateDirectory(sFolder)

        Dim sSourceIDField As String = ""
        Dim sSourceIDValue As String = ""
        Dim sSourceIDAppend As String = ""
        Dim sAppendField As String = ""
        Dim bHasLAStartField As Boolean = False
        Dim sLAStartField As String = ""

        If sField.Contains("\") Then
            sLAStartField = pelritoUtils.getCSVField(0, sField, "\")
            sField = pelritoUtils.getCSVField(1, sField, "\")
            bHasLAStartField = True
        End If
        If sField.Contains("-") Then
            sAppendField = pelritoUtils.getCSVField(1, sField, "-")
            sField = pelritoUtils.getCSVField(0, sField, "-")
        End If

        ' A SiteName key turns on subfolders even without a prefix.
        If sField = "SiteName" Then bHasLAStartField = True
        Dim sSampleHeader As String = ""
        Do
            Dim sJFLline As String = sr.ReadLine
            If sJFLline Is Nothing Then Exit Do

            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sJFLline)
            ' A class-less line with a name field is kept as the header template for new files, so
            ' it only applies to files created after it is read.
            If sClass = "" Then
                If pelritoUtils.ExtractJSONfield("name", sJFLline) <> "" Then
                    sSampleHeader = sJFLline
                End If
            End If
            Dim sFOIDval As String = pelritoUtils.ExtractJSONfield(sField, sJFLline)

            ' A RouteID key is cut to its first three characters and has the OBJECTID added. From
            ' then on, only lines whose Representa field equals "CM" are written, because
            ' sSourceIDField stays set for later lines.
            If sField = "RouteID" And sFOIDval <> "" Then
                sFOIDval = sFOIDval.Substring(0, 3)
                sSourceIDAppend = "-" & pelritoUtils.ExtractJSONfield("OBJECTID", sJFLline)
                sSourceIDField = "Representa" : sSourceIDValue = "CM"
            End If
            If sAppendField <> "" Then
                Dim sAppend As String = pelritoUtils.ExtractJSONfield(sAppendField, sJFLline)
                ' For _GEOM only the geometry type before "(" is used, so "POINT(1 2)" gives
                ' "POINT".
                If sAppendField = "_GEOM" Then sAppend = pelritoUtils.getCSVField(0, sAppend, "(")
                sSourceIDAppend = "-" & sAppend
            End If
            If sField = "_GEOM" Then sFOIDval = pelritoUtils.getCSVField(0, sFOIDval, "(")
            If sClass <> "" And sFOIDval <> "" Then
                If sSourceIDField = "" Or pelritoUtils.ExtractJSONfield(sSourceIDField, sJFLline) = sSourceIDValue Then
                    ' "A12 - North" becomes "A12", and "A12, B" also becomes "A12".
                    If sFOIDval.Contains(" - ") Then sFOIDval = pelritoUtils.getCSVField(0, sFOIDval, "-").Trim
                    If sFOIDval.Contains(",") Then sFOIDval = pelritoUtils.getCSVField(0, sFOIDval, ",").Trim
                    Dim sFOID As String = sFOIDval & sSourceIDAppend
                    ' Replacing "/" stops the value from being read as a path separator.
                    sFOID = sFOID.Replace("/", " FS ")
                    ' The fallback name covers keys that the trimming above reduces to nothing.
                    If sFOID = "" Then sFOID = "FIELDNULL"
                    Dim sJFLFileName = sFolder & "\" & sFOID & ".JFL"
                    If bHasLAStartField Then
                        Dim sLAStart As String = pelritoUtils.ExtractJSONfield(sLAStartField, sJFLline)
                        System.IO.Directory.CreateDirectory(sFolder & "\" & sLAStart)
                        sJFLFileName = sFolder & "\" & sLAStart & "\" & sFOID & ".JFL"
                    End If
                    Dim bCreateNewFile = True
                    ' Existence is checked before the append-mode writer creates the file, so the
                    ' header goes only into new files.
                    If System.IO.File.Exists(sJFLFileName) Then bCreateNewFile = False
                    ' The writer is opened and closed for each line, so any number of output files
                    ' can be filled without holding handles open.
                    Dim sw As New System.IO.StreamWriter(sJFLFileName, True)
                    If bCreateNewFile Then
                        Dim sJobHeader As String = sSampleHeader.Replace("<JOBNAME>", sFOID)
                        sJobHeader = sJobHeader.Replace("Drag", sFOID)
                        sw.WriteLine(sJobHeader)
                    End If

                    sw.WriteLine(sJFLline)
                    sw.Close()
                End If
            End If
        Loop

        sr.Close()
    End Sub
    ''' <summary>
    ''' Keeps only the characters A to Z, so "Alpha Beta" becomes "AB".
    ''' </summary>
    Private Function JustCaps(sFullName As String) As String
        Dim sVal As String = ""
        Dim l = sFullName.Length
        For i = 0 To l - 1
            Dim sChar = sFullName.Substring(i, 1)
            If sChar >= "A" And sChar <= "Z" Then sVal = sVal & sChar
        Next
        Return sVal
    End Function
    ''' <summary>
    ''' Maps each header column of one delimited row into JSON. Time, position and panorama columns
    ''' are handled specially, and every other column becomes a plain pair. Geometry comes from the
    ''' projected X and Y when they are present and not forced off. Otherwise latitude and longitude
    ''' are projected with quickLatLngtoEN, or kept as degrees when _bMaintainLatLng is set. Returns
    ''' one feature line and counts placeholder points.
    ''' </summary>
    Private Function ConvertSingleLineMX7toJSON(sHeader() As String, sPanoBatch As String, iPanoNum As Int64, sVehicleConfig As String, sCSV As String, sDelimiter As String)
        'returns one jfl file string for each image (fNum)
        Dim sFileID As String = ""
        Dim sWKT As String = "POINT(0 0)"
        Dim sClassName As String = _sDefaultClass
        Dim dLat As Double, dLng As Double, dAlt As Double
        Dim sExtraJSON As String = ""
        Dim dtGPSEpoch As New System.DateTime(1980, 1, 6, 0, 0, 0)
        Dim sPanoFileName As String = ""
        Dim sLocalIDPrefix As String = ""

        sCSV = pelritoUtils.ReplaceExtendedChars(sCSV)
        If pelritoUtils.ContainsUnicodeCharacter(sCSV) Then pelritoUtils.ShowError("Problem CSV Line:" & sCSV)

        If _sFoidCompanyPrefix <> "" Then
            sLocalIDPrefix = JustCaps(_sFoidCompanyPrefix)
        End If
        If sCSV.Contains("""") Then
            sCSV = RemoveQuotes(sCSV)
        End If
        Dim sValues() As String = sCSV.Split(sDelimiter)

        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        For col = 0 To sHeader.Count - 1
            Dim sHeading As String = sHeader(col)
            Dim sValue As String = ""
            ' Rows shorter than the header give "" for the missing columns.
            If col < sValues.Length Then sValue = sValues(col)
            If sHeading = "" Then 'we are still continuing last value from previous row. ie. multiline values
                Continue For
            End If
            ' Removing "[deg]" lets "latitude[deg]" match "latitude".
            sHeading = sHeading.Replace("[deg]", "")
            If sHeading = "gps_seconds[s]" Then
                sFileID = sValue
                ' With prefix "AB" and a value of "12345.6", the FOID becomes "AB-12345.6".
                If sLocalIDPrefix <> "" Then sFileID = sLocalIDPrefix & "-" & sFileID
                Dim sTime = ""
                Try
                    ' Seconds are added to dtGPSEpoch less 17, so a value of 100 gives the epoch
                    ' plus 83 s. If parsing fails, sTime stays "" and DateStamp is written empty.
                    Dim dtNew As System.DateTime = dtGPSEpoch.AddSeconds(pelritoUtils.ToDouble(sValue) - 17) 'convert GPS time into UTC
                    sTime = pelritoUtils.StandardDate(dtNew, True) 'make sure it is standard format
                Catch
                End Try
                sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("DateStamp", sTime) & ","

            ElseIf sHeading = "latitude" Then
                dLat = pelritoUtils.ToDouble(sValue)
            ElseIf sHeading = "longitude" Then
                dLng = pelritoUtils.ToDouble(sValue)
            ElseIf sHeading = "altitude_ellipsoidal[m]" Then
                dAlt = pelritoUtils.ToDouble(sValue)
            ElseIf sHeading = "projectedX[m]" Then
                dX = pelritoUtils.ToDouble(sValue)
            ElseIf sHeading = "projectedY[m]" Then
                dY = pelritoUtils.ToDouble(sValue)
            ElseIf sHeading = "projectedZ[m]" Then
                dZ = pelritoUtils.ToDouble(sValue)
            ElseIf sHeading = "panorama_file_name" Or sHeading = "file_name" Then 'handle MPS and MS3
                Dim sTmpPanoName As String = sValue
                ' "?0" is rewritten before any other "?", so "?0" becomes "_0" rather than "-0".
                sTmpPanoName = sTmpPanoName.Replace("?0", "_0")
                sTmpPanoName = sTmpPanoName.Replace("?", "-")
                ' A name containing ":" is treated as a full path and reduced to the file name
                ' without its extension.
                If sTmpPanoName.Contains(":") Then sTmpPanoName = System.IO.Path.GetFileNameWithoutExtension(sTmpPanoName)
                ' For "A_B_7_C", the panorama file becomes "batch/A_B" and PanoNum becomes 7,
                ' taken from field 2.
                sPanoFileName = sPanoBatch & "/" & pelritoUtils.getCSVField(0, sTmpPanoName, "_") & "_" & pelritoUtils.getCSVField(1, sTmpPanoName, "_") ' Project_Run_001_Cam_Fwd.jpg - panobatch,runid,panorun
                iPanoNum = pelritoUtils.getCSVFieldI(2, sTmpPanoName, "_")
                If sTmpPanoName.Contains("_Lane") Then
                    ' For "A_B_C_7_D_Lane", PanoNum comes from field 3 (7), and the panorama file
                    ' becomes "batch/A_B_C_XXXXXX_D".
                    iPanoNum = pelritoUtils.getCSVFieldI(3, sTmpPanoName, "_")
                    sPanoFileName = sPanoBatch & "/" & pelritoUtils.getCSVField(0, sTmpPanoName, "_") & "_" & pelritoUtils.getCSVField(1, sTmpPanoName, "_") & "_" & pelritoUtils.getCSVField(2, sTmpPanoName, "_") & "_XXXXXX_" & pelritoUtils.getCSVField(4, sTmpPanoName, "_") 'Project_Run_001_Project_001_Lane_000001_Cam_Fwd.jpg - panobatch,runid,sectionid,lanesectionid,panorun
                    sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("RawImage", sTmpPanoName) & ","
                End If

            Else
                sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair(sHeading, sValue) & ","
            End If
        Next

        sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("Alt", dAlt.ToString("0.000")) & ","
        sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("VehConf", sVehicleConfig) & ","
        sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("PanoNum", iPanoNum.ToString) & ","
        sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("PanoBatch", sPanoFileName) & ","
        ' These parts are taken by position from the "/"-split panorama path, so the layout of
        ' sPanoBatch decides what they hold.
        If sClassName.StartsWith("Telberio") Then
            sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("Project", pelritoUtils.getCSVField(0, sPanoFileName, "/")) & ","
            sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("Road", pelritoUtils.getCSVField(2, sPanoFileName, "/")) & ","
            sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("Section", pelritoUtils.getCSVField(3, sPanoFileName, "/")) & ","
            sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("Direction", pelritoUtils.getCSVField(4, sPanoFileName, "/")) & ","
        End If

        ' Zeroing X and Y sends the row down the latitude/longitude projection branch.
        If _bForceReProXYZ Then dX = 0 : dY = 0
        If dX = 0 And dY = 0 Then
            Dim dPos = quickLatLngtoEN(New pelritoMaths.dPT3d(dLng, dLat, dAlt))
            sWKT = dPos.asWKT
            ' The projected height replaces dZ only when no positive Z was given.
            If dZ <= 0 Then dZ = dPos.Z

            ' Coordinates within ±360 are taken to still be degrees, so seven decimal places are
            ' kept.
            If Math.Abs(dPos.X) < 360 And Math.Abs(dPos.Y) < 360 Then 'Still locating lat long entries
                sWKT = dPos.asWKT7dp
            End If

        Else 'Alternative to removing the Reprojection by ETL for large QQQ systems
            If _bMaintainLatLng = True Then
                Dim dPos = New pelritoMaths.dPT3d(dLng, dLat, dAlt)
                sWKT = dPos.asWKT7dp
            Else
                Dim dPos = New pelritoMaths.dPT3d(dX, dY, dZ)
                sWKT = dPos.asWKT
            End If
        End If
        ' A row with neither projected nor lat/lng position keeps the placeholder, counted below.
        If dX = 0 And dY = 0 And dLat = 0 And dLng = 0 Then sWKT = "POINT(0 0)"

        sExtraJSON = sExtraJSON & pelritoUtils.mkJSONpair("Z", dZ.ToString("0.000")) & ","
        ' Removes the trailing comma. sExtraJSON is never empty at this point, because the Z pair
        ' has just been added.
        If sExtraJSON.Length > 0 Then sExtraJSON = sExtraJSON.Substring(0, sExtraJSON.Length - 1) 'remove extra comma From above

        Dim sStyle = ExportHelper.FindAppropiateStyle(sClassName, "NA")
        sCSV = "{" & ExportHelper.mkJSONpair("_CLASS", sClassName) & "," & ExportHelper.mkJSONpair("_FOID", sFileID) & "," & ExportHelper.mkJSONpair("_GEOM", sWKT) & "," & ExportHelper.mkJSONpair("_STYLE", sStyle) & "," & sExtraJSON & "},"
        ' Each row written with the placeholder geometry increments the counter on the instance.
        If sWKT = "POINT(0 0)" Then Me._iNullCoordPointsEncountered += 1

        Return sCSV
    End Function

End Class
