' Converts the ENTITIES section of a text DXF file into a JFL file holding one JSON-style record
' per line, as part of JFLtoASCII. ConvertDXFtoJFL reads the DXF line by line. On each recognised
' entity name it hands the shared StreamReader to a per-type converter, which consumes that
' entity's group-code/value pairs and returns a record string or an empty string. Each converter
' builds WKT geometry, picks a class and a style, and emits _CLASS, _FOID, _GEOM and _STYLE
' fields, shaped by flags that ConvertDXFtoJFL sets from configuration. Once the file is written,
' RemovePaperSpace rereads it and drops records with small Y coordinates, but only when
' large-coordinate records are also present.
Imports fenveNia
Imports System.IO
Imports pelritoPostGIS

Partial Public Class JFLtoASCII


    ''' <summary>
    ''' Reads one ARC entity from sr and approximates it as a linestring sampled every 5 degrees.
    ''' Returns the record text, or an empty string when the centre is unusable.
    ''' </summary>
    Private Function ConvertSingleDXFArc(ByVal lFOID As Long, ByVal sr As StreamReader)

        Dim sResult As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        Dim dRad As Double = 0
        Dim sLayer As String = "ARC"
        Dim sFOID As String = lFOID.ToString
        Dim bHas20 As Boolean = False
        Dim dBrg1 As Double = 0
        Dim dBrg2 As Double = 360

        Dim lstContour As List(Of dPT3d)

        While True
            ' The code line is read first and the loop stops on code 0 without reading its value,
            ' so the caller's next ReadLine returns the following entity's name. If the stream
            ' ends here, ReadLine gives Nothing and Trim throws, and the caller's Catch handles
            ' it.
            Dim sCode As String = sr.ReadLine.Trim
            If sCode.Trim = "0" Then Exit While
            Dim sData As String = sr.ReadLine.Trim()
            'A value of zero for the object layer reads a blank/null/empty value
            If sCode = "8" AndAlso sData <> "0" Then sLayer = sData & "_Arc"
            If sCode = "10" Then dX = ToDouble(sData)
            If sCode = "20" Then dY = ToDouble(sData) : bHas20 = True
            If sCode = "30" Then dZ = ToDouble(sData)
            If sCode = "40" Then dRad = ToDouble(sData)
            ' DXF angles run counterclockwise from the +X axis, so 90 minus the angle turns them
            ' into clockwise-from-north bearings; a start angle of 0 becomes bearing 90.
            If sCode = "50" Then dBrg1 = 90 - ToDouble(sData)
            If sCode = "51" Then dBrg2 = 90 - ToDouble(sData)

        End While

        ' X and Y default to 0, so a centre with a missing, zero or negative coordinate yields no
        ' record.
        If dX <= 0 Or dY <= 0 Then
            Return ""
        End If


        lstContour = New List(Of dPT3d)

        Dim dBrg As Double = dBrg1
        ' The walk goes down in bearing, which is counterclockwise on the ground, so the end
        ' bearing must lie below the start. For example, angles 0 to 90 give bearings 90 down to 0
        ' (19 points), while angles 90 to 0 give 0 and 90, which becomes -270 (55 points). The end
        ' bearing is only reached when the span is a multiple of 5.
        If dBrg2 > dBrg1 Then dBrg2 = dBrg2 - 360
        While dBrg >= dBrg2
            Dim dNewX As Double
            Dim dNewY As Double
            ' Each vertex is found from the centre, the current bearing in the form asRads
            ' returns, and the radius. The arc takes the centre's Z from group 30.
            BrgDistCalc2D(dX, dY, asRads(dBrg), dRad, dNewX, dNewY)
            lstContour.Add(New dPT3d(dNewX, dNewY, dZ))
            dBrg = dBrg - 5
        End While

        Dim sExtra As String = ""
        Dim sLayer2 As String
        ' In single-layer mode the record class becomes a shared CAD class and the DXF layer is
        ' kept in an extra CADLayer field. When prefix removal is on, a leading "2D_" is cut
        ' first, so "2D_Z-Top_Arc" becomes "Z-Top_Arc" and is then classed as CADLayer_Contour.
        If _bUseSingleCADLayer Then
            sLayer2 = "CADLayer_Line"
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("2D_") Then
                sLayer = sLayer.Substring(3)
            End If
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("Z-") Then
                sLayer2 = "CADLayer_Contour"
            End If
            sExtra = "," & mkJSONpair("CADLayer", sLayer)
            sLayer = sLayer2
        End If

        Dim WKT As String = PolyLinetoWKT(lstContour, False)
        Dim sStyle As String = FindAppropiateStyle(sLayer, "NA")

        ' Each record is a brace-wrapped list of key/value pairs ending in a comma, and the caller
        ' writes it as a single line.
        sResult = "{" & mkJSONpair("_CLASS", sLayer) & _
                    "," & mkJSONpair("_FOID", "CAD-" & sFOID) & _
                    "," & mkJSONpair("_GEOM", WKT) & _
                    "," & mkJSONpair("_STYLE", sStyle) & _
                    sExtra & _
                    "},"

        Return sResult

    End Function
    ''' <summary>
    ''' Reads a classic POLYLINE entity together with its VERTEX sub-entities up to SEQEND, and
    ''' returns one linestring or polygon record, or an empty string.
    ''' </summary>
    Private Function ConvertSingleDXFPolyLine(ByVal lFOID As Long, ByVal sr As StreamReader)

        Dim sResult As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        Dim sLayer As String = "LINE"
        Dim sFOID As String = lFOID.ToString
        Dim lstPolyline As New List(Of dPT3d)
        Dim bClosed As Boolean = False
        Dim bForceClose As Boolean = False

        Dim sEntityRef5 As String = ""


        While True
            ' Unlike the other converters, this loop reads each code and value as a pair even for
            ' code 0, because the value of a code 0 line names the next sub-entity (VERTEX or
            ' SEQEND), which must be inspected here.
            Dim sCode As String = sr.ReadLine.Trim
            Dim sData As String = sr.ReadLine.Trim()
            If sCode.Trim = "0" Then
                ' The pending coordinates become a vertex each time a new sub-entity starts.
                ' Because the test is on non-zero X and Y, a header point at 0,0 is never added,
                ' and neither is a vertex with an exact zero coordinate.
                If dX <> 0 And dY <> 0 Then
                    lstPolyline.Add(New dPT3d(dX, dY, dZ))
                    dX = 0
                    dY = 0
                    dZ = 0
                End If
                If sData = "SEQEND" Then Exit While
                ' Once the first VERTEX appears, later group 70 values belong to vertices rather
                ' than the polyline. Setting the flag makes only the header's group 70 decide
                ' closure.
                If sData = "VERTEX" Then bForceClose = True
            End If
            'A value of zero for the object layer reads a blank/null/empty value
            If sCode = "8" AndAlso sData <> "0" Then sLayer = ModifiyDXFClass(sData, "_Polyline")


            If sCode = "10" Then
                dX = ToDouble(sData)
            End If
            If sCode = "20" Then dY = ToDouble(sData)
            If sCode = "30" Then dZ = ToDouble(sData)
            If sCode = "70" And bForceClose = False Then
                ' Bit 1 of group 70 marks a closed polyline, so values such as 1 or 9 set bClosed.
                If (ToInt(sData) And 1) = 1 Then bClosed = True
            End If
            If sCode = "5" And sEntityRef5 = "" Then sEntityRef5 = sData
        End While

        If lstPolyline.Count = 0 Then
            Return ""
        End If
        ' The flag is set just before the test, so this filter always runs: a two-vertex polyline
        ' shorter than 3 units in total is dropped.
        _bIgnoreDXFFill = True
        If _bIgnoreDXFFill Then
            If lstPolyline.Count = 2 Then
                Dim dTotalLength As Double = CalcTotalLength(lstPolyline, False)
                If dTotalLength < 3 Then
                    Return ""
                End If
            End If
        End If


        Dim sExtra As String = ""

        Dim sLayer2 As String

        If _bUseSingleCADLayer Then
            sLayer2 = "CADLayer_Line"
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("2D_") Then
                sLayer = sLayer.Substring(3)
            End If
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("Z-") Then
                sLayer2 = "CADLayer_Contour"
            End If
            sExtra = "," & mkJSONpair("CADLayer", sLayer)
            sLayer = sLayer2
        End If

        ' A closed polyline is renamed from _Polyline to _Polygon and its first vertex is appended
        ' to close the ring by hand. bClosed is then cleared so that PolyLinetoWKT receives False.
        ' In single-layer mode the class is already a CADLayer_ name, so only the CADLayer field
        ' is renamed.
        If bClosed Then
            sLayer = sLayer.Replace("_Polyline", "_Polygon")
            If _bUseSingleCADLayer Then sExtra = sExtra.Replace("_Polyline", "_Polygon")
            lstPolyline.Add(lstPolyline.First())
            bClosed = False
        End If

        Dim WKT As String = PolyLinetoWKT(lstPolyline, bClosed)
        Dim sStyle = FindAppropiateStyle(sLayer, "NA")

        ' A style lookup result of "Blue,3" is replaced by "Blue,1" for line work.
        If sStyle = "Blue,3" Then
            sStyle = "Blue,1"
        End If


        ' Any class containing "hedge" gets a "_line" suffix and Blue swapped for Brown in its
        ' style. The style was already looked up under the class name without the suffix.
        If sLayer.ToLower.Contains("hedge") Then
            sLayer = sLayer & "_line"
            sStyle = sStyle.Replace("Blue", "Brown")
        End If

        sResult = "{" & mkJSONpair("_CLASS", sLayer) & _
                    "," & mkJSONpair("_FOID", "CAD-" & sFOID) & _
                    "," & mkJSONpair("_GEOM", WKT) & _
                    "," & mkJSONpair("_STYLE", sStyle) & _
                    sExtra & _
                    "},"

        Return sResult

    End Function

    ''' <summary>
    ''' Reads a SPLINE entity and returns a linestring through its fit points (groups 11/21/31),
    ''' ignoring control points. Returns an empty string when fewer than two fit points are found.
    ''' </summary>
    Private Function ConvertSingleDXFSpline(ByVal lFOID As Long, ByVal sr As StreamReader)

        Dim sResult As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        Dim sLayer As String = "LINE"
        Dim sFOID As String = lFOID.ToString
        Dim lstSpline As New List(Of dPT3d)
        Dim bClosed As Boolean = False

        Dim sEntityRef5 As String = ""


        While True
            Dim sCode As String = sr.ReadLine.Trim
            If sCode.Trim = "0" Then Exit While
            Dim sData As String = sr.ReadLine.Trim()
            'A value of zero for the object layer reads a blank/null/empty value
            If sCode = "8" AndAlso sData <> "0" Then sLayer = ModifiyDXFClass(sData, "_Spline")
            If sCode = "11" Then dX = ToDouble(sData)
            If sCode = "21" Then dY = ToDouble(sData)
            ' A fit point is stored only when its group 31 arrives, using the latest 11 and 21
            ' values. A fit point without a 31 value is therefore not recorded.
            If sCode = "31" Then dZ = ToDouble(sData) : lstSpline.Add(New dPT3d(dX, dY, dZ))
            If sCode = "70" Then If (ToInt(sData) And 1) = 1 Then bClosed = True
            If sCode = "5" And sEntityRef5 = "" Then sEntityRef5 = sData
        End While

        If lstSpline.Count < 2 Then Return ""

        Dim sExtra As String = ""
        Dim sLayer2 As String
        If _bUseSingleCADLayer Then
            sLayer2 = "CADLayer_Line"
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("2D_") Then
                sLayer = sLayer.Substring(3)
            End If
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("Z-") Then
                sLayer2 = "CADLayer_Contour"
            End If
            sExtra = "," & mkJSONpair("CADLayer", sLayer)
            sLayer = sLayer2
        End If

        Dim WKT As String = PolyLinetoWKT(lstSpline, bClosed)
        Dim sStyle = FindAppropiateStyle(sLayer, "NA")
        If sStyle = "Blue,3" Then
            sStyle = "Blue,1"
        End If


        If sLayer.ToLower.Contains("hedge") Then
            sLayer = sLayer & "_line"
            sStyle = sStyle.Replace("Blue", "Brown")
        End If
        sResult = "{" & mkJSONpair("_CLASS", sLayer) & _
                    "," & mkJSONpair("_FOID", "CAD-" & sFOID) & _
                    "," & mkJSONpair("_GEOM", WKT) & _
                    "," & mkJSONpair("_STYLE", sStyle) & _
                    sExtra & _
                    "},"

        Return sResult

    End Function
    ''' <summary>
    ''' Reads a DIMENSION entity into a main line record and, when both extra points exist, a second
    ''' record for the tick line, both built from the same layer and style.
    ''' </summary>
    Private Function ConvertSingleDXFDimension(ByVal lFOID As Long, ByVal sr As StreamReader)

        Dim sResult As String = ""
        Dim x As Double = 0
        Dim y As Double = 0
        Dim z As Double = 0
        Dim x2 As Double = 0
        Dim y2 As Double = 0
        Dim z2 As Double = 0
        Dim sLayer As String = "DIM"
        Dim sFOID As String = lFOID.ToString
        Dim lstDim As New List(Of dPT3d)
        Dim lstTick As New List(Of dPT3d)
        Dim bHas20 As Boolean = False
        Dim bClosed As Boolean = False
        Dim sEntityRef5 As String = ""

        Dim x13 As Double = 0
        Dim y13 As Double = 0
        Dim x14 As Double = 0
        Dim y14 As Double = 0

        While True
            Dim sCode As String = sr.ReadLine.Trim
            If sCode.Trim = "0" Then Exit While
            Dim sData As String = sr.ReadLine.Trim()
            If sCode = "8" AndAlso sData <> "0" Then sLayer = ModifiyDXFClass(sData, "_Dim")
            If sCode = "10" Then x = ToDouble(sData)
            If sCode = "20" Then y = ToDouble(sData)
            If sCode = "30" Then z = ToDouble(sData)
            If sCode = "11" Then x2 = ToDouble(sData)
            ' Here bHas20 is set by group 21, the second point, and without it no record is
            ' produced.
            If sCode = "21" Then y2 = ToDouble(sData) : bHas20 = True
            If sCode = "31" Then z2 = ToDouble(sData)

            'Since 11/21/31 is always at table text and 14/24/34 is always at dimension line
            If sCode = "13" Then x13 = ToDouble(sData)
            If sCode = "23" Then y13 = ToDouble(sData)
            If sCode = "14" Then x14 = ToDouble(sData)
            If sCode = "24" Then y14 = ToDouble(sData)
            If sCode = "5" And sEntityRef5 = "" Then sEntityRef5 = sData
        End While

        If bHas20 = True Then
            ' The main line runs from the text point (11/21) to the point read from 13/23.
            lstDim.Add(New dPT3d(x2, y2, z))
            lstDim.Add(New dPT3d(x13, y13, z2))

            'Dimension will occasionally not have a dimension line
            If x13 > 0 And y13 > 0 Then
                lstTick.Add(New dPT3d(x13, y13, 0))
            End If

            ' Only points with positive X and Y become tick vertices, so the second record needs
            ' both the 13/23 and 14/24 points.
            If x14 > 0 And y14 > 0 Then
                lstTick.Add(New dPT3d(x14, y14, 0))
            End If

        End If

        If lstDim.Count = 0 Then
            Return ""
        End If


        Dim sExtra As String = ""
        Dim sLayer2 As String
        If _bUseSingleCADLayer Then
            ' Single-layer mode uses CADLayer_Dim here rather than CADLayer_Line; a Z- layer still
            ' maps to CADLayer_Contour.
            sLayer2 = "CADLayer_Dim"
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("2D_") Then
                sLayer = sLayer.Substring(3)
            End If
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("Z-") Then
                sLayer2 = "CADLayer_Contour"
            End If
            sExtra = "," & mkJSONpair("CADLayer", sLayer)
            sLayer = sLayer2
        End If

        Dim WKT As String = PolyLinetoWKT(lstDim, bClosed)
        Dim sStyle = FindAppropiateStyle(sLayer, "NA")

        If sStyle = "Blue,3" Then
            sStyle = "Blue,1"
        End If


        If sLayer.ToLower.Contains("hedge") Then
            sLayer = sLayer & "_line"
            sStyle = sStyle.Replace("Blue", "Brown")
        End If

        sResult = "{" & mkJSONpair("_CLASS", sLayer) & _
                    "," & mkJSONpair("_FOID", "CAD-" & sFOID) & _
                    "," & mkJSONpair("_GEOM", WKT) & _
                    "," & mkJSONpair("_STYLE", sStyle) & _
                    sExtra & _
                    "},"

        ' The tick record reuses the main class and FOID with a "b" suffix, for example CAD-1200b
        ' beside CAD-1200.
        If lstTick.Count > 1 Then
            Dim WKT2 As String = PolyLinetoWKT(lstTick, False)

            Dim sResult2 As String = "{" & mkJSONpair("_CLASS", sLayer & "b") & _
                "," & mkJSONpair("_FOID", "CAD-" & sFOID & "b") & _
                "," & mkJSONpair("_GEOM", WKT2) & _
                "," & mkJSONpair("_STYLE", sStyle) & _
                sExtra & _
                "},"
            ' Both records are joined with a newline into one string. The caller writes them
            ' together and advances the FOID counter only once.
            sResult = sResult & Environment.NewLine & sResult2
        End If

        Return sResult

    End Function
    ''' <summary>
    ''' Reads a LINE entity into a two-point linestring from start (10/20/30) to end (11/21/31).
    ''' Returns an empty string when group 21 is missing.
    ''' </summary>
    Private Function ConvertSingleDXFLine(ByVal lFOID As Long, ByVal sr As StreamReader)

        Dim sResult As String = ""
        Dim x As Double = 0
        Dim y As Double = 0
        Dim z As Double = 0
        Dim x2 As Double = 0
        Dim y2 As Double = 0
        Dim z2 As Double = 0
        Dim sLayer As String = "LINE"
        Dim sFOID As String = lFOID.ToString
        Dim lstLine As New List(Of dPT3d)
        Dim bHas20 As Boolean = False
        Dim bClosed As Boolean = False
        Dim sEntityRef5 As String = ""

        While True
            Dim sCode As String = sr.ReadLine.Trim
            If sCode.Trim = "0" Then Exit While
            Dim sData As String = sr.ReadLine.Trim()
            If sCode = "8" AndAlso sData <> "0" Then sLayer = ModifiyDXFClass(sData, "_Line")
            If sCode = "10" Then x = ToDouble(sData)
            If sCode = "20" Then y = ToDouble(sData)
            If sCode = "30" Then z = ToDouble(sData)
            If sCode = "11" Then x2 = ToDouble(sData)
            If sCode = "21" Then y2 = ToDouble(sData) : bHas20 = True
            If sCode = "31" Then z2 = ToDouble(sData)
            If sCode = "5" And sEntityRef5 = "" Then sEntityRef5 = sData
        End While

        If bHas20 = True Then
            lstLine.Add(New dPT3d(x, y, z))
            lstLine.Add(New dPT3d(x2, y2, z2))
        End If

        If lstLine.Count = 0 Then
            Return ""
        End If


        Dim sExtra As String = ""
        Dim sLayer2 As String
        If _bUseSingleCADLayer Then
            sLayer2 = "CADLayer_Line"
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("2D_") Then
                sLayer = sLayer.Substring(3)
            End If
            If _bRemove2DLayerPrefix = True And sLayer.StartsWith("Z-") Then
                sLayer2 = "CADLayer_Contour"
            End If
            sExtra = "," & mkJSONpair("CADLayer", sLayer)
            sLayer = sLayer2
        End If

        Dim WKT As String = PolyLinetoWKT(lstLine, bClosed)
        Dim sStyle = FindAppropiateStyle(sLayer, "NA")

        If sStyle = "Blue,3" Then
            sStyle = "Blue,1"
        End If

        If sLayer.ToLower.Contains("hedge") Then
            sLayer = sLayer & "_line"
            sStyle = sStyle.Replace("Blue", "Brown")
        End If

        sResult = "{" & mkJSONpair("_CLASS", sLayer) & _
                    "," & mkJSONpair("_FOID", "CAD-" & sFOID) & _
                    "," & mkJSONpair("_GEOM", WKT) & _
                    "," & mkJSONpair("_STYLE", sStyle) & _
                    sExtra & _
                    "},"

        Return sResult

    End Function


    ''' <summary>
    ''' Reads a TEXT entity into a point record that carries the text string, height and rotation.
    ''' </summary>
    Private Function ConvertSingleDXFText(ByVal lFOID As Long, ByVal sr As StreamReader)

        Dim sResult As String = ""
        Dim x As Double = 0
        Dim y As Double = 0
        Dim z As Double = 0
        Dim sLayer As String = "TEXT"
        Dim sFOID As String = lFOID.ToString


        Dim bHas20 As Boolean = False
        Dim sEntityRef5 As String = ""
        Dim dTextHeight As Double = 1
        Dim dRot As Double = 0
        Dim sText As String = ""
        Dim sCADLayer As String = Nothing

        While True
            Dim sCode As String = sr.ReadLine.Trim
            If sCode.Trim = "0" Then Exit While
            Dim sData As String = sr.ReadLine.Trim()
            ' The DXF layer is kept apart from the record class, which stays "TEXT" unless
            ' single-layer mode replaces it.
            If sCode = "8" AndAlso sData <> "0" Then sCADLayer = sData
            If sCode = "10" Then x = ToDouble(sData)
            If sCode = "20" Then y = ToDouble(sData) : bHas20 = True
            If sCode = "30" Then z = ToDouble(sData)
            If sCode = "40" Then dTextHeight = ToDouble(sData)
            If sCode = "1" Then sText = sData
            If sCode = "50" Then dRot = ToDouble(sData)
            If sCode = "5" And sEntityRef5 = "" Then sEntityRef5 = sData
        End While

        ' Text with no string or no group 20 gives no record. The ignore-text check comes after
        ' the loop, so the entity's pairs are still consumed and the stream stays aligned.
        If sText = "" Or bHas20 = False Then
            Return ""
        End If

        If _bIgnoreDXFText Then
            Return ""
        End If

        Dim sExtra As String = ""

        ' Unlike the other converters, text has no Z- contour routing, and the prefix check also
        ' tolerates a missing layer.
        If _bUseSingleCADLayer Then
            If _bRemove2DLayerPrefix = True AndAlso sCADLayer IsNot Nothing AndAlso sCADLayer.StartsWith("2D_") Then
                sCADLayer = sCADLayer.Substring(3)
            End If
            sExtra = "," & mkJSONpair("CADLayer", sCADLayer)
            sLayer = "CADLayer_Text"
        End If


        Dim WKT As String = PTtoWKT(New dPT3d(x, y, z))
        Dim sStyle = FindAppropiateStyle(sLayer, "NA")
        ' For text, a "Blue,3" lookup result becomes "Gray,3" instead of "Blue,1".
        If sStyle = "Blue,3" Then sStyle = "Gray,3"

        ' Height and rotation are written with one decimal, so a height of 2.25 becomes "2.3" and
        ' an absent rotation becomes "0.0".
        sResult = "{" & mkJSONpair("_CLASS", sLayer) & _
                    "," & mkJSONpair("_FOID", "CAD-" & sFOID) & _
                    "," & mkJSONpair("_GEOM", WKT) & _
                    "," & mkJSONpair("_STYLE", sStyle) & _
                    "," & mkJSONpair("TEXTSTR", sText) & _
                    "," & mkJSONpair("TEXTHGT", dTextHeight.ToString("0.0")) & _
                    "," & mkJSONpair("TEXTROT", dRot.ToString("0.0")) & _
                    sExtra & _
                    "},"

        Return sResult

    End Function

    ''' <summary>
    ''' Rewrites the JFL file in place, dropping records whose Y coordinate is below 10000, but only
    ''' if the file also has records with Y above 100000.
    ''' </summary>
    Public Sub RemovePaperSpace(ByVal sJFL As String)

        'Masterfiles will typically have AutoCAD paperspace if synced from AutoCAD (even if they are drawn in MicroStation).   
        'Bentley programs ignore content in the paperspace however non-Bentley tools will display it.
        'In real life when this content is accidentially drawn it is a problem so this function will
        'insure that paperspace content staying on day old centerline or other files doesn't linger around 
        'to be viewed without being deleted from the master file when paperspace drawings are made accidentially.

        Dim bFoundPaperSpace As Boolean = False
        Dim bFoundTerrainSpace As Boolean = False
        'If they are both found assume the paperspace is mistake content

        If System.IO.File.Exists(sJFL) = False Then Return

        Dim s() As String = System.IO.File.ReadAllLines(sJFL)
        Dim oSW As System.IO.StreamWriter

        ' The first pass only classifies records. A point's own Y, or a line or polygon's first
        ' vertex Y, counts as paper space below 10000 and as terrain above 100000. A Y of 50000
        ' sets neither flag.
        For Each t As String In s
            Dim sGEOM As String = ExtractJSONfield("_GEOM", t)
            If sGEOM.StartsWith("POINT") Then
                Dim oPT As New dPT3d(sGEOM)
                If oPT.Y < 10000 Then
                    bFoundPaperSpace = True
                ElseIf oPT.Y > 100000 Then
                    bFoundTerrainSpace = True
                End If
            ElseIf sGEOM.StartsWith("LINESTRING") Or sGEOM.StartsWith("POLYGON") Then
                Dim lstPTS As New List(Of dPT3d)
                WKTtoPTS(sGEOM, lstPTS)
                If lstPTS.Count > 0 Then
                    If lstPTS.First.Y < 10000 Then
                        bFoundPaperSpace = True
                    End If
                    If lstPTS.First.Y > 100000 Then
                        bFoundTerrainSpace = True
                    End If
                End If
            End If
        Next

        ' When either kind is missing the file is left untouched, so a drawing that lies wholly in
        ' small coordinates is kept.
        If Not bFoundPaperSpace Then Return
        If Not bFoundTerrainSpace Then Return

        ' Opening the writer truncates the file, which works because every line was already read
        ' into s.
        oSW = New System.IO.StreamWriter(sJFL)

        For Each t As String In s
            Dim bIsPaperSpace As Boolean = False
            Dim sGEOM As String = ExtractJSONfield("_GEOM", t)
            If sGEOM.StartsWith("POINT") Then
                Dim oPT As New dPT3d(sGEOM)
                If oPT.Y < 10000 Then bIsPaperSpace = True
            ElseIf sGEOM.StartsWith("LINESTRING") Or sGEOM.StartsWith("POLYGON") Then
                Dim lstPTS As New List(Of dPT3d)
                WKTtoPTS(sGEOM, lstPTS)
                If lstPTS.Count > 0 Then
                    WKTtoPTS(sGEOM, lstPTS)
                    If lstPTS.First.Y < 10000 Then
                        bIsPaperSpace = True
                    End If
                Else
                    ' A line or polygon whose WKT yields no vertices is also dropped in this pass.
                    bIsPaperSpace = True

                End If
            End If
            ' Records whose _GEOM starts with none of the checked prefixes are written back
            ' unchanged.
            If bIsPaperSpace = False Then
                oSW.WriteLine(t)
            End If
        Next

        oSW.Close()

    End Sub
    ''' <summary>
    ''' Converts the DXF at sDXF into a JFL at sJFL, headed by a job line for sUser. Returns True on
    ''' success, or False after logging a progress message if anything throws.
    ''' </summary>
    Public Function ConvertDXFtoJFL(ByVal sDXF As String, ByVal sJFL As String, ByVal sUser As String) As Boolean


        ' Record IDs start at the generated value and increase by one for each emitted record, so
        ' IDs follow entity order.
        Dim lFOID As Long = GenerateStartingFOID()
        Dim nActualDXF As Integer = 0


        _bAPPENDDXFGEOMTYPE = True
        If GetConfigSetting("APPENDDXFGEOMTYPE") = "1" Then
            _bAPPENDDXFGEOMTYPE = True
        End If

        If GetConfigSetting("IGNOREDXFTEXT") = "1" Then
            _bIgnoreDXFText = True
        End If

        If GetConfigSetting("USESINGLECADLAYER") = "1" Then
            _bUseSingleCADLayer = True
        End If

        ' MASTERCONSOLESTYLE switches on all three behaviours. This method only ever sets these
        ' flags to True and never clears them.
        If GetConfigSetting("MASTERCONSOLESTYLE") = "1" Then
            _bAPPENDDXFGEOMTYPE = True
            _bIgnoreDXFText = True
            _bUseSingleCADLayer = True
        End If

        Dim sr As StreamReader = Nothing
        Dim sw As StreamWriter = Nothing
        Try
            ' Both streams are opened before any data is written, and a failure to open either
            ' goes to the Catch below.
            sr = New StreamReader(sDXF)  ' Write to file and close
            sw = New StreamWriter(sJFL)

            sw.WriteLine(mkJobHeader(IO.Path.GetFileNameWithoutExtension(sJFL), sUser, ""))

            Dim sLine As String = ""
            Dim bSEC As Boolean = False

            While True
                sLine = sr.ReadLine

                If sLine Is Nothing Then Exit While

                If bSEC = False Then
                    ' Nothing is converted until a line reading ENTITIES is seen, so header, table
                    ' and block content is skipped.
                    If sLine.Trim.ToUpper = "ENTITIES" Then
                        bSEC = True
                    End If
                Else
                    Dim ret As String = ""
                    ' Each line is tested as an entity name, but a group code other than 0 has its
                    ' value read with it below. Each converter returns with the stream on the next
                    ' entity's name, POLYLINE on the pairs of its SEQEND.
                    If sLine.Trim.ToUpper = "POINT" Then
                        ret = ConvertSingleDXFPoint(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "INSERT" Then
                        ret = ConvertSingleDXFPoint(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "CIRCLE" Then
                        ret = ConvertSingleDXFCircle(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "ARC" Then
                        ret = ConvertSingleDXFArc(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "LWPOLYLINE" Then
                        ret = ConvertSingleDXFLWPolyLine(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "POLYLINE" Then
                        ret = ConvertSingleDXFPolyLine(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "SPLINE" Then
                        ret = ConvertSingleDXFSpline(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "LINE" Then
                        ret = ConvertSingleDXFLine(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "DIMENSION" Then
                        ret = ConvertSingleDXFDimension(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "TEXT" Then
                        ret = ConvertSingleDXFText(lFOID, sr)
                    ElseIf sLine.Trim.ToUpper = "ENDSEC" Then
                        ' After ENDSEC, scanning resumes looking for another ENTITIES line.
                        bSEC = False
                    ElseIf sLine.Trim <> "0" And IsNumeric(sLine) Then
                        sr.ReadLine()
                    End If

                    ' An empty result means the entity was skipped and uses up no FOID.
                    If ret <> "" Then
                        sw.WriteLine(ret)
                        lFOID = lFOID + 1
                    End If

                End If

            End While

            sr.Close()
            sw.Close()

            ' The paper-space pass runs only after both streams are closed, because it reopens the
            ' finished file.
            RemovePaperSpace(sJFL)

            Return True


        Catch
            ' Any exception, including a stream ending mid-entity, is reported with this
            ' locked-file message. The streams are then closed and False is returned.
            AddProgress(sDXF & " Is Locked, unable To convert at this time")
            If sr IsNot Nothing Then sr.Close()
            If sw IsNot Nothing Then sw.Close()
        End Try

        Return False

    End Function

End Class
