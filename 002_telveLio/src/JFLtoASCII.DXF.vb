' Converts JFL records (one JSON object per line, with _CLASS, _GEOM and _FOID fields) into a DXF
' file, and turns DXF point, lightweight polyline and circle entities back into JFL-style JSON.
' ConvertJFLtoDXF picks templates and settings into class fields, builds the layer and entity
' text, and fills the markers of the main template. BuildEntitiesSection feeds each record to
' ProcessSingleRecord2, which dispatches on the WKT prefix to the writers and passes the entity
' counter by reference through them. The ConvertSingleDXF functions each read group-code/value
' line pairs from a shared StreamReader up to the next "0" code, and return one JSON object ending
' in a comma.
Option Strict Off
Imports System.Math
Imports System.IO
Imports System.Text

Partial Public Class JFLtoASCII

    'Current master settings file being used (usually a clients custom file) (blank if none)
    'Contents of the master file 

    'Templates for the Current export based on the master file


    Private Function ProcessSingleRecord2(sClass As String, sGEOM As String, sJSON As String, ByRef iDBEntitiyNumber As Integer) As String
        Dim output As String = ""
        ' Static locals keep their values across calls for the life of the instance, so the
        ' templates are read from disk once. Templates chosen later by UpdateDXFTemplates are not
        ' reloaded here while sPolyTemplate is non-empty; if it reads as empty, the whole block
        ' runs again on the next call.
        Static sPointTemplate As String = ""
        Static sPolyTemplate As String = ""
        Static sVertexTemplate As String = ""
        Static sTextTemplate As String = ""
        Static sDimTemplate As String = ""
        Dim sFOID As String
        Dim ptPoint As pelritoMaths.dPT3d
        If sPolyTemplate = "" Then
            logtofile("DXF Template Read")
            sPointTemplate = ReadCompleteFile(GetMyDaldarixFolder() & "\Resources\" & _sDXFPointTemplate)
            sPolyTemplate = ReadCompleteFile(GetMyDaldarixFolder() & "\Resources\" & _sDXFPolyTemplate)
            sVertexTemplate = ReadCompleteFile(GetMyDaldarixFolder() & "\Resources\" & _sDXFVertexTemplate)
            sTextTemplate = ReadCompleteFile(GetMyDaldarixFolder() & "\Resources\" & _sDXFTextTemplate)
            sDimTemplate = ReadCompleteFile(GetMyDaldarixFolder() & "\Resources\" & _sDXFDimTemplate)
            'Add a global custom settings file to all exports
            _sDXFAnnotationSettingFile = GetMyDaldarixFolder() & "\K-DXFannotation.txt"
            ' The annotation settings come from one fixed file beside the resources folder; when
            ' it is absent, both the name and the content are cleared, so an earlier value cannot
            ' survive.
            If File.Exists(_sDXFAnnotationSettingFile) Then
                _sDXFAnnotationSettings = ReadCompleteFile(_sDXFAnnotationSettingFile)
            Else
                _sDXFAnnotationSettingFile = ""
                _sDXFAnnotationSettings = ""
            End If
        End If


        sFOID = ExtractJSONfield("_FOID", sJSON)
        ' Dispatch uses only the WKT prefix; a geometry starting with anything other than POINT,
        ' LINESTRING or POLYGON adds nothing to the output.
        If sGEOM.StartsWith("POINT") Then
            ptPoint = pelritoMaths.WKTtoPT(sGEOM)
            output += WriteDXFPoint(sPointTemplate, iDBEntitiyNumber, ptPoint.X, ptPoint.Y, ptPoint.Z, sFOID, sClass, sJSON)
            output += WriteDXFAnnotatePoint(sTextTemplate, iDBEntitiyNumber, ptPoint.X, ptPoint.Y, ptPoint.Z, sFOID, sClass, sJSON)
        ElseIf sGEOM.StartsWith("LINESTRING") Or sGEOM.StartsWith("POLYGON") Then
            ' These classes are drawn as dimensions only when a dimension template was loaded;
            ' with an empty template they fall through to the polyline branch below.
            If ((sClass = "Laser") Or (sClass = "Dimension") Or (sClass = "Dim")) And sDimTemplate <> "" Then
                'Dims and Laser DB lookups
                Dim lstDimension As New List(Of pelritoMaths.dPT3d)
                Dim iPoints As Integer = pelritoMaths.WKTtoPTS(sGEOM, lstDimension)
                ' A dimension needs exactly two points; any other count writes nothing at all for
                ' the record, not even a polyline.
                If iPoints = 2 Then
                    output += WriteDXFDimension(sDimTemplate, iDBEntitiyNumber, lstDimension)
                End If
            Else
                Dim blnClosed As Boolean = False
                Dim lstPoly As New List(Of pelritoMaths.dPT3d)
                Dim iPoints As Integer = pelritoMaths.WKTtoPTS(sGEOM, lstPoly)
                If iPoints > 1 Then
                    If sGEOM.StartsWith("POLYGON") Then blnClosed = True
                    output += WriteDXFPoly(sPolyTemplate, sVertexTemplate, sTextTemplate, iDBEntitiyNumber, lstPoly, sFOID, sClass, sJSON, blnClosed)
                    'Add name if possible
                    Dim iText As Integer = Int(lstPoly.Count / 2)
                    If iText = lstPoly.Count - 1 Then iText -= 1
                    ' With a single point, iText starts at 0, equals Count-1 and becomes -1, so
                    ' the polyline is kept but no label or node text is written.
                    If iText < 0 Then Return output 'Bug fix to handle Nil length polyline
                    Dim pMid As pelritoMaths.dPT3d
                    ' The label anchor is the midpoint of the chosen segment in X and Y, and takes
                    ' its Z from the first vertex rather than from the segment.
                    pMid = New pelritoMaths.dPT3d((lstPoly(iText).X + lstPoly(iText + 1).X) / 2,
                                              (lstPoly(iText).Y + lstPoly(iText + 1).Y) / 2, lstPoly.First.Z)
                    ' The text rotation follows the chosen segment, so the label runs along the
                    ' line.
                    Dim dRot As Double = pelritoMaths.GetBearing(lstPoly(iText).X, lstPoly(iText).Y,
                                                             lstPoly(iText + 1).X, lstPoly(iText + 1).Y)
                    output += WriteDXFAnnotateString(sTextTemplate, iDBEntitiyNumber, pMid.X, pMid.Y, pMid.Z, sFOID, sClass, sJSON, dRot)
                    'Annotate the nodes
                    For Each nD In lstPoly
                        output += WriteDXFAnnotateNode(sTextTemplate, iDBEntitiyNumber, nD.X, nD.Y, nD.Z, sFOID, sClass, sJSON)
                    Next
                End If
            End If
        End If
        Return output
    End Function

    Private Function BuildEntitiesSection(sJFL As String, ByRef iDBEntitiyNumber As Integer) As String
        Dim sb As New StringBuilder
        Dim sOutput As String 'Not a type-o - different from sb type stringbuilder!
        ' The whole file is read into memory; each line must be a complete JSON record, and lines
        ' lacking _CLASS or _GEOM are skipped silently.
        Dim aJFL As String() = File.ReadAllLines(sJFL)
        Dim srJFL As New StreamReader(sJFL)
        For Each s In aJFL
            Dim sClass As String = ExtractJSONfield("_CLASS", s)
            Dim sGEOM As String = ExtractJSONfield("_GEOM", s)
            Dim sFOID As String = ExtractJSONfield("_FOID", s)
            If sClass <> "" And sGEOM <> "" Then
                logtofile("Processing" & sFOID)
                sb.Append(ProcessSingleRecord2(sClass, sGEOM, s, iDBEntitiyNumber))
            End If
        Next
        srJFL.Close()
        sOutput = sb.ToString
        ' The last two characters of the joined entity text are removed; output of two characters
        ' or fewer is returned unchanged.
        If sOutput.Length > 2 Then
            sOutput = sOutput.Substring(0, sOutput.Length - 2)
        End If
        Return sOutput
    End Function

    ''' <summary>
    ''' Returns the bare file name (not the full path) when that file exists in the folder,
    ''' otherwise the current name, so a missing custom template never replaces a working one.
    ''' </summary>
    Private Function ConfirmandUpdate(sFOlder As String, sFileName As String, sCurrent As String)
        'Used to Check and update the DXF template files

        Dim sFullFileName As String = sFOlder & "\" & sFileName
        If Not File.Exists(sFullFileName) Then Return sCurrent
        Return sFileName
    End Function

    ''' <summary>
    ''' The output template names are built from two master settings: EXPORT3D "True" picks the 3D
    ''' variants (for example polyline3D.dxf instead of polyline2D.dxf), and EXPORTBLOCKS picks the
    ''' main and point templates.
    ''' </summary>
    Private Sub UpdateDXFTemplates()
        'this can be run every export - to check and update the DXF templates based on the custom overides
        Dim sPoly As String = "2D"
        Dim sFOlder As String = GetMyDaldarixFolder() & "\Resources"
        If ExtractJSONfieldEx("EXPORT3D", _sMasterDXFSettingsContent) = "True" Then sPoly = "3D"
        If ExtractJSONfieldEx("EXPORTBLOCKS", _sMasterDXFSettingsContent) = "True" Then
            _sDXFMainTemplate = ConfirmandUpdate(sFOlder, "templateWithBlocks.dxf", _sDXFMainTemplate)
            ' The blocks flag follows the setting even when templateWithBlocks.dxf is missing and
            ' the old main template is kept.
            _bDXFExportBlocks = True
            _sDXFPointTemplate = ConfirmandUpdate(sFOlder, "symbol" & sPoly & ".dxf", _sDXFPointTemplate)
        Else
            _sDXFMainTemplate = ConfirmandUpdate(sFOlder, "templateNoBlocks.dxf", _sDXFMainTemplate)
            _bDXFExportBlocks = False
            _sDXFPointTemplate = ConfirmandUpdate(sFOlder, "point" & sPoly & ".dxf", _sDXFPointTemplate)
        End If
        _sDXFPolyTemplate = ConfirmandUpdate(sFOlder, "polyline" & sPoly & ".dxf", _sDXFPolyTemplate)
        _sDXFVertexTemplate = ConfirmandUpdate(sFOlder, "vertex" & sPoly & ".dxf", _sDXFVertexTemplate)
        _sDXFTextTemplate = ConfirmandUpdate(sFOlder, "text" & sPoly & ".dxf", _sDXFTextTemplate)
        _sDXFDimTemplate = ConfirmandUpdate(sFOlder, "dimension" & sPoly & ".dxf", _sDXFDimTemplate)
    End Sub

    Public Function ConvertJFLtoDXF(sJFL As String, sDXFFile As String, ByRef sErrorMsg As String) As Boolean
        Dim sMainTemplate As String
        Dim sTemplate As String
        ' Template overrides are checked only when a master settings file is named.
        If _sMasterDXFSettings <> "" Then UpdateDXFTemplates()
        sTemplate = GetMyDaldarixFolder() & "\Resources\" & _sDXFMainTemplate

        sMainTemplate = ReadCompleteFile(sTemplate)

        _dDXFRotation = 0

        ' The main template is read before this check; a missing JFL returns False without setting
        ' sErrorMsg.
        If Not File.Exists(sJFL) Then Return False
        'Read in JFL and create 2 files - Layer and Entities
        If GetConfigSetting("DXFLINEWALKING") = "1" Then _gLineWalking = True
        If GetConfigSetting("COMPANY").ToUpper = "ROADCO" Then _gRoadRating = True
        If GetConfigSetting("DXFCOLORBYENT") = "1" Then _gColourByEntity = True
        ' The stored mode is one more than the setting, so "1" gives 2; only a setting that
        ' converts to -1 gives 0, which is then replaced by 2.
        _iDXFLayeringMode = ToInt(GetConfigSetting("DXFLAYERINGMODE")) + 1
        If _iDXFLayeringMode = 0 Then _iDXFLayeringMode = 2
        If _sMasterDXFSettingsContent <> "" Then
            ' With master settings present, field-name annotation is decided only by the master
            ' content and the config setting is ignored.
            If ExtractJSONfieldEx("DXFANNOFIELDNAMES", _sMasterDXFSettingsContent) = "1" Then _bIncludeFieldNames = True
        Else
            If GetConfigSetting("DXFANNOFIELDNAMES") = "1" Then _bIncludeFieldNames = True
        End If

        ' The node layer is included only when the setting is exactly "0"; an absent setting
        ' leaves the field unchanged.
        If GetConfigSetting("DXFNODELAYER") = "0" Then _bIncludeNodeLayer = True

        ' Text height falls back from the master settings to the config setting to 1, so it is
        ' never left at 0.
        _dDXFTextHeight = ToDouble(ExtractJSONfieldEx("DXFTEXTHEIGHT", _sMasterDXFSettingsContent))
        If _dDXFTextHeight = 0 Then _dDXFTextHeight = ToDouble(GetConfigSetting("DXFTEXTHEIGHT"))
        If _dDXFTextHeight = 0 Then _dDXFTextHeight = 1
        _iDXFPointAnnoStyle = ToInt(GetConfigSetting("DXFPOINTANNOSTYLE"))
        If _iDXFPointAnnoStyle = 0 Then _iDXFPointAnnoStyle = 2
        If GetConfigSetting("DXFANNOFIELDNAMEDELIM") = "COMMA" Then _sDXFTextDelim = ","

        logtofile("DXFStage1 " & StandardDate(DateTime.Now, True))
        ' The counter starts at 620 and is passed by reference through the entity writers;
        ' whatever value it ends with becomes the next handle seed.
        Dim iEntitiyId As Integer = 620
        Dim sLayers As String = BuildLayersSection(sJFL)
        logtofile("DXFStage2 " & StandardDate(DateTime.Now, True))
        Dim sEntities As String = BuildEntitiesSection(sJFL, iEntitiyId)

        'Replace on markers
        logtofile("DXFStage3 " & StandardDate(DateTime.Now, True))
        ' The seed is written in hexadecimal: a final value of 620 becomes "26C".
        sMainTemplate = sMainTemplate.Replace("{NEXTSEED}", iEntitiyId.ToString("X"))
        sMainTemplate = sMainTemplate.Replace("{LAYERS}", sLayers)
        ' Entities are inserted last, so any marker-like text inside the layer or entity content
        ' is not replaced in turn.
        sMainTemplate = sMainTemplate.Replace("{ENTITIES}", sEntities)
        WriteCompleteFile(sDXFFile, sMainTemplate)
        logtofile("DXFStage 4" & StandardDate(DateTime.Now, True))
        Return True
    End Function

    ''' <summary>
    ''' Reads code/value line pairs until a code line of "0", which is consumed while the entity
    ''' type after it is left for the caller. The stream must reach such a line first, since at end
    ''' of stream ReadLine returns Nothing and Trim throws.
    ''' </summary>
    Private Function ConvertSingleDXFPoint(lFOID As Long, sr As StreamReader)
        Dim dx As Double = 0
        Dim dy As Double = 0
        Dim dZ As Double = 0
        Dim sClass As String = "PNT"
        Dim sFOID As String = lFOID.ToString
        Dim sBlock As String = ""
        Dim bEntityEnd As Boolean
        Dim sWKT As String, sJSON As String, sTxtStyle As String
        bEntityEnd = False

        While Not bEntityEnd
            Dim sNextLine As String
            Dim sValue As String

            sNextLine = sr.ReadLine.Trim
            If sNextLine.Trim = "0" Then
                bEntityEnd = True
                Exit While
            End If
            sValue = sr.ReadLine.Trim
            ' Layer "0" keeps the default class "PNT"; any other layer becomes the class, with
            ' "_Point" added when that option is on.
            If sNextLine = "8" And sValue <> "0" Then sClass = ModifiyDXFClass(sValue, "_Point")
            If sNextLine = "10" Then dx = ToDouble(sValue)
            If sNextLine = "20" Then dy = ToDouble(sValue)
            If sNextLine = "30" Then dZ = ToDouble(sValue)
            If sNextLine = "2" Then sBlock = sValue
        End While
        ' Points with a zero or negative X or Y are dropped, as are inserts of the "Hachure"
        ' block; an empty string means no JSON for this entity.
        If dx <= 0 Or dy <= 0 Then Return ""
        If sBlock = "Hachure" Then Return ""
        ' output the JSON
        sWKT = "POINT(" & dx.ToString("0.000") & " " & dy.ToString("0.000") & " " & dZ.ToString("0.000") & ")"
        ' The style is looked up before the "_point" suffix is added, so tree points take the
        ' style of their original layer name.
        sTxtStyle = ExportHelper.FindAppropiateStyle(sClass, "NA")
        If sClass.ToLower.Contains("tree") Then
            sClass &= "_point"
            If sTxtStyle = "Blue,3" Then sTxtStyle = "Yellow,4"
        End If
        Dim sLayer2 As String = ""
        ' In single-layer mode the real layer name moves into a CADLayer field and the class
        ' becomes a fixed generic layer; layers starting "Z-" go to the contour point layer.
        If _bUseSingleCADLayer Then
            Dim sDefaultlayer As String = "CADLayer_Point"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then
                sClass = sClass.Substring(3)
            End If
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then
                sDefaultlayer = "CADLayer_ContourPoint"
            End If
            sLayer2 = "," & ExportHelper.mkJSONpair("CADLayer", sClass)
            sClass = sDefaultlayer
        End If
        ' A block name replaces the CADLayer pair rather than adding to it, so in single-layer
        ' mode a block insert keeps only CADBlock.
        If sBlock <> "" Then sLayer2 = "," & ExportHelper.mkJSONpair("CADBlock", sBlock)
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", "CAD-" & sFOID) _
            & "," & ExportHelper.mkJSONpair("_GEOM", sWKT) & "," & ExportHelper.mkJSONpair("_STYLE", sTxtStyle) &
            sLayer2 & "},"
        Return sJSON
    End Function

    ''' <summary>
    ''' Builds a polyline from group codes 10/20 (one vertex per 20 code), 70 (closed flag) and 42
    ''' (bulge), adding arc points where bulges are found, and returns JSON in the same shape as the
    ''' point converter.
    ''' </summary>
    Private Function ConvertSingleDXFLWPolyLine(lFOID As Long, sr As StreamReader)
        Dim dx As Double = 0
        Dim dy As Double = 0
        Dim sClass As String = "LINE"
        Dim sFOID As String = lFOID.ToString
        Dim lstPoints As New List(Of pelritoMaths.dPT3d)

        Dim bEntityEnd As Boolean
        Dim bnewPoint As Boolean = False
        Dim bIsClosed As Boolean = False
        Dim dBulgeSum As Double = 0
        Dim lstBulge As New List(Of Double)
        Dim sHandle As String = ""
        Dim sWKT As String, sJSON As String
        Dim sTxtStyle As String
        bEntityEnd = False

        While Not bEntityEnd
            Dim sNextLine As String
            Dim sValue As String

            sNextLine = sr.ReadLine.Trim
            If sNextLine.Trim = "0" Then
                bEntityEnd = True
                Exit While
            End If
            sValue = sr.ReadLine.Trim
            If sHandle = "1838B" Then sHandle = sHandle
            If sNextLine = "8" And sValue <> "0" Then sClass = ModifiyDXFClass(sValue, "_Wideline")
            If sNextLine = "5" And sValue <> "0" Then sHandle = sValue
            If sNextLine = "10" Then dx = ToDouble(sValue)
            If sNextLine = "20" Then
                dy = ToDouble(sValue)
                bnewPoint = True
            End If
            If sNextLine = "70" Then
                ' Only bit 1 of the flags decides closure: 129 And 1 is 1, which counts as True,
                ' while 128 And 1 is 0.
                If ToInt(sValue) And 1 Then
                    bIsClosed = True
                End If
            End If
            ' A bulge follows its vertex and bends the segment from it; dBulgeSum sums them, so it is
            ' not zero when any segment bends.
            If sNextLine = "42" Then dBulgeSum += Abs(ToDouble(sValue)) : lstBulge(lstBulge.Count - 1) = ToDouble(sValue)
            If bnewPoint Then
                lstPoints.Add(New pelritoMaths.dPT3d(dx, dy, 0))
                lstBulge.Add(0)
                bnewPoint = False
            End If
        End While
        If lstPoints.Count = 0 Then Return ""
        ' output the JSON
        sWKT = ""
        Dim sLayer2 As String = ""
        If _bUseSingleCADLayer Then
            Dim sDefaultlayer As String = "CADLayer_Line"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then
                sClass = sClass.Substring(3)
            End If
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then
                sDefaultlayer = "CADLayer_Contour"
            End If
            sLayer2 = "," & ExportHelper.mkJSONpair("CADLayer", sClass)
            sClass = sDefaultlayer
        End If
        ' Closure is made explicit by repeating the first vertex, and the flag is then cleared, so
        ' PolyLinetoWKT always receives False here.
        If bIsClosed Then
            If _bUseSingleCADLayer Then sLayer2 = sLayer2.Replace("_Wideline", "_WidePoly")
            ' The repeated vertex gets no bulge entry; the arc loop stops at the original last
            ' vertex, whose bulge bends the closing segment.
            lstPoints.Add(lstPoints.First)
            bIsClosed = False
        End If
        'Create Curve if BULGE found
        If dBulgeSum <> 0 Then
            Dim dStartang, dEndAng As Double
            Dim x, y As Double
            Dim lstCurve As New List(Of pelritoMaths.dPT3d)
            ' A vertex's bulge bends the segment to the next vertex into an arc, with a point about
            ' every 5 degrees. The bulge is the tangent of a quarter of the arc's angle, positive
            ' anticlockwise; the centre lies off the chord, and bearings from it sweep the angle.
            For i As Integer = 0 To lstPoints.Count - 2
                lstCurve.Add(lstPoints(i))
                If lstBulge(i) <> 0 Then
                    ' For bulge 1 the arc angle is 4·atan(1) = π (a half circle); on a chord of 10
                    ' the radius is 10 / 2 / sin(π/2) = 5.
                    dEndAng = 4 * Atan(lstBulge(i))
                    Dim dFullRad As Double = pelritoMaths.GetDist(lstPoints(i).X, lstPoints(i).Y, lstPoints(i + 1).X, lstPoints(i + 1).Y) / 2 / Sin(Abs(dEndAng) / 2)
                    dStartang = pelritoMaths.GetBearing(lstPoints(i).X, lstPoints(i).Y, lstPoints(i + 1).X, lstPoints(i + 1).Y) - Sign(dEndAng) * PI / 2 + dEndAng / 2
                    Dim ptCent As New pelritoMaths.dPT3d(0, 0, 0)
                    pelritoMaths.BrgDistCalc2D(lstPoints(i).X, lstPoints(i).Y, dStartang, dFullRad, ptCent.X, ptCent.Y)
                    ' Adding π turns the bearing from vertex to centre into the bearing from
                    ' centre to vertex, the arc's start.
                    dStartang += PI
                    ' A half circle gives 180/5 = 36 steps and so 35 inner points; arcs under
                    ' about 7.5 degrees give at most one step and stay straight.
                    Dim iSteps As Integer = CInt(Abs(dEndAng) / pelritoMaths.asRads(5))
                    ' Steps 0 and iSteps are skipped because the segment's own vertices are added
                    ' elsewhere.
                    For k As Integer = 1 To iSteps - 1
                        pelritoMaths.BrgDistCalc2D(ptCent.X, ptCent.Y, dStartang - dEndAng * k / iSteps, dFullRad, x, y)
                        ' Arc points take the centre's Z, which is 0, matching the 2D vertices.
                        lstCurve.Add(New pelritoMaths.dPT3d(x, y, ptCent.Z))
                    Next
                End If
            Next
            ' The loop adds only each segment's start vertex, so the final vertex is added once
            ' here.
            lstCurve.Add(lstPoints.Last)
            lstPoints = lstCurve
        End If

        sWKT = pelritoMaths.PolyLinetoWKT(lstPoints, bIsClosed)
        ' The blue default style is changed to weight 1 for lines; hedge classes get "_line" and
        ' the blue colour becomes brown.
        sTxtStyle = ExportHelper.FindAppropiateStyle(sClass, "NA")
        If sTxtStyle = "Blue,3" Then sTxtStyle = "Blue,1"
        If sClass.ToLower.Contains("hedge") Then
            sClass &= "_line"
            sTxtStyle = sTxtStyle.Replace("Blue", "Brown")
        End If
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", "CAD-" & sFOID) _
            & "," & ExportHelper.mkJSONpair("_GEOM", sWKT) & "," & ExportHelper.mkJSONpair("_STYLE", sTxtStyle) & sLayer2 & "},"
        Return sJSON
    End Function

    ''' <summary>
    ''' Adds the geometry suffix to the layer name only when that option is set; otherwise the layer
    ''' name is used unchanged.
    ''' </summary>
    Private Function ModifiyDXFClass(sBaseClass As String, sGeomType As String)
        If _bAPPENDDXFGEOMTYPE Then
            Return sBaseClass & sGeomType
        Else
            Return sBaseClass
        End If
    End Function

    ''' <summary>
    ''' A circle with a positive radius becomes a ring of points (a linestring); without a radius it
    ''' is stored as a point, and either way it takes its class from the layer name plus "_Circle".
    ''' </summary>
    Private Function ConvertSingleDXFCircle(lFOID As Long, sr As StreamReader)
        Dim dx As Double = 0
        Dim dy As Double = 0
        Dim dZ As Double = 0
        Dim sClass As String = "CIRCLE"
        Dim sFOID As String = lFOID.ToString
        Dim bEntityEnd As Boolean
        Dim dRadius As Double = 0
        Dim sWKT As String, sJSON As String
        Dim sTxtStyle As String, sLayer2 As String = ""
        Dim bMakePoint As Boolean = True
        bEntityEnd = False
        While Not bEntityEnd
            Dim sNextLine As String
            Dim sValue As String

            sNextLine = sr.ReadLine.Trim
            If sNextLine.Trim = "0" Then
                bEntityEnd = True
                Exit While
            End If
            sValue = sr.ReadLine.Trim
            If sNextLine = "8" And sValue <> "0" Then sClass = sValue & "_Circle"
            If sNextLine = "10" Then dx = ToDouble(sValue)
            If sNextLine = "20" Then
                dy = ToDouble(sValue)
            End If
            If sNextLine = "30" Then dZ = ToDouble(sValue)
            If sNextLine = "40" Then dRadius = ToDouble(sValue)
        End While
        ' As for points, circles whose centre has a zero or negative X or Y are dropped.
        If dx <= 0 Or dy <= 0 Then Return ""
        ' output the JSON
        sWKT = "POINT(" & dx.ToString("0.000") & " " & dy.ToString("0.000") & " " & dZ.ToString("0.000") & ")"
        sTxtStyle = ExportHelper.FindAppropiateStyle(sClass, "NA")
        If sTxtStyle = "Blue,3" Then sTxtStyle = "Yellow,4"
        sLayer2 = ""
        If _bUseSingleCADLayer Then
            Dim sDefaultlayer As String = "CADLayer_Point"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then
                sClass = sClass.Substring(3)
            End If
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then
                sDefaultlayer = "CADLayer_ContourPoint"
            End If
            sLayer2 = "," & ExportHelper.mkJSONpair("CADLayer", sClass)
            sClass = sDefaultlayer
        End If
        ' A ring drops the circle's Z, and in single-layer mode its class becomes the generic line
        ' layer in place of the point layer chosen above.
        If bMakePoint = True And dRadius > 0 Then
            sWKT = CreateCircleGeom(dx, dy, dRadius)
            If _bUseSingleCADLayer Then sClass = "CADLayer_Line"
        End If
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", "CAD-" & sFOID) _
            & "," & ExportHelper.mkJSONpair("_GEOM", sWKT) & "," & ExportHelper.mkJSONpair("_STYLE", sTxtStyle) & sLayer2 & "},"
        Return sJSON
    End Function

    ''' <summary>
    ''' Makes 11 points at bearings 0, 36, ..., 360 degrees, giving a ten-sided ring whose last
    ''' point repeats the first, so it is closed without the closed flag.
    ''' </summary>
    Private Function CreateCircleGeom(x As Double, y As Double, dRad As Double) As String
        Dim lstPoints As New List(Of pelritoMaths.dPT3d)
        Dim dAng As Double = 0
        For i = 0 To 10
            Dim dNewX As Double = 0
            Dim dNewY As Double = 0
            pelritoMaths.BrgDistCalc2D(x, y, pelritoMaths.asRads(dAng), dRad, dNewX, dNewY)
            lstPoints.Add(New pelritoMaths.dPT3d(dNewX, dNewY, 0))
            dAng += (360 / 10)
        Next
        Return pelritoMaths.PolyLinetoWKT(lstPoints, False)
    End Function
End Class
