' Builds the DXF text for this exporter: point, string and node annotation labels, polyline
' entities, and the layer table. Each writer copies a string template and replaces its brace
' placeholders. The writers share an entity counter passed by reference, so the value left after
' one call is where the next writer starts numbering. Labels are placed in a frame turned by the
' shared _dDXFRotation field through RotatedOffset, and the string writer changes that field for a
' while and then restores it. Layer colours come from per-class style strings, which GetACADColor
' maps to colour numbers.
Imports telveLio.pelritoUtils
Imports telveLio.pelritoMapUtils
Imports System.IO

Partial Public Class JFLtoASCII

    ''' <summary>
    ''' Writes the top, bottom and data labels for a point, placed by _iDXFPointAnnoStyle; a style
    ''' other than 1, 2 or 3 produces no text. The empty-template check comes after the relayer
    ''' routines, so those run even when nothing is written.
    ''' </summary>
    Private Function WriteDXFAnnotatePoint(ByRef sDXFTEXTtemplate As String, ByRef iDBEntitiyNumber As Integer, ByVal X As Double, ByVal y As Double, ByVal z As Double, ByVal strID As String, ByVal sClass As String, sJSON As String) As String

        Dim sOutput As String = ""
        Dim dTextHeight = _dDXFTextHeight
        Dim dCautionTextHeight As Double = dTextHeight * 0.8
        Dim gShowField As Boolean = True

        Dim sLayerSafeClassname As String = sClass.Replace(" ", "_")


        Dim iColor As Integer = 256

        If _gLineWalking Then
            LineWalkingRelayerAndColor(sJSON, iColor, sLayerSafeClassname)
        End If


        If _gRoadRating Then
            RoadRatingRelayerAndColor(sJSON, iColor, sLayerSafeClassname)
        End If


        If sDXFTEXTtemplate = "" Then Return ""


        ' The top label spec comes from the "<class>-TOP" annotation setting. When that is
        ' missing, <FOID> is used and gShowField becomes False, which is passed on to the
        ' data-text writers.
        Dim sTopField As String = telveLio.pelritoUtils.ExtractJSONfield(sClass & "-TOP", _sDXFAnnotationSettings)
        If sTopField = "" Then
            sTopField = "<FOID>"
            gShowField = False
        End If
        Dim sBottomField As String = telveLio.pelritoUtils.ExtractJSONfield(sClass & "-BOTTOM", _sDXFAnnotationSettings)


        If sBottomField = "" Then
            sBottomField = "<FEATURE>"
        End If

        Dim strTopResult As String = ""
        Dim strBottomResult As String = ""

        Dim myCoord As New pelritoMaths.dPT3d(X, y, z)
        strTopResult = GetExtenedAttribData(sTopField, sJSON, myCoord)
        strBottomResult = GetExtenedAttribData(sBottomField, sJSON, myCoord)


        ' When master settings are loaded, the top and bottom labels are blanked, so only the data
        ' text can be written.
        If _sMasterDXFSettingsContent <> "" Then
            strTopResult = ""
            strBottomResult = ""

        End If

        Dim newX As Double = 9
        Dim newY As Double = 0
        ' Style 1 offsets, in rotated units of text height h: the top label goes at (-2h, h) and
        ' the bottom at (-2h, -1.8h). With h = 1, that puts the bottom at (-2, -1.8).
        If _iDXFPointAnnoStyle = 1 Then

            RotatedOffset(X, y, -dTextHeight * 2, dTextHeight, newX, newY)

            If strTopResult <> "" Then
                sOutput += WriteDXFText(sDXFTEXTtemplate, iDBEntitiyNumber, newX, newY, z, dTextHeight, strTopResult, mkLayerName("TEXT_TOP", sLayerSafeClassname), iColor)
            End If

            RotatedOffset(X, y, -dTextHeight * 2, -(dTextHeight + dCautionTextHeight), newX, newY)

            If strBottomResult <> "" Then
                sOutput += WriteDXFText(sDXFTEXTtemplate, iDBEntitiyNumber, newX, newY, z, dTextHeight, strBottomResult, mkLayerName("TEXT_BOTTOM", sLayerSafeClassname), iColor)
            End If


            ' The data block is pushed right by an estimated label width of 0.7h per character of
            ' the longer label. For example, with h = 1, a top of "AB12" and a bottom of "VALVE",
            ' the width is 5 × 0.7 = 3.5, so the data starts at (3.5, 1).
            Dim dLabelWidth As Double = Math.Max(strTopResult.Length, strBottomResult.Length) * (dTextHeight * 0.7)
            RotatedOffset(X, y, dLabelWidth, dTextHeight, newX, newY)

            If sJSON <> "" Then
                sOutput += WriteDXFMultipleText(sDXFTEXTtemplate, iDBEntitiyNumber, newX, newY, z, myCoord, dTextHeight, sJSON, sClass, mkLayerName("TEXT_DATA", sLayerSafeClassname), gShowField, iColor, False)
            End If
        ElseIf _iDXFPointAnnoStyle = 2 Then

            ' Style 2 puts the top label at (2h, h) and the bottom at (2h, -h/2). The data block
            ' uses the same (2h, h) offset as the top label, so the two start at one point.
            Dim dRowSeperation As Double = dTextHeight * 2
            RotatedOffset(X, y, dRowSeperation, dTextHeight, newX, newY)

            If strTopResult <> "" Then
                sOutput += WriteDXFText(sDXFTEXTtemplate, iDBEntitiyNumber, newX, newY, z, dTextHeight, strTopResult, mkLayerName("TEXT_TOP", sLayerSafeClassname), iColor)
            End If

            RotatedOffset(X, y, dRowSeperation, -dTextHeight / 2, newX, newY)

            If strBottomResult <> "" Then
                sOutput += WriteDXFText(sDXFTEXTtemplate, iDBEntitiyNumber, newX, newY, z, dTextHeight, strBottomResult, mkLayerName("TEXT_BOTTOM", sLayerSafeClassname), iColor)
            End If

            RotatedOffset(X, y, dRowSeperation, dTextHeight * 1, newX, newY)

            If sJSON <> "" Then
                sOutput += WriteDXFMultipleText(sDXFTEXTtemplate, iDBEntitiyNumber, newX, newY, z, myCoord, dTextHeight, sJSON, sClass, mkLayerName("TEXT_DATA", sLayerSafeClassname), gShowField, iColor, False)
            End If

        ElseIf _iDXFPointAnnoStyle = 3 Then

            ' Style 3 writes only the data, as a single line at (h, -h/2), and only when there is
            ' JSON.
            Dim dRowSeperation As Double = _dDXFTextHeight
            Dim newXa As Double = 0
            Dim newYa As Double = 0

            RotatedOffset(X, y, dRowSeperation, -(_dDXFTextHeight / 2), newXa, newYa)

            If sJSON <> "" Then
                sOutput += WriteDXFMultipleTextSingleLine(sDXFTEXTtemplate, iDBEntitiyNumber, newXa, newYa, z, myCoord, _dDXFTextHeight, sJSON, sClass, mkLayerName("TEXT_DATA", sLayerSafeClassname), gShowField, iColor, False)
            End If

        End If


        Return sOutput

    End Function


    ''' <summary>
    ''' Writes labels along a line with bearing dBrg by turning _dDXFRotation to follow the line
    ''' while the labels are placed, then putting back the saved value. RotatedOffset reads that
    ''' field.
    ''' </summary>
    Private Function WriteDXFAnnotateString(ByRef sDXFTEXTtemplate As String, ByRef iDBEntitiyNumber As Integer, ByVal X As Double, ByVal y As Double, ByVal z As Double, ByVal strID As String, ByVal sClass As String, sJSON As String, dBrg As Double) As String

        Dim sOutput As String = ""
        Dim dTextHeight = _dDXFTextHeight
        Dim gShowField As Boolean = True

        Dim sLayerSafeClassname As String = sClass.Replace(" ", "_")

        Dim iColor As Integer = 256

        If _gLineWalking Then
            LineWalkingRelayerAndColor(sJSON, iColor, sLayerSafeClassname)
        End If


        If _gRoadRating Then
            RoadRatingRelayerAndColor(sJSON, iColor, sLayerSafeClassname)
        End If

        If sDXFTEXTtemplate = "" Then Return ""

        ' Converts the bearing (radians) to degrees measured from the X axis, as 90 minus the
        ' degree value.
        dBrg = 90 - pelritoMaths.asDegs(dBrg)

        Dim dSavedRotation As Double = _dDXFRotation

        _dDXFRotation -= dBrg


        ' Wraps the rotation into -180..180, then folds it by 180 into -90..90, so a direction and
        ' its reverse give the same rotation. For example, a 270-degree bearing gives dBrg = -180,
        ' so the rotation goes from 0 to 180 and then folds to 0.
        If _dDXFRotation < -180 Then
            _dDXFRotation += 360
        End If

        If _dDXFRotation > 180 Then
            _dDXFRotation -= 360
        End If

        If _dDXFRotation > 90 Then
            _dDXFRotation -= 180
        End If

        If _dDXFRotation < -90 Then
            _dDXFRotation += 180
        End If


        Dim sTopField As String = telveLio.pelritoUtils.ExtractJSONfield(sClass & "-TOP", _sDXFAnnotationSettings)
        If sTopField = "" Then
            sTopField = "<FOID>"
            gShowField = False
        End If


        Dim sBottomField As String = telveLio.pelritoUtils.ExtractJSONfield(sClass & "-BOTTOM", _sDXFAnnotationSettings)


        If sBottomField = "" Then
            sBottomField = "<FEATURE>"
        End If

        Dim strTopResult As String = ""
        Dim strBottomResult As String = ""

        Dim myCoord As New pelritoMaths.dPT3d(X, y, z)
        strTopResult = GetExtenedAttribData(sTopField, sJSON, myCoord)
        strBottomResult = GetExtenedAttribData(sBottomField, sJSON, myCoord)

        If _sMasterDXFSettingsContent <> "" Then
            strTopResult = ""
            strBottomResult = ""

        End If

        Dim newX As Double = 9
        Dim newY As Double = 0
        ' Along the line, the top label sits at (0, h) and the bottom label at (0, -2h).
        RotatedOffset(X, y, 0, dTextHeight * 1, newX, newY)

        If strTopResult <> "" Then
            sOutput += WriteDXFText(sDXFTEXTtemplate, iDBEntitiyNumber, newX, newY, z, dTextHeight, strTopResult, mkLayerName("TEXT_TOP", sLayerSafeClassname), iColor)
        End If

        RotatedOffset(X, y, 0, -dTextHeight * 2, newX, newY)

        If strBottomResult <> "" Then
            sOutput += WriteDXFText(sDXFTEXTtemplate, iDBEntitiyNumber, newX, newY, z, dTextHeight, strBottomResult, mkLayerName("TEXT_BOTTOM", sLayerSafeClassname), iColor)
        End If

        Dim sTextSrring As String
        ' With a {ROT} template, the data line is shifted back by 0.4h per character of its
        ' single-line text so it straddles the anchor. For example, 10 characters at h = 2 moves
        ' it -8 along the line and +1 across it. Without {ROT}, it only drops by h/2.
        If sDXFTEXTtemplate.Contains("{ROT}") Then
            sTextSrring = mkMultipleTextSingleLine(sClass, sJSON, myCoord, gShowField, False)
            RotatedOffset(X, y, -(sTextSrring.Length * dTextHeight * 0.4), dTextHeight / 2, newX, newY)
        Else
            RotatedOffset(X, y, 0, -dTextHeight / 2, newX, newY)
        End If


        If sJSON <> "" Then
            sOutput += WriteDXFMultipleTextSingleLine(sDXFTEXTtemplate, iDBEntitiyNumber, newX, newY, z, myCoord, dTextHeight, sJSON, sClass, mkLayerName("TEXT_DATA", sLayerSafeClassname), gShowField, iColor, False)
        End If

        ' Restores the saved rotation so later annotations use the unturned frame.
        _dDXFRotation = dSavedRotation

        Return sOutput

    End Function

    ''' <summary>
    ''' Turns the local offset (ddeltaX, ddeltaY) clockwise by _dDXFRotation degrees and adds it to
    ''' (x, y). For example, at 90 degrees an offset of (1, 0) gives (x, y - 1).
    ''' </summary>
    Private Sub RotatedOffset(x As Double, y As Double, ddeltaX As Double, ddeltaY As Double, ByRef dNewX As Double, ByRef dNewY As Double)
        Dim iRads As Double = pelritoMaths.asRads(_dDXFRotation)


        dNewX = x + Math.Cos(iRads) * (ddeltaX) + Math.Sin(iRads) * (ddeltaY)
        dNewY = y + Math.Cos(iRads) * (ddeltaY) - Math.Sin(iRads) * (ddeltaX)

    End Sub
    ''' <summary>
    ''' Same transform as RotatedOffset, but the angle is given in radians and the shared rotation
    ''' field is not read.
    ''' </summary>
    Private Sub RotatedOffsetBrg(x As Double, y As Double, ddeltaX As Double, ddeltaY As Double, ByRef dNewX As Double, ByRef dNewY As Double, dRad As Double)


        dNewX = x + Math.Cos(dRad) * (ddeltaX) + Math.Sin(dRad) * (ddeltaY)
        dNewY = y + Math.Cos(dRad) * (ddeltaY) - Math.Sin(dRad) * (ddeltaX)

    End Sub


    ''' <summary>
    ''' Looks the key up as given and, if that finds nothing, looks it up again wrapped in double
    ''' quotes. Either form of key in the settings is matched.
    ''' </summary>
    Private Function ExtractJSONfieldEx(sSetting As String, sJSON As String)

        Dim sTmp As String = telveLio.pelritoUtils.ExtractJSONfield(sSetting, sJSON)


        If sTmp = "" Then
            sTmp = telveLio.pelritoUtils.ExtractJSONfield("""" & sSetting & """", sJSON)
        End If

        Return sTmp


    End Function

    ''' <summary>
    ''' Writes the data text for a node on its own node layer; the last argument to
    ''' WriteDXFMultipleText is True here and False in the other writers.
    ''' </summary>
    Private Function WriteDXFAnnotateNode(ByRef sDXFTEXTtemplate As String, ByRef iDBEntitiyNumber As Integer, ByVal X As Double, ByVal y As Double, ByVal z As Double, ByVal strID As String, ByVal sClass As String, sJSON As String) As String

        Dim sOutput As String = ""
        Dim dTextHeight = _dDXFTextHeight
        Dim dCautionTextHeight As Double = dTextHeight * 0.8
        Dim gShowField As Boolean = True

        Dim sLayerSafeClassname As String = sClass.Replace(" ", "_")


        Dim iColor As Integer = 256

        If _gLineWalking Then
            LineWalkingRelayerAndColor(sJSON, iColor, sLayerSafeClassname)
        End If


        If _gRoadRating Then
            RoadRatingRelayerAndColor(sJSON, iColor, sLayerSafeClassname)
        End If


        If sDXFTEXTtemplate = "" Then Return ""


        Dim sClassDisabled As String = telveLio.pelritoUtils.ExtractJSONfield(sClass & "-DISABLED", _sDXFAnnotationSettings)


        ' With master settings loaded, node text is written only if the class has a
        ' "<class>-NodeAnnotation" entry. Without master settings, it is written only when the
        ' class's "-DISABLED" annotation setting is non-empty.
        If _sMasterDXFSettingsContent <> "" Then
            Dim sExists As String = ExtractJSONfieldEx(sClass & "-NodeAnnotation", _sMasterDXFSettingsContent)
            If sExists = "" Then
                Return ""
            End If
        Else
            If sClassDisabled = "" Then
                Return ""
            End If

        End If


        Dim myCoord As New pelritoMaths.dPT3d(X, y, z)

        ' The text starts 0.35h to the right and 0.8h above the node, unrotated.
        Dim dHorizOffset As Double = 0.5 * (dTextHeight * 0.7)
        If sJSON <> "" Then

            sOutput += WriteDXFMultipleText(sDXFTEXTtemplate, iDBEntitiyNumber, X + dHorizOffset, y + (dCautionTextHeight), z, myCoord, dTextHeight, sJSON, sClass, mkLayerName("TEXT_NODE", sLayerSafeClassname), gShowField, iColor, True)
        End If


        Return sOutput

    End Function

    ''' <summary>
    ''' Sets the colour from the first comma field of the _OLDSTYLE value in the record JSON. It
    ''' returns False and leaves the colour alone when there is no such value.
    ''' </summary>
    Private Function RecolorOn_STYLE(strDB As String, ByRef iEntityColor As Integer)
        Dim strStyle As String = telveLio.pelritoUtils.ExtractJSONfield("_OLDSTYLE", strDB)
        If strStyle = "" Then
            Return False
        End If

        Dim strFeatureStyle As String = telveLio.pelritoUtils.getCSVField(0, strStyle, ",")


        iEntityColor = GetACADColor(strFeatureStyle)

        Return True
    End Function

    ''' <summary>
    ''' Fills the polyline header template and one vertex template per point, and numbers them from
    ''' iDBEntitiyNumber. The counter advances by one for the header, one per vertex, and one for
    ''' the closing {DBEND}.
    ''' </summary>
    Private Function WriteDXFPoly(ByRef sDXFPolyLineDef As String, ByRef sDXFPolyLineVertexDef As String, ByRef sDXFTEXTtemplate As String, ByRef iDBEntitiyNumber As Integer, ByVal pts As List(Of pelritoMaths.dPT3d), ByVal strID As String, ByVal sClass As String, strDB As String, bClosed As Boolean) As String

        Dim newDEF = sDXFPolyLineDef

        Dim sOutput As String = ""


        Dim sLayerSafeClassname As String = SafeLayerName(sClass)

        Dim iEntityColor As Integer = 256
        If _gRoadRating Then
            RoadRatingRelayerAndColor(strDB, iEntityColor, sLayerSafeClassname)
        End If


        If _gColourByEntity Then
            RecolorOn_STYLE(strDB, iEntityColor)
        End If

        newDEF = newDEF.Replace("{LAYER}", sLayerSafeClassname)

        ' The flag depends on whether the vertex template has a {Z} placeholder. A 3D polyline
        ' uses 8 when open and 9 when closed; otherwise 0 and 1 are used, so closing adds 1 in
        ' both cases.
        If sDXFPolyLineVertexDef.Contains("{Z}") Then
            'set to be 3d
            newDEF = newDEF.Replace("{CLOSEDFLAG}", IIf(bClosed, "9", "8"))
        Else
            newDEF = newDEF.Replace("{CLOSEDFLAG}", IIf(bClosed, "1", "0"))
        End If

        'write header info 
        'NEW FORMAT {ELEMENT} ,{DB} ,{LAYER} ,{CLOSEDFLAG} ,{VERTEXCOUNT} ,{VERTEXLIST} 


        newDEF = newDEF.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
        ' Handles are written in hex. For example, with three points and a start of 0x1F, the
        ' header gets 1F, the vertices 20 to 22 and {DBEND} 23, and the counter is left at 0x24.
        newDEF = newDEF.Replace("{COLOR}", iEntityColor)

        iDBEntitiyNumber += 1

        Dim sVertexData As String = ""

        'COORDINATE DEFINITIONS ARE BUILT AS SEPARATE BLOCK 
        For Each pt As pelritoMaths.dPT3d In pts

            Dim newVertDEF = sDXFPolyLineVertexDef


            ' Coordinates are written with three decimals.
            newVertDEF = newVertDEF.Replace("{X}", pt.X.ToString("0.000"))
            newVertDEF = newVertDEF.Replace("{Y}", pt.Y.ToString("0.000"))
            newVertDEF = newVertDEF.Replace("{Z}", pt.Z.ToString("0.000"))

            newVertDEF = newVertDEF.Replace("{LAYER}", sLayerSafeClassname)
            newVertDEF = newVertDEF.Replace("{DB}", iDBEntitiyNumber.ToString("X"))

            iDBEntitiyNumber += 1

            sVertexData += newVertDEF

        Next

        ' The last two characters of the joined vertex text are dropped, so the list needs at
        ' least one vertex whose text has two or more characters.
        sVertexData = sVertexData.Substring(0, sVertexData.Length - 2)

        newDEF = newDEF.Replace("{VERTEXLIST}", sVertexData)


        newDEF = newDEF.Replace("{DBEND}", iDBEntitiyNumber.ToString("X"))
        iDBEntitiyNumber += 1

        Return newDEF

    End Function

    ''' <summary>
    ''' Builds one layer entry; spaces in the name become underscores, even for names already passed
    ''' through SafeLayerName.
    ''' </summary>
    Private Function BuildLayerDef(sLayerTemplate As String, sClass As String, iColor As Integer) As String

        Dim sNewLayerDef As String = sLayerTemplate

        sNewLayerDef = sNewLayerDef.Replace("{LAYER}", sClass.Replace(" ", "_"))

        sNewLayerDef = sNewLayerDef.Replace("{COLOR}", iColor.ToString())

        Return sNewLayerDef
    End Function


    ''' <summary>
    ''' Maps the first comma field of a style to a colour number. Names not listed, including an
    ''' empty field, get 1, the same as "Red".
    ''' </summary>
    Private Function GetACADColor(sStyle As String) As Integer

        Dim sStylePart As String = telveLio.pelritoUtils.getCSVField(0, sStyle, ",")

        Select Case sStylePart
            Case "Red"
                Return 1
            Case "Yellow"
                Return 2
            Case "Green"
                Return 3
            Case "Cyan"
                Return 4 'bright cyan 
            Case "Blue"
                Return 5
            Case "Purple"
                Return 6
            Case "Black"
                Return 7
            Case "White"
                Return 10
            Case "Orange"
                Return 30
            Case "Gray"
                Return 8

        End Select


        Return 1

    End Function

    ''' <summary>
    ''' Returns the class style as "colour,weight[,anno]". A per-class .jsn form file is read from a
    ''' fixed folder built from the project folder name, and its text is cached in Static variables
    ''' across calls.
    ''' </summary>
    Private Function MasterFindAppropiateStyle(sClass As String, sRoot As String, Optional ByRef sStyledOnAttribute As String = "NA") As String

        Static sJSON As String = ""
        Static sLastINIClass As String = ""

        ' The file is read only when the class differs from the previous call's class. Repeated
        ' calls for one class reuse the cached JSON, including an empty one left when the file was
        ' missing.
        If sLastINIClass <> sClass Then
            Dim sProjName As String = Path.GetFileName(sRoot)
            Dim sMasterFile = "C:\DaldaRix\masterconsoledata\" & sProjName & " Daldarix\Forms\" & sClass & ".jsn"
            ' On the first call for a class, a missing file returns "Blue,3" at once. Later calls
            ' for that class reach the FeatureStyling default, which is also "Blue,3".
            If Not File.Exists(sMasterFile) Then
                sLastINIClass = sClass
                sJSON = ""
                Return "Blue,3"
            End If
            sJSON = ReadCompleteFile(sMasterFile)
            sLastINIClass = sClass
        End If

        Dim styleResult As String = ExtractJSONfield("FeatureStyling", sJSON)


        If styleResult = "" Then
            styleResult = "Blue,3"
        End If

        Dim annoResult As String = ExtractJSONfield("MapAnno", sJSON)

        ' A positive MapAnno value is appended. For example, FeatureStyling "Red,2" with MapAnno
        ' "4" gives "Red,2,4", while MapAnno "0" leaves "Red,2".
        If pelritoUtils.ToInt(annoResult) > 0 Then
            styleResult += "," & annoResult
        End If


        ' The default "NA" means the caller did not ask for the styling attribute. Any other value
        ' passed in is overwritten with StyleOnAttribute, which is empty when there is no JSON.
        If sStyledOnAttribute <> "NA" Then
            sStyledOnAttribute = ExtractJSONfield("StyleOnAttribute", sJSON)
        End If

        Return styleResult
    End Function


    ''' <summary>
    ''' Builds the layer table from a template read from the resources folder. It always includes
    ''' the CAD layer, adds one layer per class found in the JFL, and adds optional text and extra
    ''' layers depending on the settings.
    ''' </summary>
    Private Function BuildLayersSection(sJFL As String) As String

        Dim sLayersSection As String = ""


        Dim sLayerDefFile As String = pelritoUtils.GetMyDaldarixFolder() & "\Resources\" & _sDXFLayerTemplate

        Dim sLayerDefTemplate As String = ReadCompleteFile(sLayerDefFile)

        sLayersSection += BuildLayerDef(sLayerDefTemplate, "CAD", 7)

        ' Layering mode 1 adds four shared text layers used by all classes, all with colour 7.
        If _iDXFLayeringMode = 1 Then ''Get All Names - no classes 

            sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName("TEXT_TOP"), 7)
            sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName("TEXT_BOTTOM"), 7)
            sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName("TEXT_DATA"), 7)
            sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName("TEXT_NODE"), 7)

        End If


        Dim lClassList As List(Of ExportHelper.ClassSummaryType) = _myExportHelper.ExtractClassList(sJFL)

        ' Each class colour comes from its style when one is found; otherwise the running colour
        ' is used.
        Dim iColor As Integer = 1

        For Each myClassSummary As ExportHelper.ClassSummaryType In lClassList

            Dim strStyle As String = ""

            If _sMasterDXFSettingsContent <> "" Then
                strStyle = MasterFindAppropiateStyle(myClassSummary.sClass, Path.GetDirectoryName(_sMasterDXFSettings))

            Else
                strStyle = ExportHelper.FindAppropiateStyle(myClassSummary.sClass, "NA")
            End If


            If strStyle <> "" Then
                iColor = GetACADColor(strStyle)
            End If

            sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName(myClassSummary.sClass), iColor)

            ' Mode 3 gives each class five more layers (four text layers and a node layer) in the
            ' class's colour.
            If _iDXFLayeringMode = 3 Then 'Split layers AND subclass
                sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName(myClassSummary.sClass & "_TEXT_TOP"), iColor)
                sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName(myClassSummary.sClass & "_TEXT_BOTTOM"), iColor)
                sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName(myClassSummary.sClass & "_TEXT_DATA"), iColor)
                sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName(myClassSummary.sClass & "_TEXT_NODE"), iColor)


                sLayersSection += BuildLayerDef(sLayerDefTemplate, SafeLayerName(myClassSummary.sClass & "_NODE"), iColor)
            End If

            ' The running colour counts up and wraps back to 1 at 7, so classes without a style
            ' cycle through 1 to 6. After a styled class it continues from that class's value; for
            ' example, 30 becomes 31, which wraps to 1.
            iColor += 1
            If iColor >= 7 Then
                iColor = 1
            End If

        Next

        ' If the extra settings file exists, four fixed layers are added with colours read from
        ' it, defaulting to -1 when a key is absent.
        Dim myExtraSettingsFile As String = telveLio.pelritoUtils.GetMyDaldarixFolder() & "\K-DXFannotationExtra.TXT"
        If System.IO.File.Exists(myExtraSettingsFile) Then
            sLayersSection += BuildLayerDef(sLayerDefTemplate, "GreenD1", CInt(telveLio.pelritoUtils.GetSetting("GreenD1-Col", myExtraSettingsFile, -1)))
            sLayersSection += BuildLayerDef(sLayerDefTemplate, "GreenV1", CInt(telveLio.pelritoUtils.GetSetting("GreenV1-Col", myExtraSettingsFile, -1)))
            sLayersSection += BuildLayerDef(sLayerDefTemplate, "TeeD1", CInt(telveLio.pelritoUtils.GetSetting("TeeD1-Col", myExtraSettingsFile, -1)))
            sLayersSection += BuildLayerDef(sLayerDefTemplate, "TeeV1", CInt(telveLio.pelritoUtils.GetSetting("TeeV1-Col", myExtraSettingsFile, -1)))

        End If

        ' The templates' line breaks are CRLF on every platform: a stray CR at either end is
        ' trimmed, then the final CRLF is cut off.
        sLayersSection = sLayersSection.Trim(vbCrLf)
        sLayersSection = sLayersSection.Substring(0, sLayersSection.Length - 2)


        Return sLayersSection

    End Function


End Class
