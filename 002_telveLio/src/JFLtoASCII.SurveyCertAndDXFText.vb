' Converts line-per-record JSON survey files into a survey-certificate CSV, and fills DXF text,
' point and dimension templates for the same records. ConvertJFLtoSurveyCert reads the input line
' by line, skips lines without a _CLASS value, and passes each remaining line, with one shared
' coordinate converter, to ConvertSingleLineSurveyCert. Each DXF writer takes an entity counter by
' reference, writes its hex value into {DB} and then increments it, so callers must pass the same
' counter through every call to keep handles distinct. Which attributes are annotated, and on
' which layer and color, depends on class-level settings such as the annotation settings, master
' DXF settings, line-walking and road-rating flags, layering mode, rotation and text height.
Imports System.IO
Imports telveLio.pelritoUtils

Imports System.Net.WebUtility
Imports System.Security.Permissions
Imports telveLio.pelritoPgDBQueries
Imports pelritoPostGIS
Imports telveLio.pelritoPgStaticQueries
Imports telveLio.pelritoUtils.TheShape
Imports telveLio.pelritoMaths
Imports System.Data.SqlClient
Imports IWshRuntimeLibrary

Imports fenveNia
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Blob
Imports telveLio.textLabelClass
Imports telveLio.AsyncSQL


Partial Public Class JFLtoASCII

    'Moved DXF out of JFL2Table


    'Added July 2020

	'***************************************************************************************************************************************************************************************************
	Private Function ConvertSingleLineSurveyCert(ByRef myCoordSys As DesktopCoordSysConverter, ByVal sJSON As String) As String
		' Builds one CSV row whose columns follow the header in ConvertJFLtoSurveyCert in order,
		' 26 when the date is long enough; every piece appends its own comma, so the row ends with
		' a trailing comma.
		ConvertSingleLineSurveyCert = ""
		Dim FOID As String = ExtractJSONfield("_FOID", sJSON) 'LE53		

		Dim strWKT As String = ExtractJSONfield("_GEOM", sJSON)
		' The geometry holds a single point in projected coordinates; the converter fills lat, lng
		' and alt from its X, Y and Z.
		Dim pt As dPT3d = WKTtoPT(strWKT) 'WE HAVE ONE COORD
		Dim lat As Double = 0 : Dim lng As Double = 0 : Dim alt As Double
		myCoordSys.ENZtoLatLngAlt(pt.X, pt.Y, pt.Z, lat, lng, alt)


		Dim sDateTimeStamp As String = ExtractJSONfield("CapturedDate", sJSON)

		ConvertSingleLineSurveyCert &= ExtractJSONfield("Mode", sJSON) & "," 'RD8K
		' Only field 1 of the FOID split on dashes goes into the File Index column.
		ConvertSingleLineSurveyCert &= getCSVField(1, FOID, "-") & "," 'LE53 to 53
		ConvertSingleLineSurveyCert &= ExtractJSONfield("Depth", sJSON) & "," 'RD8K
		ConvertSingleLineSurveyCert &= ExtractJSONfield("Current", sJSON) & "," 'RD8K
		ConvertSingleLineSurveyCert &= ExtractJSONfield("Phase", sJSON) & "," 'RD8K
		ConvertSingleLineSurveyCert &= ExtractJSONfield("FaultFindSignal", sJSON) & "," 'RD8K
		ConvertSingleLineSurveyCert &= ExtractJSONfield("SignalStrength", sJSON) & "," 'RD8K
		ConvertSingleLineSurveyCert &= ExtractJSONfield("Gain", sJSON) & "," 'RD8K

		ConvertSingleLineSurveyCert &= sDateTimeStamp & "," 'Date/time

		' Latitude and longitude are written unsigned, with the sign moved into the direction
		' column: latitude above 0 gives 1, otherwise 2; longitude above 0 gives 4, otherwise 3.
		' For example, lat -33.5 writes "33.500000,2,". An exact zero takes the negative code.
		ConvertSingleLineSurveyCert &= Math.Abs(lat).ToString("0.000000") & ","
		ConvertSingleLineSurveyCert += IIf(lat > 0, "1", "2") & ","
		ConvertSingleLineSurveyCert &= Math.Abs(lng).ToString("0.000000") & ","
		ConvertSingleLineSurveyCert += IIf(lng > 0, "4", "3") & ","

		'1 = Autonomous Mode 
		'2 = Differential GPS (DGPS) Mode
		'3 = Estimated (Dead Reckoning) Mode 
		'4 = Manual Input Mode 
		'5 = Simulator Mode 
		'N = Data Not Valid


		ConvertSingleLineSurveyCert &= "2," 'GPS mode indicator

		' Fixed value for the Number of Satellites column; the preceding "2" lands in the GPS Fix
		' Quality column.
		ConvertSingleLineSurveyCert &= "9," 'Satellites


		' QA fills the Horizontal Dilution column.
		ConvertSingleLineSurveyCert &= ExtractJSONfield("QA", sJSON) & ","

		ConvertSingleLineSurveyCert &= alt.ToString("0.000") & "," 'ALTITUDE

		' These fill, in order, GPS Altitude Units, GEO ID Height (the projected Z, not the
		' converted altitude), GEO ID Units, DGPS Time since Update, DGPS Station ID and Time; all
		' except Z are constants.
		ConvertSingleLineSurveyCert &= "1,"
		ConvertSingleLineSurveyCert &= pt.Z.ToString("0.000") & ","
		ConvertSingleLineSurveyCert &= "1,"
		ConvertSingleLineSurveyCert &= "0,"
		ConvertSingleLineSurveyCert &= "1024,"
		ConvertSingleLineSurveyCert &= "1,"
		' Day, Month and Year are cut at fixed positions 0, 3 and 6, which expects a two-digit,
		' two-digit, four-digit start with one-character separators; for example, "05/07/2020
		' 10:15" gives 05, 07, 2020. A stamp of 10 characters or fewer leaves these three columns
		' off the row.
		If sDateTimeStamp.Length > 10 Then
			ConvertSingleLineSurveyCert &= sDateTimeStamp.Substring(0, 2) & ","
			ConvertSingleLineSurveyCert &= sDateTimeStamp.Substring(3, 2) & ","
			ConvertSingleLineSurveyCert &= sDateTimeStamp.Substring(6, 4) & ","
		End If

	End Function

	''' <summary>
	''' Returns True after writing the header and one row per classed input line; on failure it
	''' returns False with sErrorMsg set, except when the converter check fails, which shows an
	''' error instead.
	''' </summary>
	Public Function ConvertJFLtoSurveyCert(sJFL As String, sCSV As String, ByRef sErrorMsg As String) As Boolean

		Dim iError As Integer = 0
		Dim file As StreamReader = Nothing
		Dim SURVEYCERTfile As StreamWriter = Nothing


		' The GPSCOORDSYS setting names a .DAT file in the Resources folder; an empty setting
		' stops before any file is opened.
		Dim strCoordSys = GetConfigSetting("GPSCOORDSYS")

		If strCoordSys = "" Then
			sErrorMsg = "No CoordSys Defined"
			Return False
		End If

		strCoordSys = GetMyDaldarixFolder() & "\Resources\" & strCoordSys & ".DAT"

		Dim sSurveyCertHDR As String = "Locator mode,File Index,Locate Depth,Locate Current,Phase,Signal,Signal strength,Gain,GPS UTC,GPS Latitude,GPS Latitude Direction,GPS Longitude,GPS Longitude Direction,GPS Fix Quality,Number of Satellites,Horizontal Dilution,GPS Altitude,GPS Altitude Units,GEO ID Height,GEO ID Units,DGPS Time since Update,DGPS Station ID,Time,Day,Month,Year"

		Dim CoordSys As New DesktopCoordSysConverter(strCoordSys)

		If CoordSys Is Nothing Then
			ShowError("Coord Sys Failed")
			Return False
		End If

		' iError records how far the setup got, so the catch can tell a locked input (1) from a
		' locked output (2) and from a failure while converting (3).
		Try

			iError = 1
			file = New System.IO.StreamReader(sJFL)
			iError = 2
			SURVEYCERTfile = New System.IO.StreamWriter(sCSV)
			iError = 3

			SURVEYCERTfile.WriteLine(sSurveyCertHDR)


			' Reads until ReadLine returns Nothing at end of file; lines whose _CLASS is empty
			' produce no row.
			While True
				Dim sJSON = file.ReadLine
				If sJSON Is Nothing Then Exit While

				Dim sClass As String = ExtractJSONfield("_CLASS", sJSON)
				If sClass <> "" Then
					Dim sSurveyCertLine As String = ConvertSingleLineSurveyCert(CoordSys, sJSON)
					SURVEYCERTfile.WriteLine(sSurveyCertLine)
				End If
			End While

			file.Close() : SURVEYCERTfile.Close()

		Catch ex As Exception
			' Closes whichever streams were already opened before the failure so the files are
			' released.
			If file IsNot Nothing Then file.Close()
			If SURVEYCERTfile IsNot Nothing Then SURVEYCERTfile.Close()
			If iError = 1 Then sErrorMsg = "Input " & sJFL & " is Locked, unable to convert at this time"
			If iError = 2 Then sErrorMsg = "Output " & sCSV & " is Locked, unable to convert at this time"
			If iError = 3 Then sErrorMsg = ex.Message
			Return False
		End Try

		Return True

	End Function

	'***************************************************************************************************************************************************************************************************
	Private Function WriteDXFText(ByRef sDXFTextDef As String, ByRef iDBEntitiyNumber As Integer, X As Double, y As Double, z As Double, dHgt As Double, sTxt As String, sLayer As String, iEntityColor As Integer) As String

		' Fills one text template. Coordinates and height use three decimals, and {DB} takes the
		' counter in hex; for example, counter 255 writes "FF" and leaves 256 for the next entity.
		' {TEXT} is substituted before {LAYER}, {DB}, {COLOR} and {ROT}, so text containing those
		' placeholders would be changed too. Rotation is negated: 30 becomes -30.
		Dim sThisDXFtext As String = sDXFTextDef

		sThisDXFtext = sThisDXFtext.Replace("{X}", X.ToString("0.000"))
		sThisDXFtext = sThisDXFtext.Replace("{Y}", y.ToString("0.000"))
		sThisDXFtext = sThisDXFtext.Replace("{Z}", z.ToString("0.000"))
		sThisDXFtext = sThisDXFtext.Replace("{HGT}", dHgt.ToString("0.000"))
		sThisDXFtext = sThisDXFtext.Replace("{TEXT}", sTxt)
		sThisDXFtext = sThisDXFtext.Replace("{LAYER}", sLayer)
		sThisDXFtext = sThisDXFtext.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
		sThisDXFtext = sThisDXFtext.Replace("{COLOR}", iEntityColor)
		sThisDXFtext = sThisDXFtext.Replace("{ROT}", -1 * _dDXFRotation)

		iDBEntitiyNumber += 1

		Return sThisDXFtext

	End Function

	Private Function isFieldRequiredinDXF(sField As String, sDisabledFields As String) As Boolean

		' Fields whose names start with an underscore are internal record fields and are never
		' annotated. The disabled list is comma-wrapped, so matching ",name," avoids partial hits;
		' for example, ",Depth," does not match DepthOfCover.
		If sField.StartsWith("_") Then Return False
		If sDisabledFields.Contains("," & sField & ",") Then Return False
		Return True

	End Function

	Private Function SafeLayerName(ByVal sLayer As String) As String


		' Upper-cases the name, turns spaces into underscores and cuts it to 30 characters; for
		' example, "Sluice Valve" becomes "SLUICE_VALVE".
		sLayer = sLayer.ToUpper.Replace(" ", "_")
		If sLayer.Length > 30 Then sLayer = sLayer.Substring(0, 30)


		Return sLayer

	End Function

	Private Function mkLayerName(sTextType As String, sFeatureCode As String) As String


		' Mode 1 layers by text type and mode 2 by feature code, both without SafeLayerName. Any
		' other mode joins the two, so "Valve" and "Depth" give "VALVE_DEPTH".
		If _iDXFLayeringMode = 1 Then
			Return sTextType
		ElseIf _iDXFLayeringMode = 2 Then
			'Just a plain simple DEPTH_CODE for each feature class
			Return sFeatureCode
		Else
			Return SafeLayerName(sFeatureCode & "_" & sTextType)
		End If

	End Function

    'June 2022 added is Node (to decide whether the attributes are included for a Node)
    Private Function WriteDXFMultipleText(ByRef sDXFTextDef As String, ByRef iDBEntitiyNumber As Integer, X As Double, y As Double, z As Double, ptInsertionPoint As dPT3d, dHgt As Double, sJSON As String, sClass As String, sLayer As String, bExtraAttribs As Boolean, iEntityColor As Integer, bNode As Boolean) As String


        ' Emits one text entity per chosen attribute, each placed 1.2 text heights below the
        ' previous one, and returns them concatenated.
        Dim sMultiple As String = ""

        'Sorts by dict order (same as B Drive )
        Dim MultData As List(Of String) = ExtractJSONFieldNames(sJSON)

        'Get rid of any excluded fields
        Dim sExcludedFields As String = "," & ExtractJSONField(sClass & "-DISABLED", _sDXFAnnotationSettings) & ","
        'If the user does not want to annotate the entities, and "LineWalking" bespokes
        If sExcludedFields = ",," And _gLineWalking Then
            ' With line walking on and no disabled list for this class, nothing is annotated.
            Return ""
        End If

        ' Extra attributes put FOID and FEATURE first and the coordinate tokens last. For a node,
        ' the list is cleared before the coordinates are added, so only the five coordinate tokens
        ' remain.
        If bExtraAttribs Then
            MultData.Insert(0, "<FOID>")
            MultData.Insert(1, "<FEATURE>")
            If bNode Then
                MultData.Clear()
            End If
            MultData.Add("<E>")
            MultData.Add("<N>")
            MultData.Add("<Z>")
            MultData.Add("<E:N>")
            MultData.Add("<E:N:Z>")
        End If


        'Special handling around GREEN and TEE
        If MultData.Contains("GreenQA") Then

            'Try to find the MGS W200 H200 and G50 tables
            If IO.File.Exists(GetMyDaldarixFolder() & "\K-DXFannotationExtra.TXT") Then

                ' The Green/Tee branch runs only when GreenQA is present and the extra settings
                ' file exists; it then returns at the end of the branch, so the normal attribute
                ' list is never used. If GreenQA or TeeQA is empty, it returns an empty string.
                Dim sConfieFIle As String = GetMyDaldarixFolder() & "\K-DXFannotationExtra.TXT"

                '.5y30y -> .5yd & 30yd (no support currently for ft for Green/Tee)
                Dim sGreen As String = ExtractJSONfield("GreenQA", sJSON)
                Dim sTee As String = ExtractJSONfield("TeeQA", sJSON)
                If sGreen <> "" And sTee <> "" Then

                    Dim sAttribLines As New List(Of String)

                    ' Turns distance and value into comma fields; for example, "2y30y" becomes
                    ' "2,30,", giving D1 "2" and V1 30/3 = "10".
                    sGreen = sGreen.Replace("yy", "y").Replace("y", ",").Replace("ft", "")
                    sTee = sTee.Replace("yy", "y").Replace("y", ",").Replace("ft", "")

                    Dim sGreenD1M As String = ToDouble(getCSVField(0, sGreen, ",")).ToString("0")
                    'Divide by 3 to change from ft to yds
                    Dim sGreenV1M As String = (ToDouble(getCSVField(1, sGreen, ",")) / 3).ToString("0")

                    Dim sTeeD1M As String = ToDouble(getCSVField(0, sTee, ",")).ToString("0")
                    Dim sTeeV1M As String = (ToDouble(getCSVField(1, sTee, ",")) / 3).ToString("0")

                    sAttribLines.Add("GreenD1:" & sGreenD1M)
                    sAttribLines.Add("GreenV1:" & sGreenV1M)

                    sAttribLines.Add("TeeD1:" & sTeeD1M)
                    sAttribLines.Add("TeeV1:" & sTeeV1M)

                    For Each sAttribLine In sAttribLines

                        'NOTE for Green/Tee the key coming in is both the layer and the attribute tag
                        sLayer = getCSVField(0, sAttribLine, ":")

                        ' Each tag can scale the base height and override the color in the extra
                        ' settings file; the defaults are factor 1 and the passed entity color.
                        Dim sHgt As String = GetSetting(sLayer & "-Hgt", sConfieFIle)
                        If sHgt = "" Then sHgt = "1"
                        Dim sEnCol As String = GetSetting(sLayer & "-Col", sConfieFIle)
                        If sEnCol = "" Then sEnCol = iEntityColor.ToString

                        Dim dThisHgt As Double = dHgt * ToDouble(sHgt)

                        Dim sDxfText As String = sDXFTextDef

                        ' X is shifted right by the unscaled base height, while the line's own
                        ' scaled height sets the text size and spacing.
                        sDxfText = sDxfText.Replace("{X}", (X + dHgt).ToString("0.000"))
                        sDxfText = sDxfText.Replace("{Y}", y.ToString("0.000"))
                        sDxfText = sDxfText.Replace("{Z}", z.ToString("0.000"))
                        sDxfText = sDxfText.Replace("{HGT}", dThisHgt.ToString("0.000"))
                        sDxfText = sDxfText.Replace("{TEXT}", getCSVField(1, sAttribLine, ":"))
                        sDxfText = sDxfText.Replace("{LAYER}", sLayer)
                        sDxfText = sDxfText.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
                        sDxfText = sDxfText.Replace("{COLOR}", sEnCol)
                        sDxfText = sDxfText.Replace("{ROT}", "" & -1 * _dDXFRotation)
                        iDBEntitiyNumber += 1

                        sMultiple &= sDxfText

                        ' Moves the insertion point through RotatedOffset by -1.2 times this
                        ' line's height and writes it back into X and y; for example, height 2
                        ' steps 2.4 down the rotated axis.
                        RotatedOffset(X, y, 0, -(dThisHgt * 1.2), X, y)

                    Next

                End If
                Return sMultiple

            End If


        End If

        ' Loaded master settings replace the attribute list entirely, including any extra
        ' attributes added above. An empty class entry defaults to FEATURE plus EN, and "NONE"
        ' empties it.
        If Not _sMasterDXFSettingsContent = "" Then


            Dim sFieldList As String = ExtractJSONfieldEx(sClass & "-Annotation", _sMasterDXFSettingsContent)
            If sFieldList = "" Then sFieldList = "<FEATURE>,<EN>"
            If sFieldList = "NONE" Then sFieldList = ""

            ' For nodes, the NodeAnnotation entry is used as-is, with neither the default nor the
            ' NONE handling.
            If bNode Then
                sFieldList = ExtractJSONfieldEx(sClass & "-NodeAnnotation", _sMasterDXFSettingsContent)

            End If

            MultData = sFieldList.Split(",").ToList

        End If


        For Each sAttribute In MultData

            Dim sThisDXFtext As String = sDXFTextDef

            If isFieldRequiredinDXF(sAttribute, sExcludedFields) = False Then Continue For

            sThisDXFtext = sThisDXFtext.Replace("{X}", X.ToString("0.000"))
            sThisDXFtext = sThisDXFtext.Replace("{Y}", y.ToString("0.000"))
            sThisDXFtext = sThisDXFtext.Replace("{Z}", z.ToString("0.000"))
            sThisDXFtext = sThisDXFtext.Replace("{HGT}", dHgt.ToString("0.000"))

            ' Names with spaces are retried with underscores when the first lookup is empty; for a
            ' value with a pipe, only field 1 after splitting on the pipe is kept.
            Dim sData As String = GetExtenedAttribData(sAttribute, sJSON, ptInsertionPoint)
            If sAttribute.Contains(" ") And sData = "" Then
                sData = GetExtenedAttribData(sAttribute.Replace(" ", "_"), sJSON, ptInsertionPoint)
            End If
            If sData.Contains("|") Then sData = getCSVField(1, sData, "|")

            ' Angle-bracket tokens are written bare; plain fields get a "name:" prefix only when
            ' _bIncludeFieldNames is set.
            If sAttribute.StartsWith("<") Then
                sThisDXFtext = sThisDXFtext.Replace("{TEXT}", sData)
            Else

                If _bIncludeFieldNames = False Then
                    sThisDXFtext = sThisDXFtext.Replace("{TEXT}", sData)
                Else
                    sThisDXFtext = sThisDXFtext.Replace("{TEXT}", sAttribute & ":" & sData)
                End If
            End If


            sThisDXFtext = sThisDXFtext.Replace("{LAYER}", sLayer)
            sThisDXFtext = sThisDXFtext.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
            sThisDXFtext = sThisDXFtext.Replace("{COLOR}", iEntityColor)
            sThisDXFtext = sThisDXFtext.Replace("{ROT}", -1 * _dDXFRotation)
            iDBEntitiyNumber += 1

            sMultiple &= sThisDXFtext

            ' Steps down 1.2 text heights so the next attribute sits on its own line.
            RotatedOffset(X, y, 0, -(dHgt * 1.2), X, y)

        Next

        Return sMultiple

    End Function
	''' <summary>
	''' Chooses attributes in the same way as WriteDXFMultipleText, but joins their values into one
	''' string, each followed by _sDXFTextDelim.
	''' </summary>
	Private Function mkMultipleTextSingleLine(sclass As String, sJSON As String, ptInsertionPoint As dPT3d, bExtraAttribs As Boolean, bNode As Boolean) As String

		'Sorts by dict order (same as B Drive )
		Dim MultData As List(Of String) = ExtractJSONFieldNames(sJSON)

		'Get rid of any excluded fields
		Dim sExcludedFields As String = "," & ExtractJSONfield(sclass & "-DISABLED", _sDXFAnnotationSettings) & ","
		'If the user does not want to annotate the entities, and "LineWalking" bespokes
		If sExcludedFields = ",," And _gLineWalking Then
			Return ""
		End If

		If bExtraAttribs Then

			MultData.Insert(0, "<FOID>")
			MultData.Insert(1, "<FEATURE>")
			If bNode Then
				MultData.Clear()
			End If
			MultData.Add("<E>")
			MultData.Add("<N>")
			MultData.Add("<Z>")
			MultData.Add("<E:N>")
			MultData.Add("<E:N:Z>")

		End If


		If Not _sMasterDXFSettingsContent = "" Then

			Dim sFieldList As String = ExtractJSONfieldEx(sclass & "-Annotation", _sMasterDXFSettingsContent)
			' The default here is FEATURE alone, and node entries are not consulted once master
			' settings are loaded.
			If sFieldList = "" Then sFieldList = "<FEATURE>"
			If sFieldList = "NONE" Then sFieldList = ""


			MultData = sFieldList.Split(",").ToList

		End If

		Dim sMultipleLine As String = ""
		For Each sAttribute In MultData

			If isFieldRequiredinDXF(sAttribute, sExcludedFields) = False Then Continue For

			' The pipe trimming applies only on this branch; a prefixed "name:value" keeps the
			' full value, and there is no retry with underscores.
			If sAttribute.StartsWith("<") Or _bIncludeFieldNames = False Then
				Dim sData As String = GetExtenedAttribData(sAttribute, sJSON, ptInsertionPoint)
				If sData.Contains("|") Then sData = getCSVField(1, sData, "|")
				sMultipleLine &= sData & _sDXFTextDelim
			Else
				sMultipleLine &= sAttribute & ":" & GetExtenedAttribData(sAttribute, sJSON, ptInsertionPoint) & _sDXFTextDelim
			End If

		Next

		Return sMultipleLine

	End Function

	''' <summary>
	''' Wraps the joined attribute string from mkMultipleTextSingleLine into a single text entity,
	''' using one handle.
	''' </summary>
	Private Function WriteDXFMultipleTextSingleLine(ByRef sDXFTextDef As String, ByRef iDBEntitiyNumber As Integer, X As Double, y As Double, z As Double, ptInsertionPoint As dPT3d, dHgt As Double, sJSON As String, sClass As String, sLayer As String, bExtraAttribs As Boolean, iEntityColor As Integer, bNode As Boolean) As String



		'Sorts by dict order (same as B Drive )
		Dim MultData As List(Of String) = ExtractJSONFieldNames(sJSON)

		'Get rid of any excluded fields
		Dim sExcludedFields As String = "," & ExtractJSONfield(sClass & "-DISABLED", _sDXFAnnotationSettings) & ","
		'If the user does not want to annotate the entities, and "LineWalking" bespokes
		If sExcludedFields = ",," And _gLineWalking Then
			Return ""
		End If

		Dim sThisDXFtext As String = ""
		Dim sMultipleLine As String = mkMultipleTextSingleLine(sClass, sJSON, ptInsertionPoint, bExtraAttribs, bNode)

		sThisDXFtext = sDXFTextDef

		sThisDXFtext = sThisDXFtext.Replace("{X}", X.ToString("0.000"))
		sThisDXFtext = sThisDXFtext.Replace("{Y}", y.ToString("0.000"))
		sThisDXFtext = sThisDXFtext.Replace("{Z}", z.ToString("0.000"))
		sThisDXFtext = sThisDXFtext.Replace("{HGT}", dHgt.ToString("0.000"))
		sThisDXFtext = sThisDXFtext.Replace("{LAYER}", sLayer)
		sThisDXFtext = sThisDXFtext.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
		sThisDXFtext = sThisDXFtext.Replace("{COLOR}", iEntityColor)
		sThisDXFtext = sThisDXFtext.Replace("{ROT}", -1 * _dDXFRotation)
		' {TEXT} is replaced last, so placeholder-like text inside the values is not substituted
		' again.
		sThisDXFtext = sThisDXFtext.Replace("{TEXT}", sMultipleLine)
		iDBEntitiyNumber += 1


		Return sThisDXFtext

	End Function

	''' <summary>
	''' Resolves an annotation token to its text. Angle-bracket tokens are computed and everything
	''' else is looked up by name in the record. &lt;EN&gt; and &lt;ENZ&gt; are aliases for
	''' &lt;E:N&gt; and &lt;E:N:Z&gt;, and coordinates come from the insertion point with three
	''' decimals.
	''' </summary>
	Private Function GetExtenedAttribData(ByVal sField As String, ByVal sJSON As String, ByVal ptInsertionPoint As dPT3d) As String

		Dim sData As String = ""

		If sField = "<NONE>" Then
			Return ""
		ElseIf sField = "<FOID>" Then
			sData = ExtractJSONfield("_FOID", sJSON)
			' In line-walking mode, FOID keeps only field 2 of its dash-split value.
			If _gLineWalking Then
				'Pick a tick number below the 0+73 boundary
				sData = getCSVField(2, sData, "-")
			End If
			Return sData
		ElseIf sField = "<FEATURE>" Then
			sData = ExtractJSONfield("_CLASS", sJSON)
			If _gLineWalking Then
				sData = sData.Replace("MarkerPost", "")
			End If
			Return sData
		ElseIf sField = "<E>" Then
            Return "E:" & ptInsertionPoint.X.ToString("0.000")
        ElseIf sField = "<N>" Then
            Return "N:" & ptInsertionPoint.Y.ToString("0.000")
        ElseIf sField = "<Z>" Then
            Return "Z:" & ptInsertionPoint.Z.ToString("0.000")
        ElseIf sField = "<E:N>" Or sField = "<EN>" Then
            Return ptInsertionPoint.X.ToString("0.000") & "," & ptInsertionPoint.Y.ToString("0.000")
        ElseIf sField = "<E:N:Z>" Or sField = "<ENZ>" Then
            Return ptInsertionPoint.X.ToString("0.000") & "," & ptInsertionPoint.Y.ToString("0.000") & "," & ptInsertionPoint.Z.ToString("0.000")
        End If

        Return ExtractJSONfield(sField, sJSON)


	End Function

	Private Sub LineWalkingRelayerAndColor(sJSON As String, ByRef iEntityColor As Integer, ByRef sLayer As String)

		' Starts from the style color. RD8K points move to the DepthOfCover layer and are colored
		' by depth: 0.9 or more is green, at least 0.6 is orange, and below 0.6 is red, so 0.75
		' gives orange. Without a depth, the style color stays.
		iEntityColor = GetACADColor(ExtractJSONfield("_STYLE", sJSON))

		If sLayer = "RD8K" Then

			sLayer = "DepthOfCover"

			Dim sDepth As String = ExtractJSONfield("Depth", sJSON)
			If Not sDepth = "" Then
				Dim dDepth As Double = ToDouble(sDepth)

				iEntityColor = GetACADColor("Green")
				If dDepth < 0.9 Then iEntityColor = GetACADColor("Orange")
				If dDepth < 0.6 Then iEntityColor = GetACADColor("Red")

			End If

		Else

			' Matches the quoted words anywhere in the raw record text, not in a named field; Poor
			' is checked second, so it wins when both appear.
			If sJSON.Contains("""Good""") Then iEntityColor = GetACADColor("Blue")
			If sJSON.Contains("""Poor""") Then iEntityColor = GetACADColor("Red")

		End If

	End Sub

	Private Sub RoadRatingRelayerAndColor(sJSON As String, ByRef iEntityColor As Integer, ByRef sLayer As String)

		' Colors by rating, with any unknown value gray, and names the layer after the rating
		' without spaces, so "Very Good" becomes VeryGood. An empty rating leaves both color and
		' layer unchanged.
		Dim sVal As String = ExtractJSONfield("Rating", sJSON)
		If sVal = "" Then Return

		Select Case sVal
			Case "Poor" : iEntityColor = GetACADColor("Red")
			Case "Fair" : iEntityColor = GetACADColor("Yellow")
			Case "Good" : iEntityColor = GetACADColor("Green")
			Case "Very Good" : iEntityColor = GetACADColor("Blue")
			Case Else : iEntityColor = GetACADColor("Gray")
		End Select

		sLayer = sVal.Replace(" ", "")

	End Sub

	Private Function WriteDXFPoint(ByVal sDXFPOINTtemplate As String, ByRef iDBEntitiyNumber As Integer, X As Double, y As Double, z As Double, strID As String, sClass As String, sJSON As String) As String


		' Fills one point template. The layer comes from the class, the block number from field 1
		' of the style, and color 256 is the DXF by-layer value.
		Dim sThisDXF As String = sDXFPOINTtemplate

		Dim sNewLayer = SafeLayerName(sClass)
		Dim sDXFStyle As String = ExtractJSONfield("_STYLE", sJSON)

        'April 2020 - if block exporting turned on AND sJSON Contains "_OLDSTYLE" then override _STYLE with _OLDSTYLE
        If _bDXFExportBlocks = True Then

            Dim sOLDStyle As String = ExtractJSONfield("_OLDSTYLE", sJSON)
            If Not sOLDStyle = "" Then
                sDXFStyle = ExtractJSONfield("_OLDSTYLE", sJSON)
            End If

        End If

		' Block numbers above 8 fall back to 1, so filled block names go no higher than Symbol8.
		Dim iBlock As Integer = 1
		Dim iEntityColor As Integer = 256
		If Not sDXFStyle = "" Then iBlock = ToInt(getCSVField(1, sDXFStyle, ","))
		If iBlock > 99 Then iBlock = 1
		If iBlock > 8 Then iBlock = 1

		If sClass = "SluiceValve" Then sClass = sClass

		' Road rating runs after line walking, so when both flags are set its layer and color take
		' effect, unless the record has no rating.
		If _gLineWalking Then
			LineWalkingRelayerAndColor(sJSON, iEntityColor, sNewLayer)
		End If

		If _gRoadRating Then
			RoadRatingRelayerAndColor(sJSON, iEntityColor, sNewLayer)
		End If

		'Double the text height when we are using a dxf block
		Dim dThisDXFTextHeight As Double = _dDXFTextHeight

		' Templates that place a block get twice the text height as their scale; for example, 0.5
		' writes "1.00".
		If sThisDXF.Contains("{BLOCKNAME}") Then
			'Make the text size twice the symbol for block exporting
			dThisDXFTextHeight = _dDXFTextHeight * 2
		End If

		sThisDXF = sThisDXF.Replace("{X}", X.ToString("0.000"))
		sThisDXF = sThisDXF.Replace("{Y}", y.ToString("0.000"))
		sThisDXF = sThisDXF.Replace("{Z}", z.ToString("0.000"))
		sThisDXF = sThisDXF.Replace("{DB}", iDBEntitiyNumber.ToString("X"))

		sThisDXF = sThisDXF.Replace("{LAYER}", sNewLayer)
		' {LAYERNODE} takes the same layer with "_NODE" appended.
		sThisDXF = sThisDXF.Replace("{LAYERNODE}", sNewLayer & "_NODE")
		sThisDXF = sThisDXF.Replace("{BLOCKNAME}", "Symbol" & iBlock)
		sThisDXF = sThisDXF.Replace("{SCALE}", dThisDXFTextHeight.ToString("0.00"))
		sThisDXF = sThisDXF.Replace("{COLOR}", iEntityColor)
		sThisDXF = sThisDXF.Replace("{ROT}", -1 * _dDXFRotation)

		iDBEntitiyNumber += 1

		Return sThisDXF

	End Function
	''' <summary>
	''' Uses only the first and last points of the list, so an empty list throws and a single point
	''' gives a zero-length dimension; the layer is always LASER.
	''' </summary>
	Private Function WriteDXFDimension(ByVal sDXFDIMENSIONtemplate As String, ByRef iDBEntitiyNumber As Integer, pts As List(Of dPT3d)) As String


		Dim sthisDXF As String = sDXFDIMENSIONtemplate

		Dim sLayer As String = "LASER"
		Dim iEntityColor As Integer = 256

		' The midpoint averages the two ends; for example, (0,0,0) and (10,4,2) give (5,2,1).
		Dim dMid As New dPT3d((pts.First.X + pts.Last.X) / 2, (pts.First.Y + pts.Last.Y) / 2, (pts.First.Z + pts.Last.Z) / 2)

		sthisDXF = sthisDXF.Replace("{X1}", pts.First.X.ToString("0.000"))
		sthisDXF = sthisDXF.Replace("{Y1}", pts.First.Y.ToString("0.000"))
		sthisDXF = sthisDXF.Replace("{Z1}", pts.First.Z.ToString("0.000"))

		sthisDXF = sthisDXF.Replace("{X2}", pts.Last.X.ToString("0.000"))
		sthisDXF = sthisDXF.Replace("{Y2}", pts.Last.Y.ToString("0.000"))
		sthisDXF = sthisDXF.Replace("{Z2}", pts.Last.Z.ToString("0.000"))

		sthisDXF = sthisDXF.Replace("{XMID}", dMid.X.ToString("0.000"))
		sthisDXF = sthisDXF.Replace("{YMID}", dMid.Y.ToString("0.000"))
		sthisDXF = sthisDXF.Replace("{ZMID}", dMid.Z.ToString("0.000"))

		sthisDXF = sthisDXF.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
		sthisDXF = sthisDXF.Replace("{LAYER}", sLayer)
		sthisDXF = sthisDXF.Replace("{COLOR}", iEntityColor)

		iDBEntitiyNumber += 1

		Return sthisDXF

	End Function

End Class
